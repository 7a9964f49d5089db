using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The project files listed in the settings file (projDir\FileName.rvt, solved copies in
    /// projDir\SOLVED), their status for the solve dialogs, and the find-and-replace passes over
    /// the rules that live outside the model.
    /// </summary>
    public sealed partial class ProjectTools
    {
        /// <summary>
        /// Fills in where the project file and its solved copy are and whether the file is there.
        /// A local file that is missing is disabled with the reason in its tooltip; a cloud model
        /// has no local file to look for and keeps its state.
        /// </summary>
        public static void UpdateRevitProjectFileStatus(RevitProjectFile rpf, DirectoryInfo diProj)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(UpdateRevitProjectFileStatus)}");

            string sourcePath = diProj.FullName + "\\" + rpf.FileName + ".rvt";
            string solvedName = string.IsNullOrEmpty(rpf.SolvedFileName) ? rpf.FileName : rpf.SolvedFileName;

            rpf.FileExists = File.Exists(sourcePath);
            rpf.SourceFilePath = rpf.FileExists ? sourcePath : "";
            rpf.SolvedFilePath = diProj.FullName + "\\" + GarbeRenDefaults.SolvedCategory + "\\" + solvedName + GarbeRenDefaults.SolvedExtension + ".rvt";

            if (!rpf.FileExists && !rpf.IsCloudModel)
            {
                rpf.IsEnabled = false;
                rpf.ToolTip = "File not found : " + sourcePath;
            }
        }

        /// <summary>
        /// A project file whose model is open in this session (opened directly, not as a link)
        /// cannot be solved: it is marked open and disabled.
        /// </summary>
        public static void UpdateCentralFileOpenStatus(Autodesk.Revit.ApplicationServices.Application app, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(UpdateCentralFileOpenStatus)}");

            rpf.IsCentralFileOpen = false;
            if (string.IsNullOrEmpty(rpf.SourceFilePath))
                return;

            foreach (Document openDoc in app.Documents)
            {
                if (!openDoc.IsValidObject || openDoc.IsLinked)
                    continue;

                string openPath = openDoc.PathName;
                if (openDoc.IsWorkshared && openDoc.GetWorksharingCentralModelPath() != null)
                    openPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(openDoc.GetWorksharingCentralModelPath());

                if (string.Compare(openPath, rpf.SourceFilePath, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    rpf.IsCentralFileOpen = true;
                    rpf.IsEnabled = false;
                    rpf.ToolTip = "Project file is open : " + rpf.SourceFilePath;
                    return;
                }
            }
        }

        /// <summary>
        /// The document of the project file: the one already open in this session, or the file
        /// opened now (a cloud model by its GUIDs, a local one from SourceFilePath). Null when it
        /// cannot be opened.
        /// </summary>
        public static Document OpenRevitProjectFile(UIApplication app, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(OpenRevitProjectFile)}");

            foreach (Document openDoc in app.Application.Documents)
            {
                if (!openDoc.IsValidObject || openDoc.IsLinked)
                    continue;
                if (!string.IsNullOrEmpty(rpf.SourceFilePath) && string.Compare(openDoc.PathName, rpf.SourceFilePath, StringComparison.OrdinalIgnoreCase) == 0)
                    return openDoc;
            }

            try
            {
                if (rpf.IsCloudModel)
                {
                    ModelPath cloudPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(rpf.RevitProjectGuid), new Guid(rpf.RevitModelGuid));
                    return app.Application.OpenDocumentFile(cloudPath, new OpenOptions(), new OpenFromCloudCallback());
                }
                if (string.IsNullOrEmpty(rpf.SourceFilePath))
                    return null;
                return app.Application.OpenDocumentFile(rpf.SourceFilePath);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return null;
            }
        }

        /// <summary>
        /// The option sets the views of this model were solved for (the option set code each
        /// master-set view carries), one new OptSet per code.
        /// </summary>
        public static List<OptSet> GetUsedOptSets(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetUsedOptSets)}");

            var schema = SchemaProvider.MasterSetDataSchema();
            var codes = new List<string>();
            foreach (View view in new FilteredElementCollector(doc).OfClass(typeof(View)))
            {
                var entity = ElementDaoFactory.Create(view).GetEntity(schema);
                if (!entity.IsValid())
                    continue;
                string code = entity.Get<string>("OptionSetCode");
                if (!string.IsNullOrEmpty(code) && !codes.Contains(code))
                    codes.Add(code);
            }
            return codes.Select(code => new OptSet(code, "")).ToList();
        }

        /// <summary>
        /// Replaces the find text in the rules of the project files held in the settings file,
        /// the same way the solve routines are handled: each changed file is saved on its own and
        /// its change is listed under the heading.
        /// </summary>
        private static void FindAndReplaceProjectFiles(ref List<string> ReportMessages, string lspecfile, FindAndReplace v, List<RevitProjectFile> RevitProjects, List<string> ProjectFilesMessages)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceProjectFiles)}");
            ReportMessages.Add("");
            ReportMessages.Add("Project Files:");
            foreach (RevitProjectFile rpf in RevitProjects)
            {
                if (string.IsNullOrEmpty(rpf.Rule))
                    continue;
                string originalRule = rpf.Rule;
                string newRule = (" " + rpf.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower()).Trim();
                if (rpf.Rule.ToLower() == newRule.ToLower())
                    continue;
                rpf.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                SettingTools.EditProjectFile(lspecfile, rpf, rpf.GUID);
                ProjectFilesMessages.Add($"{rpf.FileName} : Old = {originalRule}    New = {rpf.Rule}");
            }
            foreach (string message in ProjectFilesMessages)
                ReportMessages.Add(message);
        }

        /// <summary>
        /// Replaces the find text in the rules of this model's lot job sheet sets and saves them
        /// when any changed.
        /// </summary>
        private static void FindAndReplaceLotJobPDFExportSettings(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceLotJobPDFExportSettings)}");
            ReportMessages.Add("");
            ReportMessages.Add("Lot Job PDF Export Settings:");
            List<LotJobSheetSet> sheetSets = SettingTools.GetLotJobSheetSets(doc);
            bool changed = false;
            foreach (LotJobSheetSet sheetSet in sheetSets)
            {
                if (string.IsNullOrEmpty(sheetSet.Rule))
                    continue;
                string originalRule = sheetSet.Rule;
                string newRule = (" " + sheetSet.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower()).Trim();
                if (sheetSet.Rule.ToLower() == newRule.ToLower())
                    continue;
                sheetSet.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                changed = true;
                ReportMessages.Add($"{sheetSet.ViewSheetSetModel?.Name} : Old = {originalRule}    New = {sheetSet.Rule}");
            }
            if (changed)
                SettingTools.SaveLotJobSheetSets(doc, sheetSets);
        }
    }
}
