using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Handlers;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary> An object containing exterior opening auto-dimension conditions. </summary>
    public class ExtOpeningAutoDim : ObjectOptBase
    {
        /// <summary> Provides methods and properties for handling the result of an external event request made by the control panel. </summary>
        public EditExtOpeningAutoDimHandler m_Handler ;

        /// <summary> Provides methods that allow an external event to be called with the ability to modify the Revit document. </summary>
        public ExternalEvent m_ExEvent ;

        /// <summary> Views </summary>
        public static readonly DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<View>), typeof(ExtOpeningAutoDim)) ;

        /// <summary> <inheritdoc cref="Views"/> </summary>
        public ObservableCollection<View> Views
        {
            get { return (ObservableCollection<View>)GetValue(ViewsProperty) ; }
            set { SetValue(ViewsProperty, value) ; }
        }

        /// <summary> Conditions </summary>
        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<ExtOpeningAutoDimCond>), typeof(ExtOpeningAutoDim)) ;

        /// <summary> <inheritdoc cref="Conditions"/> </summary>
        public ObservableCollection<ExtOpeningAutoDimCond> Conditions
        {
            get { return (ObservableCollection<ExtOpeningAutoDimCond>)GetValue(ConditionsProperty) ; }
            set { SetValue(ConditionsProperty, value) ; }
        }

        /// <summary> <para> Returns a reference to a duplicate ExtOpeningAutoDim in DistinctOptions, or null if no duplicate has been found. </para> </summary>
        /// <param name="doc"> Provides a bridge to the Revit document for retrieving in-place option labels. </param>
        /// <param name="ps"> Provides a bridge to the project settings for retrieving in-place option labels. </param>
        public ExtOpeningAutoDim FindDuplicate(List<ExtOpeningAutoDim> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            // Two options are duplicates when they have the same number of conditions and each
            // condition matches the one at the same index. Order matters, so the same conditions
            // in a different order do not match. The first match in DistinctOpts is returned.
            Logger.LogDebug($"{nameof(ExtOpeningAutoDim)}.{nameof(FindDuplicate)}") ;

            // Falls back to a fresh ProjectSettings so the label check below always has settings
            // to work with.
            if (ps is null)
                ps = new ProjectSettings() ;

            foreach (ExtOpeningAutoDim xoad in DistinctOpts)
            {
                // A count mismatch rules the candidate out. It also keeps index i valid in both
                // lists during the loop below.
                if (xoad.Conditions.Count != Conditions.Count)
                    continue ;

                bool AreEq = true ;

                for (int i = 0 ; i <= xoad.Conditions.Count - 1 ; i++)
                {
                    ExtOpeningAutoDimCond cond = xoad.Conditions[i] ;
                    ExtOpeningAutoDimCond cond_ = Conditions[i] ;

                    // A ViewId set on only one side counts as different. Two null ViewIds count as
                    // equal.
                    if (( cond.ViewId is not null && cond_.ViewId is null ) ||
                        ( cond.ViewId is null && cond_.ViewId is not null ))
                    {
                        AreEq = false ;
                        break ;
                    }
                    else if (cond.ViewId is not null && cond_.ViewId is not null && cond.ViewId.Value != cond_.ViewId.Value)
                    {
                        AreEq = false ;
                        break ;
                    }

                    // Rule reads through Convert.ToString, which turns an unset value into an
                    // empty string, so ToLower never sees null. The comparison ignores case, so
                    // "Level 1" matches "level 1".
                    if (cond.IsFront != cond_.IsFront || cond.IsBack != cond_.IsBack || cond.IsLeft != cond_.IsLeft || cond.IsRight != cond_.IsRight
                        || cond.DimLeft != cond_.DimLeft || cond.DimRight != cond_.DimRight || cond.DimCenter != cond_.DimCenter
                        || !string.Equals(cond.Rule.ToLower(), cond_.Rule.ToLower()))
                    {
                        AreEq = false ;
                        break ;
                    }
                }

                if (AreEq)
                {
                    // Without a document, matching conditions alone decide. With one, both
                    // options' Elem must also pass OptionLabelTools.GroupInPlaceOptionLabels.
                    if (doc is null)
                        return xoad ;
                    else if (doc is not null && OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, xoad.Elem))
                        return xoad ;
                }
            }

            return null ;
        }

        /// <summary>
        /// Rebuilds Views from the plan views that can be offered, then gives each condition a
        /// SelView. Call this before showing the option for editing.
        /// </summary>
        public void PrepareForEdit(Document doc)
        {
            Logger.LogDebug($"{nameof(ExtOpeningAutoDim)}.{nameof(PrepareForEdit)}") ;

            // Get a list of feasible views.

            List<View> _views = new List<View>() ;

            FilteredElementCollector col = new FilteredElementCollector(doc) ;
            // Keeps only ViewPlan instances and leaves out element types.
            col.OfClass(typeof(ViewPlan)).WhereElementIsNotElementType() ;

            foreach (Element e in col)
            {
                View v = (View)e ;

                if (v.IsTemplate)
                    continue ;
                else
                {
                    // Test if the view can accept an extensible storage entity.
                    IElementDao dao = ElementDaoFactory.Create(v) ;
                    // A plan view is listed only if it yields a valid entity for the view schema.
                    IEntityDao entity = dao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)dao)) ;

                    if (entity.IsValid())
                        _views.Add(v) ;
                }
            }

            // Sorting by name gives the list the same order each time it is rebuilt.
            IOrderedEnumerable<View> _views_ = _views.OrderBy(v => v.Name) ;
            Views = new ObservableCollection<View>(_views_.ToList()) ;

            // Update the selected view of each condition.

            foreach (ExtOpeningAutoDimCond cond in Conditions)
            {
                // A stored ViewId re-selects that view. If the view is no longer in Views, SelView
                // is left as it was.
                if (cond.ViewId is not null)
                {
                    IEnumerable<View> _v = Views.Where(v => v.Id.Value == cond.ViewId.Value) ;

                    if (_v.Count() > 0)
                        cond.SelView = _v.ElementAtOrDefault(0) ;
                }
                else
                {
                    // Get the active view or the first view in the list.

                    IEnumerable<View> _v = Views.Where(v => v.Id.Value == doc.ActiveView.Id.Value) ;

                    if (_v.Count() > 0)
                        cond.SelView = _v.ElementAtOrDefault(0) ;
                    else
                    {
                        // When the active view is not in the list, the first view by name is used.
                        // With no feasible views at all, SelView stays unchanged.
                        if (Views.Count > 0)
                            cond.SelView = Views[0] ;
                    }
                }
            }
        }

        /// <summary> Returns false if no conditions have been defined. </summary>
        public bool IsValid()
        {
            Logger.LogDebug($"{nameof(ExtOpeningAutoDim)}.{nameof(IsValid)}") ;

            if (Conditions is null || Conditions.Count < 1)
                return false ;

            // Only ViewId is checked, not SelView. A condition whose view was picked but never
            // written to ViewId still makes the option invalid.
            foreach (ExtOpeningAutoDimCond cond in Conditions)
            {
                if (cond.ViewId is null)
                    return false ;
            }

            return true ;
        }

        /// <summary> Creates a new ExtOpeningAutoDim instance. </summary>
        public ExtOpeningAutoDim()
        {
            Views = new ObservableCollection<View>() ;
            Conditions = new ObservableCollection<ExtOpeningAutoDimCond>() ;
            // A new option starts with one empty condition, so the editor always has a row. It
            // fails IsValid until that condition gets a ViewId.
            Conditions.Add(new ExtOpeningAutoDimCond(this)) ;
        }
    }

    /// <summary>
    /// One auto-dimension condition inside an ExtOpeningAutoDim, holding a reference back to its
    /// parent option.
    /// </summary>
    public class ExtOpeningAutoDimCond : DependencyObject
    {
        /// <summary> Object dependency property. </summary>
        public static DependencyProperty ExtOpeningAutoDimProperty = DependencyProperty.Register("ExtOpeningAutoDim", typeof(ExtOpeningAutoDim), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="ExtOpeningAutoDim"/> </summary>
        public ExtOpeningAutoDim ExtOpeningAutoDim
        {
            get { return (ExtOpeningAutoDim)GetValue(ExtOpeningAutoDimProperty) ; }
            set { SetValue(ExtOpeningAutoDimProperty, value) ; }
        }

        /// <summary> Selected view dependency property. </summary>
        public static DependencyProperty SelViewProperty = DependencyProperty.Register("SelView", typeof(View), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="SelView"/> </summary>
        public View SelView
        {
            get { return (View)GetValue(SelViewProperty) ; }
            set { SetValue(SelViewProperty, value) ; }
        }

        /// <summary> This may not be up-to-date with the assigned SelView. </summary>
        public ElementId ViewId ;

        /// <summary> View name dependency property. </summary>
        public static DependencyProperty ViewNameProperty = DependencyProperty.Register("ViewName", typeof(string), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="ViewName"/> </summary>
        public string ViewName
        {
            get { return System.Convert.ToString(GetValue(ViewNameProperty)) ; }
            set { SetValue(ViewNameProperty, value) ; }
        }

        /// <summary> Is Front </summary>
        public static DependencyProperty IsFrontProperty = DependencyProperty.Register("IsFront", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="IsFront"/> </summary>
        public bool IsFront
        {
            get { return System.Convert.ToBoolean(GetValue(IsFrontProperty)) ; }
            set { SetValue(IsFrontProperty, value) ; }
        }

        /// <summary> Is Back </summary>
        public static DependencyProperty IsBackProperty = DependencyProperty.Register("IsBack", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="IsBack"/> </summary>
        public bool IsBack
        {
            get { return System.Convert.ToBoolean(GetValue(IsBackProperty)) ; }
            set { SetValue(IsBackProperty, value) ; }
        }

        /// <summary> Is Left </summary>
        public static DependencyProperty IsLeftProperty = DependencyProperty.Register("IsLeft", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="IsLeft"/> </summary>
        public bool IsLeft
        {
            get { return System.Convert.ToBoolean(GetValue(IsLeftProperty)) ; }
            set { SetValue(IsLeftProperty, value) ; }
        }

        /// <summary> Is Right </summary>
        public static DependencyProperty IsRightProperty = DependencyProperty.Register("IsRight", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="IsRight"/> </summary>
        public bool IsRight
        {
            get { return System.Convert.ToBoolean(GetValue(IsRightProperty)) ; }
            set { SetValue(IsRightProperty, value) ; }
        }

        /// <summary> Dim Left </summary>
        public static DependencyProperty DimLeftProperty = DependencyProperty.Register("DimLeft", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="DimLeft"/> </summary>
        public bool DimLeft
        {
            get { return System.Convert.ToBoolean(GetValue(DimLeftProperty)) ; }
            set { SetValue(DimLeftProperty, value) ; }
        }

        /// <summary> Dim Right </summary>
        public static DependencyProperty DimRightProperty = DependencyProperty.Register("DimRight", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="DimRight"/> </summary>
        public bool DimRight
        {
            get { return System.Convert.ToBoolean(GetValue(DimRightProperty)) ; }
            set { SetValue(DimRightProperty, value) ; }
        }

        /// <summary> Dim Center </summary>
        public static DependencyProperty DimCenterProperty = DependencyProperty.Register("DimCenter", typeof(bool), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="DimCenter"/> </summary>
        public bool DimCenter
        {
            get { return System.Convert.ToBoolean(GetValue(DimCenterProperty)) ; }
            set { SetValue(DimCenterProperty, value) ; }
        }

        /// <summary> Rule dependency property. </summary>
        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(ExtOpeningAutoDimCond)) ;

        /// <summary> <inheritdoc cref="Rule"/> </summary>
        public string Rule
        {
            get { return System.Convert.ToString(GetValue(RuleProperty)) ; }
            set { SetValue(RuleProperty, value) ; }
        }

        /// <summary> Creates a new ExtOpeningAutoDimCond instance. </summary>
        /// <param name="eoad"> Object reference. </param>
        public ExtOpeningAutoDimCond(ExtOpeningAutoDim eoad, string r = "")
        {
            // Rule defaults to an empty string rather than null.
            ExtOpeningAutoDim = eoad ;
            Rule = r ;
        }
    }
}
