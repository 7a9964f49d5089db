/*
 * Exports sheets marked for export as merged-view DWG files into the solved document's folder, and
 * writes an XML record for each sheet. When the project settings ask for it, it then reloads CAD
 * links in open documents of the same project whose paths match the exported files. The export
 * loop fills a list of DWG paths, but only when an option set is given, and the reload pass
 * compares each link's absolute path against that list. The clean-up methods read clean-up
 * settings from the lspecfile and delete files and folders under that file's folder.
 * JobFolderCleanUp prunes the SOLVED subfolder, and MoveGarberenJobXML moves job XML files from
 * the dispatch note's job directory into the solved folder.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;
using Settings = GarbeRen.Revit.Views.Settings;
namespace GarbeRen.Revit
{
	public sealed partial class SolveTools
	{
		/// <summary>
		/// A non-empty ExportViews limits the run to sheets whose UniqueId appears in it. A
		/// non-null ost further limits it to sheets whose option-set entity lists ost.Code,
		/// compared case-insensitively. Export failures are recorded per sheet, so one bad sheet
		/// does not stop the others.
		/// </summary>
		public static void ExportFlattenedSheets(string lspecfile, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document solvedoc, OptSet ost, List<ViewModel> ExportViews, bool Mirror, RevitProjectFile rpf)
		{
			Logger.LogDebug("SolveTools.ExportFlattenedSheets");
			ProjectSettings projectSettings = GarbeRenXml.GetProjectSettings(lspecfile);
			FileInfo fileInfo = new FileInfo(solvedoc.PathName);
			// When a stored DWG export setting element exists, its name selects predefined options
			// that replace the defaults built below.
			ElementId elementId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());
			DWGExportOptions dWGExportOptions = new DWGExportOptions();
			dWGExportOptions.LineScaling = LineScaling.SheetSpace;
			if (elementId != null)
			{
				dWGExportOptions = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(elementId).Name);
			}
			// Collects exported DWG paths for the reload pass. It is filled only when ost is
			// non-null, so without an option set no link can match.
			List<FileModel> list = new List<FileModel>();
		    List<ElementFilter> ElementFilter = new List<ElementFilter>
		    {
		        new ElementCategoryFilter(BuiltInCategory.OST_Sheets)
            };
		    IList<ElementFilter> eflist = ElementFilter;
			LogicalOrFilter logicalOrFilter = new LogicalOrFilter(eflist);
			// Takes sheet-category elements as views and drops templates and sheets without a
			// valid export-view entity. Each surviving element is yielded through its DAO.
			foreach (Autodesk.Revit.DB.Element view in from v in new FilteredElementCollector(doc).WherePasses(logicalOrFilter)
				select (Autodesk.Revit.DB.View)v into a
				select new
				{
					v = a,
					vpDao = ElementDaoFactory.Create(a)
				} into a
				select new
				{
					iwt = a,
					entDao = a.vpDao.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)a.vpDao))
				} into a
				where !a.iwt.v.IsTemplate && a.entDao.IsValid()
				select new
				{
					iwt = a,
					viewP = a.iwt.vpDao
				} into a
				select a.viewP.GetElement())
			{
				Autodesk.Revit.DB.View esw = (Autodesk.Revit.DB.View)view;
				IElementDao elementDao = ElementDaoFactory.Create(esw);
				IEntityDao onefromViewAgainstViewOptionSets;
				// An empty ExportViews means no restriction, so every sheet that passed the query
				// is exported.
				if (ExportViews.Count > 0 && Enumerable.Count(ExportViews.Where((ViewModel v) => v.View.UniqueId == esw.UniqueId)) < 1)
				{
					continue;
				}
				if (ost != null)
				{
					SchemaDto schemaDto = SchemaProvider.ExportViewOptionSetsSchema();
					onefromViewAgainstViewOptionSets = elementDao.GetEntity(schemaDto);
					// With an option set requested, a sheet that lacks the option-set entity is
					// skipped, just like one whose list does not contain the code.
					if (onefromViewAgainstViewOptionSets.IsValid())
					{
						IList<string> list2 = onefromViewAgainstViewOptionSets.Get<IList<string>>("OptionSets");
						IEnumerable<string> iEnumerable = list2.Where((string v) => string.Equals(v, ost.Code, StringComparison.CurrentCultureIgnoreCase));
						if (iEnumerable.Count() < 1)
						{
							continue;
						}
					}
					else
					{
						continue;
					}
				}
				List<ElementId> list3 = new List<ElementId>();
				list3.Add(esw.Id);
				string text = esw.get_Parameter((BuiltInParameter)(-1012106)).AsString() + "-" + esw.Name;
				// For example, with code "A1" the base name gets "-A1", or "-M-A1" when Mirror is
				// set. With no option set, the solved extension is appended instead.
				text = ((ost == null) ? (text + GarbeRenDefaults.SolvedExtension) : ((!Mirror) ? (text + "-" + ost.Code) : (text + "-M-" + ost.Code)));
				try
				{
					SchemaDto schemaDto2 = SchemaProvider.FlattenedSheetSchema();
					IEntityDao entityDao = elementDao.GetEntity(schemaDto2);
					bool boolProjectSetting = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
					DWGExportOptions dWGExportOptions2 = new DWGExportOptions();
					dWGExportOptions2.LineScaling = LineScaling.SheetSpace;
					if (elementId != null)
					{
						dWGExportOptions2 = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(elementId).Name);
					}
					// Merging views puts the sheet and its viewports into a single DWG instead of
					// separate files.
					dWGExportOptions2.MergedViews = true;
					List<ElementId> list4 = new List<ElementId>();
					list4.Add(list3[0]);
					// The DWG name uses the title text after the first colon. A title with no
					// colon makes the index throw, and the catch below records that as a failure
					// for this sheet.
					string[] array = esw.Title.Split(':');
					string filename = text + " - " + array[1];
					// Writes filename plus the DWG extension into the solved document's folder.
					// The path added to the list below is built on that assumption.
					doc.Export(fileInfo.DirectoryName, filename, list4, dWGExportOptions2);
					ExportedViewDao exportedViewDao = ExportedViewFactory.Create();
					ViewDto viewDto = ViewFactory.CreateView(esw);
					// The XML record is named from text alone, without the title suffix that the
					// DWG name carries.
					XDocument xDocument = exportedViewDao.BuildExportedViewXDocument(viewDto, rpf, text);
					string fileName = fileInfo.DirectoryName + "\\" + text + ".xml";
					exportedViewDao.SaveExportedViewXml(xDocument, fileName);
					if (ost != null)
					{
						FileModel item = new FileModel
						{
							FilePath = fileInfo.DirectoryName + "\\" + filename + ".dwg"
						};
						list.Add(item);
					}
				}
				catch (Exception ex2)
				{
					// Marks the whole run as failed and stores the message, but the loop carries
					// on with the next sheet.
					ProjectData.SetProjectError(ex2);
					Exception ex3 = ex2;
					ExtApp.thisApp.sl.Failed = true;
					ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex3.StackTrace, "Error exporting view DWG : " + ex3.Message));
					Logger.LogError("ExportFlattenedSheets", ex3);
					ProjectData.ClearProjectError();
				}
			}
			if (projectSettings.ReloadLinkedDrawingsAfterSolve)
			{
				FileInfo fileInfo2 = new FileInfo(lspecfile);
				IEnumerator enumerator2 = default(IEnumerator);
				Autodesk.Revit.DB.Document document;
				DirectoryInfo projectDir;
				FilteredElementCollector filteredElementCollector;
				IEnumerator<Autodesk.Revit.DB.Element> enumerator3 = default(IEnumerator<Autodesk.Revit.DB.Element>);
				Autodesk.Revit.DB.CADLinkType cADLinkType;
				List<FileModel>.Enumerator enumerator4 = default(List<FileModel>.Enumerator);
				try
				{
					enumerator2 = doc.Application.Documents.GetEnumerator();
					while (enumerator2.MoveNext())
					{
						document = (Autodesk.Revit.DB.Document)enumerator2.Current;
						try
						{
							projectDir = GarbeRenDefaults.GetProjectDir(document);
							// Only open documents whose project folder equals the lspecfile's
							// folder are processed, compared after lowercasing both paths.
							if (Operators.CompareString(fileInfo2.DirectoryName.ToLower(), projectDir.FullName.ToLower(), TextCompare: false) != 0)
							{
								continue;
							}

					        // All reloads for one document are made inside this single
					        // transaction, which is committed after every link type has been
					        // checked.
					        using (Transaction t = new Autodesk.Revit.DB.Transaction(document, "Reload Option Set CAD Links"))
							{
								t.Start();
								filteredElementCollector = new FilteredElementCollector(document);
								filteredElementCollector.OfClass(typeof(Autodesk.Revit.DB.CADLinkType));
								try
								{
									enumerator3 = filteredElementCollector.GetEnumerator();
									while (enumerator3.MoveNext())
									{
										cADLinkType = (Autodesk.Revit.DB.CADLinkType)enumerator3.Current;
										// Only links to external files have an absolute path to
										// compare against the exported list.
										if (!cADLinkType.IsExternalFileReference())
										{
											continue;
										}
										try
										{
											enumerator4 = list.GetEnumerator();
											while (enumerator4.MoveNext())
											{
												FileModel current = enumerator4.Current;
												// Uses an exact, case-sensitive comparison of the
												// link's user-visible path with the exported DWG
												// path. The first match reloads the link and ends
												// the inner loop.
												if (Operators.CompareString(ModelPathUtils.ConvertModelPathToUserVisiblePath(cADLinkType.GetExternalFileReference().GetAbsolutePath()), current.FilePath, TextCompare: false) == 0)
												{
													cADLinkType.Reload();
													break;
												}
											}
										}
										finally
										{
											enumerator4.Dispose();
										}
									}
								}
								finally
								{
									if (enumerator3 != null)
									{
										enumerator3.Dispose();
									}
								}
								t.Commit();
							}
						}
						catch (Exception ex4)
						{
							// A failure in one document is logged as a warning, and the loop moves
							// on to the next open document.
							ProjectData.SetProjectError(ex4);
							Logger.LogWarning(ex4);
							ProjectData.ClearProjectError();
						}
					}
				}
				finally
				{
					if (enumerator2 is IDisposable)
					{
						(enumerator2 as IDisposable).Dispose();
					}
				}
			}
		}

	    /// <summary>
	    /// Reads clean-up settings from lspecfile. Select-all runs the folder-wide clean-up;
	    /// otherwise the selected-files clean-up runs, with the backup-deletion flag taken from the
	    /// same settings.
	    /// </summary>
	    public static void PostOptionCleanUp(DispatchNote dn, List<FileInfo> PostLotExcludeFilesAndFoldersList, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer, string localTempFolderPath)
		{
			Logger.LogDebug("SolveTools.PostOptionCleanUp");
			var localfolder = new DirectoryInfo(localTempFolderPath);
			string text = localfolder.FullName;
			Settings frmSettings = new Settings(doc, null);
			frmSettings.PostLotExcludeFilesAndFolders = new ObservableCollection<FileInfo>(GarbeRenXml.GetPostLotExcludeFilesAndFolders(lspecfile));
			frmSettings.CleanUpSettings = GarbeRenXml.GetCleanUpSettings(lspecfile);
			if (frmSettings.CleanUpSettings.IsSelectAllSelected)
			{
				CleanUpAllFiles(dn, doc, lspecfile, isServer);
			}
			else
			{
				CleanUpSelectedFiles(dn, PostLotExcludeFilesAndFoldersList, doc, lspecfile, isServer, frmSettings.CleanUpSettings.IsPostBackupRevitFilesSelected);
			}
		}

		/// <summary>
		/// Order matters here. JobFolderCleanUp reads settings and project files from lspecfile,
		/// and DeleteMatchingExcludedFiles may delete garberen.xml itself, so that deletion runs
		/// last.
		/// </summary>
		public static void CleanUpSelectedFiles(DispatchNote dn, List<FileInfo> PostLotExcludeFilesAndFoldersList, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer, bool delBckUpFiles)
		{
			Logger.LogDebug("SolveTools.CleanUpSelectedFiles");
			// Replace is case-sensitive, so the folder path is found only when the file name is
			// written exactly as "\garberen.xml".
			var solvedFiDoc = new DirectoryInfo(lspecfile.Replace(@"\garberen.xml", ""));

			FileTools.ProcessExcludedFiles(PostLotExcludeFilesAndFoldersList, solvedFiDoc, dn);
			JobFolderCleanUp(dn, doc, lspecfile, isServer);
			if (delBckUpFiles) FileTools.DeleteBackupRevitFiles(solvedFiDoc);
			DeleteMatchingExcludedFiles(PostLotExcludeFilesAndFoldersList, solvedFiDoc);
		}

		public static void CleanUpAllFiles(DispatchNote dn, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer)
		{
			Logger.LogDebug("SolveTools.CleanUpAllFiles");
			// Removing only the file name leaves a trailing separator: "C:\Job\garberen.xml"
			// becomes "C:\Job\".
			var solvedFiDoc = new DirectoryInfo(lspecfile.Replace("garberen.xml", ""));
			var files = solvedFiDoc.GetFiles();
			var garbeRen = files.FirstOrDefault(f => f.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase));

			// This runs before any deletion because JobFolderCleanUp reads project files and
			// clean-up settings from lspecfile. It is skipped when garberen.xml is absent (name
			// compared case-insensitively).
			if (garbeRen != null) JobFolderCleanUp(dn, doc, lspecfile, isServer);
			// Whether each top-level file is deleted is decided by
			// FileTools.ShouldDeleteDispatchNote, which also receives isServer.
			DeleteFilesForDispatchNote(solvedFiDoc, isServer);
			// Runs after the file deletions and empties every subfolder except SOLVED.
			DeleteSubdirectoriesExceptSolved(solvedFiDoc, dn);
		}
		/// <summary>
		/// Files are matched by name only, in the top folder alone. Only .rvt files and
		/// garberen.xml among the matches are deleted, and other excluded names are left in place.
		/// </summary>
		private static void DeleteMatchingExcludedFiles(List<FileInfo> PostLotExcludeFilesAndFoldersList, DirectoryInfo solvedFiDoc)
			{
				Logger.LogDebug("SolveTools.DeleteMatchingExcludedFiles");
				FileInfo[] files = solvedFiDoc.GetFiles();
				foreach (FileInfo excludedFile in PostLotExcludeFilesAndFoldersList)
				{
					FileInfo matchingFile = files.FirstOrDefault(f => f.Name.Equals(excludedFile.Name, StringComparison.OrdinalIgnoreCase));
					if (matchingFile != null && ShouldDeleteSpecialFile(matchingFile))
					{
						matchingFile.Delete();
					}
				}
			}
		
			private static bool ShouldDeleteSpecialFile(FileInfo fi)
			{
				Logger.LogDebug("SolveTools.ShouldDeleteSpecialFile");
				return fi.Name.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase) ||
					   fi.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase);
			}
		
			private static void DeleteFilesForDispatchNote(DirectoryInfo solvedFiDoc, bool isServer)
			{
				Logger.LogDebug("SolveTools.DeleteFilesForDispatchNote");
				FileInfo[] files = solvedFiDoc.GetFiles();
				for (int i = 0; i < files.Length; i++)
				{
					FileInfo fi = files[i];
					if (FileTools.ShouldDeleteDispatchNote(fi, isServer))
					{
						fi.Delete();
					}
				}
			}
		
			/// <summary>
			/// Subfolder names are compared case-insensitively, so "Solved" is also kept. Each
			/// other folder is emptied through its full path, rebuilt from the parent and the
			/// folder name.
			/// </summary>
			private static void DeleteSubdirectoriesExceptSolved(DirectoryInfo solvedFiDoc, DispatchNote dn)
			{
				Logger.LogDebug("SolveTools.DeleteSubdirectoriesExceptSolved");
				DirectoryInfo[] directories = solvedFiDoc.GetDirectories();
				for (int i = 0; i < directories.Length; i++)
				{
					DirectoryInfo dir = directories[i];
					if (!dir.Name.Equals("SOLVED", StringComparison.OrdinalIgnoreCase))
					{
						string dirPath = Path.Combine(solvedFiDoc.FullName, dir.Name);
						FileTools.DeleteDirectoryContents(dirPath);
					}
				}
			}
		
		/// <summary>
		/// Returns the active workset's id, boxed as object.
		/// </summary>
		public static object GetWorkSetID(Autodesk.Revit.DB.Document doc)
		{
			Logger.LogDebug("SolveTools.GetWorkSetID");
			WorksetTable worksetTable = doc.GetWorksetTable();
			WorksetId activeWorksetId = worksetTable.GetActiveWorksetId();
			Workset workset = worksetTable.GetWorkset(activeWorksetId);
			return workset.Id;
		}
		
		/// <summary>
		/// Works on the SOLVED subfolder beside lspecfile. Backups and job XML files are each
		/// removed only when their clean-up setting is on. GetFiles throws if that folder does not
		/// exist.
		/// </summary>
		public static void JobFolderCleanUp(DispatchNote dn, Autodesk.Revit.DB.Document doc, string lspecfile, bool isServer)
		{
			Logger.LogDebug("SolveTools.JobFolderCleanUp");
			string text = lspecfile.Replace(@"\garberen.xml", "");
		    var solvedFiDoc = new DirectoryInfo(text + "\\SOLVED");
		    var fileGarberen = new FileInfo(lspecfile);
		    var dirSolved = new DirectoryInfo(fileGarberen.Directory.FullName + "\\" + GarbeRenDefaults.SolvedCategory);
            List<RevitProjectFile> revitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecfile);
			Settings frmSettings = new Settings(doc, null)
			{
				CleanUpSettings = GarbeRenXml.GetCleanUpSettings(lspecfile)
			};
			FileInfo[] files;
			if (frmSettings.CleanUpSettings.IsBackupSolvedFilesSelected)
			{
				files = solvedFiDoc.GetFiles();
				for (int i = 0; i < files.Length; i++)
				{
					FileInfo fileInfo = files[i];
					foreach (RevitProjectFile revitProjectFile in revitProjectFiles)
					{
						// These assignments overwrite the paths on the shared RevitProjectFile
						// objects, and they are recomputed for every file in the folder.
						revitProjectFile.SourceFilePath = dn.JobDirectory.FullName + "\\" + revitProjectFile.FileName + ".rvt";
						// An empty solved name falls back to the source file name.
						if (string.IsNullOrEmpty(revitProjectFile.SolvedFileName)) revitProjectFile.SolvedFileName = revitProjectFile.FileName;
						revitProjectFile.SolvedFilePath = dirSolved.FullName + "\\" + revitProjectFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";

						// Like is case-sensitive here. "*" matches any run of characters and "#"
						// matches one digit, so the solved name plus extension followed by
						// ".0001.rvt" matches. The plain solved ".rvt" file does not match,
						// because it has no period and digit after the extension.
						if (LikeOperator.LikeString(fileInfo.Name, revitProjectFile.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".*#*.rvt", CompareMethod.Binary))
						{
							if (File.Exists(fileInfo.FullName)) fileInfo.Delete();
						}
					}
				}
			}
			if (frmSettings.CleanUpSettings.IsSolvedXMLFileSelected)
			{
				files = solvedFiDoc.GetFiles();
				for (int i = 0; i < files.Length; i++)
				{
					FileInfo fileInfo2 = files[i];
					// Job XML files are deleted only on a client run. SolveHistory.xml is deleted
					// on any run when its name matches exactly, including case.
					if (!isServer && LikeOperator.LikeString(fileInfo2.Name, "garberen.job.*.xml", CompareMethod.Binary))
					{
						if (File.Exists(fileInfo2.FullName)) fileInfo2.Delete();
					}

					if (Operators.CompareString(fileInfo2.Name, "SolveHistory.xml", TextCompare: false) == 0)
					{
						if (File.Exists(fileInfo2.FullName)) fileInfo2.Delete();
					}
				}
			}
		}

		/// <summary>
		/// Moves every file in the job directory whose name matches "garberen.job.*.xml" into the
		/// solved folder next to lspecfile. MoveTo throws if a file with the same name is already
		/// there.
		/// </summary>
		public static void MoveGarberenJobXML(DispatchNote dn, string lspecfile)
		{
			Logger.LogDebug("SolveTools.MoveGarberenJobXML");
			var dirJob = new DirectoryInfo(dn.JobDirectory.FullName);
		    var fileGarberen = new FileInfo(lspecfile);
		    var dirSolved = new DirectoryInfo(fileGarberen.Directory.FullName + "\\" + GarbeRenDefaults.SolvedCategory);
			FileInfo[] files = dirJob.GetFiles();
			for (int i = 0; i < files.Length; i++)
			{
				FileInfo fileInfo = files[i];
				if (LikeOperator.LikeString(fileInfo.Name, "garberen.job.*.xml", CompareMethod.Binary))
				{
					fileInfo.MoveTo(dirSolved.FullName + "\\" + fileInfo.Name);
				}
			}
		}

	}
}
