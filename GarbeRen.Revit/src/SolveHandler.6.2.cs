using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DynamoRevitDS;
using GarbeRen.Common;
using GarbeRen.Common.Constants;
using GarbeRen.Common.Gcp;
using GarbeRen.Common.Helpers;
using GarbeRen.Common.Models;
using GarbeRen.Common.Services;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen_Revit.Models;
using GarbeRen_Revit.RevitTrace;
using GarbeRen_Revit.Services;
using GarbeRen_Revit.Util;
using GarbeRen_Revit.Views;
using Microsoft.VisualBasic;
using ZENRERO.Pipeline.SharedLib.WorksheetLib;
using QlmLicenseLib;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
    }

    /// <summary>
    /// This is the external handler for the SolveHistory window, which is an IExternalEventHandler. It's
    /// basically a request handler that supplies datagrid items with child Revit elements.
    /// </summary>
    /// <remarks></remarks>
    public class SolveHistoryHandler : IExternalEventHandler
    {
        public SolveHistoryRequest request;

        public SolveHistory vSolveHistory;

        public void Execute(UIApplication app)
        {
            // Runs on Revit's API thread when the window raises its external event; request and
            // vSolveHistory must be set before raising it, since both are read here without null
            // checks.
            Logger.LogInfo($"{nameof(SolveHistoryHandler)}.{request.ToString()}");

            try
            {
                UIApplication revitApp = app.ActiveUIDocument.Application;
                UIDocument uidoc = app.ActiveUIDocument;
                Document doc = uidoc.Document;

                if (request == SolveHistoryRequest.Refresh)
                {
                    RefreshSolveHistory(doc);
                }
                else if (request == SolveHistoryRequest.SelectFailingElements)
                {
                    List<string> invalidIds = new List<string>();
                    // An item that is neither ElementModel nor Element throws here, so the
                    // selection below is never changed and the outer catch shows the generic error
                    // instead.
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);
                    ShowInvalidIdsWarning(invalidIds);
                    // An empty list clears the current selection rather than leaving it unchanged.
                    uidoc.Selection.SetElementIds(elementIds);
                }
                else if (request == SolveHistoryRequest.SelectAdditionalElements)
                {
                    List<string> invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);
                    ShowInvalidIdsWarning(invalidIds);
                    uidoc.Selection.SetElementIds(elementIds);
                }
                else if (request == SolveHistoryRequest.ShowFailingElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);
                    ShowInvalidIdsWarning(invalidIds);

                    // ShowElements is only given a non-empty list; when every selected row was
                    // deleted, the user gets a message instead.
                    if (elementIds.Count > 0)
                    {
                        uidoc.ShowElements(elementIds);
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                else if (request == SolveHistoryRequest.CopyFailingElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);
                    // Builds a semicolon-separated list with no trailing separator, e.g. ids 101
                    // and 205 give "101;205".
                    string ids = "";
                    int i = 0;

                    foreach (ElementId elementId in elementIds)
                    {
                        i = i + 1;
                        string id = elementId.ToString();
                        if (i == 1)
                            ids += id;
                        else
                            ids += ";" + id;
                    }

                    // The warning about deleted elements comes before the clipboard write, so it
                    // shows even when nothing is copied.
                    ShowInvalidIdsWarning(invalidIds);

                    // When no selected element still exists, the clipboard keeps its previous
                    // contents.
                    if (!string.IsNullOrEmpty(ids))
                        System.Windows.Clipboard.SetText(ids);
                }
                else if (request == SolveHistoryRequest.ShowAdditionalElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);
                    ShowInvalidIdsWarning(invalidIds);

                    if (elementIds.Count > 0)
                    {
                        uidoc.ShowElements(elementIds);
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                else if (request == SolveHistoryRequest.CopyAdditionalElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);
                    // Same joining rule as the failing-element copy, e.g. ids 101 and 205 give
                    // "101;205".
                    string ids = "";
                    int i = 0;

                    foreach (ElementId elementId in elementIds)
                    {
                        i = i + 1;
                        string id = elementId.ToString();
                        if (i == 1)
                            ids += id;
                        else
                            ids += ";" + id;
                    }

                    ShowInvalidIdsWarning(invalidIds);

                    // When no selected element still exists, the clipboard keeps its previous
                    // contents.
                    if (!string.IsNullOrEmpty(ids))
                        System.Windows.Clipboard.SetText(ids);
                }
                else if (request == SolveHistoryRequest.PurgeSolveLogs)
                {
                    PurgeSolveLogs(doc);
                }
            }
            catch (Exception exception)
            {
                System.Windows.MessageBox.Show("An error occurred while executing Solve History. The error has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogCritical($"Error in {nameof(SolveHistoryHandler)}.Execute", exception);
            }

            // Cleared after the try/catch so the window is released even when a request fails or
            // shows an error.
            vSolveHistory.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Retrieves a list of valid ElementIds from the specified elements, ensuring that only elements with a valid Id and existing in the specified document are included.
        /// </summary>
        /// <remarks>If an element is invalid, its Id will be added to the provided list of invalid Ids for further inspection or error handling.</remarks>
        /// <param name="elements">The collection of elements to retrieve ElementIds from. Each element can be either an ElementModel or an Element.</param>
        /// <param name="doc">The document to use for validating the existence of elements.</param>
        /// <param name="invalidIds">A list to populate with the Ids of invalid elements.</param>
        /// <returns>A list of valid ElementIds for the elements that are valid and exist in the document.</returns>
        private List<ElementId> GetValidElementIds(IEnumerable elements, Document doc, ref List<string> invalidIds)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(GetValidElementIds)}");
            List<ElementId> elementIds = new List<ElementId>();
            // Failing-element rows hold ElementModel and additional-element rows hold a raw
            // Element, which is why both types are accepted.
            foreach (object item in elements)
            {
                Element element = null;
                if (item is ElementModel)
                    element = ((ElementModel)item).Element;
                else if (item is Element)
                    element = (Element)item;
                else
                {
                    string errorMessage = $"Invalid element type. Expected ElementModel or Element, but got {item?.GetType().FullName}";
                    throw new InvalidCastException(errorMessage);
                }

                if (ProjectTools.IsElementValidAndExists(doc, element))
                {
                    elementIds.Add(element.Id);
                }
                else
                {
                    // A null element is reported as "null" so the warning still lists one entry
                    // per rejected row.
                    invalidIds.Add(element?.Id?.ToString() ?? "null");
                }
            }

            return elementIds;
        }

        /// <summary>
        /// Displays a warning message to the user if any invalid element IDs are provided.
        /// </summary>
        /// <remarks>If the list contains invalid element IDs, a warning message box will be displayed to inform the user; otherwise, no action is taken.</remarks>
        /// <param name="invalidIds">A list of string representations of element IDs that are not valid or do not exist in the document. The warning message will include these IDs if the list is not empty.</param>
        private void ShowInvalidIdsWarning(List<string> invalidIds)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(ShowInvalidIdsWarning)}");
            // An empty list shows nothing, so callers can call this unconditionally.
            if (invalidIds.Count > 0)
            {
                System.Windows.MessageBox.Show(
                    $"The following element IDs are not valid or do not exist in the document:{Environment.NewLine}{Environment.NewLine}{string.Join(", ", invalidIds)}",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Refreshes the solve history and populates solve log groups in the UI with the latest solve logs from the
        /// active project.
        /// </summary>
        /// <remarks>This method updates the UI collection of solve logs and organizes them into groups
        /// based on solve type. If the solve history file does not exist, the method returns without updating the UI.
        /// Exceptions encountered during file access or deserialization are logged and displayed to the user via a
        /// message box.</remarks>
        /// <param name="doc">The active document to use for loading and grouping solve log history.</param>
        private void RefreshSolveHistory(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(RefreshSolveHistory)}");

            // Groups are reset before the file check, so a missing history file leaves the groups
            // empty while SolveLogs keeps its previous value.
            vSolveHistory.SolveLogGroups = new ObservableCollection<SolveLogGroup>();
            string solveHistoryFile = GarbeRenDefaults.GetLspecSolveHistoryFilePath(doc);

            if (File.Exists(solveHistoryFile) == false)
                return;

            var solveLogs = new List<SolveLog>();

            try
            {
                var dtos = GarbeRenXml.solveHistoryDao.GetSolveLogs();

                dtos.ForEach(dto =>
                {
                    // A new mapper is obtained for every stored log.
                    var mapper = MapperFactory.GetSolveLogMapper();
                    var solveLog = mapper.MapToDomain(dto);

                    // convert revit ids to ElementModels
                    foreach (var failureMessage in solveLog.RevitFailureMessages)
                    {
                        // failure elements
                        foreach (var toMapFailElem in failureMessage.FailingElementIds)
                        {
                            // Stored ids are numeric and are cast to long to build the ElementId.
                            var elemId = new ElementId((long)toMapFailElem);
                            var element = doc.GetElement(elemId);

                            // Ids of elements no longer in the document are dropped here, so the
                            // grids only list elements that still exist when the history is
                            // loaded.
                            if (element is not null)
                            {
                                failureMessage.FailingElements.Add(new ElementModel(element));
                            }
                        }

                        // additional elements
                        foreach (var toMapAddlElem in failureMessage.AdditionalElementIds)
                        {
                            var elemId = new ElementId((long)toMapAddlElem);
                            var element = doc.GetElement(elemId);

                            if (element is not null)
                            {
                                // Additional elements are stored as raw Element objects, unlike
                                // failing elements, which are wrapped in ElementModel.
                                failureMessage.AdditionalElements.Add(element);
                            }
                        }
                    }

                    solveLogs.Add(solveLog);
                });

                // The flat list is newest first; logs whose type has no group label below still
                // appear here.
                vSolveHistory.SolveLogs = new ObservableCollection<SolveLog>(solveLogs.OrderByDescending(slTmp => slTmp.StartTime));

                // Groups are keyed by the exact SolveType and ordered by its enum value; logs keep
                // their load order inside each group.
                var solveLogTypes = from sl in solveLogs
                                    group sl by sl.SolveType into a
                                    select new
                                    {
                                        SolveLogType = a.Key,
                                        MySolveLogs = a
                                    } into a
                                    orderby a.SolveLogType
                                    select a;

                foreach (var item in solveLogTypes)
                {
                    string solveType = "";
                    if (item.SolveLogType == SolveRequest.PreviewSolve)
                        solveType = "Preview";
                    else if (item.SolveLogType == SolveRequest.SolveActiveProject ||
                             item.SolveLogType == SolveRequest.SolveMultipleProjects)
                        solveType = "Project";
                    else if (item.SolveLogType == SolveRequest.SolveOptionSets)
                        solveType = "Option Sets";
                    else
                        continue;

                    var solveLogGroup = new SolveLogGroup(solveType);

                    foreach (var moresolvelog in item.MySolveLogs)
                        solveLogGroup.SolveLogs.Add(moresolvelog);

                    vSolveHistory.SolveLogGroups.Add(solveLogGroup);
                }
            }
            catch (Exception ex)
            {
                // An exception part way through leaves the groups filled so far, and SolveLogs is
                // left unchanged if the failure happens before it is assigned.
                MessageBox.Show("Error reading SolveHistory.xml file. You may need to delete the file.\r\n\r\n" + ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogError(nameof(RefreshSolveHistory), ex);
            }
        }
        private void PurgeSolveLogs(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(PurgeSolveLogs)}");
            // The purge rewrites the history from the logs that remain rather than deleting
            // entries one by one.
            var dtos = new List<SolveLogRevitDto>();

            // remove solve logs that were selected by the user
            foreach (var item in vSolveHistory.SelSolveLogs)
                vSolveHistory.SolveLogs.Remove(item);

            // iterate solvelogs user did not selected for deletion
            // and map them back to SolveLogRevitDto's for saving
            foreach (var item in vSolveHistory.SolveLogs)
            {
                var mapper = MapperFactory.GetSolveLogMapper();
                var solveLogDto = mapper.MapToDto(item);
                dtos.Add(solveLogDto);

            }

            string solveHistoryFile = GarbeRenDefaults.GetLspecSolveHistoryFilePath(doc);

            try
            {
                // The saved file holds only the kept logs; the in-memory list was already changed,
                // even if this save fails.
                GarbeRenXml.solveHistoryDao.PurgeSolveHistory(dtos);
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while purging Solve Logs. The error has been logged for further investigation.");
                Logger.LogWarning(ex);
            }

            // refresh datagrid
            RefreshSolveHistory(doc);
        }

    }
}
