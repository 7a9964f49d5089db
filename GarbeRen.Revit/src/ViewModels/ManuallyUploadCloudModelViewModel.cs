/*
 * Backs a WPF dialog where the user picks option sets, arranged under an ordered list of option
 * groups, before closing with OK or Cancel. The main constructor reads option sets and option
 * groups from the lspec file, seeds OptSetGroups with one entry, builds the OptSetsGrouped tree,
 * then disables every option set for which the project directory yields no candidate files and
 * records whether any file sits in a folder named GarbeRenDefaults.SolvedCategory. State is held
 * in dependency properties so the view can bind to it. Removing a group and the reload command
 * both rebuild the tree through ReloadOptSets. The parameterless constructor only creates empty
 * collections, leaving doc, lspecFile and OptSetsGrouped unset.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Extensions;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Deriving from DependencyObject lets the registered properties below notify bound controls
    /// without INotifyPropertyChanged; as a DependencyObject it is tied to the thread that created
    /// it.
    /// </summary>
    public class ManuallyUploadCloudModelViewModel : DependencyObject
    {
        /// <summary>
        /// Revit document used to find the project directory and the option sets already used in
        /// the model; stays null when the parameterless constructor is used.
        /// </summary>
        Document doc = default;
        /// <summary>
        /// Path of the lspec file that GarbeRenXml reads for the selected hub, project and folder,
        /// the option sets and the option groups; it is also handed to OptSetsGrouped.
        /// </summary>
        string lspecFile = default;

        // ErrorMessage  Property
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(ManuallyUploadCloudModelViewModel));
        public string ErrorMessage
        {
            // Written only by OkCommand_CanExecute in this class.
            get { return Conversions.ToString(GetValue(ErrorMessageProperty)); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        // SolvedCategory  Property
        public static readonly DependencyProperty SolvedCategoryProperty = DependencyProperty.Register("SolvedCategory", typeof(bool), typeof(ManuallyUploadCloudModelViewModel));
        public bool SolvedCategory
        {
            // Registered without metadata, so the default is false; Conversions.ToBoolean unboxes
            // the stored value.
            get { return Conversions.ToBoolean(GetValue(SolvedCategoryProperty)); }
            set { SetValue(SolvedCategoryProperty, value); }
        }

        // SolvedCategoryAvailable  Property
        public static readonly DependencyProperty SolvedCategoryAvailableProperty = DependencyProperty.Register("SolvedCategoryAvailable", typeof(bool), typeof(ManuallyUploadCloudModelViewModel));
        public bool SolvedCategoryAvailable
        {
            // Set once by GetAvailableSolvedSets: true only when at least one candidate file lies
            // directly in a folder named GarbeRenDefaults.SolvedCategory.
            get { return Conversions.ToBoolean(GetValue(SolvedCategoryAvailableProperty)); }
            set { SetValue(SolvedCategoryAvailableProperty, value); }
        }

        // OptSetsGrouped  Property
        public static readonly DependencyProperty OptSetsGroupedProperty = DependencyProperty.Register("OptSetsGrouped", typeof(OptSetGroup), typeof(ManuallyUploadCloudModelViewModel));
        public OptSetGroup OptSetsGrouped
        {
            // Tree rebuilt by ReloadOptSets from snapshots of OptSets and OptSetGroups; it
            // receives lspecFile in the constructor before its first build.
            get { return (OptSetGroup)GetValue(OptSetsGroupedProperty); }
            set { SetValue(OptSetsGroupedProperty, value); }
        }

        // OptSetGroups  Property 
        public static readonly DependencyProperty OptSetGroupsProperty = DependencyProperty.Register("OptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(ManuallyUploadCloudModelViewModel));
        public ObservableCollection<OptGroup> OptSetGroups
        {
            // Groups the user has added, in order; AddOptSetGroupCommand names each new entry
            // after the OptGroups item at the same position, so positions here line up with
            // OptGroups.
            get { return (ObservableCollection<OptGroup>)GetValue(OptSetGroupsProperty); }
            set { SetValue(OptSetGroupsProperty, value); }
        }

        // OptSets  Property
        public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(ManuallyUploadCloudModelViewModel));
        public ObservableCollection<OptSet> OptSets
        {
            // Every option set from the lspec file; GetAvailableSolvedSets may set IsEnabled to
            // false, and the select commands change IsSelected on these same objects.
            get { return (ObservableCollection<OptSet>)GetValue(OptSetsProperty); }
            set { SetValue(OptSetsProperty, value); }
        }

        // OptGroups  Property 
        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(ManuallyUploadCloudModelViewModel));
        public ObservableCollection<OptGroup> OptGroups
        {
            // Group definitions read from the lspec file; only their Name values are used, looked
            // up by index.
            get { return (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty); }
            set { SetValue(OptGroupsProperty, value); }
        }


        // OkCommand Property
        public ICommand OkCommand
        {
            get
            {
                // A new RelayCommand is built on each read of the property, pairing the execute
                // handler with its can-execute check.
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        /// <summary>
        /// Reads the three saved selections from the lspec file on every evaluation; on the false
        /// path it also writes ErrorMessage, while the true path leaves ErrorMessage as it was.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            // get hub, project, and folder from lspecFile
            string hub = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecFile);
            string project = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecFile);
            string folder = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecFile);

            // All three must be non-empty; for example, a saved hub and project with an empty
            // folder still returns false.
            if (string.IsNullOrEmpty(hub) || string.IsNullOrEmpty(project) || string.IsNullOrEmpty(folder))
            {
                this.ErrorMessage = "Please select a hub, project, and folder and save settings before proceeding with the upload.";
                return false;
            }
            else
            {
                return true;
            }
        }

        private void OkCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(OkCommand_Execute)}");

            // Cast it as a Window and access its public property
            Window window = obj as Window;
            // The parameter is expected to be the dialog window; setting DialogResult on a window
            // shown with ShowDialog closes it and makes ShowDialog return true.
            window.DialogResult = true;
        }


        // CancelCommand Property
        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CancelCommand_Execute)}");

            // Cast it as a Window and access its public property
            Window window = obj as Window;
            // Setting DialogResult to false closes a window shown with ShowDialog and makes
            // ShowDialog return false.
            window.DialogResult = false;
        }


        // AddOptSetGroupCommand Property
        public ICommand AddOptSetGroupCommand
        {
            get
            {
                return new RelayCommand(AddOptSetGroupCommand_Execute, AddOptSetGroupCommand_CanExecute);
            }
        }

        private bool AddOptSetGroupCommand_CanExecute(object? obj)
        {
            // With no option groups there is nothing to name a new entry after.
            if (OptGroups.Count < 1) return false;
            // Caps the entries at the number of option groups: with 3 OptGroups, adding works at
            // counts 0 to 2 and is disabled at 3.
            if (OptSetGroups.Count >= OptGroups.Count) return false;
            return true;
        }

        private void AddOptSetGroupCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(AddOptSetGroupCommand_Execute)}");

            OptGroup optGroup = new OptGroup();
            // The index equals the current count, so the new entry takes the next group's name in
            // OptGroups order, e.g. count 2 gives OptGroups[2].Name; on failure a warning is
            // logged and the entry keeps its default name.
            try { optGroup.Name = OptGroups[OptSetGroups.Count].Name; } catch (Exception ex) { Logger.LogWarning(ex); }
            OptSetGroups.Add(optGroup);
        }


        // RemoveOptSetGroupCommand Property
        public ICommand RemoveOptSetGroupCommand
        {
            get
            {
                return new RelayCommand(RemoveOptSetGroupCommand_Execute, RemoveOptSetGroupCommand_CanExecute);
            }
        }

        private bool RemoveOptSetGroupCommand_CanExecute(object? obj)
        {
            // Removal needs at least one entry.
            if (OptSetGroups.Count == 0) return false;
            return true;
        }

        private void RemoveOptSetGroupCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(RemoveOptSetGroupCommand_Execute)}");

            if (OptSetGroups.Count > 0)
            {
                // Only the last entry is removed, so the remaining entries keep the positions that
                // match OptGroups.
                OptSetGroups.RemoveAt(OptSetGroups.Count - 1);

                // Rebuilds the tree so it no longer includes the removed group.
                ReloadOptSets();
            }
        }


        // ReloadOptSetsCommand Property
        public ICommand ReloadOptSetsCommand
        {
            get
            {
                return new RelayCommand(ReloadOptSetsCommand_Execute, ReloadOptSetsCommand_CanExecute);
            }
        }

        private bool ReloadOptSetsCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void ReloadOptSetsCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ReloadOptSetsCommand_Execute)}");

            ReloadOptSets();
        }


        // OptSetGroupClickCommand Property 
        public ICommand OptSetGroupClickCommand
        {
            get
            {
                // Unlike the check, uncheck, expand and collapse handlers, the parameter is cast
                // straight to OptSetGroup instead of being type-checked first.
                return new RelayCommand(obj => OptSetGroupClickCommand_Execute((OptSetGroup)obj), OptSetGroupClickCommand_CanExecute);
            }
        }

        private bool OptSetGroupClickCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void OptSetGroupClickCommand_Execute(OptSetGroup osg)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(OptSetGroupClickCommand_Execute)}");

            // Follows the group's current IsSelected value. When true, all its sets are selected,
            // then disabled sets across the whole OptSets list are cleared again, so sets without
            // candidate files stay unchecked.
            if (osg.IsSelected)
            {
                osg.SelAllSets(true);
                foreach (OptSet optSet in OptSets)
                {
                    if (!optSet.IsEnabled) optSet.IsSelected = false;
                }
            }
            else
            {
                osg.SelAllSets(false);
            }
        }


        // CheckAllCommand Property
        public ICommand CheckAllCommand
        {
            get
            {
                return new RelayCommand(CheckAllCommand_Execute, CheckAllCommand_CanExecute);
            }
        }

        private bool CheckAllCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void CheckAllCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CheckAllCommand_Execute)}");

            // Any parameter that is not an OptSetGroup makes the command do nothing.
            if (obj is OptSetGroup)
            {
                OptSetGroup optSetGroup = (OptSetGroup)obj;
                optSetGroup.SelAllSets(true);
            }
        }


        // UncheckAllCommand Property
        public ICommand UncheckAllCommand
        {
            get
            {
                return new RelayCommand(UncheckAllCommand_Execute, UncheckAllCommand_CanExecute);
            }
        }

        private bool UncheckAllCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void UncheckAllCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(UncheckAllCommand_Execute)}");

            if (obj is OptSetGroup)
            {
                OptSetGroup optSetGroup = (OptSetGroup)obj;
                optSetGroup.SelAllSets(false);
            }
        }


        // ExpandAllCommand Property
        public ICommand ExpandAllCommand
        {
            get
            {
                return new RelayCommand(ExpandAllCommand_Execute, ExpandAllCommand_CanExecute);
            }
        }

        private bool ExpandAllCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void ExpandAllCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ExpandAllCommand_Execute)}");

            if (obj is OptSetGroup)
            {
                OptSetGroup optSetGroup = (OptSetGroup)obj;
                // ExpandAllSets(true) expands the group's sets; CollapseAllCommand calls the same
                // method with false.
                optSetGroup.ExpandAllSets(true);
            }
        }


        // CollapseAllCommand Property
        public ICommand CollapseAllCommand
        {
            get
            {
                return new RelayCommand(CollapseAllCommand_Execute, CollapseAllCommand_CanExecute);
            }
        }

        private bool CollapseAllCommand_CanExecute(object? obj)
        {
            return true;
        }

        private void CollapseAllCommand_Execute(object? obj)
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(CollapseAllCommand_Execute)}");

            if (obj is OptSetGroup)
            {
                OptSetGroup optSetGroup = (OptSetGroup)obj;
                optSetGroup.ExpandAllSets(false);
            }
        }


        // SelectUsedCommand Property
        public ICommand SelectUsedCommand
        {
            get
            {
                // The command parameter is ignored in both delegates.
                return new RelayCommand(obj => SelectUsedCommand_Execute(), obj => SelectUsedCommand_CanExecute());
            }
        }

        private bool SelectUsedCommand_CanExecute()
        {
            return true;
        }

        private void SelectUsedCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(SelectUsedCommand_Execute)}");

            // uncheck all first
            foreach (OptSet optSet in OptSets) optSet.IsSelected = false;

            // get used OptSets
            List<OptSet> usedOptSets = ProjectTools.GetUsedOptSets(doc);

            // check the relevant option's check box
            foreach (OptSet optSet in OptSets)
            {
                // Sets are matched by Code, so every OptSet whose Code equals a used set's Code
                // gets selected; IsEnabled is not checked here, so a used set with no candidate
                // files is selected too.
                var set = usedOptSets.Where(ostTmp => ostTmp.Code == optSet.Code);
                if (set.Count() > 0) optSet.IsSelected = true;
            }
        }


        // Methods
        // ReloadOptSets
        private void ReloadOptSets()
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(ReloadOptSets)}");

            // Passes list snapshots of OptSets and OptSetGroups, so the tree is built from their
            // contents at this moment.
            OptSetsGrouped.BuildOptSetTree(OptSets.ToList(), OptSetGroups.ToList(), false);
        }

        // AddDefaultOptGroupToSetGroups
        private void AddDefaultOptGroupToSetGroups()
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(AddDefaultOptGroupToSetGroups)}");

            OptGroup optGroup = new OptGroup();
            // Guarantees OptSetGroups starts with one entry; when OptGroups is empty, the warning
            // is logged and an unnamed entry is still added.
            try { optGroup.Name = OptGroups[0].Name; } catch (Exception ex) { Logger.LogWarning(ex); }
            OptSetGroups.Add(optGroup);
        }

        // GetAvailableSolvedSets
        private void GetAvailableSolvedSets()
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModelViewModel)}.{nameof(GetAvailableSolvedSets)}");

            // get garberen folder
            DirectoryInfo diProject = GarbeRenDefaults.GetProjectDir(doc);

            // create temporary OptSet Collection
            var oscTmp = OptSets.Select(optSet => new OptSet() { Name = optSet.Name, Code = optSet.Code, IsSelected = true });

            // get all supposed new files and directories to copy
            var fiListTmp = APSTools.GetRevitModelFilesToUpload(diProject, true, oscTmp.ToList());
            // Operators.CompareString with textCompare false is a binary, case-sensitive
            // comparison, so only a directory named exactly GarbeRenDefaults.SolvedCategory
            // counts.
            var siCheck = fiListTmp.Where(fi => Operators.CompareString(fi.Directory.Name, GarbeRenDefaults.SolvedCategory, false) == 0);
            if (!siCheck.Any()) SolvedCategoryAvailable = false;
            else
            {
                SolvedCategoryAvailable = true;
            }

            // Matching uses Contains on the directory name, so code "A1" also matches a folder
            // named "A12". This loop only ever disables sets; it never sets IsEnabled back to
            // true.
            foreach (OptSet optSet in OptSets)
            {
                // check if there are files
                var acTmp = fiListTmp.Where(fi => fi.Directory.Name.Contains(optSet.Code));
                // disable checkbox if not
                if (!acTmp.Any())
                    optSet.IsEnabled = false;
            }
        }

        // constructor
        public ManuallyUploadCloudModelViewModel(Document _doc, string _lspecFile)
        {
            // Order matters: lspecFile must be stored and passed to OptSetsGrouped before the tree
            // is built, OptSetGroups must exist before the default entry is added, and OptSets
            // must be loaded before ReloadOptSets and GetAvailableSolvedSets read it.
            doc = _doc;
            lspecFile = _lspecFile;
            OptSetsGrouped = new OptSetGroup();
            OptSetsGrouped.lspecFile = lspecFile;
            // here we load the option sets
            OptSets = new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(lspecFile));
            // also load the option groups
            OptGroups = new ObservableCollection<OptGroup>(GarbeRenXml.GetOptGroups(lspecFile));

            // initialize the sets group collection and add the first entry
            OptSetGroups = new ObservableCollection<OptGroup>();
            // OptGroups must already be loaded, because the default entry is named after
            // OptGroups[0].
            AddDefaultOptGroupToSetGroups();
            
            // reload sets and option sets groups
            ReloadOptSets();

            // render sets only if solved_category is in the collection of folders
            GetAvailableSolvedSets();
        }

        // constructor
        public ManuallyUploadCloudModelViewModel()
        {
            // Collection expressions create empty ObservableCollections here; OptSetsGrouped, doc
            // and lspecFile stay at their defaults.
            OptSets = [];
            OptGroups = [];
            OptSetGroups = [];
        }
    }
}
