/*
 * An option that targets an element through an ordered list of conditions, each a PropertyOptCond
 * that refers back to this option. FindDuplicate compares these conditions with those of other
 * options to find an equivalent one. PrepareForEdit loads the element's properties, flags those
 * whose values differ across Elems, and reattaches each stored condition to a loaded PropertyModel
 * and its value objects. IsLoading is raised during that reattachment so the conditions' change
 * callbacks leave the stored ids and values alone.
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
    public class PropertyOpt : ObjectOptBase
    {
        /// <summary>
        /// The change callbacks in PropertyOptCond read this flag and skip their side effects while
        /// it is true. PrepareForEdit resets it to false on both the normal path and the failure
        /// path.
        /// </summary>
        public bool IsLoading;

        public EditPropertyOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        // Register dependency properties to PropertyOpt

        public static readonly DependencyProperty PropertiesProperty = DependencyProperty.Register("Properties", typeof(ObservableCollection<PropertyModel>), typeof(PropertyOpt));

        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<PropertyOptCond>), typeof(PropertyOpt));

        public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(PropertyOptCond), typeof(PropertyOpt));

        // Properties

        public ObservableCollection<PropertyModel> Properties
        {
            get => (ObservableCollection<PropertyModel>)GetValue(PropertiesProperty);
            set => SetValue(PropertiesProperty, value);
        }

        public ObservableCollection<PropertyOptCond> Conditions
        {
            get => (ObservableCollection<PropertyOptCond>)GetValue(ConditionsProperty);
            set => SetValue(ConditionsProperty, value);
        }

        public PropertyOptCond SelCond
        {
            get => (PropertyOptCond)GetValue(SelCondProperty);
            set => SetValue(SelCondProperty, value);
        }

        /// <summary>
        /// Returns the first option in DistinctOpts that matches. Its element must have the same
        /// runtime type and category id as Elem, and its conditions must match at each position:
        /// the same Rule ignoring case, the same OptValue text, and ParameterId and ElementId
        /// either both absent or both present with equal values. Order matters, so [A, B] does not
        /// match [B, A]. When a document is given, OptionLabelTools.GroupInPlaceOptionLabels must
        /// also return true, otherwise the search moves on to the next option. Returns null if no
        /// option qualifies. A null ps is replaced by a new ProjectSettings.
        /// </summary>
        public PropertyOpt FindDuplicate(List<PropertyOpt> DistinctOpts, Document doc = null, ProjectSettings ps = default)
        {
            Logger.LogDebug(nameof(PropertyOpt) + "." + nameof(FindDuplicate));
            if (ps is null)
                ps = new ProjectSettings();
            foreach (PropertyOpt o1 in DistinctOpts)
            {
                // Connotations:
                // 1. Will not conflict conditions that has similar behavior but different ParameterId or ElementId
                if (!o1.Elem.GetType().Equals(Elem.GetType()) || o1.Elem.Category.Id.Value != Elem.Category.Id.Value)
                    continue; // Found no reason to still continue checking
                // Conditions are compared only by position, so lists of different length can never
                // match.
                if (o1.Conditions.Count != Conditions.Count)
                    continue; // There are some differences here
                var IsExisting = true;
                // The loop covers indices 0 to Count-1. If both options have no conditions, it
                // never runs and IsExisting stays true, so two condition-free options on the same
                // type and category count as duplicates.
                int loopTo = o1.Conditions.Count - 1;
                for (int i = 0, loopTo1 = loopTo; i <= loopTo1; i++)
                {
                    var poc1 = o1.Conditions[i];
                    var poc2 = Conditions[i];
                    // OptValue is compared as exact text, so "1" and "01" are different.
                    if (poc1.Rule.ToLower() != poc2.Rule.ToLower() || poc1.OptValue != poc2.OptValue)
                        IsExisting = false;

                    // Make sure that it does not have any ParameterId or ElementId when the other does not
                    if (poc1.ParameterId is null && poc2.ParameterId is not null || poc1.ParameterId is not null && poc2.ParameterId is null)
                        IsExisting = false;
                    if (poc1.ElementId is null && poc2.ElementId is not null || poc1.ElementId is not null && poc2.ElementId is null)
                        IsExisting = false;

                    // Make sure they have similar ParameterId if they have any
                    if (poc1.ParameterId is not null && poc2.ParameterId is not null)
                    {
                        if (poc1.ParameterId.Value != poc2.ParameterId.Value)
                            IsExisting = false;
                    }
                    // Make sure they have similar ElementId if they have any
                    if (poc1.ElementId is not null && poc2.ElementId is not null)
                    {
                        if (poc1.ElementId.Value != poc2.ElementId.Value)
                            IsExisting = false;
                    }
                    // The first mismatching condition is enough to reject this candidate.
                    if (!IsExisting)
                        break;
                }

                if (IsExisting)
                {
                    // Without a document the condition match alone decides. With one, the label
                    // check can still reject the match.
                    if (doc is null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, o1.Elem))
                        return o1;
                }
            }
            return null;
        }

        /// <summary>
        /// Needs Elem and Elems to be set. Properties is rebuilt from
        /// ProjectTools.GetElementProperties for Elem. Each property is then looked up on every
        /// element in Elems by casting its parameter id to BuiltInParameter. A property whose
        /// lookup returns null or throws on any element is removed, so only parameters shared by
        /// all the elements stay editable. The conditions are then reattached to the surviving
        /// properties.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug(nameof(PropertyOpt) + "." + nameof(PrepareForEdit));
            try
            {
                IsLoading = true;
                Properties = new ObservableCollection<PropertyModel>(ProjectTools.GetElementProperties(doc, Elem));
                // Works over a snapshot taken with ToList, because Properties.Remove inside the
                // loop would otherwise change the collection being enumerated.
                foreach (var pm in Properties.ToList())
                {
                    {
                        var withBlock = pm;
                        var Varies = false;
                        foreach (var ei in Elems)
                        {
                            try
                            {
                                var ParamValue = ei.get_Parameter((BuiltInParameter)withBlock.Parameter.Id.Value);
                                if (ParamValue is null)
                                {
                                    Properties.Remove(pm);
                                    break;
                                }
                                // ElementId values are compared by id value. Integers, doubles and
                                // strings are compared by exact equality, so two doubles that
                                // differ only in the last digit count as varying.
                                if (ParamValue.StorageType == StorageType.ElementId)
                                {
                                    if (withBlock.Parameter.AsElementId().Value != ParamValue.AsElementId().Value)
                                        Varies = true;
                                }
                                else if (withBlock.Parameter.StorageType == StorageType.Integer)
                                {
                                    if (withBlock.Parameter.AsInteger() != ParamValue.AsInteger())
                                        Varies = true;
                                }
                                else if (withBlock.Parameter.StorageType == StorageType.Double)
                                {
                                    if (withBlock.Parameter.AsDouble() != ParamValue.AsDouble())
                                        Varies = true;
                                }
                                else if (withBlock.Parameter.StorageType == StorageType.String)
                                {
                                    if (withBlock.Parameter.AsString() != ParamValue.AsString())
                                        Varies = true;
                                }
                                // One differing element is enough to flag the property, so the
                                // remaining elements are skipped.
                                if (Varies)
                                {
                                    break;
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                                Properties.Remove(pm);
                                break;
                            }
                        }
                        if (Varies)
                            pm.Varies = true;
                    }
                }
                // Conditions are only reattached when at least one property survived, because the
                // fallback below uses Properties[0].
                if (Properties.Count > 0)
                {
                    {
                        var withBlock1 = Conditions;
                        foreach (var cno in withBlock1)
                        {
                            try
                            {
                                if (cno.ParameterId is not null)
                                {
                                    // The property is found by parameter id, and the first match
                                    // is used.
                                    var pml = Properties.Where(pm => pm.Parameter.Id.Value == cno.ParameterId.Value);
                                    if (pml.Count() > 0)
                                    {
                                        cno.SelProperty = pml.ElementAtOrDefault(0);
                                        // The value is restored by kind. For an ElementId
                                        // parameter, the element with the stored ElementId is
                                        // found in ElementValues. Otherwise, if the property has
                                        // enum entries, the entry whose Value equals OptValue read
                                        // as an integer is used: for example, OptValue "2" with
                                        // entries 1, 2 and 3 selects the entry with Value 2.
                                        // Otherwise a Yes/No parameter turns OptValue, which the
                                        // callbacks store as "0" or "1", into a bool. An empty
                                        // OptValue makes Convert.ToInt32 throw, and the catch
                                        // below handles it.
                                        if (cno.SelProperty.Parameter.StorageType == StorageType.ElementId)
                                        {
                                            if (cno.ElementId is not null)
                                            {
                                                var elc = cno.SelProperty.ElementValues.Where(tmpElem => tmpElem.Id.Value == cno.ElementId.Value);
                                                if (elc.Count() > 0)
                                                    cno.SelElemValue = elc.ElementAtOrDefault(0);
                                            }
                                        }
                                        else if (cno.SelProperty.EnumValues.Count > 0)
                                        {
                                            var enc = cno.SelProperty.EnumValues.Where(tmpEnum => tmpEnum.Value == Convert.ToInt32(cno.OptValue));
                                            if (enc.Count() > 0)
                                                cno.SelEnumValue = enc.ElementAtOrDefault(0);
                                        }
                                        else if (cno.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                                            cno.YesNoValue = Conversions.ToBoolean(cno.OptValue);
                                    }
                                    else
                                    {
                                        // The stored parameter is not among the surviving
                                        // properties. The condition moves to the first property,
                                        // and its ParameterId is overwritten to match, while
                                        // OptValue and ElementId keep their old values.
                                        cno.SelProperty = Properties[0];
                                        cno.ParameterId = Properties[0].Parameter.Id;
                                    }
                                }
                                else
                                {
                                    // A condition with no parameter yet, such as the one added by
                                    // the constructor, starts on the first property.
                                    cno.SelProperty = Properties[0];
                                    cno.ParameterId = Properties[0].Parameter.Id;
                                }
                                // The display text is rebuilt from the ids restored above, using
                                // the document to resolve any referenced element.
                                cno.UpdateConditionDisplay(doc);
                            }
                            catch (Exception ex)
                            {
                                // A failure in one condition is logged and skips only that
                                // condition's display update. The remaining conditions are still
                                // processed.
                                Logger.LogWarning(ex);
                            }
                        }
                    }
                }

                IsLoading = false;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                IsLoading = false;
            }
        }

        // Constructor

        public PropertyOpt(Element _elem = null)
        {
            // The constructor adds one condition with an empty rule that refers back to this
            // option. That back-reference is what lets its change callbacks read IsLoading. Elem
            // may be null here.
            IsLoading = false;
            Elem = _elem;
            Properties = new ObservableCollection<PropertyModel>();
            Conditions = new ObservableCollection<PropertyOptCond>();
            Conditions.Add(new PropertyOptCond(this, ""));
        }
    }
}
