/*
 * Runs a Revit command that sets up and starts a solve across several project files. It finds the
 * garberen.xml settings file for the active document and fills the SolveProject dialog with the
 * project files listed there. Any project whose solved output is already open in Revit is
 * disabled, and the user's last export settings and file selections are restored. If the user
 * confirms, the choices are written back to the user file, open documents matching the selected
 * projects are saved, and the work is handed to the application's progress routine.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// Manual transaction mode means Revit opens no transaction around this command; any model changes
/// must manage their own transactions.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class SolveMultipleProjects : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - Multi-Project");

            // Despite its name, this is the UIApplication; it is only used later for the main
            // window handle that parents the dialog.
            var uidoc = commandData.Application;
            var appRevit = commandData.Application.Application;
            var maindoc = commandData.Application.ActiveUIDocument.Document;

            var garberenfile = GarbeRenDefaults.GetGarbeRenXML(maindoc);

            // Every later step reads this file, so the command cancels before building the dialog
            // when it is missing.
            if (!System.IO.File.Exists(garberenfile))
            {
                MessageBox.Show("Unable to locate garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return Result.Cancelled;
            }

            // The user file holds per-user settings; it is read here to restore the last session
            // and written only after the dialog is confirmed.
            var userFile = GarbeRenDefaults.GetLspecfileUser(garberenfile);

            var fSolve = new Views.SolveProject(maindoc, ProjectTools.GetOptionRuleErrorCount(maindoc, garberenfile));

            fSolve.lspecFile = garberenfile;
            fSolve.ShowProjectFiles = true;

            // Paths of open, valid, non-linked documents are collected so a project whose solved
            // file is already open can be detected below.
            var arrOpenDocs = new List<string>();
            foreach (Document docTmp in appRevit.Documents)
            {
                if (!docTmp.IsValidObject || docTmp.IsLinked)
                    continue;

                arrOpenDocs.Add(docTmp.PathName);
            }

            var projectFiles = GarbeRenXml.GetRevitProjectFiles(garberenfile);

            var projectDir = GarbeRenDefaults.GetProjectDir(garberenfile);
            var solvedPath = new System.IO.DirectoryInfo(projectDir.FullName + @"\" + GarbeRenDefaults.SolvedCategory);

            foreach (var rpfTmp in projectFiles)
            {
                ProjectTools.UpdateRevitProjectFileStatus(rpfTmp, projectDir);
                ProjectTools.UpdateCentralFileOpenStatus(appRevit, rpfTmp);
                var strWhereFile = "";
                var targetPath = "";
                
                // With no explicit solved name the project file name is used, e.g. FileName
                // "Tower" gives <projectDir>\<SolvedCategory>\Tower + SolvedExtension + ".rvt".
                if (string.IsNullOrEmpty(rpfTmp.SolvedFileName))
                    strWhereFile = rpfTmp.FileName;
                else
                    strWhereFile = rpfTmp.SolvedFileName;

                targetPath = solvedPath.FullName + @"\" + strWhereFile + GarbeRenDefaults.SolvedExtension + ".rvt";
                // Both sides are lowercased before an ordinal compare, so paths that differ only
                // in case count as the same file.
                var result = arrOpenDocs.Where(pathTmp => string.Compare(pathTmp.ToLower(), targetPath.ToLower(), StringComparison.Ordinal) == 0);
                if (result.Count() > 0)
                {
                    // A project whose solved file is open is disabled, so it cannot be checked now
                    // or restored as a previous selection.
                    rpfTmp.IsEnabled = false;
                    rpfTmp.IsSolvedFileOpen = true;
                    rpfTmp.ToolTip = "Solved file is open : " + targetPath;
                }

            }

            // With no project files the command cancels before the dialog is shown; the status
            // loop above does nothing in that case.
            if (projectFiles.Count < 1)
            {
                MessageBox.Show("Please define Project Files in GarbeRen settings prior to using Multi-Project solve.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return Result.Cancelled;
            }

            fSolve.ProjectFiles = new System.Collections.ObjectModel.ObservableCollection<RevitProjectFile>(projectFiles);

            fSolve.ExportFBX = GarbeRenXml.GetUserSolveSetting(userFile, "ExportFBX");
            fSolve.ExportIFC = GarbeRenXml.GetUserSolveSetting(userFile, "ExportIFC");
            fSolve.ExportXray = GarbeRenXml.GetUserSolveSetting(userFile, "ExportXRAY");
            fSolve.CloudModel = GarbeRenXml.GetUserSolveSetting(userFile, "CloudModel");
            fSolve.Mirror = GarbeRenXml.GetUserSolveSetting(userFile, "Mirror");

            // The saved routine setting is applied only when its checkbox is enabled; otherwise
            // the dialog keeps its own value.
            if (fSolve.cbSolveRoutines.IsEnabled)
                fSolve.ExecuteRoutines = GarbeRenXml.GetUserSolveSetting(userFile, "ExecuteSolveRoutines");

            // Previous selections are matched by GUID, ignoring case; GUIDs that no longer exist
            // are skipped, and only the first match is used.
            foreach (var strTmp in GarbeRenXml.GetUserFileSels(userFile))
            {
                var targets = fSolve.ProjectFiles.Where(rpfTmp => string.Compare(rpfTmp.GUID.ToLower(), strTmp.ToLower(), StringComparison.Ordinal) ==
                                                                  0);
                if (targets.Count() > 0)
                {
                    var target = targets.ElementAtOrDefault(0);
                    if (target.IsEnabled)
                        target.IsChecked = true;
                }
            }

            // Setting Revit's main window as owner keeps the modal dialog in front of Revit.
            var wih = new WindowInteropHelper(fSolve);

            wih.Owner = uidoc.MainWindowHandle;

            // Cancelling the dialog skips all saving and solving, but the command still returns
            // Succeeded.
            if (fSolve.ShowDialog() == true)
            {
                // After the view selector is told to close, its view markers are reset on the main
                // document if it still reports being open.
                WindowEvents.RaiseViewSelectorCloseWindow();
                if (WindowEvents.isOpen)
                    SolveTools.ResetViewMarkersFromViewSelector(maindoc);

                var rpfSels = new List<RevitProjectFile>();
                var arrRpfSels = new List<string>();

                // Checked projects feed both the list passed to the solve and the GUID list saved
                // for the next run.
                foreach (var rpfTmp in fSolve.ProjectFiles)
                {
                    if (rpfTmp.IsChecked)
                    {
                        rpfSels.Add(rpfTmp);
                        arrRpfSels.Add(rpfTmp.GUID);
                    }
                }

                var optPackages = new List<OptPackage>();
                // go back and collect option packages as selected in disabled sidebar
                foreach (var groupTmp in fSolve.ucSelOpts.OptPackageGroups)
                {
                    foreach (var packTmp in groupTmp.GetSelPacks())
                        optPackages.Add(packTmp);
                }

                var optSels = new List<OptSel>();
                // go back and collect option defaults as selected in disabled sidebar
                foreach (var groupTmp in fSolve.ucSelOpts.OptGroups)
                {
                    foreach (var itemTmp in groupTmp.GetSelOpts(false))
                        optSels.Add(itemTmp);
                }

                // Settings are saved before the solve starts, so the choices survive even if the
                // solve later fails.
                GarbeRenXml.SaveUserOptPacks(userFile, optPackages);
                GarbeRenXml.SaveUserOptSels(userFile, optSels);
                GarbeRenXml.SaveUserFileSels(userFile, arrRpfSels);

                GarbeRenXml.SaveUserSolveSetting(userFile, "EnableOptPackages", fSolve.ucSelOpts.EnableOptPackages);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportFBX", fSolve.ExportFBX);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportIFC", fSolve.ExportIFC);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExportXRAY", fSolve.ExportXray);
                GarbeRenXml.SaveUserSolveSetting(userFile, "CloudModel", fSolve.CloudModel);
                GarbeRenXml.SaveUserSolveSetting(userFile, "Mirror", fSolve.Mirror);
                GarbeRenXml.SaveUserSolveSetting(userFile, "ExecuteSolveRoutines", fSolve.ExecuteRoutines);

                // Open documents matching the selected projects are saved before the solve runs.
                SolveTools.SaveAnyOpenDocumentsMatchingSelectedProjectFiles(appRevit, rpfSels, true);
                ExtApp.thisApp.ShowSolveMultipleProjectsProgress(
                    commandData.Application,
                    garberenfile,
                    optSels,
                    rpfSels,
                    fSolve.ExportFBX,
                    fSolve.ExportIFC,
                    fSolve.ExportXray,
                    fSolve.Mirror,
                    fSolve.ExecuteRoutines,
                    fSolve.CloudModel);
            }
            // The dialog's DataContext is cleared whether or not the user confirmed.
            fSolve.DataContext = null;
        }
        catch (Exception ex)
        {
            // Any exception is logged and the command reports Failed without setting the message
            // text.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SolveMultipleProjects)}", ex);
            return Result.Failed;
        }
        return Result.Succeeded;
    }
}
