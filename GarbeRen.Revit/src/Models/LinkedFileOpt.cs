/*
 * Holds one linked-file option: a source element, the elements it covers, and an ordered list of
 * conditions that each pick a parameter, a rule and a value, all stored as WPF dependency
 * properties for binding. FindDuplicate matches this option against already collected ones by
 * element type, category and condition-by-condition equality, optionally confirmed by option-label
 * grouping in the document. PrepareForEdit builds the list of properties shared by the elements,
 * flags those whose values differ, and reattaches each condition to its property and stored value.
 * The constructor seeds a single blank condition.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class LinkedFileOpt : ObjectOptBase
    {
        /// <summary>
        /// True only while PrepareForEdit runs: it is raised before the property list is rebuilt
        /// and lowered at the end.
        /// </summary>
        public bool IsLoading;
        public EditLinkedFiledOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public static readonly DependencyProperty PropertiesProperty =
            DependencyProperty.Register("Properties", typeof(ObservableCollection<PropertyModel>), typeof(LinkedFileOpt));

        public static DependencyProperty ConditionsProperty =
            DependencyProperty.Register("Conditions", typeof(ObservableCollection<LinkedFileOptCond>), typeof(LinkedFileOpt));

        public static readonly DependencyProperty SelCondProperty =
            DependencyProperty.Register("SelCond", typeof(LinkedFileOptCond), typeof(LinkedFileOpt));

        public static DependencyProperty RevitLinkModel3Property = DependencyProperty.Register("RevitLinkModel3", typeof(RevitLinkTypeModel), typeof(LinkedFile));

        public static DependencyProperty CADLinkModel3Property =
                    DependencyProperty.Register("CADLinkModel3", typeof(CADLinkTypeModel), typeof(CADLinkedFile));

        public static DependencyProperty RuleProperty =
                    DependencyProperty.Register("Rule", typeof(string), typeof(LinkedFile));

        public static DependencyProperty FilePathProperty =
            DependencyProperty.Register("FilePath", typeof(string), typeof(LinkedFile));
        public static DependencyProperty UpdatedPathProperty
            = DependencyProperty.Register("UpdatedFilePath", typeof(string), typeof(LinkedFile));

        public static DependencyProperty RevitLinkTypeProperty =
            DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(LinkedFileOpt));

        public static DependencyProperty RevitLinkModelProperty =
            DependencyProperty.Register("RevitLinkModel", typeof(RevitLinkTypeModel), typeof(LinkedFileOpt));

        public ObservableCollection<PropertyModel> Properties
        {
            get
            {
                return (ObservableCollection<PropertyModel>)GetValue(PropertiesProperty);
            }

            set
            {
                SetValue(PropertiesProperty, value);
            }
        }

        /// <summary>
        /// Ordered conditions. FindDuplicate compares them index by index, so the same conditions
        /// in another order do not match.
        /// </summary>
        public ObservableCollection<LinkedFileOptCond> Conditions
        {
            get { return (ObservableCollection<LinkedFileOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }

        public LinkedFileOptCond SelCond
        {
            get
            {
                return (LinkedFileOptCond)GetValue(SelCondProperty);
            }

            set
            {
                SetValue(SelCondProperty, value);
            }
        }

        public RevitLinkTypeModel RevitLinkModel3
        {
            get
            {
                return (RevitLinkTypeModel)GetValue(RevitLinkModel3Property);
            }

            set
            {
                SetValue(RevitLinkModel3Property, value);
            }
        }

        public CADLinkTypeModel CADLinkModel3
        {
            get
            {
                return (CADLinkTypeModel)GetValue(CADLinkModel3Property);
            }

            set
            {
                SetValue(CADLinkModel3Property, value);
            }
        }

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set
            {
                SetValue(RuleProperty, value);
            }
        }

        public string FilePath
        {
            get { return (string)GetValue(FilePathProperty); }
            set
            {
                SetValue(FilePathProperty, value);
            }
        }

        public string UpdatedFilePath
        {
            get
            {
                return Conversions.ToString(GetValue(UpdatedPathProperty));
            }

            set
            {
                SetValue(UpdatedPathProperty, value);
            }
        }

        public RevitLinkType RevitLinkType
        {
            get
            {
                return (RevitLinkType)GetValue(RevitLinkTypeProperty);
            }

            set
            {
                SetValue(RevitLinkTypeProperty, value);
            }
        }

        public RevitLinkTypeModel RevitLinkModel
        {
            get
            {
                return (RevitLinkTypeModel)GetValue(RevitLinkModelProperty);
            }

            set
            {
                SetValue(RevitLinkModelProperty, value);
            }
        }

        /// <summary>
        /// Returns the first option in DistinctOpts that has the same element runtime type, the
        /// same category id and an equal condition list, or null if none does. Conditions are
        /// compared pairwise at the same index. Rules are compared ignoring case and option values
        /// with !=, and parameter and element ids are compared first by whether each is null, then
        /// by id value. For example, [equals, parameter 5] matches [EQUALS, parameter 5] but not
        /// [equals, no parameter].
        /// </summary>
        public LinkedFileOpt FindDuplicate(List<LinkedFileOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(LinkedFileOpt)}.{nameof(FindDuplicate)}");
            // A null settings object is replaced with defaults before it reaches the label
            // grouping check.
            ps ??= new ProjectSettings();
            foreach (LinkedFileOpt opt in DistinctOpts)
            {
                if (opt.Elem.GetType().Equals(Elem.GetType()) &&
                    opt.Elem.Category.Id.Value == Elem.Category.Id.Value)
                {
                    // Lists of different length never match, which also keeps the indexed loop
                    // inside both lists.
                    if (opt.Conditions.Count == Conditions.Count)
                    {
                        bool bSameConds = true;
                        for (int i = 0; i < opt.Conditions.Count; i++)
                        {
                            LinkedFileOptCond cond = opt.Conditions[i];
                            LinkedFileOptCond myCond = Conditions[i];
                            if (cond.Rule.ToLower() != myCond.Rule.ToLower() || cond.OptValue != myCond.OptValue)
                            {
                                bSameConds = false;
                                break;
                            }
                            // One side having a parameter id and the other not counts as
                            // different. The value comparison below only runs when both are set.
                            if ((cond.ParameterId == null && myCond.ParameterId != null) || (cond.ParameterId != null && myCond.ParameterId == null))
                            {
                                bSameConds = false;
                                break;
                            }
                            if ((cond.ElementId == null && myCond.ElementId != null) || (cond.ElementId != null && myCond.ElementId == null))
                            {
                                bSameConds = false;
                                break;
                            }
                            if (cond.ParameterId != null && myCond.ParameterId != null && cond.ParameterId.Value != myCond.ParameterId.Value)
                            {
                                bSameConds = false;
                                break;
                            }
                            if (cond.ElementId != null && myCond.ElementId != null && cond.ElementId.Value != myCond.ElementId.Value)
                            {
                                bSameConds = false;
                                break;
                            }
                        }
                        if (bSameConds)
                            if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem))
                                return opt;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Rebuilds Properties from Elem and reconnects each condition to it. A property is dropped
        /// when some element in Elems lacks the parameter, and it is marked Varies when some
        /// element holds a different value. Each condition then gets its selected property and
        /// value from its stored ids and OptValue, falling back to the first property, and its
        /// display text is refreshed. With no properties left, the conditions are left as they are.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(LinkedFileOpt)}.{nameof(PrepareForEdit)}");
            IsLoading = true;
            //go through all properties to sort out valid and collect enums and refs
            Properties = new ObservableCollection<PropertyModel>(ProjectTools.GetElementProperties(doc, Elem));
            //loop through all params to check for varies and remove if not used on all elems
            foreach (PropertyModel pm in Properties.ToList())
            {
                bool bRemove = false;
                foreach (Element elem in Elems)
                {
                    // The parameter is looked up by its definition. An element that
                    // lacks the parameter drops the property for the whole option.
                    Parameter param = elem.get_Parameter(pm.Parameter.Definition);
                    if (param == null)
                    {
                        Properties.Remove(pm);
                        break;
                    }
                    else
                    {
                        // Values are compared by storage type: ids by value, integers and doubles
                        // exactly, and strings by ordinal equality. The first test reads the
                        // element's storage type, the others the property's. A parameter with no
                        // storage type is never compared.
                        if (param.StorageType == StorageType.ElementId)
                        {
                            if (pm.Parameter.AsElementId().Value != param.AsElementId().Value)
                                bRemove = true;
                        }
                        else if (pm.Parameter.StorageType == StorageType.Integer)
                        {
                            if (pm.Parameter.AsInteger() != param.AsInteger())
                                bRemove = true;
                        }
                        else if (pm.Parameter.StorageType == StorageType.Double)
                        {
                            if (pm.Parameter.AsDouble() != param.AsDouble())
                                bRemove = true;
                        }
                        else if (pm.Parameter.StorageType == StorageType.String)
                        {
                            if (pm.Parameter.AsString() != param.AsString())
                                bRemove = true;
                        }
                        if (bRemove)
                        {
                            break;
                        }
                    }
                }
                // Varies is only set to true here; a property whose values agree on every element
                // keeps its existing Varies value.
                if (bRemove)
                    pm.Varies = true;
            }
            if (Properties.Count > 0)
            {
                //set the selected properties and values
                foreach (LinkedFileOptCond cni in Conditions)
                {
                    if (cni.ParameterId != null)
                    {
                        // Matches by parameter id value, and the first match becomes the selected
                        // property.
                        var tmpProperties = Properties.Where(pm => pm.Parameter.Id.Value == cni.ParameterId.Value);
                        if (tmpProperties.Count() > 0)
                        {
                            cni.SelProperty = tmpProperties.ElementAtOrDefault(0);
                            if (cni.SelProperty.Parameter.StorageType == StorageType.ElementId)
                            {
                                if (cni.ElementId != null)
                                {
                                    // For id-valued parameters, the stored element id picks the
                                    // matching entry among the property's element values. With no
                                    // match, SelElemValue is not changed.
                                    var tmpElemValues = cni.SelProperty.ElementValues.Where(tmpElem => tmpElem.Id.Value == cni.ElementId.Value);
                                    if (tmpElemValues.Count() > 0)
                                        cni.SelElemValue = tmpElemValues.ElementAtOrDefault(0);
                                }
                            }
                            else
                            {
                                if (cni.SelProperty.EnumValues.Count > 0)
                                {
                                    // OptValue is converted to an integer for each enum entry and
                                    // matched against the entry's value, so it must hold an
                                    // integer-convertible value here.
                                    var tmpEnumValues = cni.SelProperty.EnumValues.Where(tmpEnum => tmpEnum.Value == System.Convert.ToInt32(cni.OptValue));
                                    if (tmpEnumValues.Count() > 0)
                                        cni.SelEnumValue = tmpEnumValues.ElementAtOrDefault(0);
                                }
                                else
                                {
                                    // Non-enum Yes/No parameters take their checkbox value from
                                    // OptValue; other data types set nothing further.
                                    if (cni.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                                        cni.YesNoValue = Conversions.ToBoolean(cni.OptValue);
                                }
                            }
                        }
                        else
                        {
                            // The stored parameter is not among the properties, so the condition
                            // falls back to the first property and its ParameterId is overwritten.
                            cni.SelProperty = Properties[0];
                            cni.ParameterId = Properties[0].Parameter.Id;
                        }
                    }
                    else
                    {
                        // A condition without a parameter, such as the blank one the constructor
                        // adds, also starts on the first property.
                        cni.SelProperty = Properties[0];
                        cni.ParameterId = Properties[0].Parameter.Id;
                    }
                    //set conditiondisplay to display value
                    cni.UpdateConditionDisplay(doc);
                }
            }
            IsLoading = false;
        }

        /// <summary>
        /// Elem may be null. The option starts with one condition created from this option and an
        /// empty string.
        /// </summary>
        public LinkedFileOpt(Element _elem = null)
        {
            IsLoading = false;
            Elem = _elem;
            RevitLinkModel3 = new RevitLinkTypeModel();
            CADLinkModel3 = new CADLinkTypeModel();
            Properties = new ObservableCollection<PropertyModel>();
            Conditions = new ObservableCollection<LinkedFileOptCond>();
            Conditions.Add(new LinkedFileOptCond(this, ""));
        }
    }
}
