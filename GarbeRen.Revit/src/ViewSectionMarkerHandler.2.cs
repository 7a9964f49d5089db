/*
 * Runs requests raised from the section/elevation marker window as a Revit external event handler,
 * where Revit API calls and transactions are allowed. Execute reads the request field, which the
 * caller assigns before raising the event, and dispatches to one handler. Most handlers act on the
 * view currently selected in the window's tree, taken from ExtApp.thisApp.ViewSectionMarker. They
 * move or duplicate views, or store marker locations, inside their own transactions. RefreshAll
 * rebuilds the grouped view list and replaces the window's ViewSectionGroups. Execute then clears
 * WaitingForRevit and focuses the window.
 */
#pragma warning disable CS8618
#pragma warning disable CS8625

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit;

public class ViewSectionMarkerHandler : IExternalEventHandler
{
    /// <summary>
    /// Assigned by the window before the external event is raised. Execute reads it once per call,
    /// so a later assignment only affects the next run.
    /// </summary>
    public ViewSectionMarkerHandlerRequest request;

    public ViewSectionMarkerHandler()
    {
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(ViewSectionMarkerHandler)}.{request}");

        // Get uidoc and doc
        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;

        // This window instance supplies the tree selection for the handlers and is focused again
        // at the end of Execute.
        var vsm = ExtApp.thisApp.ViewSectionMarker;

        try
        {
            switch (request)
            {
                // Builds the window's list from the document with no user input.
                case ViewSectionMarkerHandlerRequest.Refresh:
                    RefreshAll(doc);
                    break;

                case ViewSectionMarkerHandlerRequest.SelChanged:
                    HandleSelectionChanged(uidoc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.SetLocation:
                    HandleSetLocation(doc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.UnsetLocation:
                    HandleUnsetLocation(doc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.MoveToPoint:
                    HandleMoveToPoint(uidoc, doc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.MoveFromToPoint:
                    HandleMoveFromToPoint(uidoc, doc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.MoveToSetLocation:
                    HandleMoveToSetLocation(doc, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.MoveAllToSetLocations:
                    HandleMoveAllToSetLocations(doc);
                    break;

                case ViewSectionMarkerHandlerRequest.GoToView:
                    HandleGoToView(app, vsm);
                    break;

                case ViewSectionMarkerHandlerRequest.Duplicate:
                    DuplicateView(app, ViewDuplicateOption.Duplicate);
                    break;

                case ViewSectionMarkerHandlerRequest.DuplicateWithDetailing:
                    DuplicateView(app, ViewDuplicateOption.WithDetailing);
                    break;

                case ViewSectionMarkerHandlerRequest.DuplicateAsDependent:
                    DuplicateView(app, ViewDuplicateOption.AsDependent);
                    break;
            }
        }
        catch (Exception ex)
        {
            // A failed handler is reported, logged and followed by a full refresh, so the window
            // shows the document as it is after the failure.
            MessageBox.Show("An error occurred while executing View Section Marker. The error has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            Logger.LogCritical($"Error in {nameof(ViewSectionMarkerHandler)}.Execute", ex);
            RefreshAll(doc);
        }

        // Reached after success or a caught failure, so the window is released from waiting in
        // both cases.
        if (ExtApp.thisApp.ViewSectionMarker != null)
            ExtApp.thisApp.ViewSectionMarker.WaitingForRevit = false;

        vsm.Focus();
    }

    private void HandleSelectionChanged(UIDocument uidoc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleSelectionChanged)}", null);

        // The selected tree item must be a ViewSectionModel. If a group or nothing is selected,
        // the cast or member access throws, and Execute's catch handles it.
        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;

        // Selects the view's Viewer element in the model, not the view itself.
        var elementsSelected = new List<ElementId> { vsmSelected.Viewer.Id };
        uidoc.Selection.SetElementIds(elementsSelected);
    }

    private void HandleSetLocation(Document doc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleSetLocation)}", null);

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        // Records the view's current origin as its saved location and persists it through
        // OptionTools.
        vsmSelected.Marker = vsmSelected.View.Origin;

        OptionTools.SaveViewSectionMarker(doc, vsmSelected);
    }

    private void HandleUnsetLocation(Document doc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleUnsetLocation)}", null);

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        // A null Marker means the view has no saved location. It is persisted the same way as a
        // set one.
        vsmSelected.Marker = null;

        OptionTools.SaveViewSectionMarker(doc, vsmSelected);
    }

