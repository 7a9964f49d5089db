/*
 * Drives a WPF dialog where the user picks which incoming pipeline house options to sync and gives
 * each an abbreviation and option group. The constructor wraps each shared option in a
 * PipelineOptionModel and puts the same instance into a master list and a shown list. It then runs
 * the filter and binds the window to itself. ApplySearchCriteria rebuilds the shown list from the
 * master list on every call, removes rows by four show flags and then applies one
 * field/operator/value text search. The check commands and the Import checkbox handler keep
 * CanUpdateGroup in step with the checked state. OK is disabled while a shown row reports an
 * abbreviation error, and it will not close on duplicate abbreviations that differ only in case.
 */
using Autodesk.Revit.DB;
using ZENRERO.Pipeline.SharedLib;
using GarbeRen.Common.Models;
using PCON.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Logging;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit.Views
{
    public partial class PipelineOptionSyncSelection : Window
    {
        /// <summary>
        /// Plain property with no change notification. HasAbbreviationError treats a null or empty
        /// value as meaning no other error is pending. Only in that case does it reset ErrorMessage
        /// and write abbreviation errors into it.
        /// </summary>
        public string Bk_ErrorMessage { get; set; }

        /// <summary>
        /// These dependency properties are registered with no metadata, so strings and collections
        /// default to null and the bool flags to false until the constructor sets them. The wrapper
        /// properties below only forward to GetValue and SetValue.
        /// </summary>
        public static readonly DependencyProperty LspecFileProperty = DependencyProperty.Register(nameof(LspecFile), typeof(string), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty AbbreviationErrorMessageProperty = DependencyProperty.Register(nameof(AbbreviationErrorMessage), typeof(string), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(PipelineOptionSyncSelection));
        /// <summary>
        /// PipelineOptModels holds every option passed to the constructor.
        /// FilteredPipelineOptModels is the subset currently shown, and it is replaced by a new
        /// collection on every filter pass.
        /// </summary>
        public static readonly DependencyProperty PipelineOptModelsProperty = DependencyProperty.Register(nameof(PipelineOptModels), typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty FilteredPipelineOptModelsProperty = DependencyProperty.Register(nameof(FilteredPipelineOptModels), typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty PipelineHouseNameProperty = DependencyProperty.Register(nameof(PipelineHouseName), typeof(string), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty PipelineHouseNumberProperty = DependencyProperty.Register(nameof(PipelineHouseNumber), typeof(string), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register(nameof(OptGroups), typeof(ObservableCollection<OptGroup>), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty ExistingOptSelsProperty = DependencyProperty.Register(nameof(ExistingOptSels), typeof(ObservableCollection<OptSel>), typeof(PipelineOptionSyncSelection));
        /// <summary>
        /// The four Show flags work as inverted filters. A false value removes rows that have the
        /// matching attribute, and a true value keeps them. No flag adds rows back by itself.
        /// </summary>
        public static readonly DependencyProperty ShowExistingIsCheckedProperty = DependencyProperty.Register(nameof(ShowExistingIsChecked), typeof(bool), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty ShowGlobalIsCheckedProperty = DependencyProperty.Register(nameof(ShowGlobalIsChecked), typeof(bool), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty ShowElevationIsCheckedProperty = DependencyProperty.Register(nameof(ShowElevationIsChecked), typeof(bool), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty ShowAllowMultipleIsCheckedProperty = DependencyProperty.Register(nameof(ShowAllowMultipleIsChecked), typeof(bool), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty SearchFieldsProperty = DependencyProperty.Register(nameof(SearchFields), typeof(ObservableCollection<SearchField>), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty SelSearchFieldProperty = DependencyProperty.Register(nameof(SelSearchField), typeof(SearchField), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty SearchOperatorsProperty = DependencyProperty.Register(nameof(SearchOperators), typeof(ObservableCollection<EnumModel>), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty SelSearchOperatorProperty = DependencyProperty.Register(nameof(SelSearchOperator), typeof(EnumModel), typeof(PipelineOptionSyncSelection));
        public static readonly DependencyProperty SearchValueProperty = DependencyProperty.Register(nameof(SearchValue), typeof(string), typeof(PipelineOptionSyncSelection));

        public string LspecFile
        {
            get { return (string)GetValue(LspecFileProperty); }
            set { SetValue(LspecFileProperty, value); }
        }

        public string AbbreviationErrorMessage
        {
            get { return (string)GetValue(AbbreviationErrorMessageProperty); }
            set { SetValue(AbbreviationErrorMessageProperty, value); }
        }

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        public ObservableCollection<PipelineOptionModel> PipelineOptModels
        {
            get => (ObservableCollection<PipelineOptionModel>)GetValue(PipelineOptModelsProperty);
            set => SetValue(PipelineOptModelsProperty, value);
        }

        public ObservableCollection<PipelineOptionModel> FilteredPipelineOptModels
        {
            get => (ObservableCollection<PipelineOptionModel>)GetValue(FilteredPipelineOptModelsProperty);
            set => SetValue(FilteredPipelineOptModelsProperty, value);
        }

        public string PipelineHouseName
        {
            get { return (string)GetValue(PipelineHouseNameProperty); }
            set { SetValue(PipelineHouseNameProperty, value); }
        }

        public string PipelineHouseNumber
        {
            get { return (string)GetValue(PipelineHouseNumberProperty); }
            set { SetValue(PipelineHouseNumberProperty, value); }
        }

        public ObservableCollection<OptGroup> OptGroups
        {
            get => (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
            set => SetValue(OptGroupsProperty, value);
        }

        public ObservableCollection<OptSel> ExistingOptSels
        {
            get => (ObservableCollection<OptSel>)GetValue(ExistingOptSelsProperty);
            set => SetValue(ExistingOptSelsProperty, value);
        }

        public bool ShowExistingIsChecked
        {
            get => (bool)GetValue(ShowExistingIsCheckedProperty);
            set => SetValue(ShowExistingIsCheckedProperty, value);
        }

        public bool ShowGlobalIsChecked
        {
            get => (bool)GetValue(ShowGlobalIsCheckedProperty);
            set => SetValue(ShowGlobalIsCheckedProperty, value);
        }

        public bool ShowElevationIsChecked
        {
            get => (bool)GetValue(ShowElevationIsCheckedProperty);
            set => SetValue(ShowElevationIsCheckedProperty, value);
        }

        public bool ShowAllowMultipleIsChecked
        {
            get => (bool)GetValue(ShowAllowMultipleIsCheckedProperty);
            set => SetValue(ShowAllowMultipleIsCheckedProperty, value);
        }

        public ObservableCollection<SearchField> SearchFields
        {
            get => (ObservableCollection<SearchField>)GetValue(SearchFieldsProperty);
            set => SetValue(SearchFieldsProperty, value);
        }

        public SearchField SelSearchField
        {
            get => (SearchField)GetValue(SelSearchFieldProperty);
            set => SetValue(SelSearchFieldProperty, value);
        }

        public ObservableCollection<EnumModel> SearchOperators
        {
            get => (ObservableCollection<EnumModel>)GetValue(SearchOperatorsProperty);
            set => SetValue(SearchOperatorsProperty, value);
        }

        public EnumModel SelSearchOperator
        {
            get => (EnumModel)GetValue(SelSearchOperatorProperty);
            set => SetValue(SelSearchOperatorProperty, value);
        }

        public string SearchValue
        {
            get => (string)GetValue(SearchValueProperty);
            set => SetValue(SearchValueProperty, value);
        }

        /// <summary>
        /// Starts from scratch on every call, so filters never pile up across calls. The order is:
        /// reset to all master rows, drop rows for each Show flag that is false, then apply the
        /// text search to what remains.
        /// </summary>
        private void ApplySearchCriteria()
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(ApplySearchCriteria)}");

            ResetFilteredOptionList();

            if (!ShowExistingIsChecked)
            {
                // Iterates backwards so that removing index i does not shift the rows still to be
                // visited; a forward loop would skip the row after each removal.
                for (int i = FilteredPipelineOptModels.Count - 1; i >= 0; i--)
                    if (FilteredPipelineOptModels[i].IsExisting)
                        FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
            }

            // The global, allow-multiple and elevation attributes are read from the underlying
            // option record, not the wrapper model. With the constructor defaults, global and
            // allow-multiple rows start hidden while existing and elevation rows are shown.
            if (!ShowGlobalIsChecked)
            {
                for (int i = FilteredPipelineOptModels.Count - 1; i >= 0; i--)
                    if (FilteredPipelineOptModels[i].PipelineStructuralOptionModel.PipelineOpt.IsGlobalOption)
                        FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
            }

            if (!ShowAllowMultipleIsChecked)
            {
                for (int i = FilteredPipelineOptModels.Count - 1; i >= 0; i--)
                    if (FilteredPipelineOptModels[i].PipelineStructuralOptionModel.PipelineOpt.AllowMultiples)
                        FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
            }

            if (!ShowElevationIsChecked)
            {
                for (int i = FilteredPipelineOptModels.Count - 1; i >= 0; i--)
                    if (FilteredPipelineOptModels[i].PipelineStructuralOptionModel.PipelineOpt.Elevation)
                        FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
            }

            // An empty or whitespace search value skips the text search entirely. That is how
            // ClearSearchCriteria leaves only the Show flag filters in effect.
            if (!string.IsNullOrWhiteSpace(SearchValue))
            {
                // temp collects the matches. If the field name matches none of the branches below,
                // or the operator is none of the four handled, temp stays empty and the removal
                // loop at the end hides every row.
                List<PipelineOptionModel> temp = new List<PipelineOptionModel>();

                // Field names are matched as literal strings, so they must stay identical to the
                // FieldName values added to SearchFields in the constructor.
                if (SelSearchField.FieldName == "Option Name")
                {
                    // Both sides are lower-cased, so matching ignores case. For example, Contains
                    // with "deck" matches both "Rear Deck" and "DECK EXT".
                    if (SelSearchOperator.Value == (int)SearchOperator.Contains)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.Name.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.DoesNotContain)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => !fpom.PipelineStructuralOptionModel.Name.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.EqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.Name.ToLower() == SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.NotEqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.Name.ToLower() != SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                }
                else if (SelSearchField.FieldName == "Description")
                {
                    if (SelSearchOperator.Value == (int)SearchOperator.Contains)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.DoesNotContain)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.EqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower() == SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.NotEqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower() != SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                }
                else if (SelSearchField.FieldName == "Option Group")
                {
                    if (SelSearchOperator.Value == (int)SearchOperator.Contains)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.DoesNotContain)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.EqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower() == SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.NotEqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower() != SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                }
                else if (SelSearchField.FieldName == "Option Type")
                {
                    if (SelSearchOperator.Value == (int)SearchOperator.Contains)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.DoesNotContain)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.EqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower() == SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.NotEqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower() != SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                }
                else if (SelSearchField.FieldName == "Sales Description")
                {
                    if (SelSearchOperator.Value == (int)SearchOperator.Contains)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.DoesNotContain)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower().Contains(SearchValue.ToLower())).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.EqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower() == SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                    else if (SelSearchOperator.Value == (int)SearchOperator.NotEqualTo)
                    {
                        temp = FilteredPipelineOptModels.Where(fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower() != SearchValue.ToLower()).Select(fpom => fpom).ToList();
                    }
                }

                // A shown row is kept only if some entry in temp has the same Name, so the match
                // is by name, not by reference. For example, with rows Deck, Porch and Bay and
                // Contains "o", temp is {Porch}, so Deck and Bay are removed. Rows that share a
                // name stay or go together.
                for (int i = FilteredPipelineOptModels.Count - 1; i >= 0; i--)
                {
                    if (temp.Where(fpom => fpom.PipelineStructuralOptionModel.Name == FilteredPipelineOptModels[i].PipelineStructuralOptionModel.Name).Select(fpom => fpom).Count() == 0)
                        FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
                }
            }
        }

        /// <summary>
        /// Blanks only the search text. The selected field, the operator and the Show flags are
        /// kept and still apply when the filter re-runs.
        /// </summary>
        private void ClearSearchCriteria()
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(ClearSearchCriteria)}");

            SearchValue = "";
            ApplySearchCriteria();
        }

        /// <summary>
        /// Before replacing the shown list, copies the checked state of each checked shown row onto
        /// every master row with the same Name. Unchecked shown rows are not copied, so this pass
        /// can set master rows to checked but never clears them.
        /// </summary>
        private void ResetFilteredOptionList()
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(ResetFilteredOptionList)}");

            foreach (PipelineOptionModel fpom in FilteredPipelineOptModels)
            {
                if (fpom.PipelineStructuralOptionModel.IsChecked)
                {
                    foreach (PipelineOptionModel pom in PipelineOptModels)
                    {
                        if (pom.PipelineStructuralOptionModel.Name == fpom.PipelineStructuralOptionModel.Name)
                            pom.PipelineStructuralOptionModel.IsChecked = fpom.PipelineStructuralOptionModel.IsChecked;
                    }
                }
            }

            // A fresh collection is assigned instead of clearing the old one, so the dependency
            // property reports a new instance to its bindings. The rows added are the master
            // instances themselves, so edits made in the grid land on the master objects.
            FilteredPipelineOptModels = new ObservableCollection<PipelineOptionModel>();

            foreach (PipelineOptionModel pom in PipelineOptModels)
                FilteredPipelineOptModels.Add(pom);
        }

        /// <summary>
        /// Re-runs the whole filter using the current flag and search values.
        /// </summary>
        private void ShowExisting_Checked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(ShowExisting_Checked)}");

            ApplySearchCriteria();
        }

        /// <summary>
        /// Reads the grid's selected row, not the sender. It therefore works on the toggled
        /// checkbox's row only when that row is also the selected one; with no selection it does
        /// nothing.
        /// </summary>
        private void Import_Checked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(Import_Checked)}");

            PipelineOptionModel pom = (PipelineOptionModel)dgPipelineOptions.SelectedItem;
            if (pom is not null)
            {
                // This test reads CanUpdateGroup before it is reassigned below. It catches a row
                // that was editable and has just been unchecked, and the abbreviation is cleared
                // so it cannot trigger a duplicate or error check.
                if (pom.CanUpdateGroup && pom.PipelineStructuralOptionModel.IsChecked == false)
                    pom.Abbreviation = "";
                // Only a new (not existing) row that is now checked may have its abbreviation and
                // group edited. Existing rows and unchecked rows are locked.
                if (pom.IsExisting == false && pom.PipelineStructuralOptionModel.IsChecked)
                    pom.CanUpdateGroup = true;
                else
                    pom.CanUpdateGroup = false;
            }
        }

        /// <summary>
        /// Reports whether any shown row has an abbreviation error and routes the first such
        /// message. When Bk_ErrorMessage is empty, ErrorMessage is reset and then receives the
        /// message, and AbbreviationErrorMessage ends empty. Otherwise ErrorMessage is left
        /// untouched and the message stays in AbbreviationErrorMessage. Rows hidden by the filter
        /// are not inspected, and the argument is not used.
        /// </summary>
        private bool HasAbbreviationError(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(HasAbbreviationError)}");

            bool hasError = false;
            AbbreviationErrorMessage = "";

            if (Bk_ErrorMessage is null || Bk_ErrorMessage == "")
                ErrorMessage = "";

            // Stops at the first row with an error, so only one message is shown at a time.
            // Because OkCommand_CanExecute calls this, the messages are rewritten each time WPF
            // requeries the command.
            foreach (PipelineOptionModel pom in FilteredPipelineOptModels)
            {
                if (pom.AbbreviationError)
                {
                    AbbreviationErrorMessage = pom.AbbreviationErrorMessage;
                    hasError = true;

                    if (Bk_ErrorMessage is null || Bk_ErrorMessage == "")
                    {
                        ErrorMessage = AbbreviationErrorMessage;
                        AbbreviationErrorMessage = "";
                    }

                    break;
                }
            }

            return hasError;
        }


        /// <summary>
        /// Keeps the current cell off a locked abbreviation cell. If the current cell is in the
        /// abbreviation column and the selected row cannot be edited, it moves to the first
        /// read-only column in the grid's Columns collection on the same row.
        /// </summary>
        private void MoveFocusAbbreviation(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(MoveFocusAbbreviation)}");

            // Guards against an empty grid, no columns or no selected row, because SelectedIndex
            // is used below to index Items.
            if (dgPipelineOptions.Items.Count > 0 && dgPipelineOptions.Columns.Count > 0 && dgPipelineOptions.SelectedIndex > -1)
            {
                // The column is recognised only by its header text, so a different header in the
                // XAML turns this redirect off.
                if (dgPipelineOptions.CurrentCell.Column.Header as string == "GarbeRen Option Abbreviation")
                {
                    if (((PipelineOptionModel)dgPipelineOptions.SelectedItem).CanUpdateGroup == false)
                    {
                        foreach (DataGridColumn dgCol in dgPipelineOptions.Columns)
                        {
                            if (dgCol.IsReadOnly)
                            {
                                dgPipelineOptions.CurrentCell = new DataGridCellInfo(dgPipelineOptions.Items[dgPipelineOptions.SelectedIndex], dgCol);
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each read creates a new RelayCommand. Its can-execute callback runs HasAbbreviationError
        /// whenever WPF queries it.
        /// </summary>
        public ICommand OkCommand
        {
            get { return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute); }
        }

        /// <summary>
        /// Returns false while any shown row reports an abbreviation error, which disables OK.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            if (HasAbbreviationError(obj))
                return false;

            return true;
        }

        /// <summary>
        /// Collects the non-blank abbreviations of the shown rows and checks them for duplicates,
        /// ignoring case, before closing with a true DialogResult. Each accepted abbreviation is
        /// stored upper-cased, so "ab" followed by "AB" both map to "AB" and the second one is
        /// reported. Only the first duplicate is shown, the window stays open, and rows hidden by
        /// the filter are not checked.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(OkCommand_Execute)}");

            // Strings.Trim from the Visual Basic library is used only to test for blank values;
            // the abbreviation collected is the untrimmed one.
            List<string> abbrsToUpdate = FilteredPipelineOptModels
                .Where(item => Strings.Trim(item.Abbreviation) != "")
                .Select(item => item.Abbreviation)
                .ToList();

            List<string> distinct = new List<string>();

            bool hasDuplicates = false;
            foreach (string abbr in abbrsToUpdate)
            {
                if (distinct.Contains(abbr.ToUpper()) || distinct.Contains(abbr.ToLower()))
                {
                    hasDuplicates = true;
                    MessageBox.Show($"Abbreviation '{abbr}' is duplicated.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    break;
                }
                else
                {
                    distinct.Add(abbr.ToUpper());
                }
            }

            if (hasDuplicates)
                return;

            // Setting DialogResult is only allowed on a window opened with ShowDialog. It ends the
            // modal loop and makes ShowDialog return true.
            DialogResult = true;
            Close();
        }

        public ICommand CancelCommand
        {
            get { return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute); }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Closes with a false DialogResult. Check states and abbreviations already changed on the
        /// models are not reverted here.
        /// </summary>
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(CancelCommand_Execute)}");

            DialogResult = false;
            Close();
        }

        public ICommand SearchCommand
        {
            get { return new RelayCommand(SearchCommand_Execute, SearchCommand_CanExecute); }
        }

        private bool SearchCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SearchCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(SearchCommand_Execute)}");

            ApplySearchCriteria();
        }

        public ICommand ClearSearchCommand
        {
            get { return new RelayCommand(ClearSearchCommand_Execute, ClearSearchCommand_CanExecute); }
        }

        private bool ClearSearchCommand_CanExecute(object obj)
        {
            return true;
        }

        private void ClearSearchCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(ClearSearchCommand_Execute)}");

            ClearSearchCriteria();
        }

        public ICommand CheckAllCommand
        {
            get { return new RelayCommand(CheckAllCommand_Execute, CheckAllCommand_CanExecute); }
        }

        private bool CheckAllCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Applies to every master row, including rows hidden by the current filter. Existing rows
        /// become checked but keep whatever CanUpdateGroup value they already had.
        /// </summary>
        private void CheckAllCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(CheckAllCommand_Execute)}");

            foreach (PipelineOptionModel pom in PipelineOptModels)
            {
                pom.PipelineStructuralOptionModel.IsChecked = true;
                if (pom.IsExisting == false)
                    pom.CanUpdateGroup = true;
            }
        }

        public ICommand UncheckAllCommand
        {
            get { return new RelayCommand(UncheckAllCommand_Execute, UncheckAllCommand_CanExecute); }
        }

        private bool UncheckAllCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Also acts on hidden rows and locks every row. Typed abbreviations are left in place.
        /// </summary>
        private void UncheckAllCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(UncheckAllCommand_Execute)}");

            foreach (PipelineOptionModel pom in PipelineOptModels)
            {
                pom.PipelineStructuralOptionModel.IsChecked = false;
                pom.CanUpdateGroup = false;
            }
        }

        public ICommand CheckSelectedCommand
        {
            get { return new RelayCommand(CheckSelectedCommand_Execute, CheckSelectedCommand_CanExecute); }
        }

        private bool CheckSelectedCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Acts on the grid's multi-selection, which can only contain shown rows. The editability
        /// rule is the same as in CheckAll.
        /// </summary>
        private void CheckSelectedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(CheckSelectedCommand_Execute)}");

            foreach (PipelineOptionModel pom in dgPipelineOptions.SelectedItems)
            {
                pom.PipelineStructuralOptionModel.IsChecked = true;
                if (pom.IsExisting == false)
                    pom.CanUpdateGroup = true;
            }
        }

        public ICommand UncheckSelectedCommand
        {
            get { return new RelayCommand(UncheckSelectedCommand_Execute, UncheckSelectedCommand_CanExecute); }
        }

        private bool UncheckSelectedCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Locks each selected row; typed abbreviations are left in place.
        /// </summary>
        private void UncheckSelectedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(UncheckSelectedCommand_Execute)}");

            foreach (PipelineOptionModel pom in dgPipelineOptions.SelectedItems)
            {
                pom.PipelineStructuralOptionModel.IsChecked = false;
                pom.CanUpdateGroup = false;
            }
        }

        public ICommand DefineGarbeRenOptionGroupCommand
        {
            get { return new RelayCommand(DefineGarbeRenOptionGroupCommand_Execute, DefineGarbeRenOptionGroupCommand_CanExecute); }
        }

        private bool DefineGarbeRenOptionGroupCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Adds a group through the shared editor for LspecFile, reloads the full group list from
        /// the same file, and then offers the new group to each option. The null arguments are cast
        /// so that the right GetOptGroups overload is chosen.
        /// </summary>
        private void DefineGarbeRenOptionGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(DefineGarbeRenOptionGroupCommand_Execute)}");

            GarbeRen.Common.EditOptionTools.AddOptGroup(LspecFile, true);

            OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(LspecFile, (List<OptSel>)null, (System.Xml.Linq.XDocument)null, true);

            RefreshGarbeRenOptionGroup();
        }

        /// <summary>
        /// For each option, finds the loaded groups whose Name the option does not yet hold, and
        /// appends one only when exactly one is missing. For example, an option holding {A, B} with
        /// OptGroups {A, B, C} gains C, while an option with no groups and three loaded groups
        /// gains nothing. The appended OptGroup instance is shared by every option that receives
        /// it.
        /// </summary>
        private void RefreshGarbeRenOptionGroup()
        {
            Logger.LogDebug($"{nameof(PipelineOptionSyncSelection)}.{nameof(RefreshGarbeRenOptionGroup)}");

            foreach (PipelineOptionModel option in PipelineOptModels)
            {
                List<string> existingOptionGroups = option.OptionGroups.Select(item => item.Name).ToList();
                var newOptionGroup = OptGroups.Where(optGroup => !existingOptionGroups.Contains(optGroup.Name)).Select(optGroup => optGroup);

                if (newOptionGroup is not null && newOptionGroup.ToList().Count == 1)
                {
                    option.OptionGroups.Add(newOptionGroup.ToList()[0]);
                }
            }
        }

        /// <summary>
        /// Builds one model per incoming option in name order and adds each model to both lists, so
        /// the master and shown lists hold the same instances. Every model starts as not existing,
        /// not updated and locked, and carries lspecFile.
        /// </summary>
        public PipelineOptionSyncSelection(ObservableCollection<SharedStructuralHouseOption> pipelineOpts, string lspecFile)
        {
            // Runs first so that dgPipelineOptions and the other XAML-defined elements exist
            // before any property is set.
            InitializeComponent();

            LspecFile = lspecFile;

            PipelineOptModels = new ObservableCollection<PipelineOptionModel>();
            FilteredPipelineOptModels = new ObservableCollection<PipelineOptionModel>();
            OptGroups = new ObservableCollection<OptGroup>();
            ExistingOptSels = new ObservableCollection<OptSel>();
            // Starting flags: existing and elevation rows are shown, while global and
            // allow-multiple rows are hidden. The filter call near the end applies them.
            ShowExistingIsChecked = true;
            ShowGlobalIsChecked = false;
            ShowElevationIsChecked = true;
            ShowAllowMultipleIsChecked = false;
            ErrorMessage = "";

            SearchValue = "";

            // Each SearchField is given the same string twice. Its FieldName must equal the
            // literals tested in ApplySearchCriteria, or a search on it hides every row.
            SearchFields = new ObservableCollection<SearchField>();
            SearchFields.Add(new SearchField("Option Name", "Option Name"));
            SearchFields.Add(new SearchField("Description", "Description"));
            SearchFields.Add(new SearchField("Option Group", "Option Group"));
            SearchFields.Add(new SearchField("Option Type", "Option Type"));
            SearchFields.Add(new SearchField("Sales Description", "Sales Description"));
            SelSearchField = SearchFields[0];

            SearchOperators = new ObservableCollection<EnumModel>();
            // Builds one entry per SearchOperator member with its int value and a display label. A
            // member without a label here shows its enum name, and because ApplySearchCriteria has
            // no branch for it, a search with it hides every row.
            foreach (SearchOperator searchOp in Enum.GetValues(typeof(SearchOperator)))
            {
                EnumModel structuralOption = new EnumModel();
                structuralOption.Value = (int)searchOp;
                if (searchOp == SearchOperator.Contains) structuralOption.Name = "Contains";
                else if (searchOp == SearchOperator.DoesNotContain) structuralOption.Name = "Does not contain";
                else if (searchOp == SearchOperator.EqualTo) structuralOption.Name = "Is equal to";
                else if (searchOp == SearchOperator.NotEqualTo) structuralOption.Name = "Is not equal to";
                else structuralOption.Name = searchOp.ToString();
                SearchOperators.Add(structuralOption);
            }
            // Enum.GetValues returns members sorted by underlying value, so the default operator
            // is the member with the smallest value.
            SelSearchOperator = SearchOperators[0];

            // Sorting once here fixes the row order for both lists. Filtering only removes rows,
            // and rebuilding copies the master order.
            foreach (SharedStructuralHouseOption pipeline_opt in pipelineOpts.OrderBy(x => x.StructuralOption.Name))
            {
                PipelineStructuralOptionModel spom = new PipelineStructuralOptionModel();
                spom.PipelineOpt = pipeline_opt.StructuralOption;
                spom.Name = pipeline_opt.StructuralOption.Name;
                PipelineOptionModel pom = new PipelineOptionModel();
                pom.PipelineStructuralOptionModel = spom;
                pom.IsExisting = false;
                pom.IsUpdated = false;
                pom.CanUpdateGroup = false;
                pom.LspecFile = lspecFile;
                PipelineOptModels.Add(pom);
                FilteredPipelineOptModels.Add(pom);
            }

            // Applies the default flags straight away, so global and allow-multiple options are
            // already hidden when the window first appears.
            ApplySearchCriteria();

            // Set last so that bindings resolve against this window's dependency properties only
            // after all of them are filled.
            DataContext = this;
        }
    }
}
