/*
 * A code-built WPF modal window that collects every reference plane in a Revit document and asks
 * the user to pick two perpendicular ones. Planes that are invalid, or whose DELETED_ELEMENT
 * parameter holds a valid id, are dropped. The remaining planes are sorted by name and shown in
 * two combo boxes. PreSelect picks defaults from the plane normals. Ok_Click checks the picks
 * before storing them in Plane1 and Plane2 and setting DialogResult to true. Callers should read
 * Plane1 and Plane2 only after ShowDialog returns true; otherwise both stay null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Autodesk.Revit.DB;
using System.Windows.Controls;
using static GarbeRen.Common.Constants.UiHelpers;
using Grid = System.Windows.Controls.Grid;

namespace GarbeRen.Revit.RDO_Converter
{
    // ---------------------------------------------------------------------
    // Plane-picker dialog.  
    // Lets the user choose two perpendicular reference planes.
    // ---------------------------------------------------------------------
    public class RdoPlanePickerDialog : Window
    {
        private readonly ComboBox _combo1;
        private readonly ComboBox _combo2;
        /// <summary>
        /// Both combo boxes are filled in this list's order, so an index into _planes is also an
        /// item index in each combo; PreSelect relies on that.
        /// </summary>
        private readonly List<ReferencePlane> _planes;

        /// <summary>
        /// Assigned only in Ok_Click, after every check has passed.
        /// </summary>
        private ReferencePlane _Plane1;
        private ReferencePlane _Plane2;
        public ReferencePlane Plane1 => _Plane1;
        public ReferencePlane Plane2 => _Plane2;

        public RdoPlanePickerDialog(Document doc, string srcFileName)
        {
            Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(RdoPlanePickerDialog)}");

            _planes = new List<ReferencePlane>();
            foreach (var rp in new FilteredElementCollector(doc).OfClass(typeof(ReferencePlane)).Cast<ReferencePlane>())
            {
                if (rp is null || !rp.IsValidObject) continue;
                var prop = rp.get_Parameter(BuiltInParameter.DELETED_ELEMENT);
                if (prop != null)
                {
                    var val = prop.AsElementId();
                    // Reference planes are never really deleted, though sometimes when they are left in existing files this parameter has a value
                    if (val != null && val != ElementId.InvalidElementId) continue;
                }
                _planes.Add(rp);
            }
            // The sort must happen before the combos are filled and before PreSelect runs, because
            // both use positions in this list. Example: "ref b" and "Ref A" end up as "Ref A",
            // "ref b".
            _planes.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));


            Title = $"GarbeRen - Select To Reference Planes";
            Width = 460;
            SizeToContent = SizeToContent.Height;
            MinHeight = 180;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.NoResize;

            var root = new Grid { Margin = new Thickness(14) };
            // Seven auto-height rows, 0 to 6: heading, file name, the north/south label and combo,
            // the east/west label and combo, and the buttons.
            for (int i = 0; i <= 6; i++)
                root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            var heading = new TextBlock { Text = $"Select the two perpendicular To planes for:", FontWeight = FontWeights.SemiBold, Margin = new Thickness(0, 0, 0, 2) };
            Grid.SetRow(heading, 0);
            
            root.Children.Add(heading);

            var sub = new TextBlock
            {
                Text = srcFileName,
                Foreground = Brushes.Gray,
                Margin = new Thickness(0, 0, 0, 10)
            };
            Grid.SetRow(sub, 1);
            root.Children.Add(sub);

            var lblNS = new TextBlock { Text = "North/South plane (X-normal):", Margin = new Thickness(0, 0, 0, 3) };
            Grid.SetRow(lblNS, 2);
            root.Children.Add(lblNS);

            _combo1 = new ComboBox { Margin = new Thickness(0, 0, 0, 10), IsEditable = false };
            Grid.SetRow(_combo1, 3);
            root.Children.Add(_combo1);

            var lblEW = new TextBlock { Text = "East/West plane (Y-normal):", Margin = new Thickness(0, 0, 0, 3) };
            Grid.SetRow(lblEW, 4);
            root.Children.Add(lblEW);

            _combo2 = new ComboBox { Margin = new Thickness(0, 0, 0, 14), IsEditable = false };
            Grid.SetRow(_combo2, 5);
            root.Children.Add(_combo2);

            foreach (var rp in _planes)
            {
                // Each ComboBox needs its own ComboBoxItem instances (an item can only have one Parent).
                var labelText = BuildLabel(rp);

                var item1 = new ComboBoxItem
                {
                    Content = labelText,
                    Tag = rp
                };
                _combo1.Items.Add(item1);

                var item2 = new ComboBoxItem
                {
                    Content = labelText,
                    Tag = rp
                };
                _combo2.Items.Add(item2);
            }

            // This must run after both combos are filled, because it sets SelectedIndex by
            // position in _planes.
            PreSelect();

            // ---- OK / Cancel ------------------------------------------
            var buttons = new StackPanel
            {
                Orientation = System.Windows.Controls.Orientation.Horizontal,
                HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
                Margin = new Thickness(0, 10, 0, 0)
            };
            Grid.SetRow(buttons, 6);

            var ok = new Button
            {
                Content = "OK",
                Width = 80,
                Margin = new Thickness(0, 0, 8, 0),
                IsDefault = true
            };
            ok.Click += Ok_Click;
            buttons.Children.Add(ok);

            var cancel = new Button
            {
                Content = "Cancel",
                Width = 80,
                IsCancel = true
            };
            cancel.Click += Cancel_Click;
            buttons.Children.Add(cancel);

            root.Children.Add(buttons);

            Content = root;
        }

        /// <summary>
        /// Pre-selects the plane whose normal has the largest X component (for combo 1)
        /// and the plane whose normal has the largest Y component (for combo 2).
        /// </summary>
        private void PreSelect()
        {
            Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(PreSelect)}");

            // Absolute components are never negative, so starting the maxima at -1 lets the first
            // readable plane win even when its component is 0. The strict comparison keeps the
            // earlier, alphabetically first plane on ties. Example: normals (1,0,0) then (0,1,0)
            // give xIndex 0 and yIndex 1. A single diagonal plane could be chosen for both combos,
            // which Ok_Click then rejects.
            int xIndex = -1, yIndex = -1;
            double xMax = -1, yMax = -1;

            for (int i = 0; i < _planes.Count; i++)
            {
                try
                {
                    XYZ n = _planes[i].GetPlane().Normal;
                    double ax = Math.Abs(n.X);
                    double ay = Math.Abs(n.Y);
                    if (ax > xMax) { xMax = ax; xIndex = i; }
                    if (ay > yMax) { yMax = ay; yIndex = i; }
                }
                catch (Exception ex)
                {
                    // A plane whose normal cannot be read is only skipped for pre-selection; it
                    // stays selectable in both lists.
                    Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.{nameof(PreSelect)}: could not read normal for plane index {i} - {ex.Message}");
                }
            }

            // An index stays -1 only when the list is empty or no normal could be read, and the
            // combo then starts with nothing selected.
            if (xIndex >= 0) _combo1.SelectedIndex = xIndex;
            if (yIndex >= 0) _combo2.SelectedIndex = yIndex;
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(Ok_Click)}");

            var item1 = _combo1.SelectedItem as ComboBoxItem;
            var item2 = _combo2.SelectedItem as ComboBoxItem;
            // Each failed check warns and returns without closing the window, so the user can
            // change the selection and press OK again.
            if (item1 is null || item2 is null)
            {
                MessageBox.Show(
                    "Please select both reference planes.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                return;
            }

            var rp1 = item1.Tag as ReferencePlane;
            var rp2 = item2.Tag as ReferencePlane;
            if (rp1 is null || rp2 is null)
            {
                MessageBox.Show(
                    "Could not resolve the selected planes. Please try again.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                return;
            }

            // refPlane1 and refPlane2 must be two different references planes
            if (rp1.Id == rp2.Id)
            {
                MessageBox.Show(
                    "Please select two different reference planes.",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                return;
            }

            // The two references planes must be perpendicular to one another
            try
            {
                XYZ n1 = rp1.GetPlane().Normal;
                XYZ n2 = rp2.GetPlane().Normal;
                // Revit plane normals are unit vectors, so the dot product is the cosine of the
                // angle between them. A limit of 0.1 accepts angles of roughly 84.3 to 95.7
                // degrees. Example: (1,0,0) and (0,1,0) give 0 and pass, while (1,0,0) and
                // (0.9,0.436,0) give 0.9 and fail.
                if (Math.Abs(n1.DotProduct(n2)) > 0.1)
                {
                    MessageBox.Show(
                        "The two planes must be perpendicular (one N/S, one E/W). Please re-select.",
                        "GarbeRen - RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    return;
                }
            }
            catch (Exception ex)
            {
                // If a normal cannot be read, the perpendicularity check is skipped and the
                // selection is still accepted below.
                Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.{nameof(Ok_Click)}: perpendicularity check failed - {ex.Message}");
            }

            _Plane1 = rp1;
            _Plane2 = rp2;
            // ShowDialog returns this value, and the caller uses it to tell a confirmed choice
            // from a cancelled one.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(Cancel_Click)}");

            // Plane1 and Plane2 stay null on this path.
            DialogResult = false;
            Close();
        }

        private static string BuildLabel(ReferencePlane rp)
        {
            Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(BuildLabel)}");

            // Planes with a blank name are labelled by their element id instead, for example "(id
            // 12345)".
            string label = string.IsNullOrWhiteSpace(rp.Name)
                ? $"(id {rp.Id.Value})"
                : rp.Name;

            // Append a short dominant-axis hint if we can read the normal, so the
            // user can tell a N/S plane from an E/W plane at a glance.
            try
            {
                XYZ n = rp.GetPlane().Normal;
                // Only X and Y are compared, so ties and Z-dominant normals get the "Y-normal"
                // tag. Example: (0,0,1) gives 0 > 0, which is false, so it is tagged "Y-normal";
                // (0.8,0.6,0) is tagged "X-normal".
                string axis = Math.Abs(n.X) > Math.Abs(n.Y) ? "X-normal" : "Y-normal";
                return $"{label}  [{axis}]";
            }
            catch (Exception ex)
            {
                Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.{nameof(BuildLabel)}: could not read normal for '{label}' - {ex.Message}");
                // Without a readable normal the label has no axis hint, but the plane is still
                // listed.
                return label;
            }
        }
    }
}
