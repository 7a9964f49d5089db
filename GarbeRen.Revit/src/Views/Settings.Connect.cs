/*
 * Loads the window's markup at most once; during that load, WPF's loader calls the two Connect
 * methods once per connection id. Those calls store named controls in fields and attach click,
 * double-click, text-input and check-state handlers. The check boxes for ids 19, 21 and 22 call
 * their rebuild methods on both Checked and Unchecked, so the exclusion lists are redone each time
 * one flips.
 */
using System;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

namespace GarbeRen.Revit.Views;

/// <summary>
/// Loads Settings.xaml and connects its named elements and events. The named fields are declared in
/// Settings.xaml.cs, so the .g.cs the markup compiler writes is left out of the build and this file
/// stands in for the rest of it. Connection ids follow Settings.xaml in document order.
/// </summary>
public partial class Settings
{
    /// <summary>
    /// The _contentLoaded flag turns any repeat call into a no-op. The relative URI must match the
    /// assembly name and the markup's path, or LoadComponent cannot find the resource.
    /// </summary>
    public void InitializeComponent()
    {
        if (_contentLoaded)
        {
            return;
        }
        _contentLoaded = true;
        Uri resourceLocater = new Uri("/GarbeRen.Revit;component/views/settings.xaml", UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocater);
    }

    /// <summary>
    /// Each cast assumes the element type at that position in Settings.xaml. Reordering or retyping
    /// elements there without renumbering these cases wires the wrong control or throws
    /// InvalidCastException.
    /// </summary>
    void IComponentConnector.Connect(int connectionId, object target)
    {
        // Every listed case returns, so only an id with no case falls through to the final
        // assignment.
        switch (connectionId)
        {
            case 1:
                ((Settings)target).Closed += Window_Closed;
                return;
            case 2:
                ((Button)target).Click += Ok_Click;
                return;
            case 3:
                ((Button)target).Click += Cancel_Click;
                return;
            case 4:
                tabs = (TabControl)target;
                return;
            case 5:
                ((Button)target).Click += DispatchQueue_Click;
                return;
            case 6:
                ((Button)target).Click += DefaultJobLocation_Click;
                return;
            case 7:
                cbUseXray = (CheckBox)target;
                return;
            case 8:
                ((Button)target).Click += XrayDatabase_Click;
                return;
            case 9:
            // Ids 9 and 10 share one filter, which blocks non-digit keystrokes while the extents
            // document uses imperial units.
            case 10:
                ((System.Windows.Controls.TextBox)target).PreviewTextInput += TextBox_PreviewTextInput;
                return;
            case 11:
                dgExport3DViews = (DataGrid)target;
                return;
            case 12:
                dgProjectFiles = (DataGrid)target;
                dgProjectFiles.MouseDoubleClick += ProjectFiles_MouseDoubleClick;
                return;
            case 13:
                dgSolveRoutines = (DataGrid)target;
                dgSolveRoutines.MouseDoubleClick += SolveRoutines_MouseDoubleClick;
                return;
            case 14:
                tvProjectDetails = (TreeView)target;
                return;
            case 15:
                ((System.Windows.Controls.MenuItem)target).Click += CheckAllProjectDetails_Click;
                return;
            case 16:
                ((System.Windows.Controls.MenuItem)target).Click += UncheckAllProjectDetails_Click;
                return;
            case 17:
                dgLotJobSheetSets = (DataGrid)target;
                return;
            case 19:
                cbSolveBackupRVTFile = (CheckBox)target;
                // One method handles both states, because it reads the bound setting rather than
                // the check box to choose between adding and stripping backups.
                cbSolveBackupRVTFile.Checked += (s, e) => CheckLotBackupRVTFileChecked();
                cbSolveBackupRVTFile.Unchecked += (s, e) => CheckLotBackupRVTFileChecked();
                return;
            case 20:
                lbLotExcludeFilesAndFolders = (ListBox)target;
                return;
            case 21:
                cbPostSolveAll = (CheckBox)target;
                // Flipping select-all either way re-syncs the lot list and, when select-all is on,
                // regenerates the post-solve list.
                cbPostSolveAll.Checked += (s, e) => CheckSelectedPostLotJobChecked();
                cbPostSolveAll.Unchecked += (s, e) => CheckSelectedPostLotJobChecked();
                return;
            case 22:
                cbPostSolveBackupRVTFile = (CheckBox)target;
                cbPostSolveBackupRVTFile.Checked += (s, e) => CheckPostLotBackupRVTFileChecked();
                cbPostSolveBackupRVTFile.Unchecked += (s, e) => CheckPostLotBackupRVTFileChecked();
                return;
            case 23:
                cbPostBackupSolveProjFile = (CheckBox)target;
                return;
            case 24:
                cbPostSolvedXMLFile = (CheckBox)target;
                return;
            case 25:
                lbPostLotExcludeFilesAndFolders = (ListBox)target;
                return;
            case 26:
                cbVersionLimit = (CheckBox)target;
                return;
            case 27:
                cboQcViewSheetSet = (System.Windows.Controls.ComboBox)target;
                return;
            case 28:
                cboQcExportPDFSettings = (System.Windows.Controls.ComboBox)target;
                return;
        }
        // Reached only for ids this switch does not handle.
        _contentLoaded = true;
    }

    /// <summary>
    /// WPF calls this for style connections, not for elements, and any id other than 18 is ignored.
    /// </summary>
    void IStyleConnector.Connect(int connectionId, object target)
    {
        // 18: the sheet-set row style; a double-click opens the row's sheet set.
        if (connectionId == 18)
        {
            ((Style)target).Setters.Add(new EventSetter(Control.MouseDoubleClickEvent, new MouseButtonEventHandler(dgLotJobSheetSets_MouseDoubleClick)));
        }
    }
}
