using System.IO;
using System.Linq;
using Autodesk.Revit.UI;
using Dynamo.Applications;
using GarbeRen.Revit;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;
using Xunit;

/// <summary>
/// Running Dynamo graphs: the Dynomite window set up as ExtApp.ShowDynomite sets it up,
/// its script tree, and the run its handler asks of Dynamo for Revit when Revit is next idle.
/// </summary>
public class DynamoJobTests
{
    [Fact]
    public void TheSelectedGraphIsOpenedHiddenAndRunAtOnce()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var scripts = Directory.CreateDirectory(Path.Combine(f.Dir, "Scripts"));
        File.WriteAllText(Path.Combine(scripts.FullName, "Walls.dyn"), "{}");
        File.WriteAllText(Path.Combine(scripts.FullName, "notes.txt"), "");
        File.WriteAllText(Path.Combine(scripts.CreateSubdirectory("Roof").FullName, "Trusses.dyn"), "{}");
        var handler = new DynomiteHandler();
        var window = new Dynomite { m_Handler = handler, m_ExEvent = ExternalEvent.Create(handler) };

        window.SelFolder = new FolderModel("Scripts") { DirInfo = scripts };
        window.RefreshAll();

        // Graphs only, subfolders with theirs.
        Assert.Equal(new[] { "Walls.dyn" }, window.SelFolder.Files.Select(x => x.Name));
        Assert.Equal("Trusses.dyn", Assert.Single(Assert.Single(window.SelFolder.Folders).Files).Name);
        // A folder cannot be run; a graph can.
        var tree = typeof(System.Windows.Controls.TreeView).GetProperty("SelectedItem");
        tree.SetValue(window.tvScripts, window.SelFolder.Folders[0]);
        Assert.False(window.ExecuteScriptCommand.CanExecute(null));
        tree.SetValue(window.tvScripts, window.SelFolder.Files[0]);
        window.ExecuteScriptCommand.Execute(null);
        Assert.True(window.WaitingForRevit);

        f.UiApp.RaiseIdling();

        var dynamo = DynamoRevit.RevitDynamoModel;
        Assert.Equal(Path.Combine(scripts.FullName, "Walls.dyn"), dynamo.CurrentWorkspacePath);
        Assert.False(dynamo.ForceManualExecutionMode);
        Assert.Equal(1, dynamo.RunCount);
        Assert.False(window.WaitingForRevit);
    }
}
