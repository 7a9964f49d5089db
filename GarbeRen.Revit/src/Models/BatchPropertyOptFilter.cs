/*
 * Holds one filter of a batch property option: a list of conditions that must all hold, plus a
 * readable summary string. PrepareForEdit matches each stored condition against the parent
 * PropertyOpt's property list and restores the selected property, element, enum or yes/no value
 * from the stored ids and OptValue text. UpdateFilterDisplay then turns the conditions into a
 * SQL-like summary. The summary reads parameter names from the parent's sample element through
 * each condition's own back-reference.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class BatchPropertyOptFilter : DependencyObject
    {
        #region BatchPropertyOpt DependencyProperty
        /// <summary>
        /// PrepareForEdit sets this to true for as long as it is restoring condition selections.
        /// </summary>
        public bool IsLoading;
        public static DependencyProperty BatchPropertyOptProperty = DependencyProperty.Register("BatchPropertyOpt", typeof(BatchPropertyOpt), typeof(BatchPropertyOptFilter));
        public BatchPropertyOpt BatchPropertyOpt
        {
            get
            {
                return (BatchPropertyOpt)GetValue(BatchPropertyOptProperty);
            }

            set
            {
                SetValue(BatchPropertyOptProperty, value);
            }
        }
        #endregion BatchPropertyOpt DependencyProperty

        #region Conditions DependencyProperty
        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<BatchPropertyOptFilterCond>), typeof(BatchPropertyOptFilter));
        public ObservableCollection<BatchPropertyOptFilterCond> Conditions
        {
            get
            {
                return (ObservableCollection<BatchPropertyOptFilterCond>)GetValue(ConditionsProperty);
            }

            set
            {
                SetValue(ConditionsProperty, value);
            }
        }
        #endregion Conditions DependencyProperty
        #region FilterDisplay DependencyProperty
        public static DependencyProperty FilterDisplayProperty = DependencyProperty.Register("FilterDisplay", typeof(string), typeof(BatchPropertyOptFilter));
        public string FilterDisplay
        {
            get
            {
                return Conversions.ToString(GetValue(FilterDisplayProperty));
            }

            set
            {
                SetValue(FilterDisplayProperty, value);
            }
        }
        #endregion FilterDisplay DependencyProperty
        #region ---------- PrepareForEdit ---------- 
        /// <summary>
        /// If the parent PropertyOpt has no properties, the conditions are left unchanged and only
        /// the display is rebuilt.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilter)}.{nameof(PrepareForEdit)}");
            this.IsLoading = true;
            var propertyItems = BatchPropertyOpt.PropertyOpt.Properties;
            if (propertyItems.Count > 0)
            {
                for (var index = 0; index <= this.Conditions.Count - 1; index++)
                {
                    var cond = this.Conditions[index];
                    if (cond.ParameterId is not null)
                    {
                        // Matching is by parameter id value, and when more than one property has
                        // the id, the first match wins.
                        var selProp = (from pm in propertyItems
                                       where pm.Parameter.Id.Value == cond.ParameterId.Value
                                       select pm);
                        if (Enumerable.Count(selProp) > 0)
                        {
                            cond.SelProperty = Enumerable.ElementAtOrDefault(selProp, 0);
                            // ElementId parameters restore SelElemValue from the property's
                            // ElementValues by id; if no value matches, SelElemValue is left
                            // unchanged.
                            if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId)
                            {
                                if (cond.ElementId is not null)
                                {
                                    var elemValue = (from tmpElem in cond.SelProperty.ElementValues
                                                     where tmpElem.Id.Value == cond.ElementId.Value
                                                     select tmpElem);
                                    if (Enumerable.Count(elemValue) > 0)
                                        cond.SelElemValue = Enumerable.ElementAtOrDefault(elemValue, 0);
                                }
                            }
                            else if (cond.SelProperty.EnumValues.Count > 0)
                            {
                                var enumValue = (from tmpEnum in cond.SelProperty.EnumValues
                                                 where tmpEnum.Value == Convert.ToInt32(cond.OptValue)
                                                 select tmpEnum);
                                if (Enumerable.Count(enumValue) > 0)
                                    cond.SelEnumValue = Enumerable.ElementAtOrDefault(enumValue, 0);
                            }
                            else if (cond.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                                cond.YesNoValue = Conversions.ToBoolean(cond.OptValue);
                        }
                        else
                        {
                            // A condition whose parameter is no longer in the property list is
                            // reset to the first property, so its ParameterId changes as well.
                            cond.SelProperty = propertyItems[0];
                            cond.ParameterId = propertyItems[0].Parameter.Id;
                        }
                    }
                    else
                    {
                        cond.SelProperty = propertyItems[0];
                        cond.ParameterId = propertyItems[0].Parameter.Id;
                    }
                }
            }
            UpdateFilterDisplay(doc);
            this.IsLoading = false;
        }
        #endregion ---------- PrepareForEdit ---------- 
        #region ---------- UpdateFilterDisplay ---------- 
        /// <summary>
        /// Builds the summary from the conditions in order; for example, two conditions give "WHERE
        /// A = x AND B &lt;&gt; Fam: T". Without a document, ElementId values are named from
        /// SelElemValue, not looked up.
        /// </summary>
        public void UpdateFilterDisplay(Document doc = null)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilter)}.{nameof(UpdateFilterDisplay)}");
            var disp = "";
            foreach (var cond in this.Conditions)
            {
                // The first condition opens with "WHERE " and each later one adds " AND ". A
                // condition with a null or invalid ParameterId still adds this connector but
                // nothing after it.
                if (string.IsNullOrEmpty(disp))
                    disp = "WHERE ";
                else
                    disp += " AND ";
                if (cond.ParameterId is not null && cond.ParameterId != ElementId.InvalidElementId)
                {
                    var sampleElem = cond.BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem;
                    // Negative ids are treated as built-in parameters, and other ids are found by
                    // searching the sample element's parameters.
                    var param = cond.ParameterId.Value < 0
                        ? sampleElem.get_Parameter((BuiltInParameter)cond.ParameterId.Value)
                        : sampleElem.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id.Value == cond.ParameterId.Value);
                    disp += param.Definition.Name;
                    if (cond.IsEqual)
                        disp += " = ";
                    else
                        disp += " <> ";
                    if (param.StorageType == StorageType.ElementId)
                    {
                        if (cond.ElementId is not null && cond.ElementId != ElementId.InvalidElementId)
                        {
                            Element elem;
                            if (doc is null)
                                elem = cond.SelElemValue;
                            else
                                elem = doc.GetElement(cond.ElementId);
                            var type = elem as ElementType;
                            // Element types are shown as "FamilyName: Name", other elements by
                            // Name, and an element that cannot be resolved as "?".
                            if (type is not null)
                                disp += type.FamilyName + ": " + type.Name;
                            else
                                disp += elem is null ? "?" : elem.Name;
                        }
                        else
                            disp += "?";
                    }
                    else
                        disp += cond.OptValue;
                }
            }

            this.FilterDisplay = disp;
        }
        #endregion ---------- UpdateFilterDisplay ---------- 
        #region ---------- Contructor ---------- 
        /// <summary>
        /// All four fields are set here, so Conditions can be enumerated as soon as the filter is
        /// created.
        /// </summary>
        public BatchPropertyOptFilter(BatchPropertyOpt bpo)
        {
            this.IsLoading = false;
            this.BatchPropertyOpt = bpo;
            this.Conditions = [];
            this.FilterDisplay = "";
        }
        #endregion ---------- Contructor ---------- 
    }
}
