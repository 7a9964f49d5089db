/*
 * Runs Revit view-moving requests for a GarbeRen view selector as an external event handler, so
 * model changes happen inside Revit's API context. Execute reads the project origin and finds the
 * plan view whose name starts with "*garberen" and ends with "solve*", then dispatches on the
 * request field. It can reset elevation and section views to stored original locations, move a
 * chosen elevation to a picked origin, or save a section's current origin as its home marker. The
 * caller must fill request, Views, SelectedView and SelectedOrigin before raising the event;
 * ProjectOrigin is recomputed on every Execute and feeds scope-box and offset calculations.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
namespace GarbeRen.Revit
{
    /// <summary>
    /// Each public field is set from outside before the external event runs, and is read during
    /// Execute.
    /// </summary>
    public class ViewSelectorHandler : IExternalEventHandler
    {
        /// <summary>
        /// Chooses which branch Execute takes; an unmatched value does nothing beyond computing
        /// ProjectOrigin and the solve view.
        /// </summary>
        public ViewSelectorRequest request;
        /// <summary>
        /// Stored view records, matched to Revit views by exact, case-sensitive name; supplies the
        /// original X/Y/Z locations used for offsets and resets.
        /// </summary>
        public List<ViewItem> Views;
        public ViewItem SelectedView;
        /// <summary>
        /// Typed as object: HandleCoordinates reads X and Y from it dynamically, while Handle3D
        /// casts it to Element, so the value must suit whichever path uses it.
        /// </summary>
        public object SelectedOrigin;
        /// <summary>
        /// Overwritten at the start of every Execute; GetMainScope and GetAuthoredMoveOffset
        /// measure from it.
        /// </summary>
        public XYZ ProjectOrigin;

        public ViewSelectorHandler()
        {
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(ViewSelectorHandler)}.{request.ToString()}");
            Document doc = app.ActiveUIDocument.Document;
            UIDocument uidoc = app.ActiveUIDocument;
            LocationService locationService = new LocationService();
            // Computed before any branch because the scope-box search and the authored offset both
            // depend on it.
            ProjectOrigin = locationService.GetProjectOrigin(doc);

            // Lower-casing both name checks makes the match case-insensitive, so a view named like
            // "*GarbeRen Solve*" is found; the result is null when no view matches.
            View lspecView = (View)new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_Views)
                .FirstOrDefault(x => x.Name.ToLower().StartsWith("*garberen") && x.Name.ToLower().EndsWith("solve*"));

            // The reference-plane path resets every view to its stored location first, so the new
            // move starts from known positions.
            if (request == ViewSelectorRequest.SelectReferencePlanes)
            {
                ResetViewPositions(doc, lspecView);
                PrepareElevationMove(uidoc, lspecView);
            }
            else if (request == ViewSelectorRequest.Reset)
            {
                ResetViewPositions(doc, lspecView);
            }
            else if (request == ViewSelectorRequest.ResetAndClose)
            {
                ResetViewPositions(doc, lspecView);
                // ResetAndClose adds a second transaction after the per-view reset transactions,
                // so section markers are restored as a separate undo step.
                using (Transaction transaction = new Transaction(doc, "Reset Views to Home"))
                {
                    transaction.Start();
                    SolveTools.ResetViewSectionMarkers(doc);
                    transaction.Commit();
                }
            }
            else if (request == ViewSelectorRequest.SetHome)
            {
                HandleSetHome(doc);
            }
        }

        /// <summary>
        /// Gathers and validates the solve view, the reference planes and the main scope box,
        /// locates the target elevation and its element, then hands off to ProcessElement.
        /// </summary>
        public void PrepareElevationMove(UIDocument uidoc, View lspecView)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            string viewName = SelectedView.ViewObject.Name;
            string TransactionName = $"Move Elevation to {viewName}";
            Document doc = uidoc.Document;
            Selection sel = uidoc.Selection;

            // Throws when the solve view is missing, so everything after this can rely on
            // lspecView being non-null.
            ValidateGarbeRenView(lspecView);
            var allPlanes = GetAllReferencePlanes(doc);

            Element mainScope = GetMainScope(uidoc, lspecView);

            List<ReferencePlane> xPlanes, yPlanes;
            List<double> halfPlanes;
            ExtractReferencePlanes(lspecView, allPlanes, mainScope, out xPlanes, out yPlanes, out halfPlanes);

            ValidateReferencePlaneCounts(xPlanes, yPlanes);

            View viewElevationFront = GetElevationView(uidoc, viewName);
            double planeOffset = GetPlaneOffset(viewName, viewElevationFront);
            // Shifts the elevation origin along its view direction by the non-positive offset from
            // GetPlaneOffset.
            XYZ viewElevationFrontOrigin = viewElevationFront.Origin.Add(viewElevationFront.ViewDirection * planeOffset);
            Element elementElevationFront = GetElevationElement(uidoc, viewName, viewElevationFront);

            // Intersections are computed in the solve view from every X/Y plane pair.
            var points = GetAllIntersectionPoints(lspecView, xPlanes, yPlanes);
            var pointsLeft = new List<Tuple<double, XYZ>>();
            var pointsRight = new List<Tuple<double, XYZ>>();

            ProcessElement(uidoc, viewElevationFrontOrigin, points, elementElevationFront, viewElevationFront, sel);
        }

        /// <summary>
        /// Sorts the document's reference planes into X-direction and Y-direction lists using their
        /// bounding boxes in the solve view, and records half-lengths of the planes tied to the
        /// main scope box.
        /// </summary>
        private void ExtractReferencePlanes(View view, IList<Element> allPlanes, Element mainScope,
            out List<ReferencePlane> xPlanes, out List<ReferencePlane> yPlanes, out List<double> halfPlanes)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            xPlanes = new List<ReferencePlane>();
            yPlanes = new List<ReferencePlane>();
            halfPlanes = new List<double>();

            foreach (ReferencePlane item in allPlanes)
            {
                var direction = CurveDirectionFromReferencePlane(view, item);
                // Reads the plane's "Scope Box" parameter; a plane without that parameter, or with
                // no box assigned, is skipped.
                ElementId scopereferenceId = item.LookupParameter("Scope Box")?.AsElementId();

                if (direction == null || scopereferenceId == null || scopereferenceId == ElementId.InvalidElementId)
                    continue;

                // The half-length is recorded only for planes in the main scope box, but planes
                // from any scope box still go on to the direction test.
                if (scopereferenceId == mainScope.Id)
                {
                    Line curve = CreateCurveFromReferencePlane(view, item);
                    halfPlanes.Add(curve.Length / 2);
                }

                // Min is never greater than Max in any component, so the diagonal's components are
                // non-negative and only the positive axes need checking; a plane not aligned with
                // X or Y is added to neither list.
                if (direction.IsAlmostEqualTo(new XYZ(1, 0, 0)))
                    xPlanes.Add(item);
                else if (direction.IsAlmostEqualTo(new XYZ(0, 1, 0)))
                    yPlanes.Add(item);
            }
        }

        /// <summary>
        /// Warns when either direction has no planes. The exception is caught by the catch below
        /// and only logged, so PrepareElevationMove continues with the lists as they are.
        /// </summary>
        private void ValidateReferencePlaneCounts(List<ReferencePlane> xPlanes, List<ReferencePlane> yPlanes)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                if (xPlanes.Count == 0 || yPlanes.Count == 0)
                {
                    MessageBox.Show("No valid reference planes found for X or Y directions.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                    if (xPlanes.Count == 0)
                        throw new InvalidOperationException(
                            "No valid reference planes found for X directions. Please ensure reference planes are the correct type");
                    if (yPlanes.Count == 0)
                        throw new InvalidOperationException(
                            "No valid reference planes found for Y directions. Please ensure reference planes are the correct type");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
            }
        }

        /// <summary>
        /// Finds a view by exact name; CompareString with textCompare false compares binary and
        /// returns 0 only on an exact match. Returns null when none matches.
        /// </summary>
        private View GetElevationView(UIDocument uidoc, string viewName)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            return new FilteredElementCollector(uidoc.Document)
                .OfCategory(BuiltInCategory.OST_Views)
                .OfClass(typeof(View))
                .Cast<View>()
                .FirstOrDefault(v => Operators.CompareString(v.Name, viewName, false) == 0);
        }

        /// <summary>
        /// Picks the stored original Y location for a view facing along ±Y and the X location for
        /// one facing along ±X, then forces the result to be zero or negative.
        /// </summary>
        private double GetPlaneOffset(string viewName, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            ViewItem viewItem = Views.FirstOrDefault(v => Operators.CompareString(v.ViewName, viewName, false) == 0);
            // A view with no stored record gets no offset.
            if (viewItem == null)
                return 0;

            XYZ viewDirection = view.ViewDirection;
            double planeOffset = 0;

            if (IsDirectionMatch(viewDirection, 0, 1, 0) || IsDirectionMatch(viewDirection, 0, -1, 0))
                planeOffset = viewItem.ViewOriginalYLocation;
            else if (IsDirectionMatch(viewDirection, 1, 0, 0) || IsDirectionMatch(viewDirection, -1, 0, 0))
                planeOffset = viewItem.ViewOriginalXLocation;

            // Example: a stored value of 12.5 becomes -12.5, while -3 stays -3. A view facing any
            // other direction keeps 0.
            if (planeOffset > 0)
                planeOffset *= -1;

            return planeOffset;
        }

        /// <summary>
        /// Searches elements visible in the elevation view for one whose name equals the view name;
        /// when none is found, the view element itself is returned.
        /// </summary>
        private Element GetElevationElement(UIDocument uidoc, string viewName, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            Element elementElevationFront = new FilteredElementCollector(uidoc.Document, view.Id)
                .FirstOrDefault(e => Operators.CompareString(e.Name, viewName, false) == 0);

            if (elementElevationFront == null)
                elementElevationFront = uidoc.Document.GetElement(view.Id);

            return elementElevationFront;
        }

        /// <summary>
        /// Builds one point per X/Y plane pair that intersects, with Z flattened to 0; for example
        /// 3 X planes and 4 Y planes give at most 12 points.
        /// </summary>
        private List<XYZ> GetAllIntersectionPoints(View view, List<ReferencePlane> xPlanes, List<ReferencePlane> yPlanes)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            List<XYZ> points = new List<XYZ>();
            foreach (var item in xPlanes)
            {
                foreach (var yitem in yPlanes)
                {
                    XYZ intersection = IntersectionPointBetweenTwoReferences(item, yitem, view);
                    if (intersection != null)
                        points.Add(new XYZ(intersection.X, intersection.Y, 0));
                }
            }
            return points;
        }

        /// <summary>
        /// Picks the project's main scope box in three tiers: a box named "Project Scope" visible
        /// in the view, then the smallest box containing ProjectOrigin in plan, then the box whose
        /// centre is nearest to it.
        /// </summary>
        private Element GetMainScope(UIDocument uidoc, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            Document doc = uidoc.Document;
            Element mainScope = null;

            // First attempt: find by name
            try
            {
                // Exceptions from the named lookup are swallowed so that the geometric search
                // below still runs.
                mainScope = new FilteredElementCollector(doc, view.Id)
                    .OfCategory(BuiltInCategory.OST_ScopeBoxes)
                    .WhereElementIsNotElementType()
                    .FirstOrDefault(x => Operators.CompareString(x.Name, "Project Scope", false) == 0);
            }
            catch (Exception)
            {
            }

            if (mainScope != null)
                return mainScope;

            // Second attempt: collect the scope boxes of the view and compare geometry
            List<Element> scopes = new List<Element>();
            try
            {
                // Scope boxes visible in the solve view are tried first; when there are none, the
                // search widens to the whole document.
                scopes = new FilteredElementCollector(doc, view.Id)
                    .OfCategory(BuiltInCategory.OST_ScopeBoxes)
                    .WhereElementIsNotElementType()
                    .ToElements()
                    .ToList();
            }
            catch (Exception)
            {
                scopes = new List<Element>();
            }

            if (scopes.Count == 0)
            {
                scopes = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_ScopeBoxes)
                    .WhereElementIsNotElementType()
                    .ToElements()
                    .ToList();
            }

            if (scopes.Count == 0)
            {
                // With no scope boxes anywhere, the move stops here with a message and an
                // exception.
                MessageBox.Show("No Scope Boxes found in this document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                throw new InvalidOperationException("No Scope Boxes found.");
            }

            // Tolerance in model units that widens each box in X and Y, so an origin lying on a
            // box edge still counts as inside.
            const double tol = 0.05;

            // Find scopes containing ProjectOrigin (XY)
            Element scopeContaining = null;
            double scopeContainingVol = double.MaxValue;

            foreach (Element s in scopes)
            {
                var bb = s.get_BoundingBox(null);
                if (bb == null)
                    continue;

                if (PointInsideBBoxXY(ProjectOrigin, bb, tol))
                {
                    // Box volume, with each side clamped at zero. Example: if two boxes contain
                    // the origin with volumes 1000 and 200, the 200 box wins as the tighter fit.
                    double vol = Math.Max(0, bb.Max.X - bb.Min.X) *
                                 Math.Max(0, bb.Max.Y - bb.Min.Y) *
                                 Math.Max(0, bb.Max.Z - bb.Min.Z);

                    if (vol < scopeContainingVol)
                    {
                        scopeContainingVol = vol;
                        scopeContaining = s;
                    }
                }
            }

            if (scopeContaining != null)
                return scopeContaining;

            // Fallback: pick the scope nearest to ProjectOrigin in XY
            Element nearest = null;
            double nearestDist = double.MaxValue;

            // Only reached when no box contains the origin; boxes without a bounding box are
            // ignored here too.
            foreach (Element s in scopes)
            {
                var bb = s.get_BoundingBox(null);
                if (bb == null)
                    continue;

                double cx = 0.5 * (bb.Min.X + bb.Max.X);
                double cy = 0.5 * (bb.Min.Y + bb.Max.Y);
                // Straight-line plan distance from ProjectOrigin to the box centre; Z plays no
                // part.
                double d = Math.Sqrt(Math.Pow(ProjectOrigin.X - cx, 2) + Math.Pow(ProjectOrigin.Y - cy, 2));

                if (d < nearestDist)
                {
                    nearestDist = d;
                    nearest = s;
                }
            }

            // Null only when every box lacked a bounding box, since any measured distance is below
            // double.MaxValue.
            if (nearest == null)
            {
                MessageBox.Show("Could not determine a Scope Box near the Project Origin.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                throw new InvalidOperationException("Main Scope Box not found.");
            }

            return nearest;
        }

        /// <summary>
        /// Plan-only containment test: Z is ignored, and each bound is expanded by tol. A null
        /// point or box counts as outside.
        /// </summary>
        private bool PointInsideBBoxXY(XYZ p, BoundingBoxXYZ bb, double tol)
        {
            if (p == null || bb == null)
                return false;

            bool xOk = p.X >= bb.Min.X - tol && p.X <= bb.Max.X + tol;
            bool yOk = p.Y >= bb.Min.Y - tol && p.Y <= bb.Max.Y + tol;

            return xOk && yOk;
        }

        /// <summary>
        /// Shows a message and throws when the solve view is absent; the catch logs the message and
        /// rethrows the same exception to the caller.
        /// </summary>
        private void ValidateGarbeRenView(View lspecView)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                if (lspecView == null)
                {
                    MessageBox.Show("*Garberen Solve* View not found.", "Error", MessageBoxButton.OK,
                        MessageBoxImage.Error);
                    throw new InvalidOperationException("GarbeRen view is missing.");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw;
            }
        }

        private IList<Element> GetAllReferencePlanes(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            return new FilteredElementCollector(doc)
                .OfClass(typeof(ReferencePlane))
                .ToElements();
        }

        /// <summary>
        /// Entry point for moving the elevation; it passes on only the element, view and selection
        /// to HandleCoordinates.
        /// </summary>
        public void ProcessElement(UIDocument uiDoc, XYZ viewElevationFrontOrigin, IEnumerable<XYZ> points, Element elementElevationFront, View viewElevationFront, Selection sel)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            HandleCoordinates(uiDoc, elementElevationFront, viewElevationFront, sel);
        }

        /// <summary>
        /// Offset in plan from ProjectOrigin to the authored origin of the selected section.
        /// Example: authored (15, 20) with project origin (5, 5) gives (10, 15, 0).
        /// </summary>
        private XYZ GetAuthoredMoveOffset(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            var viewSection = SelectedView?.ViewObject as ViewSection;
            // A selected view that is not a section, or has no authored origin, gets a zero
            // offset.
            if (viewSection == null)
                return XYZ.Zero;

            var authoredOrigin = OptionTools.GetAuthoredViewOrigin(doc, viewSection);
            if (authoredOrigin == null)
                return XYZ.Zero;

            return new XYZ(authoredOrigin.X - ProjectOrigin.X, authoredOrigin.Y - ProjectOrigin.Y, 0);
        }

        /// <summary>
        /// Moves the elevation so its origin lands on SelectedOrigin plus the authored offset, then
        /// selects it and switches to it.
        /// </summary>
        private void HandleCoordinates(UIDocument uiDoc, Element elementElevationFront, View viewElevationFront, Selection sel)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                XYZ authoredMoveOffset = GetAuthoredMoveOffset(uiDoc.Document);
                XYZ viewOrigin = viewElevationFront.Origin;
                // SelectedOrigin is read dynamically, so any object with X and Y members
                // convertible to double works here.
                double newX = Conversions.ToDouble(((dynamic)SelectedOrigin).X) + authoredMoveOffset.X;
                double newY = Conversions.ToDouble(((dynamic)SelectedOrigin).Y) + authoredMoveOffset.Y;
                // The move is target minus the current origin, in plan only. Example:
                // SelectedOrigin X 10, offset X 2, view origin X 4 gives a move of 8 in X.
                var fromOrigin = new XYZ(newX - viewOrigin.X, newY - viewOrigin.Y, 0);

                MoveElementToOrigin(uiDoc, elementElevationFront, fromOrigin);
                SelectElement(elementElevationFront, sel);
                uiDoc.RequestViewChange(viewElevationFront);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                // Rethrows as a plain Exception that carries only the original message.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Places the elevation using the intersection points inside the chosen scope box's outline
        /// in the active view.
        /// </summary>
        private void Handle3D(UIDocument uiDoc, XYZ viewElevationFrontOrigin, IEnumerable<XYZ> points, Element elementElevationFront, View viewElevationFront, Selection sel)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            Outline selectedScopeBB = CreateOutLineFromElement(uiDoc.Document, (Element)SelectedOrigin);
            List<XYZ> xyzScope = new List<XYZ>();

            foreach (var x in points)
            {
                if (selectedScopeBB.Contains(x, 0))
                    xyzScope.Add(x);
            }

            // When no point lies inside the outline, the first intersection point is used, so the
            // single-point branch below runs.
            if (xyzScope.Count == 0)
                xyzScope.Add(points.ElementAtOrDefault(0));

            if (xyzScope.Count == 1)
            {
                // The chosen box's centre serves as the pick reference; the intersection point
                // nearest to it becomes the move target.
                XYZ pickReference = MidPointOfBoundingBox(uiDoc.Document, (Element)SelectedOrigin);
                XYZ firstPoint, secondPoint;
                CalculateClosestPoints(pickReference, viewElevationFrontOrigin, points, out firstPoint, out secondPoint);
                var movement = secondPoint;

                XYZ authoredMoveOffset = GetAuthoredMoveOffset(uiDoc.Document);
                XYZ viewOrigin = viewElevationFront.Origin;
                // Same target-minus-current-origin rule as HandleCoordinates, with the authored
                // offset added and Z kept at 0.
                var fromOrigin = new XYZ(movement.X + authoredMoveOffset.X - viewOrigin.X,
                                         movement.Y + authoredMoveOffset.Y - viewOrigin.Y,
                                         0);
                MoveElementToOrigin(uiDoc, elementElevationFront, fromOrigin);

                SelectElement(elementElevationFront, sel);
                uiDoc.RequestViewChange(viewElevationFront);
            }
            else 
                if (xyzScope.Count > 1)
            {
                ShowWarning("The selected Scope Box contains too many Reference Planes similar to the two center Reference Planes of the Scope Box.\r\nPlease select a Reference Plane on the View Plan to define the new elevation position more accurately.");
            }
            else
            {
                ShowWarning("The Reference Planes in the Scope Box you selected are not in the *GarbeRenSolve* plan.\r\nPlease check your model!");
            }
        }

        /// <summary>
        /// Sorts the points by distance to viewOrigin and, separately, to pickReference, and
        /// returns the nearest of each; First throws when points is empty.
        /// </summary>
        private void CalculateClosestPoints(XYZ pickReference, XYZ viewOrigin, IEnumerable<XYZ> points, out XYZ firstPoint, out XYZ secondPoint)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            var distancesLeft = points
                .Select(p => Tuple.Create((viewOrigin - p).GetLength(), p))
                .OrderBy(t => t.Item1)
                .ToList();

            var distancesRight = points
                .Select(p => Tuple.Create((pickReference - p).GetLength(), p))
                .OrderBy(t => t.Item1)
                .ToList();

            firstPoint = distancesLeft.First().Item2;
            secondPoint = distancesRight.First().Item2;
        }

        /// <summary>
        /// Moves the element inside its own undo step named after the selected view.
        /// </summary>
        private void MoveElementToOrigin(UIDocument uidoc, Element elem, XYZ fromOrigin)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            string viewName = SelectedView.ViewObject.Name;
            string TransactionName = "Move Elevation to " + viewName;
            using (Transaction transaction = new Transaction(uidoc.Document, TransactionName))
            {
                transaction.Start();
                // A view element has no Location, so the Viewer element from ViewSectionModel is
                // moved instead, in plan only.
                if (elem.Location == null)
                {
                    var viewmodel = new ViewSectionModel((ViewSection)elem);
                    ElementTransformUtils.MoveElements(uidoc.Document, new List<ElementId>() { viewmodel.Viewer.Id }, new XYZ(fromOrigin.X, fromOrigin.Y, 0));
                }
                else
                {
                    elem.Location.Move(fromOrigin);
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Replaces the current selection with just this element.
        /// </summary>
        private void SelectElement(Element elem, Selection sel)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            sel.SetElementIds(new List<ElementId>() { elem.Id });
        }

        private void ShowWarning(string message)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
        }

        /// <summary>
        /// Compares each component within the tolerance. Example: (0, -1, 0) matches the target (0,
        /// -1, 0) but not (0, 1, 0).
        /// </summary>
        public bool IsDirectionMatch(XYZ dir, double x, double y, double z, double tolerance = 0.0001)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            return Math.Abs(dir.X - x) < tolerance &&
                   Math.Abs(dir.Y - y) < tolerance &&
                   Math.Abs(dir.Z - z) < tolerance;
        }

        /// <summary>
        /// Takes the direction of the diagonal of the plane's bounding box in the view; only a box
        /// that is flat in the other two axes yields an exact axis direction. Returns null when the
        /// plane has no box in that view.
        /// </summary>
        public XYZ CurveDirectionFromReferencePlane(View view, ReferencePlane element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                var rpGeom = element.get_BoundingBox(view);
                if (rpGeom == null)
                    return null;

                var min = rpGeom.Min;
                var max = rpGeom.Max;
                // CreateBound throws for points too close together; the catch logs this and
                // rethrows it as a plain Exception.
                var curve = Line.CreateBound(min, max);
                var direction = curve.Direction;
                return direction;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Turns the bounding-box diagonal into a bound line; unlike the direction method, there is
        /// no null check on the box here.
        /// </summary>
        public Line CreateCurveFromReferencePlane(View view, ReferencePlane element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                var rpGeom = element.get_BoundingBox(view);
                var min = rpGeom.Min;
                var max = rpGeom.Max;
                var curve = Line.CreateBound(min, max);
                return curve;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Intersects the diagonal lines of the two planes in the view; a null result means no
        /// intersection and is skipped by the caller.
        /// </summary>
        public XYZ IntersectionPointBetweenTwoReferences(ReferencePlane xplanes, ReferencePlane yplane, View view)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                var yline = CreateCurveFromReferencePlane(view, yplane);
                var xline = CreateCurveFromReferencePlane(view, xplanes);
                return ProjectTools.GetIntersect(yline, xline);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Builds an outline from the element's bounding box in the active view, not in the solve
        /// view.
        /// </summary>
        public Outline CreateOutLineFromElement(Document doc, Element element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                var view = doc.ActiveView;
                var bounding = element.get_BoundingBox(view);
                var min = bounding.Min;
                var max = bounding.Max;
                var yline = new Outline(min, max);
                return yline;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Returns the centre of the element's bounding box in the active view.
        /// </summary>
        public XYZ MidPointOfBoundingBox(Document doc, Element element)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                var view = doc.ActiveView;
                var bounding = element.get_BoundingBox(view);
                var min = bounding.Min;
                var max = bounding.Max;
                var midcenter = (min + max) * 0.5;
                return midcenter;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex.Message);
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// For each elevation or section, moves its marker back to the stored original location,
        /// but only when both a matching name record and an element are found.
        /// </summary>
        private void ResetViewPositions(Document doc, View lspecView)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            var viewsToReset = GetResettableViews(doc);

            foreach (var view in viewsToReset)
            {
                var element = GetElementByName(doc, lspecView, view.Name);
                var viewItem = Views.FirstOrDefault(v => Operators.CompareString(v.ViewName, view.Name, false) == 0);

                if (viewItem != null && element != null)
                    MoveElementToOriginalLocation(doc, view, element, viewItem);
            }
        }

        /// <summary>
        /// Keeps only non-template elevation and section views.
        /// </summary>
        private List<View> GetResettableViews(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            return new FilteredElementCollector(doc)
                .OfClass(typeof(View))
                .Cast<View>()
                .Where(v => !v.IsTemplate && (v.ViewType == ViewType.Elevation || v.ViewType == ViewType.Section))
                .ToList();
        }

        /// <summary>
        /// Prefers an element visible in the solve view with this exact name; otherwise it falls
        /// back to any view in the document with the same name.
        /// </summary>
        private Element GetElementByName(Document doc, View lspecView, string viewName)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            Element element = lspecView == null ? null : new FilteredElementCollector(doc, lspecView.Id)
                .FirstOrDefault(x => Operators.CompareString(x.Name, viewName, false) == 0);

            if (element == null)
            {
                var target = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_Views)
                    .FirstOrDefault(x => Operators.CompareString(x.Name, viewName, false) == 0);

                if (target != null)
                    element = doc.GetElement(target.Id);
            }

            return element;
        }

        /// <summary>
        /// One transaction per view, so each reset is a separate undo step.
        /// </summary>
        private void MoveElementToOriginalLocation(Document doc, View view, Element element, ViewItem viewItem)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            using (Transaction transaction = new Transaction(doc, "Reset"))
            {
                transaction.Start();

                var viewOrigin = view.Origin;
                var viewItemOrigin = new XYZ(viewItem.ViewOriginalXLocation, viewItem.ViewOriginalYLocation, viewItem.ViewOriginalZLocation);
                // The move is stored original minus current origin, including Z. Example: stored
                // (10, 0, 0) and current (7, 2, 0) give a move of (3, -2, 0).
                var fromOrigin = viewItemOrigin.Subtract(viewOrigin);

                if (element.Location == null)
                {
                    var viewmodel = new ViewSectionModel((ViewSection)element);
                    ElementTransformUtils.MoveElements(doc, new List<ElementId>() { viewmodel.Viewer.Id }, fromOrigin);
                }
                else
                {
                    element.Location.Move(fromOrigin);
                }

                transaction.Commit();
            }
        }

        /// <summary>
        /// Saves the selected section's current origin as its home marker; views that are not
        /// sections are ignored, and failures are only logged.
        /// </summary>
        private void HandleSetHome(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            try
            {
                if (SelectedView != null && SelectedView.ViewObject != null)
                {
                    var view = SelectedView.ViewObject as View;
                    if (view is ViewSection viewSection)
                    {
                        var viewmodel = new ViewSectionModel(viewSection);
                        // Save the origin as the new Home/reset position
                        viewmodel.Marker = new XYZ(view.Origin.X, view.Origin.Y, view.Origin.Z);
                        // The saved marker is what later reset requests restore.
                        OptionTools.SaveViewSectionMarker(doc, viewmodel);
                        Logger.LogDebug($"Set home marker for {view.Name} at ({view.Origin.X}, {view.Origin.Y})");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(ViewSelectorHandler)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} - {ex.Message}");
            }
        }

        /// <summary>
        /// Required by IExternalEventHandler; this handler supplies no name.
        /// </summary>
        public string GetName()
        {
            return null;
        }
    }
}
