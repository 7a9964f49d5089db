/*
 * Builds a WPF dialog that lists solved option sets from two sources, local project folders and
 * Autodesk Construction Cloud folders, so the user can check solved Revit models to link. The
 * constructor reads the option sets from the GarbeRen settings into two lists. It prunes each list
 * against what actually exists, turns the survivors into SolvedOptionSet entries in
 * LocalSolvedOptionSets and CloudSolvedOptionSets, merges both into SolvedOptionSets and binds the
 * window to itself. Cloud models the document already links are disabled. Switching tabs updates
 * ErrorMessage, and the insert command closes the dialog with a true result once any file is
 * checked.
 */
using System;
using System.IO;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views
{
    public partial class InsertSolvedRevitLinks : Window
    {
        /// <summary>
        /// Holds the result of GarbeRenDefaults.GetGarbeRenXML for the document; GetOptSets reads
        /// it, and the error logging names it when that read fails.
        /// </summary>
        private string lspecfile = "";
        private DirectoryInfo diProject;
        /// <summary>
        /// Project directory joined with the option sets category; each option set is expected in a
        /// subfolder named by its Code, and sets without one are dropped from the local list.
        /// </summary>
        private DirectoryInfo diSolvedSets;
        /// <summary>
        /// Active document, kept so the tab handler can compare its project id with the project
        /// stored in the GarbeRen settings.
        /// </summary>
        private Document doc;

        /// <summary>
        /// Combined list that the insert command scans for checked files; it is registered without
        /// default metadata, so it stays null until the constructor assigns it.
        /// </summary>
        public static readonly DependencyProperty SolvedOptionSetsProperty = DependencyProperty.Register("SolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
            }

            set
            {
                SetValue(SolvedOptionSetsProperty, value);
            }
        }

        /// <summary>
        /// Local sets only; the check, uncheck, expand and collapse buttons without Cloud in their
        /// name act on this list.
        /// </summary>
        public static readonly DependencyProperty LocalSolvedOptionSetsProperty = DependencyProperty.Register("LocalSolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

        public ObservableCollection<SolvedOptionSet> LocalSolvedOptionSets
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(LocalSolvedOptionSetsProperty);
            }

            set
            {
                SetValue(LocalSolvedOptionSetsProperty, value);
            }
        }

        /// <summary>
        /// Cloud sets; entries are added only when the document is a cloud model and a token
        /// exists.
        /// </summary>
        public static readonly DependencyProperty CloudSolvedOptionSetsProperty = DependencyProperty.Register("CloudSolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

        public ObservableCollection<SolvedOptionSet> CloudSolvedOptionSets
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(CloudSolvedOptionSetsProperty);
            }

            set
            {
                SetValue(CloudSolvedOptionSetsProperty, value);
            }
        }

        /// <summary>
        /// Copied once from doc.IsModelInCloud in the constructor; until then it has the bool
        /// default, false.
        /// </summary>
        public static readonly DependencyProperty IsActiveDocumentCloudModelProperty = DependencyProperty.Register("IsActiveDocumentCloudModel", typeof(bool), typeof(InsertSolvedRevitLinks));

        public bool IsActiveDocumentCloudModel
        {
            get
            {
                return (bool)GetValue(IsActiveDocumentCloudModelProperty);
            }

            set
            {
                SetValue(IsActiveDocumentCloudModelProperty, value);
            }
        }

        /// <summary>
        /// Message text for the user, written by the constructor when the cloud folder lookup fails
        /// and by the tab handler.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(InsertSolvedRevitLinks));

        public string ErrorMessage
        {
            get
            {
                return (string)GetValue(ErrorMessageProperty);
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        /// <summary>
        /// Prunes cloudOptSets in place. When the APS folder has no children it returns before
        /// removing anything; ProcessCloudSolvedRevitLinks checks the same thing and then adds
        /// nothing. Without a cloud document or token every set is removed. A set stays only if a
        /// subfolder whose name equals its Code, ignoring case, holds a cloud model whose name
        /// contains the Code case-sensitively: Code "A1" is kept through folder "a1" with model
        /// "Tower_A1", but not with model "Tower_a1".
        /// </summary>
        private void RemoveNonexistentCloudOptSets(IList<OptSet> cloudOptSets, APSFolder apsOptionSet, Document doc)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(RemoveNonexistentCloudOptSets)}");

            // Removals are gathered and applied after the loop, because removing from a collection
            // while a foreach enumerates it throws.
            var remOSets = new List<OptSet>();
            if (!apsOptionSet.SubFoldersAndItems.Any()) return;
            foreach (var ost in cloudOptSets)
            {
                bool found = false;
                if (!doc.IsModelInCloud || TokenHandler.CurrentToken == null)
                {
                    remOSets.Add(ost);
                    continue;
                }

                foreach (var apsMsp in apsOptionSet.SubFoldersAndItems.OfType<APSFolder>())
                {
                    if (!apsMsp.Name.Equals(ost.Code, StringComparison.OrdinalIgnoreCase)) continue;
                    found = apsMsp.SubFoldersAndItems.OfType<APSRevitCloudModel>().Any(model => model.Name.Contains(ost.Code));
                    if (found) break;
                }
                if (!found) remOSets.Add(ost);
            }
            remOSets.ForEach(ost => cloudOptSets.Remove(ost));
        }

        /// <summary>
        /// Drops option sets that have no subfolder named by their Code under diSolvedSets, again
        /// collecting removals first and applying them after the loop.
        /// </summary>
        private void RemoveNonexistentLocalOptSets(IList<OptSet> optSets, DirectoryInfo diSolvedSets)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(RemoveNonexistentLocalOptSets)}");

            var remOSets = new List<OptSet>();
            // Local Solved Revit Links
            foreach (var ost in optSets)
            {
                var osFolder = new DirectoryInfo(Path.Combine(diSolvedSets.FullName, ost.Code));
                if (!(osFolder.Exists)) remOSets.Add(ost);
            }
            remOSets.ForEach(ost => optSets.Remove(ost));
        }

        /// <summary>
        /// Adds one SolvedOptionSet per remaining option set to LocalSolvedOptionSets, so that
        /// collection must already be assigned. The factory reader gets the set's folder and the
        /// document's existing link types. A failed read still adds the set, just with no files.
        /// </summary>
        private void ProcessLocalSolvedRevitLinks(IList<OptSet> optSets, DirectoryInfo diSolvedSets, IList<RevitLinkType> rvtLinks)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ProcessLocalSolvedRevitLinks)}");

            foreach (var ost in optSets)
            {
                var osSet = new SolvedOptionSet();
                osSet.OptionSet = ost;

                // Same folder RemoveNonexistentLocalOptSets checked, built here by string
                // concatenation instead of Path.Combine.
                var osFolder = new DirectoryInfo(diSolvedSets.FullName + "\\" + ost.Code);

                var osSolvedFiles = new List<SolvedRevitFile>();
                try
                {
                    var localSolvedRevitLinks = InsertSolvedRevitLinksFactory.Create().GetSolvedRevitLocalFile(osFolder, rvtLinks);
                    osSolvedFiles.AddRange(localSolvedRevitLinks);
                }
                catch (IOException ex) when (ex.Message.IndexOf("cloud file provider is not running", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    // The exception filter sends only IOExceptions whose message mentions the
                    // cloud file provider to this warning. Every other failure goes to the generic
                    // handler below. In both cases the loop moves on to the next set.
                    Logger.messageLogProvider.ShowWarningDialog($"Unable to read solved set files because the Autodesk Desktop Connector is not running.{Environment.NewLine}{Environment.NewLine}" +
                                                                $"Please start the Autodesk Desktop Connector and try again.{Environment.NewLine}{Environment.NewLine}" +
                                                                $"File: {ex.Message}");
                    Logger.LogWarning($"Cloud file provider not running while collecting Revit Links for option set '{ost.Code}': {ex.Message}");
                }
                catch (Exception ex)
                {
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("collecting Revit Links");
                    Logger.LogError(nameof(InsertSolvedRevitLinks), ex);
                }

                // Files are listed alphabetically by Name; after a failed read osSolvedFiles is
                // empty, and the set appears with no files.
                osSet.SolvedRevitFiles = new ObservableCollection<SolvedRevitFile>(osSolvedFiles.OrderBy(srf => srf.Name));

                // Add the local option set, along witht he solved models to the list:
                LocalSolvedOptionSets.Add(osSet);
            }
        }

        /// <summary>
        /// Builds cloud entries only under the same conditions RemoveNonexistentCloudOptSets uses
        /// to keep sets. For each option set it scans every subfolder of the option set folder, not
        /// only the one named by its Code, and collects each model whose name contains the Code. An
        /// exception inside one set shows a message box and leaves that set out; the remaining sets
        /// are still processed.
        /// </summary>
        private void ProcessCloudSolvedRevitLinks(IList<OptSet> cloudOptSets, APSFolder apsOptionSet, Document doc, IList<RevitLinkInstance> rvtLinksCloud)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ProcessCloudSolvedRevitLinks)}");
            if (!apsOptionSet.SubFoldersAndItems.Any()) return;
            if (!doc.IsModelInCloud || TokenHandler.CurrentToken == null) return;
            foreach (var ost in cloudOptSets)
            {
                var osSet = new SolvedOptionSet();
                osSet.OptionSet = ost;

                var osSolvedFiles = new List<SolvedRevitFile>();

                try
                {
                    foreach (var apsMsp in apsOptionSet.SubFoldersAndItems.OfType<APSFolder>())
                    {
                        // Add the models inside the MSP folders
                        AddCloudModelsForOptionSet(apsMsp, ost, doc, rvtLinksCloud, osSolvedFiles);
                    }

                    // The cast holds because AddCloudModelsForOptionSet only adds
                    // SolvedRevitCloudFile instances; sorting by Name matches the local list.
                    osSet.SolvedRevitFiles = new ObservableCollection<SolvedRevitFile>(osSolvedFiles.Select(srf => (SolvedRevitCloudFile)srf).OrderBy(srf => srf.Name));

                    // Add the cloud option set, along witht he solved models to the list:
                    CloudSolvedOptionSets.Add(osSet);
                }
                catch (Exception ex)
                {
                    string errormessage = $"An error occurred while processing the option set '{ost.Name}'. {Environment.NewLine}Please check your data and try again. " +
                                          $"If the problem persists, contact support for assistance. Error details: {ex.Message}";
                    MessageBox.Show(errormessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    Logger.LogError(nameof(InsertSolvedRevitLinks), ex);
                }
            }
        }

        /// <summary>
        /// Every model in the folder goes through DisableIfCloudLinkExists, but only models whose
        /// Name contains the Code, case-sensitively, reach srfs; for Code "A1", a model named
        /// "B2_Tower" is checked but not added.
        /// </summary>
        private void AddCloudModelsForOptionSet(APSFolder apsFolder, OptSet ost, Document doc, IList<RevitLinkInstance> rvtLinksCloud, IList<SolvedRevitFile> srfs)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(AddCloudModelsForOptionSet)}");

            foreach (var apsModel in apsFolder.SubFoldersAndItems.OfType<APSRevitCloudModel>())
            {
                var currModel = apsModel;
                SolvedRevitCloudFile solvedCloudFile = new SolvedRevitCloudFile(currModel);

                DisableIfCloudLinkExists(doc, rvtLinksCloud, currModel, solvedCloudFile);

                if (currModel.Name.Contains(ost.Code)) srfs.Add(solvedCloudFile);
            }
        }

        /// <summary>
        /// Marks srf disabled when the document already has a cloud link to this model, so it
        /// cannot be picked again. Only instances whose link type has a cloud path count. For an
        /// unloaded link, where GetLinkDocument returns null, the model name is compared with the
        /// link type name. For a loaded link, the model GUID is compared with the GUID of the
        /// linked document's cloud path. Both comparisons are lowercased, and the first match ends
        /// the search.
        /// </summary>
        private void DisableIfCloudLinkExists(Document doc, IList<RevitLinkInstance> rvtLinksCloud, APSRevitCloudModel apsCloudModel, SolvedRevitCloudFile srf)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(DisableIfCloudLinkExists)}");

            string cloudModelName = apsCloudModel.Name.ToLower();
            string cloudModelGuid = apsCloudModel.ModelGuid.ToLower();

            // Each instance's type id resolves to its RevitLinkType; this filter is rebuilt for
            // every model being checked.
            var rvtLinksCloudForType = rvtLinksCloud.Where(rli => MasterSetTools.PathTypeIsCloudLink((RevitLinkType)doc.GetElement(rli.GetTypeId()))).ToList();

            foreach (RevitLinkInstance rvtLinkCloud in rvtLinksCloudForType)
            {
                var rvtLinkType = (RevitLinkType)doc.GetElement(rvtLinkCloud.GetTypeId());
                // Note: Older GarbeRen installs save the Solved Revit Link Path with 'Attached' only
                if (rvtLinkCloud.GetLinkDocument() == null)
                {
                    if (cloudModelName == rvtLinkType.Name.ToLower())
                    {
                        srf.IsEnabled = false;
                        break;
                    }
                }
                else
                {
                    // IsModelInCloud is checked first because a cloud model path is only read from
                    // a linked document that is itself in the cloud.
                    if (rvtLinkCloud.GetLinkDocument().IsModelInCloud && cloudModelGuid == rvtLinkCloud.GetLinkDocument().GetCloudModelPath().GetModelGUID().ToString().ToLower())
                    {
                        srf.IsEnabled = false;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds SolvedOptionSets with the local sets first, then the cloud sets. It runs once
        /// in the constructor, so later additions to either source list are not copied here.
        /// </summary>
        private void MergeLocalAndCloudSolvedOptionSets()
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(MergeLocalAndCloudSolvedOptionSets)}");

            SolvedOptionSets.Clear();
            foreach (SolvedOptionSet lso in LocalSolvedOptionSets)
            {
                SolvedOptionSets.Add(lso);
            }

            foreach (SolvedOptionSet cso in CloudSolvedOptionSets)
            {
                SolvedOptionSets.Add(cso);
            }
        }

        /// <summary>
        /// The checkbox's DataContext is the SolvedOptionSet bound to that row; its new IsChecked
        /// value is pushed down to the set's files through the set's CheckAll.
        /// </summary>
        private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(SolvedOptionSet_Click)}");

            CheckBox cb = (CheckBox)sender;
            SolvedOptionSet slvdoptset = (SolvedOptionSet)cb.DataContext;
            slvdoptset.CheckAll(slvdoptset.IsChecked);
        }

        /// <summary>
        /// Shared by the check and uncheck buttons; it applies chk to every set in the given list
        /// through each set's own CheckAll.
        /// </summary>
        private void CheckAll(ObservableCollection<SolvedOptionSet> solvedOptSets, bool chk)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CheckAll)}");

            foreach (SolvedOptionSet slvdoptset in solvedOptSets)
            {
                slvdoptset.CheckAll(chk);
            }
        }

        /// <summary>
        /// Same pattern as CheckAll, expanding or collapsing every set in the given list.
        /// </summary>
        private void ExpandAll(ObservableCollection<SolvedOptionSet> solvedOptSets, bool exp)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ExpandAll)}");

            foreach (SolvedOptionSet slvdoptset in solvedOptSets)
            {
                slvdoptset.ExpandAll(exp);
            }
        }

        /// <summary>
        /// These four Cloud handlers act on CloudSolvedOptionSets; the four handlers below act on
        /// LocalSolvedOptionSets.
        /// </summary>
        private void CheckAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CheckAllCloud_Click)}");

            CheckAll(CloudSolvedOptionSets, true);
        }

        private void UncheckAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(UncheckAllCloud_Click)}");

            CheckAll(CloudSolvedOptionSets, false);
        }

        private void ExpandAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ExpandAllCloud_Click)}");

            ExpandAll(CloudSolvedOptionSets, true);
        }

        private void CollapseAllCloud_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CollapseAllCloud_Click)}");

            ExpandAll(CloudSolvedOptionSets, false);
        }

        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CheckAll_Click)}");

            CheckAll(LocalSolvedOptionSets, true);
        }

        private void UncheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(UncheckAll_Click)}");

            CheckAll(LocalSolvedOptionSets, false);
        }

        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ExpandAll_Click)}");

            ExpandAll(LocalSolvedOptionSets, true);
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CollapseAll_Click)}");

            ExpandAll(LocalSolvedOptionSets, false);
        }

        /// <summary>
        /// SelectionChanged bubbles up from nested selectors such as list boxes, so only events
        /// raised by a TabControl are handled. The case is picked by the selected tab's header
        /// text. "Local" clears the message, and "Cloud" without a token asks for sign-in. With a
        /// token and a DataContext, it compares the document's project id with the project in the
        /// GarbeRen settings and warns on a mismatch. Any other header leaves ErrorMessage
        /// unchanged.
        /// </summary>
        private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(TabControl_SelectionChanged)}");

            if ((e.Source as TabControl) != null)
            {
                var tabControl = (TabControl)sender;
                TabItem tabItem = (TabItem)tabControl.SelectedItem;

                switch (tabItem.Header.ToString())
                {
                    case "Local":
                        ErrorMessage = "";
                        break;
                    case "Cloud":
                        if (TokenHandler.CurrentToken == null)
                        {
                            ErrorMessage = "Please Sign in to Autodesk Construction Cloud";
                        }
                        else if (tabItem.DataContext != null)
                        {
                            // The tab inherits its DataContext from the window, which the
                            // constructor sets to itself, so this cast yields this same window.
                            InsertSolvedRevitLinks cntxt = (InsertSolvedRevitLinks)tabItem.DataContext;
                            string projXml = GarbeRenDefaults.GetGarbeRenXML(cntxt.doc);
                            string lspecHub = GarbeRen.Common.GarbeRenXml.GetAutodeskDocsSelProjectSettings(projXml);
                            // When the ids match, no branch writes ErrorMessage, so an earlier
                            // message, such as one set by the constructor, stays visible.
                            if (cntxt.doc.GetProjectId() != lspecHub)
                            {
                                ErrorMessage = "Cannot insert cloud links from a different project. Please verify the GarbeRen settings.";
                            }
                        }
                        else
                        {
                            ErrorMessage = "";
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// A new RelayCommand is returned on every read; its parameter is cast to
        /// GlobalParameterOptCond, so a bound parameter must be of that type or null.
        /// </summary>
        public System.Windows.Input.ICommand InsertLinkCommand
        {
            get
            {
                return new RelayCommand(obj => InsertLinkCommand_Execute((GlobalParameterOptCond)obj), InsertLinkCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled as soon as any file in any combined set is checked; it reads SolvedOptionSets,
        /// so it finds nothing before the constructor's merge has run.
        /// </summary>
        private bool InsertLinkCommand_CanExecute(object obj)
        {
            foreach (SolvedOptionSet so in SolvedOptionSets)
            {
                foreach (SolvedRevitFile sf in so.SolvedRevitFiles)
                {
                    if (sf.IsChecked) return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Setting DialogResult makes ShowDialog return true; WPF throws InvalidOperationException
        /// if the window was not opened with ShowDialog. The cond parameter is not used.
        /// </summary>
        private void InsertLinkCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(InsertLinkCommand_Execute)}");

            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Order matters here: the three collections must exist before the process steps add to
        /// them, and the merge must run after both steps.
        /// </summary>
        public InsertSolvedRevitLinks(Document _doc)
        {
            InitializeComponent();

            doc = _doc;

            // OfClass narrows a FilteredElementCollector in place, so a second collector is needed
            // for the link instances.
            var mcoll = new FilteredElementCollector(doc);
            var rvtLinks = mcoll.OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().ToList();

            var mcoll2 = new FilteredElementCollector(doc);
            var rvtLinksCloud = mcoll2.OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>().ToList();

            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
            diProject = GarbeRenDefaults.GetProjectDir(doc);
            diSolvedSets = new DirectoryInfo(diProject.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory);

            IsActiveDocumentCloudModel = doc.IsModelInCloud;

            // Obtain the list of option sets over Autodesk Construction Cloud
            APSFolder apsOptionSetFolder;
            // Cloud folders are requested only for a cloud document with a token. Any failure logs
            // a warning, puts a message in ErrorMessage and leaves an empty APSFolder, which later
            // makes both cloud steps return early.
            if (doc.IsModelInCloud && TokenHandler.CurrentToken != null)
            {
                try
                {
                    apsOptionSetFolder = APSTools.GetOptionSetsFolders(doc);
                }
                catch (InvalidOperationException ex)
                {
                    Logger.LogWarning(ex);
                    apsOptionSetFolder = new APSFolder();
                    ErrorMessage = ex.Message;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                    apsOptionSetFolder = new APSFolder();
                    ErrorMessage = "An unexpected error occurred while retrieving cloud option sets.";
                }
            }
            else
            {
                apsOptionSetFolder = new APSFolder();
            }

            ObservableCollection<OptSet> optSets;
            ObservableCollection<OptSet> cloudOptSets;

            // Both lists come from separate reads of the same settings, so the local and cloud
            // pruning steps each start from the full set list. Every read failure, including
            // unexpected ones, leaves both lists empty, and the window then opens with nothing to
            // pick.
            try
            {
                optSets = GarbeRen.Common.GarbeRenXml.GetOptSets(lspecfile);
                cloudOptSets = GarbeRen.Common.GarbeRenXml.GetOptSets(lspecfile);
            }
            catch (FileNotFoundException ex)
            {
                Logger.HandleXmlFileError(lspecfile, "read", ex);
                // Return an empty list of items
                optSets = new ObservableCollection<OptSet>();
                cloudOptSets = new ObservableCollection<OptSet>();
            }
            catch (UnauthorizedAccessException ex)
            {
                Logger.HandleXmlFileError(lspecfile, "read", ex);
                // Return an empty list of items
                optSets = new ObservableCollection<OptSet>();
                cloudOptSets = new ObservableCollection<OptSet>();
            }
            catch (IOException ex)
            {
                Logger.HandleXmlFileError(lspecfile, "read", ex);
                // Return an empty list of items
                optSets = new ObservableCollection<OptSet>();
                cloudOptSets = new ObservableCollection<OptSet>();
            }
            catch (XmlException ex)
            {
                Logger.HandleXmlFileError(lspecfile, "read", ex);
                // Return an empty list of items
                optSets = new ObservableCollection<OptSet>();
                cloudOptSets = new ObservableCollection<OptSet>();
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unexpected error loading option sets in InsertSolvedRevitLinks: {ex.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading option sets");
                optSets = new ObservableCollection<OptSet>();
                cloudOptSets = new ObservableCollection<OptSet>();
            }

            // Pruning runs before the collections are created, so sets removed here never appear
            // in either tab.
            RemoveNonexistentLocalOptSets(optSets, diSolvedSets);
            RemoveNonexistentCloudOptSets(cloudOptSets, apsOptionSetFolder, doc);

            SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
            LocalSolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
            CloudSolvedOptionSets = new ObservableCollection<SolvedOptionSet>();

            // Local Solved Revit Links
            ProcessLocalSolvedRevitLinks(optSets, diSolvedSets, rvtLinks);

            // Cloud Solved Revit Links
            ProcessCloudSolvedRevitLinks(cloudOptSets, apsOptionSetFolder, doc, rvtLinksCloud);

            MergeLocalAndCloudSolvedOptionSets();

            // DataContext is set last so bindings see the filled collections; the tab handler also
            // relies on it to reach this window.
            DataContext = this;
        }
    }
}
