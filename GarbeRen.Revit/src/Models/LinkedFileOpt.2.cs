/*
 * Models an option tied to a Revit element as bindable dependency properties: a list of conditions
 * (rule, value, parameter and element ids), the element's properties, and link models and file
 * paths. FindDuplicate finds an already distinct option with the same element type, category and
 * an identical ordered list of conditions. PrepareForEdit loads the element's properties, flags
 * those whose values differ across Elems and drops those some element lacks. It then points each
 * condition at its property and restores the condition's selected value, with IsLoading true while
 * it runs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Models
{
    public class LinkedFileOpt : ObjectOptBase
    {
        /// <summary>
        /// Set to true only for the duration of PrepareForEdit and false otherwise.
        /// </summary>
        public bool IsLoading = false;

        /// <summary>
        /// PrepareForEdit replaces this with the properties read from Elem; the collection is empty
        /// after construction.
        /// </summary>
        public static readonly DependencyProperty PropertiesProperty = DependencyProperty.Register(nameof(Properties), typeof(ObservableCollection<PropertyModel>), typeof(LinkedFileOpt));

        public ObservableCollection<PropertyModel> Properties
        {
            get { return (ObservableCollection<PropertyModel>)GetValue(PropertiesProperty); }
            set { SetValue(PropertiesProperty, value); }
        }

        public static DependencyProperty ConditionsProperty = DependencyProperty.Register(nameof(Conditions), typeof(ObservableCollection<LinkedFileOptCond>), typeof(LinkedFileOpt));

        public ObservableCollection<LinkedFileOptCond> Conditions
        {
            get { return (ObservableCollection<LinkedFileOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }

        public EditLinkedFiledOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register(nameof(SelCond), typeof(LinkedFileOptCond), typeof(LinkedFileOpt));

        public LinkedFileOptCond SelCond
        {
            get { return (LinkedFileOptCond)GetValue(SelCondProperty); }
            set { SetValue(SelCondProperty, value); }
        }

        /// <summary>
        /// Returns the first option in DistinctOpts that matches this one, or null. Conditions are
        /// compared position by position, so the same conditions in another order, such as [A, B]
        /// against [B, A], do not match.
        /// </summary>
        public LinkedFileOpt FindDuplicate(List<LinkedFileOpt> DistinctOpts, Document doc = null, GarbeRen.Common.Models.ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(LinkedFileOpt)}.{nameof(FindDuplicate)}");

            // When no settings are given, a default ProjectSettings instance is passed to the
            // label grouping call instead.
            if (ps == null)
                ps = new GarbeRen.Common.Models.ProjectSettings();

            foreach (var itm in DistinctOpts)
            {
                // Both elements must have the same runtime type and the same category id before
                // their conditions are compared.
                if(itm.Elem.GetType().Equals(this.Elem.GetType()) && itm.Elem.Category.Id.Value == this.Elem.Category.Id.Value)
                {
                    if(itm.Conditions.Count == this.Conditions.Count)
                    {
                        bool match = true;

                        for(int i = 0; i <= itm.Conditions.Count - 1; i++)
                        {
                            LinkedFileOptCond itmCond = itm.Conditions[i];
                            LinkedFileOptCond tmpCond = this.Conditions[i];

                            // Rules are compared after lower-casing, so "ABC" and "abc" agree.
                            // OptValue must be equal under the != operator of its own type.
                            if (itmCond.Rule.ToLower() != tmpCond.Rule.ToLower() || itmCond.OptValue != tmpCond.OptValue)
                            {
                                match = false; break;
                            }
                            // A parameter or element id that is set on one side but null on the
                            // other fails the match. Two nulls count as equal, and two set ids
                            // must have the same Value.
                            if (itmCond.ParameterId == null && tmpCond.ParameterId != null)
                            { match = false; break; }
                            if (itmCond.ParameterId != null && tmpCond.ParameterId == null)
                            { match = false; break; }
                            if (itmCond.ElementId == null && tmpCond.ElementId != null)
                            { match = false; break; }
                            if (itmCond.ElementId != null && tmpCond.ElementId == null)
                            { match = false; break; }
                            if (itmCond.ParameterId != null && tmpCond.ParameterId != null)
                                if (itmCond.ParameterId.Value != tmpCond.ParameterId.Value)
                                { match = false; break; }
                            if (itmCond.ElementId != null && tmpCond.ElementId != null)
                                if (itmCond.ElementId.Value != tmpCond.ElementId.Value)
                                { match = false; break; }
                        }

                        if (match)
                        {
                            // Without a document, any condition match is accepted. With one,
                            // OptionLabelTools.GroupInPlaceOptionLabels must also return true,
                            // otherwise the search moves on to the next candidate.
                            if(doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, this.Elem, itm.Elem))
                                return itm;
                        }
                    }
                }
            }

            return null;
        }

        public static DependencyProperty RevitLinkModel3Property = DependencyProperty.Register(nameof(RevitLinkModel3), typeof(RevitLinkTypeModel), typeof(LinkedFile));

        public RevitLinkTypeModel RevitLinkModel3
        {
            get { return (RevitLinkTypeModel)GetValue(RevitLinkModel3Property); }
            set { SetValue(RevitLinkModel3Property, value); }
        }

        public static DependencyProperty CADLinkModel3Property = DependencyProperty.Register(nameof(CADLinkModel3), typeof(CADLinkTypeModel), typeof(CADLinkedFile));

        public CADLinkTypeModel CADLinkModel3
        {
            get { return (CADLinkTypeModel)GetValue(CADLinkModel3Property); }
            set { SetValue(CADLinkModel3Property, value); }
        }

        public static DependencyProperty RuleProperty = DependencyProperty.Register(nameof(Rule), typeof(string), typeof(LinkedFile));

        public static DependencyProperty FilePathProperty = DependencyProperty.Register(nameof(FilePath), typeof(string), typeof(LinkedFile));

        public static DependencyProperty UpdatedPathProperty = DependencyProperty.Register(nameof(UpdatedFilePath), typeof(string), typeof(LinkedFile));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        public string FilePath
        {
            get { return (string)GetValue(FilePathProperty); }
            set { SetValue(FilePathProperty, value); }
        }

        public string UpdatedFilePath
        {
            get { return (string)GetValue(UpdatedPathProperty); }
            set { SetValue(UpdatedPathProperty, value); }
        }

        public static DependencyProperty RevitLinkTypeProperty = DependencyProperty.Register(nameof(RevitLinkType), typeof(RevitLinkType), typeof(LinkedFileOpt));

        public RevitLinkType RevitLinkType
        {
            get { return (RevitLinkType)GetValue(RevitLinkTypeProperty); }
            set { SetValue(RevitLinkTypeProperty, value); }
        }

        public static DependencyProperty RevitLinkModelProperty = DependencyProperty.Register(nameof(RevitLinkModel), typeof(RevitLinkTypeModel), typeof(LinkedFileOpt));
        public RevitLinkTypeModel RevitLinkModel
        {
            get { return (RevitLinkTypeModel)GetValue(RevitLinkModelProperty); }
            set { SetValue(RevitLinkModelProperty, value); }
        }

        /// <summary>
        /// Fills Properties from Elem and compares each property against the same built-in
        /// parameter on every element in Elems. It then maps each condition onto a property and
        /// restores the condition's selected value.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(LinkedFileOpt)}.{nameof(PrepareForEdit)}");

            this.IsLoading = true;

            this.Properties = new ObservableCollection<PropertyModel>(ProjectTools.GetElementProperties(doc, base.Elem));

            // Iterates a copy so properties can be removed from the live collection inside the
            // loop.
            foreach (var pm in this.Properties.ToList())
            {
                bool varies = false;

                foreach (var tmpElem in this.Elems)
                {
                    // The property's parameter id is cast to BuiltInParameter for the lookup, so
                    // each element is searched by built-in parameter id.
                    var p = tmpElem.get_Parameter((BuiltInParameter)pm.Parameter.Id.Value);
                    
                    // A property that any element in Elems lacks is removed, and no further
                    // elements are checked for it.
                    if (p == null)
                    {
                        this.Properties.Remove(pm);
                        break;
                    }

                    // Values are compared by storage type with exact equality, doubles included.
                    // For example, Elem at 10.0 against Elems at 10.0 and 12.5 sets varies on the
                    // second element.
                    if (p.StorageType == StorageType.ElementId)
                    {
                        if (pm.Parameter.AsElementId().Value != p.AsElementId().Value)
                            varies = true;
                    }
                    else if (pm.Parameter.StorageType == StorageType.Integer)
                    {
                        if (pm.Parameter.AsInteger() != p.AsInteger())
                            varies = true;
                    }
                    else if (pm.Parameter.StorageType == StorageType.Double)
                    {
                        if (pm.Parameter.AsDouble() != p.AsDouble())
                            varies = true;
                    }
                    else if (pm.Parameter.StorageType == StorageType.String)
                    {
                        if (pm.Parameter.AsString() != p.AsString())
                            varies = true;
                    }

                    // The first differing element is enough, so the scan stops there.
                    if(varies)
                    {
                        break;
                    }
                }

                // Varies is only ever set to true here, never cleared.
                if (varies)
                    pm.Varies = true;
            }

            // Conditions are mapped only when at least one property exists, since the fallbacks
            // below read Properties[0].
            if (this.Properties.Count > 0)
            {
                foreach (var cni in this.Conditions)
                {
                    if (cni.ParameterId != null)
                    {
                        var pms = this.Properties
                            .Where(pm => pm.Parameter.Id.Value == cni.ParameterId.Value);

                        // The first property with the condition's parameter id becomes the
                        // condition's selection.
                        if (pms.Count() > 0)
                        {
                            cni.SelProperty = pms.ElementAtOrDefault(0);

                            // For element-id parameters, the stored ElementId is matched against
                            // the property's ElementValues. When nothing matches, SelElemValue is
                            // left as it was.
                            if (cni.SelProperty.Parameter.StorageType == StorageType.ElementId)
                            {
                                if (cni.ElementId != null)
                                {
                                    var tmpElems = cni.SelProperty.ElementValues
                                        .Where(tmpElem => tmpElem.Id.Value == cni.ElementId.Value);

                                    if (tmpElems.Count() > 0)
                                        cni.SelElemValue = tmpElems.ElementAtOrDefault(0);
                                }
                            }
                            else if (cni.SelProperty.EnumValues.Count > 0)
                            {
                                var tmpEnums = cni.SelProperty.EnumValues
                                    .Where(tmpEnum => tmpEnum.Value == System.Convert.ToInt32(cni.OptValue));

                                if (tmpEnums.Count() > 0)
                                    cni.SelEnumValue = tmpEnums.ElementAtOrDefault(0);
                            }
                            else if (cni.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                            {
                                cni.YesNoValue = Convert.ToBoolean(cni.OptValue);
                            }
                        }
                        else
                        {
                            // A parameter id that is no longer among the properties falls back to
                            // the first property. ParameterId is overwritten, so later comparisons
                            // in FindDuplicate see the new id.
                            cni.SelProperty = this.Properties[0];
                            cni.ParameterId = this.Properties[0].Parameter.Id;
                        }
                    }
                    else
                    {
                        // A condition without a parameter id also takes the first property and its
                        // id.
                        cni.SelProperty = this.Properties[0];
                        cni.ParameterId = this.Properties[0].Parameter.Id;
                    }

                    // Update the condition display after selecting the default property

                    cni.UpdateConditionDisplay(doc);
                }
            }

            this.IsLoading = false;
        }

        /// <summary>
        /// The element is optional. Every new option starts with one condition, built with this
        /// option and an empty string.
        /// </summary>
        public LinkedFileOpt(Element _elem = null)
        {
            this.IsLoading = false;

            this.Elem = _elem;
            this.RevitLinkModel3 = new RevitLinkTypeModel();
            this.CADLinkModel3 = new CADLinkTypeModel();
            this.Properties = new ObservableCollection<PropertyModel>();
            this.Conditions = new ObservableCollection<LinkedFileOptCond>();
            this.Conditions.Add(new LinkedFileOptCond(this, ""));
        }
    }
}
