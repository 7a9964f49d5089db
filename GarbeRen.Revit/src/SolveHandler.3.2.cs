/*
 * Helpers that run around a Revit solve. They prepare each project file: use the open model or
 * open the file's model, collect its option data, remove option labels and package the results as
 * a SolveItems entry. They also build export file names, report failures, track progress, switch
 * views, convert dimension strings to feet, colour members of missed groups red and write project
 * information. PrepForSolve fills the shared _ScopeBoxOpts and _deletedElements fields, and
 * ProcessProjectFile copies them into the new SolveItems and then resets them, so the two calls
 * must stay in that order. Failures are collected in ExtApp.thisApp.sl.GarbeRenFailureMessages
 * rather than thrown.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit;
using GarbeRen.Revit.Frames;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using Document = Autodesk.Revit.DB.Document;
using View = Autodesk.Revit.DB.View;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// Returns the full export path from PCONTools, or an empty string when that call throws;
        /// the error is recorded as a failure message instead of being rethrown. With mirror set,
        /// "-M" is appended to the solved name first, so a solved name "Plan" becomes "Plan-M".
        /// </summary>
        public static string GenerateXrayExportFileName(DirectoryInfo diSolvedSetsXray, OptSet ost, RevitProjectFile rpf,
            Document docSolve, bool mirror)
        {
            var exportFileName = "";
            try
            {
                var solvedFileName = rpf.SolvedFileName;
                if (mirror) solvedFileName = rpf.SolvedFileName + "-M";
                exportFileName =
                    PCONTools.GetFullNameOfExportXrayFile(docSolve, ost, diSolvedSetsXray.FullName, solvedFileName);
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError bracket the handler so the Visual Basic
                // Err state holds this exception only while it is handled.
                ProjectData.SetProjectError(ex);
                Exception exception = ex;

                // === ENHANCED EXCEPTION HANDLING FOR PCON API ISSUES ===
                var enhancedMessage = exception.Message;

                // Each of the four listed exception types gets a fixed user-facing message; any
                // other exception keeps its own Message text.
                if (exception is System.InvalidOperationException)
                {
                    enhancedMessage = $"The PCON application is not loaded or is not the latest version. Please ensure PCON is installed and up to date, then restart Revit.";
                }
                else if (exception is System.TypeLoadException)
                {
                    enhancedMessage = $"A required type from the PCON application could not be found. Please ensure PCON is installed and up to date, then restart Revit.";
                }
                else if (exception is System.MissingMethodException)
                {
                    enhancedMessage = $"A required method from the PCON application could not be found. Please ensure PCON is installed and up to date, then restart Revit.";
                }
                else if (exception is InvalidCastException)
                {
                    enhancedMessage = $"A data type returned from the PCON application was not as expected. Please ensure PCON is installed and up to date, then restart Revit.";
                }

                // The stack trace is the first argument and the user-facing text the second.
                var failureMessage = new FailureMessage(exception.StackTrace,
                    $"Error exporting Pipeline Connect : {enhancedMessage}");
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(failureMessage);
                Logger.LogWarning(exception);
                ProjectData.ClearProjectError();
            }

            // Callers receive an empty string on failure and must check for it before exporting.
            return exportFileName;
        }

        /// <summary>
        /// File-system exceptions show their own message in a dialog and are logged as warnings.
        /// Anything else shows the general error dialog and is logged as an error tagged with
        /// locationError plus ".Copy Solved File".
        /// </summary>
        public static void HandleExceptionWhenCreatingSolvedFile(Exception ex, string locationError)
        {
            if (ex is IOException or PathTooLongException or UnauthorizedAccessException or DirectoryNotFoundException)
            {
                MessageBox.Show(ex.Message, "GarbeRen",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogWarning(ex);
            }
            else
            {
                Logger.messageLogProvider.ShowErrorDialogForGeneralError();
                Logger.LogError($"{locationError}.Copy Solved File", ex);
            }
        }

        /// <summary>
        /// Activates the original document and then the solved one, so docSolve ends as the active
        /// document.
        /// </summary>
        void RefreshSolveDialog(UIApplication app, Document doc, Document docSolve)
        {
            Logger.LogDebug("SolveHandler.RefreshSolveDialog", null);

            SolveTools.ActivateDocument(app, doc);
            SolveTools.ActivateDocument(app, docSolve);
        }

        /// <summary>
        /// Searches the document's non-type View elements for a UniqueId equal to viewUniqueId
        /// (case-sensitive, since the text-compare flag is false). The first match becomes the
        /// active view and all other open views are closed. If nothing matches, or docUi is null,
        /// the views are left unchanged.
        /// </summary>
        void ActivateMatchingView(UIDocument docUi, string viewUniqueId)
        {
            Logger.LogDebug("SolveHandler.ActivateMatchingView", null);
            if (docUi == null) return;
            FilteredElementCollector filteredElementCollector = new FilteredElementCollector(docUi.Document);
            filteredElementCollector.OfClass(typeof(View)).WhereElementIsNotElementType();
            var haveShownOne = false;
            foreach (var obj in filteredElementCollector)
                if (!haveShownOne && Operators.CompareString(obj.UniqueId, viewUniqueId, false) == 0)
                {
                    // The target is made active before CloseOtherViews runs, so it is open when
                    // the others are closed.
                    docUi.ActiveView = (View)obj;
                    haveShownOne = true;
                    CloseOtherViews(docUi, viewUniqueId);
                }
        }

        void CloseOtherViews(UIDocument docUi, string viewUniqueId)
        {
            Logger.LogDebug("SolveHandler.CloseOtherViews", null);
            var openViews = docUi.GetOpenUIViews();
            // A single open view is left alone, since there is nothing else to close.
            if (openViews.Count == 1) return;
            var viewsToClose = openViews.Where(v =>
            {
                // If GetElement throws, or returns null and the UniqueId read throws, the catch
                // falls through and the view is treated as non-matching and closed.
                try
                {
                    var vv = docUi.Document.GetElement(v.ViewId);
                    return vv.UniqueId != viewUniqueId;
                }
                catch
                {
                }

                return true;
            });
            // Where is lazy, so the predicate runs during this loop, over the list GetOpenUIViews
            // returned earlier.
            foreach (var view in viewsToClose)
                view.Close();
        }

        /// <summary>
        /// Counts one more completed step and recomputes elapsed time from StartTime. For
        /// option-set progress, the remaining time is the average time per step multiplied by the
        /// steps left. For example, 60 s elapsed at step 3 of 10 gives 20 s × 7 = 140 s. The
        /// checked blocks throw OverflowException rather than wrap.
        /// </summary>
        void UpdateSolveProgress(ISolveProgress progress)
        {
            Logger.LogDebug("SolveHandler.UpdateSolveProgress", null);
            progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
            progress.CurrentValue = checked(progress.CurrentValue + 1);
            if (progress is SolveOptionSetsProgress)
            {
                var i = checked(SolveOptionSetsProgress.MaxValue - SolveOptionSetsProgress.CurrentValue);
                SolveOptionSetsProgress.EstimatedTimeRemaining =
                    TimeSpan.FromTicks(checked((long)Math.Round(
                        SolveOptionSetsProgress.ElapsedTime.Ticks / (double)SolveOptionSetsProgress.CurrentValue * i)));
            }

            // WakeUp is called only after every value is updated, so whatever it triggers sees the
            // new figures.
            progress.WakeUp();
        }

        /// <summary>
        /// Finds view plans that are not templates and carry a valid entity of the solve view
        /// schema. It passes them to OptionTools to build scope box options, then deletes all
        /// option labels and keeps their ids. The two list parameters go to GetScopeBoxOptElems;
        /// ProcessProjectFile passes new empty lists and stores them afterwards.
        /// </summary>
        public void PrepForSolve(Document doc, List<ViewPlan> _ExtAutoDimViews,
            List<ViewPlan> IntAutoDimViews)
        {
            var viewPlanColl = new FilteredElementCollector(doc);
            viewPlanColl.OfClass(typeof(ViewPlan));

            var viewPlans = viewPlanColl.Cast<ViewPlan>().ToList();

            // Each plan is paired with its DAO and schema entity so the filter can test both, then
            // mapped back through the DAO to a ViewPlan.
            var extAutoDimViews = viewPlans
                .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                .Select(iwt => new { iwt.vp, iwt.vpDao, entDao = iwt.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)iwt.vpDao)) })
                .Where(iwt => iwt.vp.IsTemplate == false && iwt.entDao.IsValid())
                .Select(iwt => new { iwt.entDao, viewP = (ElementDao)iwt.vpDao })
                .Select(iwt => (ViewPlan)iwt.viewP.GetElement())
                .ToList();

            _ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc);
            OptionTools.GetScopeBoxOptionViews(doc, _ScopeBoxOpts, extAutoDimViews);
            OptionTools.GetScopeBoxOptElems(doc, _ScopeBoxOpts, _ExtAutoDimViews, IntAutoDimViews, extAutoDimViews);
            // The returned collection is cast directly, which throws InvalidCastException if it is
            // not a List<ElementId>.
            _deletedElements =
                (List<ElementId>)OptionLabelTools.DeleteAllOptionLabelsForSolve(doc);
        }

        /// <summary>
        /// Chooses the model to prepare. A null rpf uses doc. A missing source file throws
        /// FileNotFoundException. A file name equal to the open model's name reuses doc. Otherwise
        /// the file is opened, detached if workshared, and the result is flagged so the caller
        /// closes it. The chosen model's options and PrepForSolve output are appended to solveItems
        /// as one SolveItems entry.
        /// </summary>
        public ProcessProjectFileResult ProcessProjectFile(RevitProjectFile rpf, Document doc, UIApplication app,
            ref List<SolveItems> solveItems)
        {
            Document document;
            bool shouldCloseDocument = false;


            var revitModelName = ProjectTools.GetRevitModelName(doc);

            if (rpf == null)
            {
                document = doc;
            }
            else
            {
                if (!File.Exists(rpf.SourceFilePath))
                    throw new FileNotFoundException(string.Format("File not found: {0}", rpf.SourceFilePath),
                        rpf.SourceFilePath);
                if (Operators.CompareString(revitModelName, rpf.FileName, false) == 0)
                    document = doc;
                else
                {
                    shouldCloseDocument = true;

                    document = SolveTools.OpenAndDetachIfWorkshared(app,
                        rpf.SourceFilePath,
                        false);
                }
            }

            // The name is read again because document may now be a different model from doc.
            revitModelName = ProjectTools.GetRevitModelName(document);


            var batchPropertyOptions =
                OptionTools.GetBatchPropertyOptions(
                    document);
            var txtOptions = OptionTools.GetTextOptions(document, null, null);
            var propOptions =
                OptionTools.GetPropertyOptions(document, PropertyOptionCollectMode.ExcludeGroups, null, null);
            var objectOptions = OptionTools.GetObjectOptions(document, null, null);
            var transformOptions = OptionTools.GetTransformOptions(document, null, null);

            var extAutoDimViews = new List<ViewPlan>();
            var intAutoDimViews = new List<ViewPlan>();
            // This must run before the SolveItems is filled, because it sets _ScopeBoxOpts and
            // _deletedElements, which are copied below.
            PrepForSolve(document, extAutoDimViews,
                intAutoDimViews);


            var SolveItemObject = new SolveItems();
            SolveItemObject.DocumentName = revitModelName;
            SolveItemObject.ScopeBoxOpts = _ScopeBoxOpts;
            SolveItemObject.Extdimviews = extAutoDimViews;
            SolveItemObject.Intdimviews = intAutoDimViews;
            SolveItemObject.DeletedElements = _deletedElements;
            SolveItemObject.BatchPropertyOptions = batchPropertyOptions;
            SolveItemObject.TextOptions = txtOptions;
            SolveItemObject.PropertyOptions = propOptions;
            SolveItemObject.ObjectOptions = objectOptions;
            SolveItemObject.TransformOptions = transformOptions;
            solveItems.Add(SolveItemObject);
            // The fields get new lists instead of being cleared, so the SolveItems just added
            // keeps its own lists and the next file starts empty.
            _deletedElements = new List<ElementId>();
            _ScopeBoxOpts = new List<ScopeBoxOpt>();
            var result = new ProcessProjectFileResult();
            result.ProcessedDocument = document;
            result.SolveItem = SolveItemObject;
            result.ShouldCloseDocument = shouldCloseDocument;
            return result;
        }

        /// <summary>
        /// Wraps ProcessProjectFile. On any exception it marks the solve as failed, records and
        /// logs the error, shows a dialog and returns null, so callers must test for null.
        /// </summary>
        public ProcessProjectFileResult TryProcessProjectFile(RevitProjectFile rpf, Document doc, UIApplication app,
            ref List<SolveItems> solveItems)
        {
            ProcessProjectFileResult result;
            try
            {
                result = ProcessProjectFile(rpf, doc, app, ref solveItems);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception.StackTrace,
                    "An error occurred while preparing the model"));
                Logger.LogDebug("Failed to prepare model. Exception: " + exception.Message, null);
                Logger.LogWarning(exception);
                MessageBox.Show(
                    $"An error occurred while preparing the model: {exception.Message}\r\n\r\n",
                    "GarbeRen - Solve Failed", MessageBoxButton.OK, MessageBoxImage.Error);

                result = null;
                ProjectData.ClearProjectError();
            }

            return result;
        }

        public double ConvertToDecimalFeetForMultifamilySolve(string value)
        {

            // Handle null or empty strings
            if (string.IsNullOrWhiteSpace(value))
                return 0.0;

            // Check if input is metric (using the existing MultifamilySolveSettings pattern)
            if (GarbeRen.Common.MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve)
            {
                // For metric input, value is in millimeters, convert to decimal feet
                return UnitUtils.ConvertToInternalUnits(Conversions.ToDouble(value), UnitTypeId.Millimeters);
            }
            else
            {
                // Split the string at the feet mark and remove quotes
                string[] parts = value.Split('\'');
                // Splitting at the feet mark assumes input such as 5' 6"; with no apostrophe,
                // parts has one entry and the whole value is read as feet.
                string feetPart = parts[0].Trim();
                // Everything after the first apostrophe, with double quotes removed, is the inches
                // text; "5'" gives an empty inches part and 0 inches.
                string inchesPart = parts.Length > 1 ? parts[1].Replace("\"", "").Trim() : "";

                // Convert parts to decimal feet
                double feet = double.Parse(feetPart);
                // For "5' 6\"", feetPart is "5" and inchesPart is "6", so the result is 5 + 6/12 =
                // 5.5. Non-numeric text makes double.Parse throw FormatException.
                double inches = inchesPart.Length > 0 ? double.Parse(inchesPart) : 0.0;

                // Determine the sign of the dimension
                int sign = feetPart.StartsWith("-") ? -1 : 1;

                // Calculate total decimal feet
                double decimalFeet = Math.Abs(feet) + inches / 12;

                // Apply the sign to the decimal feet
                decimalFeet *= sign;

                // The sign is taken from the text, not from feet, so "-0' 6\"" still gives -0.5;
                // Math.Abs applied to feet alone would lose it.
                return decimalFeet;

            }
        }

        /// <summary>
        /// For each group PreviewService reports as missed, the group is expanded to its member
        /// ids. Those members get a red solid override in every solve view that allows graphic
        /// overrides, using one transaction per group.
        /// </summary>
        private void MarkBadGroups(Document doc)
        {
            Logger.LogDebug("SolveHandler.MarkBadGroups", null);
            var previewService = new PreviewService();
            var missedGroups = new List<Group>();
            // An empty list is passed in, and the returned collection is the one iterated.
            var missedGroups2 = previewService.GetMissedGroups(doc, missedGroups);
            foreach (var group in missedGroups2)
            {
                var memberIds = new HashSet<ElementId>();
                previewService.ExpandElement(doc, group, memberIds);

                var viewModels = SettingTools.GetSolveViews(doc, true);

                // The override paints surface and cut patterns solid red and colours projection
                // and cut lines red, with halftone off, so the members stand out in every view.
                var red = new Color(byte.MaxValue, 0, 0);
                var solidFill = new FilteredElementCollector(doc).OfClass(typeof(FillPatternElement))
                    .Cast<FillPatternElement>().FirstOrDefault(fpe => fpe.GetFillPattern().IsSolidFill);
                var ogs = new OverrideGraphicSettings()
                    .SetSurfaceForegroundPatternId(solidFill.Id)
                    .SetSurfaceForegroundPatternColor(red)
                    .SetCutForegroundPatternId(solidFill.Id)
                    .SetCutForegroundPatternColor(red)
                    .SetProjectionLineColor(red)
                    .SetCutLineColor(red)
                    .SetHalftone(false);
                // Each group is committed separately, so earlier groups stay marked if a later one
                // fails.
                using (var trans = new Transaction(doc, "Mark group members red"))
                {
                    trans.Start();
                    foreach (var viewModel in viewModels)
                    {
                        var view3 = viewModel.View;
                        if (view3 == null)
                            continue;

                        // SetElementOverrides is only attempted on views that report graphic
                        // overrides as allowed.
                        if (!view3.AreGraphicsOverridesAllowed())
                            continue;
                        foreach (var elementId in memberIds)
                            view3.SetElementOverrides(elementId, ogs);
                    }

                    trans.Commit();
                }
            }
        }

        /// <summary>
        /// Required by IExternalEventHandler; it returns null rather than a name.
        /// </summary>
        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Writes each paramMap value into the project information element in one transaction. A
        /// key is matched to a parameter by name, and only among parameters whose group's enum name
        /// is "INVALID". Keys with no match are skipped silently.
        /// </summary>
        public void SetProjectInformation(Document docSolve, Dictionary<string, string> paramMap)
        {
            Logger.LogDebug("SolveHandler.SetProjectInformation", null);
            using (var trans = new Transaction(docSolve, "Save Project Details"))
            {
                trans.Start();
                var filteredElementCollector = new FilteredElementCollector(docSolve);
                filteredElementCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
                var projectInfo =
                    (ProjectInfo)filteredElementCollector.ElementAtOrDefault(0);
                // Parameters are read once, outside the loop, and filtered again for each key.
                var orderedParameters = projectInfo.GetOrderedParameters();
                foreach (var kv in paramMap)
                {
                    // ReSharper disable once PossibleMultipleEnumeration
                    var pName = kv.Key;
                    var pValue = kv.Value;
                    // nameof yields the literal "INVALID", which is compared with the enum's
                    // ToString output.
                    const string projParamGroupName = nameof(BuiltInParameterGroup.INVALID);
                    var filterByGroupAndName =
                        (Parameter x) => x.Definition.ParameterGroup.ToString() == projParamGroupName && x.Definition.Name == pName &&
                                         x.Definition.ParameterGroup.ToString() == projParamGroupName;

                    var projectInfoParams = orderedParameters.Where(filterByGroupAndName).ToList();
                    // With several matching parameters only the first is set.
                    if (projectInfoParams.Count > 0)
                        try
                        {
                            var parameter2 = projectInfoParams[0];
                            parameter2.Set(pValue);
                        }
                        catch (Exception ex)
                        {
                            // A failed Set is recorded as a failure message and the loop continues
                            // with the next key.
                            ProjectData.SetProjectError(ex);
                            Exception exception2 = ex;
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exception2.StackTrace,
                                $"Error populating project details: {exception2.Message}"));
                            Logger.LogWarning(exception2);
                            ProjectData.ClearProjectError();
                        }
                }

                // The transaction commits even when some values failed, so the successful writes
                // are kept.
                trans.Commit();
            }
        }
    }
}
