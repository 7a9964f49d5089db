/*
 * A view model for a WPF dialog in which the user picks option sets, grouped by option groups,
 * before uploading cloud models. The two-argument constructor reads option sets and option groups
 * from the lspec file and adds one set-group named after the first option group. It then builds
 * the OptSetsGrouped tree and disables every option set that has no model file on disk. Most
 * commands change OptSetGroups or the selection flags, and ReloadOptSets rebuilds the tree from
 * both collections. The doc and lspecFile fields are filled only by that constructor and are read
 * by the OK check, the used-set selection and the file scan.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.ViewModels;

/// <summary>
/// Derives from DependencyObject so the binding properties below can be registered as dependency
/// properties, which notify bindings of changes without further code.
/// </summary>
public class ManuallyUploadCloudModelViewModel : DependencyObject
{
    // -----------------
    // Public Binding Properties
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(ManuallyUploadCloudModelViewModel));
    /// <summary>
    /// SolvedCategory is the user's choice, while SolvedCategoryAvailable is set by
    /// GetAvailableSolvedSets from the files found on disk.
    /// </summary>
    public static readonly DependencyProperty SolvedCategoryProperty = DependencyProperty.Register("SolvedCategory", typeof(bool), typeof(ManuallyUploadCloudModelViewModel));
    public static readonly DependencyProperty SolvedCategoryAvailableProperty = DependencyProperty.Register("SolvedCategoryAvailable", typeof(bool), typeof(ManuallyUploadCloudModelViewModel));

    /// <summary>
    /// OptSetsGrouped is the tree shown to the user, rebuilt by ReloadOptSets from OptSets and
    /// OptSetGroups.
    /// </summary>
    public static readonly DependencyProperty OptSetsGroupedProperty = DependencyProperty.Register("OptSetsGrouped", typeof(OptSetGroup), typeof(ManuallyUploadCloudModelViewModel));
    /// <summary>
    /// OptSetGroups holds the groupings the user has added, while OptGroups is the source list read
    /// from the lspec file; add and remove keep OptSetGroups no longer than OptGroups.
    /// </summary>
    public static readonly DependencyProperty OptSetGroupsProperty = DependencyProperty.Register("OptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(ManuallyUploadCloudModelViewModel));
    public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(ManuallyUploadCloudModelViewModel));
    public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(ManuallyUploadCloudModelViewModel));

    public string ErrorMessage
    {
        get => Conversions.ToString(GetValue(ErrorMessageProperty));
        set => SetValue(ErrorMessageProperty, value);
    }

    public bool SolvedCategory
    {
        // The property is registered as bool without metadata, so an unset value reads as false.
        get => Conversions.ToBoolean(GetValue(SolvedCategoryProperty));
        set => SetValue(SolvedCategoryProperty, value);
    }

    public bool SolvedCategoryAvailable
    {
        get => Conversions.ToBoolean(GetValue(SolvedCategoryAvailableProperty));
        set => SetValue(SolvedCategoryAvailableProperty, value);
    }

    public OptSetGroup OptSetsGrouped
    {
        get => (OptSetGroup)GetValue(OptSetsGroupedProperty);
        set => SetValue(OptSetsGroupedProperty, value);
    }

    public ObservableCollection<OptGroup> OptSetGroups
    {
        get => (ObservableCollection<OptGroup>)GetValue(OptSetGroupsProperty);
        set => SetValue(OptSetGroupsProperty, value);
    }

    public ObservableCollection<OptSet> OptSets
    {
        get => (ObservableCollection<OptSet>)GetValue(OptSetsProperty);
        set => SetValue(OptSetsProperty, value);
    }

    public ObservableCollection<OptGroup> OptGroups
    {
        get => (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
        set => SetValue(OptGroupsProperty, value);
    }

    /// <summary>
    /// Each read of this property creates a new RelayCommand around the private execute and
    /// can-execute methods.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);

    /// <summary>
    /// Reads the three saved hub, project and folder settings from the lspec file on every
    /// evaluation. When any is null or empty it returns false and sets ErrorMessage; the true path
    /// leaves ErrorMessage unchanged.
    /// </summary>
    private bool OkCommand_CanExecute(object obj)
    {
        string hubName = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecFile);
        string projName = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecFile);
        string folderName = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecFile);

        if (!string.IsNullOrEmpty(hubName) && !string.IsNullOrEmpty(projName) && !string.IsNullOrEmpty(folderName))
            return true;

        ErrorMessage = "Please select a hub, project, and folder and save settings before proceeding with the upload.";
        return false;
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(OkCommand_Execute)}");
        // The command parameter is expected to be the dialog window; setting DialogResult closes a
        // window opened with ShowDialog and returns this value to the caller.
        var window = obj as Window;
        window.DialogResult = true;
    }

    public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);

    private bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CancelCommand_Execute)}");
        var window = obj as Window;
        window.DialogResult = false;
    }

    // -----------------
    // Solver Set Commands
    public ICommand AddOptSetGroupCommand => new RelayCommand(AddOptSetGroupCommand_Execute, AddOptSetGroupCommand_CanExecute);

    /// <summary>
    /// Adding is allowed only while there are fewer set-groups than option groups. For example, 3
    /// OptGroups with 2 OptSetGroups gives true, 3 with 3 gives false, and an empty OptGroups
    /// always gives false.
    /// </summary>
    private bool AddOptSetGroupCommand_CanExecute(object obj)
    {
        if (OptGroups.Count < 1)
            return false;
        if (!(OptSetGroups.Count < OptGroups.Count))
            return false;
        return true;
    }

    private void AddOptSetGroupCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(AddOptSetGroupCommand_Execute)}");

        var og = new OptGroup(false);
        try
        {
            // The new group takes the name of the option group at the index equal to the current
            // count, so groups are named in OptGroups order: with two already added it gets
            // OptGroups[2].Name.
            og.Name = OptGroups[OptSetGroups.Count].Name;
        }
        catch (Exception ex)
        {
            // Any exception, such as an out-of-range index, is logged as a warning and swallowed,
            // and the group is still added without a name.
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }

        // Unlike removal, adding leaves OptSetsGrouped as it was until a reload runs.
        OptSetGroups.Add(og);
    }

    public ICommand RemoveOptSetGroupCommand => new RelayCommand(RemoveOptSetGroupCommand_Execute, RemoveOptSetGroupCommand_CanExecute);

    private bool RemoveOptSetGroupCommand_CanExecute(object obj)
    {
        if (OptSetGroups.Count > 0)
            return true;
        return false;
    }

    private void RemoveOptSetGroupCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(RemoveOptSetGroupCommand_Execute)}");

        if (OptSetGroups.Count > 0)
        {
            // Removing only the last entry keeps the count-based naming in step, so the next add
            // reuses the name just removed; the tree is then rebuilt.
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1);
            ReloadOptSets();
        }
    }

    public ICommand ReloadOptSetsCommand => new RelayCommand(ReloadOptSetsCommand_Execute, ReloadOptSetsCommand_CanExecute);

    private bool ReloadOptSetsCommand_CanExecute(object obj)
    {
        return true;
    }

    private void ReloadOptSetsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ReloadOptSetsCommand_Execute)}");
        ReloadOptSets();
    }

    /// <summary>
    /// The parameter is cast straight to OptSetGroup here, while the check, expand and collapse
    /// commands first test its type.
    /// </summary>
    public ICommand OptSetGroupClickCommand => new RelayCommand(o => OptSetGroupClickCommand_Execute((OptSetGroup)o), OptSetGroupClickCommand_CanExecute);

    private bool OptSetGroupClickCommand_CanExecute(object obj)
    {
        return true;
    }

    private void OptSetGroupClickCommand_Execute(OptSetGroup osg)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(OptSetGroupClickCommand_Execute)}");
        // Pushes the group's own IsSelected state down to all of its child sets.
        if (osg.IsSelected)
        {
            // expect to select all child option sets
            osg.SelAllSets(true);
            // unless they are disabled
            foreach (var ost in OptSets)
            {
                // This loop runs over every OptSet, not only this group's children, and clears the
                // selection of each disabled set.
                if (!ost.IsEnabled)
                    ost.IsSelected = false;
            }
        }
        else
        {
            osg.SelAllSets(false);
        }
    }

    public ICommand CheckAllCommand => new RelayCommand(CheckAllCommand_Execute, CheckAllCommand_CanExecute);

    private bool CheckAllCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CheckAllCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CheckAllCommand_Execute)}");
        // Parameters that are not an OptSetGroup are ignored, and the same holds for the three
        // commands below.
        if (obj is OptSetGroup)
        {
            var osg = (OptSetGroup)obj;
            osg.SelAllSets(true);
        }
    }

    public ICommand UncheckAllCommand => new RelayCommand(UncheckAllCommand_Execute, UncheckAllCommand_CanExecute);

    private bool UncheckAllCommand_CanExecute(object obj)
    {
        return true;
    }

    private void UncheckAllCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(UncheckAllCommand_Execute)}");
        if (obj is OptSetGroup)
        {
            var osg = (OptSetGroup)obj;
            osg.SelAllSets(false);
        }
    }

    public ICommand ExpandAllCommand => new RelayCommand(ExpandAllCommand_Execute, ExpandAllCommand_CanExecute);

    private bool ExpandAllCommand_CanExecute(object obj)
    {
        return true;
    }

    private void ExpandAllCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ExpandAllCommand_Execute)}");
        if (obj is OptSetGroup)
        {
            var osg = (OptSetGroup)obj;
            osg.ExpandAllSets(true);
        }
    }

    public ICommand CollapseAllCommand => new RelayCommand(CollapseAllCommand_Execute, CollapseAllCommand_CanExecute);

    private bool CollapseAllCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CollapseAllCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CollapseAllCommand_Execute)}");
        if (obj is OptSetGroup)
        {
            var osg = (OptSetGroup)obj;
            osg.ExpandAllSets(false);
        }
    }

    public ICommand SelectUsedCommand => new RelayCommand(_ => SelectUsedCommand_Execute(), _ => SelectUsedCommand_CanExecute());

    private bool SelectUsedCommand_CanExecute()
    {
        return true;
    }

    /// <summary>
    /// Clears every selection, then selects each OptSet whose Code matches, ordinally, a code
    /// returned by GetUsedOptSets for the Revit document. For example, used codes A1 and B2 with
    /// sets A1, B2 and C3 select A1 and B2 only. IsEnabled is not checked here.
    /// </summary>
    private void SelectUsedCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(SelectUsedCommand_Execute)}");

        // uncheck all first
        foreach (var ost in OptSets)
            ost.IsSelected = false;

        // get the used OptSets
        var sltTmps = ProjectTools.GetUsedOptSets(doc);
        foreach (var ost1 in OptSets)
        {
            // Local copy captured by the query, which runs at once through Count().
            var ost = ost1;
            var usedTmps1 = from ostTmp in sltTmps
                            where string.Equals(ostTmp.Code, ost.Code, StringComparison.Ordinal)
                            select ostTmp;
            if (usedTmps1.Count() > 0)
                ost.IsSelected = true;
        }
    }

    // -----------------
    // Support Methods

    private void ReloadOptSets()
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ReloadOptSets)}");

        // Passes list snapshots of both collections, so this must run after OptSetsGrouped exists,
        // as the constructor arranges.
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList(), OptSetGroups.ToList(), false);
    }

    private void AddDefaultOptGroupToSetGroups()
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(AddDefaultOptGroupToSetGroups)}");

        var og = new OptGroup(false);
        try
        {
            // Uses the first option group's name; if OptGroups is empty the index throws, the
            // warning is logged and an unnamed group is still added.
            og.Name = OptGroups[0].Name;
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }

        OptSetGroups.Add(og);
    }

    private void GetAvailableSolvedSets()
    {
        Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(GetAvailableSolvedSets)}");

        var solvedDir = GarbeRenDefaults.GetProjectDir(doc);
        // Copies every OptSet with IsSelected forced to true, so the file scan covers all sets
        // regardless of the user's choices and leaves the bound objects untouched.
        var allOptSetsQuery = from optSet in OptSets
                              select new OptSet
                              {
                                  Name = optSet.Name,
                                  Code = optSet.Code,
                                  IsSelected = true
                              };
        var repairFilesToUpload = APSTools.GetRevitModelFilesToUpload(solvedDir, true, allOptSetsQuery.ToList());
        // check whether any model sits in the solved category directory,
        // because otherwise the checkbox should not be enabled
        var solvedDirQuery = from fi in repairFilesToUpload
                             where string.Equals(fi.Directory.Name, GarbeRen.Common.GarbeRenDefaults.SolvedCategory, StringComparison.Ordinal)
                             select fi;
        // Solved is available when any returned file's parent directory name equals SolvedCategory
        // exactly, compared ordinally.
        if (!solvedDirQuery.Any())
            SolvedCategoryAvailable = false;
        else
            SolvedCategoryAvailable = true;
        foreach (var ost1 in OptSets)
        {
            var ost = ost1;
            var repFileToUploadQuery = from fi in repairFilesToUpload
                                       where fi.Directory.Name.Contains(ost.Code)
                                       select fi;
            // A set is disabled when no file's directory name contains its code as a
            // case-sensitive substring; code "A1" would match both "A1_x" and "XA12". This step
            // only ever disables sets.
            if (!repFileToUploadQuery.Any())
                ost.IsEnabled = false;
        }
    }

    // -----------------
    // Constructors

    public ManuallyUploadCloudModelViewModel(Document _doc, string _lspecFile)
    {
        doc = _doc;
        lspecFile = _lspecFile;
        // The order matters: OptSetsGrouped gets its lspec file before ReloadOptSets, OptGroups is
        // loaded before AddDefaultOptGroupToSetGroups reads OptGroups[0], and OptSets is loaded
        // before the file scan.
        OptSetsGrouped = new OptSetGroup();
        OptSetsGrouped.lspecFile = lspecFile;
        OptSets = new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(lspecFile));
        OptGroups = new ObservableCollection<OptGroup>(GarbeRenXml.GetOptGroups(lspecFile));
        OptSetGroups = new ObservableCollection<OptGroup>();
        AddDefaultOptGroupToSetGroups();
        ReloadOptSets();
        GetAvailableSolvedSets();
    }

    /// <summary>
    /// Here only empty collections are created; OptSetsGrouped stays unset and doc and lspecFile
    /// stay null, so the reload, used-set and OK paths depend on the two-argument constructor.
    /// </summary>
    public ManuallyUploadCloudModelViewModel()
    {
        OptSets = new ObservableCollection<OptSet>();
        OptGroups = new ObservableCollection<OptGroup>();
        OptSetGroups = new ObservableCollection<OptGroup>();
    }

    // -----------------
    // Private Fields
    private Document doc;
    /// <summary>
    /// Read by OkCommand_CanExecute and passed to OptSetsGrouped; doc above is read by
    /// SelectUsedCommand_Execute and GetAvailableSolvedSets.
    /// </summary>
    private string lspecFile;
}
