using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.RDO_Converter
{
    /// <summary>
    /// WPF dialog that lets the user select which Design Options to convert.
    /// Each row has an "Include MM" checkbox; selected option IDs are stored
    /// in <see cref="IncludeMMOptionIds"/> for use by the service.
    /// </summary>
    public class RdoPickerDialog : Window
    {
        // ─── Default spacing constants ────────────────────────────────────────────
        /// <summary>Default gap between adjacent option scope box groups (Master units).</summary>
        private const double DefaultOptionGapFt = 10.0;
        /// <summary>Default gap between scope box groups from different source files.</summary>
        private const double DefaultFileGapFt = 300.0;

        /// <summary>Built-in parameter holding the Option Set of a Design Option.</summary>
        private const int OptionSetParamId = -1133603;

        // ─── Working row model ────────────────────────────────────────────────────
        private sealed class OptionRow
        {
            public readonly DesignOption Option;
            public readonly CheckBox OptChk;
            public readonly CheckBox MMChk;

            public OptionRow(DesignOption opt, string displayLabel)
            {
                Logger.LogDebug($"{nameof(OptionRow)}.{nameof(OptionRow)}");
                Option  = opt;
                OptChk  = new CheckBox
                {
                    Content         = displayLabel,
                    IsChecked       = true,
                    VerticalAlignment = VerticalAlignment.Center,
                    Margin          = new Thickness(2, 0, 0, 0)
                };
                MMChk   = new CheckBox
                {
                    IsChecked         = false,
                    HorizontalAlignment = HorizontalAlignment.Center,  // centered in column
                    VerticalAlignment   = VerticalAlignment.Center,
                    ToolTip           = "Copy Main Model geometry for this option and "
                                      + "highlight it red in the master"
                };
            }
        }

        // ─── Collections ─────────────────────────────────────────────────────────
        private readonly List<OptionRow> _rows;

        // ─── Output ───────────────────────────────────────────────────────────────
        public List<DesignOption> SelectedOptions { get; private set; } = new List<DesignOption>();
        public HashSet<ElementId> IncludeMMOptionIds { get; private set; } = new HashSet<ElementId>();

        public bool DeleteOriginals => _chkDelete.IsChecked == true;

        // ─── Delete originals ─────────────────────────────────────────────────────
        private readonly CheckBox _chkDelete;

        // ─── Gap / file gap settings ──────────────────────────────────────────────
        private readonly TextBox _txtOptionGap;
        private readonly TextBox _txtFileGap;

        // ─── Parameter configuration ──────────────────────────────────────────────
        private readonly ComboBox _cboOptionParam;
        private readonly ComboBox _cboPrefixParam;
        private readonly CheckBox _chkAppend;
        private readonly ComboBox _cboAppendColumn;
        private readonly bool _isMetric;

        /// <summary>
        /// The Revit-stored name of the Option Name parameter selected by the user,
        /// or <c>null</c> when "None (auto-detect)" was chosen.
        /// </summary>
        public string OptionNameParamName { get; private set; }

        /// <summary>
        /// The Revit-stored name of the Prefix parameter selected by the user,
        /// or <c>null</c> when "None" was chosen.
        /// </summary>
        public string PrefixParamName { get; private set; }

        /// <summary>
        /// Gap between adjacent option scope box groups, expressed in Revit internal
        /// units (feet). Only taken from the dialog when "Append below existing column"
        /// is unchecked and <c>showGapFields</c> was <c>true</c>.
        /// </summary>
        public double OptionGapFeet { get; private set; }

        /// <summary>
        /// Gap between scope box groups from different source files, expressed in
        /// Revit internal units (feet).
        /// </summary>
        public double FileGapFeet { get; private set; }

        /// <summary>
        /// The <see cref="RdoAppendColumnInfo"/> selected by the user when
        /// "Append below existing column" is checked, otherwise <c>null</c>.
        /// </summary>
        public RdoAppendColumnInfo SelectedAppendColumn
        {
            get
            {
                // An append column is returned only while the checkbox is ticked. The combo keeps
                // its selection even when it is disabled, so this check is what makes the property
                // return null outside append mode.
                if (_chkAppend?.IsChecked != true) return null;
                if (_cboAppendColumn == null) return null;
                var item = _cboAppendColumn.SelectedItem as ComboBoxItem;
                return item?.Tag as RdoAppendColumnInfo;
            }
        }

        /// <param name="doc">The source document the options come from. Used to detect the
        /// display unit system and to resolve the named-option set for each option's display label.</param>
        /// <param name="allOptions">All Design Options found in the source document.</param>
        /// <param name="showGapFields">
        /// When <c>true</c>, the option gap and file gap fields are shown. Set to
        /// <c>false</c> for subsequent source documents in a multi-file conversion.
        /// </param>
        /// <param name="isFacadeSource">
        /// When <c>true</c>, the Include MM column and the parameter configuration
        /// are made visible. The checkbox is always present in the grid; only its
        /// visibility changes.
        /// </param>
        /// <param name="fxViewParamNames">
        /// Parameter names that populate the parameter configuration pickers.
        /// Pass <c>null</c> to leave the pickers empty.
        /// </param>
        /// <param name="appendColumns">
        /// Scope box level groups already present in the master document.
        /// When non-empty, the "Append below existing column" checkbox and its
        /// dropdown are shown. Pass <c>null</c> or an empty list to hide them.
        /// </param>
        public RdoPickerDialog(Document doc,
                               IEnumerable<DesignOption> allOptions,
                               bool showGapFields = true,
                               bool isFacadeSource = false,
                               IEnumerable<string> fxViewParamNames = null,
                               List<RdoAppendColumnInfo> appendColumns = null)
        {
            Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(RdoPickerDialog)}");
            _rows = new List<OptionRow>();

            // Load persisted settings to pre-fill the fields.
            var settings = RdoSettings.Load();
            OptionGapFeet = settings.OptionGapFt;
            FileGapFeet   = settings.FileGapFt;

            // Detect metric document so the dialog labels show mm rather than ft.
            _isMetric = doc != null && doc.DisplayUnitSystem == DisplayUnit.METRIC;

            string unitLabel = _isMetric ? "mm" : "ft";
            // The stored gaps are always in feet and are shown in millimetres only in metric
            // documents. For example, the 10 ft default option gap appears as 3048 mm. The
            // rounding applied later to the text boxes drops any fractional part of the displayed
            // value.
            double optionGapDisplay = _isMetric
                ? UnitUtils.Convert(settings.OptionGapFt, UnitTypeId.Feet, UnitTypeId.Millimeters)
                : settings.OptionGapFt;
            double fileGapDisplay = _isMetric
                ? UnitUtils.Convert(settings.FileGapFt, UnitTypeId.Feet, UnitTypeId.Millimeters)
                : settings.FileGapFt;

            Title = "GarbeRen - Convert RDO to GarbeRen";
            Width  = 480;
            SizeToContent = SizeToContent.Height;
            MinHeight = 200;
            MaxHeight = 750;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.NoResize;

            var panel = new StackPanel { Margin = new Thickness(12) };

            // ── Parameter configuration ───────────────────────────────────────────
            var paramGroup = new Border
            {
                BorderBrush     = Brushes.LightGray,
                BorderThickness = new Thickness(1),
                CornerRadius    = new CornerRadius(3),
                Padding         = new Thickness(8),
                Margin          = new Thickness(0, 0, 0, DefaultOptionGapFt),
                Visibility      = isFacadeSource ? Visibility.Visible : Visibility.Collapsed
            };

            var paramGrid = new Grid();
            paramGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(170) });
            paramGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            paramGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            paramGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // This fixed 4-unit row only separates the two pickers, which is why the prefix picker
            // sits in row 3.
            paramGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(4) });
            paramGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            var paramHeader = new TextBlock
            {
                Text       = "Parameter configuration",
                FontWeight = FontWeights.SemiBold,
                Margin     = new Thickness(0, 0, 0, 6)
            };
            Grid.SetRow(paramHeader, 0);
            Grid.SetColumnSpan(paramHeader, 2);
            paramGrid.Children.Add(paramHeader);

            var lblOptionParam = new TextBlock
            {
                Text = "Option name parameter:",
                VerticalAlignment = VerticalAlignment.Center
            };
            Grid.SetRow(lblOptionParam, 1);
            Grid.SetColumn(lblOptionParam, 0);
            paramGrid.Children.Add(lblOptionParam);

            _cboOptionParam = BuildParamCombo(fxViewParamNames, settings.OptionNameParam);
            Grid.SetRow(_cboOptionParam, 1);
            Grid.SetColumn(_cboOptionParam, 1);
            paramGrid.Children.Add(_cboOptionParam);

            var lblPrefixParam = new TextBlock
            {
                Text = "Prefix parameter:",
                VerticalAlignment = VerticalAlignment.Center
            };
            Grid.SetRow(lblPrefixParam, 3);
            Grid.SetColumn(lblPrefixParam, 0);
            paramGrid.Children.Add(lblPrefixParam);

            _cboPrefixParam = BuildParamCombo(fxViewParamNames, settings.PrefixParam);
            Grid.SetRow(_cboPrefixParam, 3);
            Grid.SetColumn(_cboPrefixParam, 1);
            paramGrid.Children.Add(_cboPrefixParam);

            paramGroup.Child = paramGrid;
            panel.Children.Add(paramGroup);

            // ── Section label ────────────────────────────────────────────────────
            panel.Children.Add(new TextBlock
            {
                Text       = "Select Design Options to convert:",
                FontWeight = FontWeights.SemiBold,
                Margin     = new Thickness(0, 0, 0, 4)
            });

            // ── Select All / None buttons ────────────────────────────────────────
            var btnRow = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 4) };
            var btnAll  = new Button { Content = "Select All",  Width = 90, Margin = new Thickness(0, 0, 6, 0) };
            var btnNone = new Button { Content = "Select None", Width = 90 };
            btnAll.Click  += (s, e) => _rows.ForEach(r => r.OptChk.IsChecked = true);
            btnNone.Click += (s, e) => _rows.ForEach(r => r.OptChk.IsChecked = false);
            btnRow.Children.Add(btnAll);
            btnRow.Children.Add(btnNone);
            panel.Children.Add(btnRow);

            // ── Column header row ────────────────────────────────────────────────
            var hdrGrid = new Grid { Margin = new Thickness(0, 0, 0, 2) };
            hdrGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            hdrGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });

            var hdrOpt = new TextBlock { Text = "Design Option", FontWeight = FontWeights.SemiBold };
            Grid.SetColumn(hdrOpt, 0);
            hdrGrid.Children.Add(hdrOpt);

            var hdrMM = new TextBlock
            {
                Text                = "Include MM",
                FontWeight          = FontWeights.SemiBold,
                HorizontalAlignment = HorizontalAlignment.Center,
                ToolTip             = "Copy Main Model geometry for this option and highlight it red in the master",
                // Only shown for Fac_ and FX source files.
                Visibility          = isFacadeSource ? Visibility.Visible : Visibility.Collapsed
            };
            Grid.SetColumn(hdrMM, 1);
            hdrGrid.Children.Add(hdrMM);
            panel.Children.Add(hdrGrid);

            // ── Scrollable option list ────────────────────────────────────────────
            var listPanel = new StackPanel
            {
                Margin     = new Thickness(0, 0, 0, 8),
            };

            // The set is shared across all rows so that BuildDisplayLabel can tell a repeated
            // option name apart from its first occurrence.
            var seenNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            int rowIdx = 0;
            foreach (var opt in allOptions)
            {
                string label = BuildDisplayLabel(doc, opt, seenNames);
                var row = new OptionRow(opt, label);
                _rows.Add(row);

                // Each row: [OptChk expands] [MMChk centered in fixed-width column]
                var rowGrid = new Grid();
                rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                Grid.SetColumn(row.OptChk, 0);
                Grid.SetColumn(row.MMChk,  1);
                rowGrid.Children.Add(row.OptChk);
                rowGrid.Children.Add(row.MMChk);

                // Hide the MM checkbox when not converting a Fac_ file
                row.MMChk.Visibility = isFacadeSource ? Visibility.Visible : Visibility.Collapsed;

                var rowBorder = new Border
                {
                    Child           = rowGrid,
                    Padding         = new Thickness(4, 3, 4, 3),
                    Background      = (rowIdx % 2 == 0) ? Brushes.WhiteSmoke : Brushes.White
                };
                listPanel.Children.Add(rowBorder);
                rowIdx++;
            }

            var scrollViewer = new ScrollViewer
            {
                Content                  = listPanel,
                MaxHeight                = 300,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            };
            panel.Children.Add(scrollViewer);

            // ── Delete originals checkbox ─────────────────────────────────────
            _chkDelete = new CheckBox
            {
                Content    = "Delete Design Options after conversion",
                IsChecked  = false,
                Margin     = new Thickness(0, 8, 0, DefaultOptionGapFt),
                ToolTip    = "When checked, the original Design Option elements and the " +
                             "Design Option Set will be removed from the model after conversion."
            };
            panel.Children.Add(_chkDelete);

            // ── Append to existing column ─────────────────────────────────────────
            bool hasAppendColumns = appendColumns != null && appendColumns.Count > 0;
            var appendRow = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin      = new Thickness(0, 0, 0, 4),
                Visibility  = hasAppendColumns ? Visibility.Visible : Visibility.Collapsed
            };

            _chkAppend = new CheckBox
            {
                Content           = "Append below existing column:",
                IsChecked         = false,
                VerticalAlignment = VerticalAlignment.Center,
                Margin            = new Thickness(0, 0, 8, 0)
            };
            appendRow.Children.Add(_chkAppend);

            _cboAppendColumn = new ComboBox { Width = 180, IsEnabled = false };

            if (hasAppendColumns)
            {
                foreach (RdoAppendColumnInfo col in appendColumns)
                {
                    var item = new ComboBoxItem
                    {
                        Content = col.DisplayLabel,
                        Tag     = col,
                        ToolTip = string.Join(", ", col.RuleCodes)
                    };
                    _cboAppendColumn.Items.Add(item);
                }
                // The first existing column is preselected, so ticking append always yields a
                // non-null SelectedAppendColumn when any columns were supplied.
                if (_cboAppendColumn.Items.Count > 0)
                    _cboAppendColumn.SelectedIndex = 0;
            }
            appendRow.Children.Add(_cboAppendColumn);
            panel.Children.Add(appendRow);

            // ── Enable/disable gap fields + append combo when append checkbox changes ──
            _chkAppend.Checked += (s, e) =>
            {
                _cboAppendColumn.IsEnabled = true;
                if (_txtOptionGap != null) _txtOptionGap.IsEnabled = false;
                if (_txtFileGap   != null) _txtFileGap.IsEnabled   = false;
            };
            _chkAppend.Unchecked += (s, e) =>
            {
                _cboAppendColumn.IsEnabled = false;
                if (_txtOptionGap != null) _txtOptionGap.IsEnabled = true;
                if (_txtFileGap   != null) _txtFileGap.IsEnabled   = true;
            };

            // ── Option gap field ─────────────────────────────────────────────────
            var gapRow = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin      = new Thickness(0, 0, 0, 6),
                Visibility  = showGapFields ? Visibility.Visible : Visibility.Collapsed
            };
            var gapLabel = new TextBlock
            {
                Text              = $"Gap between options ({unitLabel}):",
                Width             = 210,
                VerticalAlignment = VerticalAlignment.Center
            };
            _txtOptionGap = new TextBox
            {
                Width   = 80,
                Text    = Math.Round(optionGapDisplay, 0).ToString(),
                ToolTip = $"Distance between adjacent option scope boxes in the master document ({unitLabel})"
            };
            gapRow.Children.Add(gapLabel);
            gapRow.Children.Add(_txtOptionGap);
            panel.Children.Add(gapRow);

            // ── File gap field ────────────────────────────────────────────────────
            var fileGapRow = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin      = new Thickness(0, 0, 0, DefaultOptionGapFt),
                Visibility  = showGapFields ? Visibility.Visible : Visibility.Collapsed
            };
            var fileGapLabel = new TextBlock
            {
                Text              = $"Gap between source files ({unitLabel}):",
                Width             = 210,
                VerticalAlignment = VerticalAlignment.Center
            };
            _txtFileGap = new TextBox
            {
                Width   = 80,
                Text    = Math.Round(fileGapDisplay, 0).ToString(),
                ToolTip = $"Distance between scope box groups from different source files ({unitLabel})"
            };
            fileGapRow.Children.Add(fileGapLabel);
            fileGapRow.Children.Add(_txtFileGap);
            panel.Children.Add(fileGapRow);

            // ── Convert / Cancel buttons ──────────────────────────────────
            var okRow = new StackPanel
            {
                Orientation        = Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right
            };
            var convertBtn = new Button { Content = "Convert", Width = 80, Margin = new Thickness(0, 0, 8, 0), IsDefault = true };
            var cancelBtn  = new Button { Content = "Cancel",  Width = 80, IsCancel = true };
            convertBtn.Click += Ok_Click;
            // Setting DialogResult to false closes a modal window by itself, so the following
            // Close call is redundant but has no side effect.
            cancelBtn.Click  += (s, e) => { DialogResult = false; Close(); };
            okRow.Children.Add(convertBtn);
            okRow.Children.Add(cancelBtn);
            panel.Children.Add(okRow);

            Content = panel;
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(Ok_Click)}");
            // The outputs are cleared first because the click can be repeated after a validation
            // message returns early. Without this, rows added on an earlier click would be
            // duplicated.
            SelectedOptions.Clear();
            IncludeMMOptionIds.Clear();

            foreach (var row in _rows)
            {
                if (row.OptChk.IsChecked == true)
                    SelectedOptions.Add(row.Option);

                // An MM choice is recorded even for rows whose option checkbox is unchecked.
                // Consumers should therefore intersect IncludeMMOptionIds with SelectedOptions.
                // When the column is hidden, every MM checkbox stays unchecked, so the set is
                // empty.
                if (row.MMChk.IsChecked == true)
                    IncludeMMOptionIds.Add(row.Option.Id);
            }

            // Returning without setting DialogResult keeps the dialog open so the user can correct
            // the selection. The same applies to the gap validation failures below.
            if (SelectedOptions.Count == 0)
            {
                MessageBox.Show(
                    "Please select at least one Design Option.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
                return;
            }

            // ── Capture parameter configuration ─────────────────────────────
            if (_cboOptionParam != null)
            {
                // The sentinel item carries a null Tag, so choosing "None (auto-detect)" yields a
                // null parameter name, not an empty string.
                OptionNameParamName = (_cboOptionParam.SelectedItem as ComboBoxItem)?.Tag as string;
            }
            if (_cboPrefixParam != null)
            {
                PrefixParamName = (_cboPrefixParam.SelectedItem as ComboBoxItem)?.Tag as string;
            }

            // ── Validate and capture gap / file gap values ───────────────────────
            // The fields are only active when "Append below existing column"
            // is unchecked; in append mode validation is skipped.
            bool wantGaps = _txtOptionGap != null && _txtOptionGap.IsVisible
                            && _chkAppend?.IsChecked != true;
            if (wantGaps)
            {
                // The option gap must be strictly positive, while the file gap below may be zero.
                // A zero file gap places the new groups directly below the existing ones in the
                // same column. Text is parsed with the current culture, so "10,5" is read as 10.5
                // on a comma-decimal system.
                if (!double.TryParse(_txtOptionGap.Text.Trim(),
                        NumberStyles.Any,
                        CultureInfo.CurrentCulture,
                        out double optGapUser) || optGapUser <= 0)
                {
                    MessageBox.Show(
                        "Please enter a valid positive number for the option gap.",
                        "GarbeRen - RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    _txtOptionGap.Focus();
                    return;
                }

                if (!double.TryParse(_txtFileGap.Text.Trim(),
                        NumberStyles.Any,
                        CultureInfo.CurrentCulture,
                        out double fileGapUser) || fileGapUser < 0)
                {
                    MessageBox.Show(
                        "Please enter a valid number (0 or greater) for the source file gap." + Environment.NewLine +
                        "Use 0 to append new options below existing ones in the same column.",
                        "GarbeRen - RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    _txtFileGap.Focus();
                    return;
                }

                // Convert from the display unit back to internal feet for storage.
                if (_isMetric)
                {
                    OptionGapFeet = UnitUtils.Convert(optGapUser,  UnitTypeId.Millimeters, UnitTypeId.Feet);
                    FileGapFeet   = UnitUtils.Convert(fileGapUser, UnitTypeId.Millimeters, UnitTypeId.Feet);
                }
                else
                {
                    OptionGapFeet = optGapUser;
                    FileGapFeet   = fileGapUser;
                }
            }

            // ── Persist settings ──────────────────────────────────────────────
            var savedSettings          = RdoSettings.Load();
            // Settings are reloaded here instead of reusing the instance read in the constructor,
            // so any fields not set below keep whatever is stored on disk at the moment of saving.
            // In append mode, or when the gap fields are hidden, OptionGapFeet and FileGapFeet
            // still hold the values loaded in the constructor, so the stored gaps are written back
            // unchanged.
            savedSettings.OptionGapFt     = OptionGapFeet;
            savedSettings.FileGapFt       = FileGapFeet;
            savedSettings.OptionNameParam = OptionNameParamName;
            savedSettings.PrefixParam     = PrefixParamName;
            savedSettings.Save();

            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Builds a ComboBox containing <c>&lt;None (auto-detect)&gt;</c>
        /// plus one item per parameter name in <paramref name="paramNames"/>.
        /// Pre-selects <paramref name="savedValue"/> if it is found in the list.
        /// </summary>
        private static ComboBox BuildParamCombo(IEnumerable<string> paramNames, string savedValue = null)
        {
            Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(BuildParamCombo)}");

            var cb = new ComboBox
            {
                Margin = new Thickness(0, 2, 0, 2)
            };

            // Sentinel item
            cb.Items.Add(new ComboBoxItem { Content = "-- None (auto-detect) --", Tag = (string)null });

            if (paramNames != null)
            {
                foreach (string name in paramNames)
                {
                    cb.Items.Add(new ComboBoxItem { Content = name, Tag = name });
                }
            }

            cb.SelectedIndex = 0; // default to None

            // Pre-select Saved value if present
            if (!string.IsNullOrEmpty(savedValue))
            {
                // The search starts at index 1 to skip the sentinel item. A saved name that no
                // longer appears in paramNames leaves the sentinel selected. When names differ
                // only by case, the first match wins.
                for (int i = 1; i < cb.Items.Count; i++)
                {
                    if (cb.Items[i] is ComboBoxItem ci
                        && string.Equals(ci.Tag as string, savedValue, StringComparison.OrdinalIgnoreCase))
                    {
                        cb.SelectedIndex = i;
                        break;
                    }
                }
            }

            return cb;
        }

        /// <summary>
        /// Builds the on-screen label for a Design Option: the option name,
        /// followed by its Option Set name when the same option name has
        /// already been shown. The Option Set name is resolved from the
        /// source document.
        /// </summary>
        private static string BuildDisplayLabel(Document doc, DesignOption opt, HashSet<string> seenNames)
        {
            Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(BuildDisplayLabel)}");

            string optionName = RdoNamingService.SanitizeOptionName(opt.Name);

            // A first occurrence shows the option name alone.
            if (seenNames.Add(optionName))
                return optionName;

            string setName = string.Empty;
            try
            {
                // The Option Set is read through a built-in parameter id that is cast from an int.
                // A missing parameter or an unresolved element leaves setName empty, and then the
                // bare option name is returned even for a duplicate.
                Parameter setParam = opt.get_Parameter(
                    (BuiltInParameter)OptionSetParamId);

                if (setParam != null)
                {
                    // The set element is looked up in doc, the source document the option came
                    // from. If the id does not resolve there, the label falls back to the bare name.
                    Element setEl = doc.GetElement(setParam.AsElementId());
                    if (setEl != null)
                        setName = RdoNamingService.SanitizeOptionName(setEl.Name);
                }
            }
            catch (Exception ex)
            {
                Logger.LogInfo($"{nameof(RdoPickerDialog)}.{nameof(BuildDisplayLabel)}: could not resolve option set name - {ex.Message}");
            }

            return string.IsNullOrEmpty(setName)
                ? optionName
                : $"{optionName} ({setName})";
        }
    }
}
