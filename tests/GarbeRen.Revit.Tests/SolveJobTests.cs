/*
 * Exercises the solve engine on one open project. Each test builds elements and options with
 * SolveFixture, then calls one SolveTools or OptionTools entry point with a list of OptSel
 * selections. It then checks which elements, values and sheets result. Where ALWAYS must apply, it
 * is passed as a selection of its own. Property and text options apply every holding condition,
 * while transform and global-parameter options take only the first one that holds. The history
 * tests write a solve log beside the project and read it back through the mapper.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// The solve engine through the code the solve windows' handler runs: the model is
/// prepared by SolveHandler.ProcessProjectFile and solved by SolveTools.SolveProject.
/// </summary>
public class SolveJobTests
{
    [Fact]
    public void SolvingTheActiveProjectKeepsOnlyWhatTheSelectionsAllow()
    {
        var f = new SolveFixture();
        var kept = f.Wall("A");
        var removed = f.Wall("B");
        var plain = f.Wall(null);
        var oldSheet = ViewSheet.Create(f.Doc, ElementId.InvalidElementId);
        // The number b clashes with option B's sheet number, and after the solve this sheet reads
        // B_1, so the comparison ignores case.
        oldSheet.SheetNumber = "b";

        var items = new List<SolveItems>();
        // ProcessProjectFile fills the list with the document's solve items, and its first entry
        // is passed to SolveProject as the document information.
        new SolveHandler().ProcessProjectFile(null, f.Doc, f.UiApp, ref items);
        // With only A selected, A's wall must stay, B's wall must go, and the wall with no object
        // option must be untouched.
        SolveTools.SolveProject(f.Doc, f.Spec, new List<OptSel> { new OptSel("A") }, false, false, _docInformation: items[0]);

        // The failure messages are joined into the assert message, so a failed solve shows why it
        // failed.
        Assert.False(f.App.sl.Failed, string.Join("; ", f.App.sl.GarbeRenFailureMessages.Select(m => m.Message)));
        Assert.True(kept.IsValidObject);
        Assert.False(removed.IsValidObject);
        Assert.True(plain.IsValidObject);
        // Each option of garberen.xml gets its sheet; a sheet holding the number moves aside.
        var sheets = new FilteredElementCollector(f.Doc).OfClass(typeof(ViewSheet)).Cast<ViewSheet>().ToDictionary(v => v.SheetNumber, v => v.Name);
        Assert.Equal("Brick", sheets["A"]);
        Assert.Equal("Siding", sheets["B"]);
        Assert.Equal("B_1", oldSheet.SheetNumber);
    }

    [Fact]
    public void PropertyOptionsSetEachParameterByItsStorageType()
    {
        var f = new SolveFixture();
        var wall = f.Doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var height = wall.AddParameter("Height", StorageType.Double, 10.0, (BuiltInParameter)(-2001));
        var count = wall.AddParameter("Count", StorageType.Integer, 1, (BuiltInParameter)(-2002));
        var finish = wall.AddParameter("Finish", StorageType.String, "Paint", (BuiltInParameter)(-2003));
        var type = wall.AddParameter("Type", StorageType.ElementId, null, (BuiltInParameter)(-2004));
        var gone = f.Doc.AddElement(new WallType());
        // A wall type that is created and then deleted leaves an id that no longer resolves, for
        // the ElementId condition to fail on.
        f.Doc.Delete(gone.Id);
        // Traced under selections A and ALWAYS, Height 10.0 plus 2.5 gives 12.5. For Finish, B
        // does not hold, A writes Stone, and then ALWAYS writes Stucco last.
        f.PropertyOption(wall, ("A", height, "@2.5", null), ("A", count, "x", null), ("B", finish, "Brick", null),
            ("A", finish, "Stone", null), ("ALWAYS", finish, "Stucco", null), ("A", type, "", gone.Id));

        SolveTools.SolvePropertyOptions(f.Doc, new List<OptSel> { new OptSel("A"), new OptSel("ALWAYS") }, null);

        // "@" adds to the value; every holding condition applies in order, so the last one wins.
        Assert.Equal(12.5, height.AsDouble());
        Assert.Equal("Stucco", finish.AsString());
        // A value that is no integer and a type that is gone leave the parameter and are reported.
        Assert.Equal(1, count.AsInteger());
        Assert.False(type.HasValue);
        // The two reports are the non-integer Count value and the deleted type id.
        Assert.Equal(2, f.App.sl.GarbeRenFailureMessages.Count);
        // The option is spent: a second pass finds nothing to solve.
        Assert.Empty(OptionTools.GetPropertyOptions(f.Doc, PropertyOptionCollectMode.ExcludeGroups));
    }

    [Fact]
    public void PropertyOptionsOnGroupsAloneAreSolved()
    {
        var f = new SolveFixture();
        // A group with no other elements checks that the property option solve collects groups
        // too.
        var group = f.Doc.AddElement(new Group());
        var finish = group.AddParameter("Finish", StorageType.String, "Paint", (BuiltInParameter)(-2003));
        f.PropertyOption(group, ("A", finish, "Brick", null));

        SolveTools.SolvePropertyOptions(f.Doc, new List<OptSel> { new OptSel("A") }, null);

        Assert.Equal("Brick", finish.AsString());
    }

    [Fact]
    public void BatchPropertyOptionWithAnEmptyValueDoesNotStopTheNextOne()
    {
        var f = new SolveFixture();
        var wall = f.Doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var height = wall.AddParameter("Height", StorageType.Double, 10.0, (BuiltInParameter)(-2001));
        var finish = wall.AddParameter("Finish", StorageType.String, "Paint", (BuiltInParameter)(-2003));
        // Each batch option targets one parameter of the wall's category with a single condition
        // on rule A; the default conditions of a new PropertyOpt are cleared first.
        BatchPropertyOpt Batch(Parameter p, string value)
        {
            var bpo = new BatchPropertyOpt { CategoryId = wall.Category.Id, PropertyOpt = new PropertyOpt(wall) };
            bpo.PropertyOpt.Conditions.Clear();
            bpo.PropertyOpt.Conditions.Add(new PropertyOptCond(bpo.PropertyOpt, "A") { ParameterId = p.Id, OptValue = value });
            return bpo;
        }

        // The height batch with an empty value comes first, and the finish batch after it must
        // still be applied.
        SolveTools.SolveBatchPropertyOptions(f.Doc, new List<OptSel> { new OptSel("A") }, new List<BatchPropertyOpt> { Batch(height, ""), Batch(finish, "Brick") });

        Assert.Equal("Brick", finish.AsString());
    }

    [Fact]
    public void PropertyOffsetThatDoesNotParseLeavesTheValue()
    {
        var f = new SolveFixture();
        var wall = f.Doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var height = wall.AddParameter("Height", StorageType.Double, 10.0, (BuiltInParameter)(-2001));
        // The value @x asks for an offset whose number cannot be parsed.
        f.PropertyOption(wall, ("A", height, "@x", null));

        SolveTools.SolvePropertyOptions(f.Doc, new List<OptSel> { new OptSel("A") }, null);
        Assert.Equal(10.0, height.AsDouble());
        var opt = new PropertyOpt(wall);
        // The same condition is also applied directly through the service, outside the solve loop,
        // and it too leaves 10.0.
        PropertyOptionService.ApplyPropertyOptionConditionToElement(f.Doc, opt, new PropertyOptCond(opt, "A") { ParameterId = height.Id, OptValue = "@x" });
        Assert.Equal(10.0, height.AsDouble());
    }

    [Fact]
    public void TextOptionsStackPrefixesAndSuffixesOfEachHoldingCondition()
    {
        var f = new SolveFixture();
        // The note text has spaces around 12, and the expected A-12m shows they are trimmed before
        // prefix and suffix are added.
        var note = TextNote.Create(f.Doc, f.Plan.Id, XYZ.Zero, " 12 ", ElementId.InvalidElementId);
        var opt = new TextOpt(note);
        // The note's first condition is reused for rule A with a prefix, a second A condition adds
        // a suffix, and the B condition would replace the text but does not hold.
        opt.Conditions[0].Rule = "A";
        opt.Conditions[0].Prefix = "A-";
        opt.Conditions.Add(new TextOptCond(opt, "A") { Suffix = "m" });
        opt.Conditions.Add(new TextOptCond(opt, "B") { ReplaceText = true, Text = "none" });
        string err = "";
        OptionTools.SaveTextOption(f.Doc, opt, ref err);

        SolveTools.SolveTextOptions(f.Doc, new List<OptSel> { new OptSel("A") }, null);

        Assert.Equal("A-12m", note.Text);
    }

    [Fact]
    public void TransformOptionsApplyOnlyTheFirstHoldingConditionToUnpinnedElements()
    {
        var f = new SolveFixture();
        // Each call makes a unit wall at the origin and saves a transform option with one
        // translate condition per tuple; x is in millimetres, and copy makes a copy instead of
        // moving the wall.
        Wall Moving(bool pinned, params (string rule, double x, bool copy)[] conds)
        {
            var wall = f.Wall(null, 0, 0, 1, 1);
            wall.Pinned = pinned;
            var opt = new TransformOpt(f.Doc) { Elem = wall };
            opt.Conditions.Clear();
            foreach (var c in conds)
            {
                var cond = new TransformOptCond(opt, f.Doc, c.rule) { Translate = true, Copy = c.copy };
                cond.X.UserInputTypeDouble = c.x;
                opt.Conditions.Add(cond);
            }
            string err = "";
            OptionTools.SaveTransformOption(f.Doc, opt, ref err);
            return wall;
        }
        // Lengths are typed in millimetres (304.8 mm = 1 ft).
        var copied = Moving(false, ("B", 3048, false), ("A", 304.8, true), ("ALWAYS", 6096, false));
        // This wall's condition holds, but the wall is pinned, so it stays put.
        var pinned = Moving(true, ("A", 304.8, false));

        SolveTools.SolveTransformOptions(f.Doc, new List<OptSel> { new OptSel("A"), new OptSel("ALWAYS") }, OptionTools.GetTransformOptions(f.Doc));

        Assert.Equal(0, copied.BoundingBox.Min.X);
        Assert.Equal(0, pinned.BoundingBox.Min.X);
        // Single requires exactly one wall besides the two originals: the copy.
        var copy = new FilteredElementCollector(f.Doc).OfClass(typeof(Wall)).Cast<Wall>().Single(w => w.Id != copied.Id && w.Id != pinned.Id);
        // The copy's x is compared to two decimal places, as the millimetre-to-feet conversion may
        // not give exactly 1.0.
        Assert.Equal(1.0, copy.BoundingBox.Min.X, 2);
    }

    [Fact]
    public void ScopeBoxPreviewClearsFalseBoxesAndMovesTrueOnes()
    {
        var f = new SolveFixture();
        // The plan is saved as the primary solve view before the primary false-box solve runs.
        SettingTools.SaveElemIdProjectSetting(f.Doc, SchemaProvider.PrimarySolveViewSchema(), f.Plan.Id);
        // Rule B does not hold under selection A, so this is the false box.
        var falseBox = f.ScopeBox(0, 0, 10, 10, "B");
        var inside = f.Wall(null, 1, 1, 2, 2);
        // This wall runs from x 9 to 11, past the box edge at 10, so it is not wholly inside.
        var crossing = f.Wall(null, 9, 1, 11, 2);
        var pinned = f.Wall(null, 3, 3, 4, 4);
        pinned.Pinned = true;
        var trueBox = f.ScopeBox(20, 0, 30, 10, "A");
        // From (20,0,0) to (25,5,3) is a move of (5,5,3), yet the wall at (21,1,0) ends at
        // (26,6,0), because only the plan part applies.
        trueBox.Conditions[0].xyzFrom = new XYZ(20, 0, 0);
        trueBox.Conditions[0].xyzTo = new XYZ(25, 5, 3);
        var moved = f.Wall(null, 21, 1, 22, 2);
        trueBox.Elems.Add(moved);
        var sels = new List<OptSel> { new OptSel("A") };

        // Both solves run inside one transaction opened here.
        using (var t = new Transaction(f.Doc, "Solve Scope Boxes"))
        {
            t.Start();
            SolveTools.SolvePrimaryFalseScopeBoxOptions(f.Doc, sels, new List<ScopeBoxOpt> { falseBox });
            SolveTools.SolveTrueScopeBoxOptions(f.Doc, sels, new List<ScopeBoxOpt> { trueBox });
            t.Commit();
        }

        // Only what lies wholly inside the false box and is not pinned goes; the box stays.
        Assert.False(inside.IsValidObject);
        Assert.True(crossing.IsValidObject && pinned.IsValidObject && falseBox.ScopeBox.IsValidObject);
        // The true box's contents move in plan by to - from, and the box goes.
        Assert.True(moved.BoundingBox.Min.IsAlmostEqualTo(new XYZ(26, 6, 0)));
        Assert.False(trueBox.ScopeBox.IsValidObject);
    }

    [Fact]
    public void ScopeBoxPreviewCopiesTheBoxsGroupWithItsMembersToTheTarget()
    {
        var f = new SolveFixture();
        GarbeRen.DataIsolation.ElementDaoFactory.Create(f.Plan).SetEntity(GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema()));
        // A reference plane is given as a point on the x axis and a direction from it.
        ReferencePlane Plane(double x, XYZ along) => f.Doc.AddElement(new ReferencePlane { BubbleEnd = new XYZ(x, 0, 0), FreeEnd = new XYZ(x, 0, 0) + along });
        var box = f.ScopeBox(0, 0, 10, 10, "A");
        box.ScopeBox.AddParameter("Name", StorageType.String, "Lot", BuiltInParameter.VOLUME_OF_INTEREST_NAME);
        // The from planes cross at the origin and the to planes at x 20, so to - from is 20 along
        // x and the wall at x 1 is copied to x 21.
        var c = box.Conditions[0];
        (c.FromPlane1, c.FromPlane2, c.ToPlane1, c.ToPlane2) = (Plane(0, XYZ.BasisX), Plane(0, XYZ.BasisY), Plane(0, XYZ.BasisX), Plane(20, XYZ.BasisY));
        f.Wall(null, 1, 1, 2, 2);
        string err = "";
        OptionTools.SaveScopeBoxOption(f.Doc, box, ref err);

        SolveTools.SolveInPlace(f.UiApp, f.Doc, f.Spec, new List<OptSel> { new OptSel("A") }, false, false, false, false, null, "");

        // The box's contents are grouped and the group copied by to - from, its member with it.
        var walls = new FilteredElementCollector(f.Doc).OfClass(typeof(Wall)).Cast<Wall>().ToList();
        // The sorted minimum x values are the original at 1 and its copy at 1 + 20 = 21.
        Assert.Equal(new[] { 1.0, 21.0 }, walls.Select(w => w.BoundingBox.Min.X).OrderBy(x => x));
        // The original and the copy both belong to groups.
        Assert.All(walls, w => Assert.IsType<Group>(f.Doc.GetElement(w.GroupId)));
    }

    [Fact]
    public void ScopeBoxPartialPreviewStartsOnThePickedBoxesWithTheBarsChoices()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        GarbeRen.DataIsolation.ElementDaoFactory.Create(f.Plan).SetEntity(GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema()));
        ReferencePlane Plane(double x, XYZ along) => f.Doc.AddElement(new ReferencePlane { BubbleEnd = new XYZ(x, 0, 0), FreeEnd = new XYZ(x, 0, 0) + along });
        // One plane along x serves as the first from plane and the first to plane of every box.
        var along = Plane(0, XYZ.BasisX);
        Element Box(double x, string rule)
        {
            var box = f.ScopeBox(x, 0, x + 10, 10, rule);
            // Each box's to plane lies 40 past its from plane, so a picked box's wall is copied 40
            // along x.
            var c = box.Conditions[0];
            (c.FromPlane1, c.FromPlane2, c.ToPlane1, c.ToPlane2) = (along, Plane(x, XYZ.BasisY), along, Plane(x + 40, XYZ.BasisY));
            f.Wall(null, x + 1, 1, x + 2, 2);
            string err = "";
            OptionTools.SaveScopeBoxOption(f.Doc, box, ref err);
            return box.ScopeBox;
        }
        var boxA = Box(0, "A");
        Box(20, "B");
        // Only box A is queued as the user's pick.
        f.UiApp.QueuePicks(new List<Element> { boxA });

        // The options bar shows; the progress window is WPF, which the stand-in refuses to show.
        Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new GarbeRen.Revit.Commands.SolveInPlacePartial(), out _));

        // Showing the window threw, but the command has already left its progress window on the
        // app with the picked boxes and the bar's choices.
        var progress = f.App.SolveInPlaceProgressPartial;
        Assert.Equal(new[] { boxA.Id }, progress.SelElems.Select(e => e.Id));
        Assert.True(progress.ThreeD);

        // Once loaded, each progress window raises its event, which Revit runs at the next idle.
        void Load(System.Windows.Window window)
        {
            // Window_Loaded is private, so it is invoked by reflection with two null arguments.
            window.GetType().GetMethod("Window_Loaded", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(window, new object[2]);
            // The idle that follows runs the event the window raised.
            f.UiApp.RaiseIdling();
        }
        Load(progress);
        // Box A's wall is grouped and copied by to - from; box B's stays as it was.
        List<(double, bool)> Walls() => new FilteredElementCollector(f.Doc).OfClass(typeof(Wall)).Select(w => (w.BoundingBox.Min.X, f.Doc.GetElement(w.GroupId) is Group)).OrderBy(w => w).ToList();
        // Box A's wall at 1 and its copy at 41 (1 + 40) are grouped; box B's wall at 21 is
        // unchanged, since B was not picked.
        Assert.Equal(new[] { (1.0, true), (21.0, false), (41.0, true) }, Walls());

        // Restore Model posts the ribbon button of that name; its command opens the reverse window.
        new GarbeRen.Revit.ViewModels.RestoreModelViewModel(f.UiApp, f.Doc).RestoreModelCommand.Execute(null);
        Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new GarbeRen.Revit.Commands.ReverseSolveInPlace(), out _));
        Load(f.App.ReverseSolveInPlaceProgress);
        // After the reverse, the copy is gone and box A's wall is no longer in a group.
        Assert.Equal(new[] { (1.0, false), (21.0, false) }, Walls());
    }

    [Fact]
    public void ScopeBoxOptionsAreTrueOrFalseByTheirRuleAgainstTheSelections()
    {
        var f = new SolveFixture();
        string err = "";
        var chosen = f.ScopeBox(0, 0, 10, 10, "A");
        var other = f.ScopeBox(20, 0, 30, 10, "B");
        using (var t = new Transaction(f.Doc, "Save Scope Box Options"))
        {
            t.Start();
            OptionTools.SaveScopeBoxOption(f.Doc, chosen, ref err);
            OptionTools.SaveScopeBoxOption(f.Doc, other, ref err);
            t.Commit();
        }
        var sels = new List<OptSel> { new OptSel("A") };

        // With the fifth argument true, only the box whose rule holds under A is returned.
        Assert.Equal(new[] { chosen.ScopeBox.Id }, OptionTools.GetScopeBoxOptions(f.Doc, null, null, sels, true).Select(o => o.ScopeBox.Id));
        // With the fifth argument false and the sixth true, only the box whose rule does not hold
        // is returned.
        Assert.Equal(new[] { other.ScopeBox.Id }, OptionTools.GetScopeBoxOptions(f.Doc, null, null, sels, false, true).Select(o => o.ScopeBox.Id));
    }

    [Fact]
    public void GlobalParametersTakeTheFirstHoldingConditionUnlessDrivenByFormula()
    {
        var f = new SolveFixture();
        GlobalParameter Param(bool formula, params (string rule, string value)[] conds)
        {
            // The name joins the condition count and the formula flag, for example P3False, so the
            // two parameters get distinct names.
            var gp = GlobalParameter.Create(f.Doc, "P" + conds.Length + formula, new ForgeTypeId());
            gp.IsDrivenByFormula = formula;
            var opt = new GlobalParameterOpt(gp);
            foreach (var c in conds) opt.Conditions.Add(new GlobalParameterOptCond(opt, c.rule) { OptValue = c.value });
            OptionTools.SaveGlobalParameterOption(f.Doc, opt);
            return gp;
        }
        // B does not hold, so A is the first holding condition and sets 12; the later ALWAYS value
        // of 99 is not used.
        var depth = Param(false, ("B", "5"), ("A", "12"), ("ALWAYS", "99"));
        var driven = Param(true, ("A", "3"));

        SolveTools.SolveGlobalParameterOptions(f.Doc, new List<OptSel> { new OptSel("A"), new OptSel("ALWAYS") });

        Assert.Equal(12.0, ((DoubleParameterValue)depth.GetValue()).Value);
        // The formula-driven parameter is skipped even though its A condition holds, so it keeps
        // 0.
        Assert.Equal(0.0, ((DoubleParameterValue)driven.GetValue()).Value);
    }

    [Fact]
    public void SolvingOptionSetsSavesAnOpenSelectedProjectFirstWhenTheActiveOneHasNoChanges()
    {
        var f = new SolveFixture();
        // Annex is opened and changed, while the active project is saved so that it has no pending
        // changes.
        var annex = f.Doc.Application.OpenDocumentFile(Path.Combine(f.Dir, "Annex.rvt"));
        annex.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        f.Doc.Save();
        var v = new GarbeRen.Revit.Views.SolveOptionSets(f.Doc) { OptSets = GarbeRenXml.GetOptSets(f.Spec) };
        // Annex is ticked as a project to solve, under the name of the open document.
        v.ProjectFiles.Add(new RevitProjectFile("1", "Annex", "", "", false, "a") { IsChecked = true });

        SolveOptionSetsService.FinalizeAndPrepareSolve(v, f.Doc, f.Doc.Application, null);

        // FinalizeAndPrepareSolve has saved the open Annex, leaving it unmodified.
        Assert.False(annex.IsModified);
    }

    [Fact]
    public void SolveHistoryKeepsEachSolveBesideTheProject()
    {
        var f = new SolveFixture();
        // A failure already on the solve log is carried into the history entry.
        f.App.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Wall 7 not solved"));
        var diProj = new DirectoryInfo(f.Dir);
        var solved = new FileInfo(Path.Combine(f.Dir, "SOLVED", "House-SOLVED.rvt"));

        // The log is written for House with its solved file in the SOLVED subfolder; the only true
        // flag passed is read back as Mirror.
        SolveTools.WriteSolveLog(diProj, null, new RevitProjectFile { FileName = "House" }, solved, new List<OptSel> { new OptSel("A", "Brick") }, false, false, false, true, false);

        // What the history window reads back for the project.
        GarbeRen.Revit.GarbeRenDefaults.GetLspecSolveHistoryFilePath(f.Doc);
        // Exactly one log is stored, and MapToDomain turns its stored form into the model the
        // asserts read.
        var log = MapperFactory.GetSolveLogMapper().MapToDomain(Assert.Single(GarbeRenXml.solveHistoryDao.GetSolveLogs()));
        Assert.Equal(SolveRequest.SolveActiveProject, log.SolveType);
        Assert.Equal("House", log.ProjectFileName);
        // The solved path is stored relative to the project folder.
        Assert.Equal(@".\SOLVED\House-SOLVED.rvt", log.SolvedFilePath);
        Assert.True(log.Mirror);
        Assert.Equal("A", Assert.Single(log.SelectedOptions).Code);
        Assert.Equal("Wall 7 not solved", Assert.Single(log.GarbeRenFailureMessages).Message);
    }

    [Fact]
    public void SolveHistoryRewrittenByAPurgeKeepsTheSelectedOptions()
    {
        var f = new SolveFixture();
        var solved = new FileInfo(Path.Combine(f.Dir, "SOLVED", "House-SOLVED.rvt"));
        SolveTools.WriteSolveLog(new DirectoryInfo(f.Dir), null, new RevitProjectFile { FileName = "House" }, solved, new List<OptSel> { new OptSel("A", "Brick") }, false, false, false, true, false);
        // As in the test above, the history path is requested before the DAO is read.
        GarbeRen.Revit.GarbeRenDefaults.GetLspecSolveHistoryFilePath(f.Doc);
        var mapper = MapperFactory.GetSolveLogMapper();

        // What the history window's purge writes back for the logs it keeps.
        var kept = mapper.MapToDomain(Assert.Single(GarbeRenXml.solveHistoryDao.GetSolveLogs()));
        // The purge rewrites the history with only this log, mapped back through MapToDto.
        GarbeRenXml.solveHistoryDao.PurgeSolveHistory(new List<GarbeRen.DataIsolation.DTOs.SolveLogRevitDto> { mapper.MapToDto(kept) });

        var log = mapper.MapToDomain(Assert.Single(GarbeRenXml.solveHistoryDao.GetSolveLogs()));
        // The selected option survives the round trip through MapToDto and the rewrite.
        Assert.Equal("A", Assert.Single(log.SelectedOptions).Code);
    }

    [Fact]
    public void AnUnsavedProjectHasNoSolveHistoryFile()
    {
        var f = new SolveFixture();
        // A new project document has never been saved, so it has no folder.
        var unsaved = f.UiApp.Application.NewProjectDocument(UnitSystem.Imperial);

        Assert.Null(GarbeRen.Revit.GarbeRenDefaults.GetProjectDir(unsaved));
        // With no project folder, the history path is an empty string, not null.
        Assert.Equal("", GarbeRen.Revit.GarbeRenDefaults.GetLspecSolveHistoryFilePath(unsaved));
    }
}

/// <summary>A project beside its garberen.xml (options A and B of group EXT), open in a session.</summary>
internal class SolveFixture
{
    public readonly string Dir;
    public readonly string Spec;
    public readonly Document Doc;
    public readonly UIApplication UiApp;
    public readonly View Plan;
    public readonly ExtApp App;

    /// <summary>
    /// Each fixture writes its spec, opens a project with a level and an active plan, and registers
    /// a fresh ExtApp with a solve log for an active-project solve.
    /// </summary>
    public SolveFixture()
    {
        // A new temp folder per fixture means tests share no files.
        Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        Spec = Path.Combine(Dir, "garberen.xml");
        // The spec gets one group EXT with options A (Brick) and B (Siding); the sheet test reads
        // these names back.
        GarbeRenXml.CreateNewFileIfDontExist(Spec);
        var ext = new OptGroup("1", "Exterior", "", false, false) { Code = "EXT" };
        GarbeRenXml.AddOptGroup(Spec, ext);
        GarbeRenXml.AddOptSel(Spec, new OptSel("A", "Brick", "", "A", false, ext));
        GarbeRenXml.AddOptSel(Spec, new OptSel("B", "Siding", "", "B", false, ext));

        // A new state service is set on the static GarbeRenXml for each fixture.
        GarbeRenXml.garbeRenXmlStateService = new GarbeRenXmlStateService();
        var app = new Application();
        UiApp = new UIApplication(app);
        // The project lives in the fixture folder beside garberen.xml, so solved files and history
        // land there too.
        Doc = app.OpenDocumentFile(Path.Combine(Dir, "House.rvt"));
        var level = Level.Create(Doc, 0);
        Plan = ViewPlan.Create(Doc, ElementId.InvalidElementId, level.Id);
        Doc.ActiveView = Plan;
        App = new ExtApp { sl = new SolveLog(SolveRequest.SolveActiveProject) };
        // ExtApp's private static thisApp is set by reflection, so the code under test sees this
        // instance and its solve log.
        typeof(ExtApp).GetField("thisApp", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).SetValue(null, App);
    }

    /// <summary>A wall whose object option keeps it only where the rule holds (none: always kept).</summary>
    public Wall Wall(string rule, double x0 = 0, double y0 = 0, double x1 = 1, double y1 = 1)
    {
        var wall = Doc.AddElement(new Wall { BoundingBox = Box(x0, y0, x1, y1) }, BuiltInCategory.OST_Walls);
        if (rule != null)
        {
            string err = "";
            // With no rule, no object option is saved, and the wall is always kept.
            OptionTools.SaveObjectOption(Doc, new ObjectOpt { Elem = wall, Rule = rule }, ref err);
            // Saving must report no error, or the test stops here.
            Assert.Equal("", err);
        }
        return wall;
    }

    /// <summary>The property option of an element: its conditions (rule, parameter, value, target).</summary>
    public void PropertyOption(Element elem, params (string rule, Parameter p, string value, ElementId target)[] conds)
    {
        var opt = new PropertyOpt(elem);
        // The default conditions of a new PropertyOpt are cleared so that only the given tuples
        // remain.
        opt.Conditions.Clear();
        foreach (var c in conds)
            opt.Conditions.Add(new PropertyOptCond(opt, c.rule) { ParameterId = c.p.Id, OptValue = c.value, ElementId = c.target });
        string err = "";
        OptionTools.SavePropertyOption(Doc, opt, ref err);
        Assert.Equal("", err);
    }

    /// <summary>A scope box over the plan rectangle, with one condition on the rule.</summary>
    public ScopeBoxOpt ScopeBox(double x0, double y0, double x1, double y1, string rule)
    {
        // The box reaches z 100 while fixture walls are flat at z 0, so in height they lie inside
        // it.
        var box = Doc.AddElement(new Element { BoundingBox = Box(x0, y0, x1, y1, 100) }, BuiltInCategory.OST_VolumeOfInterest);
        var opt = new ScopeBoxOpt { ScopeBox = box };
        // A new ScopeBoxOpt already has a first condition, which takes the rule.
        opt.Conditions[0].Rule = rule;
        return opt;
    }

    /// <summary>
    /// Min is always at z 0; z only sets the top, and it defaults to 0 for flat walls.
    /// </summary>
    public static BoundingBoxXYZ Box(double x0, double y0, double x1, double y1, double z = 0) =>
        new BoundingBoxXYZ { Min = new XYZ(x0, y0, 0), Max = new XYZ(x1, y1, z) };
}
