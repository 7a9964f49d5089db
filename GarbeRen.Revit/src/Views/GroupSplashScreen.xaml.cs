/*
 * A Revit dialog that shows the model groups and detail groups passed in as two lists, lets the
 * user show and select a group in the active document, and validates an edited LotJobSheetSet
 * before it can be accepted. The constructor splits the groups by category, loads the PDF export
 * settings and binds the window to itself, so the XAML reads the dependency properties below. Each
 * time WPF queries the OK command, IsDirty, IsValid and ErrorMessage are recomputed. Execute then
 * normalizes the rule text and closes with DialogResult true. lspecFile and oldvssList are not
 * assigned here, so they have to be set before the OK command is evaluated.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class GroupSplashScreen : Window
    {
        /// <summary>
        /// Passed to OptRule both when it is built and when ValidRule parses the rule.
        /// </summary>
        public string lspecFile;
        public Document doc;
        /// <summary>
        /// Used through late binding to call ShowElements, and directly to replace the current
        /// selection.
        /// </summary>
        public UIDocument uidoc;
        public UIApplication uiapp;

        /// <summary>
        /// Recomputed on every OK CanExecute query by comparing EditOpt with OriginalOpt.
        /// </summary>
        public bool IsDirty = false;

        public bool IsValid = false;

        /// <summary>
        /// Baseline for the dirty check; the constructor sets it to a new empty LotJobSheetSet.
        /// </summary>
        public LotJobSheetSet OriginalOpt;

        /// <summary>
        /// Existing entries whose ViewSheetSet names may not be reused, compared
        /// case-insensitively.
        /// </summary>
        public ObservableCollection<LotJobSheetSet> oldvssList;

        /// <summary>
        /// Registered as a dependency property so the XAML can bind to it; CanExecute sets it to a
        /// rule or selection message, or clears it when the entry is valid.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(GroupSplashScreen));

        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LotJobSheetSet), typeof(GroupSplashScreen));

        public LotJobSheetSet EditOpt
        {
            get
            {
                return (LotJobSheetSet)GetValue(EditOptProperty);
            }

            set
            {
                SetValue(EditOptProperty, value);
            }
        }

        public static readonly DependencyProperty ExportPDFSettingsListProperty = DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(GroupSplashScreen));

        public ObservableCollection<ExportPDFSettingsModel> ExportPDFSettingsList
        {
            get
            {
                return (ObservableCollection<ExportPDFSettingsModel>)GetValue(ExportPDFSettingsListProperty);
            }

            set
            {
                SetValue(ExportPDFSettingsListProperty, value);
            }
        }

        /// <summary>
        /// The constructor first sets an empty list, which GetModelGroups then replaces with the
        /// filtered groups.
        /// </summary>
        public static readonly DependencyProperty modelGroupListProperty = DependencyProperty.Register("modelGroupList", typeof(List<Group>), typeof(GroupSplashScreen));

        public List<Group> modelGroupList
        {
            get
            {
                return (List<Group>)GetValue(modelGroupListProperty);
            }

            set
            {
                SetValue(modelGroupListProperty, value);
            }
        }

        public static readonly DependencyProperty detailGroupListProperty = DependencyProperty.Register("detailGroupList", typeof(List<Group>), typeof(GroupSplashScreen));

        public List<Group> detailGroupList
        {
            get
            {
                return (List<Group>)GetValue(detailGroupListProperty);
            }

            set
            {
                SetValue(detailGroupListProperty, value);
            }
        }

        public static readonly DependencyProperty OriginalLotJobSheetSetProperty = DependencyProperty.Register("OriginalLotJobSheetSet", typeof(LotJobSheetSet), typeof(GroupSplashScreen));

        public LotJobSheetSet OriginalLotJobSheetSet
        {
            get
            {
                return (LotJobSheetSet)GetValue(OriginalLotJobSheetSetProperty);
            }

            set
            {
                SetValue(OriginalLotJobSheetSetProperty, value);
            }
        }

        public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LotJobSheetSet), typeof(GroupSplashScreen));

        public LotJobSheetSet tmpLotJobSheetSet
        {
            get
            {
                return (LotJobSheetSet)GetValue(tmpLotJobSheetSetProperty);
            }

            set
            {
                SetValue(tmpLotJobSheetSetProperty, value);
            }
        }

        /// <summary>
        /// A new RelayCommand is built on every get, wiring OkCommand_Execute to
        /// OkCommand_CanExecute.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(OkCommand_Execute), new Predicate<object>(OkCommand_CanExecute));
            }
        }

        /// <summary>
        /// Returns true only when the rule parses, the chosen set is unused, a set and a PDF export
        /// are chosen, and the entry differs from the original. Each failed check sets IsValid
        /// false and a matching ErrorMessage.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            // PDF setting names and rules are compared lowercased, and rules are also trimmed: a
            // rule " A " against an original "a" counts as unchanged, so only a name change or an
            // IsChecked change makes the entry dirty.
            if (Operators.CompareString(EditOpt.ExportPDFSettingsModel.Name.ToLower(), OriginalOpt.ExportPDFSettingsModel.Name.ToLower(), false) != 0 || Operators.CompareString(EditOpt.Rule.Trim().ToLower(), OriginalOpt.Rule.Trim().ToLower(), false) != 0 || EditOpt.IsChecked != OriginalOpt.IsChecked)
                IsDirty = true;
            else
            {
                IsDirty = false;
            }
            // The rule is trimmed before parsing so surrounding spaces cannot cause a parse error.
            OptRule optRule = new OptRule(lspecFile, EditOpt.Rule.Trim());

            RulePart rulePart = optRule.ValidRule(lspecFile);
            var enumerator = default(IEnumerator<LotJobSheetSet>);
            // ValidRule returns the failing part of the rule, so a non-null result means the rule
            // is invalid and its DisplayText locates the error.
            if (rulePart is not null)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
                return false;
            }
            else
            {
                try
                {
                    // Rejects the entry when any existing entry already uses a ViewSheetSet with
                    // the same name, ignoring case.
                    enumerator = oldvssList.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        var eOpt = enumerator.Current;
                        // When no set is chosen the loop matches nothing, and the null check after
                        // the loop reports it.
                        if (EditOpt.ViewSheetSetModel.ViewSheetSet is not null)
                        {
                            if (Operators.CompareString(EditOpt.ViewSheetSetModel.ViewSheetSet.Name.ToLower(), eOpt.ViewSheetSet.Name.ToLower(), false) == 0)
                            {
                                IsValid = false;
                                ErrorMessage = "Views/Sheet Set is already in use";
                                return false;
                            }
                        }
                    }
                }

                finally
                {
                    enumerator?.Dispose();
                }

                if (EditOpt.ViewSheetSetModel.ViewSheetSet is null)
                {
                    IsValid = false;
                    ErrorMessage = "Views/Sheet Set must be selected to add";
                    return false;
                }
                else if (ReferenceEquals(EditOpt.ExportPDFSettingsModel.Name, ""))
                {
                    IsValid = false;
                    ErrorMessage = "PDF Export must be selected to add";
                    return false;
                }

                else
                {
                    // A valid but unchanged entry still returns false, so OK stays disabled until
                    // something is edited.
                    IsValid = true;
                    ErrorMessage = "";
                    if (IsDirty)
                        return true;
                    else
                    {
                        return false;
                    }
                }
            }
        }

        /// <summary>
        /// Parses the rule again from the untrimmed text and stores the string OptRule builds from
        /// it.
        /// </summary>
        private void OkCommand_Execute(object obj)

        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(GroupSplashScreen), nameof(OkCommand_Execute)), null);

            // first remove rule whitespace
            var rule = new OptRule(lspecFile, EditOpt.Rule);
            EditOpt.Rule = rule.GetRuleString();
            // DialogResult is set before Close so the caller of ShowDialog receives true.
            DialogResult = true;
            Close();
        }


        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(CancelCommand_Execute), new Predicate<object>(CancelCommand_CanExecute));
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)

        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(GroupSplashScreen), nameof(CancelCommand_Execute)), null);

            // Returning false tells the caller of ShowDialog to discard EditOpt.
            DialogResult = false;
            Close();
        }


        public ICommand SelectGroupCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(SelectGroupCommand_Execute), new Predicate<object>(SelectGroupCommand_CanExecute));
            }
        }

        private bool SelectGroupCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Shows the group selected in listBox1 in the Revit view, then replaces the document
        /// selection with that group's Id plus every id from
        /// GetAvailableAttachedDetailGroupTypeIds.
        /// </summary>
        private void SelectGroupCommand_Execute(object obj)

        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(GroupSplashScreen), nameof(SelectGroupCommand_Execute)), null);

            var selected = listBox1.SelectedItem;
            if (selected is null)
                return;
            // Does nothing when no item is selected in listBox1. The group is shown in the view before it is
            // selected.
            NewLateBinding.LateCall(uidoc, null, "ShowElements", new object[] { selected }, null, null, new[] { true }, true);
            selected = RuntimeHelpers.GetObjectValue(selected);
            var revitIDs = new List<ElementId>();
            // The list item is reached only through late binding, so Id is fetched by name and
            // cast to ElementId.
            revitIDs.Add((ElementId)NewLateBinding.LateGet(selected, null, "Id", new object[] { }, null, null, null));
            // Select attached detail groups to model
            // use late binding to access the method on older versions of the Revit API
            foreach (var id in (IEnumerable)NewLateBinding.LateGet(selected, null, "GetAvailableAttachedDetailGroupTypeIds", new object[] { }, null, null, null))
            {
                revitIDs.Add((ElementId)id);
            }
            // Replaces the whole current selection instead of adding to it.
            uidoc.Selection.SetElementIds(revitIDs);
        }


        public ICommand SelectDetailGroupCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(SelectDetailGroupCommand_Execute), new Predicate<object>(SelectDetailGroupCommand_CanExecute));
            }
        }

        private bool SelectDetailGroupCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Same as SelectGroupCommand_Execute for listBox2, but it selects only the group's own Id,
        /// without attached ids.
        /// </summary>
        private void SelectDetailGroupCommand_Execute(object obj)

        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(GroupSplashScreen), nameof(SelectDetailGroupCommand_Execute)), null);

            var selected = listBox2.SelectedItem;
            if (selected is null)
                return;
            NewLateBinding.LateCall(uidoc, null, "ShowElements", new object[] { selected }, null, null, new[] { true }, true);
            selected = RuntimeHelpers.GetObjectValue(selected);
            var revitIDs = new List<ElementId>();
            revitIDs.Add((ElementId)NewLateBinding.LateGet(selected, null, "Id", new object[] { }, null, null, null));
            uidoc.Selection.SetElementIds(revitIDs);
        }
        public GroupSplashScreen(Document _doc, List<Group> groups, UIDocument _uidoc)
        {
            // The group lists are filled after InitializeComponent because GetModelGroups and
            // GetDetailGroups set the visibility of spModels and spDetails, which must exist
            // first.
            InitializeComponent();
            doc = _doc;
            uidoc = _uidoc;
            EditOpt = new LotJobSheetSet();
            OriginalOpt = new LotJobSheetSet();
            modelGroupList = new List<Group>();
            detailGroupList = new List<Group>();
            GetDetailGroups(groups);
            GetModelGroups(groups);
            ExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>(ProjectTools.GetExportPDFSettingsList(doc, true));

            // Binding the window to itself lets the XAML reach EditOpt, the group lists and the
            // commands directly.
            DataContext = this;
        }

        private void GetModelGroups(List<Group> groups)
        {
            // Keeps only groups in the model group category; the panel collapses when none are
            // found.
            modelGroupList = groups.Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSModelGroups).ToList();
            if (modelGroupList.Count > 0)
                spModels.Visibility = Visibility.Visible;
            else
            {
                spModels.Visibility = Visibility.Collapsed;
            }
        }

        private void GetDetailGroups(List<Group> groups)
        {
            // Detail groups and attached detail groups go into one list, and Distinct drops any
            // group that appears twice in the input.
            detailGroupList = groups.Where(g => g.Category.BuiltInCategory == BuiltInCategory.OST_IOSDetailGroups || g.Category.BuiltInCategory == BuiltInCategory.OST_IOSAttachedDetailGroups).Distinct().ToList();
            if (detailGroupList.Count > 0)
                spDetails.Visibility = Visibility.Visible;
            else
            {
                spDetails.Visibility = Visibility.Collapsed;
            }

        }

        /// <summary>
        /// Only shows the selected group in the view by its Id; unlike SelectGroupCommand it leaves
        /// the document selection unchanged.
        /// </summary>
        private void listBox1_Selected(object sender, RoutedEventArgs e)
        {

            var selected = RuntimeHelpers.GetObjectValue(listBox1.SelectedItem);
            NewLateBinding.LateCall(uidoc, null, "ShowElements", new object[] { NewLateBinding.LateGet(selected, null, "Id", new object[] { }, null, null, null) }, null, null, new[] { true }, true);
        }
    }
}
