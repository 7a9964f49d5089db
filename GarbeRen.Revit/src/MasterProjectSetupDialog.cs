/*
 * A WPF window that collects the settings for a Master Project placement: the mode, the option
 * selection code, the display name and, for child options, the stack direction, child count, gap
 * and one code per child. The constructor builds every control in code and reads the document's
 * length unit, so the gap is shown and typed in metres, centimetres, millimetres or feet. Radio
 * buttons toggle the child panel. Editing the count rebuilds the per-child rows. OnOkClick
 * validates the inputs, copies them into the public properties, converts the gap to feet and
 * closes with DialogResult true. RestoreFrom copies state from an earlier instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit;

/// <summary>
/// Dialog for configuring a Master Project placement operation.
/// Lets the user choose placement mode (new quadrant vs existing scope box),
/// option selection code override, and display name.
/// </summary>
public class MasterProjectSetupDialog : Window
{
    /// <summary>
    /// These properties are the dialog's output, read once it closes with DialogResult true. Only
    /// OnOkClick writes them, so until then they hold the defaults shown.
    /// </summary>
    public MasterProjectPlacementMode SelectedMode { get; set; } = MasterProjectPlacementMode.NewQuadrant;
    public string SelectedRuleCode { get; set; }
        public string DisplayName { get; set; }
        public ChildStackDirection ChildDirection { get; set; } = ChildStackDirection.Right;
        public int ChildCount { get; set; } = 1;
        public double ChildGapFeet { get; set; } = 110.0;
        /// <summary>
        /// Filled only in AddChildOption mode, with one entry per child row in row order. Blank
        /// rows become empty strings, not skipped entries.
        /// </summary>
        public List<string> ChildRuleCodes { get; set; } = new List<string>();


        /// <summary>
        /// Codes offered in the main combobox and in every child combobox. A null argument becomes
        /// an empty list, so both loops that add items are safe to run.
        /// </summary>
        private readonly List<string> _optSelCodes;
    private readonly ComboBox _cboOptionSet;
    private readonly TextBox _txtDisplayName;
    private readonly RadioButton _rbNewQuadrant;
    private readonly RadioButton _rbAddToExisting;
    private readonly RadioButton _rbAddChild;
    private readonly StackPanel _childPanel;
    private readonly ComboBox _cboDirection;
    private readonly TextBox _txtChildCount;
    private readonly TextBox _txtChildGap;
    private readonly StackPanel _childRulePanel;
    private readonly List<ComboBox> _childRuleInputs;
    /// <summary>
    /// Upper bound applied both when rows are rebuilt and when the count is read on Continue.
    /// Typing "75" gives 50 rows and ChildCount 50.
    /// </summary>
    private const int MaxChildCount = 50;

    // Unit handling for the Gap input (center-to-center distance between child scope boxes).
    private readonly DisplayUnit _unitProject;
    private readonly ForgeTypeId _metricUnit;
    private readonly string _unitLabel;

    public MasterProjectSetupDialog(List<string> optionSetCodes, Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.New");

                // Must exist before RebuildChildRuleInputs runs further down, because the method
                // reads and clears it.
                _childRuleInputs = new List<ComboBox>();
                _optSelCodes = optionSetCodes ?? new List<string>();

        // Resolve the active project's metric unit up front so the UI can bind label + conversion.
        ForgeTypeId detected = DetectMetricLengthUnit(doc);
        // Metric only when the document displays m, cm or mm; any other unit, or a failed lookup,
        // falls back to imperial.
        _unitProject = (detected != null) ? DisplayUnit.METRIC : DisplayUnit.IMPERIAL;
        // Never null. In imperial mode it defaults to millimetres, and the unit still passed to
        // ConverterUnit together with IMPERIAL.
        _metricUnit = detected ?? UnitTypeId.Millimeters;
        _unitLabel = ResolveUnitLabel(detected);

        // Window settings
        Title = "Master Project — Setup";
        Width = 460;
        SizeToContent = System.Windows.SizeToContent.Height;
        WindowStartupLocation = WindowStartupLocation.CenterScreen;
        ResizeMode = ResizeMode.NoResize;

        StackPanel panel = new StackPanel { Margin = new Thickness(15) };

        // Instructions
        panel.Children.Add(new TextBlock
        {
            Text = "Configure the placement:",
            FontWeight = FontWeights.SemiBold,
            Margin = new Thickness(0, 0, 0, 10)
        });

        // Placement mode
        panel.Children.Add(new TextBlock { Text = "Placement Mode:", Margin = new Thickness(0, 0, 0, 4) });

        // Checked in its initializer, before the Checked handlers are attached, so no visibility
        // handler runs at construction time. The child panel starts collapsed through its own
        // initializer.
        _rbNewQuadrant = new RadioButton
        {
            Content = "New Quadrant — move geometry to a new village position",
            IsChecked = true,
            Margin = new Thickness(10, 0, 0, 2)
        };
        _rbAddToExisting = new RadioButton
        {
            Content = "Add to Existing Scope Box — e.g. adding another floor",
            Margin = new Thickness(10, 0, 0, 2)
        };
        _rbAddChild = new RadioButton
        {
            Content = "Add Child Option — create sub-options inside a parent",
            Margin = new Thickness(10, 0, 0, 8)
        };
        // These handlers reference _childPanel, which is assigned later in the constructor. That
        // works because they can only fire once the user clicks, after construction completes.
        _rbAddChild.Checked += (_, _) =>
        {
            // Show the child-specific settings panel
            _childPanel.Visibility = Visibility.Visible;
        };
        _rbAddChild.Unchecked += (_, _) =>
        {
            _childPanel.Visibility = Visibility.Collapsed;
        };
        _rbNewQuadrant.Checked += (_, _) =>
        {
            _childPanel.Visibility = Visibility.Collapsed;
        };
        _rbAddToExisting.Checked += (_, _) =>
        {
            _childPanel.Visibility = Visibility.Collapsed;
        };
        panel.Children.Add(_rbNewQuadrant);
        panel.Children.Add(_rbAddToExisting);
        panel.Children.Add(_rbAddChild);

        // Option selection code (combobox populated from scan, editable)
        panel.Children.Add(new TextBlock { Text = "Option Selection Code (from garberen.xml):", Margin = new Thickness(0, 0, 0, 4) });
        _cboOptionSet = new ComboBox { Margin = new Thickness(0, 0, 0, 10), Height = 26, IsEditable = true };
        foreach (var code in _optSelCodes)
        {
            _cboOptionSet.Items.Add(code);
        }
        if (_cboOptionSet.Items.Count > 0)
        {
            _cboOptionSet.SelectedIndex = 0;
        }

        panel.Children.Add(_cboOptionSet);

        // Display name
        panel.Children.Add(new TextBlock { Text = "Display Name (for scope box and planes):", Margin = new Thickness(0, 0, 0, 4) });
        _txtDisplayName = new TextBox { Margin = new Thickness(0, 0, 0, 10), Height = 24 };

        // Choosing a code from the list overwrites the display name with it, so a name typed
        // earlier is lost when the selection changes.
        _cboOptionSet.SelectionChanged += (_, _) =>
        {
            if (_cboOptionSet.SelectedItem != null)
            {
                _txtDisplayName.Text = _cboOptionSet.SelectedItem.ToString();
            }
        };

        // The handler above is attached after SelectedIndex was set to 0, so it never saw that
        // first selection. This line seeds the name from the first code by hand.
        if (_cboOptionSet.SelectedItem != null) _txtDisplayName.Text = _cboOptionSet.SelectedItem.ToString();
        panel.Children.Add(_txtDisplayName);

                // Child options panel (visible only when "Add Child Option" is selected)
        _childPanel = new StackPanel { Visibility = Visibility.Collapsed, Margin = new Thickness(0, 0, 0, 10) };
        _childPanel.Children.Add(new Separator { Margin = new Thickness(0, 0, 0, 8) });
        _childPanel.Children.Add(new TextBlock { Text = "Child Option Settings:", FontWeight = FontWeights.SemiBold, Margin = new Thickness(0, 0, 0, 6) });

        // Direction row
        var dirRow = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 6) };
        dirRow.Children.Add(new TextBlock { Text = "Stack direction:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0) });
        _cboDirection = new ComboBox { Width = 120, Height = 24 };
        // Items follow Enum.GetValues order, which is sorted by underlying value. Each item's Tag
        // carries the enum value that OnOkClick reads back.
        foreach (int d in Enum.GetValues(typeof(ChildStackDirection)))
        {
            var cdir = (ChildStackDirection)d;
            _cboDirection.Items.Add(new ComboBoxItem { Content = cdir.ToLabel(), Tag = cdir });
        }
        // Preselects the lowest enum value. The property default stays Right until Continue reads
        // the selection.
        _cboDirection.SelectedIndex = 0;
        dirRow.Children.Add(_cboDirection);
        _childPanel.Children.Add(dirRow);

        // Count + gap row
        var cgRow = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 6) };
        cgRow.Children.Add(new TextBlock { Text = "Total children:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0) });
        // Starts at "2" to match RebuildChildRuleInputs(2) below. The ChildCount property stays 1
        // until Continue.
        _txtChildCount = new TextBox { Text = "2", Width = 40, Height = 24, Margin = new Thickness(0, 0, 20, 0),
            HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center, VerticalContentAlignment = VerticalAlignment.Center };
        // Every edit that parses as an integer rebuilds the rows immediately. Text that does not
        // parse, such as an empty box while retyping, leaves the current rows untouched.
        _txtChildCount.TextChanged += OnChildCountChanged;
        cgRow.Children.Add(_txtChildCount);

            // Gap is measured center-to-center between child reference planes (NOT the clear gap between
            // edges). The tooltip states that semantics.
            const string gapTooltip =
                "Center-to-center distance between the reference planes of adjacent child scope boxes "
              + "(not the clear space between box edges).";

            cgRow.Children.Add(new TextBlock
            {
                Text = $"Gap ({_unitLabel}):",
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(0, 0, 6, 0),
                ToolTip = gapTooltip
            });
            // Shows the 110 ft default in the detected display unit. The same expression is the
            // fallback in OnOkClick when the gap text does not parse.
            _txtChildGap = new TextBox { Text = ConverterUnit.FromFeetToDisplayDouble(110.0, _unitProject, _metricUnit).ToString(), Width = 50, Height = 24,
                ToolTip = gapTooltip,
                HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center, VerticalContentAlignment = VerticalAlignment.Center };
            cgRow.Children.Add(_txtChildGap);
        _childPanel.Children.Add(cgRow);

        // Child rule codes panel (initially 2 entries)
        _childRulePanel = new StackPanel { Margin = new Thickness(0, 4, 0, 0) };
        _childPanel.Children.Add(_childRulePanel);
        // Runs after _childRulePanel is created, because it adds rows to that panel.
        RebuildChildRuleInputs(2);

        panel.Children.Add(_childPanel);

        // OK / Cancel buttons
        StackPanel buttons = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, HorizontalAlignment = System.Windows.HorizontalAlignment.Right, Margin = new Thickness(0, 5, 0, 0) };

        // IsDefault lets Enter trigger OnOkClick, which can return early and keep the window open
        // when validation fails.
        Button btnOk = new Button { Content = "Continue", Width = 90, Height = 28, Margin = new Thickness(0, 0, 8, 0), IsDefault = true };
        btnOk.Click += this.OnOkClick;
        buttons.Children.Add(btnOk);

        // IsCancel also maps Escape to this button. The handler sets DialogResult false explicitly
        // before closing.
        Button btnCancel = new Button { Content = "Cancel", Width = 80, Height = 28, IsCancel = true };
        btnCancel.Click += (sender, e) => { DialogResult = false; Close(); };
        buttons.Children.Add(btnCancel);

        panel.Children.Add(buttons);

        Content = panel;
    }

    /// <summary>
    /// Copies user choices from a previous dialog instance so Back navigation preserves state.
    /// </summary>
    internal void RestoreFrom(MasterProjectSetupDialog previous)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(RestoreFrom)}");
        if (previous == null) return;
        // All three radio values are copied. Since they share a group, the last one set to true
        // wins and its Checked handler sets the child panel visibility.
        _rbNewQuadrant.IsChecked = previous._rbNewQuadrant.IsChecked;
        _rbAddToExisting.IsChecked = previous._rbAddToExisting.IsChecked;
        _rbAddChild.IsChecked = previous._rbAddChild.IsChecked;
        _cboOptionSet.Text = previous._cboOptionSet.Text;
        _txtDisplayName.Text = previous._txtDisplayName.Text;
        _cboDirection.SelectedIndex = previous._cboDirection.SelectedIndex;
        _txtChildGap.Text = previous._txtChildGap.Text;
        // Setting the count text fires OnChildCountChanged and rebuilds the rows before the loop
        // below runs, so the row texts copied next land in rows that already exist. Setting it
        // after the gap is harmless; setting it after the loop would discard the copied texts.
        _txtChildCount.Text = previous._txtChildCount.Text;
        // Copies only as many rows as both instances have. Previously 5 rows and now 3 copies
        // three, since the count text above already rebuilt to the previous count when it parsed.
        int n = Math.Min(_childRuleInputs.Count, previous._childRuleInputs.Count);
        for (int i = 0; i < n; i++)
            _childRuleInputs[i].Text = previous._childRuleInputs[i].Text;
    }

    // ========================= Unit helpers ============================

    /// <summary>
    /// Resolves the active project's metric length unit. Returns null when the project does not
    /// display meters, centimeters or millimeters (e.g. imperial display units).
    /// </summary>
    private static ForgeTypeId DetectMetricLengthUnit(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(DetectMetricLengthUnit)}");
        try
        {
            // Reads the document's display unit for length. Any exception thrown here is logged as
            // a warning and becomes null, meaning imperial.
            ForgeTypeId detected = doc.GetUnits()
                .GetFormatOptions(SpecTypeId.Length).GetUnitTypeId();

            if (detected == UnitTypeId.Meters || detected == UnitTypeId.Centimeters
                || detected == UnitTypeId.Millimeters)
                return detected;
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
        return null;
    }

    private static string ResolveUnitLabel(ForgeTypeId metricUnit)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(ResolveUnitLabel)}");
        // Null means imperial and gives "ft". Any non-null unit other than metres or centimetres
        // falls through to "mm", which matches the three values DetectMetricLengthUnit can return.
        if (metricUnit == null) return "ft";
        if (metricUnit == UnitTypeId.Meters) return "m";
        if (metricUnit == UnitTypeId.Centimeters) return "cm";
        return "mm";
    }

    // ======================== Child rule inputs ========================

    private void OnChildCountChanged(object sender, TextChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(OnChildCountChanged)}");

        if (int.TryParse(_txtChildCount.Text, out int count))
        {
            RebuildChildRuleInputs(count);
        }
    }

    /// <summary>
    /// Replaces all child rows with count fresh comboboxes, carrying over typed text by position.
    /// Going from 3 rows to 5 keeps rows 1–3 and leaves 4–5 empty. Going 5 → 2 → 5 keeps only rows
    /// 1–2, because each rebuild remembers only the rows present at that moment.
    /// </summary>
    private void RebuildChildRuleInputs(int count)
    {
        Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(RebuildChildRuleInputs)}");

        // Captured before the clear below, since clearing discards the controls that hold the
        // text.
        var existing = _childRuleInputs.Select(cbo => cbo.Text).ToList();
        _childRulePanel.Children.Clear();
        _childRuleInputs.Clear();

        // Zero or a negative count leaves the panel empty, heading included, and _childRuleInputs
        // empty. In that case Continue then produces an empty ChildRuleCodes list.
        if (count <= 0) return;
        count = Math.Min(count, MaxChildCount);

        _childRulePanel.Children.Add(new TextBlock
        {
            Text = "Option selection code for each child:",
            Margin = new Thickness(0, 0, 0, 4)
        });

        for (int i = 1; i <= count; i++)
        {
            var row = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 3) };
            row.Children.Add(new TextBlock
            {
                Text = $"Child {i}:",
                Width = 55,
                VerticalAlignment = VerticalAlignment.Center
            });
            // Editable, so a code not in the scanned list can be typed. Its Text, not
            // SelectedItem, is what OnOkClick reads.
            var cbo = new ComboBox { Width = 200, Height = 24, IsEditable = true };
            foreach (var code in _optSelCodes)
            {
                cbo.Items.Add(code);
            }
            row.Children.Add(cbo);
            _childRulePanel.Children.Add(row);
            _childRuleInputs.Add(cbo);

            // Preserve existing text if user came back
            if (i - 1 < existing.Count)
                cbo.Text = existing[i - 1];
        }
    }

    private void OnOkClick(object sender, RoutedEventArgs e)
    {
    Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(OnOkClick)}");

        // Text of the editable combobox, so a typed code counts as much as a picked one.
        // Whitespace-only input is rejected as empty.
        string ruleCode = (_cboOptionSet.Text ?? "").Trim();
        if (string.IsNullOrEmpty(ruleCode))
        {
            System.Windows.MessageBox.Show("Please select or enter an option selection code.", "Validation",
                MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        string displayName = (_txtDisplayName.Text ?? "").Trim();
        if (string.IsNullOrEmpty(displayName))
        {
            System.Windows.MessageBox.Show("Please enter a display name.", "Validation",
                MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // Modes are checked in this order, with NewQuadrant as the fallback when neither of the
        // other two buttons is checked.
        if (_rbAddToExisting.IsChecked == true)
            SelectedMode = MasterProjectPlacementMode.AddToExistingScopeBox;
        else if (_rbAddChild.IsChecked == true)
        {
            SelectedMode = MasterProjectPlacementMode.AddChildOption;
            // Collect child settings — user-entered gap is normalized from their selected project
            // unit (mm/cm/m or ft) to feet here, so downstream Master Project code (which always
            // assumes feet) does not need to change.
            if (_cboDirection.SelectedItem is ComboBoxItem dirItem && dirItem.Tag is ChildStackDirection dir)
            {
                ChildDirection = dir;
            }
            // A failed parse leaves cc at 0, so "abc" or "" becomes ChildCount 1. "75" is capped
            // to 50.
            int.TryParse(_txtChildCount.Text, out int cc);
            ChildCount = cc < 1 ? 1 : cc;
            if (ChildCount > MaxChildCount)
                ChildCount = MaxChildCount;
            // The default gap is converted to the display unit first, so an unparseable entry
            // falls back to 110 ft. The single conversion back to feet on the next lines then
            // applies either way.
            double gapDisplayed = ConverterUnit.FromFeetToDisplayDouble(110.0, _unitProject, _metricUnit);
            if (double.TryParse(_txtChildGap.Text, out double parsedGap))
                gapDisplayed = parsedGap;
            ChildGapFeet = ConverterUnit.FromDisplayToFeetDouble(gapDisplayed, _unitProject, _metricUnit);
            ChildRuleCodes = new List<string>();
            // Reads every row as it stands, so the list length equals the row count. That can
            // differ from ChildCount when the count text did not parse (count 1, rows unchanged)
            // or was 0 or less (count 1, no rows).
            foreach (var cbo in _childRuleInputs)
            {
                string t = (cbo.Text ?? "").Trim();
                ChildRuleCodes.Add(t);
            }
        }
        else
            SelectedMode = MasterProjectPlacementMode.NewQuadrant;

        // Reached only after both validations pass, so these are never empty. In non-child modes
        // the Child* properties keep their earlier values, which is why the log can show
        // children=1 for a quadrant placement.
        SelectedRuleCode = ruleCode;
        DisplayName = displayName;

        Logger.LogInfo($"{nameof(MasterProjectSetupDialog)}.{nameof(OnOkClick)}: mode={SelectedMode}, rule='{ruleCode}', name='{displayName}', children={ChildCount}");

        // Setting DialogResult on a dialog shown with ShowDialog already closes it. The Close call
        // makes sure the window closes either way.
        DialogResult = true;
        Close();
    }
}
