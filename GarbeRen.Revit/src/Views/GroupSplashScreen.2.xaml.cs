/*
 * Shows a WPF dialog that lists the Revit model and detail groups it is given and edits a
 * LotJobSheetSet through data binding. The constructor splits the groups into two lists, hides any
 * panel whose list is empty, loads the PDF export settings and binds the window to itself. OK is
 * enabled by a CanExecute check that also updates IsDirty, IsValid and ErrorMessage each time WPF
 * queries it, comparing EditOpt with OriginalOpt and checking oldvssList. The caller must assign
 * lspecFile and oldvssList before that check runs, since the constructor sets neither. The two
 * select commands highlight the chosen group in the active Revit view.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Models;
using System.Windows.Interop;
using System.Collections;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for GroupSplashScreen.xaml
    /// </summary>
    public partial class GroupSplashScreen : Window
    {

        #region Fields
        /// <summary>
        /// Passed to OptRule both when it is built and when the rule is validated; the constructor
        /// leaves it unset.
        /// </summary>
        public string? lspecFile;
        public Document? doc;
        public UIDocument? uidoc;
        public UIApplication uiapp;
        public bool IsDirty = false;
        public bool IsValid = false;
        /// <summary>
        /// Baseline that EditOpt is compared against to decide IsDirty; the constructor starts it
        /// as an empty set.
        /// </summary>
        public LotJobSheetSet? OriginalOpt;
        /// <summary>
        /// Sheet sets already in use, checked for name clashes on every CanExecute query; iterating
        /// it throws if it was never assigned.
        /// </summary>
        public ObservableCollection<LotJobSheetSet> oldvssList;

        #endregion

        #region dependency properties
        /// <summary>
        /// A dependency property, so bound error text refreshes as soon as CanExecute writes a new
        /// message.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(GroupSplashScreen));

        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LotJobSheetSet), typeof(GroupSplashScreen));
        public LotJobSheetSet EditOpt
        {
            get => (LotJobSheetSet)GetValue(EditOptProperty);
            set => SetValue(EditOptProperty, value);
        }

        public static readonly DependencyProperty ExportPDFSettingsListProperty = DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(GroupSplashScreen));
        public ObservableCollection<ExportPDFSettingsModel> ExportPDFSettingsList
        {
            get => (ObservableCollection<ExportPDFSettingsModel>)GetValue(ExportPDFSettingsListProperty);
            set => SetValue(ExportPDFSettingsListProperty, value);
        }

        public static readonly DependencyProperty modelGroupListProperty = DependencyProperty.Register("modelGroupList", typeof(List<Group>), typeof(GroupSplashScreen));

        public List<Group> modelGroupList
        {
            get => (List<Group>)GetValue(modelGroupListProperty);
            set => SetValue(modelGroupListProperty, value);
        }
        public static readonly DependencyProperty detailGroupListProperty = DependencyProperty.Register("detailGroupList", typeof(List<Group>), typeof(GroupSplashScreen));

        public List<Group> detailGroupList
        {
            get => (List<Group>)GetValue(detailGroupListProperty);
            set => SetValue(detailGroupListProperty, value);
        }
        public static readonly DependencyProperty OriginalLotJobSheetSetProperty = DependencyProperty.Register("OriginalLotJobSheetSet", typeof(LotJobSheetSet), typeof(GroupSplashScreen));
        public LotJobSheetSet OriginalLotJobSheetSet
        {
            get => (LotJobSheetSet)GetValue(OriginalLotJobSheetSetProperty);
            set => SetValue(OriginalLotJobSheetSetProperty, value);
        }

        public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LotJobSheetSet), typeof(GroupSplashScreen));
        public LotJobSheetSet tmpLotJobSheetSet
        {
            get => (LotJobSheetSet)GetValue(tmpLotJobSheetSetProperty);
            set => SetValue(tmpLotJobSheetSetProperty, value);
        }

        #endregion
        /// <summary>
        /// A new RelayCommand is built on each read, so all state lives in the window's fields
        /// rather than in the command.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        /// <summary>
        /// The checks run in a fixed order and the first failure supplies the message: rule syntax,
        /// then duplicate sheet set, then missing sheet set, then missing PDF settings. A bad rule
        /// with a duplicate set therefore shows only the rule error.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {

            // The comparison ignores case, and for the rule also outer spaces: an original rule
            // "Lot A" against an edited "lot a " counts as unchanged.
            if (EditOpt.ExportPDFSettingsModel.Name.ToLower() != OriginalOpt.ExportPDFSettingsModel.Name.ToLower() ||
                EditOpt.Rule.Trim().ToLower() != OriginalOpt.Rule.Trim().ToLower() ||
                EditOpt.IsChecked != OriginalOpt.IsChecked)
            {
                IsDirty = true;
            }
            else
            {
                IsDirty = false;
            }

            // ValidRule returns the offending RulePart, or null when the trimmed rule parses.
            OptRule opt = new OptRule(lspecFile, EditOpt.Rule.Trim());
            RulePart errorRule = opt.ValidRule(lspecFile);
            if (errorRule != null)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + errorRule.DisplayText + " '";
                return false;
            }
            else
            {
                //not duplicate
                foreach (var vss in oldvssList)
                {
                    // A null set is skipped here and reported after the loop instead.
                    if (EditOpt.ViewSheetSetModel.ViewSheetSet != null)
                    {
                        // Names are compared without case, so an existing "Level 1" blocks "LEVEL
                        // 1".
                        if (EditOpt.ViewSheetSetModel.ViewSheetSet.Name.ToLower() == vss.ViewSheetSet.Name.ToLower())
                        {
                            IsValid = false;
                            ErrorMessage = "Views/Sheet Set is already in use";
                            return false;
                        }
                    }
                }
                //view/sheet set is not null
                if (EditOpt.ViewSheetSetModel.ViewSheetSet == null)
                {
                    IsValid = false;
                    ErrorMessage = "Views/Sheet Set must be selected to add";
                    return false;
                }
                //export pdf settings is not null
                if (EditOpt.ExportPDFSettingsModel.Name == "")
                {
                    IsValid = false;
                    ErrorMessage = "PDF Export must be selected to add";
                    return false;
                }

                IsValid = true;
                ErrorMessage = "";

                // A valid but unchanged edit returns false, so OK stays disabled until something
                // differs from OriginalOpt.
                if (IsDirty == true)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GroupSplashScreen)}.{nameof(OkCommand_Execute)}");            
            // The untrimmed rule is parsed again and replaced with the string OptRule produces, so
            // the caller reads the rebuilt form from EditOpt.
            OptRule opt = new OptRule(lspecFile, EditOpt.Rule);
            EditOpt.Rule = opt.GetRuleString();
            // True signals the caller of ShowDialog to accept EditOpt.
            this.DialogResult = true;

            this.Close();
        }


        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GroupSplashScreen)}.{nameof(CancelCommand_Execute)}");
            this.DialogResult = false;
            this.Close();
        }
        
        public ICommand SelectGroupCommand
        {
            get
            {
                return new RelayCommand(SelectGroupCommand_Execute, SelectGroupCommand_CanExecute);
            }
        }

        private bool SelectGroupCommand_CanExecute(object obj)
        {
            // Enabled only while a group is highlighted, so Execute never receives a null item.
            return listBox1.SelectedItem != null;
        }
        private void SelectGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GroupSplashScreen)}.{nameof(SelectGroupCommand_Execute)}");

            // SelectedItem is null when nothing is highlighted. The command cannot execute then, so
            // that null never reaches the dynamic calls below.
            object item = listBox1.SelectedItem;
            // The item is used through dynamic dispatch as a Revit group: the view zooms to it,
            // then its id is selected.
            uidoc.ShowElements((dynamic)item);
            List<ElementId> selectedIDs = new List<ElementId>();
            selectedIDs.Add((ElementId)((dynamic)item).Id);

            // The dynamic result is cast to IEnumerable so foreach can run over the ids returned
            // for attached detail group types.
            foreach (ElementId id in (IEnumerable)((dynamic)item).GetAvailableAttachedDetailGroupTypeIds())
            {
                selectedIDs.Add(id);
            }

            // SetElementIds replaces the whole current Revit selection with these ids.
            uidoc.Selection.SetElementIds(selectedIDs);
        }

        public ICommand SelectDetailGroupCommand
        {
            get
            {
                return new RelayCommand(SelectDetailGroupCommand_Execute, SelectDetailGroupCommand_CanExecute);
            }
        }

        private bool SelectDetailGroupCommand_CanExecute(object obj)
        {
            return listBox2.SelectedItem != null;
        }
        private void SelectDetailGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GroupSplashScreen)}.{nameof(SelectDetailGroupCommand_Execute)}");

            object item = listBox2.SelectedItem;
            uidoc.ShowElements((dynamic)item);
            List<ElementId> selectedIDs = new List<ElementId>();
            // For a detail group only the group's own id is selected.
            selectedIDs.Add((ElementId)((dynamic)item).Id);

            uidoc.Selection.SetElementIds(selectedIDs);
        }



        public GroupSplashScreen(Document _doc,
            List<Group> groups,
            UIDocument _uidoc)
        {
            // Must run first, because the group filters below set the visibility of spModels and
            // spDetails, which are defined in the XAML.
            InitializeComponent();
            doc = _doc;
            uidoc = _uidoc;
            this.IsDirty = false;
            this.IsValid = false;
            // Both start as empty sets so the CanExecute comparisons have objects to read before
            // the caller fills them.
            this.EditOpt = new LotJobSheetSet();
            this.OriginalOpt = new LotJobSheetSet();
            this.modelGroupList = new List<Group>();
            this.detailGroupList = new List<Group>();
            // Each call replaces its list, so the empty lists above are only placeholders.
            GetDetailGroups(groups);
            GetModelGroups(groups);

            this.ExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>(ProjectTools.GetExportPDFSettingsList(doc, true));

            // Binding to the window itself lets the XAML reach the dependency properties and
            // commands directly.
            this.DataContext = this;
        }

        private void GetModelGroups(List<Group> groups)
        {
            // Keeps only groups whose category is the model group category; for example, three
            // model groups and two detail groups leave three here and show spModels.
            this.modelGroupList = groups.Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSModelGroups).ToList();
            if (this.modelGroupList.Count > 0)
            {
                this.spModels.Visibility = Visibility.Visible;
            }
            else
            {
                this.spModels.Visibility = Visibility.Collapsed;
            }
        }
        private void GetDetailGroups(List<Group> groups)
        {
            // Plain and attached detail groups go into one list; Distinct drops repeats as judged
            // by Group's default equality.
            this.detailGroupList = groups.Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSDetailGroups
            || g.Category.BuiltInCategory == BuiltInCategory.OST_IOSAttachedDetailGroups).Distinct().ToList();
            if (this.detailGroupList.Count > 0)
            {
                this.spDetails.Visibility = Visibility.Visible;
            }
            else
            {
                this.spDetails.Visibility = Visibility.Collapsed;
            }
        }

        private void listBox1_Selected(object sender, RoutedEventArgs e)
        {
            object item = listBox1.SelectedItem;
            // Zooms the view to the highlighted item's id when it is selected, without changing
            // the Revit selection.
            uidoc.ShowElements(((dynamic)item).Id);
        }
    }
}
