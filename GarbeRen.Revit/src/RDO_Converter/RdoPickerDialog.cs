/*
 * Builds and runs a modal WPF window for choosing which Revit design options to convert, along
 * with optional parameter names, spacing gaps and an existing column to append to. The constructor
 * loads the saved RdoSettings and lays out every control in code. It also wires the append
 * checkbox so that ticking it enables the column dropdown and disables the gap boxes. On Convert,
 * Ok_Click reads the per-option rows into SelectedOptions and IncludeMMOptionIds, validates the
 * gap text and converts it from the display unit to feet. It then saves the choices back to
 * RdoSettings and closes with DialogResult true, so callers should read the result properties only
 * after a true result.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Grid = System.Windows.Controls.Grid;
using ComboBox = System.Windows.Controls.ComboBox;
using TextBox = System.Windows.Controls.TextBox;

namespace GarbeRen.Revit.RDO_Converter;

public class RdoPickerDialog : Window
{
    // ─── Defaults ────────────────────────────────────────────────────

    private const double DefaultOptionGapFt = 10.0;
    private const double DefaultFileGapFt = 300.0;

    // ─── Fields ──────────────────────────────────────────────────────

    private readonly List<OptionRow> _rows;
    /// <summary>
    /// Read live by DeleteOriginals rather than copied in Ok_Click, so that property reflects the
    /// checkbox at the moment it is queried.
    /// </summary>
    private readonly CheckBox _chkDelete;
    /// <summary>
    /// Both gap boxes hold text in the display unit (mm or ft), not in feet; Ok_Click converts the
    /// parsed numbers back to feet.
    /// </summary>
    private readonly TextBox _txtOptionGap;
    private readonly TextBox _txtFileGap;
    /// <summary>
    /// Each item's Tag is a parameter name, or null for the first auto-detect entry added by
    /// BuildParamCombo.
    /// </summary>
    private readonly ComboBox _cboOptionParam;
    private readonly ComboBox _cboPrefixParam;
    private readonly CheckBox _chkAppend;
    private readonly ComboBox _cboAppendColumn;
    /// <summary>
    /// Fixed at construction, and used both for the feet-to-mm conversion when filling the boxes
    /// and for the reverse conversion in Ok_Click, so both directions agree on the unit.
    /// </summary>
    private readonly bool _isMetric;

    // ─── Public results ──────────────────────────────────────────────

    public List<DesignOption> SelectedOptions { get; private set; } = [];

    /// <summary>
    /// Design options whose "Include MM" checkbox was ticked (only possible
    /// when isFacadeSource = true). These must have Main Model copied and
    /// highlighted in red before standard FaçadeGen analysis.
    /// </summary>
    public HashSet<ElementId> IncludeMMOptionIds { get; private set; } = [];

    public bool DeleteOriginals => _chkDelete.IsChecked == true;
    /// <summary>
    /// Null means the auto-detect entry was chosen; set only once Convert has passed the selection
    /// check.
    /// </summary>
    public string OptionNameParamName { get; private set; }
    public string PrefixParamName { get; private set; }
    /// <summary>
    /// Both gap properties start with the values loaded from RdoSettings and keep them when the gap
    /// boxes are hidden or append is ticked, because Ok_Click then skips parsing.
    /// </summary>
    public double OptionGapFeet { get; private set; }
    public double FileGapFeet { get; private set; }

    /// <summary>
    /// Returns the selected column metadata when "Append below existing
    /// column" is checked, or null for a fresh column.
    /// </summary>
    public RdoAppendColumnInfo SelectedAppendColumn
    {
        get
        {
            // Null unless the append checkbox is ticked, so a dropdown selection left over while
            // unchecked is ignored.
            if (_chkAppend?.IsChecked != true) return null;
            if (_cboAppendColumn == null) return null;
            ComboBoxItem item = _cboAppendColumn.SelectedItem as ComboBoxItem;
            // Also null when nothing is selected or the item's Tag is not column metadata.
            return item?.Tag as RdoAppendColumnInfo;
        }
    }

    // ─── Constructor ─────────────────────────────────────────────────

    /// <param name="doc">
    ///   Optional document used for unit detection and for resolving option
    ///   set names. When null, gap fields are shown in feet.
    /// </param>
    /// <param name="showGapFields">
    ///   When true (FaçadeGen converter) the option-gap and file-gap text
    ///   boxes are shown. When false (Layout converter) those controls are
    ///   hidden.
    /// </param>
    public RdoPickerDialog(Document doc,
        IEnumerable<DesignOption> allOptions,
        bool showGapFields = true,
        bool isFacadeSource = false,
        IEnumerable<string> fxViewParamNames = null,
        List<RdoAppendColumnInfo> appendColumns = null)
    {
        Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(RdoPickerDialog)}", null);

        // Created before any row is built, so the Select All/None handlers and Ok_Click can
        // iterate it.
        _rows = new List<OptionRow>();

        // Seeding the result properties from the saved settings means that, if the gap fields are
        // never parsed, the previous values are returned and saved back unchanged.
        RdoSettings cfg = RdoSettings.Load();
        OptionGapFeet = cfg.OptionGapFt;
        FileGapFeet = cfg.FileGapFt;

        // ── Unit detection ────────────────────────────────────────
        // Store conversions are kept in feet internally; convert to/from
        // the display unit only at the UI boundary.
        _isMetric = doc != null &&
                    doc.DisplayUnitSystem == DisplayUnit.METRIC;
        string unitLabel = _isMetric ? "mm" : "ft";
        // Example: a saved 10 ft becomes 3048 mm for display; the text box later shows it rounded
        // to whole units.
        double optGapDisplay = _isMetric
            ? UnitUtils.Convert(cfg.OptionGapFt, UnitTypeId.Feet, UnitTypeId.Millimeters)
            : cfg.OptionGapFt;
        double fileGapDisplay = _isMetric
            ? UnitUtils.Convert(cfg.FileGapFt, UnitTypeId.Feet, UnitTypeId.Millimeters)
            : cfg.FileGapFt;
        // ─────────────────────────────────────────────────────────

        Title = "GarbeRen - Convert RDO to GarbeRen";
        Width = 480;
        // Height follows the content within MinHeight and MaxHeight, while the width stays fixed
        // because resizing is disabled.
        SizeToContent = SizeToContent.Height;
        MinHeight = 200;
        MaxHeight = 750;
        WindowStartupLocation = WindowStartupLocation.CenterScreen;
        ResizeMode = ResizeMode.NoResize;

        StackPanel root = new()
        {
            Margin = new Thickness(12)
        };

        // ── Parameter configuration ────────────────────────────────

        Border paramPanel = new()
        {
            BorderBrush = Brushes.LightGray,
            BorderThickness = new Thickness(1),
            CornerRadius = new CornerRadius(3),
            Padding = new Thickness(8),
            Margin = new Thickness(0, 0, 0, DefaultOptionGapFt),
            Visibility = isFacadeSource ? Visibility.Visible : Visibility.Collapsed
        };

        // Four rows: header, option-name row, a 4-pixel spacer and prefix row; the controls below
        // are placed by these row indices (0, 1 and 3).
        Grid paramGrid = new();
        paramGrid.ColumnDefinitions.Add(new ColumnDefinition
        {
            Width = new GridLength(170)
        });
        paramGrid.ColumnDefinitions.Add(new ColumnDefinition
        {
            Width = new GridLength(1, GridUnitType.Star)
        });
        paramGrid.RowDefinitions.Add(new RowDefinition
        {
            Height = GridLength.Auto
        });
        paramGrid.RowDefinitions.Add(new RowDefinition
        {
            Height = GridLength.Auto
        });
        paramGrid.RowDefinitions.Add(new RowDefinition
        {
            Height = new GridLength(4)
        });
        paramGrid.RowDefinitions.Add(new RowDefinition
        {
            Height = GridLength.Auto
        });

        TextBlock paramHeader = new()
        {
            Text = "Parameter configuration",
            FontWeight = FontWeights.SemiBold,
            Margin = new Thickness(0, 0, 0, 6)
        };
        Grid.SetRow(paramHeader, 0);
        Grid.SetColumnSpan(paramHeader, 2);
        paramGrid.Children.Add(paramHeader);

        TextBlock lblOptName = new()
        {
            Text = "Option name parameter:",
            VerticalAlignment = VerticalAlignment.Center
        };
        Grid.SetRow(lblOptName, 1);
        Grid.SetColumn(lblOptName, 0);
        paramGrid.Children.Add(lblOptName);

        // Pre-selects the last saved parameter name when it is among fxViewParamNames, otherwise
        // the auto-detect entry.
        _cboOptionParam = BuildParamCombo(fxViewParamNames, cfg.OptionNameParam);
        Grid.SetRow(_cboOptionParam, 1);
        Grid.SetColumn(_cboOptionParam, 1);
        paramGrid.Children.Add(_cboOptionParam);

        TextBlock lblPrefix = new()
        {
            Text = "Prefix parameter:",
            VerticalAlignment = VerticalAlignment.Center
        };
        Grid.SetRow(lblPrefix, 3);
        Grid.SetColumn(lblPrefix, 0);
        paramGrid.Children.Add(lblPrefix);

        _cboPrefixParam = BuildParamCombo(fxViewParamNames, cfg.PrefixParam);
        Grid.SetRow(_cboPrefixParam, 3);
        Grid.SetColumn(_cboPrefixParam, 1);
        paramGrid.Children.Add(_cboPrefixParam);

        paramPanel.Child = paramGrid;
        root.Children.Add(paramPanel);

        // ── Design Options list ────────────────────────────────────
        root.Children.Add(new TextBlock
        {
            Text = "Select Design Options to convert:",
            FontWeight = FontWeights.SemiBold,
            Margin = new Thickness(0, 0, 0, 4)
        });

        // Select All / Select None
        StackPanel btnRow = new()
        {
            Orientation = Orientation.Horizontal,
            Margin = new Thickness(0, 0, 0, 4)
        };
        Button btnAll = new()
        {
            Content = "Select All",
            Width = 90,
            Margin = new Thickness(0, 0, 6, 0)
        };
        // Select All and Select None change only the option checkboxes, never the Include MM ones.
        btnAll.Click += (s, e) => _rows.ForEach(r => r.OptChk.IsChecked = true);
        Button btnNone = new()
        {
            Content = "Select None",
            Width = 90
        };
        btnNone.Click += (s, e) => _rows.ForEach(r => r.OptChk.IsChecked = false);
        btnRow.Children.Add(btnAll);
        btnRow.Children.Add(btnNone);
        root.Children.Add(btnRow);

        // Column header
        Grid hdrRow = new()
        {
            Margin = new Thickness(0, 0, 0, 2)
        };
        hdrRow.ColumnDefinitions.Add(new ColumnDefinition
        {
            Width = new GridLength(1, GridUnitType.Star)
        });
        hdrRow.ColumnDefinitions.Add(new ColumnDefinition
        {
            Width = new GridLength(90)
        });

        TextBlock hdrOption = new()
        {
            Text = "Design Option",
            FontWeight = FontWeights.SemiBold
        };
        Grid.SetColumn(hdrOption, 0);
        hdrRow.Children.Add(hdrOption);

        TextBlock hdrMM = new()
        {
            Text = "Include MM",
            FontWeight = FontWeights.SemiBold,
            HorizontalAlignment = HorizontalAlignment.Center,
            ToolTip = "Copy Main Model geometry for this option and highlight it red in the master",
            Visibility = isFacadeSource ? Visibility.Visible : Visibility.Collapsed
        };
        Grid.SetColumn(hdrMM, 1);
        hdrRow.Children.Add(hdrMM);

        root.Children.Add(hdrRow);

        // ScrollViewer wrapping the options list so the Convert button is
        // always visible regardless of how many options exist in the document.
        StackPanel optionsPanel = new()
        {
            Margin = new Thickness(0, 0, 0, 8)
        };

        // Shared by every row so BuildDisplayLabel can detect repeated names case-insensitively,
        // for example "Option 1" and "option 1".
        HashSet<string> seenNames = new(StringComparer.OrdinalIgnoreCase);
        int rowIndex = 0;
        foreach (DesignOption opt in allOptions)
        {
            string label = BuildDisplayLabel(doc, opt, seenNames);
            OptionRow row = new(opt, label);
            _rows.Add(row);

            Grid rowGrid = new();
            rowGrid.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = new GridLength(1, GridUnitType.Star)
            });
            rowGrid.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = new GridLength(90)
            });
            // The selection checkbox sits in the star column and Include MM in the 90-pixel
            // column, matching the header grid's widths so they line up.
            Grid.SetColumn(row.OptChk, 0);
            Grid.SetColumn(row.MMChk, 1);
            rowGrid.Children.Add(row.OptChk);
            rowGrid.Children.Add(row.MMChk);
            // Hidden unless isFacadeSource; a hidden checkbox keeps its unchecked default, so
            // IncludeMMOptionIds stays empty for other sources.
            row.MMChk.Visibility = isFacadeSource
                ? Visibility.Visible
                : Visibility.Collapsed;

            Border rowBorder = new()
            {
                Child = rowGrid,
                Padding = new Thickness(4, 3, 4, 3),
                Background = (rowIndex % 2 == 0) ? Brushes.WhiteSmoke : Brushes.White
            };
            optionsPanel.Children.Add(rowBorder);
            rowIndex++;
        }

        // Capping the list at 300 pixels keeps the controls that follow within the window's
        // 750-pixel maximum however many options there are.
        ScrollViewer scrollViewer = new()
        {
            Content = optionsPanel,
            MaxHeight = 300,
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        };
        root.Children.Add(scrollViewer);

        CheckBox chkDelete = new()
        {
            Content = "Delete Design Options after conversion",
            IsChecked = false,
            Margin = new Thickness(0, 8, 0, DefaultOptionGapFt),
            ToolTip = "When checked, the original Design Option elements and the Design Option Set will be removed from the model after conversion."
        };
        _chkDelete = chkDelete;
        root.Children.Add(_chkDelete);

        // ── Append to existing column row ──────────────────────────
        bool hasAppendColumns = appendColumns != null && appendColumns.Count > 0;

        StackPanel appendRow = new()
        {
            Orientation = Orientation.Horizontal,
            Margin = new Thickness(0, 0, 0, 4),
            Visibility = hasAppendColumns ? Visibility.Visible : Visibility.Collapsed
        };

        CheckBox chkAppend = new()
        {
            Content = "Append below existing column:",
            IsChecked = false,
            VerticalAlignment = VerticalAlignment.Center,
            Margin = new Thickness(0, 0, 8, 0)
        };
        _chkAppend = chkAppend;
        appendRow.Children.Add(_chkAppend);

        // Disabled until the append checkbox is ticked.
        ComboBox cboAppend = new()
        {
            Width = 180,
            IsEnabled = false
        };
        _cboAppendColumn = cboAppend;

        if (hasAppendColumns)
        {
            foreach (RdoAppendColumnInfo col in appendColumns)
            {
                // Tag keeps the full column metadata so SelectedAppendColumn can return it; the
                // tooltip lists the column's rule codes.
                ComboBoxItem item = new()
                {
                    Content = col.DisplayLabel,
                    Tag = col,
                    ToolTip = string.Join(", ", col.RuleCodes)
                };
                cboAppend.Items.Add(item);
            }

            // The first column is pre-selected, so ticking append yields that column unless the
            // user picks another.
            if (cboAppend.Items.Count > 0)
                cboAppend.SelectedIndex = 0;
        }

        appendRow.Children.Add(cboAppend);
        root.Children.Add(appendRow);

        // Enable/disable the dropdown and gap textbox based on checkbox
        chkAppend.Checked += (s, e) =>
        {
            cboAppend.IsEnabled = true;
            if (_txtOptionGap != null) _txtOptionGap.IsEnabled = false;
            if (_txtFileGap != null) _txtFileGap.IsEnabled = false;
        };
        // Unticking restores the gap boxes and disables the dropdown again.
        chkAppend.Unchecked += (s, e) =>
        {
            cboAppend.IsEnabled = false;
            if (_txtOptionGap != null) _txtOptionGap.IsEnabled = true;
            if (_txtFileGap != null) _txtFileGap.IsEnabled = true;
        };

        // ── Inter-option gap field ────────────────────────────── FaçadeGen only ─
        StackPanel gapRow = new()
        {
            Orientation = Orientation.Horizontal,
            Margin = new Thickness(0, 0, 0, 6),
            Visibility = showGapFields ? Visibility.Visible : Visibility.Collapsed
        };
        TextBlock lbl1 = new()
        {
            Text = $"Gap between options ({unitLabel}):",
            Width = 210,
            VerticalAlignment = VerticalAlignment.Center
        };
        // Shown rounded to whole display units, so 3047.9 mm appears as 3048, and that rounded
        // text is what Ok_Click parses back and saves.
        TextBox txtOption = new()
        {
            Width = 80,
            Text = $"{System.Math.Round(optGapDisplay, 0)}",
            ToolTip = $"Distance between adjacent option scope boxes in the master document ({unitLabel})"
        };
        _txtOptionGap = txtOption;
        gapRow.Children.Add(lbl1);
        gapRow.Children.Add(_txtOptionGap);
        root.Children.Add(gapRow);

        // ── Between-file gap field ────────────────────────────── FaçadeGen only ─
        StackPanel fileGapRow = new()
        {
            Orientation = Orientation.Horizontal,
            Margin = new Thickness(0, 0, 0, DefaultOptionGapFt),
            Visibility = showGapFields ? Visibility.Visible : Visibility.Collapsed
        };
        TextBlock lbl2 = new()
        {
            Text = $"Gap between source files ({unitLabel}):",
            Width = 210,
            VerticalAlignment = VerticalAlignment.Center
        };
        TextBox txtFile = new()
        {
            Width = 80,
            Text = $"{System.Math.Round(fileGapDisplay, 0)}",
            ToolTip = $"Distance between scope box groups from different source files ({unitLabel})"
        };
        _txtFileGap = txtFile;
        fileGapRow.Children.Add(lbl2);
        fileGapRow.Children.Add(_txtFileGap);
        root.Children.Add(fileGapRow);

        // ── Convert + Cancel buttons ──────────────────────────────
        StackPanel btnOk = new()
        {
            Orientation = Orientation.Horizontal,
            HorizontalAlignment = HorizontalAlignment.Right
        };
        // IsDefault lets Enter trigger Convert.
        Button okBtn = new()
        {
            Content = "Convert",
            Width = 80,
            Margin = new Thickness(0, 0, 8, 0),
            IsDefault = true
        };
        okBtn.Click += Ok_Click;

        // IsCancel lets Escape trigger this button.
        Button cancelBtn = new()
        {
            Content = "Cancel",
            Width = 80,
            IsCancel = true
        };
        cancelBtn.Click += (s, e) =>
        {
            // A false result tells the caller to ignore the result properties.
            DialogResult = false;
            Close();
        };
        btnOk.Children.Add(okBtn);
        btnOk.Children.Add(cancelBtn);
        root.Children.Add(btnOk);

        Content = root;
    }

    // ─── Event handlers ──────────────────────────────────────────────

    private void Ok_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(Ok_Click)}", null);

        // Cleared first because a failed check returns without closing the window, and a later
        // click rebuilds both sets from scratch.
        SelectedOptions.Clear();
        IncludeMMOptionIds.Clear();

        foreach (OptionRow row in _rows)
        {
            if (row.OptChk.IsChecked == true)
                SelectedOptions.Add(row.Option);

            // Include MM is recorded independently of whether the row's selection checkbox is
            // ticked.
            if (row.MMChk.IsChecked == true)
                IncludeMMOptionIds.Add(row.Option.Id);
        }

        // Leaves the dialog open; nothing beyond the two sets has been changed at this point.
        if (SelectedOptions.Count == 0)
        {
            MessageBox.Show("Please select at least one Design Option.",
                "GarbeRen - RDO Converter",
                MessageBoxButton.OK, MessageBoxImage.Information);
            return;
        }

        // Store parameter choices — ComboBoxItem.Tag holds the param name
        if (_cboOptionParam != null)
        {
            ComboBoxItem selOpt = _cboOptionParam.SelectedItem as ComboBoxItem;
            OptionNameParamName = selOpt?.Tag as string;   // null = "-- None --"
        }

        if (_cboPrefixParam != null)
        {
            ComboBoxItem selPrefix = _cboPrefixParam.SelectedItem as ComboBoxItem;
            PrefixParamName = selPrefix?.Tag as string;
        }

        // Parsed only when the gap row is actually shown (showGapFields true) and append is
        // unticked; otherwise the loaded settings values remain.
        if (_txtOptionGap?.IsVisible == true && _chkAppend?.IsChecked != true)
        {
            // The option gap must be strictly positive; NumberStyles.Any with the current culture
            // accepts that culture's decimal and group separators.
            if (!double.TryParse(_txtOptionGap.Text.Trim(), NumberStyles.Any,
                    CultureInfo.CurrentCulture, out double optGapRaw) || optGapRaw <= 0)
            {
                MessageBox.Show(
                    "Please enter a valid positive number for the option gap.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                _txtOptionGap.Focus();
                return;
            }

            // The file gap may be zero. Both values are checked before either property is written,
            // so a rejected entry leaves the previous values in place.
            if (!double.TryParse(_txtFileGap.Text.Trim(), NumberStyles.Any,
                    CultureInfo.CurrentCulture, out double fileGapRaw) || fileGapRaw < 0)
            {
                MessageBox.Show(
                    "Please enter a valid number (0 or greater) for the source file gap." +
                    Environment.NewLine +
                    "Use 0 to append new options below existing ones in the same column.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                _txtFileGap.Focus();
                return;
            }

            // Convert display unit → feet (the document's internal unit)
            if (_isMetric)
            {
                // Example: 3048 mm becomes 10 ft and 91440 mm becomes 300 ft.
                OptionGapFeet = UnitUtils.Convert(
                    optGapRaw, UnitTypeId.Millimeters, UnitTypeId.Feet);
                FileGapFeet = UnitUtils.Convert(
                    fileGapRaw, UnitTypeId.Millimeters, UnitTypeId.Feet);
            }
            else
            {
                OptionGapFeet = optGapRaw;
                FileGapFeet = fileGapRaw;
            }
        }
        // ── Save dialog settings for the next use ────────────
        RdoSettings cfg = RdoSettings.Load();
        cfg.OptionGapFt = OptionGapFeet;
        cfg.FileGapFt = FileGapFeet;
        cfg.OptionNameParam = OptionNameParamName;
        cfg.PrefixParam = PrefixParamName;
        cfg.Save();

        // Reached only after the selection and gap checks have passed.
        DialogResult = true;
        Close();
    }

    // ─── Helpers ─────────────────────────────────────────────────────

    /// <summary>
    /// Builds a ComboBox item list of project parameter names.
    /// The first item is always "-- None (auto-detect) --" which sets Tag = null
    /// and tells the caller to use auto-detect behaviour.
    ///
    /// savedValue is the name that was persisted from the last conversion run.
    /// The combo is pre-selected to that entry if it is still present in the
    /// project's fxView parameter list; otherwise it falls back to None.
    /// </summary>
    private static ComboBox BuildParamCombo(
        IEnumerable<string> paramNames,
        string savedValue = null)
    {
        Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(BuildParamCombo)}", null);

        // A small vertical margin separates the combo from the grid row above and below.
        ComboBox combo = new() { Margin = new Thickness(0, 2, 0, 2) };

        // Always-first sentinel entry — null Tag = auto-detect
        combo.Items.Add(new ComboBoxItem
        {
            Content = "-- None (auto-detect) --",
            Tag = null
        });

        // A null paramNames leaves only the auto-detect entry.
        if (paramNames != null)
        {
            foreach (string name in paramNames)
            {
                ComboBoxItem item = new()
                {
                    Content = name,
                    Tag = name
                };
                combo.Items.Add(item);
            }
        }

        // Default selection = "None"
        combo.SelectedIndex = 0;

        // Pre-select the saved value if it exists in the loaded list
        if (!string.IsNullOrEmpty(savedValue))
        {
            // Starts at 1 to skip the auto-detect entry. Matching is case-insensitive and the
            // first match wins, so a saved "mark" selects an item "Mark".
            for (int k = 1; k < combo.Items.Count; k++)
            {
                if (combo.Items[k] is ComboBoxItem ci &&
                    string.Equals(ci.Tag as string, savedValue,
                        System.StringComparison.OrdinalIgnoreCase))
                {
                    combo.SelectedIndex = k;
                    break;
                }
            }
        }

        return combo;
    }

    /// <summary>
    /// Builds a display label for one Design Option row.
    /// When multiple options share a name the Design Option Set category name
    /// is appended in brackets to make each row unique.
    /// </summary>
    private static string BuildDisplayLabel(
        Document doc, DesignOption opt, HashSet<string> seenNames)
    {
        Logger.LogDebug($"{nameof(RdoPickerDialog)}.{nameof(BuildDisplayLabel)}", null);

        // The sanitized name serves both as the duplicate key and as the label.
        string name = RdoNamingService.SanitizeOptionName(opt.Name);

        // Add returns false for a name already seen, so the first option keeps its plain name and
        // only later duplicates get a suffix. For example, a second "Option 1" whose set is named
        // "Roof" becomes "Option 1 (Roof)".
        if (seenNames.Add(name))
            return name;

        // Duplicate — resolve the owning set name
        string setName = string.Empty;
        try
        {
            // OPTION_SET_ID holds the element id of the option set that owns this option.
            Parameter pOptSetId = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID);
            if (pOptSetId != null)
            {
                // With a null doc this call throws, and the catch below falls back to the plain
                // name.
                Element optSet = doc.GetElement(pOptSetId.AsElementId());
                if (optSet != null)
                    setName = RdoNamingService.SanitizeOptionName(optSet.Name);
            }
        }
        catch (System.Exception ex)
        {
            // Any failure is logged, and the plain, still duplicated name is used as the label.
            Logger.LogInfo(
                $"{nameof(RdoPickerDialog)}.{nameof(BuildDisplayLabel)}: " +
                $"could not resolve option set name - {ex.Message}");
        }

        // The suffixed label is not added to seenNames, so a later third duplicate is suffixed in
        // the same way.
        return string.IsNullOrEmpty(setName)
            ? name
            : $"{name} ({setName})";
    }

    // ─── Row model ───────────────────────────────────────────────────

    private class OptionRow
    {
        /// <summary>
        /// Kept alongside its two checkboxes so Ok_Click can map ticked rows back to the design
        /// option and its Id.
        /// </summary>
        public readonly DesignOption Option;
        public readonly CheckBox OptChk;
        public readonly CheckBox MMChk;

        public OptionRow(DesignOption opt, string displayLabel)
        {
            Logger.LogDebug($"{nameof(OptionRow)}.{nameof(OptionRow)}", null);

            Option = opt;

            // Starts ticked, so every option is selected by default until the user unticks it.
            OptChk = new CheckBox
            {
                Content = displayLabel,
                IsChecked = true,
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(2, 0, 0, 0)
            };

            // Starts unticked, so Main Model copying is opt-in for each option.
            MMChk = new CheckBox
            {
                IsChecked = false,
                HorizontalAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
                ToolTip = "Copy Main Model geometry for this option and highlight it red in the master"
            };
        }
    }

}
