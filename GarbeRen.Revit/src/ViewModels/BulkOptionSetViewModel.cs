using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Dynamic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Utilities;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// View model of the bulk option set dialog: one grid row per option set, one check column per
    /// option selection (the row's DynamicObject holds "Code[-Number]" for the check and
    /// "Code-Enable" for whether the option can be picked). Adding rows creates option sets;
    /// opened with option sets, it edits them. OK writes the rows to the settings file.
    /// </summary>
    public class BulkOptionSetViewModel : DependencyObject
    {
        private readonly string lSpecFile;
        private readonly BulkOptionSet view;
        private readonly List<OptSet> originalOptSets;

        /// <summary>The option groups the grid's check columns are made from.</summary>
        public ObservableCollection<OptGroup> OptGroups { get; set; }

        /// <summary>The grid rows.</summary>
        public ObservableCollection<OptionSet> OptionSets { get; set; }

        /// <summary>The rows selected in the grid (what Delete removes).</summary>
        public ObservableCollection<OptionSet> ListOptionSetSelected { get; set; } = new ObservableCollection<OptionSet>();

        /// <summary>Set while a row is being added, so its material check does not count as a user edit.</summary>
        public bool EventFromAddRow { get; set; }

        /// <summary>How codes of new option sets are made (one of the three is set).</summary>
        public bool IsAbbreviation { get; set; }
        public bool IsOptionNumber { get; set; }
        public bool IsManual { get; set; }

        public BulkOptionSetViewModel(string lSpecFile, BulkOptionSet view, ObservableCollection<OptSet> editOptSets, EnumAutoGenerateCode initAutoGenerateCode)
        {
            this.lSpecFile = lSpecFile;
            this.view = view;
            IsAbbreviation = initAutoGenerateCode == EnumAutoGenerateCode.Abbreviation;
            IsOptionNumber = initAutoGenerateCode == EnumAutoGenerateCode.OptionNumber;
            IsManual = initAutoGenerateCode == EnumAutoGenerateCode.Manual;

            OptGroups = GarbeRenXml.GetOptGroups(lSpecFile, null, null, true);
            originalOptSets = editOptSets?.ToList() ?? new List<OptSet>();
            OptionSets = new ObservableCollection<OptionSet>();
            foreach (var ost in originalOptSets) OptionSets.Add(CreateRow(ost));
            if (OptionSets.Count == 0) OptionSets.Add(CreateRow(null));

            view.DataGridOptSet.ItemsSource = OptionSets;
            view.BtnAddOptionSet.Click += (s, e) => AddRow();
            view.BtnDelOptionSet.Click += (s, e) => DeleteSelectedRows();
            view.BtnOk.Click += (s, e) => { if (Save()) view.DialogResult = true; };
            view.BtnCancel.Click += (s, e) => view.DialogResult = false;
        }

        /// <summary>
        /// A check column changed: the row's options are evaluated with the option rules (one option
        /// per single-selection group, disabled options cleared) and its automatic code and name
        /// made again.
        /// </summary>
        public void EvalOptions(object sender, RoutedEventArgs e)
        {
            if (!(sender is CheckBox cb) || !(cb.DataContext is OptionSet row)) return;
            string key = BindingOperations.GetBinding(cb, System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty)?.Path?.Path?.Substring("DynamicObject.".Length);
            var values = (IDictionary<string, object>)row.DynamicObject;

            OptSel changed = null;
            foreach (var os in row.OptGroups.SelectMany(g => g.OptSels))
            {
                os.IsSelected = values.TryGetValue(Key(os), out var v) && v is bool b && b;
                if (Key(os) == key) changed = os;
            }
            EvalSelections.EvalOptions(changed, row.OptGroups, false);
            foreach (var os in row.OptGroups.SelectMany(g => g.OptSels))
            {
                values[Key(os)] = os.IsEnabled && os.IsSelected;
                values[os.Code + "-Enable"] = os.IsEnabled;
            }
            row.IsChanged = true;
            UpdateAutoValues(row);
        }

        /// <summary>The row's "Include For Material Collection" check changed.</summary>
        public void HandleCheckMaterial(object sender, RoutedEventArgs e)
        {
            if (sender is CheckBox cb && cb.DataContext is OptionSet row) row.IsChanged = true;
        }

        private void AddRow()
        {
            EventFromAddRow = true;
            OptionSets.Add(CreateRow(null));
        }

        private void DeleteSelectedRows()
        {
            foreach (var row in ListOptionSetSelected.ToList()) OptionSets.Remove(row);
            ListOptionSetSelected.Clear();
        }

        /// <summary>
        /// A row for an existing option set (its code kept as it is) or a new one (code and name
        /// made from its options unless codes are entered by hand).
        /// </summary>
        private OptionSet CreateRow(OptSet ost)
        {
            var row = new OptionSet
            {
                OptSetBase = ost ?? new OptSet(),
                OptGroups = GarbeRenXml.GetOptGroups(lSpecFile, null, null, true),
                IsExisting = ost != null
            };
            if (ost != null)
            {
                row.OptionSetCode = ost.Code;
                row.OptionSetName = ost.Name;
                row.OptionSetDescription = ost.Description;
                row.ForMaterials = ost.ForMaterials;
            }
            else
            {
                row.IsAutoCode = !IsManual;
                row.IsAutoName = true;
            }
            var values = (IDictionary<string, object>)row.DynamicObject;
            foreach (var os in row.OptGroups.SelectMany(g => g.OptSels))
            {
                os.IsSelected = ost != null && ost.ContainsOptSel(os.Code);
                values[Key(os)] = os.IsSelected;
                values[os.Code + "-Enable"] = true;
            }
            return row;
        }

        private void UpdateAutoValues(OptionSet row)
        {
            var groups = row.OptGroups.ToList();
            // An existing option set keeps its code: a new code would be a rename.
            if (row.IsAutoCode && !row.IsExisting)
                row.OptionSetCode = IsOptionNumber
                    ? string.Join(".", groups.SelectMany(g => g.GetSelOpts(false)).Select(os => os.Number).Where(n => !string.IsNullOrEmpty(n)))
                    : row.OptSetBase.GetAutoCode(groups);
            if (row.IsAutoName)
                row.OptionSetName = row.OptSetBase.GetAutoName(groups);
        }

        /// <summary>
        /// Writes the rows: new rows are added, changed existing ones edited, and existing option
        /// sets whose rows were deleted removed. Refused (with a message) while a code is empty or
        /// used twice.
        /// </summary>
        private bool Save()
        {
            var codes = OptionSets.Select(r => (r.OptionSetCode ?? "").Trim()).ToList();
            if (codes.Any(string.IsNullOrEmpty) || codes.Distinct(StringComparer.OrdinalIgnoreCase).Count() != codes.Count)
            {
                MessageBox.Show("Every option set needs a code of its own.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            try
            {
                foreach (var row in OptionSets)
                {
                    var ost = new OptSet(row.OptionSetCode.Trim(), row.OptionSetName ?? "")
                    {
                        Description = row.OptionSetDescription ?? "",
                        ForMaterials = row.ForMaterials
                    };
                    var values = (IDictionary<string, object>)row.DynamicObject;
                    foreach (var os in row.OptGroups.SelectMany(g => g.OptSels))
                        if (values.TryGetValue(Key(os), out var v) && v is bool b && b) ost.OptSels.Add(os);

                    if (!row.IsExisting) GarbeRenXml.AddOptSet(lSpecFile, ost);
                    else if (row.IsChanged || ost.Code != row.OptSetBase.Code || ost.Name != row.OptSetBase.Name
                             || ost.Description != row.OptSetBase.Description || ost.ForMaterials != row.OptSetBase.ForMaterials)
                        GarbeRenXml.EditOptSet(lSpecFile, row.OptSetBase, ost);
                }
                foreach (var removed in originalOptSets.Where(o => !OptionSets.Any(r => r.IsExisting && ReferenceEquals(r.OptSetBase, o))))
                    GarbeRenXml.DelOptSet(lSpecFile, removed);
                return true;
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("saving option sets");
                Logger.LogError(nameof(BulkOptionSetViewModel), ex);
                return false;
            }
        }

        /// <summary>The DynamicObject key of an option's check column, as the dialog binds it.</summary>
        private static string Key(OptSel os) => os.Code + (string.IsNullOrEmpty(os.Number) ? "" : "-" + os.Number);
    }
}
