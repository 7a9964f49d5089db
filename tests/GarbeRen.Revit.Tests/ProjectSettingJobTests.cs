using System.Linq;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// Project settings kept in the project's garberen.xml through SettingTools, as the
/// settings window adds, edits and deletes them and the solve reads them.
/// </summary>
public class ProjectSettingJobTests
{
    [Fact]
    public void SolveRoutinesAreAddedEditedByTheirIdAndDeleted()
    {
        var (doc, _) = RevitSession.Open();
        string spec = GarbeRenDefaults.GetGarbeRenXML(doc);
        var dynamo = new RevitSolveRoutine { SortOrder = 2, RoutinePath = @".\scripts\Porch.dyn", Rule = "A" };
        var macro = new RevitSolveRoutine { SortOrder = 1, RoutineType = RevitSolveRoutine.SolveRoutineType.DocumentMacro, RoutinePath = "Module1.Trim" };
        SettingTools.AddSolveRoutine(spec, dynamo);
        SettingTools.AddSolveRoutine(spec, macro);

        var read = SettingTools.GetSolveRoutines(spec).Single(r => r.GUID == dynamo.GUID);
        Assert.Equal(RevitSolveRoutine.SolveRoutinePhase.PostSolve_PostMirror, read.SolvePhase);
        // A Dynamo script given from the project folder is taken as a relative path.
        Assert.True(read.IsRelativePath);
        Assert.False(SettingTools.GetSolveRoutines(spec).Single(r => r.GUID == macro.GUID).IsRelativePath);

        read.Rule = "B";
        SettingTools.EditSolveRoutine(spec, read, read.GUID);
        SettingTools.DeleteSolveRoutine(spec, macro);

        Assert.Equal("B", SettingTools.GetSolveRoutines(spec).Single().Rule);
    }

    [Fact]
    public void HideRuleTextKeepsItsDecimalPointOnACommaCultureMachine()
    {
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try
        {
            // 25.4 mm is one inch.
            Assert.Equal("<1", GarbeRen.Revit.Helpers.ConverterUnit.FromDisplayToInchesString("<25.4", Autodesk.Revit.DB.DisplayUnit.IMPERIAL, Autodesk.Revit.DB.UnitTypeId.Millimeters));
        }
        finally
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
        }
    }
}
