/*
 * Runs inside Revit when the external event fires, acting on the request stored in the public
 * request field and, for most requests, on the section currently selected in the ViewSectionMarker
 * window's tree. Execute dispatches to handlers that select, move, mark, open or duplicate that
 * section's viewer element, and each edit runs inside a Revit transaction. A stored marker point
 * per section is read and written through OptionTools. RefreshAll rebuilds the window's grouped
 * list from every non-template ViewSection in the document. When a handler throws, the error is
 * reported and the list is rebuilt; after dispatch the window's waiting flag is cleared and the
 * window gets focus back.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit
{
    public class ViewSectionMarkerHandler : IExternalEventHandler
    {
        // include on ExternalEvent.Create
        public ViewSectionMarkerHandlerRequest request = new ViewSectionMarkerHandlerRequest();
        public ViewSectionMarkerHandler() { }
        public void Execute(UIApplication app)
        {
            // The request is logged by its enum name before any work, so each log line shows which
            // action was attempted.
            Logger.LogInfo($"{nameof(ViewSectionMarkerHandler)}.{request.ToString()}");

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            // The window is read once here and passed to the handlers. The handlers read the
            // tree's selected item from it rather than getting a view as a parameter.
            ViewSectionMarker v = ExtApp.thisApp.ViewSectionMarker;
            try
            {
                // A request value with no matching case does nothing beyond the log entry.
                switch (request)
                {
                    case ViewSectionMarkerHandlerRequest.Refresh:
                        RefreshAll(doc); break;
                    case ViewSectionMarkerHandlerRequest.SelChanged:
                        HandleSelectionChanged(uidoc, v); break;
                    case ViewSectionMarkerHandlerRequest.SetLocation:
                        HandleSetLocation(doc, v); break;
                    case ViewSectionMarkerHandlerRequest.UnsetLocation:
                        HandleUnsetLocation(doc, v); break;
                    case ViewSectionMarkerHandlerRequest.MoveToPoint:
                        HandleMoveToPoint(uidoc, doc, v); break;
                    case ViewSectionMarkerHandlerRequest.MoveFromToPoint:
                        HandleMoveFromToPoint(uidoc, doc, v); break;
                    case ViewSectionMarkerHandlerRequest.MoveToSetLocation:
                        HandleMoveToSetLocation(doc, v); break;
                    case ViewSectionMarkerHandlerRequest.MoveAllToSetLocations:
                        HandleMoveAllToSetLocations(doc); break;
                    case ViewSectionMarkerHandlerRequest.GoToView:
                        HandleGoToView(app, v); break;
                    case ViewSectionMarkerHandlerRequest.Duplicate:
                        DuplicateView(app, ViewDuplicateOption.Duplicate); break;
                    case ViewSectionMarkerHandlerRequest.DuplicateWithDetailing:
                        DuplicateView(app, ViewDuplicateOption.WithDetailing); break;
                    case ViewSectionMarkerHandlerRequest.DuplicateAsDependent:
                        DuplicateView(app, ViewDuplicateOption.AsDependent); break;
                }
            }
            catch (Exception ex)
            {
                // The user sees only a generic warning, and the exception details go to the
                // critical log. The list is then rebuilt so it matches whatever state the document
                // is in after the failure.
                System.Windows.MessageBox.Show("An error occurred while executing View Section Marker. The error " +
                    "has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogCritical($"Error in {nameof(ViewSectionMarkerHandler)}.Execute", ex);
                // restore list to original state
                RefreshAll(doc);
            }

            // Clearing WaitingForRevit tells the window that Revit has finished the request.
            if (ExtApp.thisApp.ViewSectionMarker != null) ExtApp.thisApp.ViewSectionMarker.WaitingForRevit = false;
            v.Focus();
        }

        private void HandleSelectionChanged(UIDocument uidoc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleSelectionChanged)}");

            // The cast assumes the tree's selected item is a section entry and not a group
            // heading.
            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;

            ICollection<ElementId> selection = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
            // The Revit selection is replaced with the section's viewer element alone, which
            // highlights the marker in the model.
            uidoc.Selection.SetElementIds(selection);
        }

        private void HandleSetLocation(Document doc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleSetLocation)}");

            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            // The view's current origin becomes its saved location, which HandleMoveToSetLocation
            // and the move-all request can later return it to.
            currentViewSectionModel.Marker = currentViewSectionModel.View.Origin;
            OptionTools.SaveViewSectionMarker(doc, currentViewSectionModel);
        }

        private void HandleUnsetLocation(Document doc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleUnsetLocation)}");

            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            // A null marker means the section has no saved location. RefreshAll reads it back as
            // such through GetViewSectionMarker.
            currentViewSectionModel.Marker = null;
            OptionTools.SaveViewSectionMarker(doc, currentViewSectionModel);
        }

        private void HandleMoveToPoint(UIDocument uidoc, Document doc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveToPoint)}");

            // The window is hidden so the user can click in the Revit view while picking.
            v.Visibility = Visibility.Hidden;
            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            XYZ newPoint = UserInput.PickPoint(uidoc, "Pick point to move to");
            // A null point skips the move. The window is still restored and the viewer reselected
            // below.
            if (newPoint != null)
            {
                // The offset is the picked point minus the view origin, in X and Y only. For
                // example, origin (10, 5) and pick (12, 2) give a move of (2, -3). The Z of zero
                // keeps the view at its elevation.
                double distanceX = -(currentViewSectionModel.View.Origin.X - newPoint.X);
                double distanceY = -(currentViewSectionModel.View.Origin.Y - newPoint.Y);

                List<ElementId> selection = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
                using (Transaction t = new Transaction(doc, "Move Section/Elevation View"))
                {
                    t.Start();
                    // Moving the viewer element is what moves the section line and its view
                    // origin.
                    ElementTransformUtils.MoveElements(doc, selection, new XYZ(distanceX, distanceY, 0));
                    t.Commit();
                }
            }

            // The window comes back whether or not a point was picked.
            v.Visibility = Visibility.Visible;

            ICollection<ElementId> selection2 = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
            uidoc.Selection.SetElementIds(selection2);
        }

        private void HandleMoveFromToPoint(UIDocument uidoc, Document doc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveFromToPoint)}");

            v.Visibility = Visibility.Hidden;
            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;

            // Two picks define a relative move. Cancelling either one leaves the viewer where it
            // is.
            XYZ startPoint = UserInput.PickPoint(uidoc, "Click to enter move start point.");
            if (startPoint != null)
            {
                XYZ endPoint = UserInput.PickPoint(uidoc, "Click to enter move end point.");
                if (endPoint != null)
                {
                    // The offset is end minus start and does not depend on the view origin. For
                    // example, start (1, 1) and end (5, 2) move the viewer by (4, 1).
                    double distanceX = -(startPoint.X - endPoint.X);
                    double distanceY = -(startPoint.Y - endPoint.Y);

                    List<ElementId> selection = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
                    using (Transaction t = new Transaction(doc, "Move Section/Elevation View"))
                    {
                        t.Start();
                        ElementTransformUtils.MoveElements(doc, selection, new XYZ(distanceX, distanceY, 0));
                        t.Commit();
                    }
                }
            }

            v.Visibility = Visibility.Visible;

            ICollection<ElementId> selection2 = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
            uidoc.Selection.SetElementIds(selection2);
        }

        private void HandleMoveToSetLocation(Document doc, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveToSetLocation)}");

            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            // The offset is the saved marker minus the current origin. For example, origin (3, 7)
            // and marker (5, 7) give (2, 0). Marker must be set for this request, because a null
            // Marker would throw here and fall into Execute's catch.
            double distanceX = -(currentViewSectionModel.View.Origin.X - currentViewSectionModel.Marker.X);
            double distanceY = -(currentViewSectionModel.View.Origin.Y - currentViewSectionModel.Marker.Y);

            List<ElementId> selection = new List<ElementId>() {
                        currentViewSectionModel.Viewer.Id };
            using (Transaction t = new Transaction(doc, "Move Section/Elevation View"))
            {
                t.Start();
                ElementTransformUtils.MoveElements(doc, selection, new XYZ(distanceX, distanceY, 0));
                t.Commit();
            }
        }

        private void HandleMoveAllToSetLocations(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveAllToSetLocations)}");

            using (Transaction t = new Transaction(doc, "Move Section/Elevation Views"))
            {
                t.Start();
                // All sections are reset inside one transaction, so the whole batch is committed,
                // and undone, as a single step.
                SolveTools.ResetViewSectionMarkers(doc);
                t.Commit();
            }
        }

        private void HandleGoToView(UIApplication app, ViewSectionMarker v)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleGoToView)}");

            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            // Assigning ActiveView makes Revit open or switch to the section's view.
            app.ActiveUIDocument.ActiveView = currentViewSectionModel.View;
        }

        private void DuplicateView(UIApplication app, ViewDuplicateOption vdo)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(DuplicateView)}");

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            ViewSectionMarker v = ExtApp.thisApp.ViewSectionMarker;
            List<ElementId> selection = new List<ElementId>();
            // Revit's selection is emptied before duplicating by setting an empty id list.
            uidoc.Selection.SetElementIds(selection);

            ElementId newViewId = null;
            ViewSectionModel currentViewSectionModel = (GarbeRen.Revit.Models.ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
            using (Transaction t = new Transaction(doc, "Duplicate View"))
            {
                t.Start();
                // Duplicate returns the id of the new view, and the option passed in decides
                // whether detailing is copied or a dependent view is made.
                newViewId = currentViewSectionModel.View.Duplicate(vdo);
                t.Commit();
            }
            // The new view is opened only when a real id came back. The list is rebuilt in either
            // case so it shows the duplicate.
            if (newViewId != ElementId.InvalidElementId) app.ActiveUIDocument.ActiveView = (View)doc.GetElement(newViewId);
            RefreshAll(doc);
        }

        private void RefreshAll(Document doc)
        {
            Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(RefreshAll)}");

            FilteredElementCollector fecInputViews = new FilteredElementCollector(doc);
            // Only ViewSection instances are collected, not their types. Templates are filtered
            // out in the loop below.
            fecInputViews.OfClass(typeof(Autodesk.Revit.DB.ViewSection)).WhereElementIsNotElementType();
            List<ViewSectionGroup> viewSectionGroupsNew = new List<ViewSectionGroup>();
            foreach (Element element in fecInputViews)
            {
                var viewTmp = (Autodesk.Revit.DB.ViewSection)element;
                if (!viewTmp.IsTemplate)
                {
                    // Sections are grouped by the name of their view type.
                    string viewSectionGroupStrTmp = doc.GetElement(viewTmp.GetTypeId()).Name;
                    // Group names are matched case-insensitively. For example, "Building Section"
                    // and "building section" share one group, which keeps the spelling of the
                    // first view found.
                    IEnumerable<ViewSectionGroup> viewSectionGroupIE = viewSectionGroupsNew.Where(
                        vsgTmp => vsgTmp.Name.ToLower() == viewSectionGroupStrTmp.ToLower());
                    ViewSectionGroup viewSectionGroupTmp;
                    if (viewSectionGroupIE.Count() > 0) viewSectionGroupTmp = viewSectionGroupIE.ElementAtOrDefault(0);
                    else
                    {
                        viewSectionGroupTmp = new ViewSectionGroup(viewSectionGroupStrTmp);
                        viewSectionGroupsNew.Add(viewSectionGroupTmp);
                    }

                    ViewSectionModel viewSectionModelTmp = new ViewSectionModel(viewTmp);
                    // Each model gets its saved marker from the document, or the value
                    // GetViewSectionMarker returns when none is stored.
                    viewSectionModelTmp.Marker = OptionTools.GetViewSectionMarker(doc, viewTmp);
                    viewSectionGroupTmp.Views.Add(viewSectionModelTmp);
                }
            }

            foreach (ViewSectionGroup vsg in viewSectionGroupsNew)
            {
                // Views inside each group are sorted by view name. A new collection is built
                // rather than sorting in place.
                vsg.Views = new ObservableCollection<ViewSectionModel>(vsg.Views.OrderBy(vsmTmp => vsmTmp.View.Name).ToList());
            }
            ViewSectionMarker v = ExtApp.thisApp.ViewSectionMarker;
            // Assigning a new collection of groups sorted by name replaces the window's whole tree
            // source in one step.
            v.ViewSectionGroups = new ObservableCollection<ViewSectionGroup>(viewSectionGroupsNew.OrderBy(vsgTmp => vsgTmp.Name).ToList());
        }

        public string GetName()
        {
            return null;
        }
    }
}
