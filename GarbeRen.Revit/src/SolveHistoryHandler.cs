/*
 * Runs solve-history actions for a solve-history window inside Revit's external-event context. The
 * window sets `request`, holds the `vSolveHistory` view and raises the event. Execute then
 * dispatches on the request. It can reload stored solve logs into the view's flat and grouped
 * collections. It can select, zoom to or copy to the clipboard the elements picked in either grid.
 * It can also drop the selected logs, save the rest and reload. Each element action goes through
 * GetValidElementIds and ShowInvalidIdsWarning, and the view's WaitingForRevit flag is cleared
 * once the action has finished or its error has been reported.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using static GarbeRen.Revit.GarbeRenDefaults;
using System.IO;
using GarbeRen.DataIsolation.DTOs;
using static GarbeRen.Revit.Models.FailureMessageModel;

namespace GarbeRen.Revit
{
    public class SolveHistoryHandler : IExternalEventHandler
    {
        /// <summary>
        /// Read once per Execute call, so it must be set before the external event is raised; a
        /// value matching none of the branches makes Execute do nothing but log and clear the
        /// waiting flag.
        /// </summary>
        public SolveHistoryRequest request;
        /// <summary>
        /// Supplies the grids' selected items and the log collections, and receives the rebuilt
        /// collections; it must be assigned before Execute runs.
        /// </summary>
        public SolveHistory vSolveHistory;

        public SolveHistoryHandler()
        {
            // empty constructor
        }

        /// <summary>
        /// Compares the request against each case in turn. Every element action resolves the grid's
        /// selected items against the active document first, so rows whose elements have since been
        /// deleted are reported rather than passed to Revit.
        /// </summary>
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(SolveHistoryHandler)}.{request.ToString()}");
            try
            {
                UIApplication uiApp = app.ActiveUIDocument.Application;
                UIDocument uidoc = app.ActiveUIDocument;
                Document doc = uidoc.Document;

                if (request == SolveHistoryRequest.Refresh)
                {
                    RefreshSolveHistory(doc);
                }
                else if (request == SolveHistoryRequest.SelectFailingElements)
                {
                    var invalidIds = new List<string>();
                    // The valid ids replace the current Revit selection; the warning about skipped
                    // ids is shown before the selection changes.
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);

                    ShowInvalidIdsWarning(invalidIds);

                    uidoc.Selection.SetElementIds(elementIds);
                }
                else if (request == SolveHistoryRequest.SelectAdditionalElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);

                    ShowInvalidIdsWarning(invalidIds);

                    uidoc.Selection.SetElementIds(elementIds);
                }
                else if (request == SolveHistoryRequest.ShowFailingElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);

                    ShowInvalidIdsWarning(invalidIds);

                    // When every selected row was invalid, a message is shown instead of asking
                    // Revit to show an empty set.
                    if (elementIds.Count != 0)
                    {
                        uidoc.ShowElements(elementIds);
                    }
                    else
                    {
                        MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                else if (request == SolveHistoryRequest.CopyFailingElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgFailingElements.SelectedItems, doc, ref invalidIds);
                    // Joins ids with semicolons and no trailing separator, e.g. ids 101, 205 and
                    // 310 give "101;205;310".
                    string csvElemIds = "";
                    int i = 0;
                    foreach (ElementId elemid in elementIds)
                    {
                        i++;
                        string currentElem = elemid.ToString();
                        if (i == 1)
                            csvElemIds += currentElem;
                        else
                            csvElemIds += ";" + currentElem;
                    }

                    ShowInvalidIdsWarning(invalidIds);

                    // With no valid ids the string stays empty and the clipboard is left
                    // untouched.
                    if (!string.IsNullOrEmpty(csvElemIds))
                        Clipboard.SetText(csvElemIds);
                }
                else if (request == SolveHistoryRequest.ShowAdditionalElements)
                {
                    var invalidIds = new List<string>();
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);

                    ShowInvalidIdsWarning(invalidIds);

                    if (elementIds.Count != 0)
                    {
                        uidoc.ShowElements(elementIds);
                    }
                    else
                    {
                        MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                else if (request == SolveHistoryRequest.CopyAdditionalElements)
                {
                    var invalidIds = new List<string>();
                    // Same flow as the failing-elements copy, but reading the additional-elements
                    // grid.
                    var elementIds = GetValidElementIds(vSolveHistory.dgAdditionalElements.SelectedItems, doc, ref invalidIds);

                    string csvElemIds = "";
                    int i = 0;
                    foreach (ElementId elemid in elementIds)
                    {
                        i++;
                        string currentElem = elemid.ToString();
                        if (i == 1)
                            csvElemIds += currentElem;
                        else
                            csvElemIds += ";" + currentElem;
                    }

                    ShowInvalidIdsWarning(invalidIds);

                    if (!string.IsNullOrEmpty(csvElemIds))
                        Clipboard.SetText(csvElemIds);
                }
                else if(request == SolveHistoryRequest.PurgeSolveLogs)
                {
                    PurgeSolveLogs(doc);
                }
            }
            catch (Exception ex)
            {
                // Any exception from a branch ends up here, including the InvalidCastException
                // GetValidElementIds throws for an unexpected row type, so no partial selection or
                // clipboard text is applied after it.
                MessageBox.Show("An error occurred while executing Solve History. The error has been logged for further investigation.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogCritical($"Error in {nameof(SolveHistoryHandler)}.Execute", ex);
            }

            // Outside the try so the flag is reset after both success and a reported failure; the
            // window uses it to know Revit has finished.
            vSolveHistory.WaitingForRevit = false;
        }

        /// <summary>
        /// Revit asks every IExternalEventHandler for a name; this one supplies null.
        /// </summary>
        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Gets a list of valid ElementIds from a list of ElementModels
        /// </summary>
        /// <param name="elements">The Elements to filter</param>
        /// <param name="doc">The document the elements are in</param>
        /// <param name="invalidIds">OUTPUT - invalid Element Ids</param>
        /// <returns>The list of valid ElementIds</returns>
        private List<ElementId> GetValidElementIds(IEnumerable elements, Document doc, ref List<string> invalidIds)
        {
            // Items come from a grid's SelectedItems, which is why the parameter is the
            // non-generic IEnumerable. Output keeps the selection order, and invalidIds is
            // appended to, not cleared.
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(GetValidElementIds)}");
            var output = new List<ElementId>();

            foreach (var item in elements)
            {
                Element element = null;
                // Rows can be ElementModel wrappers (failing elements) or raw Element objects
                // (additional elements), matching how RefreshSolveHistory fills the two lists.
                if (item is ElementModel)
                {
                    element = ((ElementModel)item).Element;
                }
                else if (item is Element)
                {
                    element = (Element)item;
                }
                else
                {
                    // A null item also lands here; the null-conditional makes the message end with
                    // an empty type name instead of throwing.
                    string msg = $"Invalid element type. Expected ElementModel or Element, but got {item?.GetType().FullName}";
                    throw new InvalidCastException(msg);
                }

                if (ProjectTools.IsElementValidAndExists(doc, element))
                {
                    output.Add(element.Id);
                }
                else
                {
                    // A null element or id is recorded as the text "null" so the warning still
                    // counts it.
                    invalidIds.Add(element?.Id?.ToString() ?? "null");
                }
            }

            return output;
        }

        /// <summary>
        /// Shows a warning message about invalid element Ids
        /// </summary>
        /// <param name="invalidIds">The list of invalid element Ids</param>
        private void ShowInvalidIdsWarning(List<string> invalidIds)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(ShowInvalidIdsWarning)}");
            // Nothing is shown for an empty list; otherwise ids follow two line breaks, separated
            // by ", ".
            if (invalidIds.Count > 0)
            {
                MessageBox.Show($"The following element IDs are not valid or do not exist in the document:{"\r\n"}{"\r\n"}{String.Join(", ", invalidIds)}", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void RefreshSolveHistory(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(RefreshSolveHistory)}");
            // Groups are reset before the file check, so a missing file leaves the grouped view
            // empty; SolveLogs is not reset here and keeps its previous contents on that early
            // return.
            vSolveHistory.SolveLogGroups = new System.Collections.ObjectModel.ObservableCollection<SolveLogGroup>();

            // The path only gates whether a read happens; the DAO call below takes no path.
            string fPath = GetLspecSolveHistoryFilePath(doc);
            if (!File.Exists(fPath))
                return;


            try
            {
                List<SolveLog> lstSolveLogItems = new List<SolveLog>();
                // The cast requires the DAO to return a List<SolveLogRevitDto>; any exception
                // inside this try is reported by the catch below.
                List<SolveLogRevitDto> solveLogDtos = (List<SolveLogRevitDto>)GarbeRenXml.solveHistoryDao.GetSolveLogs();

                solveLogDtos.ForEach(dto =>
                {
                    var mapper = MapperFactory.GetSolveLogMapper();
                    SolveLog sLog = mapper.MapToDomain(dto);
                    foreach (var frm in sLog.RevitFailureMessages)
                    {

                        // Stored id values are resolved against the current document; ids with no
                        // element are dropped silently here, unlike the selection actions, which
                        // report them.
                        foreach (var elementid in frm.FailingElementIds)
                        {
                            ElementId eid = new ElementId(elementid);
                            Element revitelement = doc.GetElement(eid);
                            {
                                if (revitelement is not null)
                                {
                                    // Failing elements are wrapped in ElementModel while
                                    // additional elements are stored as plain Element, and
                                    // GetValidElementIds accepts both forms.
                                    frm.FailingElements.Add(new ElementModel(revitelement));
                                }
                            }
                        }
                        foreach (var elementid in frm.AdditionalElementIds)
                        {
                            ElementId eid = new ElementId(elementid);
                            Element revitelement = doc.GetElement(eid);
                            {
                                if (revitelement is not null)
                                {
                                    frm.AdditionalElements.Add(revitelement);
                                }
                            }
                        }
                    }
                    lstSolveLogItems.Add(sLog);
                });

                // The flat list is shown newest first by StartTime.
                vSolveHistory.SolveLogs = new ObservableCollection<SolveLog>(
                    lstSolveLogItems.OrderByDescending(slTmp => slTmp.StartTime)
                );

                // GroupBy keeps the DAO's order within each group; groups themselves are ordered
                // by the solve type value.
                var groupedLogs = lstSolveLogItems
                     .GroupBy(sl => sl.SolveType, (SolveLogType, a) => new
                     {
                         SolveLogType = SolveLogType,
                         MySolveLogs = a
                     })
                     .OrderBy(a => a.SolveLogType);

                foreach (var group in groupedLogs)
                {
                    string groupName = "";
                    // Each distinct SolveType is its own group, so SolveActiveProject and
                    // SolveMultipleProjects logs form two separate groups both named "Project".
                    // Types not listed are skipped from the grouped view but stay in SolveLogs.
                    if (group.SolveLogType == SolveRequest.PreviewSolve)
                    {
                        groupName = "Preview";
                    }
                    else if (group.SolveLogType == SolveRequest.SolveActiveProject || group.SolveLogType == SolveRequest.SolveMultipleProjects)
                    {
                        groupName = "Project";
                    }
                    else if (group.SolveLogType == SolveRequest.SolveOptionSets)
                    {
                        groupName = "Option Sets";
                    }
                    else
                    {
                        continue;
                    }

                    SolveLogGroup solveLogGroup = new SolveLogGroup(groupName);

                    foreach (var g in group.MySolveLogs)
                    {
                        solveLogGroup.SolveLogs.Add(g);
                    }

                    vSolveHistory.SolveLogGroups.Add(solveLogGroup);
                }

            }
            catch (Exception e)
            {
                // The view keeps whatever was assigned before the failure, e.g. an empty group
                // list.
                MessageBox.Show("Error reading SolveHistory.xml file. You may need to delete the file.\r\n\r\n" + e.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogError($"{nameof(RefreshSolveHistory)}", e);
            }

        }

        /// <summary>
        /// Removes the selected logs from the in-memory list, maps the remaining ones back to DTOs
        /// and hands them to the DAO. It then reloads, so the view reflects what the store returns
        /// afterward.
        /// </summary>
        private void PurgeSolveLogs(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveHistoryHandler)}.{nameof(PurgeSolveLogs)}");

            foreach (SolveLog sll in vSolveHistory.SelSolveLogs)
            {
                // A selected log not present in SolveLogs is simply not removed.
                vSolveHistory.SolveLogs.Remove(sll);
            }

            List<SolveLogRevitDto> lstSolveLogDtoitems = new List<SolveLogRevitDto>();
            foreach (SolveLog sll in vSolveHistory.SolveLogs)
            {
                // The mapper is the one RefreshSolveHistory uses, here mapping in the opposite
                // direction.
                var mapper = MapperFactory.GetSolveLogMapper();
                lstSolveLogDtoitems.Add(mapper.MapToDto(sll));
            }

            string fPath = GetLspecSolveHistoryFilePath(doc);
            try
            {
                // The DAO receives the logs to keep, not the ones to remove.
                GarbeRenXml.solveHistoryDao.PurgeSolveHistory(lstSolveLogDtoitems);
            }
            catch (Exception e)
            {
                MessageBox.Show("An error occurred while purging Solve Logs. The error has been logged for further investigation.");
                Logger.LogWarning(e);
            }

            // Runs even when the purge failed, rebuilding both collections from the store's
            // current contents.
            RefreshSolveHistory(doc);
        }
    }
}
