/*
 * Solved Revit model files queued in APSTools.CloudModelUploadList are opened, saved as cloud
 * models into a target folder and have their relative links pointed at cloud links. The first
 * upload routine can then run a partial solve, DWG export, publishing and FBX/IFC exports on each
 * model. Both upload loops peek an item, process it and dequeue it even after a failure. They
 * switch link handling on with ManageAllLinksOfOpeningDocuments before the loop and off after it,
 * and share ExtApp.thisApp state (progress window, IgnoreWarnings, the SolveLog in sl). The
 * remaining helpers handle workshared models: synchronizing, relinquishing, saving open documents
 * that match selected project files, and opening a model with a detach-and-retry fallback.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Utilities;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
  public sealed partial class SolveTools
  {
    public static void UploadAsCloudModelForSolvedModelOnly(
      string hubId,
      string projectId,
      string startingFolderId,
      UIApplication app,
      Document sourceDoc,
      bool showProgress = false,
      bool closeSolvedModel = true,
      List<string> listOfPublishedFiles = null)
    {
      // Together with flag1 this picks how a failed item is reported. Without a progress window
      // the failure is written to the project's solve history. With one, the file is collected and
      // listed in a single message box after the loop.
      bool checkIfAlsoShowingMessageBox = true;
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (UploadAsCloudModelForSolvedModelOnly)));
      // Link handling is turned on for the whole loop and turned off again after it, once the
      // queue is empty.
      SolveTools.ManageAllLinksOfOpeningDocuments(app, true);
      ExtApp.thisApp.IgnoreWarnings = true;
      SolveMultipleProjectsProgress solveProgress = ExtApp.thisApp.SolveMultipleProjectsProgress;
      bool flag1 = showProgress;
      List<FileInfo> fileInfoList = new List<FileInfo>();
      if (showProgress)
      {
        // Any progress window already open is closed before a new one is created. The new one is
        // sized to the current queue count.
        if (solveProgress != null)
          solveProgress.Close();
        ExtApp.thisApp.ShowUploadingProgress(app, APSTools.CloudModelUploadList.Count);
        // The progress object is read again because ShowUploadingProgress replaces the one
        // captured above.
        solveProgress = ExtApp.thisApp.SolveMultipleProjectsProgress;
        solveProgress.Message = "Uploading Revit Cloud Models";
      }
      while (APSTools.CloudModelUploadList.Any<SolveRevitItem>())
      {
        SolveRevitItem solveRevitItem = (SolveRevitItem) null;
        try
        {
          // Peek leaves the item in the queue, so a failure inside the try still reaches the
          // Dequeue below and the loop moves on to the next item.
          solveRevitItem = APSTools.CloudModelUploadList.Peek();
          FileInfo solveRevitFile = solveRevitItem.SolveRevitFile;
          // The target folder is resolved per file. An empty result throws here, and the catch
          // below records it as a failed upload for this item only.
          string targetFolderId = APSTools.GetTargetSolvedFolderId(solveRevitFile, hubId, projectId, startingFolderId, SearchOption.TopDirectoryOnly);
          if (string.IsNullOrEmpty(targetFolderId))
            throw new System.ArgumentNullException("folderId", "The folderId cannot be null or empty.");
          // The returned document is the now-cloud model, still open and active. It is used by
          // every later step and closed at the end only if closeSolvedModel is true.
          Document fDoc = SolveTools.SaveAsCloudModel(solveRevitFile, hubId, projectId, targetFolderId, app);
          // When the item skips the partial solve, all post-processing is skipped as well: DWG,
          // publishing, FBX and IFC. The model is still uploaded and may still be closed.
          if (!solveRevitItem.SkipSolvingCloudModelPartial)
          {
            Document sourceDoc1 = (Document) null;
            // The source document is handed to the partial solve only for SolveLot requests; every
            // other request solves with null.
            if (solveRevitItem.Request == SolveRequest.SolveLot)
              sourceDoc1 = sourceDoc;
            SolveTools.SolveCloudProjectPartial(fDoc, solveRevitItem.lspecfile, solveRevitItem.Mirror, solveRevitItem.CollectDetails, sourceDoc1);
            SolveTools.ExportDWG(solveRevitItem.lspecfile, fDoc, solveRevitItem.Mirror, solveRevitItem.OptSet, solveRevitItem.ExportViews, solveRevitItem.ProjectFile, solveRevitItem.SolveNonRevitFile);
            if (solveRevitItem.Request == SolveRequest.SolveLot)
            {
              Logger.LogTrace("Starting to publish with uploading cloud model", new Dictionary<string, string>()
              {
                {
                  "OutputLocation",
                  solveRevitItem.OutputLocation
                },
                {
                  "OutputName",
                  solveRevitItem.OutputName
                },
                {
                  "PublishDWF",
                  Conversions.ToString(solveRevitItem.PublishDWF)
                },
                {
                  "PublishDWFx",
                  Conversions.ToString(solveRevitItem.PublishDWFx)
                },
                {
                  "PublishPDF",
                  Conversions.ToString(solveRevitItem.PublishPDF)
                }
              });
              // Output goes to the item's own OutputLocation rather than the solved project
              // directory. Paths of published files are appended to the caller's
              // listOfPublishedFiles.
              SolveTools.PublishFormat_DWF_DWFx_PDF(
                solveRevitItem.OutputLocation,
                solveRevitItem.OutputName,
                solveRevitItem.OptSels,
                sourceDoc,
                fDoc,
                solveRevitItem.ProjectFile,
                solveRevitItem.PublishDWF,
                solveRevitItem.PublishDWFx,
                solveRevitItem.PublishPDF,
                outputFilesInSolvedProjectDirectory: false,
                listOfWarningMessages: null,
                justCalculateList: false,
                listOfPublishedFiles: listOfPublishedFiles,
                progress: (SolveMultipleProjectsProgress) null);
              Logger.LogTrace("Finish publishing with uploading cloud model");
            }
            if (solveRevitItem.ExportFBX)
              SolveTools.ExportFBXViews(fDoc, solveRevitItem.SolveNonRevitFile);
            if (solveRevitItem.ExportIFC)
              SolveTools.ExportIFCViews(fDoc, solveRevitItem.SolveNonRevitFile);
          }
          // With closeSolvedModel false the uploaded model stays open, and the next item is opened
          // alongside it.
          if (closeSolvedModel)
            SolveTools.CloseCurrentDocument(app, sourceDoc, fDoc, false);
        }
        catch (Exception ex)
        {
          // The VB runtime error state is set on entry to the handler and cleared before leaving
          // it, matching the other handlers in this class.
          ProjectData.SetProjectError(ex);
          Exception exception = ex;
          if (!flag1)
          {
            // A fresh SolveLog replaces the shared one for this item. Its failure messages are
            // written to SolveHistory.xml in the item's project directory.
            ExtApp.thisApp.sl = new SolveLog(solveRevitItem.Request);
            SolveLog sl = ExtApp.thisApp.sl;
            sl.Failed = true;
            sl.ProjectFileName = Path.GetFileNameWithoutExtension(solveRevitItem.SolveRevitFile.FullName);
            sl.SolvedFilePath = solveRevitItem.SolveRevitFile.FullName;
            sl.User = Environment.UserName;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace, "Error uploading solved project: " + exception.Message));
            // APSTools keeps its own last error text. It is added as a second message only when
            // non-empty.
            if (!string.IsNullOrEmpty(APSTools.GetErrorMessage()))
              ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred while uploading the cloud model.", "Error uploading solved project: " + APSTools.GetErrorMessage()));
            sl.UpdateSolveHistory(solveRevitItem.ProjectDir.FullName + "\\SolveHistory.xml");
          }
          else if (flag1 == checkIfAlsoShowingMessageBox)
          {
            fileInfoList.Add(solveRevitItem.SolveRevitFile);
          }
          Logger.LogWarning(exception);
          ProjectData.ClearProjectError();
        }
        // Dequeue runs after both success and caught failure, so each item is removed exactly once
        // and the loop ends when the queue is empty.
        APSTools.CloudModelUploadList.Dequeue();
        if (showProgress)
        {
          solveProgress.ElapsedTime = DateAndTime.Now.Subtract(solveProgress.StartTime);
          // The progress counter is incremented with overflow checking and then the window is
          // woken to redraw.
          solveProgress.CurrentValue = checked (solveProgress.CurrentValue + 1);
          solveProgress.WakeUp();
        }
      }
      if (showProgress)
        solveProgress.IsSolving = false;
      // Warning suppression and link handling set at the start are undone here.
      ExtApp.thisApp.IgnoreWarnings = false;
      SolveTools.ManageAllLinksOfOpeningDocuments(app, false);
      // The message box appears only in progress-window mode and only if at least one file failed.
      if (flag1 && Enumerable.Any<FileInfo>((IEnumerable<FileInfo>) fileInfoList))
      {
        StringBuilder exceptionMessageThatToBeDisplayed = new StringBuilder();
        exceptionMessageThatToBeDisplayed.AppendLine("The following projects have failed to upload:");
        fileInfoList.ForEach(file => exceptionMessageThatToBeDisplayed.AppendLine(file.FullName));
        MessageBox.Show(exceptionMessageThatToBeDisplayed.ToString(), "An error occurred while uploading the cloud model", MessageBoxButton.OK, MessageBoxImage.Exclamation);
      }
    }

    internal static Document SaveAsCloudModel(
      FileInfo file,
      string hubId,
      string projectId,
      string folderId,
      UIApplication app)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (SaveAsCloudModel)));
      // Hub and project ids are converted to Guids after stripping a leading "b." prefix. The Guid
      // constructor throws FormatException if the remainder is not a GUID string.
      Guid guid1 = new Guid(SolveTools.GetHubProjectIdForRevitAPI(hubId));
      Guid guid2 = new Guid(SolveTools.GetHubProjectIdForRevitAPI(projectId));
      // The cloud model name is derived from the local file name without extension, made unique
      // within the target folder by APSTools.
      string modelName = APSTools.GetUniqueCloudModelName(projectId, folderId, Path.GetFileNameWithoutExtension(file.FullName));
      Document document1 = app.OpenAndActivateDocument(file.FullName).Document;
      FilteredElementCollector elementCollector = new FilteredElementCollector(document1);
      elementCollector.OfClass(typeof (RevitLinkType));
      FilteredElementCollector source1 = elementCollector;
      // Only top-level link types that reference an external file through a relative path are
      // kept. They are collected before the save, so the list reflects the links as stored in the
      // local file.
      List<RevitLinkType> existingLinks = EnumerableExtensions.ToList<RevitLinkType>(((IEnumerable<Element>) source1)
        .Select<Element, RevitLinkType>(rlt => (RevitLinkType) rlt)
        .Where<RevitLinkType>(rlt => rlt.IsExternalFileReference() && !rlt.IsNestedLink)
        .Select(rlt => new { rlt = rlt, efr = rlt.GetExternalFileReference() })
        .Where(a => a.efr.PathType == PathType.Relative)
        .Select(a => a.rlt));
      document1.SaveAsCloudModel(guid1, guid2, folderId, modelName);
      // The links gathered before the save are redirected to cloud links after the document has
      // become a cloud model. The open document is returned and the caller must close it.
      RedirectLocalRelativeLinkToCloudLink(document1, existingLinks);
      return document1;
    }

    /// <summary>
    /// The same queue loop as the upload above, without solving or exporting. Hub and project come
    /// from the lspecfile settings instead of parameters, and every document is closed after
    /// upload.
    /// </summary>
    private static void ExportCloudModelToSpecificFolder(
      string lspecfile,
      UIApplication app,
      Document sourceDoc,
      string targetFolderId,
      bool modifyRevitProjectFiles = false)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (ExportCloudModelToSpecificFolder)));
      SolveTools.ManageAllLinksOfOpeningDocuments(app, true);
      string autodeskDocsSelHubSettings = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
      string selProjectSettings = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
      while (APSTools.CloudModelUploadList.Any<SolveRevitItem>())
      {
        SolveRevitItem solveRevitItem = (SolveRevitItem) null;
        try
        {
          solveRevitItem = APSTools.CloudModelUploadList.Peek();
          FileInfo solveRevitFile = solveRevitItem.SolveRevitFile;
          Document document1 = SolveTools.SaveAsCloudModel(solveRevitFile, autodeskDocsSelHubSettings, selProjectSettings, targetFolderId, app);
          if (modifyRevitProjectFiles)
          {
            // The settings entry is matched by solved file name, case-insensitively. With no match
            // nothing is written back, but the upload still counts as done.
            List<RevitProjectFile> revitProjectFiles = GarbeRenXml.GetRevitProjectFiles(lspecfile);
            RevitProjectFile revitProjectFile = Enumerable.FirstOrDefault<RevitProjectFile>(Enumerable.Where<RevitProjectFile>((IEnumerable<RevitProjectFile>) revitProjectFiles, rpf => string.Equals(rpf.SolvedFileName, solveRevitFile.Name, StringComparison.OrdinalIgnoreCase)));
            if (revitProjectFile != null)
            {
              // A copy of the entry is built with the cloud project id, folder id, project GUID
              // and model GUID filled in. It is written back under the original entry's GUID, so
              // the existing record is replaced rather than a new one added.
              RevitProjectFile theRevitProjectFile = new RevitProjectFile(revitProjectFile.SolveOrder, revitProjectFile.FileName, revitProjectFile.SolvedFileName, revitProjectFile.Rule, revitProjectFile.DontMirror, revitProjectFile.GUID, document1.GetProjectId(), document1.GetCloudFolderId(false), document1.GetCloudModelPath().GetProjectGUID().ToString(), document1.GetCloudModelPath().GetModelGUID().ToString());
              SettingTools.EditProjectFile(lspecfile, theRevitProjectFile, revitProjectFile.GUID);
            }
          }
          SolveTools.CloseCurrentDocument(app, sourceDoc, document1, false);
        }
        catch (Exception ex)
        {
          ProjectData.SetProjectError(ex);
          Exception exception = ex;
          // Failures here always go to the solve history; this routine has no message-box mode.
          ExtApp.thisApp.sl = new SolveLog(solveRevitItem.Request);
          SolveLog sl = ExtApp.thisApp.sl;
          sl.Failed = true;
          sl.ProjectFileName = Path.GetFileNameWithoutExtension(solveRevitItem.SolveRevitFile.FullName);
          sl.SolvedFilePath = solveRevitItem.SolveRevitFile.FullName;
          sl.User = Environment.UserName;
          ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace, "Error uploading solved project: " + exception.Message));
          if (!string.IsNullOrEmpty(APSTools.GetErrorMessage()))
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred while uploading the cloud model.", "Error uploading solved project: " + APSTools.GetErrorMessage()));
          sl.UpdateSolveHistory(solveRevitItem.ProjectDir.FullName + "\\SolveHistory.xml");
          Logger.LogWarning(exception);
          ProjectData.ClearProjectError();
        }
        APSTools.CloudModelUploadList.Dequeue();
      }
      SolveTools.ManageAllLinksOfOpeningDocuments(app, false);
    }

    /// <summary>
    /// Strips a leading "b." so APS hub and project ids can be parsed as Guids. For example
    /// "b.1f2e..." becomes "1f2e...", while an id without the prefix is returned unchanged. The
    /// input must not be null.
    /// </summary>
    private static string GetHubProjectIdForRevitAPI(string inputString)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (GetHubProjectIdForRevitAPI)));
      return inputString.StartsWith("b.") ? inputString.Substring(2) : inputString;
    }

    /// <summary>
    /// Exports one FBX per 3D view flagged ExportFBX, into the solve file's directory. The name is
    /// the solve file's base name plus "." plus the view name; for example "Lot12.rvt" and view
    /// "Front" give "Lot12.Front". An exception stops the remaining views and is added to the
    /// shared SolveLog, which must already exist.
    /// </summary>
    public static void ExportFBXViews(Document doc, FileInfo fiSolveFile)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (ExportFBXViews)));
      try
      {
        FBXExportOptions fbxExportOptions = new FBXExportOptions();
        foreach (GarbeRen.Revit.Models.ViewModel viewModel in SettingTools.GetExport3DViews(doc))
        {
          if (viewModel.ExportFBX)
          {
            // Each view gets its own ViewSet, so each export call writes exactly one view.
            ViewSet viewSet = new ViewSet();
            viewSet.Insert(viewModel.View);
            doc.Export(fiSolveFile.DirectoryName, Path.GetFileNameWithoutExtension(fiSolveFile.FullName) + "." + viewModel.View.Name, viewSet, fbxExportOptions);
          }
        }
      }
      catch (Exception ex)
      {
        ProjectData.SetProjectError(ex);
        Exception exception = ex;
        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace, "Error exporting FBX : " + exception.Message));
        Logger.LogError("ExportFBXViews", exception);
        ProjectData.ClearProjectError();
      }
    }

    public static void ExportIFCViews(Document doc, FileInfo fiSolveFile)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (ExportIFCViews)));
      try
      {
        // The transaction is started but not committed. Disposing it at the end of the using block
        // rolls back any model changes made during the IFC exports.
        using (Transaction transaction = new Transaction(doc, "Export IFC"))
        {
          transaction.Start();
          IFCExportOptions ifcExportOptions = new IFCExportOptions()
          {
            FileVersion = IFCVersion.IFC2x2,
            SpaceBoundaryLevel = 1,
            WallAndColumnSplitting = true
          };
          ifcExportOptions.AddOption("ExportVisibleElementsInView", "True");
          ifcExportOptions.AddOption("ExportInternalRevitPropertySets", "True");
          ifcExportOptions.AddOption("ExportIFCCommonPropertySets", "True");
          ifcExportOptions.AddOption("TessellationLevelOfDetail", "0.5");
          ifcExportOptions.AddOption("UseActiveViewGeometry", "True");
          ifcExportOptions.AddOption("UseFamilyAndTypeNameForReference", "True");
          foreach (GarbeRen.Revit.Models.ViewModel viewModel in SettingTools.GetExport3DViews(doc))
          {
            if (viewModel.ExportIFC)
            {
              // FilterViewId is reset for each flagged view so every export covers only that view.
              // Files are named the same way as the FBX exports.
              ifcExportOptions.FilterViewId = viewModel.View.Id;
              doc.Export(fiSolveFile.DirectoryName, Path.GetFileNameWithoutExtension(fiSolveFile.FullName) + "." + viewModel.View.Name, ifcExportOptions);
            }
          }
        }
      }
      catch (Exception ex)
      {
        ProjectData.SetProjectError(ex);
        Exception exception = ex;
        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace, "Error exporting IFC : " + exception.Message));
        Logger.LogError("ExportIFCViews", exception);
        ProjectData.ClearProjectError();
      }
    }

    /// <summary>
    /// Does nothing for non-workshared documents, so it is safe to call on any document. A failed
    /// synchronize is logged and swallowed, and the caller carries on.
    /// </summary>
    public static void SynchronizeWithCentral(Document doc)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (SynchronizeWithCentral)));
      if (!doc.IsWorkshared)
        return;
      TransactWithCentralOptions transactOptions = new TransactWithCentralOptions();
      SynchronizeWithCentralOptions syncOptions = new SynchronizeWithCentralOptions();
      syncOptions.Comment = "Synchronized by 'GarbeRen' with user acceptance.";
      // Passing false means no ownership is relinquished by default during this synchronize.
      // Relinquishing is done separately by RelinquishAllWorksetsOfCurrentUser.
      RelinquishOptions relinquishOptions = new RelinquishOptions(false);
      syncOptions.SetRelinquishOptions(relinquishOptions);
      try
      {
        doc.SynchronizeWithCentral(transactOptions, syncOptions);
      }
      catch (Exception ex)
      {
        ProjectData.SetProjectError(ex);
        Exception exception = ex;
        Logger.LogWarning(exception);
        ProjectData.ClearProjectError();
      }
    }

    /// <summary>
    /// Relinquishes everything the current user holds in a workshared document. Unlike
    /// SynchronizeWithCentral, failures are not caught here and reach the caller.
    /// </summary>
    public static void RelinquishAllWorksetsOfCurrentUser(Document doc)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (RelinquishAllWorksetsOfCurrentUser)));
      if (!doc.IsWorkshared)
        return;
      TransactWithCentralOptions transactOptions = new TransactWithCentralOptions();
      RelinquishOptions relinquishOptions = new RelinquishOptions(true);
      WorksharingUtils.RelinquishOwnership(doc, relinquishOptions, transactOptions);
    }

    /// <summary>
    /// Saves each open, valid, non-linked, writable document that corresponds to one of the
    /// selected project files. A failure to save one document is logged and does not stop the
    /// others.
    /// </summary>
    public static void SaveAnyOpenDocumentsMatchingSelectedProjectFiles(
      Autodesk.Revit.ApplicationServices.Application app,
      List<RevitProjectFile> SelProjFiles,
      bool showWarning = false)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (SaveAnyOpenDocumentsMatchingSelectedProjectFiles)));
      IEnumerator enumerator = (IEnumerator) null;
      try
      {
        enumerator = app.Documents.GetEnumerator();
        while (enumerator.MoveNext())
        {
          Document document = (Document) enumerator.Current;
          if (document.IsValidObject && !document.IsLinked)
          {
            if (!document.IsReadOnlyFile)
            {
              string getFileNameOfDoc = document.PathName;
              // For workshared documents the central model's user-visible path is compared instead
              // of the local copy's path.
              if (document.IsWorkshared)
                getFileNameOfDoc = ModelPathUtils.ConvertModelPathToUserVisiblePath(document.GetWorksharingCentralModelPath());
              bool flag = false;
              IEnumerable<RevitProjectFile> source = Enumerable.Where<RevitProjectFile>((IEnumerable<RevitProjectFile>) SelProjFiles, rpf => string.Equals(rpf.FileName, getFileNameOfDoc, StringComparison.OrdinalIgnoreCase));
              // Cloud models are matched by document title against the project file name without
              // extension. This replaces the path match above rather than adding to it.
              if (document.IsModelInCloud)
                source = Enumerable.Where<RevitProjectFile>((IEnumerable<RevitProjectFile>) SelProjFiles, rpf => string.Equals(Path.GetFileNameWithoutExtension(rpf.FileName), document.Title, StringComparison.OrdinalIgnoreCase));
              if (Enumerable.Any<RevitProjectFile>(source))
                flag = true;
              if (flag)
              {
                try
                {
                  // A synchronize is tried first; it returns at once for non-workshared documents.
                  // A non-workshared cloud model then needs SaveCloudModel, and everything else
                  // uses Save.
                  SolveTools.SynchronizeWithCentral(document);
                  if (document.IsModelInCloud && !document.IsWorkshared)
                    document.SaveCloudModel();
                  else
                    document.Save();
                }
                catch (Exception ex)
                {
                  ProjectData.SetProjectError(ex);
                  Exception exception = ex;
                  if (showWarning)
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("saving the mode");
                  Logger.LogWarning(exception);
                  ProjectData.ClearProjectError();
                }
              }
            }
          }
        }
      }
      finally
      {
        // The collection enumerator is disposed when it supports disposal, even if iteration
        // throws.
        if (enumerator is IDisposable)
          (enumerator as IDisposable).Dispose();
      }
    }

    /// <summary>
    /// Opens the file detached with worksets preserved. A workshared model is then saved over its
    /// own path as a new central, while a non-workshared model from a cloud source is saved over
    /// its path plainly. The relinquish and synchronize calls return at once for non-workshared
    /// results.
    /// </summary>
    public static Document OpenAndDetachIfWorkshared(
      UIApplication app,
      string filePath,
      bool isSourceModelInCloud = false)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (OpenAndDetachIfWorkshared)));
      // System.IO.FileNotFoundException is thrown for a missing file, before Revit is asked to
      // open it.
      if (!File.Exists(filePath))
        throw new System.IO.FileNotFoundException(string.Format("File not found: {0}", (object) filePath), filePath);
      OpenOptions openOptions = new OpenOptions();
      openOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;
      ModelPath ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(filePath);
      Document document1 = app.OpenAndActivateDocument(ModelPath, openOptions, false).Document;
      SaveAsOptions options = new SaveAsOptions();
      options.OverwriteExistingFile = true;
      if (document1.IsWorkshared && document1.IsDetached)
      {
        WorksharingSaveAsOptions worksharingSaveAsOptions = new WorksharingSaveAsOptions();
        worksharingSaveAsOptions.SaveAsCentral = true;
        options.SetWorksharingOptions(worksharingSaveAsOptions);
        document1.SaveAs(ModelPath, options);
      }
      else if (isSourceModelInCloud)
        document1.SaveAs(ModelPath, options);
      RelinquishAllWorksetsOfCurrentUser(document1);
      SolveTools.SynchronizeWithCentral(document1);
      return document1;
    }

    /// <summary>
    /// Returns the opened UIDocument, or null when every attempt fails; no exception leaves this
    /// method.
    /// </summary>
    public static UIDocument SafelyOpenAndActivateSolveDocument(
      UIApplication app,
      string filePath,
      bool isSourceModelInCloud = false)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (SafelyOpenAndActivateSolveDocument)));
      UIDocument uiDocument = (UIDocument) null;
      try
      {
        uiDocument = app.OpenAndActivateDocument(filePath);
      }
      catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
      {
        ProjectData.SetProjectError((Exception) ex);
        Autodesk.Revit.Exceptions.InvalidOperationException exception = ex;
        Logger.LogWarning(string.Format("Revit local/central model conflict detected while opening '{0}'. Retrying with detach. Exception: {1}", (object) filePath, (object) ((Exception) exception).Message));
        try
        {
          Document document = SolveTools.OpenAndDetachIfWorkshared(app, filePath, isSourceModelInCloud);
          if (document != null && document.IsValidObject)
            uiDocument = app.ActiveUIDocument;
        }
        catch (Exception ex1)
        {
          ProjectData.SetProjectError(ex1);
          Exception exception1 = ex1;
          Logger.LogWarning(string.Format("Both open attempts failed for '{0}'. Original error: {1}. Retry error: {2}", (object) filePath, (object) ((Exception) exception).Message, (object) exception1.Message));
          Logger.LogWarning(exception1);
          ProjectData.ClearProjectError();
        }
        ProjectData.ClearProjectError();
      }
      catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
      {
        ProjectData.SetProjectError((Exception) ex);
        Autodesk.Revit.Exceptions.OperationCanceledException exception2 = ex;
        Logger.LogWarning(string.Format("User canceled the operation while opening the solved model '{0}'. Exception: {1}", (object) filePath, (object) ((Exception) exception2).Message));
        ProjectData.ClearProjectError();
      }
      catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
      {
        ProjectData.SetProjectError((Exception) ex);
        Autodesk.Revit.Exceptions.FileNotFoundException exception3 = ex;
        Logger.LogWarning((Exception) exception3);
        ProjectData.ClearProjectError();
      }
      catch (FileAccessException ex)
      {
        ProjectData.SetProjectError((Exception) ex);
        FileAccessException exception4 = ex;
        Logger.LogWarning((Exception) exception4);
        ProjectData.ClearProjectError();
      }
      catch (Exception ex)
      {
        ProjectData.SetProjectError(ex);
        Exception exception5 = ex;
        Logger.LogWarning(string.Format("Unexpected error opening solve document '{0}': {1}", (object) filePath, (object) exception5.Message));
        Logger.LogWarning(exception5);
        // Only the general handler checks for a disk-space failure, using the directory of the
        // file being opened.
        SolveTools.RecordDiskSpaceIfNeeded(exception5, new FileInfo(filePath).DirectoryName);
        ProjectData.ClearProjectError();
      }
      return uiDocument;
    }

    /// <summary>
    /// Acts only when the exception message contains "disk space", in any case. It then adds the
    /// current disk space of projectPath's drive to the shared SolveLog, skipping an empty result;
    /// the log must already exist.
    /// </summary>
    public static void RecordDiskSpaceIfNeeded(Exception ex, string projectPath)
    {
      Logger.LogDebug(string.Format("{0}.{1}", (object) nameof (SolveTools), (object) nameof (RecordDiskSpaceIfNeeded)));
      if (ex.Message.IndexOf("disk space", StringComparison.OrdinalIgnoreCase) < 0)
        return;
      string diskSpaceInfo = FileTools.GetDiskSpaceInfo(projectPath);
      if (string.IsNullOrEmpty(diskSpaceInfo))
        return;
      ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", string.Format("Disk space at time of failure: {0}", (object) diskSpaceInfo)));
    }
  }
}
