using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Grid = System.Windows.Controls.Grid;
using HorizontalAlignment = System.Windows.HorizontalAlignment;
using Orientation = System.Windows.Controls.Orientation;
using ComboBox = System.Windows.Controls.ComboBox;

namespace GarbeRen.Revit.RDO_Converter;

/// <summary>
/// Minimal modal WPF dialog that asks the user to pick exactly two ReferencePlanes
/// from the open Revit document. Looks up plane directions dynamically from the
/// document - nothing is hard-coded.
///
/// The user picks one N/S plane and one E/W plane.
/// </summary>
public class RdoPlanePickerDialog : Window
{
  // -------------------------------------------------------------------------
  // Fields
  // -------------------------------------------------------------------------

  /// <summary>Parameter holding the id of the element a reference plane is attached to.</summary>
  private const BuiltInParameter HostPlaneParameter = (BuiltInParameter)(-1133603);

  private readonly ComboBox        _combo1, _combo2;
  private readonly List<ReferencePlane> _planes;

  /// <summary>First plane selected by the user (N/S or E/W). Only valid after DialogResult = true.</summary>
  private ReferencePlane _Plane1;
  public ReferencePlane Plane1 => _Plane1;

  /// <summary>Second plane selected by the user (perpendicular to Plane1). Only valid after DialogResult = true.</summary>
  private ReferencePlane _Plane2;
  public ReferencePlane Plane2 => _Plane2;

  // -------------------------------------------------------------------------
  // Constructor
  // -------------------------------------------------------------------------

  public RdoPlanePickerDialog(Document doc, string srcFileName)
  {
    Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(RdoPlanePickerDialog)}");

    // Collect valid reference planes
    _planes = new List<ReferencePlane>();
    foreach (ReferencePlane rp in new FilteredElementCollector(doc)
                 .OfClass(typeof(ReferencePlane)).Cast<ReferencePlane>())
    {
      // Elements the collector returns can already be deleted or invalid by this point, so they
      // are skipped before any parameter or geometry read.
      if (rp is null || !rp.IsValidObject) continue;

      // Skip planes that are attached to another element
      Parameter hostParam = rp.get_Parameter(HostPlaneParameter);
      // A plane that lacks the host parameter, or whose value is the invalid id, counts as
      // free-standing and is kept.
      if (hostParam is not null)
      {
        ElementId hostId = hostParam.AsElementId();
        if (hostId is not null && hostId != ElementId.InvalidElementId) continue;
      }

      _planes.Add(rp);
    }

