/*
 * Runs the Solve panel buttons as Revit external commands that mostly share one path. Each logs an
 * event and, for the solve commands, asks SolveCommandTools.GetSolvableSpecFile whether the spec
 * file allows solving. It then shows a modal dialog or option bar owned by Revit's main window.
 * After the user confirms, the picked options are saved to the per-user file and handed to an
 * ExtApp.thisApp progress method together with the dialog's choices. The project solve also
 * restores and stores per-user export settings and builds the file copy that the solve runs on.
 * Every Execute turns an exception into a critical log and a Cancelled result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Commands;

// The Solve panel's preview, project and history buttons: each checks that the project can be
// solved, takes the options in the solve dialog where there is one, and hands the work to the
// progress window (and SolveHandler) through ExtApp.

internal static class SolveCommandTools
{
    /// <summary>
    /// The project's garberen.xml, or null (after the reason is shown) when the project cannot be
    /// solved now.
    /// </summary>
    internal static string GetSolvableSpecFile(Document doc)
    {
        // The spec path is looked up first and passed into the availability check, so the check
        // judges this exact file.
        var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
        // The availability result is read by index through dynamic: element 0 is the flag and
        // element 1 is the message shown when the flag is false.
        dynamic isAvailable = SettingTools.IsSolveAvailable(doc, lspecFile);
        // false.Equals is true only for a value that is the bool false, so any other value at
        // index 0, null included, lets the solve go ahead.
        if (false.Equals(isAvailable[0]))
        {
            MessageBox.Show(isAvailable[1] as string, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
            // Callers treat null as a quiet stop and return Succeeded, because the user has
            // already seen the reason.
            return null;
        }
        return lspecFile;
    }

    /// <summary>The options and option packages picked in the dialog, saved as the user's choices.</summary>
    internal static List<OptSel> SaveSelections(IEnumerable<OptGroup> optGroups, IEnumerable<OptPackageGroup> optPackageGroups, string userFile)
    {
        // The option selections are gathered first, but the packages are written first; both
        // writes go to the same user file, and only the option selections are returned for the
        // solve.
        var optSels = optGroups.SelectMany(g => g.GetSelOpts(false)).ToList();
        GarbeRenXml.SaveUserOptPacks(userFile, optPackageGroups.SelectMany(g => g.GetSelPacks()).ToList());
        GarbeRenXml.SaveUserOptSels(userFile, optSels);
        return optSels;
    }
}

/// <summary>
/// Manual mode means Revit opens no transaction around Execute, so any model change must come from
/// transactions that the called code starts itself.
/// </summary>
[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolvePreview : IExternalCommand
{
    /// <summary>
    /// Solves the whole project for the selected options in a preview that is rolled back once its
    /// results dialog closes (the preview form of SolvePartial, for every scope box).
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Full Preview");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            var lspecFile = SolveCommandTools.GetSolvableSpecFile(doc);
            if (lspecFile == null) return Result.Succeeded;

            // The dialog receives the option rule error count, worked out from the spec file
            // before the dialog opens.
            var wndSolveProject = new Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile));
            // The settings group is hidden for the preview, yet Mirror is still read from the
            // dialog below and passed on.
            wndSolveProject.gbSettings.Visibility = Visibility.Collapsed;
            wndSolveProject.lspecFile = lspecFile;
            wndSolveProject.IsPreviewSolve = true;
            // Setting Owner parents the WPF window to Revit's main window; the helper object is
            // not kept afterwards.
            new WindowInteropHelper(wndSolveProject) { Owner = uiapp.MainWindowHandle };
            if (wndSolveProject.ShowDialog() == true)
            {
                // Selections are saved only when the dialog returns true; Cancel or closing leaves
                // the user file untouched.
                var optSels = SolveCommandTools.SaveSelections(wndSolveProject.ucSelOpts.OptGroups, wndSolveProject.ucSelOpts.OptPackageGroups, GarbeRenDefaults.GetLspecfileUser(lspecFile));
                ExtApp.thisApp.ShowPreviewSolveProgress(uiapp, lspecFile, optSels, wndSolveProject.Mirror, null);
            }
            // DataContext is cleared on every path out of the dialog, whether it was accepted or
            // not, so the window no longer refers to its view models.
            wndSolveProject.DataContext = null;
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolvePreview)}", ex);
            // Returns Cancelled rather than Failed, so Revit shows no error of its own and the
            // message out-parameter stays unset.
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolveProject : IExternalCommand
{
    /// <summary>
    /// Solves the active project for the selected options into its solved copy
    /// (SOLVED\&lt;name&gt;-SOLVED.rvt beside the project), which SolveHandler opens, solves, exports
    /// and leaves open.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Project");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            var lspecFile = SolveCommandTools.GetSolvableSpecFile(doc);
            if (lspecFile == null) return Result.Succeeded;
            // The per-user file is derived once from the spec path and used both to preload and to
            // save the dialog settings.
            var userFile = GarbeRenDefaults.GetLspecfileUser(lspecFile);

            var fSolve = new Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile));
            fSolve.lspecFile = lspecFile;
            fSolve.ShowProjectFiles = false;
            // The checkboxes start from the values last saved under the same keys; load and save
            // use identical key strings, including the casing of ExportXRAY, so changing only one
            // side loses the remembered value.
            fSolve.ExportFBX = GarbeRenXml.GetUserSolveSetting(userFile, "ExportFBX");
            fSolve.ExportIFC = GarbeRenXml.GetUserSolveSetting(userFile, "ExportIFC");
            fSolve.ExportXray = GarbeRenXml.GetUserSolveSetting(userFile, "ExportXRAY");
            fSolve.CloudModel = GarbeRenXml.GetUserSolveSetting(userFile, "CloudModel");
            fSolve.Mirror = GarbeRenXml.GetUserSolveSetting(userFile, "Mirror");
            // ExecuteRoutines is restored only when its checkbox is enabled; otherwise the dialog
            // keeps its own initial value.
            if (fSolve.cbSolveRoutines.IsEnabled)
                fSolve.ExecuteRoutines = GarbeRenXml.GetUserSolveSetting(userFile, "ExecuteSolveRoutines");
            new WindowInteropHelper(fSolve) { Owner = uiapp.MainWindowHandle };

            if (fSolve.ShowDialog() == true)
            {
                var optSels = SolveCommandTools.SaveSelections(fSolve.ucSelOpts.OptGroups, fSolve.ucSelOpts.OptPackageGroups, userFile);
                // EnableOptPackages is saved here but never loaded by this command.
                GarbeRenXml.SaveUserSolveSetting(userFile, "EnableOptPackages", fSolve.ucSelOpts.EnableOptPackages);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportFBX", fSolve.ExportFBX);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportIFC", fSolve.ExportIFC);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportXRAY", fSolve.ExportXray);
                GarbeRenXml.SaveUserSolveSetting(userFile, "CloudModel", fSolve.CloudModel);
                GarbeRenXml.SaveUserSolveSetting(userFile, "Mirror", fSolve.Mirror);
                // Saved even when the routines checkbox was disabled, so the stored value is then
                // replaced by whatever the dialog held.
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExecuteSolveRoutines", fSolve.ExecuteRoutines);

                // Settings are written before the copy is made, so they persist even when
                // CreateSolvedCopy returns null.
                string solveFilePath = CreateSolvedCopy(doc, lspecFile);
                // A null path means the user was already warned, so no progress window opens.
                if (solveFilePath != null)
                    ExtApp.thisApp.ShowSolveProjectProgress(uiapp, lspecFile, solveFilePath, optSels, fSolve.ExportFBX, fSolve.ExportIFC, fSolve.ExportXray, fSolve.Mirror, fSolve.ExecuteRoutines, fSolve.CloudModel);
            }
            fSolve.DataContext = null;
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolveProject)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }

    /// <summary>
    /// Copies the project (the central model of a workshared one, the local copy of a cloud model as
    /// its project file records it; a local model is saved first) to its solved file, named after
    /// the project file's solved name when it has one. Null, after a message, when there is no file
    /// to copy.
    /// </summary>
    private static string CreateSolvedCopy(Document doc, string lspecFile)
    {
        string source;
        RevitProjectFile rpf;
        // A missing project file list becomes an empty one, so rpf comes out null and the solved
        // name falls back to the source file name.
        var projectFiles = GarbeRenXml.GetRevitProjectFiles(lspecFile) ?? new List<RevitProjectFile>();
        if (doc.IsModelInCloud)
        {
            // A cloud model is matched to its entry by model GUID string, ignoring case, and
            // copied from that entry's SourceFilePath; with no matching entry, source stays null
            // and the check below reports it.
            rpf = projectFiles.FirstOrDefault(r => string.Equals(r.RevitModelGuid, doc.GetCloudModelPath().GetModelGUID().ToString(), StringComparison.OrdinalIgnoreCase));
            source = rpf?.SourceFilePath;
        }
        else
        {
            // A workshared model copies the central file at its user-visible path, so edits not
            // yet synchronized to the central model are not in the copy.
            if (doc.IsWorkshared) source = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath());
            else
            {
                if (doc.IsModified) doc.Save();
                // A non-workshared model is saved first, so the file on disk includes the current
                // edits; an empty PathName fails the check below.
                source = doc.PathName;
            }
            // A local model is matched by file name without extension, ignoring case; for example,
            // C:\P\Tower.rvt matches an entry whose FileName is Tower.
            rpf = projectFiles.FirstOrDefault(r => string.Equals(r.FileName, Path.GetFileNameWithoutExtension(source), StringComparison.OrdinalIgnoreCase));
        }
        if (string.IsNullOrEmpty(source) || !File.Exists(source))
        {
            MessageBox.Show("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            return null;
        }

        // The solved folder sits under the project directory, and Create does nothing when the
        // folder already exists.
        var solvedDir = new DirectoryInfo(Path.Combine(GarbeRenDefaults.GetProjectDir(doc).FullName, GarbeRen.Common.GarbeRenDefaults.SolvedCategory));
        solvedDir.Create();
        // For example, source Tower.rvt with no SolvedFileName gives Tower, then SolvedExtension,
        // then .rvt in that folder; an entry whose SolvedFileName is TowerA gives TowerA instead.
        string solvedName = !string.IsNullOrEmpty(rpf?.SolvedFileName) ? rpf.SolvedFileName : Path.GetFileNameWithoutExtension(source);
        string solveFilePath = Path.Combine(solvedDir.FullName, solvedName + GarbeRen.Common.GarbeRenDefaults.SolvedExtension + ".rvt");
        // Overwrite is on, so each solve replaces the previous solved file; if that file is in use
        // the copy throws, and Execute's catch logs the error and returns Cancelled.
        File.Copy(source, solveFilePath, true);
        // File.Copy keeps the source's attributes, so a read-only source would otherwise produce a
        // read-only solved file.
        FileTools.ClearReadOnlyAttribute(solveFilePath);
        return solveFilePath;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolveInPlace : IExternalCommand
{
    /// <summary>
    /// Scope box preview: the options picked in the dialog are solved in place into model groups.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Scope Box Preview");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            var lspecFile = SolveCommandTools.GetSolvableSpecFile(doc);
            if (lspecFile == null) return Result.Succeeded;

            var wnd = new Views.SolveInPlace(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile));
            new WindowInteropHelper(wnd) { Owner = uiapp.MainWindowHandle };
            if (wnd.ShowDialog() == true)
            {
                // Same save step as the other dialogs, with the user file derived from the spec
                // path.
                var optSels = SolveCommandTools.SaveSelections(wnd.SelOptsControl.OptGroups, wnd.SelOptsControl.OptPackageGroups, GarbeRenDefaults.GetLspecfileUser(lspecFile));
                // The open document is passed on with the dialog's view choices, because this
                // solve works inside the current model rather than a copy.
                ExtApp.thisApp.ShowSolveInPlaceProgress(uiapp, doc, lspecFile, optSels, wnd.ThreeD, wnd.ThreeDActiveView, wnd.ThreeDSelViews, wnd.ThreeDAndPlans, wnd.SelSolveViews);
            }
            wnd.DataContext = null;
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolveInPlace)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolveInPlacePartial : IExternalCommand
{
    /// <summary>Scope box partial preview: the options bar where the scope boxes are picked.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Scope Box Partial Preview");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            var lspecFile = SolveCommandTools.GetSolvableSpecFile(doc);
            if (lspecFile == null) return Result.Succeeded;
            // The option bar is shown before scope boxes are picked, and its values are read only
            // after the pick ends.
            var bar = new ShowSolveInPlacePartialBarCommand().ShowOptBar(uiapp, doc, lspecFile);
            var scopeBoxes = UserInput.SelectElems(uiapp.ActiveUIDocument, new SelScopeBoxFilter(), "Select Scope Box(es)", true);
            // An empty or cancelled pick hides the bar through a fresh command instance; on the
            // normal path the bar is not hidden here.
            if (scopeBoxes == null || scopeBoxes.Count < 1)
            {
                new ShowSolveInPlacePartialBarCommand().HideOptBar();
                return Result.Cancelled;
            }
            // Unlike the dialog commands, nothing is saved to the user file here; a null
            // SelSolveViews is passed as null.
            ExtApp.thisApp.ShowSolveInPlacePartialProgress(uiapp, doc, lspecFile, scopeBoxes, bar.ThreeD, bar.ThreeDActiveView, bar.ThreeDSelViews, bar.ThreeDAndPlans, bar.SelSolveViews?.ToList());
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolveInPlacePartial)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class ReverseSolveInPlace : IExternalCommand
{
    /// <summary>Restore Model: takes the scope box preview back out, keeping the edits made in it.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Restore Model");
            var uiapp = commandData.Application;
            // No spec-file check runs before the restore.
            ExtApp.thisApp.ShowReverseSolveInPlaceProgress(uiapp, uiapp.ActiveUIDocument.Document);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ReverseSolveInPlace)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class ReloadProjectFileLinks : IExternalCommand
{
    /// <summary>Reloads the project's loaded Revit links (nested links come with their parents).</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Reload Project File Links");
            SolveTools.ReloadModelLink(commandData.Application.ActiveUIDocument.Document);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ReloadProjectFileLinks)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolveHistory : IExternalCommand
{
    /// <summary>
    /// Opens the solve history through ExtApp without any availability check.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - View Solve History");
            ExtApp.thisApp.ShowSolveHistory(commandData.Application);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolveHistory)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}
