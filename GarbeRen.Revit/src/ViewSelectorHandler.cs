/*
 * Responds to requests raised through a Revit external event by moving elevation and section
 * markers in the model. Execute reads the request field and does one of four things: reset every
 * elevation and section tag to the location stored in Views; reset and then move the selected
 * elevation to the picked origin; reset and also reset section markers; or save the selected
 * section's current origin as its home marker. ProjectOrigin is recomputed on every Execute and is
 * later read by the scope-box lookup and by the authored offset. Each move runs in its own named
 * Transaction, so each reset and move is a separate undo step.
 */
using System;
using System.Windows;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Media.Animation;


using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit
{
	/// <summary>
	/// Revit calls Execute in an API context where transactions may be opened. The public fields
	/// are the inputs, and whatever raises the event must fill them first.
	/// </summary>
	public class ViewSelectorHandler : IExternalEventHandler
	{
		/// <summary>
		/// Chooses the branch in Execute. A value matched by none of the branches only computes
		/// ProjectOrigin and looks up the solve plan.
		/// </summary>
		public ViewSelectorRequest request;
		// Property to hold data from external commands
		public List<ViewItem> Views;                     // All views returnd from blocks and pins
		/// <summary>
		/// The name of ViewObject identifies the elevation to move and is used in the move
		/// transaction's name.
		/// </summary>
		public ViewItem SelectedView;                          // The view with the selected block
		/// <summary>
		/// HandleCoordinates reads this late-bound, so any object with readable X and Y members
		/// works there; Handle3D instead casts it to Element.
		/// </summary>
		public object SelectedOrigin;                                    // The block or PIN origin of the Elevation Block Location
		public XYZ ProjectOrigin;

		public ViewSelectorHandler() { }

		public void Execute(UIApplication app)
		{
			Logger.LogInfo(string.Format("{0}.{1}", nameof(ViewSelectorHandler), request.ToString()));

			Document doc = app.ActiveUIDocument.Document;
			UIDocument uidoc = app.ActiveUIDocument;

			LocationService locationService = new LocationService();
			// Must run before GetMainScope and GetAuthoredMoveOffset, which both read
			// ProjectOrigin.
			ProjectOrigin = locationService.GetProjectOrigin(doc);

			// Finds the solve plan by name, ignoring case: it must start with "*garberen" and end
			// with "solve*". It can be null here; ValidateGarbeRenView reports that later.
			Autodesk.Revit.DB.View lspecView = (View)new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Views).FirstOrDefault(x => x.Name.ToLower().StartsWith("*garberen") && x.Name.ToLower().EndsWith("solve*"));

			// Resetting first means the move computed next starts from the positions stored in
			// Views.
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
				// The marker reset runs in its own transaction, after the per-view reset
				// transactions have committed.
				ResetViewPositions(doc, lspecView);
				using (var trans = new Transaction(doc, "Reset Views to Home"))
				{
					trans.Start();
					SolveTools.ResetViewSectionMarkers(doc);
					trans.Commit();
				}
			}
			else if (request == ViewSelectorRequest.SetHome)
			{
				HandleSetHome(doc);
			}
		}

		/// <summary>
		/// Requires SelectedView, SelectedOrigin and Views to be set. When the solve plan is
		/// missing, ValidateGarbeRenView throws out of Execute, but only after the reset in Execute
		/// has already committed.
		/// </summary>
		public void PrepareElevationMove(UIDocument uidoc, View lspecView)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.PrepareElevationMove)));

			string viewName = SelectedView.ViewObject.Name;                                                         // Extracting the elevation name from the selected view so that the reference planes in this elevation can be catagorized
																	 
			string transactionName = $"Move Elevation to {viewName}";
			Selection uiSelection = uidoc.Selection;

			
			// Has to come before GetMainScope, which passes lspecView.Id to a collector.
			ValidateGarbeRenView(lspecView);
			

			var allReferencePlanes = GetAllReferencePlanes(uidoc.Document);		// Get all of the reference planes in the doc
			Element mainScope = GetMainScope(uidoc, lspecView);         // Lookup the Project Scope Box based on its unique name

			// xPlanes run along X and yPlanes run along Y in the solve plan. halfPlanes holds half
			// lengths for planes assigned to the main scope box.
			ExtractReferencePlanes(lspecView, allReferencePlanes, mainScope, out var xPlanes, out var yPlanes, out var halfPlanes);
			
			ValidateReferencePlaneCounts(xPlanes, yPlanes);
			

			View viewElevationFront = GetElevationView(uidoc, viewName);                                            // This is the View for the Elevation that's being moved
			// Example: ViewDirection (0,-1,0) and a stored Y location of 12 give an offset of -12.
			// The origin (5,3,0) then becomes (5,3,0) + (0,12,0) = (5,15,0).
			double viewPlaneOffset = GetPlaneOffset(viewName, viewElevationFront);
			XYZ viewElevationFrontOrigin = viewElevationFront.Origin.Add(viewElevationFront.ViewDirection * viewPlaneOffset);

			// lets pull the actual view item from the views in the model
			Element elementElevationFront = GetElevationElement(uidoc, viewName, viewElevationFront);			// This is the tag at the top of the elevation on the Home Plan
																												// The may be the same as viewElevationFront or it may not

			List<XYZ> allIntersectionPoints = GetAllIntersectionPoints(lspecView, xPlanes, yPlanes);


			List<Tuple<double, XYZ>> firstSorted = new List<Tuple<double, XYZ>>();
			List<Tuple<double, XYZ>> secondSorted = new List<Tuple<double, XYZ>>();

			// The move, the selection and the switch to the elevation view all happen inside this
			// call.
			ProcessElement(uidoc, viewElevationFrontOrigin, allIntersectionPoints, elementElevationFront, viewElevationFront, uiSelection);
		}

		/// <summary>
		/// A plane's direction comes from the diagonal of its bounding box in the given view. A
		/// plane lying along X has Min and Max that differ only in X, so the diagonal normalizes to
		/// (1,0,0). Because Max is never below Min, no plane can match a negative axis. A plane
		/// whose box also has extent on a second axis matches neither list and is dropped.
		/// </summary>
		private void ExtractReferencePlanes(View view, IEnumerable<Element> allPlanes, Element mainScope, out List<ReferencePlane> xPlanes, out List<ReferencePlane> yPlanes, out List<double> halfPlanes)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ExtractReferencePlanes)));
			xPlanes = new List<ReferencePlane>();
			yPlanes = new List<ReferencePlane>();
			halfPlanes = new List<double>();

			// allPlanes comes from an OfClass(ReferencePlane) collector, so the cast in this loop
			// holds.
			foreach (ReferencePlane element in allPlanes)                                                                           // Iterating through the reference planes and categorizing them by X and Y by its curve direction
			{                                                                                                                       // Retrieving the scope that the planes pertain to

				XYZ curveDirection = CurveDirectionFromReferencePlane(view, element);
				ElementId gottenScope = element.LookupParameter("Scope Box")?.AsElementId();
				// Skipped: planes with no bounding box in the solve plan, planes with no "Scope
				// Box" parameter, and planes not assigned to any scope box.
				if (curveDirection == null || gottenScope == null || gottenScope == ElementId.InvalidElementId) continue;
				
				// Half of the bounding-box diagonal. A plane whose box runs from (0,0,0) to
				// (40,0,0) adds 20.
				if (gottenScope == mainScope.Id)                                                                                    // If the reference plane is in the mainScope then record its half length
				{
					Line referenceCurve = CreateCurveFromReferencePlane(view, element);
					halfPlanes.Add(referenceCurve.Length / 2);
				}

				// Planes that are neither along X nor along Y still count toward halfPlanes if
				// they belong to the main scope.
				if (curveDirection.IsAlmostEqualTo(new XYZ(1, 0, 0)))
					xPlanes.Add(element);
				else if (curveDirection.IsAlmostEqualTo(new XYZ(0, 1, 0)))
					yPlanes.Add(element);
			}

		}
		/// <summary>
		/// Alerts the user with a dialog when either list is empty, and logs the direction that is
		/// missing as a warning.
		/// </summary>
		private void ValidateReferencePlaneCounts(List<ReferencePlane> xPlanes, List<ReferencePlane> yPlanes)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ValidateReferencePlaneCounts)));
			// check if the two lists are empty and send and alert if they are

			try
			{
				if (xPlanes.Count == 0 || yPlanes.Count == 0)
				{
					System.Windows.MessageBox.Show("No valid reference planes found for X or Y directions.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

					if (xPlanes.Count == 0)
						throw new InvalidOperationException("No valid reference planes found for X directions. Please ensure reference planes are the correct type");

					if (yPlanes.Count == 0)
						throw new InvalidOperationException("No valid reference planes found for Y directions. Please ensure reference planes are the correct type");
					
				}
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
			}



		}
		/// <summary>
		/// Returns the first view whose name matches exactly (case-sensitive), or null when none
		/// does.
		/// </summary>
		private View GetElevationView(UIDocument uidoc, string viewName)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetElevationView)));
			return new FilteredElementCollector(uidoc.Document)
				.OfCategory(BuiltInCategory.OST_Views)
				.OfClass(typeof(View))
				.Cast<View>()
				.FirstOrDefault(v => string.Compare(v.Name, viewName, StringComparison.Ordinal) == 0);
		}
		/// <summary>
		/// Returns a value that is zero or negative. The caller multiplies it by ViewDirection to
		/// shift the view origin.
		/// </summary>
		private double GetPlaneOffset(string viewName, View view)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetPlaneOffset)));
			// Get the offset of the Section Reference Plane
			ViewItem thisView = Views.FirstOrDefault(v => string.Equals(v.ViewName, viewName, StringComparison.Ordinal));
			// With no ViewItem for this name the offset is 0, so the caller leaves the origin
			// unchanged.
			if (thisView == null) return 0.0;

			XYZ dir = view.ViewDirection;
			double offset = 0.0;

			// Views facing ±Y use the stored Y location and views facing ±X use the stored X
			// location. Any other direction, such as a diagonal, keeps 0.
			if (IsDirectionMatch(dir, 0, 1, 0) || IsDirectionMatch(dir, 0, -1, 0))
				offset = thisView.ViewOriginalYLocation;
			else if (IsDirectionMatch(dir, 1, 0, 0) || IsDirectionMatch(dir, -1, 0, 0))
				offset = thisView.ViewOriginalXLocation;

			// Forces the sign: a stored 12 becomes -12, while a stored -7 stays -7. The shift is
			// therefore always against ViewDirection.
			if (offset > 0)
				offset *= -1;

			return offset;
		}
		/// <summary>
		/// First looks among elements visible in the elevation view for one carrying the view's own
		/// name. Otherwise it returns the view element itself, which has no Location, and
		/// MoveElementToOrigin then moves the viewer through ViewSectionModel instead.
		/// </summary>
		private Element GetElevationElement(UIDocument uidoc, string viewName, View view)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetElevationElement)));

			Element elem = new FilteredElementCollector(uidoc.Document, view.Id)
				.FirstOrDefault(e => string.Equals(e.Name, viewName, StringComparison.Ordinal));

			if (elem == null)
				elem = uidoc.Document.GetElement(view.Id);

			return elem;
		}
		/// <summary>
		/// Example: 3 X planes and 4 Y planes give up to 12 points. Each point has Z set to 0, so
		/// every point lies at Z = 0.
		/// </summary>
		private List<XYZ> GetAllIntersectionPoints(View view, List<ReferencePlane> xPlanes, List<ReferencePlane> yPlanes)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetAllIntersectionPoints)));
			List<XYZ> points = new List<XYZ>();
			foreach (var xRef in xPlanes)
			{
				foreach (var yRef in yPlanes)
				{
					XYZ intersection = IntersectionPointBetweenTwoReferences(xRef, yRef, view);
					if (intersection != null)
						points.Add(new XYZ(intersection.X, intersection.Y, 0));
				}
			}
			return points;
		}
		/// <summary>
		/// Tries four steps in order. First, a scope box named exactly "Project Scope" visible in
		/// the view. Otherwise, among the scope boxes visible in the view (or every scope box in
		/// the document if the view shows none), the smallest by volume whose XY footprint contains
		/// ProjectOrigin. Otherwise, the box whose XY centre is nearest to ProjectOrigin.
		/// </summary>
		private Element GetMainScope(UIDocument uidoc, Autodesk.Revit.DB.View view)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetMainScope)));
			Document doc = uidoc.Document;
			Element mainScopeBox = null;

			// A collector failure is treated the same as finding no scope box by that name.
			try
			{
				mainScopeBox = new FilteredElementCollector(doc, view.Id)
					.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
					.WhereElementIsNotElementType()
					.FirstOrDefault(x => string.Compare(x.Name, "Project Scope", StringComparison.Ordinal) == 0);
			}
			catch (Exception)
			{
			}

			if (mainScopeBox != null)
				return mainScopeBox;

			List<Element> scopeBoxes = new List<Element>();
			try
			{
				scopeBoxes = new FilteredElementCollector(doc, view.Id)
					.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
					.WhereElementIsNotElementType()
					.ToElements()
					.ToList();
			}
			catch (Exception)
			{
				scopeBoxes = new List<Element>();
			}

			if (scopeBoxes.Count == 0)
			{
				scopeBoxes = new FilteredElementCollector(doc)
					.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
					.WhereElementIsNotElementType()
					.ToElements()
					.ToList();
			}

			// Shows a dialog and throws when the document has no scope boxes at all, which ends
			// the request.
			if (scopeBoxes.Count == 0)
			{
				System.Windows.MessageBox.Show("No Scope Boxes found in this document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				throw new InvalidOperationException("No Scope Boxes found.");
			}

			// Tolerance in Revit internal units (feet), passed to PointInsideBBoxXY.
			const double tol = 0.05;
			Element containing = null;
			double containingVolume = double.MaxValue;

			foreach (Element sb in scopeBoxes)
			{
				BoundingBoxXYZ bb = sb.get_BoundingBox(null);
				if (bb == null)
					continue;

				if (!PointInsideBBoxXY(ProjectOrigin, bb, tol))
					continue;

				// Example: a box 10 by 20 by 5 has volume 1000. Any axis with Max below Min is
				// clamped to 0, which makes the volume 0.
				double vol = Math.Max(0, bb.Max.X - bb.Min.X) *
							 Math.Max(0, bb.Max.Y - bb.Min.Y) *
							 Math.Max(0, bb.Max.Z - bb.Min.Z);

				// The comparison is strict, so among boxes of equal volume the first one found is
				// kept.
				if (vol < containingVolume)
				{
					containingVolume = vol;
					containing = sb;
				}
			}

			if (containing != null)
				return containing;

			Element nearest = null;
			double nearestDist = double.MaxValue;

			foreach (Element sb in scopeBoxes)
			{
				BoundingBoxXYZ bb = sb.get_BoundingBox(null);
				if (bb == null)
					continue;

				// Distance is measured in XY only. An origin at (0,0) and a centre at (3,4) give
				// 5.
				double centerX = 0.5 * (bb.Min.X + bb.Max.X);
				double centerY = 0.5 * (bb.Min.Y + bb.Max.Y);
				double dist = Math.Sqrt(Math.Pow(ProjectOrigin.X - centerX, 2) +
										Math.Pow(ProjectOrigin.Y - centerY, 2));

				if (dist < nearestDist)
				{
					nearestDist = dist;
					nearest = sb;
				}
			}

			// Reached only when no scope box has a bounding box.
			if (nearest == null)
			{
				System.Windows.MessageBox.Show(
					"Could not determine a Scope Box near the Project Origin.",
					"GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
				throw new InvalidOperationException("Main Scope Box not found.");
			}

			return nearest;
		}
		/// <summary>
		/// The bounds are inclusive and widened by tol, and Z is ignored. With Min.X 0, Max.X 10
		/// and tol 0.05, any X from -0.05 to 10.05 passes.
		/// </summary>
		private bool PointInsideBBoxXY(XYZ p, BoundingBoxXYZ bb, double tol)
		{
			if (p == null || bb == null)
				return false;

			bool insideX = p.X >= bb.Min.X - tol && p.X <= bb.Max.X + tol;
			bool insideY = p.Y >= bb.Min.Y - tol && p.Y <= bb.Max.Y + tol;

			return insideX && insideY;
		}
		/// <summary>
		/// Logs the message and rethrows it, so a missing solve plan propagates out of Execute.
		/// </summary>
		private void ValidateGarbeRenView(View lspecView)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ValidateGarbeRenView)));
			try
			{
				if (lspecView == null)
				{
					System.Windows.MessageBox.Show("*Garberen Solve* View not found.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
					throw new InvalidOperationException("GarbeRen view is missing.");
				}
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw;
			}
		}
		/// <summary>
		/// Collects every reference plane in the document. Filtering by view and scope box happens
		/// later, in ExtractReferencePlanes.
		/// </summary>
		private IList<Element> GetAllReferencePlanes(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetAllReferencePlanes)));
			return new FilteredElementCollector(doc)
				.OfClass(typeof(ReferencePlane))
				.ToElements();
		}
		public void ProcessElement(UIDocument uiDoc, XYZ viewElevationFrontOrigin, IEnumerable<XYZ> points, Element elementElevationFront, View viewElevationFront, Selection sel)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ProcessElement)));
			HandleCoordinates(uiDoc, elementElevationFront, viewElevationFront, sel);
		}
		/// <summary>
		/// Returns the XY difference between the section's authored origin and ProjectOrigin.
		/// Example: an authored origin of (110,40) and a ProjectOrigin of (100,50) give (10,-10,0).
		/// The result is zero when the selected view is not a section or has no authored origin.
		/// </summary>
		private XYZ GetAuthoredMoveOffset(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetAuthoredMoveOffset)));

			var selectedViewSection = SelectedView?.ViewObject as ViewSection;
			if (selectedViewSection == null)
				return XYZ.Zero;

			var authoredOrigin = OptionTools.GetAuthoredViewOrigin(doc, selectedViewSection);
			if (authoredOrigin == null)
				return XYZ.Zero;

			return new XYZ(
				authoredOrigin.X - ProjectOrigin.X,
				authoredOrigin.Y - ProjectOrigin.Y,
				0);
		}
		/// <summary>
		/// Moves the elevation tag by the selected origin's XY (plus the authored offset) minus the
		/// view's current origin. It then selects the tag and asks Revit to show the elevation.
		/// </summary>
		private void HandleCoordinates(UIDocument uiDoc, Element elementElevationFront, View viewElevationFront, Selection sel)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.HandleCoordinates)));
			try
			{
				XYZ authoredOffset = GetAuthoredMoveOffset(uiDoc.Document);
				XYZ viewElevationFrontOrigin = viewElevationFront.Origin;

				// Reads X and Y through the Visual Basic late binder, so SelectedOrigin needs no
				// fixed type; any Z value is ignored. Example: a selected origin of (50,20), an
				// authored offset of (10,-10) and a view origin of (30,5) give fromOrigin
				// (30,5,0).
				double selectedOriginX = Conversions.ToDouble(NewLateBinding.LateGet(SelectedOrigin, null, "X", new object[0], null, null, null)) + authoredOffset.X;
				double selectedOriginY = Conversions.ToDouble(NewLateBinding.LateGet(SelectedOrigin, null, "Y", new object[0], null, null, null)) + authoredOffset.Y;

				XYZ fromOrigin = new XYZ(
					selectedOriginX - viewElevationFrontOrigin.X, 
					selectedOriginY - viewElevationFrontOrigin.Y, 
					0
				);

				// The move commits in its own transaction before the selection and the view change
				// are requested.
				MoveElementToOrigin(uiDoc, elementElevationFront, fromOrigin);
				SelectElement(elementElevationFront, sel);
				uiDoc.RequestViewChange(viewElevationFront);
			}
			catch (Exception ex)
			{
				// Rethrows a plain Exception carrying only the message, so the original exception
				// type and stack are not passed on.
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// Targets the reference-plane intersection nearest to the middle of SelectedOrigin's
		/// bounding box in the active view, moving the tag from the elevation's current origin to
		/// that point. When no intersection lies inside the box, the first point in the list stands
		/// in.
		/// </summary>
		private void Handle3D(UIDocument uiDoc, XYZ viewElevationFrontOrigin, IEnumerable<XYZ> points, Element elementElevationFront, View viewElevationFront, Selection sel)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.Handle3D)));
			Outline outline = CreateOutLineFromElement(uiDoc.Document, (Element)SelectedOrigin);
			List<XYZ> containedPoints = new List<XYZ>();
			foreach (var p in points)
			{
				// The test is in 3D with zero tolerance. Because every point has Z = 0, the
				// outline must span Z = 0 for any point to count.
				if (outline.Contains(p, 0.0))
					containedPoints.Add(p);
			}

			if (containedPoints.Count == 0)
				containedPoints.Add(points.ElementAtOrDefault(0));

			if (containedPoints.Count == 1)
			{
				XYZ middlePoint = MidPointOfBoundingBox(uiDoc.Document, (Element)SelectedOrigin);
				CalculateClosestPoints(middlePoint, viewElevationFrontOrigin, points, out XYZ firstClosest, out XYZ secondClosest);
				XYZ authoredOffset = GetAuthoredMoveOffset(uiDoc.Document);
				XYZ viewOrigin = viewElevationFront.Origin;
				// Example: a chosen point of (40,10), an authored offset of (0,0) and a view
				// origin of (25,10) give an offset of (15,0,0).
				XYZ offset = new XYZ(
					secondClosest.X + authoredOffset.X - viewOrigin.X,
					secondClosest.Y + authoredOffset.Y - viewOrigin.Y,
					0);
				MoveElementToOrigin(uiDoc, elementElevationFront, offset);
				SelectElement(elementElevationFront, sel);
				uiDoc.RequestViewChange(viewElevationFront);
			}
			else if (containedPoints.Count > 1)
			{
				ShowWarning("The selected Scope Box contains too many Reference Planes similar to the two center Reference Planes of the Scope Box.\r\nPlease select a Reference Plane on the View Plan to define the new elevation position more accurately.");
			}
			else
			{
				ShowWarning("The Reference Planes in the Scope Box you selected are not in the *GarbeRenSolve* plan.\r\nPlease check your model!");
			}
		}
		/// <summary>
		/// Sorts twice on its own terms. firstPoint is the point nearest viewOrigin and secondPoint
		/// is the point nearest pickReference. OrderBy is stable, so ties keep their input order.
		/// Empty points makes First throw.
		/// </summary>
		private void CalculateClosestPoints(XYZ pickReference, XYZ viewOrigin, IEnumerable<XYZ> points, out XYZ firstPoint, out XYZ secondPoint)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.CalculateClosestPoints)));
			var sortedByViewOrigin = points.Select(p => Tuple.Create((viewOrigin - p).GetLength(), p)).OrderBy(t => t.Item1).ToList();
			var sortedByPickReference = points.Select(p => Tuple.Create((pickReference - p).GetLength(), p)).OrderBy(t => t.Item1).ToList();

			firstPoint = sortedByViewOrigin.First().Item2;
			secondPoint = sortedByPickReference.First().Item2;
		}
		/// <summary>
		/// Runs one transaction named after the selected view. An element with a Location is
		/// translated directly. An element without one must be a ViewSection, and then its viewer
		/// is moved instead, with Z dropped.
		/// </summary>
		private void MoveElementToOrigin(UIDocument uidoc, Element elem, XYZ fromOrigin)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.MoveElementToOrigin)));
			string viewName = SelectedView.ViewObject.Name;
			string transactionName = "Move Elevation to " + viewName;

			using (Transaction tx = new Transaction(uidoc.Document, transactionName))
			{
				tx.Start();

				var location = elem.Location;
				if (location == null)
				{
					ViewSectionModel modelElevation = new ViewSectionModel((ViewSection)elem);

					ElementTransformUtils.MoveElements(
						uidoc.Document, 
						new List<ElementId>{modelElevation.Viewer.Id}, 
						new XYZ(fromOrigin.X, fromOrigin.Y, 0)
					);
				}
				else
				{
					location.Move(fromOrigin);
				}

				tx.Commit();
			}
		}
		/// <summary>
		/// Replaces the whole current selection with this single element.
		/// </summary>
		private void SelectElement(Element elem, Selection sel)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.SelectElement)));
			sel.SetElementIds(new List<ElementId> { elem.Id });
		}
		private void ShowWarning(string message)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ShowWarning)));
			System.Windows.MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
		}
		/// <summary>
		/// Every component must differ by strictly less than the tolerance. A Y of 0.99995 matches
		/// 1, but a Y of 0.9998 does not.
		/// </summary>
		public bool IsDirectionMatch(XYZ dir, double x, double y, double z, double tolerance = 0.0001)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.IsDirectionMatch)));
			return Math.Abs(dir.X - x) < tolerance &&
				Math.Abs(dir.Y - y) < tolerance &&
				Math.Abs(dir.Z - z) < tolerance;
		}
		/// <summary>
		/// Returns the unit vector from Min to Max of the plane's bounding box in the view. It
		/// returns null when the plane has no box there. Other errors are logged and rethrown as a
		/// plain Exception.
		/// </summary>
		public XYZ CurveDirectionFromReferencePlane(View view, ReferencePlane element)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.CurveDirectionFromReferencePlane)));
			try
			{
				BoundingBoxXYZ boundingBoxXYZ = element.get_BoundingBox(view);
				if (boundingBoxXYZ == null) return null;

				XYZ min = boundingBoxXYZ.Min;
				XYZ max = boundingBoxXYZ.Max;
				Line line = Line.CreateBound(min, max);

				XYZ direction = line.Direction;

				return direction;
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// Builds a bound line along the bounding-box diagonal, whose length is the diagonal
		/// length. If the box is missing, or its corners nearly coincide so that Line.CreateBound
		/// rejects them, the failure surfaces as a plain Exception.
		/// </summary>
		public Line CreateCurveFromReferencePlane(View view, ReferencePlane element)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.CreateCurveFromReferencePlane)));
			try
			{
				
				BoundingBoxXYZ boundingBoxXYZ = element.get_BoundingBox(view);
				XYZ min = boundingBoxXYZ.Min;
				XYZ max = boundingBoxXYZ.Max;
				Line line = Line.CreateBound(min, max);

				return line;
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// The Y plane's line is passed first and the X plane's line second. A null result is
		/// skipped by GetAllIntersectionPoints.
		/// </summary>
		public XYZ IntersectionPointBetweenTwoReferences(ReferencePlane xplanes, ReferencePlane yplane, View view)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.IntersectionPointBetweenTwoReferences)));
			try
			{
				Line referenceA = CreateCurveFromReferencePlane(view, yplane);
				Line referenceB = CreateCurveFromReferencePlane(view, xplanes);
				XYZ intersection = ProjectTools.GetIntersect(referenceA, referenceB);

				return intersection;
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// Uses the bounding box in the document's active view, so the result depends on which view
		/// is active when Execute runs.
		/// </summary>
		public Outline CreateOutLineFromElement(Document doc, Element element)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.CreateOutLineFromElement)));
			try
			{
				View view = doc.ActiveView;
				BoundingBoxXYZ boundingBoxXYZ = element.get_BoundingBox(view);
				XYZ min = boundingBoxXYZ.Min;
				XYZ max = boundingBoxXYZ.Max;

				Outline outline = new Outline(min, max);

				return outline;
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// Example: Min (0,0,0) and Max (10,4,2) give (5,2,1). The box is taken in the active view.
		/// </summary>
		public XYZ MidPointOfBoundingBox(Document doc, Element element)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.MidPointOfBoundingBox)));
			try
			{
				View view = doc.ActiveView;
				BoundingBoxXYZ boundingBoxXYZ = element.get_BoundingBox(view);
				XYZ min = boundingBoxXYZ.Min;
				XYZ max = boundingBoxXYZ.Max;

				XYZ point = (min + max) * 0.5;

				return point;
			}
			catch (Exception ex)
			{
				Logger.LogWarning(ex.Message);
				throw new Exception(ex.Message);
			}
		}
		/// <summary>
		/// A view is reset only when both a ViewItem with its exact name and a tag element for it
		/// are found.
		/// </summary>
		private void ResetViewPositions(Document doc, View lspecView)                               // This resets the location of all Elevation and Section Tags
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.ResetViewPositions)));
			var views = GetResettableViews(doc);

			foreach (var view in views)
			{
				var element = GetElementByName(doc, lspecView, view.Name);
				var viewItem = Views.FirstOrDefault(v => string.Equals(v.ViewName, view.Name, StringComparison.Ordinal));

				if (viewItem != null && element != null)
					MoveElementToOriginalLocation(doc, view, element, viewItem);
			}
		}
		/// <summary>
		/// Template views are excluded, and only elevation and section views are kept.
		/// </summary>
		private List<View> GetResettableViews(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetResettableViews)));
			return new FilteredElementCollector(doc)
				.OfClass(typeof(View))
				.Cast<View>()
				.Where(v => !v.IsTemplate && (v.ViewType == ViewType.Elevation || v.ViewType == ViewType.Section))
				.ToList();
		}
		/// <summary>
		/// Prefers an element visible in the solve plan whose name matches. Otherwise it falls back
		/// to the view element itself, found by exact name in the views category. It returns null
		/// when neither exists, and it also handles a null lspecView.
		/// </summary>
		private Element GetElementByName(Document doc, View lspecView, string viewName)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.GetElementByName)));
			Element element = lspecView == null ? null : new FilteredElementCollector(doc, lspecView.Id)
				.FirstOrDefault(x => string.Compare(x.Name, viewName, StringComparison.Ordinal) == 0);

			if (element == null)
			{
				var onHome = new FilteredElementCollector(doc)
					.OfCategory(BuiltInCategory.OST_Views)
					.FirstOrDefault(x => string.Compare(x.Name, viewName, StringComparison.Ordinal) == 0);

				if (onHome != null)
					element = doc.GetElement(onHome.Id);
			}

			return element;
		}
		/// <summary>
		/// The offset is the stored original origin minus the current origin, including Z. Example:
		/// a stored origin of (10,20,0) and a current origin of (14,18,0) give (-4,2,0).
		/// </summary>
		private void MoveElementToOriginalLocation(Document doc, View view, Element element, ViewItem viewItem)           // This actually moves the tag to its original location
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.MoveElementToOriginalLocation)));
			using (Transaction trans = new Transaction(doc, "Reset"))
			{
				trans.Start();

				XYZ viewOrigin = view.Origin;
				XYZ origOrigin = new XYZ(viewItem.ViewOriginalXLocation, viewItem.ViewOriginalYLocation, viewItem.ViewOriginalZLocation);
				XYZ offset = origOrigin.Subtract(viewOrigin);

				var location = element.Location;
				// Views have no Location, so their viewer is moved instead. The cast requires the
				// element to be a ViewSection.
				if (location == null)
				{
					ViewSectionModel modelElevation = new ViewSectionModel((ViewSection)element);

					ElementTransformUtils.MoveElements(
						doc, 
						new List<ElementId>{modelElevation.Viewer.Id}, 
						offset
					);
				}
				else
				{
					location.Move(offset);
				}

				trans.Commit();
			}
		}
		/// <summary>
		/// Records the selected section's current origin as its marker through OptionTools. Views
		/// that are not sections are ignored, and any failure is only logged, so Execute still
		/// returns normally.
		/// </summary>
		private void HandleSetHome(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSelectorHandler), nameof(ViewSelectorHandler.HandleSetHome)));
			try
			{
				if (SelectedView != null && SelectedView.ViewObject != null)
				{
					View view = SelectedView.ViewObject;
					if (view is ViewSection viewSection)
					{
						ViewSectionModel viewSectionModel = new ViewSectionModel(viewSection);
						// A new XYZ holding the current origin's coordinates.
						viewSectionModel.Marker = new XYZ(view.Origin.X, view.Origin.Y, view.Origin.Z);
						OptionTools.SaveViewSectionMarker(doc, viewSectionModel);
						Logger.LogDebug($"Set home marker for {view.Name} at ({view.Origin.X}, {view.Origin.Y})");
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogWarning($"{nameof(ViewSelectorHandler)}.{nameof(ViewSelectorHandler.HandleSetHome)} - {ex.Message}");
			}
		}



		/// <summary>
		/// IExternalEventHandler requires this member; this handler returns null as its name.
		/// </summary>
		public string GetName()
		{

			return null;
		}

	}
}
