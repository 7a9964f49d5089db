/*
 * Exports DWG drawings of the sheets marked for export and cleans up the job folder once a solve
 * has run. ExportFlattenedSheets picks sheets through extensible-storage entities and exports each
 * as one merged DWG, plus an XML descriptor, into the folder of the solved document. It records
 * the option-set DWG paths so that matching CAD links in open documents in the same project folder
 * can be reloaded. PostOptionCleanUp reads the clean-up settings from the garberen file and runs
 * either the full clean or the selective clean; both call JobFolderCleanUp before their own
 * deletions.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Newtonsoft.Json;
using System.IO;
using System.Windows;
using Microsoft.Win32;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit;
using GarbeRen.DataIsolation.Interfaces;
using System.Diagnostics;
using System.Runtime.InteropServices;
using GarbeRen.Common.Models.Enums;
using GarbeRen.DataIsolation.Classes;

namespace GarbeRen.Revit
{
    public static partial class SolveTools
    {
 

    public static void ExportFlattenedSheets(string lspecfile, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document solvedoc, OptSet ost, List<ViewModel> ExportViews, bool Mirror, RevitProjectFile rpf)
        {
            
            Logger.LogDebug(("SolveTools" + ("." + "ExportFlattenedSheets")));
            
            // Project settings are read only for the link-reload flag checked after all sheets are
            // exported.
            ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(lspecfile);
            // The folder of the solved document receives every DWG and XML written below.
            FileInfo solvedFi = new FileInfo(solvedoc.PathName);
            ElementId eid = GarbeRen.Revit.SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());
            var doptions = new DWGExportOptions();
            doptions.LineScaling = LineScaling.ViewScale;
            // A stored predefined DWG setup replaces the whole options object, so the view-scale
            // line scaling set above only applies when no setup is stored.
            if ((eid != null))
                doptions = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(eid).Name);

            List<Common.Models.FileModel> ExportedDWGS = new List<Common.Models.FileModel>();
            // all sheets marked for export
            FilteredElementCollector collector = new FilteredElementCollector(doc);            
            List<ElementFilter> legendFilter = new List<ElementFilter>
            {
                new ElementCategoryFilter(BuiltInCategory.OST_Sheets)
            };
            // The OR filter wraps a single category filter, so it keeps exactly the sheet
            // elements.
            collector.WherePasses(new LogicalOrFilter(legendFilter));

            // Keeps non-template sheets whose export-view entity is valid. The query is lazy and
            // runs when the foreach below enumerates it.
            var exportSheets = from v in collector.Select(v => (View)v)
                               let vpDao = ElementDaoFactory.Create(v)
                               let entDao = vpDao.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)vpDao))
                               where !v.IsTemplate && entDao.IsValid()
                               let viewP = (ElementDao)vpDao
                               select viewP.GetElement();
            
            foreach (View v in exportSheets)
            {
                var viewElemDao = ElementDaoFactory.Create(v);
                // An empty ExportViews list exports every marked sheet. Otherwise the sheet's uid,
                // built from its DAO and title, must appear in the list.
                if (ExportViews.Count > 0 && ExportViews.Where(x => x.VSRevitUid == Helpers.GetVSUid(viewElemDao, v.Title)).Count() < 1)
                    continue;

                // With an option set, a sheet is exported only if its option-sets entity exists
                // and lists ost.Code.
                if (ost != null)
                {
                    SchemaDto optionSetsSchema = SchemaProvider.ExportViewOptionSetsSchema();
                    var optionSetsEntity = viewElemDao.GetEntity(optionSetsSchema);
                    if (!optionSetsEntity.IsValid())
                        continue;
                    IList<string> optionSets = optionSetsEntity.Get<IList<string>>("OptionSets");
                    if (optionSets.Where(x => x == ost.Code).Count() < 1)
                        continue;
                }
                
                List<ElementId> views = new List<ElementId>();
                views.Add(( v.Id));
                // Example: sheet number "A101" and name "Plan" with code "OPT1" give
                // "A101-Plan-OPT1", or "A101-Plan-M-OPT1" when mirrored. Without an option set the
                // name is "A101-Plan" plus the solved extension.
                string fn = v.get_Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER).AsString() + "-" + v.Name;
                    
                if (ost == null)                    
                    fn += GarbeRenDefaults.SolvedExtension;
                else    
                {
                    if (Mirror)
                        fn += "-M-" + ost.Code;
                    else
                        fn += "-" + ost.Code;
                }
                try
                {
                    SchemaDto dtoFlattenedSheetSchema = SchemaProvider.FlattenedSheetSchema();
                    var isv = viewElemDao.GetEntity(dtoFlattenedSheetSchema);
                    bool include_child;
                    include_child = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());


                    DWGExportOptions Moptions = new DWGExportOptions();
                    Moptions.LineScaling = LineScaling.ViewScale;
                    if ((eid != null))
                        Moptions = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(eid).Name);
                    // MergedViews writes the sheet and its viewports into one DWG instead of one
                    // file per view.
                    Moptions.MergedViews = true;

                    List<ElementId> mview = new List<ElementId>() ;
                    mview.Add(views[0]);
                    // Example: a title "Sheet: A101 - Plan" gives " A101 - Plan" at index 1,
                    // leading space kept, so bfn becomes "A101-Plan-OPT1 -  A101 - Plan". A title
                    // with no colon makes index 1 out of range, and the catch below records that
                    // sheet as a failed export.
                    string[] sviewName = v.Title.Split(":");
                    string bfn = fn + " - " + sviewName[1];
                    // The drawing is written as "<fn> - <title part>.dwg", and the list used for
                    // link reloading records the same name; a link is only reloaded when its absolute
                    // path equals the recorded path exactly.
                    doc.Export(solvedFi.DirectoryName, bfn, mview, Moptions);
                    
                    
                    
                    ExportedViewDao evd =  ExportedViewFactory.Create();
                    ViewDto vd = ViewFactory.CreateView(v);
                    // The XML is named from fn without the title suffix, so its name differs from
                    // the DWG name.
                    XDocument exportedViewXml = evd.BuildExportedViewXDocument(vd, rpf, fn);
                    string xfn = solvedFi.DirectoryName + "\\" + fn + ".xml";
                    evd.SaveExportedViewXml(exportedViewXml, xfn);

                    // Only option-set exports are recorded. When ost is null the list stays empty
                    // and the reload pass below reloads nothing.
                    if (ost != null)
                        ExportedDWGS.Add(new GarbeRen.Common.Models.FileModel() { FilePath = solvedFi.DirectoryName + "\\" + bfn + ".dwg" });
                }
                catch (Exception ex)
                {
                    // The failure is flagged on shared application state, and the loop continues
                    // with the next sheet.
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting view DWG : " + ex.Message));
                    GarbeRen.Common.Logger.LogError("ExportFlattenedSheets", ex);
                }
            }
            
            if (ps.ReloadLinkedDrawingsAfterSolve)
            {
                FileInfo garberenFile = new FileInfo(lspecfile);
                // Every document open in the application is checked, not only doc.
                foreach (Autodesk.Revit.DB.Document d in doc.Application.Documents)
                {
                    try
                    {
                        DirectoryInfo jobFolder = GarbeRenDefaults.GetProjectDir(d);
                        // Only documents whose project folder is the folder holding the garberen
                        // file are touched; the comparison lowercases both paths, so casing
                        // differences do not stop the reload.
                        if (garberenFile.DirectoryName.ToLower() == jobFolder.FullName.ToLower())
                        {
                            // Reloading a link changes the document, so it needs an open
                            // transaction. If an exception escapes before Commit, disposing the
                            // uncommitted transaction rolls it back.
                            using (Transaction t = new Transaction(d,"Reload Option Set CAD Links"))
                            {
                                t.Start();

                                // update any CAD link types that are option set linked files
                                FilteredElementCollector linkCollector = new FilteredElementCollector(d);
                                linkCollector.OfClass(typeof(CADLinkType));

                                foreach (Autodesk.Revit.DB.CADLinkType iLink in linkCollector)
                                {
                                    // Link types that are not external references have no path to
                                    // compare, so they are skipped.
                                    if (!iLink.IsExternalFileReference())
                                        continue;
                                    foreach (FileModel dwgFilePath in ExportedDWGS)
                                    {
                                        // Paths are compared with ordinal, case-sensitive equality
                                        // against the recorded DWG path. After the first match the
                                        // link is reloaded and no further paths are checked for
                                        // it.
                                        if (Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(iLink.GetExternalFileReference().GetAbsolutePath()) == dwgFilePath.FilePath)
                                        {
                                            iLink.Reload();
                                            break;
                                        }
                                    }
                                }

                                t.Commit();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure in one document is logged as a warning, and the remaining
                        // documents are still processed.
                        GarbeRen.Common.Logger.LogWarning(ex);
                    }
                }
            }


        }
        
        /// <summary>
        /// Chooses a full clean or a selective clean from the clean-up settings stored in the
        /// garberen file.
        /// </summary>
        public static void PostOptionCleanUp(DispatchNote dn, List<FileInfo> PostLotExcludeFilesAndFoldersList, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer, string localTempFolderPath)
        {
            Logger.LogDebug(("SolveTools" + ("." + "PostOptionCleanUp")));

            DirectoryInfo diLocalTemp = new DirectoryInfo(localTempFolderPath);

            String sLocalTempDir  = diLocalTemp.FullName;


            Settings s = new Settings(doc, null);
            s.PostLotExcludeFilesAndFolders = new ObservableCollection<FileInfo>(GarbeRenXml.GetPostLotExcludeFilesAndFolders(lspecfile));

            // The clean-up settings come fresh from the garberen file on each call.
            s.CleanUpSettings = GarbeRenXml.GetCleanUpSettings(lspecfile);

            // The full clean does not use the passed exclude list. The selective clean receives it
            // together with the flag for deleting backup Revit files.
            if (s.CleanUpSettings.IsSelectAllSelected)
                CleanUpAllFiles(dn, doc, lspecfile, isServer);
            else
            {
                CleanUpSelectedFiles(dn, PostLotExcludeFilesAndFoldersList, doc, lspecfile, isServer, s.CleanUpSettings.IsPostBackupRevitFilesSelected);
            }
        }
        
        public static void CleanUpSelectedFiles(DispatchNote dn, List<FileInfo> PostLotExcludeFilesAndFoldersList, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer, bool delBckUpFiles)
        {
            Logger.LogDebug(("SolveTools" + ("." + "CleanUpSelectedFiles")));
            
            // This path is formed by stripping "\garberen.xml" (case-sensitive); it only yields the
            // folder when the file name has exactly that casing.
            DirectoryInfo solvedFiDoc = new DirectoryInfo(lspecfile.Replace("\\garberen.xml", ""));
            
            // --- get rid of all other files
            FileTools.ProcessExcludedFiles(PostLotExcludeFilesAndFoldersList, solvedFiDoc, dn);

            // The job-folder clean runs after excluded files are processed and before backups and
            // listed files are deleted.
            JobFolderCleanUp(dn, doc, lspecfile, isServer);

            if (delBckUpFiles)
                FileTools.DeleteBackupRevitFiles(solvedFiDoc);
            
            // Runs after the excluded files have been processed and only removes listed files that
            // are .rvt files or garberen.xml.
            DeleteMatchingExcludedFiles(PostLotExcludeFilesAndFoldersList, solvedFiDoc);
        }

        public static void CleanUpAllFiles(DispatchNote dn, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer)
        {
            Logger.LogDebug(("SolveTools" + ("." + "CleanUpAllFiles")));
            
            // This strips only "garberen.xml", leaving a trailing separator, which DirectoryInfo
            // accepts.
            DirectoryInfo solvedFiDoc = new DirectoryInfo(lspecfile.Replace("garberen.xml", ""));
            // The listing is taken once, before any clean-up step removes files.
            FileInfo[] fi = solvedFiDoc.GetFiles();

            // The job-folder clean needs garberen.xml to read its settings, so it runs before the
            // dispatch-note deletion can remove files from this folder.
            if (fi.FirstOrDefault(f => f.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase)) != null)
                JobFolderCleanUp(dn, doc, lspecfile, isServer);

            // Each top-level file is deleted only when FileTools.ShouldDeleteDispatchNote accepts
            // it for the given server mode.
            DeleteFilesForDispatchNote(solvedFiDoc, isServer);
            // Subfolders are emptied except the one named SOLVED.
            DeleteSubdirectoriesExceptSolved(solvedFiDoc, dn);

            
        }


        private static void DeleteMatchingExcludedFiles(List<FileInfo> PostLotExcludeFilesAndFoldersList, DirectoryInfo solvedFiDoc)
        {
            Logger.LogDebug(("SolveTools" + ("." + "DeleteMatchingExcludedFiles")));
            
            // Only top-level files are listed, so directory entries in the exclude list never
            // match here.
            var files = solvedFiDoc.GetFiles();

            foreach (var exclude in PostLotExcludeFilesAndFoldersList)
            {
                // Matching uses the file name alone, ignoring case and the folder the entry came
                // from. Duplicate entries only repeat the delete on a file already gone, which
                // FileInfo.Delete ignores.
                var match = files.FirstOrDefault(f => f.Name.Equals(exclude.Name, StringComparison.OrdinalIgnoreCase));
                if (match != null && ShouldDeleteSpecialFile(match))
                {
                    match.Delete();
                }
            }
        }

        private static bool ShouldDeleteSpecialFile(FileInfo fi)
        {
            Logger.LogDebug(("SolveTools" + ("." + "ShouldDeleteSpecialFile")));
            
            

            // Example: "Model.RVT" and "GARBEREN.XML" return true, while "Model.rvt.bak" returns
            // false.
            return fi.Name.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase) ||
                   fi.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase);
        }

        private static void DeleteFilesForDispatchNote(DirectoryInfo solvedFiDoc, bool isServer)
        {
            Logger.LogDebug(("SolveTools" + ("." + "DeleteFilesForDispatchNote")));
            
            var files = solvedFiDoc.GetFiles();

            for (int i = 0; i < files.Length; i++)
            {
                var fi = files[i];
                if (FileTools.ShouldDeleteDispatchNote(fi, isServer))
                    fi.Delete();
            }
        }


        private static void DeleteSubdirectoriesExceptSolved(DirectoryInfo solvedFiDoc, DispatchNote dn)
        {
            Logger.LogDebug(("SolveTools" + ("." + "DeleteSubdirectoriesExceptSolved")));
            
            var directories = solvedFiDoc.GetDirectories();

            for (int i = 0; i < directories.Length; i++)
            {
                var di = directories[i];
                // The comparison ignores case, so "Solved" or "solved" is kept as well.
                if (!di.Name.Equals("SOLVED", StringComparison.OrdinalIgnoreCase))
                {
                    // The folder's contents are deleted, while the decision about the folder
                    // itself is left to FileTools.DeleteDirectoryContents.
                    var path = Path.Combine(solvedFiDoc.FullName, di.Name);
                    FileTools.DeleteDirectoryContents(path);
                }
            }
        }

        public static object GetWorkSetID(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug(("SolveTools" + ("." + "GetWorkSetID")));
            
            // Returns the id of the active workset, boxed as object. The workset table lookup goes
            // through the active id, so the returned value equals that id.
            WorksetTable worksetTable = doc.GetWorksetTable();
            WorksetId worksetId = worksetTable.GetActiveWorksetId();
            Workset workset = worksetTable.GetWorkset(worksetId);
            return workset.Id;
        }

        public static void JobFolderCleanUp(DispatchNote dn, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer)
        {
            Logger.LogDebug(("SolveTools" + ("." + "JobFolderCleanUp")));
            
            String jobWorkingFolder = lspecfile.Replace(@"\garberen.xml", "");
            // This folder is named by the literal SOLVED. If it does not exist when a clean-up
            // flag is set, GetFiles throws to the caller.
            DirectoryInfo solvedDir = new DirectoryInfo(jobWorkingFolder + @"\SOLVED");
            FileInfo GarberenFile = new FileInfo(lspecfile);
            // The solved category folder is used only to build the project file paths below.
            DirectoryInfo dirSolved = new DirectoryInfo(GarberenFile.Directory.FullName + @"\" + GarbeRenDefaults.SolvedCategory);
            List<RevitProjectFile> revitProjs = GarbeRenXml.GetRevitProjectFiles(lspecfile);

            Settings s = new Settings(doc, null);
            s.CleanUpSettings = GarbeRenXml.GetCleanUpSettings(lspecfile);

            // Each file in SOLVED is tested against every project file. The project paths are
            // recomputed on each pass, and SolvedFileName falls back to FileName when empty.
            if (s.CleanUpSettings.IsBackupSolvedFilesSelected)
            {
                FileInfo[] fiSolvedFi = solvedDir.GetFiles();
                for (int i = 0; i < fiSolvedFi.Length; i++)
                {
                    FileInfo fi = fiSolvedFi[i];
                    foreach (RevitProjectFile rf in revitProjs)
                    {
                        rf.SourceFilePath = dn.JobDirectory.FullName + @"\" + rf.FileName + ".rvt";
                        if (String.IsNullOrEmpty(rf.SolvedFileName))
                            rf.SolvedFileName = rf.FileName;
                        rf.SolvedFilePath = dirSolved.FullName + @"\" + rf.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
                        // The VB Like pattern is case-sensitive. After the solved extension it
                        // needs a dot, at least one digit and ".rvt". Example:
                        // "House<ext>.0003.rvt" is deleted, while the plain "House<ext>.rvt" is
                        // kept.
                        if (Operators.LikeString(fi.Name, rf.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".*#*.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                            if (System.IO.File.Exists(fi.FullName))
                                fi.Delete();
                    }
                }
            }
            // On a server the job XML files are kept for printing. SolveHistory.xml is deleted in
            // both modes.
            if (s.CleanUpSettings.IsSolvedXMLFileSelected)
            {
                FileInfo[] fiSolvedFi = solvedDir.GetFiles();
                for (int i = 0; i <= fiSolvedFi.Length - 1; i++)
                {
                    FileInfo fi = fiSolvedFi[i];
                    //In server need garberen.job.xml for printing
                    if (isServer == false)
                        if (Operators.LikeString(fi.Name, "garberen.job.*.xml", Microsoft.VisualBasic.CompareMethod.Binary))
                        {
                            if (System.IO.File.Exists(fi.FullName))
                                fi.Delete();
                        }
                    // Ordinal comparison, so only the exact casing "SolveHistory.xml" is deleted.
                    if (string.CompareOrdinal(fi.Name, "SolveHistory.xml") == 0)
                    {
                        if (System.IO.File.Exists(fi.FullName))
                            fi.Delete();
                    }
                }
            }
        }
        
        /// <summary>
        /// Moves garberen.job.*.xml files from the dispatch job folder into the solved category
        /// folder; a file of the same name already there makes MoveTo throw.
        /// </summary>
        public static void MoveGarberenJobXML(DispatchNote dn, string lspecfile)
        {
            Logger.LogDebug(("SolveTools" + ("." + "MoveGarberenJobXML")));
            var sourceFi = new DirectoryInfo(dn.JobDirectory.FullName);
            var garberenFile = new FileInfo(lspecfile);
            // The destination folder must already exist, or MoveTo throws.
            var destFi = new DirectoryInfo(garberenFile.Directory.FullName + "\\" + GarbeRenDefaults.SolvedCategory);

            var fi = sourceFi.GetFiles();
            for (int i = 0; i < fi.Length; i++)
            {
                var fileInfo = fi[i];

                // The pattern is case-sensitive. Example: "garberen.job.1.xml" is moved, while
                // "Garberen.job.1.xml" stays in the job folder.
                if (Operators.LikeString(fileInfo.Name, "garberen.job.*.xml", Microsoft.VisualBasic.CompareMethod.Binary))
                    fileInfo.MoveTo((destFi.FullName + "\\" + fileInfo.Name));
            }
            
            
        }

      
    }
}