    // Sort alphabetically for predictable combobox order
    _planes.Sort(static (a, b) =>
      string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));

    // --- Window chrome ---
    Title                 = "GarbeRen - Select To Reference Planes";
    Width                 = 460;
    // The height follows the row contents. MinHeight keeps the window from collapsing when the
    // plane list is empty.
    SizeToContent         = SizeToContent.Height;
    MinHeight             = 180;
    WindowStartupLocation = WindowStartupLocation.CenterScreen;
    ResizeMode            = ResizeMode.NoResize;

    Grid rootGrid = new Grid { Margin = new Thickness(14) };
    // There are seven auto-height rows, 0 to 6, one for each element placed below.
    for (int i = 0; i <= 6; i++)
      rootGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

    // Row 0: heading
    TextBlock txtHeader = new TextBlock
    {
      Text       = "Select the two perpendicular To planes for:",
      FontWeight = FontWeights.SemiBold,
      Margin     = new Thickness(0, 0, 0, 2)
    };
    Grid.SetRow(txtHeader, 0);
    rootGrid.Children.Add(txtHeader);

    // Row 1: source file name
    TextBlock txtFile = new TextBlock
    {
      Text       = srcFileName,
      Foreground = Brushes.Gray,
      Margin     = new Thickness(0, 0, 0, 10)
    };
    Grid.SetRow(txtFile, 1);
    rootGrid.Children.Add(txtFile);

    // Row 2: N/S plane label
    TextBlock txtNS = new TextBlock
    {
      Text   = "North/South plane (X-normal):",
      Margin = new Thickness(0, 0, 0, 3)
    };
    Grid.SetRow(txtNS, 2);
    rootGrid.Children.Add(txtNS);

    // Row 3: N/S combobox
    _combo1                   = new ComboBox();
    _combo1.Margin            = new Thickness(0, 0, 0, 10);
    _combo1.IsEditable        = false;
    Grid.SetRow(_combo1, 3);
    rootGrid.Children.Add(_combo1);

    // Row 4: E/W plane label
    TextBlock txtEW = new TextBlock
    {
      Text   = "East/West plane (Y-normal):",
      Margin = new Thickness(0, 0, 0, 3)
    };
    Grid.SetRow(txtEW, 4);
    rootGrid.Children.Add(txtEW);

    // Row 5: E/W combobox
    _combo2            = new ComboBox();
    _combo2.Margin     = new Thickness(0, 0, 0, 14);
    _combo2.IsEditable = false;
    Grid.SetRow(_combo2, 5);
    rootGrid.Children.Add(_combo2);

    // Populate both combos (same list - user decides which is N/S and which is E/W)
    foreach (ReferencePlane rp in _planes)
    {
      string label = BuildLabel(rp);
      // Each combo gets its own ComboBoxItem instance. One WPF element cannot be the child of two
      // item lists.
      _combo1.Items.Add(new ComboBoxItem { Content = label, Tag = rp });
      _combo2.Items.Add(new ComboBoxItem { Content = label, Tag = rp });
    }

    // Pre-select: pick plane with largest |X| as N/S candidate, largest |Y| as E/W candidate
    PreSelect();

    // Row 6: OK / Cancel buttons
    StackPanel btnPanel = new StackPanel
    {
      Orientation         = Orientation.Horizontal,
      HorizontalAlignment = HorizontalAlignment.Right,
      Margin              = new Thickness(0, 10, 0, 0)
    };
    Grid.SetRow(btnPanel, 6);

    Button btnOk = new Button { Content = "OK", Width = 80, Margin = new Thickness(0, 0, 8, 0) };
    // IsDefault lets Enter run the same validation as clicking OK.
    btnOk.IsDefault = true;
    btnOk.Click += Ok_Click;
    btnPanel.Children.Add(btnOk);

    Button btnCancel = new Button { Content = "Cancel", Width = 80 };
    // IsCancel closes on Escape. Setting DialogResult also requires the window to have been opened
    // with ShowDialog.
    btnCancel.IsCancel = true;
    btnCancel.Click += Cancel_Click;
    btnPanel.Children.Add(btnCancel);

    rootGrid.Children.Add(btnPanel);
    Content = rootGrid;
  }

  // -------------------------------------------------------------------------
  // Helper: pre-select the most likely candidates for N/S and E/W planes
  // -------------------------------------------------------------------------

  private void PreSelect()
  {
    Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(PreSelect)}");
    int bestXIdx = -1, bestYIdx = -1;
    double bestX = -1, bestY = -1;

    int upper = _planes.Count - 1;
    // The loop runs zero times when no planes were collected. Both best indices then stay -1, and
    // neither combo gets a selection.
    for (int i = 0; i <= upper; i = checked(i + 1))
    {
      try
      {
        XYZ normal = _planes[i].GetPlane().Normal;
        double absX = Math.Abs(normal.X);
        double absY = Math.Abs(normal.Y);

        // The comparison is strict, so on a tie the first plane in sorted order wins. A single
        // plane can be the best for both X and Y, for example a diagonal normal (0.707,0.707,0),
        // and Ok_Click then rejects that pair as the same plane.
        if (absX > bestX) { bestX = absX; bestXIdx = i; }
        if (absY > bestY) { bestY = absY; bestYIdx = i; }
      }
      catch (Exception ex)
      {
        Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.PreSelect: could not read normal for plane index {i} - {ex.Message}");
      }
    }

    // Combo items were added in the same order as _planes, so an index into _planes is also an
    // index into each combo.
    if (bestXIdx >= 0) _combo1.SelectedIndex = bestXIdx;
    if (bestYIdx >= 0) _combo2.SelectedIndex = bestYIdx;
  }

  // -------------------------------------------------------------------------
  // Event handlers
  // -------------------------------------------------------------------------

  private void Ok_Click(object sender, RoutedEventArgs e)
  {
    Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(Ok_Click)}");
    ComboBoxItem item1 = (_combo1.SelectedItem as ComboBoxItem);
    ComboBoxItem item2 = (_combo2.SelectedItem as ComboBoxItem);

    if (item1 is null || item2 is null)
    {
      System.Windows.MessageBox.Show(
        "Please select both reference planes.",
        "GarbeRen - RDO Converter",
        MessageBoxButton.OK,
        MessageBoxImage.Warning);
      return;
    }

    ReferencePlane rp1 = (item1.Tag as ReferencePlane);
    ReferencePlane rp2 = (item2.Tag as ReferencePlane);

    if (rp1 is null || rp2 is null)
    {
      System.Windows.MessageBox.Show(
        "Could not resolve the selected planes. Please try again.",
        "GarbeRen - RDO Converter",
        MessageBoxButton.OK,
        MessageBoxImage.Warning);
      return;
    }

    // Comparing by element id, not by reference, catches the same plane even when it arrives
    // through two separate wrapper objects.
    if (rp1.Id == rp2.Id)
    {
      System.Windows.MessageBox.Show(
        "Please select two different reference planes.",
        "GarbeRen - RDO Converter",
        MessageBoxButton.OK,
        MessageBoxImage.Warning);
      return;
    }

    // Verify the two chosen planes are actually perpendicular (dot product of
    // their normals should be close to zero). If they aren't, stop here.
    try
    {
      XYZ n1 = rp1.GetPlane().Normal;
      XYZ n2 = rp2.GetPlane().Normal;
      double dot = Math.Abs(n1.DotProduct(n2));
      // The dot product of two unit normals is the cosine of the angle between them. A limit of
      // 0.1 accepts angles of about 84.3 to 95.7 degrees. For example, normals (1,0,0) and
      // (0.995,0.0998,0) give about 0.995 and are rejected.
      if (dot > 0.1)
      {
        System.Windows.MessageBox.Show(
          "The two planes must be perpendicular (one N/S, one E/W). Please re-select.",
          "GarbeRen - RDO Converter",
          MessageBoxButton.OK,
          MessageBoxImage.Warning);
        return;
      }
    }
    catch (Exception ex)
    {
      // If the normals cannot be read, the check is skipped and the selection is still accepted,
      // so the caller can receive a pair that has not been checked.
      Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.{nameof(Ok_Click)}: perpendicularity check failed - {ex.Message}");
    }

    // Plane1 and Plane2 are set only on this path, so they stay null after a cancel or after any
    // rejected OK.
    _Plane1 = rp1;
    _Plane2 = rp2;
    DialogResult = true;
    Close();
  }

  private void Cancel_Click(object sender, RoutedEventArgs e)
  {
    Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(Cancel_Click)}");
    DialogResult = false;
    Close();
  }

  // -------------------------------------------------------------------------
  // Helpers
  // -------------------------------------------------------------------------

  /// <summary>
  /// Builds a human-readable label for a ReferencePlane.
  /// Format: "PLANE-NAME  [X-normal]" or "PLANE-NAME  [Y-normal]"
  /// </summary>
  private static string BuildLabel(ReferencePlane rp)
  {
    Logger.LogDebug($"{nameof(RdoPlanePickerDialog)}.{nameof(BuildLabel)}");
    // Unnamed planes are shown by their element id so that their combo entries are not blank.
    string name = string.IsNullOrWhiteSpace(rp.Name)
      ? $"(id {rp.Id.Value})"
      : rp.Name;

    try
    {
      XYZ normal = rp.GetPlane().Normal;
      // Only X and Y are compared, and Z is ignored. A tie, or a plane that is mostly horizontal,
      // is labelled Y-normal.
      string dir = Math.Abs(normal.X) > Math.Abs(normal.Y) ? "X-normal" : "Y-normal";
      return $"{name}  [{dir}]";
    }
    catch (Exception ex)
    {
      Logger.LogInfo($"{nameof(RdoPlanePickerDialog)}.{nameof(BuildLabel)}: could not read normal for '{name}' - {ex.Message}");
      // If the normal cannot be read, the label falls back to the bare name so the plane can still
      // be picked.
      return name;
    }
  }
}
