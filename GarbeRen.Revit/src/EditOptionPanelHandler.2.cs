/*
 * Runs Revit-side work for the edit options panel as an external event handler. The panel fills
 * the public fields (request plus whichever inputs that request reads) and raises the event, and
 * Execute then branches on request within Revit's API context. RefreshMainPage finds the
 * document's lspec XML and either clears the panel's collections or reloads them through
 * ClearPanelCollections and LoadOptionCollections, then reads the stored auto-generate-code
 * setting from the project information element. Option set renames run file renaming, view updates
 * in one transaction, and link path updates, in that order. After each request Execute clears the
 * panel's waiting flag and both batch rename lists.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The public fields are inputs shared between the panel that sets them and Execute that reads
    /// them; only the ones the chosen request uses need to be set.
    /// </summary>
    public class EditOptionPanelHandler : IExternalEventHandler
    {
        /// <summary>
        /// Chooses the branch in Execute; a value matching no branch does nothing except the reset
        /// at the end of Execute.
        /// </summary>
        public EditOptionsPanelRequest request;
        public EditOptionsPanel dpEditOptions;
        /// <summary>
        /// FindRule and ReplaceRule are read by the FindReplace request and are also passed into
        /// the Pipeline option sync.
        /// </summary>
        public string FindRule = "";
        public string ReplaceRule = "";
        /// <summary>
        /// Single-rename inputs for the RenameOptionSet request.
        /// </summary>
        public OptSet OldOptSet = null;
        public OptSet NewOptSet = null;
        /// <summary>
        /// Written to the project by SaveAutoGenerateCode, and overwritten by RefreshMainPage when
        /// the stored value matches one of the three enum names.
        /// </summary>
        public EnumAutoGenerateCode InitAutoGenerateCode;
        /// <summary>
        /// OldOptSets and NewOptSets are paired by index, so NewOptSets needs at least as many
        /// entries as OldOptSets; both are cleared at the end of Execute and must be refilled
        /// before each batch request.
        /// </summary>
        public List<OptSet> OldOptSets = [];
        public List<OptSet> NewOptSets = [];
        /// <summary>
        /// Used only by the batch rename branch to show its completion message.
        /// </summary>
        public BatchAddEditOptSet dgBatchAddEditOptSet;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{request.ToString()}");
            var uiDoc = app.ActiveUIDocument;
            var doc = uiDoc.Document;
            try
            {
                if (request == EditOptionsPanelRequest.RefreshMainPage)
                {
                    Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{nameof(EditOptionsPanelRequest.RefreshMainPage)}.0");
                    RefreshMainPage(doc);
                }
                else if (request == EditOptionsPanelRequest.FindReplace)
                {
                    Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{nameof(EditOptionsPanelRequest.FindReplace)}.Started", new { FindRule, ReplaceRule });
                    // The panel is refreshed before the rules are applied, so the find/replace
                    // runs with the panel loaded from the current lspec file.
                    RefreshMainPage(doc);
                    ProjectTools.FindReplaceOptionRules(app, FindRule, ReplaceRule);
                    Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{nameof(EditOptionsPanelRequest.FindReplace)}.Completed");
                }
                else if (request == EditOptionsPanelRequest.RenameOptionSet)
                {
                    Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{nameof(EditOptionsPanelRequest.RenameOptionSet)}.0");
                    RenameOptionSet(doc, OldOptSet, NewOptSet);
                }
                else if (request == EditOptionsPanelRequest.RenameOptionSets)
                {
                    // The progress window is sized to the number of renames, and its own
                    // SolveHandler and ExternalEvent are attached to it. Setting Owner to Revit's
                    // main window handle parents this WPF window to Revit before the non-modal
                    // Show.
                    var solveMultipleProjects = new SolveMultipleProjectsProgress(OldOptSets.Count);
                    var solveHandler = new SolveHandler();
                    var exEvent = ExternalEvent.Create(solveHandler);
                    solveMultipleProjects.m_Handler = solveHandler;
                    solveMultipleProjects.m_ExEvent = exEvent;
                    var solveMultipleProjects_InteropHelper = new WindowInteropHelper(solveMultipleProjects);
                    solveMultipleProjects_InteropHelper.Owner = app.MainWindowHandle;
                    solveMultipleProjects.Show();

                    // Renames run one after another inside this Execute call. After each one the
                    // elapsed time and count are updated and WakeUp is called, so three pairs
                    // advance CurrentValue from 0 to 3.
                    for (int i = 0; i <= OldOptSets.Count - 1; i++)
                    {
                        RenameOptionSet(doc, OldOptSets[i], NewOptSets[i]);
                        solveMultipleProjects.ElapsedTime = DateAndTime.Now.Subtract(solveMultipleProjects.StartTime);
                        solveMultipleProjects.CurrentValue += 1;
                        solveMultipleProjects.WakeUp();
                    }

                    // Reached only if every rename returned; an exception jumps to the outer
                    // catch, leaving IsSolving unchanged and showing no completion message.
                    solveMultipleProjects.IsSolving = false;
                    dgBatchAddEditOptSet.ShowCompletionMessage(true);
                }
                else if (request == EditOptionsPanelRequest.IsPipelineLinked)
                {
                }
                else if (request == EditOptionsPanelRequest.SyncPipelineOpts)
                {
                    // Set only after SyncPipelineOptions returns, so the panel refresh at the end
                    // of this branch is skipped on any failure or warning path.
                    var hasSynced = false;
                    try
                    {
                        // Any exception from here through the sync is caught by the inner catch,
                        // which shows a generic message and logs a warning instead of reaching the
                        // outer critical log.
                        IEntityDao entityInfo = PCONTools.GetPipelineInfoEntity(doc);
                        long assetId = PCONTools.GetPipelineAssetId(entityInfo);
                        string assetNumber = PCONTools.GetPipelineAssetCode(entityInfo);
                        string assetName = PCONTools.GetPipelineAssetName(entityInfo);
                        string assetType = PCONTools.GetPipelineAssetType(entityInfo);
                        // The asset type must equal "House" exactly (case-sensitive), and it is
                        // checked before the asset id.
                        if (assetType != "House")
                        {
                            MessageBox.Show("Project must be linked to a Pipeline House Asset to import options.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                        else if (assetId > 0)
                        {
                            var pipelineOptions = PCONTools.GetPipelineOpts(assetId);
                            if (pipelineOptions.Count > 0)
                            {
                                // The same lspec path feeds the selection grid, the option groups,
                                // the existing OptSels and the final sync call.
                                string lspecPath = GarbeRenDefaults.GetGarbeRenXML(doc);
                                var dg = new PipelineOptionSyncSelection(pipelineOptions, lspecPath);
                                dg.PipelineHouseName = assetName;
                                dg.PipelineHouseNumber = assetNumber;

                                // Load project's OptGroups and OptSels into the grid
                                var optGroups = GarbeRenXml.GetOptGroups(lspecPath, null, null, true);
                                dg.OptGroups = optGroups;
                                dg.LspecFile = lspecPath;

                                // A null result becomes an empty list on the grid so the Where
                                // filters below can run, while each Pipeline model gets the raw
                                // result.
                                var lspecOptSels = GarbeRenXml.GetOptSels(lspecPath, true);
                                if (lspecOptSels != null)
                                    dg.ExistingOptSels = lspecOptSels;
                                else
                                    dg.ExistingOptSels = [];

                                // Counts Pipeline options flagged as unaligned; a non-zero count
                                // drives the error message and shows the Replace Option column.
                                var misaligned = 0;
                                foreach (var pom in dg.PipelineOptModels)
                                {
                                    pom.OptionGroups = optGroups;
                                    pom.OptSels = lspecOptSels;
                                    // Reset so Abbreviation only carries a value when a code match
                                    // is found below.
                                    pom.Abbreviation = "";

                                    // Alignment check: compare GarbeRen option code vs Pipeline structural model name
                                    var garberenOptSels = dg.ExistingOptSels.Where(os => os.Code == pom.PipelineStructuralOptionModel.Name).Select(os => os);
                                    // A Pipeline option counts as existing when some project
                                    // OptSel has a Code equal to the structural model Name. The
                                    // first match supplies the abbreviation, and its group's name
                                    // picks SelOptionGroup, which is null if no loaded group has
                                    // that name.
                                    if (garberenOptSels.Count() > 0)
                                    {
                                        pom.IsExisting = true;
                                        var targetOptGroups = pom.OptionGroups.Where(og => og.Name == garberenOptSels.ElementAtOrDefault(0).OptGroup.Name).Select(og => og);
                                        pom.SelOptionGroup = targetOptGroups.ElementAtOrDefault(0);
                                        pom.Abbreviation = garberenOptSels.ElementAtOrDefault(0).Abbr;
                                    }

                                    // Unaligned means a project OptSel whose non-empty name
                                    // matches the Pipeline description case-insensitively but
                                    // whose Code differs. For example, model Name "A1" with
                                    // description "Deck" against an OptSel with Code "B2" and Name
                                    // "deck" is flagged and increments misaligned. One option can
                                    // be both existing and unaligned.
                                    var pipelineOptSels = dg.ExistingOptSels.Where(os => os.Name != "" && os.Name.ToLower() == pom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower() && os.Code != pom.PipelineStructuralOptionModel.Name).Select(os => os);
                                    if (pipelineOptSels.Count() > 0)
                                    {
                                        pom.IsUnaligned = true;
                                        misaligned += 1;
                                        // Preselects the first OptSel whose name matches the
                                        // unaligned OptSel's name case-insensitively.
                                        foreach (OptSel optSel in pom.OptSels)
                                        {
                                            if (optSel.Name.ToLower() == pipelineOptSels.ElementAtOrDefault(0).Name.ToLower())
                                            {
                                                pom.SelOptSel = optSel;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        pom.IsUnaligned = false;
                                    }
                                }

                                // The column is found by its header text, so changing the "Replace
                                // Option" header stops it from being toggled. With 2 unaligned
                                // options the message reads "( 2 ) options in Pipeline may have
                                // unaligned option codes with GarbeRen."
                                if (misaligned > 0)
                                {
                                    dg.ErrorMessage = "( " + misaligned + " ) options in Pipeline may have unaligned option codes with GarbeRen.";
                                    foreach (DataGridColumn col in dg.dgPipelineOptions.Columns)
                                    {
                                        if ((col.Header).ToString() == "Replace Option")
                                        {
                                            col.Visibility = Visibility.Visible;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    dg.ErrorMessage = "";
                                    foreach (DataGridColumn col in dg.dgPipelineOptions.Columns)
                                    {
                                        if ((col.Header).ToString() == "Replace Option")
                                        {
                                            col.Visibility = Visibility.Hidden;
                                            break;
                                        }
                                    }
                                }
                                // Keeps a copy of the message computed here on the grid.
                                dg.Bk_ErrorMessage = dg.ErrorMessage;

                                // doc is passed by reference, so the refresh after this branch
                                // uses whatever document the sync leaves in it.
                                PCONTools.SyncPipelineOptions(dg, optGroups, lspecPath, FindRule, ReplaceRule, app, ref doc);
                                hasSynced = true;
                            }
                            else
                            {
                                MessageBox.Show("No Pipeline options found for the linked house. Please verify that options have been associated to the house in Pipeline.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                            }
                        }
                        else
                        {
                            MessageBox.Show("Unable to get house options from Pipeline.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Unable to get linked Pipeline house information.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        Logger.LogWarning(ex);
                    }
                    if (hasSynced) RefreshMainPage(doc);
                }
                else if (request == EditOptionsPanelRequest.SaveAutoGenerateCode)
                {
                    // The setting lives on the first project information element. Any existing
                    // entity is deleted before a new one is written, all inside one transaction.
                    // Value holds the enum name, which is the form the switch in RefreshMainPage
                    // parses back.
                    var headerCollector = new FilteredElementCollector(doc);
                    headerCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
                    var element = headerCollector.ElementAtOrDefault(0);
                    var elementDao = ElementDaoFactory.Create(element);
                    using (var transaction = new Transaction(doc, "Save Setting"))
                    {
                        transaction.Start();
                        if (elementDao.GetEntity(SchemaProvider.AutoGenerateCodeSchema()).IsValid())
                            elementDao.DeleteEntity(SchemaProvider.AutoGenerateCodeSchema());
                        var entity = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.AutoGenerateCodeSchema());
                        entity.Set<string>("Value", InitAutoGenerateCode.ToString());
                        elementDao.SetEntity(entity);
                        transaction.Commit();
                    }
                    Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(EditOptionsPanelRequest.SaveAutoGenerateCode)} set to {InitAutoGenerateCode}");
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(EditOptionPanelHandler)}.Execute", ex);
            }
            dpEditOptions.WaitingForRevit = false;
            OldOptSets.Clear();
            NewOptSets.Clear();
        }

        /// <summary>
        /// Used for single renames and for each pair in a batch. Files and directories are renamed
        /// first, then views and export codes are updated in their own transaction, then link type
        /// paths are updated.
        /// </summary>
        private void RenameOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(RenameOptionSet)}");

            // Rename actual zip files and lgspec config files.
            // These need to rename regardless of save/sync so that
            // any options edits are reflected to the option zips
            FileTools.RenameOptionSetFilesAndDirectory(doc, oldOptionSet, newOptionSet);

            // Update views and export view codes for the renamed option set
            UpdateViewsForRenamedOptionSet(doc, oldOptionSet, newOptionSet);

            // Update Revit link path to reflect new option set code
            LinkTools.UpdateRevitLinkTypePaths(doc, oldOptionSet, newOptionSet);
        }

        /// <summary>
        /// All four steps share one transaction, so a throw before Commit disposes it uncommitted
        /// and Revit rolls back the view and link metadata changes from this call. The file renames
        /// done earlier in RenameOptionSet are outside this transaction.
        /// </summary>
        private void UpdateViewsForRenamedOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(UpdateViewsForRenamedOptionSet)}");

            // Get document entity information to check for master set setup
            var es = SchemaProvider.MasterSetViewMappingSchema();
            var headerCollector = new FilteredElementCollector(doc);
            headerCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            var element = headerCollector.ElementAtOrDefault(0);
            var elementDao = ElementDaoFactory.Create(element);
            using (var transaction = new Transaction(doc, "Rename Option Set Views"))
            {
                transaction.Start();

                // Step 1: Fetch the entity inside the transaction using the Dao abstraction
                var entityInfo = elementDao.GetEntity(es);

                // Backward compatibility: if the new schema entity is invalid,
                // read it from the old schema instead.
                if (!entityInfo.IsValid())
                {
                    var oldMasterSetSchema = SchemaProvider.MasterSetViewMappingSchema_Old();
                    var oldViewMapSchema = SchemaProvider.MasterSetViewMapSchema_Old();
                    // Projects that only have the old master set schema are read through it; the
                    // resulting entity is passed to the view update either way.
                    entityInfo = elementDao.GetEntity(oldMasterSetSchema);
                }

                // Step 2: Update Export View Option Set codes for all ExportEnvelope views
                MasterSetTools.UpdateExportViewOptionSetCodes(doc, oldOptionSet, newOptionSet);

                // Step 3: Update views to reflect new option set code
                MasterSetTools.UpdateViewsForRenamedOptionSet(doc, oldOptionSet, newOptionSet, entityInfo);

                // Step 4: Update Revit link type metadata
                LinkTools.UpdateRevitLinkTypeMetadataForRenamedOptionSet(doc, oldOptionSet, newOptionSet);

                transaction.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Returns without changes when the document or panel is missing. A missing lspec file is
        /// treated like no file, and the panel's collections, QC state and Pipeline flag are
        /// cleared.
        /// </summary>
        public void RefreshMainPage(Document doc)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(RefreshMainPage)}");
            if (doc == null) return;
            if (dpEditOptions == null) return;

            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            // File.Exists is false for a null or empty path as well, so every unusable path ends
            // up in the empty-file branch.
            if (!File.Exists(lspecFile)) lspecFile = "";

            if (string.IsNullOrEmpty(lspecFile))
            {
                dpEditOptions.lspecFile = "";

                // Wipe QC state when no GarbeRen file is loaded
                dpEditOptions.QcViewModel.ClearState();
                ClearPanelCollections();

                dpEditOptions.IsPipelineEnabled = false;
            }
            else
            {
                dpEditOptions.lspecFile = lspecFile;

                // Sync file path to QC view model
                dpEditOptions.QcViewModel.LspecFile = lspecFile;

                try
                {
                    // Project settings are read before the collections are loaded, so a read or
                    // parse failure there skips collection loading. Every caught case returns
                    // before the auto-code setting is read.
                    var projectSettings = GarbeRenXml.GetProjectSettings(dpEditOptions.lspecFile);

                    if (File.Exists(dpEditOptions.lspecFile))
                        LoadOptionCollections(doc);
                }
                catch (FileNotFoundException fnfEx)
                {
                    Logger.HandleXmlFileError(dpEditOptions.lspecFile, "read", fnfEx);
                    return;
                }
                catch (IOException ioEx)
                {
                    Logger.HandleXmlFileError(dpEditOptions.lspecFile, "read", ioEx);
                    return;
                }
                catch (UnauthorizedAccessException authEx)
                {
                    Logger.HandleXmlFileError(dpEditOptions.lspecFile, "read", authEx);
                    return;
                }
                catch (System.Xml.XmlException xmlEx)
                {
                    Logger.HandleXmlFileError(dpEditOptions.lspecFile, "read", xmlEx);
                    return;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"Unexpected error loading GarbeRen XML in {nameof(RefreshMainPage)}: {ex.Message}");
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading GarbeRen configuration");
                    return;
                }

                // Update Auto Code Setting
                var headerCollector = new FilteredElementCollector(doc);
                headerCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
                var element = headerCollector.ElementAtOrDefault(0);
                var elementDao = ElementDaoFactory.Create(element);
                if (element != null)
                {
                    var entity = elementDao.GetEntity(SchemaProvider.AutoGenerateCodeSchema());
                    if (entity.IsValid())
                    {
                        string strValue = entity.Get<string>(FieldFactory.CreateField(SchemaProvider.AutoGenerateCodeSchema(), "Value"));
                        switch (strValue)
                        {
                            case nameof(EnumAutoGenerateCode.Abbreviation):
                                InitAutoGenerateCode = EnumAutoGenerateCode.Abbreviation;
                                break;

                            case nameof(EnumAutoGenerateCode.OptionNumber):
                                InitAutoGenerateCode = EnumAutoGenerateCode.OptionNumber;
                                break;

                            case nameof(EnumAutoGenerateCode.Manual):
                                InitAutoGenerateCode = EnumAutoGenerateCode.Manual;
                                break;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Clears the panel first, then fills groups, package groups and option sets from the lspec
        /// file. Each tree's check handler is invoked with null arguments once its collection is
        /// filled, so the handlers act on the newly loaded items.
        /// </summary>
        private void LoadOptionCollections(Document doc)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(LoadOptionCollections)}");
            ClearPanelCollections();

            IEnumerable<OptGroup> optGroups = GarbeRenXml.GetOptGroups(dpEditOptions.lspecFile, null, null, true);

            foreach (var item in optGroups)
                dpEditOptions.OptGroups.Add(item);
            dpEditOptions.tvOptions_Checked(null, null);

            IEnumerable<OptPackageGroup> optPackageGroups = GarbeRenXml.GetOptPackageGroups(dpEditOptions.lspecFile, false);
            foreach (var item in optPackageGroups)
                dpEditOptions.OptPackageGroups.Add(item);
            dpEditOptions.tvOptionPackages_Checked(null, null);

            IEnumerable<OptSet> optSets = GarbeRenXml.GetOptSets(dpEditOptions.lspecFile);
            foreach (var item in optSets)
                dpEditOptions.OptSets.Add(item);

            // Transform flat OptSets into nested tree structure for display
            dpEditOptions.OptSetsGrouped.lspecFile = dpEditOptions.lspecFile;
            // The grouped tree is rebuilt from the flat OptSets and the current OptSetGroups after
            // OptSetsGrouped has been given the lspec path.
            dpEditOptions.OptSetsGrouped.BuildOptSetTree(dpEditOptions.OptSets.ToList(), dpEditOptions.OptSetGroups.ToList(), false);

            // Pipeline features are enabled from the PCON install check, not from the lspec
            // contents.
            dpEditOptions.IsPipelineEnabled = PCONTools.CheckIfPCONInstalled(doc);

            // Load QC Auditor items from the project's LSPEC/qa.json file
            dpEditOptions.QcViewModel.LoadQcItems();
        }

        /// <summary>
        /// Each list collection is created when null and otherwise cleared in place, so anything
        /// holding the existing instance sees it emptied rather than replaced. OptSetsGrouped is
        /// always replaced with a new OptSetGroup.
        /// </summary>
        private void ClearPanelCollections()
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(ClearPanelCollections)}");
            if (dpEditOptions.OptGroups == null)
                dpEditOptions.OptGroups = [];
            else
                dpEditOptions.OptGroups.Clear();
            if (dpEditOptions.OptPackageGroups == null)
                dpEditOptions.OptPackageGroups = [];
            else
                dpEditOptions.OptPackageGroups.Clear();
            if (dpEditOptions.OptSetGroups == null)
                dpEditOptions.OptSetGroups = [];
            else
                dpEditOptions.OptSetGroups.Clear();
            dpEditOptions.OptSetsGrouped = new OptSetGroup();
            if (dpEditOptions.OptSets == null)
                dpEditOptions.OptSets = [];
            else
                dpEditOptions.OptSets.Clear();
        }
    }
}
