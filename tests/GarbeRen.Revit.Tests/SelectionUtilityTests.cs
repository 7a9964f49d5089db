/*
 * Runs Utilities commands through the fixture's UIApplication with the user's picks queued in
 * advance. It also drives the section-marker and view-selector handlers, then checks selections,
 * scope-box plane ties and viewer positions afterwards. Each test builds its own SolveFixture and
 * activates its document before running. Queued picks are used in order by the command's prompts,
 * and a prompt with nothing left in the queue acts as cancelled.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Xunit;

/// <summary>
/// Scope-box and selection utilities: the Utilities commands run as Revit runs them, with
/// the user's picks queued at the host, and the section/elevation marker window's handler.
/// </summary>
public class SelectionUtilityTests
{
    [Fact]
    public void APlaneTiedToAScopeBoxIsOneOfTheBoxsPlanes()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        // The scope box spans 0 to 10 in plan.
        var box = f.ScopeBox(0, 0, 10, 10, "A").ScopeBox;
        var plane = f.Doc.AddElement(new ReferencePlane(), BuiltInCategory.OST_CLines);
        // The plane starts tied to no scope box; running the command sets this parameter to the
        // picked box.
        plane.AddParameter("Scope Box", StorageType.ElementId, ElementId.InvalidElementId, BuiltInParameter.DATUM_VOLUME_OF_INTEREST);
        var section = f.Doc.AddElement(new Element(), BuiltInCategory.OST_Viewers);
        section.AddParameter("Scope Box", StorageType.ElementId, box.Id, BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP);
        // Plane, then box; the next plane prompt is cancelled.
        f.UiApp.QueuePicks(plane, box);

        // The command still reports success even though its final prompt is cancelled.
        Assert.Equal(Result.Succeeded, f.UiApp.RunCommand(new SetRefPlaneScopeBox(), out _));

        // What the solve and the master project read back as the box's planes.
        Assert.Equal(new[] { plane.Id }, OptionTools.GetScopeBoxPlanes(f.Doc, box.Id).Select(e => e.Id));
    }

    [Fact]
    public void SelectByScopeBoxTakesTheModelElementsWhollyInsideThePickedBoxes()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var box = f.ScopeBox(0, 0, 10, 10, "A").ScopeBox;
        var inside = f.Wall(null, 1, 1, 2, 2);
        // This wall crosses the box edge at 10 and the next lies outside it entirely, so only the
        // wall wholly inside is taken.
        f.Wall(null, 9, 1, 11, 2);
        f.Wall(null, 20, 1, 21, 2);
        // The note sits wholly inside the box but is not a model element, so it is not taken.
        TextNote.Create(f.Doc, f.Plan.Id, new XYZ(1, 1, 0), "Note", ElementId.InvalidElementId).BoundingBox = SolveFixture.Box(1, 1, 2, 2);
        // A window drag over the box and a wall; only scope boxes are taken.
        f.UiApp.QueuePicks(new List<Element> { box, inside });

        Assert.Equal(Result.Succeeded, f.UiApp.RunCommand(new SelectObjectsByScopeBox(), out _));

        // The selection ends up holding only the inside wall. The picked box itself is not
        // selected.
        Assert.Equal(new[] { inside.Id }, f.UiApp.ActiveUIDocument.Selection.GetElementIds());
    }

    [Fact]
    public void SelectNotAssociatedTakesFamiliesAndModelLinesWithoutAWorkPlane()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        // Every element goes under the doors category with a text Work Plane parameter, so only
        // the element class and the parameter value tell the elements apart.
        Element With<T>(T e, string workPlane) where T : Element
        {
            var added = f.Doc.AddElement(e, BuiltInCategory.OST_Doors);
            added.AddParameter("Work Plane", StorageType.String, workPlane);
            return added;
        }
        var loose = With(new FamilyInstance(), "<not associated>");
        var line = With(new ModelLine(), "<Not Associated>");
        With(new FamilyInstance(), "Level : Level 1");
        // A wall with the same value is skipped: only family instances and model lines are taken.
        With(new Wall(), "<not associated>");
        string told = null;
        f.UiApp.DialogBoxShowing += (s, e) => told = e.Message;

        Assert.Equal(Result.Succeeded, f.UiApp.RunCommand(new SelectNotAssociated(), out _));

        Assert.Equal(new[] { loose.Id, line.Id }, f.UiApp.ActiveUIDocument.Selection.GetElementIds());
        Assert.StartsWith("2 element(s)", told);
    }

    [Fact]
    public void SectionMarkerWindowListsSectionsByTypeAndMovesViewersBackToTheirSavedPlace()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        ViewSection Section(string type, string name, XYZ origin)
        {
            // Each section gets its own type, named by the caller, and a viewer element owned by
            // it at the section's origin (next line).
            var vs = f.Doc.AddElement(new ViewSection { Name = name, Origin = origin, TypeId = f.Doc.AddElement(new ViewFamilyType { Name = type }).Id }, BuiltInCategory.OST_Views);
            f.Doc.AddElement(new Element { Name = name, OwnerViewId = vs.Id, Location = new LocationPoint(origin) }, BuiltInCategory.OST_Viewers);
            return vs;
        }
        var front = Section("Elevation", "Front", new XYZ(0, -5, 0));
        Section("elevation", "Back", new XYZ(0, 50, 0));
        Section("Building Section", "A-A", new XYZ(3, 3, 0));
        var window = new GarbeRen.Revit.Views.ViewSectionMarker(f.Doc);
        // The handler finds the window through the application, so it must be assigned before
        // Execute.
        f.App.ViewSectionMarker = window;
        var handler = new ViewSectionMarkerHandler { request = ViewSectionMarkerHandlerRequest.Refresh };

        handler.Execute(f.UiApp);

        // Type names group without regard to case; groups and their views by name.
        Assert.Equal(new[] { "Building Section", "Elevation" }, window.ViewSectionGroups.Select(g => g.Name));
        // Within a group, views are sorted by name, so Back comes before Front.
        Assert.Equal(new[] { "Back", "Front" }, window.ViewSectionGroups[1].Views.Select(v => v.View.Name));

        // The user saves Front's place, then drags its marker away.
        var model = window.ViewSectionGroups[1].Views[1];
        // WPF gives no setter; the stand-in's tree takes the user's selection.
        typeof(System.Windows.Controls.TreeView).GetProperty("SelectedItem").SetValue(window.tvViewSectionGroups, model);
        // SetLocation saves the selected viewer's current position, (0, -5, 0).
        handler.request = ViewSectionMarkerHandlerRequest.SetLocation;
        handler.Execute(f.UiApp);
        using (var t = new Transaction(f.Doc, "drag")) { t.Start(); ElementTransformUtils.MoveElement(f.Doc, model.Viewer.Id, new XYZ(7, 2, 0)); t.Commit(); }
        // Both the marker and the section origin are moved away from the saved place.
        front.Origin = new XYZ(7, -3, 0);

        handler.request = ViewSectionMarkerHandlerRequest.MoveAllToSetLocations;
        handler.Execute(f.UiApp);

        // MoveAllToSetLocations returns the marker to the position saved earlier.
        Assert.True(((LocationPoint)model.Viewer.Location).Point.IsAlmostEqualTo(new XYZ(0, -5, 0)));
    }

    [Fact]
    public void ResettingElevationsInAModelWithoutASolvePlanSendsTheirMarkersHome()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var north = f.Doc.AddElement(new ViewSection { ViewType = ViewType.Elevation, Name = "North" }, BuiltInCategory.OST_Views);
        var marker = f.Doc.AddElement(new Element { Name = "North", OwnerViewId = north.Id, Location = new LocationPoint(XYZ.Zero) }, BuiltInCategory.OST_Viewers);
        // Reset acts on the views handed to the handler, here just the North elevation.
        var handler = new ViewSelectorHandler { request = ViewSelectorRequest.Reset, Views = new List<ViewItem> { new ViewItem(north) } };
        // The elevation was moved to a lot.
        north.Origin = new XYZ(40, 10, 0);
        ((LocationPoint)marker.Location).Point = north.Origin;

        // No solve plan is set up here, so Reset puts the marker back at the origin where it was
        // first placed.
        handler.Execute(f.UiApp);

        Assert.True(((LocationPoint)marker.Location).Point.IsAlmostEqualTo(XYZ.Zero));
    }
}
