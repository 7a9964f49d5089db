using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class LinkManager
    {
        /// <summary>
        /// Repaths the selected links (Revit links on the first tab, CAD links on the second) to
        /// the file of the same name in a folder the user picks. A link whose file is not in that
        /// folder keeps its path. The outcome of each link goes into the report offered at the end,
        /// as with Find and Replace.
        /// </summary>
        private void PickNewFolderCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkManager)}.{MethodInfo.GetCurrentMethod().Name}");
            if (!IsCloudModelSafeToProceed())
                return;

            string newFolder;
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog { Description = "Pick the folder that holds the linked files" })
            {
                if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                    return;
                newFolder = dialog.SelectedPath;
            }

            var errorReport = new List<string>();
            int NumSelected = 0;
            int NumUpdated = 0;
            if (tcLinks.SelectedIndex == 0)
            {
                NumSelected = dgRevitLinks.SelectedItems.Count;
                foreach (RevitLinkModel itm in dgRevitLinks.SelectedItems)
                {
                    var rlt = itm.RevitLinkType;
                    string oldFilePath = rlt.IsExternalFileReference()
                        ? ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath())
                        : itm.FilePath;
                    if (RepathLink(oldFilePath, newFolder, errorReport, newPath => rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newPath), null)))
                        NumUpdated += 1;
                }
                RefreshRevitLinks();
            }
            else if (tcLinks.SelectedIndex == 1)
            {
                NumSelected = dgCADLinks.SelectedItems.Count;
                using (Transaction t = new Transaction(doc, "Pick New Folder for CAD Links"))
                {
                    t.Start();
                    foreach (CADLinkModel itm in dgCADLinks.SelectedItems)
                    {
                        var clt = itm.CADLinkType;
                        string oldFilePath = clt.IsExternalFileReference()
                            ? ModelPathUtils.ConvertModelPathToUserVisiblePath(clt.GetExternalFileReference().GetAbsolutePath())
                            : itm.FilePath;
                        if (RepathLink(oldFilePath, newFolder, errorReport, newPath => clt.LoadFrom(newPath)))
                            NumUpdated += 1;
                    }
                    t.Commit();
                }
                RefreshCADLinks();
            }
            else
                return;

            if (MessageBox.Show(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated. Would you like to view report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                ShowErrorReport("New folder = " + newFolder, NumSelected, NumUpdated, errorReport);
        }

        /// <summary>
        /// Loads the link from the file of the same name in newFolder when that file exists, and
        /// records the old and new path and the outcome. True when the link was loaded.
        /// </summary>
        private static bool RepathLink(string oldFilePath, string newFolder, List<string> errorReport, Action<string> loadFrom)
        {
            string fileName = oldFilePath.Substring(oldFilePath.LastIndexOfAny(new[] { '\\', '/' }) + 1);
            string newPath = newFolder.TrimEnd('\\') + "\\" + fileName;
            errorReport.Add("Old path = " + oldFilePath);
            errorReport.Add("New path = " + newPath);
            bool updated = false;
            try
            {
                if (string.Compare(oldFilePath, newPath, StringComparison.OrdinalIgnoreCase) == 0)
                    errorReport.Add("NO CHANGE: Old and New path are the same.");
                else if (!File.Exists(newPath))
                    errorReport.Add($"FAILED: File not found at {newPath}, link path was NOT updated.");
                else
                {
                    loadFrom(newPath);
                    updated = true;
                    errorReport.Add("SUCCESS: Link path updated.");
                }
            }
            catch (Exception ex)
            {
                errorReport.Add(ex.Message);
                errorReport.Add("FAILED: Unknown Error while picking new folder path.");
                Logger.LogError(nameof(RepathLink), ex);
            }
            errorReport.Add("");
            return updated;
        }
    }
}
