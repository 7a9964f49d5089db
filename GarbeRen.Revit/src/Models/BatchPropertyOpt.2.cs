/*
 * Holds one batch property operation as WPF dependency properties, and works out which model
 * elements it touches. GetAffectedElements rebuilds three element lists. It collects non-type
 * elements, records those whose excluded or included schema entity lists this operation's Id under
 * "GUIDS", and adds to AffectedElems each element of CategoryId that passes the filters.
 * ElementPassesAnyFilter treats filters as alternatives and the conditions inside one filter as
 * all required. Each condition is tested by the ParameterFilterMap entry for the parameter's
 * storage type. PrepareForEdit forwards a document to PropertyOpt and to every filter.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
#pragma warning disable 
namespace GarbeRen.Revit.Models
{
    public class BatchPropertyOpt : DependencyObject
    {
        /// <summary>
        /// Registered without metadata, so a new instance reports false until the property is set.
        /// </summary>
        public static DependencyProperty HasErrorsProperty = DependencyProperty.Register("HasErrors", typeof(bool), typeof(Models.BatchPropertyOpt));

        public bool HasErrors
        {
            // The stored value is a boxed bool, so the conversion only unboxes it.
            get => Conversions.ToBoolean(GetValue(HasErrorsProperty));
            set => SetValue(HasErrorsProperty, value);

        }
        /// <summary>
        /// Each instance gets a fresh Guid in the constructor. GetAffectedElements looks for that
        /// Guid in the "GUIDS" lists stored on elements to decide exclusion and inclusion.
        /// </summary>
        public static readonly DependencyProperty IdProperty = DependencyProperty.Register(nameof(Id), typeof(Guid), typeof(Models.BatchPropertyOpt));
        public Guid Id
        {
            get => (Guid)GetValue(IdProperty);
            set => SetValue(IdProperty, value);
        }
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(Models.BatchPropertyOpt));

        public string Name
        {
            get => Conversions.ToString(GetValue(NameProperty));
            set => SetValue(NameProperty, value);
        }
        /// <summary>
        /// GetAffectedElements passes this to OfCategoryId, so it must be set before elements are
        /// gathered.
        /// </summary>
        public static readonly DependencyProperty CategoryIdProperty = DependencyProperty.Register(nameof(CategoryId), typeof(ElementId), typeof(Models.BatchPropertyOpt));

        public ElementId CategoryId
        {
            get => (ElementId)GetValue(CategoryIdProperty);
            set => SetValue(CategoryIdProperty, value);
        }
        public static readonly DependencyProperty IsDisabledProperty = DependencyProperty.Register(nameof(IsDisabled), typeof(bool), typeof(Models.BatchPropertyOpt));

        public bool IsDisabled
        {
            get => Conversions.ToBoolean(GetValue(IsDisabledProperty));
            set => SetValue(IsDisabledProperty, value);
        }
        public static readonly DependencyProperty PropertyOptProperty = DependencyProperty.Register(nameof(PropertyOpt), typeof(PropertyOpt), typeof(Models.BatchPropertyOpt));

        public PropertyOpt PropertyOpt
        {
            get => (PropertyOpt)GetValue(PropertyOptProperty);
            set => SetValue(PropertyOptProperty, value);
        }
        public static DependencyProperty FiltersProperty = DependencyProperty.Register(nameof(Filters), typeof(ObservableCollection<BatchPropertyOptFilter>), typeof(Models.BatchPropertyOpt));

        public ObservableCollection<BatchPropertyOptFilter> Filters
        {
            get => (ObservableCollection<BatchPropertyOptFilter>)GetValue(FiltersProperty);
            set => SetValue(FiltersProperty, value);
        }
        public static DependencyProperty SelFilterProperty = DependencyProperty.Register(nameof(SelFilter), typeof(BatchPropertyOptFilter), typeof(Models.BatchPropertyOpt));

        public BatchPropertyOptFilter SelFilter
        {
            get => (BatchPropertyOptFilter)GetValue(SelFilterProperty);
            set => SetValue(SelFilterProperty, value);
        }
        public static DependencyProperty AffectedElemsProperty = DependencyProperty.Register(nameof(AffectedElems), typeof(ObservableCollection<Element>), typeof(Models.BatchPropertyOpt));

        public ObservableCollection<Element> AffectedElems
        {
            get => (ObservableCollection<Element>)GetValue(AffectedElemsProperty);
            set => SetValue(AffectedElemsProperty, value);
        }
        public static DependencyProperty ExcludedElemsProperty = DependencyProperty.Register(nameof(ExcludedElems), typeof(ObservableCollection<Element>), typeof(Models.BatchPropertyOpt));

        public ObservableCollection<Element> ExcludedElems
        {
            get => (ObservableCollection<Element>)GetValue(ExcludedElemsProperty);
            set => SetValue(ExcludedElemsProperty, value);
        }
        public static DependencyProperty IncludedElemsProperty = DependencyProperty.Register(nameof(IncludedElems), typeof(ObservableCollection<Element>), typeof(Models.BatchPropertyOpt));

        public ObservableCollection<Element> IncludedElems
        {
            get => (ObservableCollection<Element>)GetValue(IncludedElemsProperty);
            set => SetValue(IncludedElemsProperty, value);
        }

        /// <summary>
        /// Starts every collection empty and Name as an empty string, so callers can enumerate or
        /// add to Filters and the element lists without a null check.
        /// </summary>
        public BatchPropertyOpt()
        {
            Id = Guid.NewGuid();
            Name = "";
            Filters = new ObservableCollection<BatchPropertyOptFilter>();
            AffectedElems = new ObservableCollection<Element>();
            ExcludedElems = new ObservableCollection<Element>();
            IncludedElems = new ObservableCollection<Element>();
        }

        /// <summary>
        /// Calls PropertyOpt first and then each filter in collection order. PropertyOpt must
        /// already be assigned, because it is dereferenced here.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(PrepareForEdit)}");

            PropertyOpt.PrepareForEdit(doc);
            foreach (BatchPropertyOptFilter filter in Filters)
                filter.PrepareForEdit(doc);
        }

        /// <summary>
        /// Adds elem to targetCollection at most once, even if id appears several times in the
        /// entity's guid list. For example, a list of [x, Id, Id] adds the element once, then
        /// stops. A null or invalid entity adds nothing.
        /// </summary>
        private void AddElemIfEntityContainsId(Element elem, IEntityDao entity, Guid id, string guidField, ObservableCollection<Element> targetCollection)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(AddElemIfEntityContainsId)}");

            if (entity is object && entity.IsValid())
            {
                foreach (Guid elemId in entity.Get<IList<Guid>>(guidField))
                {
                    if (elemId == id)
                    {
                        targetCollection.Add(elem);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Returns object rather than bool; the caller converts the result with
        /// Conversions.ToBoolean.
        /// </summary>
        private delegate object ParameterFilterDelegate(Parameter p, BatchPropertyOptFilterCond cond);

        /// <summary>
        /// Covers only the ElementId, Integer, String and Double storage types. A parameter with
        /// any other storage type makes ElementPassesAnyFilter throw NotImplementedException.
        /// </summary>
        private static readonly Dictionary<StorageType, ParameterFilterDelegate> ParameterFilterMap = new Dictionary<StorageType, ParameterFilterDelegate>
        {
            {
                StorageType.ElementId,
                (p, cond) =>
                {
                    // A condition with no ElementId fails whether IsEqual is true or false.
                    // Otherwise the two ids are compared by their numeric Value.
                    if (cond.ElementId is null)
                        return false;

                    return cond.IsEqual
                        ? p.AsElementId().Value == cond.ElementId.Value
                        : p.AsElementId().Value != cond.ElementId.Value;
                }
            },
            {
                StorageType.Integer,
                (p, cond) =>
                {
                    // The condition's text must parse as an int. An unparseable value such as
                    // "abc" fails the condition even when it asks for inequality, and so does a
                    // parameter without a value.
                    if (!p.HasValue || !int.TryParse(cond.OptValue, out int optInt))
                        return false;

                    return cond.IsEqual
                        ? p.AsInteger() == optInt
                        : p.AsInteger() != optInt;
                }
            },
            {
                StorageType.String,
                (p, cond) =>
                {
                    // Both sides are lower-cased before a binary CompareString, so the match
                    // ignores case: "Wall" and "WALL" count as equal.
                    if (!p.HasValue)
                        return false;

                    return cond.IsEqual
                        ? Operators.CompareString(p.AsString().ToLower(), cond.OptValue.ToLower(), false) == 0
                        : Operators.CompareString(p.AsString().ToLower(), cond.OptValue.ToLower(), false) != 0;
                }
            },
            {
                StorageType.Double,
                (p, cond) =>
                {
                    // Compares the parameter's formatted display text, not its numeric value.
                    // OptValue must match that text apart from case, so two equal numbers written
                    // differently do not match.
                    if (!p.HasValue)
                        return false;
                    else if (cond.IsEqual)
                        return Operators.CompareString(p.AsValueString().ToLower(), cond.OptValue.ToLower(), false) == 0;
                    else
                        return Operators.CompareString(p.AsValueString().ToLower(), cond.OptValue.ToLower(), false) != 0;
                }
            }
        };

        /// <summary>
        /// Returns true as soon as one filter has all of its conditions satisfied. It returns false
        /// when no filter does, including when Filters is empty; GetAffectedElements handles the
        /// empty case itself.
        /// </summary>
        private bool ElementPassesAnyFilter(Element elem)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(ElementPassesAnyFilter)}");

            foreach (BatchPropertyOptFilter filter in Filters)
            {
                // Starts as true, so a filter with no conditions passes every element.
                bool filterValid = true;

                foreach (BatchPropertyOptFilterCond cond in filter.Conditions)
                {
                    // The condition's ParameterId is cast to BuiltInParameter, so only built-in
                    // parameters resolve; any other parameter id yields no parameter and fails
                    // the condition.
                    Parameter param = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
                    // The element lacks this parameter, so the whole filter fails and the
                    // remaining conditions are skipped.
                    if (param is null)
                    {
                        filterValid = false;
                        break;
                    }

                    // Look up the filtering logic for this StorageType
                    if (ParameterFilterMap.TryGetValue(param.StorageType, out var matchFn))
                    {
                        // The first failing condition ends this filter, and the loop moves on to
                        // the next filter.
                        if (!Conversions.ToBoolean(matchFn(param, cond)))
                        {
                            filterValid = false;
                            break;
                        }
                    }
                    else
                        throw new NotImplementedException($"No filter implemented for StorageType {param.StorageType}");
                }

                if (filterValid)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Replaces all three lists rather than clearing them. When CheckAllCategories is true,
        /// exclusion and inclusion are read from every non-type element in the document. When it is
        /// false, they are read only from elements of CategoryId.
        /// </summary>
        public void GetAffectedElements(Document doc, bool CheckAllCategories = false)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(GetAffectedElements)}");

            // Assigning new collections through the dependency properties means anything bound to
            // them receives the new lists.
            AffectedElems = new ObservableCollection<Element>();
            ExcludedElems = new ObservableCollection<Element>();
            IncludedElems = new ObservableCollection<Element>();

            // Both schemas are fetched once and reused for every element in both loops.
            var excludedSchema = SchemaProvider.ExcludeBatchOptionsSchema();
            var includedSchema = SchemaProvider.IncludeBatchOptionsSchema();

            if (CheckAllCategories)
            {
                var allElements = new FilteredElementCollector(doc)
                    .WhereElementIsNotElementType();

                foreach (Element elem in allElements)
                {
                    var elemDao = ElementDaoFactory.Create(elem);
                    // An element is checked against both schemas independently, so it can appear
                    // in ExcludedElems and IncludedElems at the same time.
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(excludedSchema), Id, "GUIDS", ExcludedElems);
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(includedSchema), Id, "GUIDS", IncludedElems);
                }
            }

            // Filtering always runs over CategoryId only, whatever CheckAllCategories says.
            var filteredCollector = new FilteredElementCollector(doc)
                     .OfCategoryId(CategoryId)
                     .WhereElementIsNotElementType();
            foreach (Element elem in filteredCollector)
            {
                bool elemPassesFilter = false;
                var dao = ElementDaoFactory.Create(elem);
                // When CheckAllCategories is true, these elements were already checked in the
                // first loop. Skipping the check here keeps them from being added to ExcludedElems
                // or IncludedElems twice.
                if (!CheckAllCategories)
                {
                    AddElemIfEntityContainsId(elem, dao.GetEntity(excludedSchema), Id, "GUIDS", ExcludedElems);
                    AddElemIfEntityContainsId(elem, dao.GetEntity(includedSchema), Id, "GUIDS", IncludedElems);
                }

                // if there are no filters, include all elements
                if (Filters.Count > 0)
                    elemPassesFilter = ElementPassesAnyFilter(elem);
                else
                {
                    elemPassesFilter = true;
                }

                // Membership in AffectedElems depends only on the filters. The excluded and
                // included lists built above are not consulted here.
                if (elemPassesFilter)
                    AffectedElems.Add(elem);
            }
        }
    }
}
