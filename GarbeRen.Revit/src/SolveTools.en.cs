/*
 * Applies a set of chosen options (OptSel codes) to a Revit document and handles the link, mirror,
 * save and export steps around it. SolveProject is the main path: it runs pre-solve routines and
 * linked-file options, then opens one TransactionGroup holding a single Transaction. That
 * transaction applies workset, global-parameter, scope-box, transform, object, property, text and
 * batch-property options, adds auto dimensions and builds option-selection sheets. Post-solve
 * routines run after the group closes. Failures are logged and recorded on ExtApp.thisApp.sl
 * (Failed flag plus FailureMessages) instead of being rethrown, so callers inspect that shared
 * state.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Utilities;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Logging;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Services;
using static GarbeRen.Common.OptionRule;

namespace GarbeRen.Revit;

[StandardModule]
public sealed partial class SolveTools
{
    private static ExternalEvent _continueAfterCommandEvent;

    /// <summary>
    /// Opens its own transaction around ResetViewSectionMarkers, so doc must not already have a
    /// transaction started; the returned value is always null because result is never assigned.
    /// </summary>
    public static object ResetViewMarkersFromViewSelector(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ResetViewMarkersFromViewSelector)}");
        object result = null;
        using (var t = new Transaction(doc, "Reset Views"))
        {
            t.Start();
            ResetViewSectionMarkers(doc);
            t.Commit();
        }
        return result;
    }

    /// <summary>
    /// Returns the first non-template view that survives the solve. A view survives if it has no
    /// object-option entity, or if its stored rule passes SolveRule for OptSels. Returns null when
    /// every view carries a failing rule, which SolveProject reads as "all views would be deleted".
    /// </summary>
    public static View FindValidSolveView(Document doc, List<OptSel> OptSels)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(FindValidSolveView)}");
        var validView = default(View);
        // The schema is fetched once and reused for each view's entity lookup.
        var objectOptionSchemaDto = SchemaProvider.ObjectOptionSchema();
        var collector = new FilteredElementCollector(doc);
        collector.OfCategory(BuiltInCategory.OST_Views);
        var levels = from v in (from v in collector
            select (View)v)
            where !v.IsTemplate
            select v;
        foreach (var view in levels)
        {
            var elementDao = ElementDaoFactory.Create(view);
            // A view without the entity is taken at once; a view with the entity is taken only if
            // its rule passes, e.g. a rule requiring MIRROR is skipped when MIRROR is not among
            // OptSels.
            if (!elementDao.GetEntity(objectOptionSchemaDto).IsValid() || elementDao.GetEntity(objectOptionSchemaDto).IsValid() && SolveRule(OptSels, OptionTools.GetObjectOption(view).Rule))
            {
                validView = view;
                break;
            }
        }

        return validView;
    }

    /// <summary>
    /// Reloads every top-level Revit link type that is currently loaded, leaving nested and
    /// unloaded links as they are.
    /// </summary>
    public static void ReloadModelLink(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReloadModelLink)}");
        var collector = new FilteredElementCollector(doc);
        collector.OfClass(typeof(RevitLinkType));
        using var enumerator = collector.GetEnumerator();
        while (enumerator.MoveNext())
        {
            var revitLinkType = (RevitLinkType)enumerator.Current;
            if (revitLinkType.IsNestedLink || revitLinkType.GetLinkedFileStatus() != LinkedFileStatus.Loaded)
            {
                continue;
            }
            // Each reload is guarded on its own so one failing link is logged and the loop goes on
            // to the next.
            try
            {
                revitLinkType.Reload();
            }
            catch (Exception ex)
            {
                var exception = ex;
                Logger.LogWarning(exception);
                // Resets the Visual Basic error state left by the caught exception.
                ProjectData.ClearProjectError();
            }
        }
    }

    /// <summary>
    /// Mirrors every unpinned Revit link instance in place about a plane through the origin. Any
    /// failure is recorded on the shared status instead of thrown.
    /// </summary>
    public static void MirrorCloudRevitLink(Document doc, ProjectSettings ps)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MirrorCloudRevitLink)}");
        try
        {
            var fec = new FilteredElementCollector(doc);
            // Only instances are scanned; link types are excluded so only placed links can match
            // the category test.
            fec.WhereElementIsNotElementType();
            ICollection<ElementId> elementIdsToMirror = new List<ElementId>();
            using (var enumerator = fec.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    var e = enumerator.Current;
                    // Pinned links are left where they are.
                    if (e.Pinned)
                    {
                        continue;
                    }
                    // Category can be null for some elements, so it is tested before its Id is
                    // read.
                    if (e.Category == null || e.Category.Id.Value != (long)BuiltInCategory.OST_RvtLinks)
                    {
                        continue;
                    }
                    elementIdsToMirror.Add(e.Id);
                }
            }
            Plane mirrorPlane;
            // A Y normal flips Y coordinates, used for rotated plans; otherwise an X normal flips
            // X, i.e. mirroring across the YZ plane.
            if (ps.IsRotatedPlan)
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(0.0, 1.0, 0.0), new XYZ());
            else
            {
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(1.0, 0.0, 0.0), new XYZ());
            }
            using (var transaction = new Transaction(doc, "mirror all"))
            {
                transaction.Start();
                // The false argument moves the originals instead of leaving mirrored copies beside
                // them.
                ElementTransformUtils.MirrorElements(doc, elementIdsToMirror, mirrorPlane, false);
                transaction.Commit();
            }
        }
        catch (Exception ex)
        {
            var error = ex;
            // Marks the shared solve status as failed and adds a message that the caller can show.
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(error.StackTrace, $"Mirror Project Failed: {error.Message}"));
            Logger.LogError(nameof(MirrorCloudRevitLink), error);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Lighter solve for cloud models: reloads links, then optionally collects and purges details
    /// inside one transaction group, then synchronizes or saves. Mirror is not read here.
    /// </summary>
    public static void SolveCloudProjectPartial(Document doc, string lspecfile, bool Mirror, bool CollectDetails = false, Document sourceDocForRevitLink = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveCloudProjectPartial)}");
        ReloadModelLink(doc);
        GarbeRenXml.GetProjectSettings(lspecfile);
        using (var tg = new TransactionGroup(doc, "Solve Cloud Project"))
        {
            tg.Start();
            if (CollectDetails)
            {
                SolveCollectDetails(doc, lspecfile, sourceDocForRevitLink, null);
                SolvePurgeDetails(doc, lspecfile, null);
            }
            // Assimilate merges the group's inner transactions into one undo entry.
            tg.Assimilate();
        }
        // Workshared models are synchronized with central; others are saved with SaveCloudModel.
        if (doc.IsWorkshared)
            SynchronizeWithCentral(doc);
        else
        {
            doc.SaveCloudModel();
        }
    }

    /// <summary>
    /// Full solve. The order matters: option codes are completed first, pre-solve routines and
    /// linked-file options run outside the group, and every model change runs in one transaction
    /// that is either committed or lost as a whole. Detail collect and purge follow inside the same
    /// group, and post-solve routines run after it.
    /// </summary>
    public static void SolveProject(Document doc, string lspecfile, List<OptSel> OptSels, bool Mirror, bool ExecRoutines, OptSet ost = null, RevitProjectFile rpf = null, List<ViewModel> ExportViews = null, bool IsPreviewSolve = false, bool CollectDetails = false, Document sourceDocForRevitLink = null, UIApplication uiApp = null, SolveItems _docInformation = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveProject)}");
        var projectSettings = GarbeRenXml.GetProjectSettings(lspecfile);
        var uiDoc = new UIDocument(doc);
        var dbDoc = doc;
        var sPathName = doc.PathName;
        List<ElementId> SelViewsToDelete = new();
        // Without collected solve information the method records a failure and returns before
        // touching the model; otherwise the previously deleted element ids seed the deletion list.
        if (_docInformation != null)
        {
            AddUniqueElements(ref SelViewsToDelete, _docInformation.DeletedElements, doc);
        }
        else
        {
            var _errorMessage =  "Error collecting solve information. Please ensure the source project is not open by other users, and the file is not too large or complex.";
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving project : {_errorMessage}"));
            return;
        }
        var ScopeBoxOpts = new List<ScopeBoxOpt>();
        ScopeBoxOpts.AddRange(_docInformation.ScopeBoxOpts);
        // Ensures an ALWAYS code exists so rules that reference it pass. OptSels is the caller's
        // list, so the added codes stay visible to the caller afterwards.
        var alwaysSelections = from osTmp in OptSels
            where string.Compare(osTmp.Code.ToLower(), "ALWAYS".ToLower(), StringComparison.OrdinalIgnoreCase) == 0
            select osTmp;
        if (alwaysSelections.Count() < 1)
            OptSels.Add(new OptSel("ALWAYS", "Always", false));
        // When mirroring, a MIRROR code is added so rules keyed on it resolve as selected.
        if (Mirror)
        {
            var mirrorSelections = from osTmp in OptSels
                where string.Compare(osTmp.Code.ToLower(), "MIRROR".ToLower(), StringComparison.OrdinalIgnoreCase) == 0
                select osTmp;
            if (mirrorSelections.Count() < 1)
                OptSels.Add(new OptSel("MIRROR", "", false));
        }
        var file = new FileInfo(lspecfile);
        var routines = new List<RevitSolveRoutine>();
        routines = SettingTools.GetSolveRoutines(lspecfile);
        // Preview solves skip both routine phases and linked-file options.
        if (ExecRoutines && !IsPreviewSolve)
            ExecuteSolveRoutines(doc, file, OptSels, routines, RevitSolveRoutine.SolveRoutinePhase.PreSolve);
        var revitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
        var linkedFileOptions = OptionTools.GetLinkedFileOptions(doc, null, null);
        if (!IsPreviewSolve)
            SolveLinkedFileOptions(doc, OptSels, lspecfile, revitLinks, linkedFileOptions, IsPreviewSolve, ost, Mirror, uiApp);
        using (var transactionGroup = new TransactionGroup(doc, "Solve Project"))
        {
            transactionGroup.Start();                                                                     
            // Checked before any change is made; returning here also skips the post-solve
            // routines.
            var temp_view = FindValidSolveView(doc,OptSels);
            if(temp_view is null)
            {
                MessageBox.Show("Cannot solve, all Views would be deleted.","Cannot Solve",MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
         
            using (var transaction = new Transaction(doc, "Solve Project"))
            {
                try
                {
                    transaction.Start();
                    // Preview solves clear existing option labels before re-solving.
                    if (IsPreviewSolve)
                        OptionLabelTools.DeleteAllOptionLabels(doc, null);
                    
                    // Views removed from master sets are added to the deletion list handed to the
                    // false scope-box pass.
                    if (_docInformation.ScopeBoxOpts != null)
                        SelViewsToDelete.AddRange(ProjectTools.DeleteMasterSetViews(doc, IsPreviewSolve));

                    // Reset is done in this transaction rather than through
                    // ResetViewMarkersFromViewSelector, which would start a transaction of its
                    // own.
                    ResetViewSectionMarkers(doc);
                    // Workset options only apply to workshared documents.
                    if(doc.IsWorkshared)
                        SolveWorksetOptions(doc, OptSels);
                    SolveGlobalParameterOptions(doc, OptSels);

                    // drop scope box options that are no longer valid
                    List<ScopeBoxOpt> scopeBoxesToRemove = _docInformation.ScopeBoxOpts
                        .Where(sbo => !sbo.ScopeBox.IsValidObject)
                        .ToList();

                    if (scopeBoxesToRemove.Count > 0)
                    {
                        // Invalid entries are removed from both lists so later ScopeBox.Id reads
                        // don't touch deleted elements.
                        foreach (ScopeBoxOpt scopeBoxOpt in scopeBoxesToRemove)
                        {
                            _docInformation.ScopeBoxOpts.Remove(scopeBoxOpt);
                            ScopeBoxOpts.Remove(scopeBoxOpt);
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolveProject)}: Scope box option is no longer valid in the document — skipping.");
                        }
                    }
                    // The options selected for OptSels are turned into an id set. The matching
                    // entries of the collected options go to the false pass with the deletion list
                    // and are then removed from the working list.
                    var ScopeBoxOptsToUse = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, true, false);
                    var ScopeBoxIDsToUse = new HashSet<ElementId>(ScopeBoxOptsToUse.Select((ScopeBoxOpt sb) => sb.ScopeBox.Id));
                    var ScopeBoxOptsToExclude = _docInformation.ScopeBoxOpts
                        .Where(sb => ScopeBoxIDsToUse.Contains(sb.ScopeBox.Id))
                        .ToList();

                    // execute scope box options
                    SolveFalseScopeBoxOptions(doc, OptSels, ScopeBoxOptsToExclude, SelViewsToDelete);
                    // Except compares ScopeBoxOpt instances with their default equality.
                    ScopeBoxOpts = ScopeBoxOpts
                        .Except(ScopeBoxOptsToExclude)
                        .ToList();

                    // process transform options
                    if (_docInformation.TransformOptions is not null && _docInformation.TransformOptions.Count >= 1)
                        SolveTransformOptions(doc, OptSels, _docInformation.TransformOptions);

                    // aggregate scope box options
                    var ScopeBoxOptsToProcess = new List<ScopeBoxOpt>();
                    try
                    {
                        // Only entries flagged Range go to the true pass; if filtering throws, the
                        // error is logged and the pass runs on whatever was added so far.
                        var rangedValues = ScopeBoxOpts
                            .Where(sb => sb.Range)
                            .ToList();
                        ScopeBoxOptsToProcess.AddRange(rangedValues);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolveProject)}: Error filtering valid scope boxes — {ex.Message}");
                        ProjectData.ClearProjectError();
                    }

                    SolveTrueScopeBoxOptions(doc, OptSels, ScopeBoxOptsToProcess, null, false);

                    // object options
                    if (_docInformation.ObjectOptions is not null && _docInformation.ObjectOptions.Count >= 1)
                        SolveObjectOptions(doc, OptSels, _docInformation.ObjectOptions);

                    // property options
                    if (_docInformation.PropertyOptions != null)
                        SolvePropertyOptions(doc, OptSels, _docInformation.PropertyOptions);

                    // text options
                    if (_docInformation.TextOptions != null && _docInformation.TextOptions.Count >= 1)
                        SolveTextOptions(doc, OptSels, _docInformation.TextOptions);

                    // batch property options
                    if (_docInformation.BatchPropertyOptions != null && _docInformation.BatchPropertyOptions.Count >= 1)
                        SolveBatchPropertyOptions(doc, OptSels, _docInformation.BatchPropertyOptions);

                    // Regenerates so the dimensioning calls see geometry updated by the option
                    // passes above.
                    doc.Regenerate();
                    AutoDimTools.AddIntAutoDims(doc, _docInformation.Intdimviews);
                    AutoDimTools.AddExtAutoDims(doc, OptSels, _docInformation.Extdimviews);

                    var optselsToUse = GarbeRenXml.GetOptSels(lspecfile, true);
                    if (optselsToUse is not null)
                    {
                        // create a collection of sheet numbers to avoid duplicates and get a unique sheet number when duplicated
                        var existingSheetsByNumber = SheetTools.GetExistingSheetsByNumber(doc);
                        // Seeding the set with every code from the lspec file keeps generated
                        // numbers clear of codes about to be created. For example, with an
                        // existing sheet A1 and codes A1 and B2, the old A1 is renumbered to
                        // something outside both sets before a new A1 is made.
                        var existingSheetNumbers = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                        foreach (OptSel selection in optselsToUse)
                            existingSheetNumbers.Add(selection.Code);

                        foreach (OptSel selection in optselsToUse)
                        {
                            try
                            {
                                // check if selection.Code sheet exists and rename it
                                if (existingSheetsByNumber.ContainsKey(selection.Code))
                                {
                                    var existingSheet = existingSheetsByNumber[selection.Code];

                                    var sheetNumber = SheetTools.GetUniqueSheetNumber(existingSheetsByNumber, existingSheetNumbers, selection.Code);
                                    existingSheet.SheetNumber = sheetNumber;

                                    // Moves the renamed sheet to its new key so later lookups stay
                                    // consistent.
                                    existingSheetsByNumber.Remove(selection.Code);
                                    existingSheetsByNumber[sheetNumber] = existingSheet;
                                }

                                // create a new sheet
                                var newSheet = ViewSheet.Create(doc, ElementId.InvalidElementId);
                                newSheet.SheetNumber = selection.Code;
                                // Registering the new sheet means a duplicate code later in the
                                // list finds it and renumbers it first.
                                existingSheetsByNumber[selection.Code] = newSheet;
                                newSheet.Name = selection.Name;

                                // set the sorting and subsorting
                                if (newSheet.GetParameters("Sheet Sort").Count > 0)
                                    newSheet.GetParameters("Sheet Sort")[0].Set("OPTION SELECTIONS");
                                if (newSheet.GetParameters("Sheet Subsort").Count > 0)
                                    newSheet.GetParameters("Sheet Subsort")[0].Set("STANDARD OPTIONS");
                                                                
                                // flag whether the option of this sheet is selected
                                if (newSheet.GetParameters("IsOptionSelected").Count > 0)
                                {
                                    // Flagged 1 when the code appears in OptSels
                                    // (case-insensitive), 0 otherwise.
                                    var matchingSelections = from osStmp in OptSels
                                        where string.Compare(osStmp.Code, selection.Code, StringComparison.OrdinalIgnoreCase) == 0
                                        select osStmp;
                                    if (matchingSelections.Count() > 0)
                                        newSheet.GetParameters("IsOptionSelected")[0].Set(1);
                                    else
                                    {
                                        newSheet.GetParameters("IsOptionSelected")[0].Set(0);
                                    }
                                }

                                if (newSheet.GetParameters("IsGarbeRenOption").Count > 0)
                                    newSheet.GetParameters("IsGarbeRenOption")[0].Set(1);
                            }
                            catch (Exception ex)
                            {
                                // A failing sheet is recorded but does not stop the loop or the
                                // transaction.
                                var sheetError = ex;
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(sheetError.StackTrace, $"Unable to create Option Selection Sheet: {selection.Code}"));
                                Logger.LogWarning(sheetError);
                                ProjectData.ClearProjectError();
                            }
                        }
                    }

                    // add a table of the selected options
                    if (ProjectTools.IsFamilyLoaded(doc, "Selected Options List"))
                    {
                        var OptSelsToUse = optselsToUse != null ? optselsToUse.ToList() : new List<OptSel>();
                        SelectedOptionsListTools.SolveTableOptions(doc, OptSels, OptSelsToUse);
                    }

                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // Any exception before Commit leaves the transaction uncommitted, so disposing
                    // it rolls back every option change. The group still assimilates, and detail
                    // collect and purge still run.
                    var error = ex;
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(error.StackTrace, $"Error solving project : {error.Message}"));
                    Logger.LogError(nameof(SolveProject), error);
                    ProjectData.ClearProjectError();
                }
            }

            // collect and purge details when requested
            if (CollectDetails)
            {
                SolveCollectDetails(doc, lspecfile, sourceDocForRevitLink, uiApp);
                SolvePurgeDetails(doc, lspecfile, uiApp);
            }
            transactionGroup.Assimilate();
        }
        // Runs the PostSolve_PreMirror phase once the group has closed.
        if (ExecRoutines && !IsPreviewSolve)
            ExecuteSolveRoutines(doc, file, OptSels, routines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PreMirror);
    }

    /// <summary>
    /// Delegates to ExportProjectViews only when an OptSet is given and the flattened-sheets or
    /// sheets-by-element project setting is on; otherwise it returns without exporting.
    /// </summary>
    public static void ExportDWG(string lspecfile, Document doc, bool Mirror, OptSet ost, List<ViewModel> ExportViews, RevitProjectFile rpf, FileInfo fiRedirectedSolveFile = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportDWG)}");
        if (ost == null)
            return;
        var masterSetSettings = new MasterSetSettings(doc);
        var flattenedSheets = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
        var boolProjectSetting = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema());
        if (!flattenedSheets && !boolProjectSetting)
        {
            return;
        }
        ExportProjectViews(lspecfile, doc, ost, ExportViews, Mirror, rpf, fiRedirectedSolveFile);
    }
}
