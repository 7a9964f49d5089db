using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Structure;
using Dynamo.Models;
using Dynamo.Applications;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Various generalized Revit tool wrappers
    /// </summary>
    public sealed partial class ProjectTools
    {
        #region "Document Methods"

        /// <summary>
        /// Get the name of central model file
        /// </summary>
        public static string GetRevitModelName(Document doc)
        {
            Logger.LogDebug("ProjectTools.GetRevitModelName");
            // For workshared files the central model's file name is used, so local copies report
            // the central name. Otherwise the title is used.
            if (!doc.IsWorkshared)
                return doc.Title;

            ModelPath path = doc.GetWorksharingCentralModelPath();

            if (path == null)
                return doc.Title;

            string modelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(path);

            return System.IO.Path.GetFileNameWithoutExtension(modelPath);

        }   // End: GetRevitModelName

        /// <summary>
        /// Open document safely, including error handling for cannot open, cannot find, and not permitted errors
        /// </summary>
        /// <param name="uiApp">Revit UIApplication</param>
        /// <param name="documentPath">The path to the document to open</param>
        /// <param name="showMessage">Whether to show message box on error (default: false)</param>
        /// <returns>The opened document or Nothing if an error occurred</returns>
        public static Document SafelyOpenDocument(UIApplication uiApp, string documentPath, bool showMessage = false)
        {
            Logger.LogDebug("ProjectTools.SafelyOpenDocument");
            Document doc;
            try
            {
                // Every failure returns null instead of throwing, so callers must check for null.
                // Messages appear only when showMessage is true.
                doc = uiApp.OpenAndActivateDocument(documentPath).Document;
            }
            catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
            {
                Logger.LogWarning(ex);
                
                if (showMessage)
                    MessageBox.Show(string.Format("The document file was not found: {0}", documentPath), 
                                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                doc = null;
            }
            catch (Autodesk.Revit.Exceptions.FileArgumentNotFoundException ex)
            {
                Logger.LogWarning(ex);
                
                if (showMessage)
                    MessageBox.Show(string.Format("Invalid file path specified: {0}", documentPath), 
                                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                doc = null;
            }
            catch (Autodesk.Revit.Exceptions.FileAccessException ex)
            {
                Logger.LogWarning(ex);
                
                if (showMessage)
                    MessageBox.Show(string.Format("Cannot access the document file. It may be open in another instance or you may not have permissions: {0}", documentPath), 
                                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                doc = null;
            }
            catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
            {
                var invalidOperationException = ex;
                Logger.LogWarning(invalidOperationException);
                
                if (showMessage)
                    MessageBox.Show(string.Format("Cannot open the document due to an invalid operation: {0}", invalidOperationException.Message), 
                                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                doc = null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                
                if (showMessage)
                    MessageBox.Show(string.Format("An unexpected error occurred while opening the document: {0}", ex.Message), 
                                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                doc = null;
            }
            return doc;
        }   // End: SafelyOpenDocument

        #endregion  // "Document Methods"

        #region "Revit model tools"

        /// <summary>
        /// Safely delete elements from Revit, logging any element that cannot be deleted
        /// </summary>
        /// <param name="doc">The document to delete the elements in</param>
        /// <param name="elements">The elements array to delete</param>
        public static void SafeDeleteElements(Document doc, params Element[] elements)
        {
            // Null or empty input is a no-op. Each id is deleted on its own, so one failure is
            // logged and the rest are still tried. The caller must have an open transaction.
            if (elements is null) return;
            if (doc is null) return;
            foreach (var elem in elements)
            {
                // A null entry in the array throws here, before the try.
                ElementId elemId = elem.Id;
                if (elemId is not null && elemId != ElementId.InvalidElementId)
                {
                    try
                    {
                        doc.Delete(elemId);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }
        } // End: SafeDeleteElements

        /// <summary>
        /// Executes a Dynamo graph in Revit
        /// </summary>
        /// <param name="uiapp">The UI application to execute the graph within</param>
        /// <param name="path">The path to the Dynamo graph to execute</param>
        /// <returns>A Result indicating success or failure</returns>
        public static Result ExecuteDynamo(UIApplication uiapp, String path)
        {
            Logger.LogDebug("ProjectTools.ExecuteDynamo");
            try
            {
                // A missing graph file returns Failed without starting Dynamo.
                if (!(System.IO.File.Exists(path)))
                    return Result.Failed;
                // Journal data comes from the graph path, so the Dynamo command opens that graph
                // before it is reopened and forced to run below.
                IDictionary<string, string> dataDict = BackwardCompatibleFactory.GetJournalData(path);

                DynamoRevitCommandData data = new DynamoRevitCommandData();
                data.Application = uiapp;
                data.JournalData = dataDict;

                var drExec = new DynamoRevit();
                drExec.ExecuteCommand(data);
                DynamoRevit.RevitDynamoModel.OpenFileFromPath(path, true);

                DynamoRevit.RevitDynamoModel.ForceRun();

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return Result.Failed;
            }
        }   // End: ExecuteDynamo

        /// <summary>
        /// Creates the Revit line style we need.
        /// </summary>
        public static ElementId CreateLineStyle(Document doc, string _name, int _weight = 2, Color _color = null, string _pattern = "")
        {
            Logger.LogDebug("ProjectTools.CreateLineStyle");
            // A name match is case-insensitive and returns the existing style's id, so no
            // duplicate subcategory is created.
            foreach (Element lineStyle in GetLineStyles(doc))
            {
                if ((lineStyle.Name.ToLower() == _name.ToLower()))
                    return lineStyle.Id;
            }

            // if we are here, then the line style does not exist.  Create it.
            if (_color is null)
                _color = new Color(0, 0, 0);

            Category cat = null;
            try
            {
                List<LinePatternElement> linePatternElems = new FilteredElementCollector(doc)
                                                        .OfClass(typeof(LinePatternElement))
                                                        .Select(lpeTmp=>(LinePatternElement)lpeTmp)
                                                        .Where(lpeTmp=>string.Compare(lpeTmp.Name, _pattern, true) == 0)
                                                        .ToList();
                LinePatternElement linePatternElem = null;
                if (linePatternElems.Count > 0)
                    linePatternElem = linePatternElems[0];

                Categories cats = doc.Settings.Categories;
                Category catLinesCat = cats.get_Item(BuiltInCategory.OST_Lines);
                using (Transaction t = new Transaction(doc, "Create Line Style"))
                {
                    t.Start();
                    cat = cats.NewSubcategory(catLinesCat, _name);
                    // The new subcategory is regenerated before its weight, color and pattern are
                    // set. Each setter is guarded on its own, so one failing property does not
                    // block the others or the commit.
                    doc.Regenerate();
                    try
                    {
                        cat.SetLineWeight(_weight, GraphicsStyleType.Projection);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    try
                    {
                        cat.LineColor = _color;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    try
                    {
                        if (linePatternElem is not null)
                            cat.SetLinePatternId(linePatternElem.Id, GraphicsStyleType.Projection);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            // If the line style was not found and creating it threw, cat is still null here and
            // null is returned, so the caller saves no setting and the next run tries again. When
            // creation succeeds, this returns the projection graphics style, not the category id.
            if (cat is null)
                return null;
            return cat.GetGraphicsStyle(GraphicsStyleType.Projection).Id;

        }   // End: CreateLineStyle

        /// <summary>
        /// A quick method to get rid of dups...
        /// </summary>
        public static void RemoveDuplicateFailureMessages()
        {
            Logger.LogDebug("ProjectTools.RemoveDuplicateFailureMessages");
            bool allDone = false;
            while (!allDone)
            {
                bool haveMoreDups = false;
                // The loop snapshots the list, removes at most one duplicate, then breaks and
                // rescans from the start. With n copies of a description, n-1 passes remove all
                // but one.
                foreach (var fmTmp in ExtApp.thisApp.sl.RevitFailureMessages.ToList())
                {
                    // Duplicates are judged by Description alone. Reference inequality keeps an
                    // item from matching itself.
                    List<FailureMessageModel> fmDupList = ExtApp.thisApp.sl.RevitFailureMessages.Where(fm=>!ReferenceEquals(fm, fmTmp) && fmTmp.Description == fm.Description).ToList();
                    if (fmDupList.Count > 0)
                    {
                        ExtApp.thisApp.sl.RevitFailureMessages.Remove(fmDupList[0]);
                        haveMoreDups = true;
                        break;
                    }
                }
                if (!haveMoreDups)
                    allDone = true;
            }
        }   // End: RemoveDuplicateFailureMessages

        /// <summary>
        /// Get the super component of the element, if there is one
        /// </summary>
        /// <param name="elem">The element to get the super component of</param>
        /// <returns>The super component element object, if there is one</returns>
        static public Element GetSuperComponent(Element elem)
        {
            Logger.LogDebug("ProjectTools.GetSuperComponent");
            Element retVal = null;

            // Only family instances can have a super component. Every other element returns null.
            if (elem is FamilyInstance)
            {
                FamilyInstance fi = elem as FamilyInstance;
                retVal = fi.SuperComponent;
            }

            return retVal;
        }   // End: GetSuperComponent

        /// <summary>
        /// Find the master set views and sheets, and the links holding master set data, to delete
        /// </summary>
        /// <param name="doc">The revit model to look for master set data in</param>
        /// <returns>A collection of element IDs to delete</returns>
        public static object DeleteMasterSetViews(Document doc, bool IsPreviewSolve)
        {
            var deletedElementIds = new List<ElementId>();
            Logger.LogDebug("ProjectTools.DeleteMasterSetViews");

            var viewSchema = SchemaProvider.MasterSetViewSchema();
            var masterSchema = SchemaProvider.MasterSetDataSchema();

            // Create a filter to find master set views and sheets using OR logic
            FilteredElementCollector viewsWithMasterDataCollector = new FilteredElementCollector(doc);
            List<ElementFilter> categoryFilters = new()
            {
                new ElementCategoryFilter(BuiltInCategory.OST_Views),
                new ElementCategoryFilter(BuiltInCategory.OST_SheetNames),
                new ElementCategoryFilter(BuiltInCategory.OST_Sheets)
            };
            viewsWithMasterDataCollector.WherePasses(new LogicalOrFilter(categoryFilters));

            // Filter views and sheets after schema retrieval
            var viewsWithMasterData = viewsWithMasterDataCollector
                .Select(elem => (View)elem)
                .Select(elem => new 
                {
                    elem,
                    elemDao = ElementDaoFactory.Create(elem)
                })
                .Select(iwr => new
                {   
                    iwr,
                    initialEntity = iwr.elemDao.GetEntity(viewSchema)
                })
                .Select(iws => new
                {
                    iws,
                    finalEntity = iws.initialEntity.IsValid() ? iws.initialEntity : iws.iwr.elemDao.GetEntity(SchemaProvider.MasterSetViewSchema())
                })
                .Where(a => a.finalEntity.IsValid())
                .Select(a => a.iws.iwr.elem)
                .ToList();

            // Add the views to our list
            foreach (var viewTmp in viewsWithMasterData)
            {
                deletedElementIds.Add(viewTmp.Id);
            }

            // Don't delete the data on preview stuff ONLY
            if (!IsPreviewSolve)
            {
                // Find all of the RevitLinkTypes and see if they have master set data in them
                FilteredElementCollector revitLinkCol = new FilteredElementCollector(doc);
                List<Element> revitLinks = revitLinkCol.OfClass(typeof(RevitLinkType)).ToList();
                foreach (Element rlTmp in revitLinks
                    .Select(elem => new 
                    {
                        elem,
                        elemDao = ElementDaoFactory.Create(elem)
                    })
                    .Where(ix => ix.elemDao.HasEntity(masterSchema))
                    .Select(a => a.elem))
                {
                    deletedElementIds.Add(rlTmp.Id);
                }
            }

            return deletedElementIds;
        }   // End: DeleteMasterSetViews

        #endregion  // "Revit model tools"

        #region "Revit API helpers"

        #region "Generic Helpers"

        /// <summary>
        /// Gets the local cache file that Revit cloud models use
        /// </summary>
        /// <param name="app">The Revit app to get the local cache file for</param>
        /// <returns>A full path + filename string to the Revit cloud model's cached files</returns>
        public static string GetLocalCacheFile(Autodesk.Revit.ApplicationServices.Application app)
        {
            Logger.LogDebug("ProjectTools.GetLocalCacheFile");
            string cacheModelFilePath = "";
            List<string> jrnBasicList = new List<string>();

            // The journal is still being written by the running session, so it is opened with
            // FileShare.ReadWrite. A stricter share mode would fail to open it.
            using (var journalFileStream = new System.IO.FileStream(app.RecordingJournalFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            {
                using (var journalStream = new System.IO.StreamReader(journalFileStream))
                {
                    for (string journalBuffer = journalStream.ReadLine(); journalBuffer is not null; journalBuffer = journalStream.ReadLine())
                    {
                        if (journalBuffer.Contains("Jrn.BasicFileInfo"))
                            jrnBasicList.Add(journalBuffer);
                    }
                }
            }
            if (jrnBasicList.Count > 0) // read most recent Jrn.BasicFileInfo line in journal
            {
                string lastSavePathKey = "Rvt.Attr.LastSavePath:";
                string lastSaveExt = ".rvt";
                // Only the last matching line counts, because it records the most recently opened
                // or saved model in this session's journal.
                string jrnBasicStr = jrnBasicList[jrnBasicList.Count - 1];
                // Keeps only the text after the last "Rvt.Attr.LastSavePath:" key. If the key is
                // absent, IndexOf returns -1, so the cut starts at index 21 (-1 + 22) instead of
                // throwing.
                jrnBasicStr = jrnBasicStr.Substring(jrnBasicStr.IndexOf(lastSavePathKey) + lastSavePathKey.Length);
                // Cuts through the first ".rvt" after the key, so any trailing attributes are
                // dropped. If ".rvt" is absent, IndexOf gives -1 and the length becomes 3 (-1 +
                // 4). A string shorter than that throws.
                cacheModelFilePath = jrnBasicStr.Substring(0, jrnBasicStr.IndexOf(lastSaveExt) + lastSaveExt.Length);
                cacheModelFilePath = cacheModelFilePath.Trim();
            }

            // An empty or stale path fails this check, so callers get "" rather than a path that
            // does not exist on disk.
            if (!System.IO.File.Exists(cacheModelFilePath))
                return "";

            return cacheModelFilePath;

        }   // End: GetLocalCacheFile

        /// <summary>
        /// Sets the local cache file for the given Revit Project File
        /// </summary>
        /// <param name="app">The Revit UI application object</param>
        /// <param name="rpf">The revit project file to set</param>
        /// <param name="sourceDoc">The source document</param>
        public static void SetCloudModelLocalCacheFilepath(UIApplication app, RevitProjectFile rpf, Document sourceDoc = null)
        {
            Logger.LogDebug("ProjectTools.SetCloudModelLocalCacheFilepath");
            string rpfPath = "";
            if (!rpf.IsCloudModel)
                return;

            try
            {
                // Create a handy ModelPath from a cloud region and GUID project + GUID model
                ModelPath cloudModelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(rpf.RevitProjectGuid), new Guid(rpf.RevitModelGuid));
                bool alreadyOpen = IsCloudModelOpen(app, rpf);
                OpenFromCloudCallback dialogAndContinue = new OpenFromCloudCallback();

                Document doc = app.Application.OpenDocumentFile(cloudModelPath, new OpenOptions(), dialogAndContinue);
                // Non-workshared cloud models are saved with SaveCloudModel. Workshared ones use
                // Save, and only when the file is not read-only.
                if (!doc.IsWorkshared)
                {
                    doc.SaveCloudModel();
                }
                else
                {
                    if (!doc.IsReadOnlyFile)
                        doc.Save();
                }

                // The journal line that names the cache file appears only after the save above.
                // That is why the save comes first.
                rpfPath = GetLocalCacheFile(app.Application);

                // A second save and journal read are tried once when the first read finds no
                // existing cache file. The result may still be "".
                if (string.IsNullOrEmpty(rpfPath))
                {
                    if (!doc.IsWorkshared)
                    {
                        doc.SaveCloudModel();
                    }
                    else
                    {
                        if (!doc.IsReadOnlyFile)
                            doc.Save();
                    }
                    rpfPath = GetLocalCacheFile(app.Application);
                }

                // The model is closed afterwards only if this method opened it and a source
                // document was given. A model the user already had open is left as it is.
                if (!alreadyOpen)
                {
                    if (sourceDoc is object)
                        SolveTools.CloseCurrentDocument(app, sourceDoc, doc, false);
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return;
            }

            // This is reached only when no exception was thrown, so a failed open or save leaves
            // SourceFilePath unchanged.
            rpf.SourceFilePath = rpfPath;
        }   // End: SetCloudModelLocalCacheFilepath

        /// <summary>
        /// Function to check whether the desired cloud model is open in the active UIDocument
        /// </summary>
        /// <param name="app">The Revit UI Application</param>
        /// <param name="rpf">The revit project file of the cloud model to be opened</param>
        /// <returns>True if the cloud model is open and found; otherwise false</returns>
        private static bool IsCloudModelOpen(UIApplication app, RevitProjectFile rpf)
        {
            Logger.LogDebug("ProjectTools.IsCloudModelOpen");
            foreach (Document docTmp in app.Application.Documents)
            {
                // Linked and read-only documents never count as open. Invalid objects are skipped
                // before their properties are read.
                if (docTmp.IsValidObject && !docTmp.IsLinked && !docTmp.IsReadOnlyFile)
                {
                    if (docTmp.IsModelInCloud)
                    {
                        // The comparison is case-sensitive, so the stored GUID strings must match
                        // Guid.ToString() formatting: lowercase and hyphenated.
                        if (string.Compare(rpf.RevitProjectGuid, docTmp.GetCloudModelPath().GetProjectGUID().ToString(), false) == 0)
                        {
                            if (string.Compare(rpf.RevitModelGuid, docTmp.GetCloudModelPath().GetModelGUID().ToString(), false) == 0)
                                return true;
                        }
                    }
                }
            }
            return false;
        }   // End: IsCloudModelOpen

        #endregion  // "Generic Helpers"

        #endregion  // "Revit API helpers"

    }
}
