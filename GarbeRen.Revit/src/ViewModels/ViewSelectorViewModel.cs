/*
 * A WPF view model for a Revit tool that lists the document's section and elevation views and lets
 * the user pick a new origin point for the chosen one. In a plan view the origin is where two
 * picked reference planes cross. In a 3D view it is derived from a picked scope box. The origin is
 * shown rounded to project units. Each action copies its data into the shared handler fields, sets
 * a request and then calls ExternalEvent.Raise, so Revit runs the handler later inside a valid API
 * context. Fields must be filled before Raise, because the handler reads them only when it runs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

using GarbeRen.Revit.Command;
using GarbeRen.Revit.RelatedComponentViews;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.ViewModels
{
    public class ViewSelectorViewModel : ObjectBase
    {
        /// <summary>
        /// Every view passed to the constructor, each wrapped in a ViewItem. Each request copies
        /// this list into the handler, and the filtered lists are built from it.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _Views;

        /// <summary>
        /// Built once in the constructor from the ViewItems whose ViewType text is "Section". It
        /// does not follow later changes to Views.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _SectionViews;

        /// <summary>
        /// Built once in the constructor from the ViewItems whose ViewType text is "Elevation".
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _ElevationViews;

        /// <summary>
        /// The handler shared with the external event. Every request path sets its fields and its
        /// request before calling Raise.
        /// </summary>
        public ViewSelectorHandler m_Handler;
        public ExternalEvent m_ExEvent;
        /// <summary>
        /// Holds null, an XYZ or an Element. DisplaySelectedOrigin treats any non-XYZ value as an
        /// Element. SelectReferencePlanes stores only XYZ values here.
        /// </summary>
        public object SelectedOrigin;

        private ViewItem _selectedView;
        private string _numericValue;
        private string _selectedViewName;
        private string _selectedViewType;
        private ObservableCollection<ViewItem> _filteredViews;
        public UIDocument uidoc;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _ChangeViewCommand;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _SelectReferencePlanesCommand;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _ResetCommand;
 
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _SetHomeCommand;
        public ObservableCollection<ViewItem> Views
        {
            get => _Views;
            set => _Views = value;
        }

        public ObservableCollection<ViewItem> SectionViews
        {
            get => _SectionViews;
            set => _SectionViews = value;
        }

        public ObservableCollection<ViewItem> ElevationViews
        {
            get => _ElevationViews;
            set => _ElevationViews = value;
        }

        public ViewItem SelectedView
        {
            get
            {
                return _selectedView;
            }
            set
            {
                _selectedView = value;
                RaisePropertyChanged("SelectedView");
            }
        }

        public string NumericValue
        {
            get
            {
                return _numericValue;
            }
            set
            {
                _numericValue = value;
                RaisePropertyChanged("NumericValue");
            }
        }

        public string SelectedViewName
        {
            get
            {
                return _selectedViewName;
            }
            set
            {
                _selectedViewName = value;
                RaisePropertyChanged("SelectedViewName");
            }
        }

        /// <summary>
        /// The value depends only on SelectedView. The setter ignores the assigned value and only
        /// raises a change notification, so assigning anything makes bindings read the getter
        /// again.
        /// </summary>
        public Visibility IsVisible
        {
            get
            {
                if (SelectedView != null)
                    return Visibility.Visible;
                else
                {
                    return Visibility.Collapsed;
                }
            }
            set
            {
                RaisePropertyChanged("IsVisible");
            }
        }

        /// <summary>
        /// Black when a view is selected and gray otherwise. As with IsVisible, the setter ignores
        /// its value and only notifies.
        /// </summary>
        public SolidColorBrush IsReferencePlaneEnabled
        {
            get
            {
                if (SelectedView != null)
                    return Brushes.Black;
                else
                {
                    return Brushes.Gray;
                }
            }
            set
            {
                RaisePropertyChanged("IsReferencePlaneEnabled");
            }
        }

        public string SelectedViewType
        {
            get
            {
                return _selectedViewType;
            }
            set
            {
                _selectedViewType = value;
                RaisePropertyChanged("SelectedViewType");
                // Changing the type rebuilds FilteredViews at once, so the list always matches the
                // current type text.
                UpdateFilteredViews();
            }
        }

        public ObservableCollection<ViewItem> FilteredViews
        {
            get
            {
                return _filteredViews;
            }
            set
            {
                _filteredViews = value;
                RaisePropertyChanged("FilteredViews");
            }
        }

        /// <summary>
        /// Nothing happens while Views is null, so FilteredViews keeps its previous value.
        /// </summary>
        private void UpdateFilteredViews()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(UpdateFilteredViews)}");

            if (Views == null) return;

            // When the selected type text is "Section" or "Elevation", only views of that type are
            // kept. Any other text, including null, keeps both sections and elevations. For
            // example, "Section" keeps only sections, while "FloorPlan" keeps every section and
            // every elevation.
            FilteredViews = new ObservableCollection<ViewItem>(
                Views.Where(v =>
                    (SelectedViewType == ViewType.Section.ToString() || SelectedViewType == ViewType.Elevation.ToString())
                        ? v.ViewType == SelectedViewType
                        : (v.ViewType == ViewType.Section.ToString() ||
                           v.ViewType == ViewType.Elevation.ToString()))
                .ToList());
        }

        /// <summary>
        /// The text is recomputed on every read from SelectedOrigin. The setter ignores its value
        /// and only raises a notification. An Element origin is resolved against the active view
        /// here, whereas SelectReferencePlanes resolves against the template view.
        /// </summary>
        public string DisplaySelectedOrigin
        {
            get
            {
                if (SelectedOrigin != null)
                {
                    DisplayUnit unitSystem = uidoc.Document.DisplayUnitSystem;
                    string xstr, ystr;
                    if (SelectedOrigin is XYZ)
                    {
                        XYZ point = (XYZ)SelectedOrigin;
                        // Revit coordinates are internal feet. With a metric display, X = 10
                        // becomes 3.048 m, which rounds to 3.05. With an imperial display the
                        // value stays 10.
                        xstr = Math.Round(ConvertToProjectUnit(unitSystem, point.X), 2).ToString();
                        ystr = Math.Round(ConvertToProjectUnit(unitSystem, point.Y), 2).ToString();
                    }
                    else
                    {
                        Element element = (Element)SelectedOrigin;
                        XYZ intersectionPoint = FindIntersectionPoint(element, uidoc.Document, uidoc.ActiveView);
                        xstr = Math.Round(ConvertToProjectUnit(unitSystem, intersectionPoint.X), 2).ToString();
                        ystr = Math.Round(ConvertToProjectUnit(unitSystem, intersectionPoint.Y), 2).ToString();
                    }

                    return FormatSelectedOrigin(xstr, ystr, unitSystem);
                }
                else
                {
                    return "Selected Origin (To be determined)";
                }
            }
            set
            {
                RaisePropertyChanged("DisplaySelectedOrigin");
            }
        }
        public ICommand ChangeViewCommand
        {
            get => _ChangeViewCommand;
        }

        public ICommand SelectReferencePlanesCommand
        {
            get => _SelectReferencePlanesCommand;
        }

        public ICommand ResetCommand
        {
            get => _ResetCommand;
        }

        public ICommand SetHomeCommand
        {
            get => _SetHomeCommand;
        }

        /// <summary>
        /// Commands ignore their parameter. Clearing the handler's SelectedView makes sure a new
        /// window starts without a view carried over from an earlier run.
        /// </summary>
        public ViewSelectorViewModel(IEnumerable<View> viewList, UIDocument _uidoc, ViewSelectorHandler handler, ExternalEvent exEvent)
        {
            Views = new ObservableCollection<ViewItem>(viewList.Select(v => new ViewItem(v)));
            SectionViews = new ObservableCollection<ViewItem>(Views.Where(v => v.ViewType == ViewType.Section.ToString()));
            ElevationViews = new ObservableCollection<ViewItem>(Views.Where(v => v.ViewType == ViewType.Elevation.ToString()));
            _ChangeViewCommand = new RelayCommand(a => ChangeView());
            _SelectReferencePlanesCommand = new RelayCommand(a => SelectReferencePlanes());
            _ResetCommand = new RelayCommand(a => Reset());
            _SetHomeCommand = new RelayCommand(a => SetHome());
            uidoc = _uidoc;
            m_Handler = handler;
            m_ExEvent = exEvent;
            m_Handler.SelectedView = null;

            // Raises a notification only. The shown text comes from the getter, and SelectedOrigin
            // is still null at this point.
            DisplaySelectedOrigin = "Selected Origin (To be determined)";
        }

        /// <summary>
        /// Sends the current views, the selected view and the current origin with the
        /// SelectReferencePlanes request, the same request the picking path sends. Nothing is sent
        /// when no view is selected.
        /// </summary>
        public void ChangeView()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ChangeView)}");

            // These assignments set no values. They only make the bindings read SelectedView-based
            // getters again.
            IsVisible = Visibility.Visible;
            IsReferencePlaneEnabled = Brushes.Black;

            if (SelectedView != null)
            {
                m_Handler.Views = Views.ToList();
                m_Handler.SelectedView = SelectedView;
                m_Handler.request = ViewSelectorRequest.SelectReferencePlanes;
                m_Handler.SelectedOrigin = SelectedOrigin;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Picks a new origin in the active view and then sends it with the SelectReferencePlanes
        /// request. Plan views use two reference planes. 3D views use a scope box. Every failure
        /// shows a message and returns before the handler is changed.
        /// </summary>
        private void SelectReferencePlanes()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(SelectReferencePlanes)}");

            if (SelectedView == null) return;

            View curView = uidoc.ActiveView;

            // Intersections are computed on this view's sketch plane, not on the active view. It
            // is the first view whose lowercase name starts with "*garberen" and ends with
            // "solve*". If no such view exists it is null. The plane path then ends with the
            // "could not determine" message, and the scope-box path gets null from
            // FindIntersectionPoint and stops after Reset.
            View templateView = (View)new FilteredElementCollector(uidoc.Document)
                .OfCategory(BuiltInCategory.OST_Views)
                .FirstOrDefault((Element x) =>
                    x.Name.ToLower().StartsWith("*garberen") && x.Name.ToLower().EndsWith("solve*"));


            // The view name is taken from the wrapped Revit element.
            string sectionName = ((Element)SelectedView.ViewObject).Name;
            string prompt = "Move Elevation to " + sectionName;

            Selection sel = uidoc.Selection;
            ISelectionFilter refPlaneFilter = new SelReferencePlaneFilter();
            ISelectionFilter scopeBoxFilter = new SelScopeBoxFilter();

            DisplayUnit unitSystem = uidoc.Document.DisplayUnitSystem;

            Element scopebox = null;
            XYZ refPlaneIntersect = new XYZ(0, 0, 0);
            bool isValid = false;

            try
            {
                // Only floor, ceiling, area and 3D views get past this check. Each of them matches
                // exactly one of the two branches below, so SelectedOrigin has been set whenever
                // control reaches the handler update.
                if (IsAccurateViewType())
                {
                    try
                    {
                        if (curView.ViewType == ViewType.FloorPlan || curView.ViewType == ViewType.AreaPlan || curView.ViewType == ViewType.CeilingPlan)
                        {
                            // A reference plane filter limits the pick. The "as" cast still
                            // returns null for any element that is not a ReferencePlane, and the
                            // null check below handles that.
                            ReferencePlane xref = uidoc.Document.GetElement(sel.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, refPlaneFilter, "Select first reference plane").ElementId) as ReferencePlane;

                            ReferencePlane yref;
                            if (IsAccurateViewType())
                                yref = uidoc.Document.GetElement(sel.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, refPlaneFilter, "Select second reference plane").ElementId) as ReferencePlane;
                            else
                            {
                                // The catch below compares against this exact message text.
                                // Changing the text changes which message box the user sees.
                                throw new System.Exception("Not a valid view type");
                            }

                            if (xref == null || yref == null)
                            {
                                System.Windows.MessageBox.Show("One or both selected elements are not valid reference planes.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                                return;
                            }

                            XYZ intersection = GetIntersectionPointOfSelection(xref, yref, templateView);

                            if (intersection == null)
                            {
                                System.Windows.MessageBox.Show("Could not determine intersection point between selected reference planes.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                                return;
                            }

                            // Z is dropped so that only the plan position is stored.
                            refPlaneIntersect = new XYZ(intersection.X, intersection.Y, 0); 
                            // Reset clears SelectedOrigin, so it must run before the new origin is
                            // stored or the new origin would be wiped.
                            Reset();
                            SelectedOrigin = refPlaneIntersect;
                        }

                        if (curView.ViewType == ViewType.ThreeD)
                        {
                            string prompt2 = String.Format("{0} - Select the desired Scope Box to move this view over.", sectionName);

                            // When the intersection cannot be found, FindIntersectionPoint shows
                            // its own warning, so no extra message appears here.
                            scopebox = uidoc.Document.GetElement(sel.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, scopeBoxFilter, prompt2));
                            XYZ intersectionPoint = FindIntersectionPoint(scopebox, uidoc.Document, templateView);

                            if (!IsAccurateViewType()) throw new System.Exception("Not a valid view type");
                           {
                                // Reset runs before the null check. A failed scope box therefore
                                // still clears the previous origin and raises a Reset request, but
                                // the handler never receives a SelectReferencePlanes request.
                                Reset();
                                if (intersectionPoint == null)
                                {
                                    return;
                                }
                                else
                                {
                                    SelectedOrigin = intersectionPoint;
                                }
                            }

                        }
                    }
                    catch (System.Exception ex)
                    {

                        // PickObject throws when the user cancels the pick with Escape. That
                        // exception lands here and shows the "selection invalid" message.
                        Logger.LogWarning(ex.Message);
                        if (ex.Message == "Not a valid view type")
                        {
                            System.Windows.MessageBox.Show("Please make sure when setting new reference planes/scopebox that you are in a view plan or 3D view");
                        }
                        else
                        {
                            System.Windows.MessageBox.Show("Reference Plane selection invalid. Please try again.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                        return;
                    }
                }
                else
                {
                    System.Windows.MessageBox.Show("Please make sure when setting new reference planes/scopebox that you are in a view plan or 3D view");
                    return;
                }
            }
            catch (System.Exception ex)
            {
                // Rethrows the error as a plain Exception that carries only the original message.
                Logger.LogWarning(ex.Message);
                throw new System.Exception(ex.Message);

            }

            m_Handler.Views = Views.ToList();
            m_Handler.SelectedView = SelectedView;
            m_Handler.request = ViewSelectorRequest.SelectReferencePlanes;
            m_Handler.SelectedOrigin = SelectedOrigin;

            // SelectedOrigin is always an XYZ at this point. Dynamic access reads its X and Y
            // without a cast.
            double x = Convert.ToDouble(((dynamic)SelectedOrigin).X);
            double y = Convert.ToDouble(((dynamic)SelectedOrigin).Y);
            double xrounded = Math.Round(ConvertToProjectUnit(unitSystem, x), 2);
            double yrounded = Math.Round(ConvertToProjectUnit(unitSystem, y), 2);
            string temp3 = FormatSelectedOrigin(xrounded.ToString(), yrounded.ToString(), unitSystem);
            // The display text is computed here the same way the getter computes it. Assigning it
            // only triggers the change notification.
            DisplaySelectedOrigin = temp3;
            m_ExEvent.Raise();
        }
        /// <summary>
        /// Sends the Reset request with the current view list, then clears the stored origin and
        /// the origin text. SelectedView stays as it is.
        /// </summary>
        private void Reset()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(Reset)}");

            m_Handler.Views = Views.ToList();

            m_Handler.request = ViewSelectorRequest.Reset;
            m_ExEvent.Raise();
            SelectedOrigin = null;

            DisplaySelectedOrigin = "Selected Origin (To be determined)";
           
        }


        /// <summary>
        /// Uses the ResetAndClose request. Any exception from raising the event is logged and shown
        /// in a message box instead of propagating out of window closing.
        /// </summary>
        public void OnWindowClosing()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(OnWindowClosing)}");
            try
            {
                m_Handler.Views = Views.ToList();
                m_Handler.request = ViewSelectorRequest.ResetAndClose;
                m_ExEvent.Raise();

                SelectedOrigin = null;
            }
            catch (System.Exception ex)
            {
                Logger.LogWarning(ex.Message);
                System.Windows.MessageBox.Show("An error occurred while closing the window: " + ex.Message, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Finds the origin through a series of fallbacks. The first is exactly two planes from
        /// OptionTools.GetScopeBoxPlanes. The second is two center planes from LocationService. The
        /// last is the center of the scope box's bounding box. Null inputs or a null plane list
        /// give null. More than two planes gives a warning and null, with no fallback.
        /// </summary>
        public XYZ FindIntersectionPoint(Element scopeBox, Document doc, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(FindIntersectionPoint)}");

            if (scopeBox == null || doc == null || view == null) return null;

            List<Element> planeX = OptionTools.GetScopeBoxPlanes(doc, scopeBox.Id);
            if (planeX == null) return null;

            if (planeX.Count > 2)
            {
                Logger.LogWarning("Too many reference planes similar to the center planes of the scope box. Manual selection required.");
                System.Windows.MessageBox.Show("The selected Scope Box contains too many Reference Planes similar to the two center Reference Planes of the Scope Box.\r\nPlease select a Reference Plane on the View Plan to define the new elevation position more accurately.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return null;
            }

            if (planeX.Count == 2)
            {
                // Both elements are cast to ReferencePlane. A null intersection still returns null
                // after the warning is shown, and the later fallbacks are not tried.
                XYZ intersectionPoint = GetIntersectionPointOfSelection((ReferencePlane)planeX[0], (ReferencePlane)planeX[1], view);
                ShowIntersectionWarningIfNeeded(intersectionPoint);
                return intersectionPoint;
            }

            List<ReferencePlane> planes = LocationService.GetScopeBoxCenterPlanes(doc, scopeBox.Id, view);
            if (planes != null && planes.Count == 2)
            {
                XYZ intersectionFromCenterPlanes = GetIntersectionPointOfSelection(planes[0], planes[1], view);
                ShowIntersectionWarningIfNeeded(intersectionFromCenterPlanes);
                return intersectionFromCenterPlanes;
            }

            // The bounding box center keeps its Z, unlike the plan path. For example, Min (0,0,0)
            // and Max (20,10,4) give (10,5,2).
            BoundingBoxXYZ scopeBoxX = scopeBox.get_BoundingBox(null);

            if (scopeBoxX != null)
            {
                XYZ scopeBoxCenter = (scopeBoxX.Min + scopeBoxX.Max) * 0.5;
                return scopeBoxCenter;
            }

            return null;
        }

        /// <summary>
        /// Only a null point produces a message. A found point passes silently.
        /// </summary>
        private void ShowIntersectionWarningIfNeeded(XYZ point)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ShowIntersectionWarningIfNeeded)}");

            if (point == null)
            {
                Logger.LogWarning("Could not find the intersection point. Manual selection required.");
                System.Windows.MessageBox.Show("Could not find the intersection point.\r\nPlease select a Reference Plane on the View Plan to define the new elevation position more accurately.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
            }
        }

        /// <summary>
        /// Builds the unbound line where the reference plane cuts the view's sketch plane. It
        /// returns null when the view has no sketch plane or when the two planes are parallel.
        /// Other errors are logged and rethrown.
        /// </summary>
        public Line CreateCurveFromReferencePlane(View view, ReferencePlane element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(CreateCurveFromReferencePlane)}");

            try
            {
                if (view == null || view.SketchPlane == null)
                {
                    return null;
                }
                Plane viewPlane = view.SketchPlane.GetPlane();
                Plane elemPlane = element.GetPlane();

                // Direction of the intersection line is the cross product of normals
                XYZ direction = elemPlane.Normal.CrossProduct(viewPlane.Normal);
                if (direction == null || direction.IsZeroLength())
                {
                    return null;
                }

                // Project the element origin onto the view plane to get a point on the line
                XYZ origin = ProjectPointToPlane(elemPlane.Origin, viewPlane);

                return Line.CreateUnbound(origin, direction.Normalize());
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                
                throw;
            }
        }

        /// <summary>
        /// Subtracts the signed distance along the normal, which assumes a unit-length normal. For
        /// a point (3,4,5) and a plane through (0,0,1) with normal (0,0,1), d = 4 and the result is
        /// (3,4,1).
        /// </summary>
        private XYZ ProjectPointToPlane(XYZ pt, Plane pl)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ProjectPointToPlane)}");

            XYZ v = pt - pl.Origin;
            double d = v.DotProduct(pl.Normal);
            return pt - d * pl.Normal;
        }

        /// <summary>
        /// Both reference planes become lines in the view's sketch plane. Two crossing lines give
        /// an Overlap result, and the first overlap point is returned. Parallel lines, a missing
        /// sketch plane or any other result gives null. Exceptions are logged and rethrown.
        /// </summary>
        public XYZ GetIntersectionPointOfSelection(ReferencePlane xplanes, ReferencePlane yplane, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(GetIntersectionPointOfSelection)}");

            try
            {
                Line xcurve = CreateCurveFromReferencePlane(view, xplanes);
                Line ycurve = CreateCurveFromReferencePlane(view, yplane);

                if (xcurve == null || ycurve == null)
                {
                    return null;
                }

                using (var result = ((Curve)xcurve).Intersect(ycurve, CurveIntersectResultOption.Detailed))
                {
                    if (result == null)
                    {
                        return null;
                    }
                    if (result.Result == SetComparisonResult.Overlap)
                    {
                        var overlaps = result.GetOverlaps();
                        if (overlaps != null && overlaps.Count > 0)
                        {
                            return overlaps[0].Point;
                        }
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Returns true for exactly four view types: floor plan, ceiling plan, area plan and 3D.
        /// Any other view type returns false.
        /// </summary>
        public bool IsAccurateViewType() {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(IsAccurateViewType)}");

            View curView = uidoc.ActiveView;

            if (curView.ViewType == ViewType.FloorPlan || curView.ViewType == ViewType.CeilingPlan || curView.ViewType == ViewType.ThreeD || curView.ViewType == ViewType.AreaPlan) return true;
            else return false;
        }

        /// <summary>
        /// Only a metric display converts the value, from internal feet to meters. Imperial and
        /// every other display return the internal feet value unchanged.
        /// </summary>
        public double ConvertToProjectUnit(DisplayUnit unitSystem, double value)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ConvertToProjectUnit)}");

            switch (unitSystem)
            {
                case DisplayUnit.METRIC:
                    return UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Meters);
                case DisplayUnit.IMPERIAL:
                    return value;
                default:
                    return value;
            }
        }

        /// <summary>
        /// Metric gets the suffix "m". Everything else gets an apostrophe for feet. For example,
        /// "3.05" and "1.52" in metric become "Selected Origin ( 3.05m, 1.52m )".
        /// </summary>
        private string FormatSelectedOrigin(string x, string y, DisplayUnit unitSystem)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(FormatSelectedOrigin)}");

            string unit = unitSystem == DisplayUnit.METRIC ? "m" : "'";
            return $"Selected Origin ( {x}{unit}, {y}{unit} )";
        }

        /// <summary>
        /// Sends the SetHome request with the selected view only. Views and the origin are not
        /// copied, so the handler keeps whatever values an earlier request left there.
        /// </summary>
        public void SetHome()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(SetHome)}");

            if (SelectedView != null)
            {
                m_Handler.SelectedView = SelectedView;
                m_Handler.request = ViewSelectorRequest.SetHome;
                m_ExEvent.Raise();
            }
            else
            {
                System.Windows.MessageBox.Show("No view selected. Please select a valid view.", "Error");
                Logger.LogInfo("No view selected for setting home location.");
            }
        }

    }
}
