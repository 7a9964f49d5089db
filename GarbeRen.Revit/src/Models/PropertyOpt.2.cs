/*
 * Describes one property option: an element, its editable parameters and an ordered list of
 * conditions, each pointing back at this option. FindDuplicate compares the option against already
 * collected distinct options by element type, category and condition by condition. PrepareForEdit
 * loads the element's parameters, flags those whose values differ across Elems, and restores each
 * condition's selected parameter and value. It raises IsLoading for the duration, so the change
 * callbacks in PropertyOptCond do not wipe the stored ids and values while the selections are
 * written back.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Logging;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Represents an option for a Property, including its properties, conditions, and selected conditions. Used for displaying and editing properties in the
    //  PROPERTIES DataGrid of ProjectSetupWindow
    /// </summary>
    public class PropertyOpt: ObjectOptBase
    {
        /// <summary>
        /// While true, the PropertyOptCond callbacks skip their work, so SelProperty, SelElemValue,
        /// SelEnumValue and YesNoValue can be set from stored data without clearing ParameterId,
        /// ElementId or OptValue.
        /// </summary>
        public bool IsLoading;
        public EditPropertyOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        public static readonly DependencyProperty PropertiesProperty = DependencyProperty.Register("Properties", typeof(ObservableCollection<PropertyModel>), typeof(PropertyOpt));
        public ObservableCollection<PropertyModel> Properties
        {
            get => (ObservableCollection<PropertyModel>)GetValue(PropertiesProperty);
            set => SetValue(PropertiesProperty, value);
        }

        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<PropertyOptCond>), typeof(PropertyOpt));
        public ObservableCollection<PropertyOptCond> Conditions
        {
            get => (ObservableCollection<PropertyOptCond>)GetValue(ConditionsProperty);
            set => SetValue(ConditionsProperty, value);
        }

        // Tracks the selected condition
        public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(PropertyOptCond), typeof(PropertyOpt));
        public PropertyOptCond SelCond
        {
            get => (PropertyOptCond)GetValue(SelCondProperty);
            set => SetValue(SelCondProperty, value);
        }

        // Finds if the Current PropertyOpt has a Duplicate in the List of Unique Option Conditions.
        // Returns the Unique PropertyOpt if a match is found.
        public PropertyOpt? FindDuplicate(List<PropertyOpt> DistinctOpts, Document? doc = null, GarbeRen.Common.Models.ProjectSettings? ps = null)
        {
            GarbeRen.Revit.Logging.Logger.LogDebug($"{nameof(PropertyOpt)}.{nameof(FindDuplicate)}");
            // A default ProjectSettings is supplied so the label check below always has settings
            // to read.
            ps ??= new GarbeRen.Common.Models.ProjectSettings();
            // Returns the first entry in DistinctOpts that passes every check, or null when none
            // does or the list is empty.
            foreach (PropertyOpt po in DistinctOpts)
            {
                // Only options whose element has the same .NET type and the same category id are
                // compared further.
                if (po.Elem.GetType().Equals(Elem.GetType()) && po.Elem.Category.Id.Value == Elem.Category.Id.Value)
                {
                    // Conditions are compared by position, so the same conditions in a different
                    // order do not count as a duplicate.
                    if (po.Conditions.Count == Conditions.Count)
                    {
                        bool isDuplicate = true;
                        for (int i = 0; i <= po.Conditions.Count - 1; i++)
                        {
                            PropertyOptCond condition = po.Conditions[i];
                            PropertyOptCond currentCondition = Conditions[i];
                            // Rules match case-insensitively, but OptValue must match exactly:
                            // rules "Door" and "door" with values "1" and "1" pass, while values
                            // "1" and "01" do not.
                            if (condition.Rule.ToLower() != currentCondition.Rule.ToLower() || condition.OptValue != currentCondition.OptValue)
                            {
                                isDuplicate = false;
                                break;
                            }
                            // A null id on one side and a set id on the other ends the match; two
                            // null ids pass, and two set ids are compared by value below.
                            if (condition.ParameterId == null && currentCondition.ParameterId != null || condition.ParameterId != null && currentCondition.ParameterId == null)
                            {
                                isDuplicate = false;
                                break;
                            }
                            if (condition.ElementId == null && currentCondition.ElementId != null || condition.ElementId != null && currentCondition.ElementId == null)
                            {
                                isDuplicate = false;
                                break;
                            }
                            if (condition.ParameterId != null && currentCondition.ParameterId != null && condition.ParameterId.Value != currentCondition.ParameterId.Value)
                            {
                                isDuplicate = false;
                                break;
                            }
                            if (condition.ElementId != null && currentCondition.ElementId != null && condition.ElementId.Value != currentCondition.ElementId.Value)
                            {
                                isDuplicate = false;
                                break;
                            }
                        }
                        if (isDuplicate)
                        {
                            // Without a document, any structural match is returned. With one,
                            // OptionLabelTools.GroupInPlaceOptionLabels must also approve the
                            // pair; otherwise the search moves on to the next candidate.
                            if (doc is null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, po.Elem))
                            {
                                return po;
                            }
                        }
                    }
                }
            }
            return null;
        }

        public void PrepareForEdit(Document doc)
        {
            GarbeRen.Revit.Logging.Logger.LogDebug($"{nameof(PropertyOpt)}.{nameof(PrepareForEdit)}");
            try
            {
                // Set before any selections are written so the PropertyOptCond callbacks leave the
                // stored ids and values alone; it is cleared at the end and in the outer catch.
                IsLoading = true;
                Properties = new ObservableCollection<PropertyModel>(ProjectTools.GetElementProperties(doc, Elem));
                // ToList iterates over a snapshot, so parameters can be removed from Properties
                // inside the loop without invalidating the enumeration.
                foreach (PropertyModel p in Properties.ToList())
                {
                    bool Varies = false;
                    foreach (Element elem in Elems)
                    {
                        try
                        {
                            // The parameter id is cast to BuiltInParameter and looked up on each
                            // element in Elems; if any element lacks it, the parameter is dropped
                            // from Properties altogether.
                            Parameter? param = elem.get_Parameter((BuiltInParameter)p.Parameter.Id.Value);
                            if (param is null)
                            {
                                Properties.Remove(p);
                                break;
                            }
                            // Each element's value is compared with the value on Elem's parameter
                            // according to storage type. The first difference sets Varies and
                            // stops the check, so Marks "A", "A", "B" on three elements flag the
                            // property at the third element.
                            if (param.StorageType == StorageType.ElementId)
                            {
                                if (p.Parameter.AsElementId().Value != param.AsElementId().Value)
                                    Varies = true;
                            }
                            else if (p.Parameter.StorageType == StorageType.Integer)
                            {
                                if (p.Parameter.AsInteger() != param.AsInteger())
                                    Varies = true;
                            }
                            else if (p.Parameter.StorageType == StorageType.Double)
                            {
                                if (p.Parameter.AsDouble() != param.AsDouble())
                                    Varies = true;
                            }
                            else if (p.Parameter.StorageType == StorageType.String)
                            {
                                if (p.Parameter.AsString() != param.AsString())
                                    Varies = true;
                            }
                            if (Varies)
                            {
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A parameter that cannot be read on one of the elements is logged and
                            // removed rather than shown.
                            Exception exception1 = ex;
                            GarbeRen.Revit.Logging.Logger.LogWarning(exception1);
                            Properties.Remove(p);
                            break;  // Skip this parameter if there's an issue accessing it
                        }
                    }
                    if (Varies)
                        p.Varies = true;
                }

                // Conditions are only restored when at least one property remains, since the
                // fallbacks below use Properties[0].
                if (Properties.Count > 0)
                {
                    foreach (PropertyOptCond cno in Conditions)
                    {
                        try
                        {
                            if (cno.ParameterId is object)
                            {
                                // The stored ParameterId is matched against the loaded properties
                                // by id value, and the first match becomes the selected property.
                                IEnumerable<PropertyModel> tmpPMs = Properties.Where(pm => pm.Parameter.Id.Value == cno.ParameterId.Value);
                                if (tmpPMs.Count() > 0)
                                {
                                    cno.SelProperty = tmpPMs.ElementAtOrDefault(0);
                                    // For ElementId-typed parameters, the chosen element is
                                    // restored from ElementValues by id. Other parameters restore
                                    // either an enum choice or a Yes/No flag from OptValue.
                                    if (cno.SelProperty.Parameter.StorageType == StorageType.ElementId)
                                    {
                                        if (cno.ElementId is object)
                                        {
                                            IEnumerable<Element> tmpEnums = cno.SelProperty.ElementValues.Where(tmpElem => tmpElem.Id.Value == cno.ElementId.Value);
                                            if (tmpEnums.Count() > 0)
                                                cno.SelElemValue = tmpEnums.ElementAtOrDefault(0);
                                        }
                                    }
                                    else
                                    {
                                        if (cno.SelProperty.EnumValues.Count > 0)
                                        {
                                            // Convert.ToInt32 throws on an OptValue that is not a
                                            // whole number, such as an empty string; the catch
                                            // below logs this and moves on to the next condition.
                                            IEnumerable<EnumModel> tmpEnums = cno.SelProperty.EnumValues.Where(tmpEnum => tmpEnum.Value == Convert.ToInt32(cno.OptValue));
                                            if (tmpEnums.Count() > 0)
                                                cno.SelEnumValue = tmpEnums.ElementAtOrDefault(0);
                                        }
                                        else if (cno.SelProperty.Parameter.Definition.GetDataType() == Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo)
                                            cno.YesNoValue = Conversions.ToBoolean(cno.OptValue);
                                    }
                                }
                                else
                                {
                                    // If the stored parameter is no longer among Properties, or if
                                    // no parameter was stored (branch below), the condition falls
                                    // back to the first property and adopts its id.
                                    cno.SelProperty = Properties[0];
                                    cno.ParameterId = Properties[0].Parameter.Id;
                                }
                            }
                            else
                            {
                                cno.SelProperty = Properties[0];
                                cno.ParameterId = Properties[0].Parameter.Id;
                            }
                            // The display text is rebuilt with the document so that element values
                            // show their current names.
                            cno.UpdateConditionDisplay(doc);
                        }
                        catch (Exception ex)
                        {
                            // A failure in one condition is logged and does not stop the remaining
                            // conditions.
                            Exception exception1 = ex;
                            GarbeRen.Revit.Logging.Logger.LogWarning(exception1);
                        }
                    }
                }
                IsLoading = false;

            }
            catch (Exception ex)
            {
                // Any failure outside the per-item handlers still clears IsLoading, so later user
                // edits reach the callbacks again.
                Exception exception1 = ex;
                GarbeRen.Revit.Logging.Logger.LogWarning(exception1);
                IsLoading = false;
            }
        }

        /// <summary>
        /// Starts with one condition whose rule is empty. Passing this as the condition's
        /// PropertyOpt gives it the back reference its callbacks read.
        /// </summary>
        public PropertyOpt(Element? _elem = null)
        {
            IsLoading = false;
            Elem = _elem;
            Properties = new ObservableCollection<PropertyModel>();
            Conditions = new ObservableCollection<PropertyOptCond>();
            Conditions.Add(new PropertyOptCond(this, ""));
        }
    }
}
