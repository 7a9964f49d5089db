/*
 * Builds a WPF window entirely in code to collect how a master project placement should be made: a
 * placement mode, an option selection code, a display name and, for the child-option mode, a stack
 * direction, child count, gap and one code per child. The constructor reads the document's length
 * unit once, so the gap is shown and typed in project units but returned in feet. Checking the
 * child mode reveals a panel whose per-child rows are rebuilt whenever the count text parses as an
 * integer. Continue validates the inputs, copies them into the public result properties and closes
 * with DialogResult true. RestoreFrom can seed a fresh instance from an earlier one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using ComboBox = System.Windows.Controls.ComboBox;
using TextBox = System.Windows.Controls.TextBox;

namespace GarbeRen.Revit
{
    // Dialog for configuring master project placement.
    public class MasterProjectSetupDialog : Window
    {
        /// <summary>
        /// Codes offered in the main option combo and again in every per-child combo; never null
        /// after construction because a null argument becomes an empty list.
        /// </summary>
        private readonly List<string> _optSelCodes;

        // Controls
        private readonly ComboBox _cboOptionSet;
        /// <summary>
        /// Prefilled from the selected option code and overwritten on each later selection change,
        /// so a hand-typed name lasts only until the next pick in the combo.
        /// </summary>
        private readonly TextBox _txtDisplayName;
        /// <summary>
        /// The three mode radios share one parent panel, so WPF keeps them mutually exclusive;
        /// OnOkClick reads them to pick the mode.
        /// </summary>
        private readonly RadioButton _rbNewQuadrant;
        private readonly RadioButton _rbAddToExisting;
        private readonly RadioButton _rbAddChild;
        /// <summary>
        /// Holds every child setting and is visible only while the child-mode radio is checked.
        /// </summary>
        private readonly StackPanel _childPanel;
        private readonly ComboBox _cboDirection;
        private readonly TextBox _txtChildCount;
        private readonly TextBox _txtChildGap;
        private readonly StackPanel _childRulePanel;
        /// <summary>
        /// One editable combo per child, index 0 being "Child 1"; rebuilt by RebuildChildRuleInputs
        /// and read in order by OnOkClick.
        /// </summary>
        private readonly List<ComboBox> _childRuleInputs = new List<ComboBox>();

        // Maximum number of children allowed in a single operation.
        private const int MaxChildCount = 50;

        // Unit information detected from the document.
        private readonly DisplayUnit _unitProject;     // METRIC when a metric length unit is detected, otherwise IMPERIAL
        /// <summary>
        /// Unit handed to the converter for metric display; it falls back to millimeters when the
        /// project is imperial, where _unitProject selects the feet path instead.
        /// </summary>
        private readonly ForgeTypeId _metricUnit;
        private readonly string _unitLabel;

        // Result properties
        public MasterProjectPlacementMode SelectedMode    { get; set; } = MasterProjectPlacementMode.NewQuadrant;
        /// <summary>
        /// SelectedRuleCode and DisplayName are set only by a successful Continue and stay null
        /// otherwise.
        /// </summary>
        public string                     SelectedRuleCode { get; set; }
        public string                     DisplayName      { get; set; }

        // Child-specific settings
        /// <summary>Stack direction chosen for child alignment.</summary>
        public ChildStackDirection ChildDirection     { get; set; } = ChildStackDirection.Right;
        /// <summary>Total number of children to create (1–50).</summary>
        public int                 ChildCount         { get; set; }
        /// <summary>Gap between adjacent child plane sets in internal units (feet). Converted from current project units.</summary>
        public double              ChildGapFeet       { get; set; }
        /// <summary>
        /// Option selection codes for each child, in creation order.
        /// Parsed from the dynamic child rule-code fields.
        /// </summary>
        public List<string>        ChildRuleCodes     { get; set; }

        /// <summary>
        /// optionSetCodes may be null, leaving every combo empty; doc is used only to read its
        /// length format.
        /// </summary>
        public MasterProjectSetupDialog(List<string> optionSetCodes, Document doc)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.New");

            _optSelCodes   = optionSetCodes ?? new List<string>();
            // These defaults are what a caller sees in non-child modes, because OnOkClick
            // overwrites the child properties only in child mode.
            ChildCount     = 1;
            ChildGapFeet   = 110;

            ChildRuleCodes = new List<string>();

            ForgeTypeId detectedMetric = DetectMetricLengthUnit(doc);
            // Any length unit other than meters, centimeters or millimeters, or a failed read,
            // puts the dialog in imperial mode with an "ft" label.
            _unitProject = detectedMetric is null ? DisplayUnit.IMPERIAL : DisplayUnit.METRIC;
            _metricUnit  = detectedMetric ?? UnitTypeId.Millimeters;
            _unitLabel   = ResolveUnitLabel(detectedMetric);

            Title = "Master Project — Setup";
            Width = 460;
            SizeToContent = SizeToContent.Height;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.NoResize;

            StackPanel stackPanel = new StackPanel { Margin = new Thickness(15) };

            stackPanel.Children.Add(new TextBlock
            {
                Text = "Configure the placement:",
                FontWeight = FontWeights.SemiBold,
                Margin = new Thickness(0, 0, 0, 10)
            });

            // Mode selection
            stackPanel.Children.Add(new TextBlock
            {
                Text = "Placement Mode:",
                Margin = new Thickness(0, 0, 0, 4)
            });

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
            // These handlers use _childPanel, which is created further down; they only run on
            // later clicks, because _rbNewQuadrant is checked in its initializer before any
            // handler is attached, so no event fires during construction.
            _rbAddChild.Checked   += (_, _) =>
            {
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

            stackPanel.Children.Add(_rbNewQuadrant);
            stackPanel.Children.Add(_rbAddToExisting);
            stackPanel.Children.Add(_rbAddChild);

            // Option Set ComboBox
            stackPanel.Children.Add(new TextBlock
            {
                Text = "Option Selection Code (from garberen.xml):",
                Margin = new Thickness(0, 0, 0, 4)
            });
            _cboOptionSet = new ComboBox
            {
                Margin = new Thickness(0, 0, 0, 10),
                Height = 26,
                IsEditable = true
            };

            // The editable combo also accepts codes that are not listed; the first listed code is
            // preselected when any exist.
            foreach (string code in _optSelCodes)
                _cboOptionSet.Items.Add(code);
            if (_cboOptionSet.Items.Count > 0)
                _cboOptionSet.SelectedIndex = 0;
            stackPanel.Children.Add(_cboOptionSet);

            // Display Name TextBox
            stackPanel.Children.Add(new TextBlock
            {
                Text = "Display Name (for scope box and planes):",
                Margin = new Thickness(0, 0, 0, 4)
            });
            _txtDisplayName = new TextBox
            {
                Margin = new Thickness(0, 0, 0, 10),
                Height = 24
            };

            // The handler is attached after the first item was already selected, so the initial
            // copy into the display name is done explicitly just below.
            _cboOptionSet.SelectionChanged += (sender, e) =>
            {
                if (_cboOptionSet.SelectedItem != null)
                {
                    _txtDisplayName.Text = _cboOptionSet.SelectedItem.ToString();
                }
            };

            if (_cboOptionSet.SelectedItem != null)
                _txtDisplayName.Text = _cboOptionSet.SelectedItem.ToString();

            stackPanel.Children.Add(_txtDisplayName);


            // Child options settings (shown only when Add Child Option mode is selected)
            _childPanel = new StackPanel { Visibility = Visibility.Collapsed, Margin = new Thickness(0, 0, 0, 10) };

            // Separator-like heading for the child section
            _childPanel.Children.Add(new Separator { Margin = new Thickness(0, 0, 0, 8) });
            _childPanel.Children.Add(new TextBlock
            {
                Text = "Child Option Settings:",
                FontWeight = FontWeights.SemiBold,
                Margin = new Thickness(0, 0, 0, 6)
            });

            // Stack direction row
            StackPanel childDirectionRow = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 6) };
            childDirectionRow.Children.Add(new TextBlock { Text = "Stack direction:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0) });
            _cboDirection = new ComboBox { Width = 120, Height = 24 };
            // Each item shows a label but carries the enum value in Tag, which OnOkClick reads
            // back; index 0 is the first declared enum value.
            foreach (ChildStackDirection dir in Enum.GetValues(typeof(ChildStackDirection)))
            {
                ComboBoxItem ci = new ComboBoxItem { Content = dir.ToLabel(), Tag = dir };
                _cboDirection.Items.Add(ci);
            }
            _cboDirection.SelectedIndex = 0;
            childDirectionRow.Children.Add(_cboDirection);
            _childPanel.Children.Add(childDirectionRow);

            // Count and gap row
            StackPanel childCountGapRow = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 6) };
            childCountGapRow.Children.Add(new TextBlock { Text = "Total children:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0) });

            // The text "2" is set before TextChanged is subscribed, so no rebuild fires here; the
            // explicit rebuild further down creates the matching two rows.
            _txtChildCount = new TextBox { Text = "2", Width = 40, Height = 24, Margin = new Thickness(0, 0, 20, 0), HorizontalContentAlignment = HorizontalAlignment.Center, VerticalContentAlignment = VerticalAlignment.Center };
            _txtChildCount.TextChanged += OnChildCountChanged;
            childCountGapRow.Children.Add(_txtChildCount);

            // Shown on both the gap label and its box, so the user knows the value is a
            // plane-to-plane spacing.
            const string gapToolTip = "Center-to-center distance between the reference planes of adjacent child scope boxes (not the clear space between box edges).";
            TextBlock gapLabel = new TextBlock
            {
                Text              = $"Gap ({_unitLabel}):",
                VerticalAlignment = VerticalAlignment.Center,
                Margin            = new Thickness(0, 0, 6, 0),
                ToolTip           = gapToolTip
            };
            childCountGapRow.Children.Add(gapLabel);

            // The 110 ft default is converted into the project's display unit, so the field
            // matches the unit named in the label.
            _txtChildGap = new TextBox
            {
                Text               = ConverterUnit.FromFeetToDisplayDouble(110.0, _unitProject, _metricUnit).ToString(),
                Width              = 50,
                Height             = 24,
                ToolTip            = gapToolTip,
                HorizontalContentAlignment = HorizontalAlignment.Center,
                VerticalContentAlignment   = VerticalAlignment.Center
            };
            childCountGapRow.Children.Add(_txtChildGap);
            _childPanel.Children.Add(childCountGapRow);

            // Per-child option code inputs (dynamically generated)
            _childRulePanel = new StackPanel { Margin = new Thickness(0, 4, 0, 0) };
            _childPanel.Children.Add(_childRulePanel);
            // Must run after _childRulePanel exists; it creates the rows for the "2" already in
            // the count box.
            RebuildChildRuleInputs(2); // Initial default for 2 children

            stackPanel.Children.Add(_childPanel);

            // Button row
            StackPanel stackPanel2 = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right,
                Margin = new Thickness(0, 5, 0, 0)
            };

            // IsDefault lets Enter trigger Continue; a failed validation in OnOkClick keeps the
            // dialog open.
            Button btnOk = new Button { Content = "Continue", Width = 90, Height = 28, Margin = new Thickness(0, 0, 8, 0), IsDefault = true };
            btnOk.Click += OnOkClick;
            stackPanel2.Children.Add(btnOk);

            Button btnCancel = new Button { Content = "Cancel", Width = 80, Height = 28, IsCancel = true };
            // IsCancel also maps Escape to this button; DialogResult false tells the caller the
            // dialog was cancelled.
            btnCancel.Click += (_, _) => { DialogResult = false; Close(); };
            stackPanel2.Children.Add(btnCancel);

            stackPanel.Children.Add(stackPanel2);

            Content = stackPanel;
        }

        // Restore user-entered values from a previous dialog instance.
        internal void RestoreFrom(MasterProjectSetupDialog previous)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(RestoreFrom)}");
            // A null previous dialog leaves the constructor defaults in place.
            if (previous is null) return;
            // Setting IsChecked raises the Checked and Unchecked handlers, so the child panel's
            // visibility follows the restored mode.
            _rbNewQuadrant.IsChecked   = previous._rbNewQuadrant.IsChecked;
            _rbAddToExisting.IsChecked = previous._rbAddToExisting.IsChecked;
            _rbAddChild.IsChecked      = previous._rbAddChild.IsChecked;
            // The option code is restored before the display name, so a name copied by the
            // SelectionChanged handler when the text matches a listed code is then replaced by the
            // earlier name.
            _cboOptionSet.Text    = previous._cboOptionSet.Text;
            _txtDisplayName.Text  = previous._txtDisplayName.Text;
            _cboDirection.SelectedIndex = previous._cboDirection.SelectedIndex;
            _txtChildGap.Text     = previous._txtChildGap.Text;
            // When the restored count text differs and parses, TextChanged rebuilds the rows here,
            // before their values are copied below.
            _txtChildCount.Text   = previous._txtChildCount.Text;
            // Rebuild child rule inputs first (via _txtChildCount.Text), then restore values
            int minCount = Math.Min(_childRuleInputs.Count, previous._childRuleInputs.Count);
            // Only the overlapping indexes are copied; the two dialogs can hold different row
            // counts, for example when the restored count text is non-numeric and no rebuild
            // happens.
            for (int j = 0; j < minCount; j++)
                _childRuleInputs[j].Text = previous._childRuleInputs[j].Text;
        }

        // Inspects the document's length format options to determine whether the project
        // has a recognized metric unit (meters, centimeters, or millimeters). Returns the
        // detected ForgeTypeId for that metric unit, or null if the project uses a
        // non-metric unit (e.g. decimal feet, fractional inches/feet) or if the
        // format options cannot be read.
        private static ForgeTypeId DetectMetricLengthUnit(Document doc)
        {
            // doc is dereferenced inside the try, so a null document or any API failure is logged
            // as a warning and treated as imperial.
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(DetectMetricLengthUnit)}");
            try
            {
                // Only the unit of the length format is read; rounding and symbol settings play no
                // part.
                ForgeTypeId detected = doc.GetUnits().GetFormatOptions(SpecTypeId.Length).GetUnitTypeId();
                if (detected == UnitTypeId.Meters ||
                    detected == UnitTypeId.Centimeters ||
                    detected == UnitTypeId.Millimeters)
                    return detected;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            return null;
        }

        // Maps a detected metric length unit to a user-friendly label for the dialog.
        // When no metric unit is detected (null), defaults to feet ("ft").
        private static string ResolveUnitLabel(ForgeTypeId metricUnit)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(ResolveUnitLabel)}");
            // Any non-null unit other than meters or centimeters falls through to "mm";
            // DetectMetricLengthUnit returns only those three metric units or null.
            if (metricUnit is null) return "ft";
            if (metricUnit == UnitTypeId.Meters) return "m";
            if (metricUnit == UnitTypeId.Centimeters) return "cm";
            return "mm";
        }

        // Events and Helper Methods

        // Rebuilds the per-child option code input fields to match the current child count.
        private void OnChildCountChanged(object sender, TextChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(OnChildCountChanged)}");
            // Non-numeric text, including an empty box mid-edit, leaves the current rows
            // untouched; clearing "3" to type "5" keeps three rows until the "5" arrives.
            if (int.TryParse(_txtChildCount.Text, out int count))
                RebuildChildRuleInputs(count);
        }

        // Dynamically creates one label + combo-box row for each child, preserving any already-typed values.
        private void RebuildChildRuleInputs(int count)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(RebuildChildRuleInputs)}");
            // Remember existing values so they survive the rebuild
            List<string> previousValues = _childRuleInputs.Select(cbo => cbo.Text).ToList();

            _childRulePanel.Children.Clear();
            _childRuleInputs.Clear();

            // A zero or negative count leaves the panel empty with no heading, and OnOkClick then
            // collects no child codes.
            if (count <= 0) return;
            // Typing 80 builds 50 rows while the box still shows 80; OnOkClick clamps the count to
            // the same limit.
            count = Math.Min(count, MaxChildCount);

            _childRulePanel.Children.Add(new TextBlock
            {
                Text = "Option selection code for each child:",
                Margin = new Thickness(0, 0, 0, 4)
            });

            for (int i = 1; i <= count; i++)
            {
                StackPanel rowPanel = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 3) };
                rowPanel.Children.Add(new TextBlock { Text = $"Child {i}:", Width = 55, VerticalAlignment = VerticalAlignment.Center });

                ComboBox cbo = new ComboBox
                {
                    Width = 200,
                    Height = 24,
                    IsEditable = true
                };
                // Each row receives its own item list from the shared codes and stays editable, so
                // unlisted codes can be typed.
                foreach (string code in _optSelCodes)
                    cbo.Items.Add(code);

                rowPanel.Children.Add(cbo);
                _childRulePanel.Children.Add(rowPanel);
                _childRuleInputs.Add(cbo);

                // Restore previous value if one exists at this index
                if (i - 1 < previousValues.Count)
                    cbo.Text = previousValues[i - 1];
            }
        }

        private void OnOkClick(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterProjectSetupDialog)}.{nameof(OnOkClick)}");
            // The combo's Text is used instead of SelectedItem, so typed codes are accepted;
            // whitespace-only text counts as empty and the dialog stays open after the warning.
            string selectedCode = (_cboOptionSet.Text ?? "").Trim();
            if (string.IsNullOrEmpty(selectedCode))
            {
                MessageBox.Show("Please select or enter an option selection code.", "Validation",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            string displayName = (_txtDisplayName.Text ?? "").Trim();
            if (string.IsNullOrEmpty(displayName))
            {
                MessageBox.Show("Please enter a display name.", "Validation",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The first checked radio wins; if none reads as checked, the final branch falls back
            // to NewQuadrant.
            if (_rbAddToExisting.IsChecked == true)
                SelectedMode = MasterProjectPlacementMode.AddToExistingScopeBox;
            else if (_rbAddChild.IsChecked == true)
            {
                SelectedMode = MasterProjectPlacementMode.AddChildOption;
                // Read child settings
                if (_cboDirection.SelectedItem is ComboBoxItem ci && ci.Tag is ChildStackDirection dir)
                    ChildDirection = dir;
                int ccVal = 1;
                // TryParse sets ccVal to 0 on failure, overwriting the initial 1; the clamps below
                // then turn "abc", "0" or "-3" into 1 and "75" into 50.
                int.TryParse(_txtChildCount.Text, out ccVal);
                ChildCount = ccVal;
                if (ChildCount < 1) ChildCount = 1;
                if (ChildCount > MaxChildCount) ChildCount = MaxChildCount;
                // When parsing fails, the 110 ft default is kept, expressed in display units. The
                // text is parsed with the current culture's number format.
                double gapVal = ConverterUnit.FromFeetToDisplayDouble(110.0, _unitProject, _metricUnit);
                if (double.TryParse(_txtChildGap.Text, out double parsedGap))
                    gapVal = parsedGap;
                // The parsed number is taken as display units, so the converter turns it into feet
                // for ChildGapFeet, the value the caller receives.
                ChildGapFeet = ConverterUnit.FromDisplayToFeetDouble(gapVal, _unitProject, _metricUnit);

                // Collect per-child option codes from the dynamic inputs
                ChildRuleCodes = new List<string>();
                // One trimmed code per existing row, in order, with blank rows kept as empty
                // strings; the list length follows the rows built from the last numeric count
                // text, so after "abc" it keeps the earlier row count while ChildCount becomes 1.
                foreach (ComboBox cbo in _childRuleInputs)
                    ChildRuleCodes.Add((cbo.Text ?? "").Trim());
            }
            else
                SelectedMode = MasterProjectPlacementMode.NewQuadrant;

            // Set for every mode, after all validation has passed.
            SelectedRuleCode = selectedCode;
            DisplayName      = displayName;

            // In non-child modes the logged child count is the constructor default of 1.
            Logger.LogInfo($"{nameof(MasterProjectSetupDialog)}.{nameof(OnOkClick)}: mode={SelectedMode}, rule='{selectedCode}', name='{displayName}', children={ChildCount}");
            // For a window shown with ShowDialog, setting DialogResult ends the dialog and returns
            // true to the caller.
            DialogResult = true;
            Close();
        }
    }
}