    private void HandleMoveToPoint(UIDocument uidoc, Document doc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveToPoint)}", null);

        // Hides the window so the user can pick in the Revit canvas. It is shown again below
        // whether or not a point was picked.
        v.Visibility = Visibility.Hidden;

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        var ptEnd = UserInput.PickPoint(uidoc, "Pick point to move to");
        if (ptEnd != null)
        {
            // The move vector is the picked point minus the view origin, in XY only; Z stays 0 so
            // the level is kept. Example: origin (10, 5) and picked (14, 2) give (4, -3, 0).
            var xMove = -(vsmSelected.View.Origin.X - ptEnd.X);
            var yMove = -(vsmSelected.View.Origin.Y - ptEnd.Y);

            var elementsSelected = new List<ElementId> { vsmSelected.Viewer.Id };

            using (var transac = new Transaction(doc, "Move Section/Elevation View"))
            {
                transac.Start();
                ElementTransformUtils.MoveElements(doc, elementsSelected, new XYZ(xMove, yMove, 0.0));
                transac.Commit();
            }
        }

        // Runs after a cancelled pick too. The reselection below then highlights the Viewer, moved
        // or not.
        v.Visibility = Visibility.Visible;

        var elementsSelected2 = new List<ElementId> { vsmSelected.Viewer.Id };
        uidoc.Selection.SetElementIds(elementsSelected2);
    }

    private void HandleMoveFromToPoint(UIDocument uidoc, Document doc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveFromToPoint)}", null);

        v.Visibility = Visibility.Hidden;

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        // The end point is requested only if a start point was picked. Cancelling either pick
        // leaves the element unmoved.
        var ptStart = UserInput.PickPoint(uidoc, "Click to enter move start point.");
        if (ptStart != null)
        {
            var ptEnd = UserInput.PickPoint(uidoc, "Click to enter move end point.");
            if (ptEnd != null)
            {
                // The vector is end minus start, independent of the view origin. Example: start
                // (1, 1) and end (3, 4) move by (2, 3, 0).
                var xMove = -(ptStart.X - ptEnd.X);
                var yMove = -(ptStart.Y - ptEnd.Y);

                var elementsSelected = new List<ElementId> { vsmSelected.Viewer.Id };

                using (var transac = new Transaction(doc, "Move Section/Elevation View"))
                {
                    transac.Start();
                    ElementTransformUtils.MoveElements(doc, elementsSelected, new XYZ(xMove, yMove, 0.0));
                    transac.Commit();
                }
            }
        }

        v.Visibility = Visibility.Visible;

        var elementsSelected2 = new List<ElementId> { vsmSelected.Viewer.Id };
        uidoc.Selection.SetElementIds(elementsSelected2);
    }

    private void HandleMoveToSetLocation(Document doc, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveToSetLocation)}", null);

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;

        // Requires a saved Marker. The move takes the origin onto it in XY. Example: origin (2, 2)
        // and Marker (5, 7) give (3, 5, 0).
        var xMove = -(vsmSelected.View.Origin.X - vsmSelected.Marker.X);
        var yMove = -(vsmSelected.View.Origin.Y - vsmSelected.Marker.Y);

        var elementsSelected = new List<ElementId> { vsmSelected.Viewer.Id };

        using (var transac = new Transaction(doc, "Move Section/Elevation View"))
        {
            transac.Start();
            ElementTransformUtils.MoveElements(doc, elementsSelected, new XYZ(xMove, yMove, 0.0));
            transac.Commit();
        }
    }

    private void HandleMoveAllToSetLocations(Document doc)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleMoveAllToSetLocations)}", null);

        using (var transac = new Transaction(doc, "Move Section/Elevation Views"))
        {
            transac.Start();
            // All views are handled inside one transaction, so they commit, or undo, as a single
            // step.
            SolveTools.ResetViewSectionMarkers(doc);
            transac.Commit();
        }
    }

    private void HandleGoToView(UIApplication app, ViewSectionMarker v)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(HandleGoToView)}", null);

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        var uidoc = app.ActiveUIDocument;
        // Switching the active view is done here because the window cannot make this API call
        // itself.
        uidoc.ActiveView = vsmSelected.View;
    }

    private void DuplicateView(UIApplication app, ViewDuplicateOption vdo)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(DuplicateView)}", null);

        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;

        var v = ExtApp.thisApp.ViewSectionMarker;

        var elementsSelected = new List<ElementId>();
        // Passing an empty list clears the model selection before duplicating.
        uidoc.Selection.SetElementIds(elementsSelected);

        var eidNewView = (ElementId)null;

        var vsmSelected = (ViewSectionModel)v.tvViewSectionGroups.SelectedItem;
        using (var transac = new Transaction(doc, "Duplicate View"))
        {
            transac.Start();
            // Duplicate must run inside an open transaction. It returns the id of the new view.
            eidNewView = vsmSelected.View.Duplicate(vdo);
            transac.Commit();
        }

        // The new view is opened only when a valid id came back.
        if (eidNewView != ElementId.InvalidElementId)
            app.ActiveUIDocument.ActiveView = (View)doc.GetElement(eidNewView);

        // Rebuilds the list so the new view appears in its group.
        RefreshAll(doc);
    }

    private void RefreshAll(Document doc)
    {
        Logger.LogDebug($"{nameof(ViewSectionMarkerHandler)}.{nameof(RefreshAll)}", null);

        #region 1 - Get Objects from Document

        var colView = new FilteredElementCollector(doc);
        // Collects ViewSection instances only, not their types.
        colView.OfClass(typeof(ViewSection)).WhereElementIsNotElementType();

        #endregion 1 - Get Objects from Document

        #region 2 - Sort into local structure

        var vsgs = new List<ViewSectionGroup>();

        foreach (ViewSection vs in colView)
        {
            // Templates are excluded from the list.
            if (!vs.IsTemplate)
            {
                var vsTypeName = doc.GetElement(vs.GetTypeId()).Name;
                // Groups by view type name, ignoring case. Example: types "Wall Section" and "wall
                // section" share one group, named after whichever view was met first.
                var lvsg = vsgs.Where(vsgTmp => vsgTmp.Name.ToLower() == vsTypeName.ToLower());
                ViewSectionGroup vsg;
                // Reuses the first matching group; otherwise a new group is created and added.
                if (lvsg.Count() > 0) vsg = lvsg.ElementAtOrDefault(0);
                else
                {
                    vsg = new ViewSectionGroup(vsTypeName);
                    vsgs.Add(vsg);
                }

                var vsm = new ViewSectionModel(vs);
                // Loads the stored location, which is the same data HandleSetLocation and
                // HandleUnsetLocation save.
                vsm.Marker = OptionTools.GetViewSectionMarker(doc, vs);
                vsg.Views.Add(vsm);
            }
        }

        // Order lists
        foreach (var vsg in vsgs)
        {
            // Each group's views are replaced with a new collection sorted by view name.
            vsg.Views = new ObservableCollection<ViewSectionModel>(vsg.Views.OrderBy(vsmTmp => vsmTmp.View.Name).ToList());
        }

        #endregion 2 - Sort into local structure

        #region 3 - Store in shared object

        var vsmWindow = ExtApp.thisApp.ViewSectionMarker;
        // Groups are sorted by name, and the whole collection is assigned at once instead of
        // edited in place.
        vsmWindow.ViewSectionGroups = new ObservableCollection<ViewSectionGroup>(vsgs.OrderBy(vsgTmp => vsgTmp.Name).ToList());

        #endregion 3 - Store in shared object
    }

    public string GetName() => null!;
}
