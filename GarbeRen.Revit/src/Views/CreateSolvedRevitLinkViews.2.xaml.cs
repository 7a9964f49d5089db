/*
 * Builds a Revit dialog that lists the host's linked models tagged with an option set code and
 * offers their plan, schedule and section views for selection. RefreshAll reads the spec file and
 * the link instances, and builds master lists of local and cloud link files per option set, each
 * with views grouped by description. It also builds a merged ViewGroups list used as the view
 * filter. RefreshSolvedOptionSets then makes filtered copies of the master lists from the current
 * option and view checks, and most click handlers run it and then report the first unloaded link
 * in ErrorMessage. The create command closes with DialogResult true only while at least one view
 * in the filtered copies is checked.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

public partial class CreateSolvedRevitLinkViews : Window
{
    /// <summary>
    /// Cleared and then set to the first unloaded matching link by
    /// CheckAndReportUnloadedRevitLinks; it stays empty when every matching link is loaded.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(CreateSolvedRevitLinkViews));
    public string ErrorMessage
    {
        get { return (string)GetValue(ErrorMessageProperty); }
        set { SetValue(ErrorMessageProperty, value); }
    }


    /// <summary>
    /// Set to true in the constructor when the host model is in the cloud; nothing here sets it
    /// back to false.
    /// </summary>
    public static readonly DependencyProperty IsActiveDocumentCloudModelProperty = DependencyProperty.Register(nameof(IsActiveDocumentCloudModel), typeof(bool), typeof(CreateSolvedRevitLinkViews));
    public bool IsActiveDocumentCloudModel
    {
        get { return (bool)GetValue(IsActiveDocumentCloudModelProperty); }
        set { SetValue(IsActiveDocumentCloudModelProperty, value); }
    }

    /// <summary>
    /// Master list of local link files per option set, rebuilt only by RefreshAll; filtering copies
    /// from it and never changes it.
    /// </summary>
    public static readonly DependencyProperty SolvedOptionSetsProperty = DependencyProperty.Register(nameof(SolvedOptionSets), typeof(ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet> SolvedOptionSets
    {
        get { return (ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>)GetValue(SolvedOptionSetsProperty); }
        set { SetValue(SolvedOptionSetsProperty, value); }
    }

    /// <summary>
    /// Cloud counterpart of SolvedOptionSets, holding only cloud links whose document was loaded
    /// when RefreshAll ran.
    /// </summary>
    public static readonly DependencyProperty CloudSolvedOptionSetsProperty = DependencyProperty.Register(nameof(CloudSolvedOptionSets), typeof(ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet> CloudSolvedOptionSets
    {
        get { return (ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>)GetValue(CloudSolvedOptionSetsProperty); }
        set { SetValue(CloudSolvedOptionSetsProperty, value); }
    }

    /// <summary>
    /// Replaced as a whole on every RefreshSolvedOptionSets with freshly built objects, so check
    /// states set on its items are not copied into the next rebuild.
    /// </summary>
    public static readonly DependencyProperty SolvedOptionSetsFilteredProperty = DependencyProperty.Register(nameof(SolvedOptionSetsFiltered), typeof(ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet> SolvedOptionSetsFiltered
    {
        get { return (ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty); }
        set { SetValue(SolvedOptionSetsFilteredProperty, value); }
    }

    /// <summary>
    /// Cloud counterpart of SolvedOptionSetsFiltered, rebuilt at the same time from
    /// CloudSolvedOptionSets.
    /// </summary>
    public static readonly DependencyProperty CloudSolvedOptionSetsFilteredProperty = DependencyProperty.Register(nameof(CloudSolvedOptionSetsFiltered), typeof(ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet> CloudSolvedOptionSetsFiltered
    {
        get { return (ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>)GetValue(CloudSolvedOptionSetsFilteredProperty); }
        set { SetValue(CloudSolvedOptionSetsFilteredProperty, value); }
    }

    /// <summary>
    /// Option sets read from the spec file; their IsSelected flags drive filtering when
    /// SelOptFilterIndex is 1 and the unloaded-link check for option sets.
    /// </summary>
    public static readonly DependencyProperty OptionSetsProperty = DependencyProperty.Register(nameof(OptionSets), typeof(ObservableCollection<OptSet>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<OptSet> OptionSets
    {
        get { return (ObservableCollection<OptSet>)GetValue(OptionSetsProperty); }
        set { SetValue(OptionSetsProperty, value); }
    }

    /// <summary>
    /// Option groups read from the spec file; the IsSelected flags of their OptSels drive filtering
    /// when SelOptFilterIndex is 0.
    /// </summary>
    public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register(nameof(OptGroups), typeof(ObservableCollection<OptGroup>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<OptGroup> OptGroups
    {
        get { return (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty); }
        set { SetValue(OptGroupsProperty, value); }
    }

    /// <summary>
    /// View filter tree built in RefreshAll: one group per name, merged across all link files, plus
    /// host section views. A linked view survives filtering only if a checked view with the same
    /// name sits in the same-named group here.
    /// </summary>
    public static readonly DependencyProperty ViewGroupsProperty = DependencyProperty.Register(nameof(ViewGroups), typeof(ObservableCollection<ViewGroup>), typeof(CreateSolvedRevitLinkViews));
    public ObservableCollection<ViewGroup> ViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
        set { SetValue(ViewGroupsProperty, value); }
    }

    /// <summary>
    /// Chooses the option filter: 0 keeps option sets sharing a code with a selected OptSel, 1
    /// keeps selected option sets, and any other value applies no option filter. Changing it
    /// rebuilds the filtered lists through the callback below.
    /// </summary>
    public static readonly DependencyProperty SelOptFilterIndexProperty = DependencyProperty.Register(nameof(SelOptFilterIndex), typeof(int), typeof(CreateSolvedRevitLinkViews), new FrameworkPropertyMetadata(OnSelOptFilterIndexChanged));
    public int SelOptFilterIndex
    {
        get { return (int)GetValue(SelOptFilterIndexProperty); }
        set { SetValue(SelOptFilterIndexProperty, value); }
    }
    // Define a static method to handle SelOptFilterIndex value changed
    private static void OnSelOptFilterIndexChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // The callback is static, so the window is recovered from the dependency object before
        // refreshing.
        var createSolvedRevitLinkViews = (CreateSolvedRevitLinkViews)d;
        createSolvedRevitLinkViews.RefreshSolvedOptionSets();
    }

    /// <summary>
    /// Path of the spec XML, set by RefreshAll and read again by CheckUnloadedLinks on each check.
    /// </summary>
    string lspecfile = "";
    /// <summary>
    /// Set in RefreshAll: the project directory and, beneath it, the folder named by
    /// OptionSetsCategory.
    /// </summary>
    DirectoryInfo diProject;
    DirectoryInfo diSolvedSets;
    public Document doc;

    /// <summary>
    /// Expects a non-null document, since RefreshAll and IsModelInCloud both read it; the lists are
    /// filled before DataContext is set, so bindings find them populated.
    /// </summary>
    public CreateSolvedRevitLinkViews(Document _doc)
    {
        InitializeComponent();
        doc = _doc;
        RefreshAll();
        if (doc.IsModelInCloud)
            IsActiveDocumentCloudModel = true;
        DataContext = this;
    }

    #region Handle OptionSet Clicks
    /// <summary>
    /// The bound checkbox has already changed the option set's flag, so the filter and the
    /// unloaded-link check see the new state.
    /// </summary>
    private void OptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptionSet_Click)}");
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionSets();
    }
    private void CheckAllOptSets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllOptSets_Click)}");
        // Flags are set before the refresh, so the rebuilt lists reflect every option set as
        // selected.
        foreach (OptSet ost in OptionSets)
        {
            ost.IsSelected = true;
        }
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionSets();
    }
    private void UncheckAllOptSets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAllOptSets_Click)}");
        foreach (OptSet ost in OptionSets)
        {
            ost.IsSelected = false;
        }
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionSets();
    }
    #endregion
    #region Handle OptionGroup Clicks
    /// <summary>
    /// Copies the group's own flag onto each of its OptSels before refreshing, because the index 0
    /// filter reads only the OptSel flags and not the group flag.
    /// </summary>
    private void OptionGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptionGroup_Click)}");
        CheckBox cbOpg = (CheckBox)sender;
        OptGroup optGroup = (OptGroup)cbOpg.DataContext;
        foreach (OptSel opSel in optGroup.OptSels)
        {
            opSel.IsSelected = optGroup.IsSelected;
        }
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionGroups();
    }

    /// <summary>
    /// An OptSel flag changed through its binding; rebuild and re-check links for the selected
    /// OptSels.
    /// </summary>
    private void OptSel_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(OptSel_Click)}");
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionGroups();
    }
    private void CheckAllOpts_Click(object sender, RoutedEventArgs e)
    {
        CheckAllOpts(true);
    }
    private void UncheckAllOpts_Click(object sender, RoutedEventArgs e)
    {
        CheckAllOpts(false);
    }
    /// <summary>
    /// Applies one state to every group through SelAllOpts, then refreshes once rather than once
    /// per group.
    /// </summary>
    private void CheckAllOpts(bool chk)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllOpts)}");
        foreach (OptGroup optGroup in OptGroups)
        {
            optGroup.SelAllOpts(chk);
        }
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForOptionGroups();
    }

    #endregion
    #region Handle ViewGroup Clicks
    /// <summary>
    /// Expects IsChecked to hold a value, because .Value is read. The group's views are updated
    /// before the refresh so that the view filter sees them.
    /// </summary>
    private void ViewGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ViewGroup_Click)}");
        var cbOpg = (CheckBox)sender;
        ViewGroup vg = (ViewGroup)cbOpg.DataContext;
        vg.CheckAllViews(vg.IsChecked.Value);
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForViews();
    }

    /// <summary>
    /// A single view's check changed; rebuild the filtered lists, then run both unloaded-link
    /// checks.
    /// </summary>
    private void View_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(View_Click)}");
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForViews();
    }
    private void CheckAllViews_Click(object sender, RoutedEventArgs e)
    {
        CheckAllViews(true);
    }
    private void UncheckAllViews_Click(object sender, RoutedEventArgs e)
    {
        CheckAllViews(false);
    }
    /// <summary>
    /// Sets both the group flag and each view, so the group checkbox and its children agree.
    /// </summary>
    private void CheckAllViews(bool chk)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllViews)}");
        foreach (ViewGroup vg in ViewGroups)
        {
            vg.IsChecked = chk;
            vg.CheckAllViews(chk);
        }
        RefreshSolvedOptionSets();
        CheckUnloadedLinksForViews();
    }
    #endregion

    #region Handle Indivudual Checkbox Clicks




    /// <summary>
    /// Acts only on the filtered copy and does not refresh, since a rebuild would replace the
    /// objects being checked.
    /// </summary>
    private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedOptionSet_Click)}");
        var cbOpg = (CheckBox)sender;
        SolvedOptionSet sost = (SolvedOptionSet)cbOpg.DataContext;
        sost.CheckAll(sost.IsChecked);
    }
    /// <summary>
    /// Cascades the file's own check state to its contents through CheckAll, without rebuilding the
    /// lists.
    /// </summary>
    private void SolvedRevitFile_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedRevitFile_Click)}");
        var cbSRF = (CheckBox)sender;
        var sft = (SolvedRevitFile)cbSRF.DataContext;
        sft.CheckAll(sft.IsChecked);
    }
    /// <summary>
    /// Views with IsEnabled false are skipped, so views that already exist in the host keep their
    /// state when the whole group is toggled.
    /// </summary>
    private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(SolvedViewGroup_Click)}");
        var cbVG = (CheckBox)sender;
        var vg = (ViewGroup)cbVG.DataContext;
        foreach (ViewModel vwm in vg.Views)
        {
            if (vwm.IsEnabled)
                vwm.IsChecked = vg.IsChecked;
        }
    }

    #endregion
    #region Handle "All" Button Clicks
    /// <summary>
    /// The cloud buttons act on the filtered cloud list only; the master lists and the local tree
    /// are untouched.
    /// </summary>
    private void CheckAllCloud_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAllCloud_Click)}");
        foreach (SolvedOptionSet sft in CloudSolvedOptionSetsFiltered)
        {
            sft.CheckAll(true);
        }
    }
    private void UncheckAllCloud_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAllCloud_Click)}");
        foreach (SolvedOptionSet sft in CloudSolvedOptionSetsFiltered)
        {
            sft.CheckAll(false);
        }
    }
    private void ExpandAllCloud_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ExpandAllCloud_Click)}");
        foreach (SolvedOptionSet sft in CloudSolvedOptionSetsFiltered)
        {
            sft.ExpandAll(true);
        }
    }
    private void CollapseAllCloud_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CollapseAllCloud_Click)}");
        foreach (SolvedOptionSet sft in CloudSolvedOptionSetsFiltered)
        {
            sft.ExpandAll(false);
        }
    }
    /// <summary>
    /// The local buttons act only on SolvedOptionSetsFiltered, the objects shown in the local tree.
    /// </summary>
    private void CheckAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAll_Click)}");
        foreach (SolvedOptionSet sft in SolvedOptionSetsFiltered)
        {
            sft.CheckAll(true);
        }
    }
    private void UncheckAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(UncheckAll_Click)}");
        foreach (SolvedOptionSet sft in SolvedOptionSetsFiltered)
        {
            sft.CheckAll(false);
        }
    }
    private void ExpandAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(ExpandAll_Click)}");
        foreach (SolvedOptionSet sft in SolvedOptionSetsFiltered)
        {
            sft.ExpandAll(true);
        }
    }
    private void CollapseAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CollapseAll_Click)}");
        foreach (SolvedOptionSet sft in SolvedOptionSetsFiltered)
        {
            sft.ExpandAll(false);
        }
    }
    #endregion

    /// <summary>
    /// Closing here reports false, which separates cancel from the create command's true result.
    /// </summary>
    private void Close_Click(object sender, RoutedEventArgs e)
    {
        DialogResult = false;
        Close();
    }
    /// <summary>
    /// ShowDialog returns a nullable bool, and links are inserted only on an explicit true.
    /// </summary>
    private void AddLink_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(AddLink_Click)}");
        InsertSolvedRevitLinks isrl = new InsertSolvedRevitLinks(doc);
        if (isrl.ShowDialog() ?? false)
        {
            MasterSetTools.InsertSolvedRevitLinks(doc, isrl.SolvedOptionSets.ToList());
            // RefreshAll reloads OptGroups and OptionSets from the spec file, so selections made
            // earlier in this window are replaced by freshly read objects.
            RefreshAll();
        }
    }

    /// <summary>
    /// Both filtered lists are rebuilt from the master lists each time; nothing from the previous
    /// filtered objects is reused.
    /// </summary>
    private void RefreshSolvedOptionSets()
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(RefreshSolvedOptionSets)}");
        List<GarbeRen.Revit.Models.SolvedOptionSet> sostf = FilterAndOrganizeSolvedOptionSets(SolvedOptionSets.ToList());
        var sostc = FilterAndOrganizeSolvedOptionSets(CloudSolvedOptionSets.ToList());
        SolvedOptionSetsFiltered = new ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>(sostf);
        CloudSolvedOptionSetsFiltered = new ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>(sostc);
    }


    /// <summary>
    /// Re-reads the option sets from the spec file and keeps those that contain any selected code.
    /// For example, with selected code A1, a set holding A1 and B2 is checked and a set holding
    /// only B1 is not.
    /// </summary>
    private void CheckUnloadedLinks(List<OptSel> optSels)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckUnloadedLinks)}");
        List<OptSet> OptSets = GarbeRenXml.GetOptSets(lspecfile).ToList();
        OptSets = OptSets.Where(ost => ost.OptSels.Any(os => optSels.Any(osel => osel.Code == os.Code))).ToList();
        CheckAndReportUnloadedRevitLinks(OptSets);
    }
    /// <summary>
    /// Option sets are already the unit the report works on, so they pass straight through.
    /// </summary>
    private void CheckUnloadedLinks(List<OptSet> OptSets)
    {
        CheckAndReportUnloadedRevitLinks(OptSets);
    }
    /// <summary>
    /// Walks option sets, then link instances, and matches each instance's stored OptionSetCode
    /// against the set code without regard to case. The first matching link whose document is null
    /// is reported, and both loops stop at once, so at most one link is named.
    /// </summary>
    private void CheckAndReportUnloadedRevitLinks(List<OptSet> OptSets)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckAndReportUnloadedRevitLinks)}");
        // Cleared first, so a check that finds nothing leaves no stale message from an earlier
        // run.
        ErrorMessage = "";
        var sch = SchemaProvider.MasterSetDataSchema();
        var rlis = new FilteredElementCollector(doc)
           .OfClass(typeof(RevitLinkInstance))
           .ToList();
        bool exitLoop = false;


        foreach (OptSet ost in OptSets)
        {
            if (exitLoop)
                break;
            foreach (RevitLinkInstance rli in rlis)
            {
                if (exitLoop)
                    break;
                var dataStorageDao = ElementDaoFactory.Create(rli);
                var entity = dataStorageDao.GetEntity(sch);
                // Links without MasterSet data are not tied to any option set and are ignored.
                if (!entity.IsValid())
                    continue;
                if (entity.Get<string>("OptionSetCode").ToLower() != ost.Code.ToLower())
                    continue;
                Document rdoc = rli.GetLinkDocument();

                // A loaded link has a document, so only unloaded links fall through to the report.
                if (rdoc != null)
                    continue;
                string thisLink = rli.Name;
                // Trims the instance name to end after ".rvt". For example, "Tower.rvt : 2 :
                // location A" becomes "Tower.rvt". If ".rvt" is absent, IndexOf gives -1 and the
                // first three characters are kept.
                thisLink = thisLink.Substring(0, thisLink.IndexOf(".rvt") + (".rvt").Length);
                ErrorMessage = $"The link '{thisLink}' is not loaded.";
                exitLoop = true;
            }
        }
    }
    /// <summary>
    /// Flattens the OptSels of every group and keeps only the selected ones.
    /// </summary>
    private void CheckUnloadedLinksForOptionGroups()
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(CheckUnloadedLinksForOptionGroups)}");
        List<OptSel> optGroups = new List<OptSel>();
        optGroups = OptGroups.Select(opg => opg.OptSels).SelectMany(osl => osl).Where(osl => osl.IsSelected).ToList();
        CheckUnloadedLinks(optGroups);
    }

    private void CheckUnloadedLinksForOptionSets()
    {
        CheckUnloadedLinks(OptionSets.Where(ost => ost.IsSelected).ToList());
    }

    /// <summary>
    /// Each check clears ErrorMessage before running, so the message left after this method is the
    /// one from the option set check.
    /// </summary>
    private void CheckUnloadedLinksForViews()
    {
        CheckUnloadedLinksForOptionGroups();
        CheckUnloadedLinksForOptionSets();
    }

    /// <summary>
    /// Returns new option set, file, group and view objects, so the master lists stay unchanged.
    /// Sets, files and view groups with nothing left after filtering are dropped.
    /// </summary>
    private List<GarbeRen.Revit.Models.SolvedOptionSet> FilterAndOrganizeSolvedOptionSets(List<GarbeRen.Revit.Models.SolvedOptionSet> solvedOptionSets)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(FilterAndOrganizeSolvedOptionSets)}");
        var filtered_SolvedOptionSets = new List<GarbeRen.Revit.Models.SolvedOptionSet>();

        foreach (var solvedOptionSet in solvedOptionSets)
        {
            // Index 0 keeps a set if any of its OptSels shares a code with a selected OptSel in
            // any group. The break only leaves the innermost loop, but the flag is final once it
            // is set.
            if (SelOptFilterIndex == 0)
            {
                var isAnyMatched = false;
                foreach (var opSel in solvedOptionSet.OptionSet.OptSels)
                {
                    foreach (var optGroup in OptGroups)
                    {
                        foreach (var os in optGroup.OptSels)
                        {
                            if (os.Code == opSel.Code && os.IsSelected)
                            {
                                isAnyMatched = true;
                                break;
                            }
                        }
                    }
                }
                if (!isAnyMatched)
                    continue;
            }
            else if (SelOptFilterIndex == 1)
            {
                // Index 1 keeps a set only if an option set with the same code is selected.
                var osts = OptionSets.Where(ost => ost.Code == solvedOptionSet.OptionSet.Code && ost.IsSelected);
                if (osts.Count() < 1)
                    continue;
            }

            // A fresh copy shares the OptionSet reference but gets its own file list.
            var osetTmp = new GarbeRen.Revit.Models.SolvedOptionSet();
            osetTmp.OptionSet = solvedOptionSet.OptionSet;
            foreach (var solvedRevitFiles in solvedOptionSet.SolvedRevitFiles)
            {
                SolvedRevitFile srfdy = null;
                SolvedRevitFile srfst = null;
                // Any file that is not a cloud file is treated as a local file.
                if (solvedRevitFiles is SolvedRevitCloudFile)
                {
                    var srf = (SolvedRevitCloudFile)solvedRevitFiles;
                    SolvedRevitCloudFile srfTmp;
                    // With no APS model, the copy is built from the stored project and model GUIDs
                    // and the name.
                    if (srf.APSRevitCloudModel == null)
                        srfTmp = new SolvedRevitCloudFile(srf.ProjectGuid, srf.ModelGuid, srf.Name);
                    else
                    {
                        srfTmp = new SolvedRevitCloudFile(srf.APSRevitCloudModel);
                    }
                    srfdy = srf;
                    srfst = srfTmp;
                }
                else
                {
                    var srf = (SolvedRevitLocalFile)solvedRevitFiles;
                    var srfTmp = new SolvedRevitLocalFile(srf.FileInfo);
                    srfdy = srf;
                    srfst = srfTmp;
                }
                // srfdy is the source file whose groups are read, and srfst is the new copy that
                // receives the filtered groups.
                var vgTmps = new List<ViewGroup>();
                foreach (ViewGroup vgdy in srfdy.ViewGroups)
                {
                    ViewGroup vgTmp = new ViewGroup(vgdy.Name);
                    foreach (var viewModeldy in vgdy.Views)
                    {
                        // Groups are matched by name against the filter tree, so a linked group
                        // with no namesake in ViewGroups contributes nothing.
                        foreach (ViewGroup vg in ViewGroups)
                        {
                            if (vg.Name == vgdy.Name)
                            {
                                // Views match by view name and must be explicitly checked; an
                                // unchecked or indeterminate filter view removes the linked view.
                                var vmslt = vg.Views.Where(vmTmp => vmTmp.View.Name == viewModeldy.View.Name && vmTmp.IsChecked == true);
                                if (vmslt.Count() > 0)
                                {
                                    ViewModel vm = new ViewModel(viewModeldy.View);
                                    // IsEnabled is carried over, so views that already exist in
                                    // the host remain disabled in the filtered tree.
                                    vm.IsEnabled = viewModeldy.IsEnabled;
                                    vgTmp.Views.Add(vm);
                                }
                            }
                        }
                    }
                    // Empty groups are dropped, and a file is added only if at least one group
                    // survives.
                    if (vgTmp.Views.Count > 0)
                        vgTmps.Add(vgTmp);
                }
                if (vgTmps.Count > 0)
                {
                    srfst.ViewGroups = new ObservableCollection<ViewGroup>(vgTmps);
                    osetTmp.SolvedRevitFiles.Add(srfst);
                }
            }
            if (osetTmp.SolvedRevitFiles.Count > 0)
                filtered_SolvedOptionSets.Add(osetTmp);
        }
        return filtered_SolvedOptionSets;
    }



    /// <summary>
    /// Rebuilds everything from the document and the spec file, and ends by rebuilding the filtered
    /// lists.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(RefreshAll)}");
        // STEP 1: Fetch Revit Schema and collect Revit Links
        var sch = SchemaProvider.MasterSetDataSchema();
        // All link instances are collected once and reused for every option set.
        var rlis = new FilteredElementCollector(doc)
           .OfClass(typeof(RevitLinkInstance))
           .ToList();

        // STEP 2: Second Filtered Element Collector
        List<ElementFilter> filterList = new List<ElementFilter>
            {
                new ElementClassFilter(typeof(ViewPlan)),
                new ElementClassFilter(typeof(ViewSchedule)),
                new ElementClassFilter(typeof(ViewSection))
            };
        // Host views of those classes, used to detect linked views already created in the host
        // under a "-code" suffix.
        var cAllView = new FilteredElementCollector(doc);
        cAllView.WherePasses(new LogicalOrFilter(filterList));

        // STEP 3: Fetch LSPEC File                
        lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
        diProject = GarbeRenDefaults.GetProjectDir(doc);
        diSolvedSets = new DirectoryInfo(diProject.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory);
        // The groups and sets are read once here; CheckUnloadedLinks reads the sets again on each
        // check.
        OptGroups = GarbeRenXml.GetOptGroups(lspecfile);
        ObservableCollection<OptSet> ost = GarbeRenXml.GetOptSets(lspecfile);

        OptionSets = new ObservableCollection<OptSet>(ost);
        SolvedOptionSets = new ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>();
        CloudSolvedOptionSets = new ObservableCollection<GarbeRen.Revit.Models.SolvedOptionSet>();
        // Each option set gets a local and a cloud bucket; a bucket is kept only if a matching
        // link gave it a file.
        foreach (var ost2 in ost)
        {
            var osoSetLocal = new GarbeRen.Revit.Models.SolvedOptionSet();
            osoSetLocal.OptionSet = ost2;
            var osoSetCloud = new GarbeRen.Revit.Models.SolvedOptionSet();
            osoSetCloud.OptionSet = ost2;
            foreach (RevitLinkInstance rli in rlis)
            {
                var dataStorageDao = ElementDaoFactory.Create(rli);
                var entity = dataStorageDao.GetEntity(sch);
                if (!entity.IsValid())
                    continue;
                // Codes are compared case-insensitively, so "opt1" matches "OPT1".
                if (entity.Get<string>("OptionSetCode").ToLower() != ost2.Code.ToLower())
                    continue;
                RevitLinkType rlt = (RevitLinkType)doc.GetElement(rli.GetTypeId());
                var isCloudModel = false;
                isCloudModel = MasterSetTools.PathTypeIsCloudLink(rlt);

                if (isCloudModel)
                {
                    RevitLinkModel rlm = new RevitLinkModel(rlt, ost2, doc);
                    // A cloud link needs its loaded document to read GUIDs, so unloaded cloud
                    // links are left out entirely, while unloaded local links are added but
                    // disabled.
                    var lDoc = rli.GetLinkDocument();
                    if (lDoc != null)
                    {
                        var modelGuid = lDoc.GetCloudModelPath().GetModelGUID().ToString();
                        var projectGuid = lDoc.GetCloudModelPath().GetProjectGUID().ToString();
                        // Several instances of one cloud model collapse into one file, matched by
                        // model GUID without regard to case.
                        var isFound = osoSetCloud.SolvedRevitFiles
                           .Select(srfTmp => (SolvedRevitCloudFile)srfTmp)
                           .Where(srfTmp => srfTmp.ModelGuid.ToLower() == modelGuid.ToLower())
                           .Count();
                        if (isFound < 1)
                        {
                            var sfTmp = new SolvedRevitCloudFile(projectGuid, modelGuid, lDoc.PathName);
                            osoSetCloud.SolvedRevitFiles.Add(sfTmp);
                            FilterAndGroupLinkedDocumentViews(filterList, cAllView, osoSetCloud, rli, sfTmp);
                        }
                    }
                }
                else
                {
                    // The local file is identified by the absolute path of the link type's
                    // external file reference.
                    var fileInfo = new FileInfo(ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath()));
                    // Several instances of one local file collapse into one entry, matched by full
                    // path without regard to case.
                    var isFound = osoSetLocal.SolvedRevitFiles
                       .Select(srfTmp => (SolvedRevitLocalFile)srfTmp)
                       .Where(srfTmp => srfTmp.FileInfo.FullName.ToLower() == fileInfo.FullName.ToLower())
                       .Count();
                    if (isFound < 1)
                    {
                        var sfTmp = new SolvedRevitLocalFile(fileInfo);
                        osoSetLocal.SolvedRevitFiles.Add(sfTmp);
                        FilterAndGroupLinkedDocumentViews(filterList, cAllView, osoSetLocal, rli, sfTmp);
                    }
                }
            }
            if (osoSetLocal.SolvedRevitFiles.Count > 0)
                SolvedOptionSets.Add(osoSetLocal);
            if (osoSetCloud.SolvedRevitFiles.Count > 0)
                CloudSolvedOptionSets.Add(osoSetCloud);
        }
        // Builds the filter tree from the link files: one group per name, with each view name kept
        // once per group.
        ViewGroups = new ObservableCollection<ViewGroup>();

        var solvedOptionSets = new List<GarbeRen.Revit.Models.SolvedOptionSet>();
        solvedOptionSets.AddRange(SolvedOptionSets);
        solvedOptionSets.AddRange(CloudSolvedOptionSets);

        foreach (var sost in solvedOptionSets)
        {
            foreach (var srf in sost.SolvedRevitFiles)
            {
                // Groups whose ViewType is Section or Elevation are skipped here; host section
                // views are added in the loop below.
                foreach (var vg in srf.ViewGroups.Where(vgTmp => vgTmp.ViewType != ViewType.Section && vgTmp.ViewType != ViewType.Elevation).ToList())
                {
                    foreach (var vm in vg.Views)
                    {
                        // For example, if two link files both have a group "Plans" with view
                        // "L01", the tree ends up with one "Plans" group holding one "L01".
                        var vgs = ViewGroups.Where(vgTmp => vgTmp.Name == vg.Name);
                        if (vgs.Count() > 0)
                        {
                            var vgz = vgs.ElementAtOrDefault(0);
                            var vms = vgz.Views.Where(vmTmp => vmTmp.View.Name == vm.View.Name);
                            if (vms.Count() < 1)
                                vgz.Views.Add(new ViewModel(vm.View));
                        }
                        else
                        {
                            var vgTmp = new ViewGroup(vg.Name);
                            vgTmp.Views.Add(new ViewModel(vm.View));
                            ViewGroups.Add(vgTmp);
                        }
                    }
                }
            }
        }

        // Adds host section views that are not templates and carry no MasterSet entity, grouped by
        // their VIEW_DESCRIPTION value.
        var fec = new FilteredElementCollector(doc);
        fec.OfClass(typeof(ViewSection));
        foreach (ViewSection vp in fec)
        {
            var fei = ElementDaoFactory.Create(vp);
            if (vp.IsTemplate || fei.GetEntity(sch).IsValid())
                continue;
            var vgMatch = ViewGroups.Where(vgTmp => vgTmp.Name == vp.get_Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString());
            if (vgMatch.Count() > 0)
            {
                var vgTmp = vgMatch.ElementAtOrDefault(0);
                // This duplicate test compares existing view names with the section's description
                // value, not with the section's own name.
                var vmTmp = vgTmp.Views.Where(vmTmp => vmTmp.View.Name == vp.get_Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString());
                if (vmTmp.Count() < 1)
                    vgTmp.Views.Add(new GarbeRen.Revit.Models.ViewModel(vp));
            }
            else
            {
                var vgTmp = new ViewGroup(vp);
                vgTmp.Views.Add(new GarbeRen.Revit.Models.ViewModel(vp));
                ViewGroups.Add(vgTmp);
            }
        }

        // The filtered lists depend on the new OptGroups, OptionSets and ViewGroups, so they are
        // rebuilt last.
        RefreshSolvedOptionSets();
    }

    /// <summary>
    /// For an unloaded link, the file is marked disabled and gets no view groups. For a loaded
    /// link, its views are grouped by VIEW_DESCRIPTION and sorted by group name, then by view name.
    /// </summary>
    private void FilterAndGroupLinkedDocumentViews(List<ElementFilter> filterList, FilteredElementCollector cAllView, GarbeRen.Revit.Models.SolvedOptionSet sost, RevitLinkInstance rli, GarbeRen.Revit.Models.SolvedRevitFile srf)
    {
        Logger.LogDebug($"{nameof(CreateSolvedRevitLinkViews)}.{nameof(FilterAndGroupLinkedDocumentViews)}");
        Document rdoc = rli.GetLinkDocument();
        if (rdoc == null)
            srf.IsEnabled = false;
        else
        {
            var cLinkedVGs = new FilteredElementCollector(rdoc);
            cLinkedVGs.WherePasses(new LogicalOrFilter(filterList));
            var rdocViewsAll = cLinkedVGs.Select(v => (View)v);
            // Templates are dropped, and so are views whose OwnerViewId is set.
            var rdocViews = rdocViewsAll.Where(v => !v.IsTemplate && v.OwnerViewId == ElementId.InvalidElementId).ToList();
            var vpss = new List<GarbeRen.Revit.Models.ViewGroup>();
            foreach (var vp in rdocViews)
            {
                var vm = new GarbeRen.Revit.Models.ViewModel(vp);
                // A linked view is disabled when the host already has a view of the same type
                // named "<view name>-<option set code>". For example, linked "L01" with code
                // "OPT2" is disabled if the host has "L01-OPT2".
                var vps = cAllView.Select(vpTmp => (View)vpTmp).Where(vpTmp => vpTmp.ViewType == vp.ViewType && vpTmp.Name == vp.Name + "-" + sost.OptionSet.Code);
                if (vps.Count() > 0)
                    vm.IsEnabled = false;

                // Groups are keyed by the view's VIEW_DESCRIPTION value; the first view with a new
                // value starts the group.
                var vms = vpss.Where(vg => vg.Name == vp.get_Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString());
                if (vms.Count() < 1)
                {
                    var vmTmp = new GarbeRen.Revit.Models.ViewGroup(vp);
                    vmTmp.Views.Add(vm);
                    vpss.Add(vmTmp);
                }
                else
                {
                    var vTmp = vms.ElementAtOrDefault(0);
                    vTmp.Views.Add(vm);
                }
            }
            // Groups are sorted by name; each group's view list is then replaced by a copy sorted
            // by view name.
            var thisVpss = vpss.OrderBy(vg => vg.Name);
            srf.ViewGroups = new ObservableCollection<GarbeRen.Revit.Models.ViewGroup>(thisVpss);
            foreach (var vg in srf.ViewGroups)
            {
                vg.Views = new ObservableCollection<GarbeRen.Revit.Models.ViewModel>(vg.Views.OrderBy(vm => vm.View.Name));
            }
        }

    }

    /// <summary>
    /// A new RelayCommand is built on each read, wired to the two methods below.
    /// </summary>
    public ICommand CreateSelectedViewsCommand
    {
        get
        {
            return new RelayCommand(CreateSelectedViewsCommand_Execute, CreateSelectedViewsCommand_CanExecute);
        }
    }

    /// <summary>
    /// Scans both filtered lists and returns true at the first checked view. A null IsChecked
    /// counts as unchecked, and empty lists give false.
    /// </summary>
    private bool CreateSelectedViewsCommand_CanExecute(object obj)
    {
        var new_SolvedOptionSets = new List<GarbeRen.Revit.Models.SolvedOptionSet>();
        new_SolvedOptionSets.AddRange(SolvedOptionSetsFiltered);
        new_SolvedOptionSets.AddRange(CloudSolvedOptionSetsFiltered);
        foreach (GarbeRen.Revit.Models.SolvedOptionSet sost in new_SolvedOptionSets)
        {
            foreach (GarbeRen.Revit.Models.SolvedRevitFile srf in sost.SolvedRevitFiles)
            {
                foreach (ViewGroup vg in srf.ViewGroups)
                {
                    foreach (ViewModel vm in vg.Views)
                    {
                        if (vm.IsChecked ?? false)
                            return true;
                    }
                }
            }
        }
        return false;
    }

    /// <summary>
    /// Only sets the result and closes; the checked views remain in the filtered collections on
    /// this window.
    /// </summary>
    private void CreateSelectedViewsCommand_Execute(object obj)
    {
        DialogResult = true;
        Close();
    }

}
