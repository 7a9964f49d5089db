/*
 * Finds which elements in a Revit document are affected by a batch property option and records
 * which elements carry include or exclude markers for it. The option holds a category, a
 * PropertyOpt and a list of filters, all exposed as WPF dependency properties. GetAffectedElements
 * scans the category and keeps each element that passes the filters. PrepareForEdit passes the
 * document down to the PropertyOpt and every filter before editing. The three element lists are
 * rebuilt on each scan, and the constructor makes sure every collection exists before either
 * method enumerates it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class BatchPropertyOpt : DependencyObject
    {
        #region HasErrors DependencyProperty
        /// <summary>
        /// Registered without metadata, so an unset value reads as false.
        /// </summary>
        public static DependencyProperty HasErrorsProperty = DependencyProperty.Register("HasErrors", typeof(bool), typeof(BatchPropertyOpt));
        public bool HasErrors
        {
            get
            {
                return Conversions.ToBoolean(GetValue(HasErrorsProperty));
            }
            set
            {
                SetValue(HasErrorsProperty, value);
            }
        }
        #endregion HasErrors DependencyProperty
        #region Id DependencyProperty
        /// <summary>
        /// GetAffectedElements looks for this value in the GUIDS list stored on an element's
        /// include or exclude entity; the constructor gives each new instance a fresh Guid.
        /// </summary>
        public static readonly DependencyProperty IdProperty = DependencyProperty.Register("Id", typeof(Guid), typeof(BatchPropertyOpt));
        public Guid Id
        {
            get
            {
                return (Guid)GetValue(IdProperty);
            }
            set
            {
                SetValue(IdProperty, value);
            }
        }
        #endregion Id DependencyProperty
        #region Name DependencyProperty
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(BatchPropertyOpt));
        public string Name
        {
            get
            {
                return Conversions.ToString(GetValue(NameProperty));
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }
        #endregion Name DependencyProperty
        #region CategoryId DependencyProperty
        /// <summary>
        /// Bounds the main scan in GetAffectedElements: only non-type elements of this category can
        /// end up in AffectedElems.
        /// </summary>
        public static readonly DependencyProperty CategoryIdProperty = DependencyProperty.Register("CategoryId", typeof(ElementId), typeof(BatchPropertyOpt));
        public ElementId CategoryId
        {
            get
            {
                return (ElementId)GetValue(CategoryIdProperty);
            }
            set
            {
                SetValue(CategoryIdProperty, value);
            }
        }
        #endregion CategoryId DependencyProperty
        #region IsDisabled DependencyProperty
        public static readonly DependencyProperty IsDisabledProperty = DependencyProperty.Register("IsDisabled", typeof(bool), typeof(BatchPropertyOpt));
        public bool IsDisabled
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsDisabledProperty));
            }
            set
            {
                SetValue(IsDisabledProperty, value);
            }
        }
        #endregion IsDisabled DependencyProperty
        #region PropertyOpt DependencyProperty
        public static readonly DependencyProperty PropertyOptProperty = DependencyProperty.Register("PropertyOpt", typeof(PropertyOpt), typeof(BatchPropertyOpt));
        public PropertyOpt PropertyOpt
        {
            get
            {
                return (PropertyOpt)GetValue(PropertyOptProperty);
            }
            set
            {
                SetValue(PropertyOptProperty, value);
            }
        }
        #endregion PropertyOpt DependencyProperty
        #region Filters DepencyProperty
        /// <summary>
        /// Filters combine with OR, and the conditions inside one filter combine with AND; an empty
        /// list makes every scanned element affected.
        /// </summary>
        public static DependencyProperty FiltersProperty = DependencyProperty.Register("Filters",
            typeof(ObservableCollection<BatchPropertyOptFilter>), typeof(BatchPropertyOpt));
        public ObservableCollection<BatchPropertyOptFilter> Filters
        {
            get
            {
                return (ObservableCollection<BatchPropertyOptFilter>)GetValue(FiltersProperty);
            }
            set
            {
                SetValue(FiltersProperty, value);
            }
        }
        #endregion Filters DepencyProperty
        #region SelFilter DependencyProperty
        public static DependencyProperty SelFilterProperty = DependencyProperty.Register("SelFilter",
            typeof(BatchPropertyOptFilter), typeof(BatchPropertyOpt));
        public BatchPropertyOptFilter SelFilter
        {
            get
            {
                return (BatchPropertyOptFilter)GetValue(SelFilterProperty);
            }
            set
            {
                SetValue(SelFilterProperty, value);
            }
        }
        #endregion SelFilter DependencyProperty
        #region AffectedElems DependencyProperty
        /// <summary>
        /// Replaced with a new empty collection at the start of every GetAffectedElements call, so
        /// bound views should follow the property rather than keep the old instance.
        /// </summary>
        public static DependencyProperty AffectedElemsProperty = DependencyProperty.Register("AffectedElems",
            typeof(ObservableCollection<Element>), typeof(BatchPropertyOpt));
        public ObservableCollection<Element> AffectedElems
        {
            get
            {
                return (ObservableCollection<Element>)GetValue(AffectedElemsProperty);
            }
            set
            {
                SetValue(AffectedElemsProperty, value);
            }
        }
        #endregion AffectedElems DependencyProperty

        #region ExcludedElems DependencyProperty
        /// <summary>
        /// Elements whose exclude entity lists this option's Id; filled separately from
        /// AffectedElems and never removed from it by this class.
        /// </summary>
        public static DependencyProperty ExcludedElemsProperty = DependencyProperty.Register("ExcludedElems",
            typeof(ObservableCollection<Element>), typeof(BatchPropertyOpt));
        public ObservableCollection<Element> ExcludedElems
        {
            get
            {
                return (ObservableCollection<Element>)GetValue(ExcludedElemsProperty);
            }
            set
            {
                SetValue(ExcludedElemsProperty, value);
            }
        }
        #endregion ExcludedElems DependencyProperty
        #region IncludedElems DependencyProperty
        public static DependencyProperty IncludedElemsProperty = DependencyProperty.Register("IncludedElems",
            typeof(ObservableCollection<Element>), typeof(BatchPropertyOpt));
        public ObservableCollection<Element> IncludedElems
        {
            get
            {
                return (ObservableCollection<Element>)GetValue(IncludedElemsProperty);
            }
            set
            {
                SetValue(IncludedElemsProperty, value);
            }
        }
        #endregion IncludedElems DependencyProperty
        /// <summary>
        /// PropertyOpt is prepared before the filters, which read its Properties list while
        /// resolving their conditions; PropertyOpt must be non-null here.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(PrepareForEdit)}");
            PropertyOpt.PrepareForEdit(doc);
            foreach (var filter in Filters)
                filter.PrepareForEdit(doc);
        }
        /// <summary>
        /// Adds elem at most once: the loop stops at the first matching Guid, so a GUIDS list
        /// holding the Id twice still adds one entry. A null or invalid entity adds nothing.
        /// </summary>
        private void AddElemIfEntityContainsId(Element elem, IEntityDao entity, Guid id, string guidField, ObservableCollection<Element> targetCollection)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(AddElemIfEntityContainsId)}");
            if (entity is not null && entity.IsValid())
            {
                foreach (var guid in entity.Get<System.Collections.Generic.IList<Guid>>(guidField))
                {
                    if (guid == id)
                    {
                        targetCollection.Add(elem);
                        break;
                    }
                }
            }
        }
        /// <summary>
        /// Returns a boxed bool, which the caller negates with Operators.NotObject.
        /// </summary>
        private delegate object ParameterFilterDelegate(Parameter p, BatchPropertyOptFilterCond cond);
        /// <summary>
        /// One comparer per parameter storage type. A null condition ElementId fails under both =
        /// and &lt;&gt;. So does a string or double parameter with no value. Text is lowered and
        /// compared ordinally, so "Wall" matches "wall". Doubles are compared as their formatted
        /// value string, so OptValue must match that formatting rather than the raw number.
        /// An integer parameter with no value, or a non-numeric OptValue, fails both tests.
        /// </summary>
        private static readonly System.Collections.Generic.Dictionary<StorageType, ParameterFilterDelegate> ParameterFilterMap =
            new()
            {
                { StorageType.ElementId, (p, cond) => cond.ElementId is null ? false :
                    cond.IsEqual
                        ? p.AsElementId().Value == cond.ElementId.Value
                        : p.AsElementId().Value != cond.ElementId.Value },
                { StorageType.Integer, (p, cond) => !p.HasValue || !int.TryParse(cond.OptValue, out var optInt) ? false :
                    cond.IsEqual
                        ? p.AsInteger() == optInt
                        : p.AsInteger() != optInt },
                { StorageType.String, (p, cond) => !p.HasValue ? false :
                    cond.IsEqual
                        ? string.CompareOrdinal(p.AsString().ToLower(), cond.OptValue.ToLower()) == 0
                        : string.CompareOrdinal(p.AsString().ToLower(), cond.OptValue.ToLower()) != 0 },
                { StorageType.Double, (p, cond) => !p.HasValue ? false :
                    cond.IsEqual
                        ? string.CompareOrdinal(p.AsValueString().ToLower(), cond.OptValue.ToLower()) == 0
                        : string.CompareOrdinal(p.AsValueString().ToLower(), cond.OptValue.ToLower()) != 0 }
            };
        /// <summary>
        /// Returns true as soon as one filter has all of its conditions pass, and false if every
        /// filter fails or there are no filters at all.
        /// </summary>
        private bool ElementPassesAnyFilter(Element elem)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(ElementPassesAnyFilter)}");
            foreach (var filter in Filters)
            {
                // A filter with no conditions keeps this true and so accepts the element.
                var filterResult = true;
                foreach (var cond in filter.Conditions)
                {
                    // The condition's id is cast to BuiltInParameter, so the lookup goes through
                    // get_Parameter(BuiltInParameter); when the element returns no parameter, the
                    // whole filter fails and the next filter is tried.
                    var param = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
                    if (param is null)
                    {
                        filterResult = false;
                        break;
                    }
                    ParameterFilterDelegate filterDel = null;
                    // A storage type with no entry in ParameterFilterMap, such as
                    // StorageType.None, stops the scan with NotImplementedException instead of
                    // failing the filter quietly.
                    if (ParameterFilterMap.TryGetValue(param.StorageType, out filterDel))
                    {
                        if (Conversions.ToBoolean(Operators.NotObject(filterDel(param, cond))))
                        {
                            filterResult = false;
                            break;
                        }
                    }
                    else
                        throw new NotImplementedException($"No filter implemented for StorageType {param.StorageType}");
                }
                if (filterResult is true)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Fills AffectedElems from the category scan and fills ExcludedElems and IncludedElems
        /// from the include and exclude schema entities. With CheckAllCategories set, the marker
        /// lists come from every non-type element in the document, not only elements of CategoryId.
        /// </summary>
        public void GetAffectedElements(Document doc, bool CheckAllCategories = false)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOpt)}.{nameof(GetAffectedElements)}");
            AffectedElems = [];
            ExcludedElems = [];
            IncludedElems = [];
            var excludeSchema = SchemaProvider.ExcludeBatchOptionsSchema();
            var includeSchema = SchemaProvider.IncludeBatchOptionsSchema();
            // The whole-document pass runs before the category scan, and the category scan then
            // skips its own marker checks, so an element of this category is never added to the
            // same list twice.
            if (CheckAllCategories)
            {
                var batchOptExcludeCollector = new FilteredElementCollector(doc);
                batchOptExcludeCollector.WhereElementIsNotElementType();
                foreach (var elem in batchOptExcludeCollector)
                {
                    var elemDao = ElementDaoFactory.Create(elem);
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(excludeSchema), this.Id, "GUIDS", this.ExcludedElems);
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(includeSchema), this.Id, "GUIDS", this.IncludedElems);
                }
            }
            var collector = new FilteredElementCollector(doc);
            collector.OfCategoryId(this.CategoryId).WhereElementIsNotElementType();
            foreach (var elem in collector)
            {
                var elemDao = ElementDaoFactory.Create(elem);
                bool added = false;
                // Without the whole-document pass, markers are read only here, so marked elements
                // outside CategoryId are not found.
                if (CheckAllCategories is false)
                {
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(excludeSchema), this.Id, "GUIDS", this.ExcludedElems);
                    AddElemIfEntityContainsId(elem, elemDao.GetEntity(includeSchema), this.Id, "GUIDS", this.IncludedElems);
                }
                // Membership in ExcludedElems or IncludedElems does not affect this test;
                // AffectedElems depends only on the category and the filters.
                if (this.Filters.Count > 0)
                    added = ElementPassesAnyFilter(elem);
                else
                    added = true;
                if (added)
                    AffectedElems.Add(elem);
            }
        }

        /// <summary>
        /// Creating all four collections here lets PrepareForEdit and GetAffectedElements enumerate
        /// Filters without a null check.
        /// </summary>
        public BatchPropertyOpt()
        {
            Id = Guid.NewGuid();
            Name = "";
            Filters = [];
            AffectedElems = [];
            ExcludedElems = [];
            IncludedElems = [];
        }
    }
}
