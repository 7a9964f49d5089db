using System;
using System.IO;
using Autodesk.Revit.ApplicationServices;
using GarbeRen.Common.Models;
using GarbeRen.Revit;
using Xunit;

/// <summary>
/// The status the solve dialogs show for the project files of the settings file: where each file
/// and its solved copy are, and which files cannot be solved because they are missing or open.
/// </summary>
public class ProjectFileStatusTests
{
    [Fact]
    public void MissingAndOpenProjectFilesAreDisabled()
    {
        string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        File.WriteAllText(Path.Combine(dir, "Tower.rvt"), "");
        var diProj = new DirectoryInfo(dir);
        var tower = new RevitProjectFile("1", "Tower", "", "", false, "t");
        var annex = new RevitProjectFile("2", "Annex", "Annex B", "", false, "a");

        ProjectTools.UpdateRevitProjectFileStatus(tower, diProj);
        ProjectTools.UpdateRevitProjectFileStatus(annex, diProj);

        Assert.True(tower.FileExists);
        Assert.True(tower.IsEnabled);
        Assert.Equal(dir + "\\Tower.rvt", tower.SourceFilePath);
        Assert.Equal(dir + "\\SOLVED\\Tower-SOLVED.rvt", tower.SolvedFilePath);
        // A file that is not there cannot be solved; its solved copy is named after SolvedFileName.
        Assert.False(annex.FileExists);
        Assert.False(annex.IsEnabled);
        Assert.Equal("", annex.SourceFilePath);
        Assert.Equal(dir + "\\SOLVED\\Annex B-SOLVED.rvt", annex.SolvedFilePath);

        // Open in this session, the project file cannot be solved either.
        var app = new Application();
        ProjectTools.UpdateCentralFileOpenStatus(app, tower);
        Assert.False(tower.IsCentralFileOpen);
        app.OpenDocumentFile(tower.SourceFilePath);
        ProjectTools.UpdateCentralFileOpenStatus(app, tower);
        Assert.True(tower.IsCentralFileOpen);
        Assert.False(tower.IsEnabled);
    }
}
