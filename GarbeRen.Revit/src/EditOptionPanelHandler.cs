/*
 * Runs the edit options panel's requests inside Revit's API context. The panel sets `request` and
 * the public input fields before it raises the external event. `Execute` then refreshes the panel,
 * runs find/replace, renames one or many option sets, syncs options from a linked Pipeline house,
 * or saves the auto-generate code setting. After each request, whether it succeeded or its
 * exception was logged, the panel's waiting flag is cleared and the batch rename lists are
 * emptied. `RefreshMainPage` reloads the panel from the document's GarbeRen XML file and reads the
 * saved auto-generate code from extensible storage on the project information element.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Views;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using Visibility = System.Windows.Visibility;
using GarbeRen.Common.Utilities;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Public fields act as the mailbox between the panel UI and `Execute`. Callers fill the fields
    /// that their request needs and then raise the external event, so the values must be in place
    /// before Revit calls `Execute`.
    /// </summary>
    public class EditOptionPanelHandler : IExternalEventHandler
    {
        /// <summary>
        /// Selects the branch in `Execute`. `IsPipelineLinked` has an empty branch, and any
        /// unmatched value falls through to the cleanup only.
        /// </summary>
        public EditOptionsPanelRequest request = new EditOptionsPanelRequest();
        /// <summary>
        /// Must be assigned before `Execute` runs, because the cleanup at the end of `Execute`
        /// dereferences it with the null-forgiving operator. `RefreshMainPage` returns early when
        /// it is null.
        /// </summary>
        public EditOptionsPanel? dpEditOptions;
        /// <summary>
        /// Used by the `FindReplace` request and also passed to the Pipeline sync call.
        /// </summary>
        public string FindRule = "";
        public string ReplaceRule = "";
        /// <summary>
        /// The single pair used by the `RenameOptionSet` request. It is not cleared after
        /// `Execute`, unlike the batch lists.
        /// </summary>
        public OptSet? OldOptSet = null;
        public OptSet? NewOptSet = null;
        /// <summary>
        /// Holds the value that `SaveAutoGenerateCode` writes. `RefreshMainPage` overwrites it only
        /// when a stored value matches an enum name, so otherwise it keeps its previous value.
        /// </summary>
        public EnumAutoGenerateCode InitAutoGenerateCode;
        /// <summary>
        /// Paired by index with `NewOptSets` during batch renames. `NewOptSets` needs at least as
        /// many items as this list. Both lists are emptied at the end of every `Execute`.
        /// </summary>
        public List<OptSet> OldOptSets = new List<OptSet>();
        public List<OptSet> NewOptSets = new List<OptSet>();
        /// <summary>
        /// Only used after a batch rename, to show the completion message.
        /// </summary>
        public BatchAddEditOptSet? dgBatchAddEditOptSet;

        // Entry into EditOptionsPanel Commands
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditOptionPanelHandler)}.{request.ToString()}");
            UIDocument uiDoc = app.ActiveUIDocument;
            Document doc = uiDoc.Document;

            // Any exception from a branch is logged as critical and swallowed, so the cleanup
            // after this block still runs.
            try
            {
                if (request == EditOptionsPanelRequest.RefreshMainPage)
                {
                    RefreshMainPage(doc);
                }
                else if (request == EditOptionsPanelRequest.FindReplace)
                {
                    // The panel is refreshed from the XML before the find/replace runs, not after.
                    RefreshMainPage(doc);
                    ProjectTools.FindReplaceOptionRules(app, FindRule, ReplaceRule);
                }
                else if (request == EditOptionsPanelRequest.RenameOptionSet)
                {
                    RenameOptionSet(doc, OldOptSet, NewOptSet);
                }
                else if (request == EditOptionsPanelRequest.RenameOptionSets)
                {
                    // The progress dialog's total is the number of old sets. The new handler and
                    // event are given to the dialog, not raised here.
                    var dgProgress = new SolveMultipleProjectsProgress(OldOptSets.Count);
                    SolveHandler solveHandler = new SolveHandler();
                    ExternalEvent exEvent = ExternalEvent.Create(solveHandler);
                    dgProgress.m_Handler = solveHandler;
                    dgProgress.m_ExEvent = exEvent;
                    WindowInteropHelper _w = new WindowInteropHelper(dgProgress); // so the dialog appears in front of Revit
                    _w.Owner = app.MainWindowHandle;
                    dgProgress.Show();

                    // Example: with 3 pairs, `loopTo` is 2 and i runs 0, 1, 2. Each pair is
                    // renamed through its own file step and transactions, then the progress
                    // counter advances by one. An overflow from the checked increment would land
                    // in the outer catch.
                    for (int i = 0, loopTo = OldOptSets.Count - 1; i <= loopTo; i++)
                    {
                        OptSet? oldOptSet = OldOptSets[i];
                        OptSet? newOptSet = NewOptSets[i];
                        RenameOptionSet(doc, oldOptSet, newOptSet);
                        // Elapsed time is measured from the dialog's own `StartTime`, not from the
                        // start of this loop.
                        dgProgress.ElapsedTime = DateAndTime.Now.Subtract(dgProgress.StartTime);
                        dgProgress.CurrentValue = checked(dgProgress.CurrentValue + 1);
                        dgProgress.WakeUp();
                    }

                    // The dialog is marked finished before the batch window reports completion.
                    dgProgress.IsSolving = false;
                    BatchAddEditOptSet? withBlock = dgBatchAddEditOptSet;
                    withBlock.ShowCompletionMessage(true);
                }
                else if (request == EditOptionsPanelRequest.IsPipelineLinked)
                {
                    // Skip
                }
                else if (request == EditOptionsPanelRequest.SyncPipelineOpts)
                {
                    // Stays false unless the sync call returns normally, and it gates the refresh
                    // at the end of this branch.
                    var success = false;
                    try
                    {
                        IEntityDao entity = PCONTools.GetPipelineInfoEntity(doc);
                        long pipelineAssetId = PCONTools.GetPipelineAssetId(entity);
                        var pipelineAssetNumber = PCONTools.GetPipelineAssetCode(entity);
                        var pipelineAssetName = PCONTools.GetPipelineAssetName(entity);
                        var pipelineAssetType = PCONTools.GetPipelineAssetType(entity);
                        // The asset type must equal "House" exactly, compared case-sensitively.
                        // This check comes before the asset id check, so a non-house link reports
                        // the house error even when its id is valid.
                        if (Operators.CompareString(pipelineAssetType, "House", false) != 0)
                        {
                            MessageBox.Show("Project must be linked to a Pipeline House Asset to import options.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                        else if (pipelineAssetId > 0L)
                        {
                            var pipelineHouseOptions = PCONTools.GetPipelineOpts(pipelineAssetId);
                            if (pipelineHouseOptions.Count > 0)
                            {
                                // The same XML path feeds the selection dialog, the group and
                                // option loads, and the sync call.
                                string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                                var dgPipelineOptionSync = new PipelineOptionSyncSelection(pipelineHouseOptions, lspecFile);
                                dgPipelineOptionSync.PipelineHouseName = pipelineAssetName;
                                dgPipelineOptionSync.PipelineHouseNumber = pipelineAssetNumber;
                                ObservableCollection<OptGroup> optGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
                                dgPipelineOptionSync.OptGroups = optGroups;
                                dgPipelineOptionSync.LspecFile = lspecFile;
                                ObservableCollection<OptSel> optSels = GarbeRenXml.GetOptSels(lspecFile, true);
                                // After this, `ExistingOptSels` is never null, so the matching
                                // queries below can run on it.
                                if (optSels is not null)
                                    dgPipelineOptionSync.ExistingOptSels = optSels;
                                else
                                {
                                    dgPipelineOptionSync.ExistingOptSels = new ObservableCollection<OptSel>();
                                }
                                var numUnaligned = 0;
                                foreach (var pipelineOptionModel in dgPipelineOptionSync.PipelineOptModels)
                                {
                                    pipelineOptionModel.OptionGroups = optGroups;
                                    pipelineOptionModel.OptSels = optSels;
                                    // The abbreviation is reset so that only a code match below
                                    // can supply it.
                                    pipelineOptionModel.Abbreviation = "";
                                    // An existing option is one whose GarbeRen code exactly equals
                                    // the Pipeline structural option name. When several share that
                                    // code, only the first one supplies the group and the
                                    // abbreviation.
                                    var piOptSelsFoundByCode = dgPipelineOptionSync.ExistingOptSels.Where(os => Operators.CompareString(os.Code, pipelineOptionModel.PipelineStructuralOptionModel.Name, false) == 0).Select(os => os); // check for option with match GarbeRen opt code to pipeline opt code
                                    if (piOptSelsFoundByCode.Count() > 0)
                                    {
                                        pipelineOptionModel.IsExisting = true;
                                        // If no group in the list has the matched option's group
                                        // name, `ElementAtOrDefault` leaves `SelOptionGroup` null.
                                        IEnumerable<OptGroup> oggrp = pipelineOptionModel.OptionGroups.Where(og => Operators.CompareString(og.Name, piOptSelsFoundByCode.ElementAtOrDefault(0).OptGroup.Name, false) == 0).Select(og => og);
                                        pipelineOptionModel.SelOptionGroup = oggrp.ElementAtOrDefault(0); // select the opt group for this option because it was previously included in building
                                        pipelineOptionModel.Abbreviation = piOptSelsFoundByCode.ElementAtOrDefault(0).Abbr;
                                    }

                                    // check for pipeline opts from desc
                                    IEnumerable<OptSel> piOptSelsFoundByDesc = dgPipelineOptionSync.ExistingOptSels.Where(os => Operators.CompareString(os.Name, "", false) != 0 
                                    && Operators.CompareString(os.Name.ToLower(), pipelineOptionModel.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower(), false) == 0 
                                    && Operators.CompareString(os.Code, pipelineOptionModel.PipelineStructuralOptionModel.Name, false) != 0).Select(os => os);
                                    // Blank GarbeRen names are left out of the match. Names are
                                    // compared ignoring case, and a match only counts when the
                                    // codes differ. An option can therefore be both existing and
                                    // unaligned if one GarbeRen option matches its code and another
                                    // matches its description.
                                    if (piOptSelsFoundByDesc.Count() > 0)
                                    {
                                        pipelineOptionModel.IsUnaligned = true;
                                        numUnaligned++;
                                        // Picks the first of the model's options whose name
                                        // equals, ignoring case, the first description match.
                                        // Example: a description match named "Bonus Room" selects
                                        // an option named "bonus room". If none matches,
                                        // `SelOptSel` keeps whatever it held.
                                        foreach (OptSel selOptSel in pipelineOptionModel.OptSels)
                                        {
                                            if (Operators.CompareString(selOptSel.Name.ToLower(), piOptSelsFoundByDesc.ElementAtOrDefault(0).Name.ToLower(), false) == 0)
                                            {
                                                pipelineOptionModel.SelOptSel = selOptSel;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Set explicitly so that a model reused from an earlier
                                        // pass does not keep a stale flag.
                                        pipelineOptionModel.IsUnaligned = false;
                                    }
                                }

                                if (numUnaligned > 0)
                                {
                                    // For example, 3 unaligned options give "( 3 ) options in
                                    // Pipeline may have unaligned option codes with GarbeRen."
                                    dgPipelineOptionSync.ErrorMessage = "( " + Conversions.ToString(numUnaligned) + " ) options in Pipeline may have unaligned option codes with GarbeRen.";
                                    // The "Replace Option" column is shown only when at least one
                                    // option is unaligned. The header must match exactly, and only
                                    // the first matching column is changed.
                                    foreach (DataGridColumn c in dgPipelineOptionSync.dgPipelineOptions.Columns)
                                    {
                                        if (Operators.CompareString(c.Header.ToString(), "Replace Option", false) == 0)
                                        {
                                            c.Visibility = Visibility.Visible;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    dgPipelineOptionSync.ErrorMessage = "";
                                    foreach (DataGridColumn c in dgPipelineOptionSync.dgPipelineOptions.Columns)
                                    {
                                        if (Operators.CompareString(c.Header.ToString(), "Replace Option", false) == 0)
                                        {
                                            // In WPF, `Hidden` keeps the column's layout space,
                                            // unlike `Collapsed`.
                                            c.Visibility = Visibility.Hidden;
                                            break;
                                        }
                                    }
                                }

                                // Keeps a copy of the message as first computed for the dialog to
                                // use later.
                                dgPipelineOptionSync.Bk_ErrorMessage = dgPipelineOptionSync.ErrorMessage;
                                // `doc` is passed by reference, so the refresh below uses whatever
                                // document the sync call leaves in the variable.
                                PCONTools.SyncPipelineOptions(dgPipelineOptionSync, optGroups, lspecFile, FindRule, ReplaceRule, app, ref doc);
                                success = true;
                            }
                            else
                            {
                                MessageBox.Show("No Pipeline options found for the linked house. Please verify that options have been associated to the house in Pipeline.", "Warning", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            }
                        }
                        else
                        {
                            MessageBox.Show("Unable to get house options from Pipeline.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the lookup or sync shows one generic message and is
                        // logged as a warning. `success` stays false, so the panel is not
                        // refreshed.
                        MessageBox.Show("Unable to get linked Pipeline house information.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        Logger.LogWarning(ex);
                    }
                    if (success) RefreshMainPage(doc);
                }
                else if (request == EditOptionsPanelRequest.SaveAutoGenerateCode)
                {
                    // Get panel entity mapping
                    var masterSetFec = new FilteredElementCollector(doc);
                    // The first project information element serves as the holder for model-wide
                    // settings stored in extensible storage.
                    masterSetFec.OfCategory(BuiltInCategory.OST_ProjectInformation);
                    Element masterSetElement = masterSetFec.ElementAtOrDefault(0);
                    IElementDao masterSetDao = ElementDaoFactory.Create(masterSetElement);

                    // Save changes to xml file
                    using (var transaction = new Transaction(doc, "Save Setting"))
                    {
                        transaction.Start();

                        // An existing entity for this schema is deleted before the new one is
                        // written, inside the same transaction, so a commit leaves exactly the new
                        // value.
                        if (masterSetDao.GetEntity(SchemaProvider.AutoGenerateCodeSchema()).IsValid())
                            masterSetDao.DeleteEntity(SchemaProvider.AutoGenerateCodeSchema());
                        IEntityDao masterSetViewEntity = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.AutoGenerateCodeSchema());
                        // The enum name is stored as text. `RefreshMainPage` parses it back by
                        // comparing it with each enum name.
                        masterSetViewEntity.Set("Value", InitAutoGenerateCode.ToString());
                        masterSetDao.SetEntity(masterSetViewEntity);

                        transaction.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(EditOptionPanelHandler)}.Execute", ex);
            }

            // Runs after every request, including failed ones, so the panel stops waiting and the
            // batch lists never carry over into the next request.
            dpEditOptions!.WaitingForRevit = false;
            OldOptSets.Clear();
            NewOptSets.Clear();
        }

        /// <summary>
        /// Files and directories are renamed first, then the views and their metadata in one
        /// transaction, then the link type paths. The same steps run for a single rename and for
        /// each pair in a batch.
        /// </summary>
        private void RenameOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(RenameOptionSet)}");

            FileTools.RenameOptionSetFilesAndDirectory(doc, oldOptionSet, newOptionSet);
            UpdateViewsForRenamedOptionSet(doc, oldOptionSet, newOptionSet);
            LinkTools.UpdateRevitLinkTypePaths(doc, oldOptionSet, newOptionSet);
        }

        /// <summary>
        /// Finds the view mapping on the project information element, then updates export view
        /// codes, renamed views and link type metadata, all committed together in one transaction.
        /// </summary>
        private void UpdateViewsForRenamedOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(UpdateViewsForRenamedOptionSet)}");

            // Get panel entity mapping
            SchemaDto masterSetViewMappingSchema = SchemaProvider.MasterSetViewMappingSchema();
            var masterSetFec = new FilteredElementCollector(doc);
            masterSetFec.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element masterSetElement = masterSetFec.ElementAtOrDefault(0);
            IElementDao masterSetDao = ElementDaoFactory.Create(masterSetElement);

            using (var transaction = new Transaction(doc, "Rename Option Set Views"))
            {
                transaction.Start();

                IEntityDao masterSetMappingEntity = masterSetDao.GetEntity(masterSetViewMappingSchema);
                // When no entity exists under the current mapping schema, the entity stored under
                // the older mapping schema is read instead and passed on.
                if (!masterSetMappingEntity.IsValid())
                {
                    SchemaDto masterSetViewMappingSchema_Old = SchemaProvider.MasterSetViewMappingSchema_Old();
                    SchemaDto masterSetViewMapSchema_Old = SchemaProvider.MasterSetViewMapSchema_Old();
                    masterSetMappingEntity = masterSetDao.GetEntity(masterSetViewMappingSchema_Old);
                }

                MasterSetTools.UpdateExportViewOptionSetCodes(doc, oldOptionSet, newOptionSet);
                MasterSetTools.UpdateViewsForRenamedOptionSet(doc, oldOptionSet, newOptionSet, masterSetMappingEntity);
                LinkTools.UpdateRevitLinkTypeMetadataForRenamedOptionSet(doc, oldOptionSet, newOptionSet);

                transaction.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }

        // When EditOptionsPanel opens or rebuilds, the Revit document may have changed.
        // Load xml or cached options from the Revit document.
        public void RefreshMainPage(Document doc)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(RefreshMainPage)}");

            // Returns silently, leaving the panel as it was, when there is no document or no
            // panel.
            if (doc is null) return;
            if (dpEditOptions is null) return;

            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // A path that does not exist on disk is treated like no file: the panel is cleared, QC
            // state reset and Pipeline disabled.
            if (!File.Exists(lspecFile))
                lspecFile = "";

            if (string.IsNullOrEmpty(lspecFile))
            {
                dpEditOptions.lspecFile = "";
                dpEditOptions.QcViewModel.ClearState();
                ClearPanelCollections();
                dpEditOptions.IsPipelineEnabled = false;
                return;
            }

            dpEditOptions.lspecFile = lspecFile;
            dpEditOptions.QcViewModel.LspecFile = lspecFile;

            try
            {
                // Exceptions from reading the XML here or while loading are sorted by type. File,
                // IO, access and XML errors go to `HandleXmlFileError`, and anything else is
                // logged and shown in an error dialog. Each case returns early, so the
                // auto-generate setting is not read.
                GarbeRen.Common.Models.ProjectSettings projSettings1 = GarbeRenXml.GetProjectSettings(dpEditOptions!.lspecFile);

                // Load all option sets, groups, and settings
                if (File.Exists(dpEditOptions!.lspecFile))
                    LoadOptionCollections(doc);
            }
            catch (FileNotFoundException fnfEx)
            {
                Logger.HandleXmlFileError(dpEditOptions!.lspecFile, "read", fnfEx);
                return;
            }
            catch (IOException ioEx)
            {
                Logger.HandleXmlFileError(dpEditOptions!.lspecFile, "read", ioEx);
                return;
            }
            catch (UnauthorizedAccessException uaEx)
            {
                Logger.HandleXmlFileError(dpEditOptions!.lspecFile, "read", uaEx);
                return;
            }
            catch (System.Xml.XmlException xmlEx)
            {
                Logger.HandleXmlFileError(dpEditOptions!.lspecFile, "read", xmlEx);
                return;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unexpected error loading GarbeRen XML in {nameof(RefreshMainPage)}: {ex.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading GarbeRen configuration");
                return;
            }

            // Check if there's an autogenerate code setting saved to the model
            var masterSetFec = new FilteredElementCollector(doc);
            masterSetFec.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element? masterSetElement = masterSetFec.ElementAtOrDefault(0);
            var masterSetDao = ElementDaoFactory.Create(masterSetElement);
            // Without a project information element there is no stored setting, so
            // `InitAutoGenerateCode` stays as it was.
            if (masterSetElement == null)
                return;

            IEntityDao autoGenerateCodeEntity = masterSetDao.GetEntity(SchemaProvider.AutoGenerateCodeSchema());
            if (autoGenerateCodeEntity.IsValid())
            {
                var autoGenCode = autoGenerateCodeEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.AutoGenerateCodeSchema(), "Value"));
                var  optionCode = autoGenCode;
                // The stored text must match an enum name exactly, including case. For example,
                // "OptionNumber" selects `OptionNumber`, while "optionnumber" or an unknown value
                // leaves the field unchanged.
                if (Operators.CompareString(optionCode, EnumAutoGenerateCode.Abbreviation.ToString(), false) == 0)
                    InitAutoGenerateCode = EnumAutoGenerateCode.Abbreviation;
                else if (Operators.CompareString(optionCode, EnumAutoGenerateCode.OptionNumber.ToString(), false) == 0)
                    InitAutoGenerateCode = EnumAutoGenerateCode.OptionNumber;
                else if (Operators.CompareString(optionCode, EnumAutoGenerateCode.Manual.ToString(), false) == 0)
                    InitAutoGenerateCode = EnumAutoGenerateCode.Manual;
            }
        }

        // Load all option groups, packages, and sets from the xml
        private void LoadOptionCollections(Document doc)
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(LoadOptionCollections)}");

            // Emptying first keeps repeated refreshes from appending duplicates to the bound
            // collections.
            ClearPanelCollections();

            foreach (OptGroup optGroup in GarbeRenXml.GetOptGroups(dpEditOptions.lspecFile, null, null, true).ToList())
                dpEditOptions.OptGroups.Add(optGroup);
            // The panel's checked handlers are called with null sender and arguments after each
            // collection fills, so the dependent views refresh from the new data.
            dpEditOptions.tvOptions_Checked(null, null);

            foreach (OptPackageGroup pkgGroup in GarbeRenXml.GetOptPackageGroups(dpEditOptions.lspecFile, false).ToList())
                dpEditOptions.OptPackageGroups.Add(pkgGroup);
            dpEditOptions.tvOptionPackages_Checked(null, null);

            foreach (OptSet optSet in GarbeRenXml.GetOptSets(dpEditOptions.lspecFile).ToList())
                dpEditOptions.OptSets.Add(optSet);
            // The grouped tree gets the XML path before its build, and copies of the loaded sets
            // and set groups are passed in.
            dpEditOptions.OptSetsGrouped.lspecFile = dpEditOptions.lspecFile;
            dpEditOptions.OptSetsGrouped.BuildOptSetTree(dpEditOptions.OptSets.ToList(), dpEditOptions.OptSetGroups.ToList(), false);

            // Pipeline features are enabled only after a successful load and only when the check
            // on the document succeeds.
            dpEditOptions.IsPipelineEnabled = PCONTools.CheckIfPCONInstalled(doc);

            // Load QC items
            dpEditOptions.QcViewModel.LoadQcItems();
        }

        /// <summary>
        /// Existing collections are cleared rather than replaced, so anything bound to them keeps
        /// the same instances; missing ones are created. `OptSetsGrouped` is replaced with a new
        /// instance each time instead. Callers must have checked `dpEditOptions` for null.
        /// </summary>
        private void ClearPanelCollections()
        {
            Logger.LogDebug($"{nameof(EditOptionPanelHandler)}.{nameof(ClearPanelCollections)}");

            if (dpEditOptions.OptGroups is null) { dpEditOptions.OptGroups = new ObservableCollection<OptGroup>();} else { dpEditOptions.OptGroups.Clear();}
            if (dpEditOptions.OptPackageGroups is null) { dpEditOptions.OptPackageGroups = new ObservableCollection<OptPackageGroup>();} else { dpEditOptions.OptPackageGroups.Clear();}
            if (dpEditOptions.OptSetGroups is null) { dpEditOptions.OptSetGroups = new ObservableCollection<OptGroup>();} else { dpEditOptions.OptSetGroups.Clear();}
            dpEditOptions.OptSetsGrouped = new OptSetGroup();
            if (dpEditOptions.OptSets is null) { dpEditOptions.OptSets = new ObservableCollection<OptSet>();} else { dpEditOptions.OptSets.Clear();}
        }
    }
}
