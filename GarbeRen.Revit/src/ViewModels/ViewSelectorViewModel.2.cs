/*
 * Backs a window for picking Revit section and elevation views. It wraps the given views as
 * ViewItem lists, tracks the chosen view and an origin point, and passes work to a
 * ViewSelectorHandler through an ExternalEvent. Each command first writes the handler's fields
 * (request kind, view list, selected view, origin) and then raises the event, so the handler sees
 * the values written last. The origin comes from the user picking two reference planes in a floor,
 * area or ceiling plan, or a scope box in a 3D view. Geometry helpers turn that pick into an
 * intersection point, which is converted, rounded to two decimals and shown as text through
 * DisplaySelectedOrigin.
 */
using System;
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using Autodesk.Revit.UI;
using System.Collections.Generic;
using Autodesk.Revit.UI.Selection;
using System.Windows.Input;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using MessageBox = System.Windows.MessageBox;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using GarbeRen.Revit.Helpers;
using System.Windows;
using System.Windows.Media;
using ObjectType = Autodesk.Revit.UI.Selection.ObjectType;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Binding target of the view selector window; RaisePropertyChanged, called by every notifying
    /// setter here, comes from ObjectBase.
    /// </summary>
    public class ViewSelectorViewModel : ObjectBase
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _Views;
        /// <summary>
        /// Holds every view passed to the constructor, wrapped as ViewItem. It is the source for
        /// FilteredViews and is copied into a list for the handler on each request; its setter
        /// raises no change notification.
        /// </summary>
        public ObservableCollection<ViewItem> Views
        {
            get { return _Views; }
            set { _Views = value; }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _SectionViews;
        /// <summary>
        /// Built once in the constructor from Views, so later changes to Views do not reach it.
        /// </summary>
        public ObservableCollection<ViewItem> SectionViews
        {
            get { return _SectionViews; }
            set { _SectionViews = value; }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<ViewItem> _ElevationViews;
        /// <summary>
        /// Like SectionViews, a constructor-time snapshot of the Elevation items in Views.
        /// </summary>
        public ObservableCollection<ViewItem> ElevationViews
        {
            get { return _ElevationViews; }
            set { _ElevationViews = value; }
        }

        /// <summary>
        /// Carries request data to Revit: callers write its fields and then call m_ExEvent.Raise,
        /// so each field must be set before the raise.
        /// </summary>
        public ViewSelectorHandler m_Handler;
        public ExternalEvent m_ExEvent;
        /// <summary>
        /// Null until a pick succeeds and again after Reset. The code here stores only XYZ values
        /// in it, while DisplaySelectedOrigin also accepts an Element.
        /// </summary>
        public object SelectedOrigin;

        ViewItem _selectedView;
        /// <summary>
        /// ChangeView, SelectReferencePlanes and SetHome check this and stop or warn while it is
        /// null. IsVisible and IsReferencePlaneEnabled derive from it, but this setter does not
        /// notify them.
        /// </summary>
        public ViewItem SelectedView
        {
            get { return _selectedView; }
            set
            {
                _selectedView = value;
                RaisePropertyChanged("SelectedView");
            }
        }

        private string _numericValue;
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

        private string _selectedViewName;
        public string SelectedViewName
        {
            get { return _selectedViewName; }
            set
            {
                _selectedViewName = value;
                RaisePropertyChanged("SelectedViewName");
            }
        }

        /// <summary>
        /// Computed from SelectedView. The setter discards the assigned value and only raises a
        /// notification so bindings re-read the getter, which is how ChangeView refreshes it.
        /// </summary>
        public Visibility IsVisible
        {
            get
            {
                if (SelectedView != null)
                    return Visibility.Visible;
                else
                    return Visibility.Collapsed;
            }
            set
            {
                RaisePropertyChanged("IsVisible");
            }
        }

        /// <summary>
        /// Black when a view is selected and gray otherwise; assigning to it only triggers a
        /// re-read by the bindings.
        /// </summary>
        public SolidColorBrush IsReferencePlaneEnabled
        {
            get
            {
                if (SelectedView != null)
                    return Brushes.Black;
                else
                    return Brushes.Gray;
            }
            set
            {
                RaisePropertyChanged("IsReferencePlaneEnabled");
            }
        }

        private string _selectedViewType;
        /// <summary>
        /// Setting it rebuilds FilteredViews at once, so the filtered list follows every change of
        /// the type text.
        /// </summary>
        public string SelectedViewType
        {
            get { return _selectedViewType; }
            set
            {
                _selectedViewType = value;
                RaisePropertyChanged("SelectedViewType");
                UpdateFilteredViews();
            }
        }

        private ObservableCollection<ViewItem> _filteredViews;
        public ObservableCollection<ViewItem> FilteredViews
        {
            get { return _filteredViews; }
            set
            {
                _filteredViews = value;
                RaisePropertyChanged("FilteredViews");
            }
        }
        /// <summary>
        /// Only Section and Elevation items are kept, compared by their ViewType string; a
        /// SelectedViewType of Section or Elevation keeps only that type. With Views still null,
        /// FilteredViews keeps its previous value.
        /// </summary>
        private void UpdateFilteredViews()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(UpdateFilteredViews)}");
            if (Views == null) return;

            // With SelectedViewType "FloorPlan" or null, the condition takes its second branch and
            // both Section and Elevation items stay; with "Section", only Section items stay. The
            // new collection replaces the old one through the setter, which notifies
            // FilteredViews.
            var filtered = Views
                .Where(v => (SelectedViewType == ViewType.Section.ToString() || SelectedViewType == ViewType.Elevation.ToString())
                    ? v.ViewType == SelectedViewType
                    : v.ViewType == ViewType.Section.ToString() || v.ViewType == ViewType.Elevation.ToString())
                .ToList();
            FilteredViews = new ObservableCollection<ViewItem>(filtered);
        }

        /// <summary>
        /// Computed on every read from SelectedOrigin and the document's display unit system; null
        /// gives the placeholder text.
        /// </summary>
        public string DisplaySelectedOrigin
        {
            get
            {
                if (SelectedOrigin != null)
                {
                    var unitSystem = uidoc.Document.DisplayUnitSystem;
                    string x, y;

                    // An XYZ is used as it is. Any other value is cast to Element, and its point
                    // is worked out from the active view rather than from the marker view used in
                    // SelectReferencePlanes.
                    if (SelectedOrigin is XYZ)
                    {
                        var point = (XYZ)SelectedOrigin;
                        x = Conversions.ToString(Math.Round(ConvertToProjectUnit(unitSystem, point.X), 2));
                        y = Conversions.ToString(Math.Round(ConvertToProjectUnit(unitSystem, point.Y), 2));
                    }
                    else
                    {
                        var element = (Element)SelectedOrigin;
                        var point = FindIntersectionPoint(element, uidoc.Document, uidoc.ActiveView);
                        x = Conversions.ToString(Math.Round(ConvertToProjectUnit(unitSystem, point.X), 2));
                        y = Conversions.ToString(Math.Round(ConvertToProjectUnit(unitSystem, point.Y), 2));
                    }

                    return FormatSelectedOrigin(x, y, unitSystem);
                }
                else
                    return "Selected Origin (To be determined)";
            }
            // The assigned string is ignored; raising the notification makes bindings call the
            // getter, which rebuilds the text from SelectedOrigin.
            set
            {
                RaisePropertyChanged("DisplaySelectedOrigin");
            }
        }

        /// <summary>
        /// Gives the getters and the pick code access to the active view, selection and document;
        /// it is assigned in the constructor.
        /// </summary>
        public UIDocument uidoc;
        /// <summary>
        /// Each command ignores its parameter and calls the method of the same meaning.
        /// </summary>
        public ICommand ChangeViewCommand
        {
            get { return _ChangeViewCommand; }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _ChangeViewCommand;
        public ICommand SelectReferencePlanesCommand
        {
            get { return _SelectReferencePlanesCommand; }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _SelectReferencePlanesCommand;

        public ICommand ResetCommand
        {
            get { return _ResetCommand; }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _ResetCommand;

        public ICommand SetHomeCommand
        {
            get => _SetHomeCommand;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ICommand _SetHomeCommand;

        /// <summary>
        /// Wraps each incoming view as a ViewItem, splits out the section and elevation subsets,
        /// wires the commands, and stores the document and handler references.
        /// </summary>
        public ViewSelectorViewModel(IEnumerable<View> viewList, UIDocument _uidoc, ViewSelectorHandler handler,
            ExternalEvent exEvent)
        {
            Views = new ObservableCollection<ViewItem>(viewList.Select(v => new ViewItem(v)));

            // Section views should be filtered by ViewType
            SectionViews =
                new ObservableCollection<ViewItem>(Views.Where(v => v.ViewType == ViewType.Section.ToString()));

            // Elevation views should be filtered by ViewType
            ElevationViews =
                new ObservableCollection<ViewItem>(Views.Where(v => v.ViewType == ViewType.Elevation.ToString()));

            _ChangeViewCommand = new RelayCommand(new Action<object>(a => ChangeView()));
            _SelectReferencePlanesCommand = new RelayCommand(new Action<object>(a => SelectReferencePlanes()));
            _ResetCommand = new RelayCommand(new Action<object>(a => Reset()));
            _SetHomeCommand = new RelayCommand(new Action<object>(a => SetHome()));
            uidoc = _uidoc;
            m_Handler = handler;
            m_ExEvent = exEvent;
            // Clears SelectedView on the handler passed in, so it does not hold a selection from
            // before this view model.
            m_Handler.SelectedView = null;
            // Only raises a notification; the getter returns the placeholder because
            // SelectedOrigin is still null.
            DisplaySelectedOrigin = "Selected Origin (To be determined)";
        }

        public void ChangeView()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ChangeView)}");
            // Both assignments are discarded by their setters and serve only to make the bindings
            // re-read the getters.
            IsVisible = Visibility.Visible;
            IsReferencePlaneEnabled = Brushes.Black;
            if (SelectedView != null)
            {
                m_Handler.Views = this.Views.ToList();
                m_Handler.SelectedView = SelectedView;
                m_Handler.request = ViewSelectorRequest.SelectReferencePlanes;
                // GetObjectValue copies boxed value types and returns other objects unchanged; XYZ
                // is a class, so the handler receives the same point object.
                m_Handler.SelectedOrigin = RuntimeHelpers.GetObjectValue(SelectedOrigin);
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Lets the user choose an origin by picking in the active view. On success it stores the
        /// point, updates the displayed text and raises a SelectReferencePlanes request. It returns
        /// early, with a message, on a wrong view type, an invalid pick or a point that cannot be
        /// found.
        /// </summary>
        private void SelectReferencePlanes()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(SelectReferencePlanes)}");
            if (SelectedView == null)
                return;

            var activeview = uidoc.ActiveView;

            // This is the first view whose lower-cased name starts with "*garberen" and ends with
            // "solve*". It is the view used to intersect planes, and it may be null. When it is
            // null, the intersection helpers return null and the user is shown the "could not
            // determine" message.
            var scopeboxView = (View)new FilteredElementCollector(uidoc.Document)
                .OfCategory(BuiltInCategory.OST_Views)
                .FirstOrDefault(x => x.Name.ToLower().StartsWith("*garberen") && x.Name.ToLower().EndsWith("solve*"));


            // Used only in the prompt text for the 3D scope box pick.
            var elevationName = ((Element)SelectedView.ViewObject).Name;
            var sel = uidoc.Selection;
            var refPlaneSelFilter = new SelReferencePlaneFilter();
            var scopeBoxSelFilter = new SelScopeBoxFilter();
            var unitSystem = uidoc.Document.DisplayUnitSystem;

            Element selectedScopeBox = null;
            XYZ intersectionPoint = new XYZ(0, 0, 0);

            double x1, y1, x2, y2;

            try
            {
                // Only floor, area, ceiling and 3D views get past this check; any other view shows
                // the view-type message and stops.
                if (IsAccurateViewType())
                {
                    try
                    {
                        if (activeview.ViewType == ViewType.FloorPlan ||
                                                activeview.ViewType == ViewType.AreaPlan ||
                                                activeview.ViewType == ViewType.CeilingPlan)
                        {
                            // PickObject waits for the user, and cancelling throws, which the
                            // inner catch reports as an invalid selection. The as-cast gives null
                            // for any element that is not a ReferencePlane.
                            var xrefPlane = uidoc.Document.GetElement(
                                    sel.PickObject(ObjectType.Element,
                                        refPlaneSelFilter,
                                        "Select first reference plane").ElementId)
                                as ReferencePlane;

                            ReferencePlane yrefPlane;
                            // The thrown message is matched word for word in the catch below,
                            // which then shows the view-type prompt instead of the selection
                            // error.
                            if (IsAccurateViewType())
                                yrefPlane = uidoc.Document.GetElement(
                                        sel.PickObject(ObjectType.Element,
                                            refPlaneSelFilter,
                                            "Select second reference plane").ElementId)
                                    as ReferencePlane;
                            else
                            {
                                throw new Exception("Not a valid view type");
                            }

                            if (xrefPlane == null || yrefPlane == null)
                            {
                                MessageBox.Show(
                                    "One or both selected elements are not valid reference planes.",
                                    "Error",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error);
                                return;
                            }

                            // Intersects the two planes as seen in the marker view found above,
                            // not in the active view.
                            var intersectionPointOfPlanes = GetIntersectionPointOfSelection(
                                xrefPlane,
                                yrefPlane,
                                scopeboxView);

                            if (intersectionPointOfPlanes == null)
                            {
                                MessageBox.Show(
                                    "Could not determine intersection point between selected reference planes.",
                                    "Error",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error);
                                return;
                            }

                            // normalize Z for model intent
                            intersectionPoint = new XYZ(
                                intersectionPointOfPlanes.X,
                                intersectionPointOfPlanes.Y,
                                0);


                            // Reset must run before the assignment because it sets SelectedOrigin
                            // to null. In the other order the picked point would be lost. Reset
                            // also raises the external event with a Reset request.
                            Reset();
                            SelectedOrigin = intersectionPoint;
                        }

                        // The plan and 3D branches test different view types, so at most one of
                        // them runs for a given view.
                        if (activeview.ViewType == ViewType.ThreeD)
                        {
                            var msg =
                                $"{elevationName} - Select the desired Scope Box to move this view over.";
                            selectedScopeBox = uidoc.Document.GetElement(
                                sel.PickObject(ObjectType.Element,
                                    scopeBoxSelFilter,
                                    msg)
                            ) as Element;

                            // Can return null after showing its own warning, or a bounding-box
                            // center whose Z is kept, unlike the plan branch.
                            var scopeBoxOrigin = FindIntersectionPoint(selectedScopeBox, uidoc.Document, scopeboxView);

                            if (!IsAccurateViewType()) throw new Exception("Not a valid view type");

                            // When the result is null, the origin stays cleared by Reset and no
                            // selection request is sent.
                            Reset();

                            if (scopeBoxOrigin == null)
                                return;

                            SelectedOrigin = scopeBoxOrigin;
                        }
                    }
                    catch (Exception ex)
                    {
                        var error = ex;
                        Logger.LogWarning(error.Message);
                        // CompareString with text comparison off returns 0 only for this exact
                        // message. Any other failure, including a cancelled pick, gets the generic
                        // selection error.
                        if (Operators.CompareString(error.Message, "Not a valid view type", false) == 0)
                            MessageBox.Show(
                                "Please make sure when setting new reference planes/scopebox that you are in a view plan or 3D view");
                        else
                        {
                            MessageBox.Show(
                                "Reference Plane selection invalid. Please try again.",
                                "Error",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error);
                        }

                        return;
                    }
                }
                else
                {
                    MessageBox.Show(
                        "Please make sure when setting new reference planes/scopebox that you are in a view plan or 3D view");
                    return;
                }
            }
            catch (Exception ex2)
            {
                // Rethrows as a plain Exception carrying only the original message.
                var error2 = ex2;
                Logger.LogWarning(error2.Message);
                throw new Exception(error2.Message);
            }


            // Reached only when a branch above has stored an XYZ in SelectedOrigin.
            m_Handler.Views = this.Views.ToList();
            m_Handler.SelectedView = SelectedView;
            m_Handler.request = ViewSelectorRequest.SelectReferencePlanes;
            m_Handler.SelectedOrigin = RuntimeHelpers.GetObjectValue(SelectedOrigin);
            // Reads the X property by name through the Visual Basic late-binding runtime. For the
            // XYZ stored above, this is the point's X in internal units.
            x1 = Conversions.ToDouble(
                    NewLateBinding.LateGet(
                        SelectedOrigin,
                        null,
                        "X",
                        new object[0],
                        null,
                        null,
                        null
                    )
                );

            y1 = Conversions.ToDouble(
                    NewLateBinding.LateGet(
                        SelectedOrigin,
                        null,
                        "Y",
                        new object[0],
                        null,
                        null,
                        null
                    )
                );

            // With IMPERIAL, an internal value of 32.8084 converts to 10.00000 meters, rounds to
            // 10 and displays as "10m"; with any other unit system the raw value is only rounded.
            x2 = Math.Round(ConvertToProjectUnit(unitSystem, x1), 2);
            y2 = Math.Round(ConvertToProjectUnit(unitSystem, y1), 2);

            DisplaySelectedOrigin = FormatSelectedOrigin(
                Conversions.ToString(x2),
                Conversions.ToString(y2),
                unitSystem
            );
            // Raised last, once every handler field for this request has been filled.
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Clears the selected origin and asks the handler to reset the views
        /// </summary>
        private void Reset()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(Reset)}");

            m_Handler.Views = Views.ToList();
            m_Handler.request = ViewSelectorRequest.Reset;
            m_ExEvent.Raise();
            // m_Handler.SelectedOrigin is left as it was; only the local origin and its text are
            // cleared.
            SelectedOrigin = null;
            DisplaySelectedOrigin = "Selected Origin (To be determined)";
        }

        /// <summary>
        /// Sends a ResetAndClose request with the current views. Errors while doing so are logged
        /// and shown to the user but not rethrown.
        /// </summary>
        public void OnWindowClosing()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(OnWindowClosing)}");
            try
            {
                m_Handler.Views = this.Views.ToList();
                m_Handler.request = ViewSelectorRequest.ResetAndClose;
                m_ExEvent.Raise();
                SelectedOrigin = null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                MessageBox.Show(
                    "An error occurred while closing the window: " + ex.Message,
                    "Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Finds a scope box's origin in three steps. The reference planes matched to the box come
        /// first: more than two gives a warning and null, and exactly two are intersected.
        /// Otherwise the box's center planes are intersected when there are exactly two. As a last
        /// resort it uses the center of the element's bounding box. Any null argument gives null.
        /// </summary>
        public XYZ FindIntersectionPoint(Element scopeBox, Document doc, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(FindIntersectionPoint)}");
            if (scopeBox == null || doc == null || view == null) return null;

            var planeList = OptionTools.GetScopeBoxPlanes(doc, scopeBox.Id);
            if (planeList == null) return null;

            if (planeList.Count > 2)
            {
                Logger.LogWarning("Too many reference planes similar to the center planes of the scope box. Manual selection required.");
                MessageBox.Show(
                    "The selected Scope Box contains too many Reference Planes similar to the two center Reference Planes of the Scope Box.\r\n" +
                    "Please select a Reference Plane on the View Plan to define the new elevation position more accurately.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                return null;
            }

            // The entries are cast to ReferencePlane, so the list returned by GetScopeBoxPlanes
            // must hold reference planes for this step to work.
            if (planeList.Count == 2)
            {
                var result = GetIntersectionPointOfSelection(
                                (ReferencePlane)planeList[0],
                                (ReferencePlane)planeList[1],
                                view);
                ShowIntersectionWarningIfNeeded(result);
                return result;
            }

            // Reached when GetScopeBoxPlanes found zero or one plane.
            var basedCenterPlanes = LocationService.GetScopeBoxCenterPlanes(doc, scopeBox.Id, view);
            if (basedCenterPlanes != null && basedCenterPlanes.Count == 2)
            {
                var result = GetIntersectionPointOfSelection(basedCenterPlanes[0], basedCenterPlanes[1], view);
                ShowIntersectionWarningIfNeeded(result);
                return result;
            }

            // Uses the model bounding box (null view). For Min (0,0,0) and Max (10,20,6), the
            // result is (5,10,3).
            var bbox = scopeBox.get_BoundingBox(null);
            return bbox != null
                ? (bbox.Min + bbox.Max) * 0.5
                : null;
        }

        /// <summary>
        /// Warns the user only when the intersection step gave no point; a found point passes
        /// through silently.
        /// </summary>
        private void ShowIntersectionWarningIfNeeded(XYZ point)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ShowIntersectionWarningIfNeeded)}");
            if (point == null)
            {
                Logger.LogWarning("Could not find the intersection point. Manual selection required.");
                MessageBox.Show(
                    "Could not find the intersection point.\r\n" +
                    "Please select a Reference Plane on the View Plan to define the new elevation position more accurately.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Builds an unbound line in the view's sketch plane that runs along the direction shared
        /// by the reference plane and that sketch plane. It returns null when the view has no
        /// sketch plane or when the two planes are parallel.
        /// </summary>
        public Line CreateCurveFromReferencePlane(View view, ReferencePlane element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(CreateCurveFromReferencePlane)}");
            try
            {
                if (view == null || view.SketchPlane == null) return null;

                var viewPlane = view.SketchPlane.GetPlane();
                var refPlane = element.GetPlane();

                // The cross product of the two normals is the direction both planes share. For a
                // vertical plane with normal (1,0,0) in a plan view with normal (0,0,1), it is
                // (0,-1,0). Parallel planes give a zero vector.
                var dir = refPlane.Normal.CrossProduct(viewPlane.Normal);
                if (dir == null || dir.IsZeroLength())
                    return null;

                // The reference plane's origin is dropped onto the view plane so the line lies in
                // that plane.
                var origin = ProjectPointToPlane(refPlane.Origin, viewPlane);

                return Line.CreateUnbound(origin, dir.Normalize());
            }
            catch (Exception exception)
            {
                Logger.LogWarning(exception.Message);
                // A bare throw keeps the original exception and stack after logging.
                throw;
            }
        }

        /// <summary>
        /// Subtracts the point's signed distance along the plane normal. For plane origin (0,0,0),
        /// normal (0,0,1) and point (3,4,5), the distance is 5 and the result is (3,4,0).
        /// </summary>
        private XYZ ProjectPointToPlane(XYZ pt, Plane pl)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ProjectPointToPlane)}");
            var diff = pt - pl.Origin;
            var axis = diff.DotProduct(pl.Normal);
            return pt - axis * pl.Normal;
        }

        /// <summary>
        /// Turns both planes into lines in the given view and returns their crossing point. It
        /// returns null if either line cannot be built or the lines do not meet at a point.
        /// </summary>
        public XYZ GetIntersectionPointOfSelection(ReferencePlane xplanes, ReferencePlane yplane, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(GetIntersectionPointOfSelection)}");
            try
            {
                var xLine = CreateCurveFromReferencePlane(view, xplanes);
                var yLine = CreateCurveFromReferencePlane(view, yplane);
                if (xLine == null || yLine == null)
                    return null;

                // The detailed intersect result is disposed when the method leaves.
                using var result = xLine.Intersect(yLine, CurveIntersectResultOption.Detailed);
                if (result == null) return null;

                var sct = result.Result;
                // Two crossing lines report Overlap, with the meeting point in the first overlap.
                // Any other result, such as parallel lines that never meet, falls through to null.
                if (sct == SetComparisonResult.Overlap)
                {
                    var overlaps = result.GetOverlaps();
                    if (overlaps != null && overlaps.Count > 0)
                        return overlaps[0].Point;
                }

                return null;
            }
            catch (Exception exception)
            {
                Logger.LogWarning(exception.Message);
                throw;
            }
        }

        /// <summary>
        /// Accepts only floor, area, ceiling and 3D views as the active view, the kinds where the
        /// pick code in SelectReferencePlanes has a branch.
        /// </summary>
        public bool IsAccurateViewType()
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(IsAccurateViewType)}");
            var activeview = uidoc.ActiveView;

            if (activeview.ViewType == ViewType.FloorPlan ||
                activeview.ViewType == ViewType.AreaPlan ||
                activeview.ViewType == ViewType.CeilingPlan ||
                activeview.ViewType == ViewType.ThreeD)
                return true;
            return false;
        }

        /// <summary>
        /// IMPERIAL values go through ConvertFromInternalUnits with meters; METRIC and every other
        /// unit system return the value untouched.
        /// </summary>
        public double ConvertToProjectUnit(DisplayUnit unitSystem, double value)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(ConvertToProjectUnit)}");
            switch (unitSystem)
            {
                case DisplayUnit.IMPERIAL:
                    return UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Meters);

                case DisplayUnit.METRIC:
                    return value;

                default:
                    return value;
            }
        }

        /// <summary>
        /// Picks the suffix with the same IMPERIAL test as ConvertToProjectUnit, so "m" appears
        /// with converted values and "'" with untouched ones.
        /// </summary>
        private string FormatSelectedOrigin(string x, string y, DisplayUnit unitSystem)
        {
            Logger.LogDebug($"{nameof(ViewSelectorViewModel)}.{nameof(FormatSelectedOrigin)}");
            var unit = unitSystem == DisplayUnit.IMPERIAL ? "m" : "'";
            return $"Selected Origin ( {x}{unit}, {y}{unit} )";
        }

        /// <summary>
        /// Sends only the selected view with a SetHome request; unlike the other requests, it does
        /// not refresh the handler's view list. Without a selection it shows an error and logs
        /// instead.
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
                MessageBox.Show("No view selected. Please select a valid view.", "Error");
                Logger.LogInfo("No view selected for setting home location.");
            }
        }
    }
}
