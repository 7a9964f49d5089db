using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Policy;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Media3D;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;

using FailureMessage = GarbeRen.Common.Models.FailureMessage;
using Line = Autodesk.Revit.DB.Line;
using View = Autodesk.Revit.DB.View;



namespace GarbeRen.Revit;

/// <summary>
/// A set of tools for the GarbeRen solver. 
/// </summary>
public sealed partial class SolveTools
{
    private static ExternalEvent _continueAfterCommandEvent;



    /// <summary>
    /// Resest the view section markers from the view selector
    /// </summary>
    public static object ResetViewMarkersFromViewSelector(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ResetViewMarkersFromViewSelector)}");


        using var tx = new Transaction(doc, "Reset Views");
        tx.Start();

        ResetViewSectionMarkers(doc);

        tx.Commit();


        return null;
    }



    /// <summary>
    /// Finds a valid view from which a GarbeRen model can be solved. If no valid solver view
    /// can be found, the project cannot be solved.
    /// </summary>
    public static View FindValidSolveView(Document doc, List<OptSel> OptSels)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(FindValidSolveView)}");


        var entity = SchemaProvider.ObjectOptionSchema();

        // Try to find a suitable view
        var views = new FilteredElementCollector(doc)
            .OfCategory(BuiltInCategory.OST_Views)
            .Select(v => (View)v)
            .Where(v => !v.IsTemplate);

        foreach (var v in views)
        {
            var vEntity = ElementDaoFactory.Create(v);
            // If the view has an object option, can it be solved?
            if (!vEntity.GetEntity(entity).IsValid() ||
                vEntity.GetEntity(entity).IsValid() && OptionRule.SolveRule(OptSels, OptionTools.GetObjectOption(v).Rule))
            {
                return v;
            }
        }

        // Null means every view would be removed by its option rule; SolveProject stops before
        // changing anything in that case.
        return null;
    }



    /// <summary>
    /// Reloads the model links in a project
    /// </summary>
    public static void ReloadModelLink(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReloadModelLink)}");


        var fec = new FilteredElementCollector(doc);
        fec.OfClass(typeof(RevitLinkType));

        foreach (RevitLinkType rlt in fec)
        {
            // Only loaded top-level links are reloaded; nested links come with their parent, and
            // an unloaded link is left as it is.
            if (rlt.IsNestedLink == false 
                && rlt.GetLinkedFileStatus() == LinkedFileStatus.Loaded)
            {
                try
                {
                    rlt.Reload();
                }
                catch (Exception e)
                {
                    Logger.LogWarning(e);
                }
            }
        }
    }



    /// <summary>
    /// Mirror Revit Project For Cloud Solver
    /// </summary>
    public static void MirrorCloudRevitLink(Document doc, ProjectSettings ps)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MirrorCloudRevitLink)}");


        try
        {
            // Select all elements
            var fec = new FilteredElementCollector(doc);
            fec.WhereElementIsNotElementType();

            // only mirror unpinned Revit links
            var sourceMirrorIds = new List<ElementId>();
            foreach (var el in fec)
            {
                // don't mirror pinned elements (typically shear walls)
                if (el.Pinned)
                    continue;

                // The category is matched by its raw id, and pinned instances were skipped above,
                // so only unpinned link instances get mirrored.
                if (el.Category == null || el.Category.Id.Value != -2001352) // OST_RvtLinks
                    continue;

                sourceMirrorIds.Add(el.Id);
            }


            // Create a mirror plane, this is a plane in 3D space.
            Plane MirrorPlane;

            // Rotated plans are mirrored across the XZ plane (normal along Y), others across the
            // YZ plane (normal along X); both planes pass through the origin.
            if (ps.IsRotatedPlan == true)
                MirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(0, 1, 0), new XYZ(0, 0, 0));
            else
                MirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(1, 0, 0), new XYZ(0, 0, 0));

            // Do mirroring in one transaction.
            using Transaction t = new Transaction(doc, "mirror all");

            t.Start();

            // Passing false moves the originals rather than leaving copies behind.
            ElementTransformUtils.MirrorElements(doc, sourceMirrorIds, MirrorPlane, false);

            t.Commit();
        }
        catch (Exception ex)
        {
            // Failures go into the shared status list instead of propagating, so the caller goes
            // on and reads Failed afterwards.
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Mirror Project Failed: " + ex.Message));
            Logger.LogError(nameof(MirrorCloudRevitLink), ex);
        }
    }


    ///<summary>
    /// Solve Project For Cloud Solver
    /// </summary>
    public static void SolveCloudProjectPartial(Document doc, string lspecfile, bool Mirror, bool CollectDetails = false, Document sourceDocForRevitLink = null)
    { 
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveCloudProjectPartial)}");

        ReloadModelLink(doc);

        var ps = GarbeRenXml.GetProjectSettings(lspecfile);

        // Group assimilation merges the detail transactions into one undo entry before the model
        // is synchronized or saved.
        using (var tg = new TransactionGroup(doc, "Solve Cloud Project"))
        {
            tg.Start();

            if (CollectDetails)
            {
                SolveCollectDetails(doc, lspecfile, sourceDocForRevitLink);
                SolvePurgeDetails(doc, lspecfile);
            }

            tg.Assimilate();
        }

        // Workshared models must be synchronized with central; a non-workshared model is saved to
        // the cloud instead.
        if (doc.IsWorkshared)
            SynchronizeWithCentral(doc);
        else
            doc.SaveCloudModel();
    }


    /// <summary>
    /// Primary Revit project solver for GarbeRen
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="lspecfile"></param>
    /// <param name="OptSels"></param>
    /// <param name="Mirror"></param>
    /// <param name="ExecRoutines"></param>
    /// <param name="ost"></param>
    /// <param name="rpf"></param>
    /// <param name="ExportViews"></param>
    /// <param name="IsPreviewSolve"></param>
    /// <param name="CollectDetails"></param>
    public static void SolveProject(Document doc,
                                    string lspecfile,
                                    List<OptSel> OptSels,
                                    bool Mirror,
                                    bool ExecRoutines,
                                    OptSet ost = null,
                                    RevitProjectFile rpf = null,
                                    List<ViewModel> ExportViews = null,
                                    bool IsPreviewSolve = false,
                                    bool CollectDetails = false,
                                    Document sourceDocForRevitLink = null,
                                    UIApplication uiApp = null,
                                    SolveItems _docInformation = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveProject)}");

        var ps = GarbeRenXml.GetProjectSettings(lspecfile);
        var uiDoc = new UIDocument(doc);

        var iniDoc = doc;
        string pathNameIniDoc = doc.PathName;

        var deletedElements = new List<ElementId>();

        // Without the collected solve information nothing can be solved, so the failure is
        // recorded and the document stays untouched.
        if (_docInformation == null)
        {
            // INITIAL LOAD ERROR

            var _message = "Error collecting solve information. Please ensure the source project is not open by other users, and the file is not too large or complex.";

            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving project : {_message}"));
            return;
        }

        AddUniqueElements(ref deletedElements, _docInformation.DeletedElements, doc);

        var _scopeBoxOpts = new List<ScopeBoxOpt>();
        _scopeBoxOpts.AddRange(_docInformation.ScopeBoxOpts);

        // Insure there's always something we can solve for the object
        var IsAlwaysOption = OptSels.Where(osTmp => string.Compare(osTmp.Code.ToLower(), "ALWAYS".ToLower(), StringComparison.Ordinal) == 0);
        if (IsAlwaysOption.Count() < 1)
            OptSels.Add(new OptSel("ALWAYS", "Always", false));

        // MIRROR is added only for a mirrored solve, so rules keyed on it evaluate true only then.
        if (Mirror)
        {
            // insure there's always something we can solve for
            var IsMirrored = OptSels.Where(osTmp => string.Compare(osTmp.Code.ToLower(), "MIRROR".ToLower(), StringComparison.Ordinal) == 0);
            if (IsMirrored.Count() < 1)
                OptSels.Add(new OptSel("MIRROR", "", false));
        }


        var fiRedirectedSolveFile = new FileInfo(lspecfile);

        // start off solving by executing any pre-solve routines that are assigned to specific options
        var dicRoutines = new List<RevitSolveRoutine>();
        dicRoutines = SettingTools.GetSolveRoutines(lspecfile);

        // Pre-solve routines run before any link or view change, and never for a preview solve.
        if (ExecRoutines && !IsPreviewSolve)
            ExecuteSolveRoutines(doc, fiRedirectedSolveFile, OptSels, dicRoutines, RevitSolveRoutine.SolveRoutinePhase.PreSolve);


        var RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
        var FileOpts = OptionTools.GetLinkedFileOptions(doc, null, null);

        // Linked file options are resolved outside the transaction group because link reloads
        // cannot run inside an open transaction.
        if (IsPreviewSolve == false)
            SolveLinkedFileOptions(doc,
                                   OptSels,
                                   lspecfile,
                                   RevitLinks,
                                   FileOpts,
                                   IsPreviewSolve,
                                   ost,
                                   Mirror,
                                   uiApp);



        using (var tg = new TransactionGroup(doc, "Solve Project"))
        {
            tg.Start();

            // find the first valid view to solve
            var goodView = FindValidSolveView(doc, OptSels);
            // Returning here leaves the group unassimilated, so disposing it rolls back anything
            // started inside it.
            if (goodView == null)
            {
                MessageBox.Show("Cannot solve, all Views would be deleted.", "Cannot Solve", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }


            using (var transaction1 = new Transaction(doc, "Solve Project"))
            {
                try
                {
                    transaction1.Start();

                    // step 1 - make sure we clear out the option labels from the help preview solve before solving
                    if (IsPreviewSolve)
                        OptionLabelTools.DeleteAllOptionLabels(doc);

                    // step 2 - try to delete extraneous views (calls SolveFalseScopeBoxOptions later)
                    if (_docInformation.ScopeBoxOpts != null)
                        deletedElements.AddRange((List<ElementId>)ProjectTools.DeleteMasterSetViews(doc, IsPreviewSolve));


                    // step 3 - reset the section markers
                    ResetViewSectionMarkers(doc);


                    // step 4 - solve the element workset options
                    if (doc.IsWorkshared)
                        SolveWorksetOptions(doc, OptSels);


                    // step 4 - solve the global parameter options
                    SolveGlobalParameterOptions(doc, OptSels);


                    // drop scope box options whose scope box is no longer valid in the document
                    var _removeInvalidScopeBoxOpts = _docInformation.ScopeBoxOpts.Where(sbo => !sbo.ScopeBox.IsValidObject).ToList();

                    // Scope boxes deleted since collection would throw on access later, so they
                    // are dropped from the list first.
                    if (_removeInvalidScopeBoxOpts.Count > 0)
                    {
                        foreach (var sbo in _removeInvalidScopeBoxOpts)
                        {
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolveProject)}: Scope box option is no longer valid in the document — skipping.");
                            _docInformation.ScopeBoxOpts.Remove(sbo);
                            _scopeBoxOpts.Remove(sbo);
                        }
                    }


                    var _trueScopeBoxOptsUX = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, false, true);

                    // Only collected options whose scope box is currently false go to the
                    // false-option pass; the Except below keeps the rest for the advance-option
                    // step.
                    var _scopeBoxOpts_1 = _docInformation.ScopeBoxOpts.Where(_el => _trueScopeBoxOptsUX.Select(sb => sb.ScopeBox.Id).Contains(_el.ScopeBox.Id)).ToList();


                    // step 5 - remove unnecessary scope boxed when applicable, while making a valid list of true scope box options for the next step
                    SolveFalseScopeBoxOptions(doc, OptSels, _scopeBoxOpts_1, deletedElements);
                    // modify the List<ScopeBoxOpt> list to remove the elements that were deleted by the SolveFalseScopeBoxOptions function and get true options
                    _scopeBoxOpts = _scopeBoxOpts.Except(_scopeBoxOpts_1).ToList();

                    // step 6 - transform scope boxes
                    if (_docInformation.TransformOptions != null && _docInformation.TransformOptions.Count >= 1)
                        SolveTransformOptions(doc, OptSels, _docInformation.TransformOptions);


                    // step 7 - solve the advance option for true scope boxes
                    var _trueScopeBoxOpts = new List<ScopeBoxOpt>();

                    // A bad rule code in one scope box would otherwise abort the whole
                    // transaction; on error the true list stays empty and solving continues.
                    try
                    {
                        var _scopeBoxOpts_2 = _scopeBoxOpts.Where(sb => sb.AdvanceOption && OptionRule.SolveRule(OptSels, OptionTools.GetScopeBox(doc, sb.RuleCode).Rule)).ToList();

                        _trueScopeBoxOpts.AddRange(_scopeBoxOpts_2);
                    }
                    catch (Exception _e)
                    {
                        Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolveProject)}: Error filtering valid scope boxes — {_e.Message}");
                    }


                    // step 8 - solve true scope boxes
                    SolveTrueScopeBoxOptions(doc, OptSels, _trueScopeBoxOpts, null, false);


                    // step 9 - object options
                    if (_docInformation.ObjectOptions != null && _docInformation.ObjectOptions.Count >= 1)
                        SolveObjectOptions(doc, OptSels, _docInformation.ObjectOptions);

                    // step 10 - property options
                    if (_docInformation.PropertyOptions != null)
                        SolvePropertyOptions(doc, OptSels, _docInformation.PropertyOptions);

                    // step 11 - text options
                    if (_docInformation.TextOptions != null && _docInformation.TextOptions.Count >= 1)
                        SolveTextOptions(doc, OptSels, _docInformation.TextOptions);


                    // step 12 - batch property options
                    if (_docInformation.BatchPropertyOptions != null && _docInformation.BatchPropertyOptions.Count >= 1)
                        SolveBatchPropertyOptions(doc, OptSels, _docInformation.BatchPropertyOptions);


                    // step 13 - re-generate the document, so it's like it was closed and re-opened
                    doc.Regenerate();


                    //////////////////////
                    // AUTO DIMENSIONING 
                    //////////////////////

                    //  ADD INTERNAL AUTO DIMENSIONS
                    AutoDimTools.AddIntAutoDims(doc, _docInformation.Intdimviews);

                    // - ADD EXTERNAL AUTO DIMENSIONS
                    AutoDimTools.AddExtAutoDims(doc, OptSels, _docInformation.Extdimviews);

                    // - HANDLE OPTION SELECTIONS SHEETS
                    ObservableCollection<OptSel> _OptSels = GarbeRenXml.GetOptSels(lspecfile, true);


                    if (_OptSels != null)
                    {
                        var viewsByNumber = SheetTools.GetExistingSheetsByNumber(doc);
                        var usedNumbers = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                        // Reserve all option codes so a bumped sheet never takes one of them
                        foreach (var optSel in _OptSels)
                            usedNumbers.Add(optSel.Code);

                        foreach (OptSel optSel in _OptSels)
                        {
                            try
                            {
                                // Free up the desired number by moving any sheet that already holds it
                                if (viewsByNumber.ContainsKey(optSel.Code))
                                {
                                    // The displaced sheet is re-keyed under its new number so
                                    // later option codes see it as taken, and usedNumbers keeps
                                    // the bump from landing on any option code.
                                    var existing = viewsByNumber[optSel.Code];
                                    var bumpTo = SheetTools.GetUniqueSheetNumber(viewsByNumber, usedNumbers, optSel.Code);
                                    existing.SheetNumber = bumpTo;
                                    viewsByNumber.Remove(optSel.Code);
                                    viewsByNumber[bumpTo] = existing;
                                }

                                // Each option code gets a fresh sheet with no title block; a sheet
                                // that held the code was moved aside first, so the number
                                // assignment below cannot clash.
                                var sheet = ViewSheet.Create(doc, ElementId.InvalidElementId);
                                sheet.SheetNumber = optSel.Code;
                                viewsByNumber[optSel.Code] = sheet;

                                sheet.Name = optSel.Name;

                                if (sheet.GetParameters("Sheet Sort").Count > 0)
                                    sheet.GetParameters("Sheet Sort")[0].Set("OPTION SELECTIONS");

                                if (sheet.GetParameters("Sheet Subsort").Count > 0)
                                    sheet.GetParameters("Sheet Subsort")[0].Set("STANDARD OPTIONS");

                                if (sheet.GetParameters("IsOptionSelected").Count > 0)
                                {
                                    // Matching here is case-insensitive, same as the ALWAYS and
                                    // MIRROR checks, so a sheet is flagged selected when any
                                    // chosen option shares its code ignoring case.
                                    var filteredOSs = OptSels.Where(os => string.Compare(
                                        os.Code.ToLower(), optSel.Code.ToLower()) == 0);

                                    if (filteredOSs.Count() > 0)
                                        sheet.GetParameters("IsOptionSelected")[0].Set(1);
                                    else
                                        sheet.GetParameters("IsOptionSelected")[0].Set(0);
                                }

                                if (sheet.GetParameters("IsGarbeRenOption").Count > 0)
                                    sheet.GetParameters("IsGarbeRenOption")[0].Set(1);
                            }
                            catch (Exception e)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, $"Unable to create Option Selection Sheet: {optSel.Code}"));
                                Logger.LogWarning(e);
                            }
                        }
                    }


                    // - Solve Selected Options List OPTION SCHEDULE
                    if (ProjectTools.IsFamilyLoaded(doc, "Selected Options List"))
                    {
                        List<OptSel> _optsels;

                        if (_OptSels != null)
                            _optsels = _OptSels.ToList();
                        else
                            _optsels = new List<OptSel>();

                        SelectedOptionsListTools.SolveTableOptions(doc, OptSels, _optsels);
                    }


                    // Any exception before this commit leaves transaction1 uncommitted; disposing
                    // it rolls back every step, and the failure is only recorded.
                    transaction1.Commit();
                }
                catch (Exception ex)
                {
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Error solving project : {ex.Message}"));
                    Logger.LogError(nameof(SolveProject), ex);
                }
            }

            // COLLECT DETAILS
            if (CollectDetails)
            {
                SolveCollectDetails(doc, lspecfile, sourceDocForRevitLink, uiApp);
                SolvePurgeDetails(doc, lspecfile, uiApp);
            }

            tg.Assimilate();
        }

        // Post-solve routines run after the group closes, so they see the committed model; they
        // also run when the solve transaction failed.
        if (ExecRoutines && !IsPreviewSolve)
            ExecuteSolveRoutines(doc, fiRedirectedSolveFile, OptSels, dicRoutines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PreMirror);
    }



    /// <summary>
    /// Perform GarbeRen solver export of DWG views 
    /// </summary>
    public static void ExportDWG(string lspecfile, Document doc, bool Mirror, OptSet ost, List<ViewModel> ExportViews, RevitProjectFile rpf, FileInfo fiRedirectedSolveFile = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportDWG)}");

        //////////////////////
        // EXPORT PROJECT TO DWG
        //////////////////////

        if (ost == null)
            return;

        var msSettings = new Views.MasterSetSettings(doc);

        // - CHECK FLAT SHEET GENERATION AND SHEET ELEMENT BY LABELS
        var FlattenedSheetsChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
        var SheetsByGroupSelectedChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema());



        // Export happens only when flattened sheets or sheets-by-element is enabled in the project
        // settings.
        if (FlattenedSheetsChecked == false && SheetsByGroupSelectedChecked == false)
            return;


        ExportProjectViews(lspecfile, doc, ost, ExportViews, Mirror, rpf, fiRedirectedSolveFile);
    }
}
