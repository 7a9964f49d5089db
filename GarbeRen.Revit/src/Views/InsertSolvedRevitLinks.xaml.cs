/*
 * Builds a dialog that lists solved option sets from a local project folder and from a cloud
 * folder tree as checkable groups of Revit files. The constructor reads the document's existing
 * links and loads the option set list from the spec file twice. It prunes the local copy against
 * folders on disk and the cloud copy against the cloud folder tree. It then builds local and cloud
 * SolvedOptionSet entries and merges them into SolvedOptionSets. Cloud files that match a link
 * already in the document are disabled. The insert command sets DialogResult to true and closes,
 * leaving the checked state on the bound collections.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Common;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;

namespace GarbeRen.Revit.Views;

public partial class InsertSolvedRevitLinks : Window
{
    /// <summary>
    /// Path of the spec XML for the current document, resolved in the constructor and read twice
    /// there to get the option sets.
    /// </summary>
    private string lspecfile = "";
    private DirectoryInfo? diProject;
    /// <summary>
    /// Each option set is looked up here as a subfolder named after its Code, for example
    /// &lt;project&gt;\&lt;OptionSetsCategory&gt;\&lt;Code&gt;.
    /// </summary>
    private DirectoryInfo? diSolvedSets;
    private Document? doc;

    // ---------- DP Registrations (bind these to ListView.ItemsSource) ----------
    public static readonly DependencyProperty SolvedOptionSetsProperty =
        DependencyProperty.Register(nameof(SolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

    /// <summary>
    /// Local and cloud entries are kept in separate collections for the two tabs, and
    /// SolvedOptionSets holds both for the insert command.
    /// </summary>
    public static readonly DependencyProperty LocalSolvedOptionSetsProperty =
        DependencyProperty.Register(nameof(LocalSolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

    public static readonly DependencyProperty CloudSolvedOptionSetsProperty =
        DependencyProperty.Register(nameof(CloudSolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSolvedRevitLinks));

    public static readonly DependencyProperty IsActiveDocumentCloudModelProperty =
        DependencyProperty.Register(nameof(IsActiveDocumentCloudModel), typeof(bool), typeof(InsertSolvedRevitLinks));

    /// <summary>
    /// Shown to the user for cloud problems; set by the constructor on cloud retrieval failure and
    /// by the tab handler on tab changes.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty =
        DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(InsertSolvedRevitLinks));

    // ---------- CLR wrappers ----------
    public ObservableCollection<SolvedOptionSet> SolvedOptionSets
    {
        get => (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
        set => SetValue(SolvedOptionSetsProperty, value);
    }

    public ObservableCollection<SolvedOptionSet> LocalSolvedOptionSets
    {
        get => (ObservableCollection<SolvedOptionSet>)GetValue(LocalSolvedOptionSetsProperty);
        set => SetValue(LocalSolvedOptionSetsProperty, value);
    }

    public ObservableCollection<SolvedOptionSet> CloudSolvedOptionSets
    {
        get => (ObservableCollection<SolvedOptionSet>)GetValue(CloudSolvedOptionSetsProperty);
        set => SetValue(CloudSolvedOptionSetsProperty, value);
    }

    public bool IsActiveDocumentCloudModel
    {
        get => (bool)GetValue(IsActiveDocumentCloudModelProperty);
        set => SetValue(IsActiveDocumentCloudModelProperty, value);
    }

    public string ErrorMessage
    {
        get => (string)GetValue(ErrorMessageProperty);
        set => SetValue(ErrorMessageProperty, value);
    }

    /// <summary>
    /// Runs in a fixed order: read links, resolve paths, fetch the cloud folder, load and prune
    /// option sets, create the collections, fill them, merge, then bind. The result of
    /// GetProjectDir is used without a null check.
    /// </summary>
    public InsertSolvedRevitLinks(Document _doc)
    {
        InitializeComponent();
        doc = _doc;

        // Link types serve the local pass, and link instances serve the cloud pass, which reaches
        // each instance's type through GetTypeId.
        var rvtLinks = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().ToList();
        var rvtLinksCloud = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>().ToList();

        lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
        diProject = GarbeRenDefaults.GetProjectDir(doc);
        diSolvedSets = new DirectoryInfo(diProject.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory);
        IsActiveDocumentCloudModel = doc.IsModelInCloud;

        APSFolder apsOptionSet;
        ObservableCollection<OptSet> optSets;
        ObservableCollection<OptSet> cloudOptSets;

        // The cloud folder is fetched only for a cloud model with a signed-in token; otherwise an
        // empty APSFolder is used, and an APSFolder with no children makes both cloud helpers
        // return early.
        if (doc.IsModelInCloud && TokenHandler.CurrentToken != null)
        {
            try
            {
                apsOptionSet = APSTools.GetOptionSetsFolders(doc);
            }
            catch (InvalidOperationException ex)
            {
                Logger.LogWarning(ex);
                apsOptionSet = new APSFolder();
                // An InvalidOperationException passes its own message to the user, while any other
                // failure gets a generic text; in both cases the window still opens with no cloud
                // sets.
                ErrorMessage = ex.Message;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                apsOptionSet = new APSFolder();
                ErrorMessage = "An unexpected error occurred while retrieving cloud option sets.";
            }
        }
        else
        {
            apsOptionSet = new APSFolder();
        }

        try
        {
            // The local and cloud lists are read separately because each is pruned on its own
            // below, one against disk folders and one against the cloud tree.
            optSets = GarbeRenXml.GetOptSets(lspecfile);
            cloudOptSets = GarbeRenXml.GetOptSets(lspecfile);
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is System.Xml.XmlException)
        {
            Logger.HandleXmlFileError(lspecfile, "read", ex);
            optSets = new ObservableCollection<OptSet>();
            cloudOptSets = new ObservableCollection<OptSet>();
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Unexpected error loading option sets in {nameof(InsertSolvedRevitLinks)}: {ex.Message}");
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading option sets");
            optSets = new ObservableCollection<OptSet>();
            cloudOptSets = new ObservableCollection<OptSet>();
        }

        // Pruning must come before processing so that entries are built only for option sets that
        // actually exist.
        RemoveNonexistentLocalOptSets(optSets, diSolvedSets);
        RemoveNonexistentCloudOptSets(cloudOptSets, apsOptionSet, doc);

        // The collections must exist before the Process methods add to them, and bindings see null
        // until here.
        SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
        LocalSolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
        CloudSolvedOptionSets = new ObservableCollection<SolvedOptionSet>();

        ProcessLocalSolvedRevitLinks(optSets, diSolvedSets, rvtLinks);
        ProcessCloudSolvedRevitLinks(cloudOptSets, apsOptionSet, doc, rvtLinksCloud);
        // The merge comes after both passes so that it holds local sets first, then cloud sets.
        MergeLocalAndCloudSolvedOptionSets();

        DataContext = this;
    }

    // ---------- helpers ----------
    private void RemoveNonexistentCloudOptSets(IList<OptSet> cloudOptSets, APSFolder apsOptionSet, Document doc)
    {
        // Drops option sets with no cloud match; a set counts as present when a top-level folder
        // has the same name as its Code (ignoring case) and holds a cloud model whose name
        // contains the Code.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(RemoveNonexistentCloudOptSets)}");

        var optSetsToBeRemoved = new List<OptSet>();
        // With no cloud children the list is left unpruned, but ProcessCloudSolvedRevitLinks also
        // returns early then, so nothing is shown.
        if (!apsOptionSet.SubFoldersAndItems.Any()) return;

        foreach (var ost in cloudOptSets)
        {
            bool bFound = false;
            if (doc.IsModelInCloud && TokenHandler.CurrentToken != null)
            {
                foreach (var folder in apsOptionSet.SubFoldersAndItems.OfType<APSFolder>())
                {
                    // The folder name is compared ignoring case, but the model check is a
                    // case-sensitive substring: for Code "A1", folder "a1" with model "Tower_A1"
                    // matches, while model "tower_a1" does not.
                    if (!folder.Name.Equals(ost.Code, StringComparison.OrdinalIgnoreCase)) continue;

                    bFound = folder.SubFoldersAndItems.OfType<APSRevitCloudModel>()
                                      .Any(model => model.Name.Contains(ost.Code));
                    if (bFound) break;
                }
                if (!bFound) optSetsToBeRemoved.Add(ost);
            }
            else
            {
                optSetsToBeRemoved.Add(ost);
            }
        }
        // Removal is deferred until after the loop because removing from a list during foreach
        // throws.
        optSetsToBeRemoved.ForEach(ost => cloudOptSets.Remove(ost));
    }

    private void RemoveNonexistentLocalOptSets(IList<OptSet> optSets, DirectoryInfo diSolvedSets)
    {
        // Keeps an option set only if the folder diSolvedSets\Code exists on disk.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(RemoveNonexistentLocalOptSets)}");

        var optSetsToBeRemoved = new List<OptSet>();
        foreach (var ost in optSets)
        {
            var directory = new DirectoryInfo(Path.Combine(diSolvedSets.FullName, ost.Code));
            if (!directory.Exists) optSetsToBeRemoved.Add(ost);
        }
        optSetsToBeRemoved.ForEach(ost => optSets.Remove(ost));
    }

    private void ProcessLocalSolvedRevitLinks(IList<OptSet> optSets, DirectoryInfo diSolvedSets, IList<RevitLinkType> rvtLinks)
    {
        // Builds one SolvedOptionSet per option set from the files in its folder. A failure on one
        // set shows a dialog and still adds that set, with whatever files were collected before
        // the failure, possibly none.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ProcessLocalSolvedRevitLinks)}");

        foreach (var ost in optSets)
        {
            var optSet = new SolvedOptionSet { OptionSet = ost };

            var directory = new DirectoryInfo(diSolvedSets.FullName + "\\" + ost.Code);

            var srfs = new List<SolvedRevitFile>();
            try
            {
                var localLinks = InsertSolvedRevitLinksFactory.Create()
                 .GetSolvedRevitLocalFile(directory, rvtLinks);
                srfs.AddRange(localLinks);
            }
            catch (IOException ioEx) when (ioEx.Message.IndexOf("cloud file provider is not running", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                // Autodesk Desktop Connector not running
                Logger.messageLogProvider.ShowWarningDialog(
                    $"Unable to read solved set files because the Autodesk Desktop Connector is not running." +
                    Environment.NewLine + Environment.NewLine +
                    $"Please start the Autodesk Desktop Connector and try again." + Environment.NewLine + Environment.NewLine +
                    $"File: {ioEx.Message}");
                Logger.LogWarning($"Cloud file provider not running while collecting Revit Links for option set '{ost.Code}': {ioEx.Message}");
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("collecting Revit Links");
                Logger.LogError(nameof(InsertSolvedRevitLinks), ex);
            }
            // Files are sorted by name so the list order is stable no matter what order the
            // factory returns them in.
            optSet.SolvedRevitFiles = new ObservableCollection<SolvedRevitFile>(
                srfs.OrderBy(srf => srf.Name));
            LocalSolvedOptionSets.Add(optSet);
        }
    }

    private void ProcessCloudSolvedRevitLinks(IList<OptSet> cloudOptSets, APSFolder apsOptionSet, Document doc, IList<RevitLinkInstance> rvtLinksCloud)
    {
        // Builds one cloud entry per remaining option set, collecting matching models from every
        // top-level folder, not only the folder named after the Code.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ProcessCloudSolvedRevitLinks)}");

        if (!apsOptionSet.SubFoldersAndItems.Any()) return;
        // Both guards return before any cloud set is added, so the Cloud tab stays empty without a
        // cloud document and token.
        if (!doc.IsModelInCloud || TokenHandler.CurrentToken == null) return;

        foreach (var ost in cloudOptSets)
        {
            var optSet = new SolvedOptionSet { OptionSet = ost };
            var srfs = new List<SolvedRevitFile>();
            try
            {
                foreach (var apsFolder in apsOptionSet.SubFoldersAndItems.OfType<APSFolder>())
                    AddCloudModelsForOptionSet(apsFolder, ost, doc, rvtLinksCloud, srfs);

                optSet.SolvedRevitFiles = new ObservableCollection<SolvedRevitFile>(
                    srfs.Select(srf => (SolvedRevitCloudFile)srf).OrderBy(srf => srf.Name));
                CloudSolvedOptionSets.Add(optSet);
            }
            catch (Exception ex)
            {
                var message = $"An error occurred while processing the option set '{ost.Name}'. " +
                              $"\r\nPlease check your data and try again. If the problem persists, " +
                              $"contact support for assistance. Error details: {ex.Message}";

                MessageBox.Show(message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogError(nameof(InsertSolvedRevitLinks), ex);
            }
        }
    }

    private void AddCloudModelsForOptionSet(
        APSFolder apsFolder,
        OptSet ost,
        Document doc,
        IList<RevitLinkInstance> rvtLinksCloud,
        IList<SolvedRevitFile> srfs)
    {
        // The disable check runs for every model in the folder, including models whose names do
        // not contain the Code and are then discarded.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(AddCloudModelsForOptionSet)}");

        foreach (var model in apsFolder.SubFoldersAndItems.OfType<APSRevitCloudModel>())
        {
            var apsCloudModel = model;
            var srf = new SolvedRevitCloudFile(apsCloudModel);

            DisableIfCloudLinkExists(doc, rvtLinksCloud, apsCloudModel, srf);

            if (apsCloudModel.Name.Contains(ost.Code)) srfs.Add(srf);
        }
    }

    private void DisableIfCloudLinkExists(Document doc, IList<RevitLinkInstance> rvtLinksCloud, APSRevitCloudModel apsCloudModel, SolvedRevitCloudFile srf)
    {
        // Sets IsEnabled to false when the document already links the model, so the same cloud
        // model cannot be inserted twice.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(DisableIfCloudLinkExists)}");

        var modelName = apsCloudModel.Name.ToLower();
        var modelGUID = apsCloudModel.ModelGuid.ToLower();

        // Only link instances whose type has a cloud path are considered; instances whose type
        // cannot be resolved are skipped.
        var existingCloudLinks = (rvtLinksCloud.Where(rli =>
        {
            RevitLinkType rvtLinkType = (RevitLinkType)doc.GetElement(rli.GetTypeId());
            return rvtLinkType != null && MasterSetTools.PathTypeIsCloudLink(rvtLinkType);
        })).ToList();

        foreach (var rli in existingCloudLinks)
        {
            var rvtLinkType = (RevitLinkType)doc.GetElement(rli.GetTypeId());
            // An unloaded link has no linked document, so it can only be matched by comparing the
            // type name with the model name, both lower-cased.
            if (rli.GetLinkDocument() == null)
            {
                if (String.Compare(modelName, rvtLinkType.Name.ToLower(), false) == 0)
                {
                    srf.IsEnabled = false; break;
                }
            }
            else if (rli.GetLinkDocument().IsModelInCloud)
            {
                // A loaded cloud link is matched by model GUID, with both sides lower-cased before
                // a case-sensitive compare.
                if (string.Compare(modelGUID, rli.GetLinkDocument().GetCloudModelPath().GetModelGUID().ToString().ToLower(), false) == 0)
                {
                    srf.IsEnabled = false; break;
                }
            }
        }
    }

    private void MergeLocalAndCloudSolvedOptionSets()
    {
        // The same SolvedOptionSet objects are shared with the tab collections, so checks made on
        // either tab show up here for the insert command.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(MergeLocalAndCloudSolvedOptionSets)}");

        SolvedOptionSets.Clear();
        foreach (var localSolvedOptionSet in LocalSolvedOptionSets) SolvedOptionSets.Add(localSolvedOptionSet);
        foreach (var cloudSolvedOptionSet in CloudSolvedOptionSets) SolvedOptionSets.Add(cloudSolvedOptionSet);
    }


    // ---------- UI interactions ----------
    private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(SolvedOptionSet_Click)}");

        // The sender must be a CheckBox whose DataContext is a SolvedOptionSet; its IsChecked
        // state is passed down to the set's files.
        var cb = (CheckBox)sender;
        var sost = (SolvedOptionSet)cb.DataContext;
        sost.CheckAll(sost.IsChecked);
    }

    private void CheckAll(ObservableCollection<SolvedOptionSet> solvedOptSets, bool chk)
    {
        // Applies one check state to every option set in the given collection, and each set passes
        // it on to its own files.
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(CheckAll)}");

        foreach (var optSet in solvedOptSets)
            optSet.CheckAll(chk);
    }

    /// <summary>
    /// Applies one expand or collapse state to every option set in the given collection.
    /// </summary>
    private void ExpandAll(ObservableCollection<SolvedOptionSet> solvedOptSets, bool exp)
    {
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(ExpandAll)}");

        foreach (var optSet in solvedOptSets)
            optSet.ExpandAll(exp);
    }
    private void CheckAllCloud_Click(object sender, RoutedEventArgs e)
    {
        // The Cloud buttons act on CloudSolvedOptionSets, and the buttons below act on
        // LocalSolvedOptionSets.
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

    private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(TabControl_SelectionChanged)}");
        // SelectionChanged bubbles up from nested selectors such as lists, so only events raised
        // by a TabControl itself are handled.
        if (e.Source is TabControl)
        {
            var item = (TabItem)((TabControl)sender).SelectedItem;
            // The header text must be exactly "Local" or "Cloud" for either case to apply; any
            // other header leaves ErrorMessage unchanged.
            string header = ((HeaderedContentControl)item).Header.ToString()!;
            switch (header)
            {
                case "Local":
                    ErrorMessage = "";
                    break;
                case "Cloud":
                    if (TokenHandler.CurrentToken == null)
                        ErrorMessage = "Please Sign in to Autodesk Construction Cloud";
                    else if (item.DataContext != null)
                    {
                        // The cast relies on the tab item carrying this window as its DataContext,
                        // which holds when the tab inherits the window's DataContext.
                        var win = (InsertSolvedRevitLinks)item.DataContext!;
                        var lspecfilename = GarbeRenDefaults.GetGarbeRenXML(win.doc);
                        var docProjGuid = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfilename);
                        // When the project IDs match, nothing is assigned, so an earlier message,
                        // such as one set by the constructor, stays visible.
                        if (String.Compare(win.doc.GetProjectId(), docProjGuid, false) != 0)
                            ErrorMessage = "Cannot insert cloud links from a different project. Please verify the GarbeRen settings.";
                    }
                    else
                    {
                        ErrorMessage = "";
                    }
                    break;
                default:
                    break;
            }
        }
    }

    /// <summary>
    /// Each read of this property creates a new RelayCommand that wraps the two methods below.
    /// </summary>
    public System.Windows.Input.ICommand InsertLinkCommand => new RelayCommand(obj => InsertLinkCommand_Execute((Revit.Models.GlobalParameterOptCond?)obj), InsertLinkCommand_CanExecute);

    /// <summary>
    /// Returns true as soon as any file in the merged list is checked, so the insert button enables
    /// from either tab.
    /// </summary>
    private bool InsertLinkCommand_CanExecute(object? obj)
    {
        foreach (var optSet in SolvedOptionSets)
            foreach (var srf in optSet.SolvedRevitFiles)
                if (srf.IsChecked) return true;
        return false;
    }

    private void InsertLinkCommand_Execute(Revit.Models.GlobalParameterOptCond? cond)
    {
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinks)}.{nameof(InsertLinkCommand_Execute)}");

        // Setting DialogResult works only on a window opened with ShowDialog.
        DialogResult = true;
        Close();
    }
}
