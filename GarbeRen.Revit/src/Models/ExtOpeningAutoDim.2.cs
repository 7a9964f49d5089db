/*
 * Holds an editable set of automatic dimensioning conditions. Each condition has a plan view, side
 * flags, dimension flags and a rule text. PrepareForEdit must run before editing: it fills Views
 * with the non-template plan views that carry a valid entity for the view schema, then points each
 * condition's SelView at a view from that list. IsValid requires at least one condition and a
 * ViewId on every condition. FindDuplicate compares this instance's conditions with those of other
 * instances and returns the first one that matches.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ExtOpeningAutoDim : ObjectOptBase
    {
        public EditExtOpeningAutoDimHandler m_Handler;
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// Backing store for Views. PrepareForEdit replaces the whole collection instead of editing
        /// it, so bindings see a new collection each time.
        /// </summary>
        public static readonly DependencyProperty ViewsProperty =
            DependencyProperty.Register("Views", typeof(ObservableCollection<View>), typeof(ExtOpeningAutoDim));

        public ObservableCollection<View> Views
        {
            get { return (ObservableCollection<View>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }

        public static DependencyProperty ConditionsProperty =
                 DependencyProperty.Register(
                     "Conditions",
                     typeof(ObservableCollection<ExtOpeningAutoDimCond>),
                     typeof(ExtOpeningAutoDim));

        /// <summary>
        /// FindDuplicate compares conditions by position, so their order is part of what makes two
        /// instances equal.
        /// </summary>
        public ObservableCollection<ExtOpeningAutoDimCond> Conditions
        {
            get { return (ObservableCollection<ExtOpeningAutoDimCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }

        /// <summary>
        /// Returns the first entry of DistinctOpts whose conditions match this instance's one for
        /// one and in the same order, or null when none does. Lists of different length never
        /// match. When doc is given, a structural match must also pass
        /// OptionLabelTools.GroupInPlaceOptionLabels for the two elements. When doc is null, the
        /// structural match alone decides. ps is created with defaults when omitted.
        /// </summary>
        public ExtOpeningAutoDim FindDuplicate(List<ExtOpeningAutoDim> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ExtOpeningAutoDim), nameof(FindDuplicate)));

            if (ps == null)
                ps = new ProjectSettings();

            foreach (var opt in DistinctOpts)
            {
                if (opt.Conditions.Count == Conditions.Count)
                {
                    bool same = true;
                    for (int i = 0; i < opt.Conditions.Count; i++)
                    {
                        var so = opt.Conditions[i];
                        var ts = Conditions[i];
                        // A view id on one side but not on the other rules the pair out.
                        if (so.ViewId == null &&
        ts.ViewId != null || so.ViewId != null && ts.ViewId == null)
                        {
                            same = false;
                            break;
                        }
                        else if (so.ViewId != null && ts.ViewId != null && so.ViewId.Value != ts.ViewId.Value)
                        {
                            same = false;
                            break;
                        }
                        else if (so.IsFront != ts.IsFront ||
                            so.IsBack != ts.IsBack ||
                            so.IsLeft != ts.IsLeft ||
                            so.IsRight != ts.IsRight ||
                            so.DimLeft != ts.DimLeft ||
                            so.DimRight != ts.DimRight ||
                            so.DimCenter != ts.DimCenter ||
                            so.Rule.ToLower() != ts.Rule.ToLower())
                        {
                            same = false;
                            break;
                        }
                    }

                    // Only a fully matching pair reaches this check, and the label test is skipped
                    // when no document is supplied.
                    if (same)
                        if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem))
                            return opt;
                }
            }
            return null;
        }

        /// <summary>
        /// Loads the selectable views and sets each condition's SelView. It reads doc.ActiveView
        /// for conditions that have no ViewId.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ExtOpeningAutoDim), nameof(PrepareForEdit)));

            List<View> views = new List<View>();
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(ViewPlan));
            collector.WhereElementIsNotElementType();

            foreach (Element e in collector)
            {
                View v = (View)e;
                if (v.IsTemplate)
                    continue;

                // A plan view is offered only when the entity read through its element DAO, using
                // the schema solved for views, is valid.
                IElementDao extOpeningAutoDimDao = ElementDaoFactory.Create(v);
                IEntityDao entityExtOpeningAutoDim = extOpeningAutoDimDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)extOpeningAutoDimDao));
                if (entityExtOpeningAutoDim.IsValid())
                    views.Add(v);
            }
            // Sorting by view name puts the list in alphabetical order.
            IOrderedEnumerable<View> sortedViews = views.OrderBy(v => v.Name);
            Views = new ObservableCollection<View>(sortedViews.ToList());

            foreach (var c in Conditions)
            {
                if (c.ViewId != null)
                {
                    // A condition with a stored ViewId selects that view. If the view is not in
                    // the list, SelView keeps its previous value.
                    IEnumerable<View> vs = Views.Where(v => v.Id.Value == c.ViewId.Value);
                    if (vs.Count() > 0) c.SelView = vs.ElementAtOrDefault(0);
                }
                else
                {
                    // Without a ViewId, the active view is preferred, then the first listed view;
                    // an empty list leaves SelView untouched. Example: with views A (id 10) and B
                    // (id 20) and active view 30, SelView becomes A.
                    IEnumerable<View> vs = Views.Where(v => v.Id.Value == doc.ActiveView.Id.Value);
                    if (vs.Count() > 0) c.SelView = vs.ElementAtOrDefault(0);
                    else
                    {
                        if (Views.Count > 0) c.SelView = Views[0];
                    }

                }
            }
        }

        /// <summary>
        /// Valid means at least one condition and a ViewId on every condition; SelView is not
        /// checked. The constructor's default condition has no ViewId, so a new instance stays
        /// invalid until one is assigned.
        /// </summary>
        public bool IsValid()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ExtOpeningAutoDim), nameof(IsValid)));

            if (Conditions == null || Conditions.Count < 1) return false;
            foreach (var c in Conditions)
            {
                if (c.ViewId == null) return false;
            }
            return true;
        }

        /// <summary>
        /// Starts with one empty-rule condition whose owner is this instance.
        /// </summary>
        public ExtOpeningAutoDim ()
        {
            Views = new ObservableCollection<View>();
            Conditions = new ObservableCollection<ExtOpeningAutoDimCond>();
            Conditions.Add(new ExtOpeningAutoDimCond(this));
        }
    }

    /// <summary>
    /// One condition inside an ExtOpeningAutoDim: a view, the flags IsFront, IsBack, IsLeft,
    /// IsRight, DimLeft, DimRight and DimCenter, and a rule text. ViewId is a plain field, not a
    /// dependency property, so changing it raises no change notification. SelView is the bindable
    /// view choice.
    /// </summary>
    public class ExtOpeningAutoDimCond : DependencyObject
    {
        public ElementId ViewId;

        public static DependencyProperty ExtOpeningAutoDimProperty =
                DependencyProperty.Register(
                    "ExtOpeningAutoDim",
                    typeof(ExtOpeningAutoDim),
                    typeof(ExtOpeningAutoDimCond));

        /// <summary>
        /// The owning instance, set by the constructor.
        /// </summary>
        public ExtOpeningAutoDim ExtOpeningAutoDim
        {
            get { return (ExtOpeningAutoDim)GetValue(ExtOpeningAutoDimProperty); }
            set { SetValue(ExtOpeningAutoDimProperty, value); }
        }

        public static DependencyProperty SelViewProperty =
                DependencyProperty.Register(
                    "SelView",
                    typeof(View),
                    typeof(ExtOpeningAutoDimCond));

        /// <summary>
        /// Set by PrepareForEdit from the owner's Views list.
        /// </summary>
        public View SelView
        {
            get { return (View)GetValue(SelViewProperty); }
            set { SetValue(SelViewProperty, value); }
        }

        public static DependencyProperty ViewNameProperty =
          DependencyProperty.Register(
              "ViewName",
              typeof(string),
              typeof(ExtOpeningAutoDimCond));

        public string ViewName
        {
            get { return (string)GetValue(ViewNameProperty); }
            set { SetValue(ViewNameProperty, value); }
        }

        public static DependencyProperty IsFrontProperty =
            DependencyProperty.Register(
                "IsFront",
                typeof(bool),
                typeof(ExtOpeningAutoDimCond));

        public bool IsFront
        {
            get { return (bool)GetValue(IsFrontProperty); }
            set { SetValue(IsFrontProperty, value); }
        }

        public static DependencyProperty IsBackProperty =
            DependencyProperty.Register(
                "IsBack",
                typeof(bool),
                typeof(ExtOpeningAutoDimCond));

        public bool IsBack
        {
            get { return (bool)GetValue(IsBackProperty); }
            set { SetValue(IsBackProperty, value); }
        }

        public static DependencyProperty IsLeftProperty =
    DependencyProperty.Register(
        "IsLeft",
        typeof(bool),
        typeof(ExtOpeningAutoDimCond));

        public bool IsLeft
        {
            get { return (bool)GetValue(IsLeftProperty); }
            set { SetValue(IsLeftProperty, value); }
        }

        public static DependencyProperty IsRightProperty =
            DependencyProperty.Register(
                "IsRight",
                typeof(bool),
                typeof(ExtOpeningAutoDimCond));

        public bool IsRight
        {
            get { return (bool)GetValue(IsRightProperty); }
            set { SetValue(IsRightProperty, value); }
        }

        public static DependencyProperty DimLeftProperty =
    DependencyProperty.Register(
        "DimLeft",
        typeof(bool),
        typeof(ExtOpeningAutoDimCond));

        public bool DimLeft
        {
            get { return (bool)GetValue(DimLeftProperty); }
            set { SetValue(DimLeftProperty, value); }
        }

        public static DependencyProperty DimRightProperty =
            DependencyProperty.Register(
                "DimRight",
                typeof(bool),
                typeof(ExtOpeningAutoDimCond));

        public bool DimRight
        {
            get { return (bool)GetValue(DimRightProperty); }
            set { SetValue(DimRightProperty, value); }
        }

        public static DependencyProperty DimCenterProperty =
    DependencyProperty.Register(
        "DimCenter",
        typeof(bool),
        typeof(ExtOpeningAutoDimCond));

        public bool DimCenter
        {
            get { return (bool)GetValue(DimCenterProperty); }
            set { SetValue(DimCenterProperty, value); }
        }

        public static DependencyProperty RuleProperty =
            DependencyProperty.Register(
                "Rule",
                typeof(string),
                typeof(ExtOpeningAutoDimCond));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        /// <summary>
        /// Rule defaults to an empty string, which FindDuplicate lower-cases when comparing.
        /// </summary>
        public ExtOpeningAutoDimCond (ExtOpeningAutoDim eoad, string r = "")
        {
            ExtOpeningAutoDim = eoad;
            Rule = r;
        }
    }  
}
