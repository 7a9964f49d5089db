/*
 * Shows a WPF window where the user picks one of four village quadrants, a stack direction, a
 * count of additional copies, the spacing between copies and an option selection code for each
 * copy. The constructor reads the document's length unit once, builds the whole layout in code and
 * wires three handlers: quadrant buttons call SelectQuadrant, edits to the copies box call
 * OnCopyCountChanged, and OK calls OnOkClick. SelectQuadrant must run before OK can be pressed,
 * because it enables the OK button and fills the two direction radio buttons that OnOkClick later
 * reads. SelectedQuadrant is assigned on each quadrant click, while copies, gap, codes and
 * direction are written only by OnOkClick, which then sets DialogResult to true; Cancel sets it to
 * false.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GarbeRen.Revit.Helpers;
using ComboBox = System.Windows.Controls.ComboBox;
using Grid = System.Windows.Controls.Grid;
using TextBox = System.Windows.Controls.TextBox;
namespace GarbeRen.Revit
{
    /// <summary>
    /// Dialog that displays a 2×2 grid of village quadrants (lower left, upper left,
    /// lower right, upper right) and lets the user pick a target quadrant for a placement.
    /// </summary>
    public class VillageGridPickerDialog : Window
    {
        /// <summary>
        /// The caller's list as given; it is only read in the constructor to put each quadrant on
        /// its button by position.
        /// </summary>
        private readonly List<VillageQuadrant> _quadrants;
        /// <summary>
        /// Codes offered in every copy combo box; an empty list, never null, when the caller passes
        /// none.
        /// </summary>
        private readonly List<string> _optSelCodes;
        private readonly TextBox _txtCopies;
        private readonly TextBox _txtGap;
        private readonly StackPanel _copyRulePanel;
        /// <summary>
        /// One editable combo box per copy row, in copy order; rebuilt by OnCopyCountChanged, and
        /// read by OnOkClick and by the next rebuild to carry typed text over.
        /// </summary>
        private readonly List<ComboBox> _copyRuleInputs = new List<ComboBox>();
        private readonly Button _btnOk;
        /// <summary>
        /// Button currently drawn as selected; null until the first quadrant click, then used to
        /// reset the previous button's border.
        /// </summary>
        private Button? _selectedBtn;

        // Revit project length units (captured from the active document). The gap
        // is entered in a single field: feet for imperial projects, otherwise the
        // project's metric unit (mm / cm / m).
        private readonly Autodesk.Revit.DB.DisplayUnit _unitProject;
        /// <summary>
        /// Metric unit handed to ConverterUnit; stays Millimeters when the project is imperial or
        /// the unit lookup threw.
        /// </summary>
        private readonly Autodesk.Revit.DB.ForgeTypeId _metricUnit;
        /// <summary>
        /// Suffix shown in the gap label and in the gap validation message: ft, m, cm or mm.
        /// </summary>
        private readonly string _unitLabel;
        /// <summary>
        /// SelectQuadrant gives _rbDir1 the horizontal choice (Left or Right) and _rbDir2 the
        /// vertical one (Up or Down); both start disabled and unlabeled.
        /// </summary>
        private readonly System.Windows.Controls.RadioButton _rbDir1;
        private readonly System.Windows.Controls.RadioButton _rbDir2;

        // ── Result properties ──

        /// <summary>Gets or sets the selected quadrant. Null if the user cancelled.</summary>
        public VillageQuadrant? SelectedQuadrant { get; set; }
        /// <summary>Gets or sets the number of additional copies to place (0 = just one).</summary>
        public int NumberOfCopies { get; set; } = 0;
        /// <summary>
        /// Center-to-center spacing between copies, in decimal feet (the
        /// canonical Revit length).
        /// </summary>
        public double CopyGapFeet { get; set; } = 110.0;

        /// <summary>Option selection codes for copies, one per copy input row.</summary>
        public List<string> CopyRuleCodes { get; set; } = new List<string>();

        /// <summary>The direction the copies stack in.</summary>
        public ChildStackDirection StackDirection { get; set; } = ChildStackDirection.Down;

        /// <summary>Maximum copies allowed.</summary>
        private const int MaxCopies = 99;

        /// <summary>
        /// quadrants may hold fewer than four entries, since every position gets a button either
        /// way; doc is only read for its length unit format.
        /// </summary>
        public VillageGridPickerDialog(List<VillageQuadrant> quadrants,
            Autodesk.Revit.DB.Document doc,
            List<string>? optSelCodes = null)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.New");
            _quadrants = quadrants;
            _optSelCodes = optSelCodes ?? new List<string>();

            // Read the project length unit once. Meters, centimeters and millimeters
            // switch the dialog to metric; every other format stays in feet.
            bool isMetric = false;
            // Starting value kept when the project is not metric, so _metricUnit always has a
            // unit.
            Autodesk.Revit.DB.ForgeTypeId metricUnit = Autodesk.Revit.DB.UnitTypeId.Millimeters;
            try
            {
                // Takes the unit of the Length spec's format options, e.g. Centimeters for a
                // project formatted in cm.
                Autodesk.Revit.DB.ForgeTypeId lengthUnit =
                    doc.GetUnits().GetFormatOptions(Autodesk.Revit.DB.SpecTypeId.Length).GetUnitTypeId();
                if (lengthUnit == Autodesk.Revit.DB.UnitTypeId.Meters
                    || lengthUnit == Autodesk.Revit.DB.UnitTypeId.Centimeters
                    || lengthUnit == Autodesk.Revit.DB.UnitTypeId.Millimeters)
                {
                    isMetric = true;
                    metricUnit = lengthUnit;
                }
            }
            catch (System.Exception ex)
            {
                // Fall back to imperial mode on any exception.
                Logger.LogWarning($"{nameof(VillageGridPickerDialog)}.New: could not read project length units — {ex.Message}");
            }
            _unitProject = isMetric
                ? Autodesk.Revit.DB.DisplayUnit.METRIC
                : Autodesk.Revit.DB.DisplayUnit.IMPERIAL;
            _metricUnit = metricUnit;
            // Example: a Centimeters project gives isMetric true and the label "cm"; any
            // non-metric format, such as feet and inches, gives "ft".
            _unitLabel = !isMetric
                ? "ft"
                : (metricUnit == Autodesk.Revit.DB.UnitTypeId.Meters ? "m"
                    : (metricUnit == Autodesk.Revit.DB.UnitTypeId.Centimeters ? "cm" : "mm"));

            Title = "Select Village Quadrant";
            Width = 500;
            Height = 520;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.CanResizeWithGrip;

            var root = new StackPanel { Margin = new Thickness(15) };

            // ── Instructions ──
            root.Children.Add(new TextBlock
            {
                Text = "Select a quadrant for the geometry placement:",
                FontWeight = FontWeights.SemiBold,
                Margin = new Thickness(0, 0, 0, 10),
                TextWrapping = TextWrapping.Wrap,
            });

            // ── Legend ──
            var legend = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin = new Thickness(0, 0, 0, 10),
            };
            // Swatch colors match the backgrounds PlaceQuadrantButton gives occupied and empty
            // quadrant buttons.
            legend.Children.Add(CreateLegendItem(Brushes.LightGray, "Has placements"));
            legend.Children.Add(CreateLegendItem(Brushes.LightGreen, "Empty"));
            root.Children.Add(legend);

            // ── 2×2 Grid ──
            var grid = new Grid { Margin = new Thickness(0, 0, 0, 10) };
            // Equal star widths and heights let the four buttons share the grid space evenly when
            // the window is resized.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });

            // Put quadrants into the grid by position
            var byPosition = new Dictionary<QuadrantPosition, VillageQuadrant>();
            // If two quadrants share a position the later one in the list wins; a position absent
            // from the list stays out of the dictionary and its button carries no quadrant data.
            foreach (var q in _quadrants) byPosition[q.Position] = q;

            // Arguments are column then row, with row 0 at the top, so Upper positions land in row
            // 0 and Left positions in column 0.
            PlaceQuadrantButton(grid, byPosition, QuadrantPosition.UpperLeft, 0, 0);
            PlaceQuadrantButton(grid, byPosition, QuadrantPosition.UpperRight, 1, 0);
            PlaceQuadrantButton(grid, byPosition, QuadrantPosition.LowerLeft, 0, 1);
            PlaceQuadrantButton(grid, byPosition, QuadrantPosition.LowerRight, 1, 1);

            root.Children.Add(grid);

            // ── Stack direction ──
            var dirPanel = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 4) };
            dirPanel.Children.Add(new TextBlock { Text = "Stack direction:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 10, 0) });
            // Disabled until a quadrant is picked, since their labels and tags depend on the
            // quadrant position.
            _rbDir1 = new System.Windows.Controls.RadioButton { GroupName = "StackDir", IsEnabled = false, Margin = new Thickness(0, 0, 12, 0), VerticalAlignment = VerticalAlignment.Center };
            _rbDir2 = new System.Windows.Controls.RadioButton { GroupName = "StackDir", IsEnabled = false, VerticalAlignment = VerticalAlignment.Center };
            dirPanel.Children.Add(_rbDir1);
            dirPanel.Children.Add(_rbDir2);
            root.Children.Add(dirPanel);

            // ── Separator ──
            root.Children.Add(new Separator { Margin = new Thickness(0, 5, 0, 10) });

            // ── Copies input ──
            var copiesPanel = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin = new Thickness(0, 0, 0, 8),
            };
            copiesPanel.Children.Add(new TextBlock { Text = "Additional copies:", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0) });
            // Text is set before the TextChanged handler is attached, so no rule rows are built at
            // start, which matches a count of 0.
            _txtCopies = new TextBox { Text = "0", Width = 40, Height = 24, VerticalContentAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 20, 0) };
            _txtCopies.TextChanged += OnCopyCountChanged;
            copiesPanel.Children.Add(_txtCopies);

            // Gap explanation, shown as the tooltip of both the gap label and its input.
            string gapExplanation = "Center-to-center distance between the reference planes of "
                + "adjacent copied scope boxes (not the clear space between box edges).";

            copiesPanel.Children.Add(new TextBlock { Text = $"Gap between placements ({_unitLabel}):", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 6, 0), ToolTip = gapExplanation });
            // Prefills the default 110 ft spacing converted by ConverterUnit into the project's
            // display unit; ToString and the later double.TryParse both use the current culture,
            // so this text parses back in OnOkClick.
            _txtGap = new TextBox { Text = ConverterUnit.FromFeetToDisplayDouble(110.0, _unitProject, _metricUnit).ToString(), Width = 50, Height = 24, VerticalContentAlignment = VerticalAlignment.Center, ToolTip = gapExplanation };
            copiesPanel.Children.Add(_txtGap);
            root.Children.Add(copiesPanel);

            // ── Dynamic rule inputs (filled when copies > 0) ──
            _copyRulePanel = new StackPanel { Margin = new Thickness(0, 0, 0, 10) };
            root.Children.Add(_copyRulePanel);

            // ── Buttons ──
            var btnPanel = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right,
                Margin = new Thickness(0, 5, 0, 0),
            };

            // IsDefault lets Enter press OK, but the button starts disabled, so neither Enter nor
            // a click does anything until SelectQuadrant enables it.
            _btnOk = new Button { Content = "OK", Width = 80, Height = 28, Margin = new Thickness(0, 0, 8, 0), IsDefault = true, IsEnabled = false };
            _btnOk.Click += OnOkClick;
            btnPanel.Children.Add(_btnOk);

            var btnCancel = new Button { Content = "Cancel", Width = 80, Height = 28, IsCancel = true };
            // IsCancel also routes Escape here; the result properties are left as they were, so
            // DialogResult is what tells a cancel apart.
            btnCancel.Click += (sender, e) => { DialogResult = false; Close(); };
            btnPanel.Children.Add(btnCancel);

            root.Children.Add(btnPanel);
            Content = root;
        }

        /// <summary>Parses a copy count from the text box. Returns -1 if invalid or not positive.</summary>
        private static int ParseCopyCount(string? text)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.{nameof(ParseCopyCount)}");
            // Examples: "abc" or "" gives -1, "0" or "-3" gives -1, "5" gives 5, and "150" is
            // clamped to 99.
            if (!int.TryParse(text, out int count)) return -1;
            if (count <= 0) return -1;
            return Math.Min(count, MaxCopies);
        }

        /// <summary>
        /// Rebuilds one labelled editable combo box per copy whenever the copies text changes,
        /// carrying typed codes over by row index.
        /// </summary>
        private void OnCopyCountChanged(object sender, TextChangedEventArgs e)
        {
            // Preserve what the user typed before rebuilding the panel.
            var previousTexts = new List<string>();
            foreach (var input in _copyRuleInputs)
            {
                previousTexts.Add(input.Text ?? "");
            }

            // Rows are removed before parsing, so a zero or invalid count leaves both the panel
            // and _copyRuleInputs empty and their texts are not kept for a later rebuild; clearing
            // "3" to retype "4" therefore yields four blank rows.
            _copyRulePanel.Children.Clear();
            _copyRuleInputs.Clear();

            int count = ParseCopyCount(_txtCopies.Text);
            if (count < 0) return;

            _copyRulePanel.Children.Add(new TextBlock
            {
                Text = "Option selection code for each copy:",
                FontWeight = FontWeights.SemiBold,
                Margin = new Thickness(0, 4, 0, 6),
            });

            // Example: going from three rows holding A, B, C to a count of 2 keeps A and B; going
            // to 5 keeps A, B, C and adds two blank rows.
            for (int i = 1; i <= count; i++)
            {
                var row = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 0, 4) };
                row.Children.Add(new TextBlock { Text = $"Copy {i}:", Width = 55, VerticalAlignment = VerticalAlignment.Center });

                // Editable, so a code missing from the list can be typed as well as picked.
                var combo = new ComboBox
                {
                    Width = 200,
                    Height = 24,
                    IsEditable = true,
                };
                foreach (var c in _optSelCodes)
                {
                    combo.Items.Add(c);
                }

                // Restore previous value if the user had typed something.
                if (i - 1 < previousTexts.Count)
                {
                    combo.Text = previousTexts[i - 1];
                }

                row.Children.Add(combo);
                _copyRulePanel.Children.Add(row);
                // Kept in row order so index i-1 matches "Copy i" when OnOkClick reads the codes.
                _copyRuleInputs.Add(combo);
            }
        }

        /// <summary>
        /// Creates a 2x2-grid button representing a single quadrant position,
        /// wiring it to <see cref="SelectQuadrant"/> so the user can pick a target
        /// before placing geometry.
        /// </summary>
        private void PlaceQuadrantButton(Grid grid, Dictionary<QuadrantPosition, VillageQuadrant> lookup,
            QuadrantPosition position, int col, int row)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.{nameof(PlaceQuadrantButton)}");
            VillageQuadrant? q = null;
            // TryGetValue leaves q null for a position with no quadrant; that button shows only
            // its label and is styled as empty.
            lookup.TryGetValue(position, out q);

            var btn = new Button
            {
                Margin = new Thickness(4),
                Padding = new Thickness(8),
                FontSize = 13,
                MinHeight = 80,
                HorizontalContentAlignment = HorizontalAlignment.Center,
                VerticalContentAlignment = VerticalAlignment.Center,
            };

            // Content: label + placement codes + coordinates
            var content = new StackPanel();
            content.Children.Add(new TextBlock
            {
                Text = position.ToLabel(),
                FontWeight = FontWeights.SemiBold,
                HorizontalAlignment = HorizontalAlignment.Center,
            });

            // An occupied quadrant lists each placement's RuleCode, then its center rounded to
            // whole numbers, e.g. 1234.6 is shown as 1235.
            if (q != null && q.IsOccupied)
            {
                foreach (var p in q.Placements)
                {
                    content.Children.Add(new TextBlock { Text = p.RuleCode, FontSize = 10, HorizontalAlignment = HorizontalAlignment.Center });
                }
                content.Children.Add(new TextBlock
                {
                    Text = $"({q.CenterX:F0}, {q.CenterY:F0})",
                    FontSize = 9, Foreground = Brushes.DimGray, HorizontalAlignment = HorizontalAlignment.Center,
                });
                btn.Background = Brushes.LightGray;
                btn.ToolTip = $"{q.PlacementCount} placement(s) — click to add more";
            }
            else
            {
                // An empty quadrant with known data shows only its center below the label.
                if (q != null)
                {
                    content.Children.Add(new TextBlock
                    {
                        Text = $"({q.CenterX:F0}, {q.CenterY:F0})",
                        FontSize = 10, Foreground = Brushes.DimGray, HorizontalAlignment = HorizontalAlignment.Center,
                        Margin = new Thickness(0, 4, 0, 0),
                    });
                }
                // LightGreen covers both an empty quadrant and a position with no quadrant data.
                btn.Background = Brushes.LightGreen;
                btn.ToolTip = "Click to select this quadrant";
            }

            btn.Content = content;

            var capturedQ = q;
            var capturedPos = position;
            // The lambda also captures btn, so SelectQuadrant highlights exactly the button that
            // was clicked.
            btn.Click += (s, e) => SelectQuadrant(btn, capturedQ, capturedPos);

            Grid.SetColumn(btn, col);
            Grid.SetRow(btn, row);
            grid.Children.Add(btn);
        }

        /// <summary>
        /// Marks btn as selected, records the quadrant, offers the two directions that point away
        /// from the grid center and enables OK. For a position with no quadrant data it stores a
        /// new VillageQuadrant carrying only the position.
        /// </summary>
        private void SelectQuadrant(Button btn, VillageQuadrant? q, QuadrantPosition pos)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.{nameof(SelectQuadrant)}");
            // Highlight selection
            if (_selectedBtn != null)
            {
                // The previous button is reset to a 1px dark gray border before the new one gets a
                // 3px blue border, so only one button looks selected.
                _selectedBtn.BorderBrush = Brushes.DarkGray;
                _selectedBtn.BorderThickness = new Thickness(1);
            }
            btn.BorderBrush = Brushes.RoyalBlue;
            btn.BorderThickness = new Thickness(3);
            _selectedBtn = btn;

            if (q != null)
                SelectedQuadrant = q;
            else
                SelectedQuadrant = new VillageQuadrant { Position = pos };

            // Direction is fully determined by quadrant position —
            // the valid directions point away from the grid center.
            ChildStackDirection d1, d2;
            switch (pos)
            {
                case QuadrantPosition.UpperRight: d1 = ChildStackDirection.Right; d2 = ChildStackDirection.Up; break;
                case QuadrantPosition.UpperLeft:  d1 = ChildStackDirection.Left;  d2 = ChildStackDirection.Up; break;
                case QuadrantPosition.LowerLeft:  d1 = ChildStackDirection.Left;  d2 = ChildStackDirection.Down; break;
                // default covers LowerRight and any other value, giving Right and Down. Example:
                // UpperLeft puts Left on _rbDir1 and Up on _rbDir2.
                default:                          d1 = ChildStackDirection.Right; d2 = ChildStackDirection.Down; break;
            }

            // Tag holds the enum value OnOkClick reads back; Content is only its display label.
            _rbDir1.Content = d1.ToLabel();
            _rbDir1.Tag = d1;
            _rbDir2.Content = d2.ToLabel();
            _rbDir2.Tag = d2;

            // For occupied quadrants the direction is locked to the stack's orientation.
            if (q != null && q.IsOccupied && q.Placements != null && q.Placements!.Count > 0)
            {
                // Any stored direction other than d2 checks _rbDir1, including one that matches
                // neither option; both buttons are then disabled so the user cannot change it.
                if (q.StackDirection == d2)
                    _rbDir2.IsChecked = true;
                else
                    _rbDir1.IsChecked = true;
                _rbDir1.IsEnabled = false;
                _rbDir2.IsEnabled = false;
            }
            else
            {
                // Checking _rbDir1 also unchecks _rbDir2 through the shared group name, replacing
                // a choice left over from an earlier quadrant click.
                _rbDir1.IsChecked = true;
                _rbDir1.IsEnabled = true;
                _rbDir2.IsEnabled = true;
            }

            // No path disables OK again, so it stays enabled once any quadrant has been clicked.
            _btnOk.IsEnabled = true;
        }

        /// <summary>
        /// Validates the copies and gap fields, stops with a warning at the first bad one, then
        /// writes the result properties and closes with DialogResult true.
        /// </summary>
        private void OnOkClick(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.{nameof(OnOkClick)}");
            // OK stays disabled until a quadrant click, and SelectQuadrant always stores a
            // quadrant, so this only triggers if SelectedQuadrant was cleared through its public
            // setter.
            if (SelectedQuadrant == null)
            {
                MessageBox.Show("Please select a quadrant first.",
                    "Master Project", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // This reads the raw text, not ParseCopyCount. Negative counts are rejected and counts
            // above MaxCopies are clamped, so CopyRuleCodes gets one entry per copy.
            if (!int.TryParse(_txtCopies.Text, out int copies) || copies < 0)
            {
                MessageBox.Show("Please enter a valid whole number for additional copies.",
                    "Master Project", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            copies = Math.Min(copies, MaxCopies);

            // Gap is a single value in the project's active length unit
            // (Imperial = feet, Metric = millimeters / centimeters / meters).
            double gapInProjectUnit = 110.0;
            // Zero, negative and non-numeric gaps are rejected and nothing is written; parsing
            // uses the current culture's number format.
            if (!double.TryParse(_txtGap.Text, out gapInProjectUnit) || gapInProjectUnit <= 0)
            {
                MessageBox.Show($"Please enter a valid positive number for the gap distance ({_unitLabel}).",
                    "Master Project", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Gather copy option selection codes
            var optSelCodes = new List<string>();
            // Empty or whitespace entries are kept as empty strings, so each code stays at its
            // copy's index.
            foreach (var input in _copyRuleInputs)
            {
                string value = (input.Text ?? "").Trim();
                optSelCodes.Add(value);
            }

            NumberOfCopies = copies;
            // Canonical decimal-feet value; Revit stores FEET internally.
            CopyGapFeet = ConverterUnit.FromDisplayToFeetDouble(gapInProjectUnit, _unitProject, _metricUnit);
            CopyRuleCodes = optSelCodes;

            // Read the chosen direction from the direction radio buttons.
            if (_rbDir2.IsChecked == true && _rbDir2.Tag is ChildStackDirection d2chosen)
                StackDirection = d2chosen;
            else if (_rbDir1.Tag is ChildStackDirection d1)
                StackDirection = d1;

            // DialogResult true is what tells a ShowDialog caller that the values above were
            // validated and written.
            DialogResult = true;
            Close();
        }

        /// <summary>Creates a small color-swatch + label for the dialog legend.</summary>
        private static StackPanel CreateLegendItem(Brush brush, string label)
        {
            Logger.LogDebug($"{nameof(VillageGridPickerDialog)}.{nameof(CreateLegendItem)}");
            // The right margin spaces consecutive items along the horizontal legend row.
            var item = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 0, 15, 0) };
            // 16-pixel square swatch outlined in the same dark gray used for deselected quadrant
            // buttons.
            item.Children.Add(new Border
            {
                Width = 16, Height = 16,
                Background = brush,
                BorderBrush = Brushes.DarkGray, BorderThickness = new Thickness(1),
                Margin = new Thickness(0, 0, 4, 0),
                VerticalAlignment = VerticalAlignment.Center,
            });
            item.Children.Add(new TextBlock { Text = label, VerticalAlignment = VerticalAlignment.Center });
            return item;
        }
    }
}
