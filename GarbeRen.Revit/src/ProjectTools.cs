/*
 * Static helpers for Revit add-in work: naming and opening models, deleting elements, running a
 * Dynamo graph, creating line styles, pruning the shared failure-message list, collecting marked
 * views and links, and finding a cloud model's local cache file. Most methods log a debug entry on
 * start and turn exceptions into logged warnings and a null, empty or failed result rather than
 * rethrowing. SetCloudModelLocalCacheFilepath depends on IsCloudModelOpen and GetLocalCacheFile:
 * it saves the cloud model so Revit's journal records the cache path, then reads that path back
 * from the journal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Dynamo.Applications;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using MessageBox = System.Windows.MessageBox;
using MessageBoxButton = System.Windows.MessageBoxButton;
using MessageBoxImage = System.Windows.MessageBoxImage;

namespace GarbeRen.Revit;

public static partial class ProjectTools
{
    /// <summary>
    /// Non-workshared documents, and workshared ones without a central path, return the title;
    /// otherwise the central file name without its extension is returned, so "Tower_Central.rvt"
    /// gives "Tower_Central".
    /// </summary>
    public static string GetRevitModelName(Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetRevitModelName)}");
        if (!doc.IsWorkshared)
            return doc.Title;
        var centralPath = doc.GetWorksharingCentralModelPath();
        if (centralPath is null)
            return doc.Title;

        var userVisiblePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(centralPath);
        var fileName = Path.GetFileNameWithoutExtension(userVisiblePath);
        return fileName;
    }

    /// <summary>
    /// Opens the file and makes it the active document, returning null on any failure; the message
    /// box appears only when showMessage is true.
    /// </summary>
    public static Document? SafelyOpenDocument(UIApplication uiApp, string documentPath, bool showMessage = false)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(SafelyOpenDocument)}");
        Document document;
        try
        {
            document = uiApp.OpenAndActivateDocument(documentPath).Document;
        }
        catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            if (showMessage)
                MessageBox.Show($@"The document file was not found: {documentPath}", "GarbeRen",
                    MessageBoxButton.OK, MessageBoxImage.Exclamation);

            document = null;
        }
        catch (FileArgumentNotFoundException ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            if (showMessage)
                MessageBox.Show($@"Invalid file path specified: {documentPath}", "GarbeRen",
                    MessageBoxButton.OK, MessageBoxImage.Exclamation);

            document = null;
        }
        catch (FileAccessException ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            if (showMessage)
                MessageBox.Show($@"Cannot access the document file. It may be open in another instance or you may not have permissions: {documentPath}",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);

            document = null;
        }
        catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            if (showMessage)
                MessageBox.Show($@"Cannot open the document due to an invalid operation: {projError.Message}",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);

            document = null;
        }
        catch (Exception ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            if (showMessage)
                MessageBox.Show($@"An unexpected error occurred while opening the document: {projError.Message}",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);

            document = null;
        }

        return document;
    }

    /// <summary>
    /// Safely deletes elements from a Revit document.
    /// Logs warnings when exceptions are encountered.
    /// </summary>
    /// <param name="doc">The document containing the elements.</param>
    /// <param name="elements">Elements to delete.</param>
    public static void SafeDeleteElements(Document doc, params Element[] elements)
    {
        if (elements == null || doc == null)
            return;

        foreach (var element in elements)
        {
            var elementId = element.Id;
            if (elementId == null || elementId == ElementId.InvalidElementId)
                continue;

            // Each deletion has its own try, so a failed delete is logged and the loop goes on to
            // the next element; Revit's Delete needs an open transaction, and without one the
            // exception is logged here.
            try
            {
                doc.Delete(elementId);
            }
            catch (Exception ex)
            {
                var projError = ex;
                Logger.LogWarning(projError);
            }
        }
    }

    public static Result ExecuteDynamo(UIApplication uiapp, string path)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(ExecuteDynamo)}");
        try
        {
            // A missing file returns Failed without logging anything.
            if (!File.Exists(path)) return Result.Failed;

            // The journal data built from the graph path is passed to the Dynamo command so that
            // Dynamo starts from this application.
            var jd = BackwardCompatibleFactory.GetJournalData(path);

            var commandData = new DynamoRevitCommandData();
            commandData.Application = uiapp;
            commandData.JournalData = jd;

            var dynRev = new DynamoRevit();
            dynRev.ExecuteCommand(commandData);

            // The static RevitDynamoModel is used only after ExecuteCommand has run; the graph is
            // opened and then run at once with ForceRun.
            DynamoRevit.RevitDynamoModel.OpenFileFromPath(path, true);
            DynamoRevit.RevitDynamoModel.ForceRun();
        }
        catch (Exception ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            return Result.Failed;
        }

        return Result.Succeeded;
    }

    public static ElementId CreateLineStyle(Document doc, string _name, int _weight = 2, Color _color = null,
        string _pattern = "")
    {
        // Returns the id of an existing style with the same name, case-insensitive because both
        // names are lower-cased, so "Hidden" matches an existing "hidden"; otherwise a new
        // subcategory of Lines is created.
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(CreateLineStyle)}");
        // Get all the line styles
        var linestyles = GetLineStyles(doc);

        // See if the line style already exists and return it
        foreach (var linestyleTmp in linestyles)
            if (string.Compare(linestyleTmp.Name.ToLower(), _name.ToLower(), false) == 0)
                return linestyleTmp.Id;

        if (_color == null)
            _color = new Color(0, 0, 0); // default is black

        // Otherwise, create it
        Category newLineStyleCategory = null;
        try
        {
            // The pattern is looked up by exact name; when no pattern element matches, the new
            // style keeps its default pattern.
            var lpeColl = new FilteredElementCollector(doc).OfClass(typeof(LinePatternElement));
            var lpes = lpeColl.Select(lpeTmp => (LinePatternElement)lpeTmp)
                .Where(a => a.Name == _pattern)
                .ToList();
            
            LinePatternElement lpe = null;
            if (lpes.Count > 0) 
                lpe = lpes[0];
            
            var categories = doc.Settings.Categories;
            var parentCategory = categories[BuiltInCategory.OST_Lines];
            using (var trans = new Transaction(doc, "Create Line Style"))
            {
                trans.Start();
                // If NewSubcategory throws (for example on a name that is already in use), the
                // outer catch logs it and newLineStyleCategory stays null.
                newLineStyleCategory = categories.NewSubcategory(parentCategory, _name);
                doc.Regenerate();
                // Weight, colour and pattern each have their own try, so one rejected setting is
                // logged and the rest are still applied before the commit.
                try
                {
                    newLineStyleCategory
                        .SetLineWeight(_weight, GraphicsStyleType.Projection);
                }
                catch (Exception ex)
                {
                    var projError = ex;
                    Logger.LogWarning(projError);
                }

                try
                {
                    newLineStyleCategory.LineColor = _color;
                }
                catch (Exception ex)
                {
                    var projError = ex;
                    Logger.LogWarning(projError);
                }

                try
                {
                    if (lpe != null) 
                        newLineStyleCategory.SetLinePatternId(lpe.Id, GraphicsStyleType.Projection);
                }
                catch (Exception ex)
                {
                    var projError = ex;
                    Logger.LogWarning(projError);
                }

                trans.Commit();
            }
        }
        catch (Exception ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
        }

        // Null when creation failed, so the caller saves no setting and the next run tries again.
        if (newLineStyleCategory is null)
            return null;

        // The id returned is that of the projection graphics style, not the category's own id.
        return newLineStyleCategory.GetGraphicsStyle(GraphicsStyleType.Projection).Id;
    }

    /// <summary>
    /// Works on the shared RevitFailureMessages list in place.
    /// </summary>
    public static void RemoveDuplicateFailureMessages()
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(RemoveDuplicateFailureMessages)}");
        var isComplete = false;
        while (!isComplete)
        {
            var wasAnyRemoved = false;
            // Scans a snapshot so the live list can be changed; on the first message with more
            // than one match, one match is removed and the scan starts over, so three equal
            // messages take two removing passes and a final pass that removes nothing.
            foreach (var fmmTmp2 in ExtApp.thisApp.sl.RevitFailureMessages.ToList())
            {
                var fmmTmp1 = fmmTmp2;
                var dups = ExtApp.thisApp.sl.RevitFailureMessages
                    .Where(a => FailureMessageModel.CompareEachOther(a, fmmTmp1)).ToList();

                if (dups.Count > 1)
                {
                    ExtApp.thisApp.sl.RevitFailureMessages.Remove(dups[0]);
                    wasAnyRemoved = true;
                    break;
                }
            }

            if (!wasAnyRemoved)
                isComplete = true;
        }
    }

    /// <summary>
    /// Returns null for elements that are not family instances and for instances with no parent
    /// component.
    /// </summary>
    public static Element GetSuperComponent(Element elem)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSuperComponent)}");
        Element super = null;
        if (elem is FamilyInstance fmsub)
            super = fmsub.SuperComponent;
        return super;
    }

    /// <summary>
    /// Finds views, schedules and sheets that carry a master-set view entity, plus Revit link types
    /// that carry a master-set data entity when IsPreviewSolve is false, and returns their ids as
    /// an ICollection&lt;ElementId&gt; typed as object; nothing is deleted here.
    /// </summary>
    public static object DeleteMasterSetViews(Document doc, bool IsPreviewSolve)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(DeleteMasterSetViews)}");
        var viewSchema = SchemaProvider.MasterSetViewSchema();
        var dataSchema = SchemaProvider.MasterSetDataSchema();

        var collector = new FilteredElementCollector(doc);
        var filterList = new List<ElementFilter>
        {
            new ElementCategoryFilter(BuiltInCategory.OST_Views),
            new ElementCategoryFilter(BuiltInCategory.OST_Schedules),
            new ElementCategoryFilter(BuiltInCategory.OST_Sheets)
        };
        collector.WherePasses(new LogicalOrFilter(filterList));

        // The cast to View works for all three categories, because schedules and sheets are View
        // subclasses.
        var viewsToDelete = collector
            .Select(elem => (View)elem)
            .Select(elem => new
            {
                elem,
                elemDao = ElementDaoFactory.Create(elem)
            })
            .Select(iwr => new
            {
                iwr,
                initialEntity = iwr.elem.GetEntity(viewSchema)
            })
            .Select(a => new
            {
                iws = a,
                finalEntity = !a.initialEntity.IsValid()
                    ? a.iwr.elemDao.GetEntity(SchemaProvider.MasterSetViewSchema())
                    : a.initialEntity
            })
            .Where(a => a.finalEntity.IsValid())
            .Select(a => a.iws.iwr.elem)
            .ToList();

        ICollection<ElementId> idsToDelete = new List<ElementId>();
        foreach (var elem in viewsToDelete) idsToDelete.Add(elem.Id);

        if (!IsPreviewSolve)
        {
            var rltCollector = new FilteredElementCollector(doc);
            var revitLinks = rltCollector
                .OfClass(typeof(RevitLinkType))
                .ToList()
                .Select(elem => new
                {
                    elem,
                    elemDao = ElementDaoFactory.Create(elem)
                })
                .Where(a => (!a.elem.GetEntity(dataSchema).IsValid()
                    ? a.elemDao.GetEntity(dataSchema)
                    : a.elem.GetEntity(dataSchema)).IsValid())
                .Select(a => a.elem);

            foreach (var elem in revitLinks)
                idsToDelete.Add(elem.Id);
        }

        return idsToDelete;
    }

    public static string GetLocalCacheFile(Autodesk.Revit.ApplicationServices.Application app)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetLocalCacheFile)}");
        var filepath = "";
        var journalList = new List<string>();
        // FileShare.ReadWrite allows reading the journal while Revit still has it open for
        // writing.
        using (var fileStream = new FileStream(app.RecordingJournalFilename, FileMode.Open, FileAccess.Read,
                   FileShare.ReadWrite))
        using (var streamReader = new StreamReader(fileStream))
        {
            var line = streamReader.ReadLine();
            while (line != null)
            {
                // Only the BasicFileInfo entries are kept; the last one is taken as the latest
                // save.
                if (line.Contains("Jrn.BasicFileInfo"))
                    journalList.Add(line);

                line = streamReader.ReadLine();
            }
        }

        // search for latest local loc
        if (journalList.Count > 0)
        {
            // Takes the text after the LastSavePath marker up to and including the first ".rvt",
            // then trims it, so "Rvt.Attr.LastSavePath: C:\Cache\Model.rvt, ..." gives
            // "C:\Cache\Model.rvt".
            var jnls = @"Rvt.Attr.LastSavePath:";
            var jnle = @".rvt";
            var line = journalList[journalList.Count - 1];
            line = line.Substring(line.IndexOf(jnls) + jnls.Length);
            filepath = line.Substring(0, line.IndexOf(jnle) + jnle.Length);
            filepath = filepath.Trim();
        }

        // Returns an empty string when no entry was found or the parsed path does not exist on
        // disk.
        return !File.Exists(filepath) ? "" : filepath;
    }

    /// <summary>
    /// Non-cloud projects return at once, leaving SourceFilePath unchanged; any exception,
    /// including Guid.Parse failing on a malformed GUID string, is logged and also leaves it
    /// unchanged.
    /// </summary>
    public static void SetCloudModelLocalCacheFilepath(UIApplication app, RevitProjectFile rpf,
        Document sourceDoc = null)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(SetCloudModelLocalCacheFilepath)}");
        var filepath = "";
        if (!rpf.IsCloudModel) return;
        try
        {
            // The cloud path always uses the US region.
            var modelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS,
                Guid.Parse(rpf.RevitProjectGuid),
                Guid.Parse(rpf.RevitModelGuid));
            // Checked before opening, since opening the model adds it to the open documents; the
            // result decides whether the model is closed again at the end.
            var docOpen = IsCloudModelOpen(app, rpf);
            var callback = new OpenFromCloudCallback();
            var doc = app.Application.OpenDocumentFile(modelPath, new OpenOptions(), callback);
            // Saving makes Revit write a BasicFileInfo entry to the journal; a read-only
            // workshared model is not saved.
            if (!doc.IsWorkshared)
                doc.SaveCloudModel();
            else if (!doc.IsReadOnlyFile)
                doc.Save();

            filepath = GetLocalCacheFile(app.Application);
            // If no cache path was found, the model is saved once more and the journal is read
            // again; if that also fails, SourceFilePath is set to an empty string.
            if (string.IsNullOrEmpty(filepath))
            {
                if (!doc.IsWorkshared)
                    doc.SaveCloudModel();
                else if (!doc.IsReadOnlyFile)
                    doc.Save();

                filepath = GetLocalCacheFile(app.Application);
            }

            // Closes the model only when this call opened it and a source document was supplied.
            if (!docOpen && sourceDoc is not null)
                SolveTools.CloseCurrentDocument(app, sourceDoc, doc, false);
        }
        catch (Exception ex)
        {
            var projError = ex;
            Logger.LogWarning(projError);
            return;
        }

        rpf.SourceFilePath = filepath;
    }

    private static bool IsCloudModelOpen(UIApplication app, RevitProjectFile rpf)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(IsCloudModelOpen)}");
        // Skips invalid, linked, read-only and non-cloud documents.
        foreach (Document docTmp in app.Application.Documents)
        {
            if (!docTmp.IsValidObject || docTmp.IsLinked || docTmp.IsReadOnlyFile)
                continue;
            if (!docTmp.IsModelInCloud)
                continue;
            // The comparison is ordinal and case-sensitive against Guid.ToString, so a stored GUID
            // matches only in its lowercase, hyphenated form.
            if (!string.Compare(rpf.RevitProjectGuid, docTmp.GetCloudModelPath().GetProjectGUID().ToString(), false)
                    .Equals(0))
                continue;
            if (!string.Compare(rpf.RevitModelGuid, docTmp.GetCloudModelPath().GetModelGUID().ToString(), false)
                    .Equals(0))
                continue;
            return true;
        }

        return false;
    }
}
