using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using Microsoft.Win32;
using FileDialog = Microsoft.Win32.FileDialog;
using Grid = System.Windows.Controls.Grid;

namespace GarbeRen.Revit.RDO_Converter
{
    /// <summary>
    /// WPF picker for selecting one or more source .rvt files to merge together
    /// before running RDO conversion, in a user-defined order.
    ///
    /// The open-in-memory document (if any) is shown first, followed by the
    /// other already-open documents. Additional files are added via a
    /// file-open dialog, cloud models via the hubs browser.
    /// </summary>
    public class RdoSourcePickerDialog : Window
    {
        private readonly ListBox _listBox;
        private readonly string _activeDocPath;
        /// <summary>
        /// Never null after construction, because a null argument is replaced with an empty list.
        /// </summary>
        private readonly List<string>? _openDocPaths;


        /// <summary>
        /// Only the local file paths, in listbox order. Cloud entries go to SelectedCloudSources,
        /// and the full interleaved order is kept in SelectedSourcesInOrder. All three are filled
        /// only on OK.
        /// </summary>
        public List<string> SelectedSourcePaths { get; }

        /// <summary>
        /// Cloud model entries selected in the dialog, in the order they appear
        /// in the listbox, kept as a separate typed list rather than dumped into
        /// <see cref="SelectedSourcePaths"/> so the model identifiers stay available.
        /// </summary>
        internal List<RdoCloudSourceItem> SelectedCloudSources { get; }

        /// <summary>
        /// Mixed-order list of every added source (file path or cloud model)
        /// in the order the user arranged them in the listbox.
        /// </summary>
        internal List<(string? filePath, RdoCloudSourceItem? cloudSource)> SelectedSourcesInOrder { get; }

        /// <summary>
        /// Initialises the dialog, optionally pre-populating the source list with the
        /// open-in-memory document path followed by any other already-open document paths
        /// (in provided order). Closed files can still be added via the Add File button.
        /// </summary>
        public RdoSourcePickerDialog(string? activeDocPath, List<string>? openDocPaths = null)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.RdoSourcePickerDialog");
            SelectedSourcePaths = new List<string>();
            SelectedCloudSources = new List<RdoCloudSourceItem>();
            SelectedSourcesInOrder = new List<(string? filePath, RdoCloudSourceItem? cloudSource)>();
            _activeDocPath = activeDocPath;
            _openDocPaths = openDocPaths ?? new List<string>();

            Title = "GarbeRen - Select Source Files";
            Width = 600.0;
            Height = 360.0;
            MinHeight = 260.0;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.CanResize;

            Grid root = new Grid();
            ((FrameworkElement)root).Margin = new Thickness(12.0);
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });
            root.RowDefinitions.Add(new RowDefinition{ Height = new GridLength(1.0, GridUnitType.Star) });
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });

            TextBlock label = new TextBlock();
            label.Text = "Source .rvt files to convert (in order):";
            label.FontWeight = FontWeights.SemiBold;
            ((FrameworkElement)label).Margin = new Thickness(0.0, 0.0, 0.0, 6.0);
            Grid.SetRow((UIElement)label, 0);
            ((Panel)root).Children.Add((UIElement)label);

            _listBox = new ListBox();
            _listBox.SelectionMode = SelectionMode.Single;
            ((FrameworkElement)_listBox).Margin = new Thickness(0.0, 0.0, 0.0, 6.0);
            ScrollViewer.SetHorizontalScrollBarVisibility((DependencyObject)_listBox, ScrollBarVisibility.Auto);
            Grid.SetRow((UIElement)_listBox, 1);
            ((Panel)root).Children.Add((UIElement)_listBox);

            // Seed the open-in-memory document first (shown at top)
            if (((!string.IsNullOrEmpty(activeDocPath)) && File.Exists(activeDocPath)))
            {
                ((ItemCollection)_listBox.Items).Add((object)new ListBoxItem
                {
                    Content = (object)(Path.GetFileName(activeDocPath) + "  (current)"),
                    Tag = (object)activeDocPath,
                    ToolTip = (object)activeDocPath
                });
            }
            // Seed all other already-open documents
            foreach (string openPath in _openDocPaths)
            {
                ((ItemCollection)_listBox.Items).Add((object)new ListBoxItem
                {
                    Content = (object)(Path.GetFileName(openPath) + "  (open)"),
                    Tag = (object)openPath,
                    ToolTip = (object)openPath
                });
            }

            StackPanel actionsRow = new StackPanel();
            actionsRow.Orientation = Orientation.Horizontal;
            ((FrameworkElement)actionsRow).Margin = new Thickness(0.0, 0.0, 0.0, 10.0);
            Grid.SetRow((UIElement)actionsRow, 2);
            Button addBtn = new Button();
            ((ContentControl)addBtn).Content = (object)"Add File…";
            ((FrameworkElement)addBtn).Width = 90.0;
            ((FrameworkElement)addBtn).Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            ((ButtonBase)addBtn).Click += new RoutedEventHandler(AddFile_Click);
            ((Panel)actionsRow).Children.Add((UIElement)addBtn);
            Button addCloudBtn = new Button();
            ((ContentControl)addCloudBtn).Content = (object)"Add Cloud Model…";
            ((FrameworkElement)addCloudBtn).Width = 130.0;
            ((FrameworkElement)addCloudBtn).Margin = new Thickness(0.0, 0.0, 6.0, 0.0);
            ((UIElement)addCloudBtn).IsEnabled = (AutoDesk_Platform_Services.TokenHandler.CurrentToken != null);

            ((ButtonBase)addCloudBtn).Click += new RoutedEventHandler(AddCloudModel_Click);
            ((Panel)actionsRow).Children.Add((UIElement)addCloudBtn);

            Button removeBtn = new Button();
            ((ContentControl)removeBtn).Content = (object)"Remove";
            ((FrameworkElement)removeBtn).Width = 80.0;
            ((FrameworkElement)removeBtn).Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            ((ButtonBase)removeBtn).Click += new RoutedEventHandler(Remove_Click);
            ((Panel)actionsRow).Children.Add((UIElement)removeBtn);
            Button upBtn = new Button();
            ((ContentControl)upBtn).Content = (object)"Move Up";
            ((FrameworkElement)upBtn).Width = 80.0;
            ((FrameworkElement)upBtn).Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            ((ButtonBase)upBtn).Click += new RoutedEventHandler(MoveUp_Click);
            ((Panel)actionsRow).Children.Add((UIElement)upBtn);
            Button downBtn = new Button();
            ((ContentControl)downBtn).Content = (object)"Move Down";
            ((FrameworkElement)downBtn).Width = 90.0;

            ((ButtonBase)downBtn).Click += new RoutedEventHandler(MoveDown_Click);
            ((Panel)actionsRow).Children.Add((UIElement)downBtn);
            ((Panel)root).Children.Add((UIElement)actionsRow);

            StackPanel okRow = new StackPanel();
            okRow.Orientation = Orientation.Horizontal;
            ((FrameworkElement)okRow).HorizontalAlignment = HorizontalAlignment.Right;
            Grid.SetRow((UIElement)okRow, 3);
            Button okBtn = new Button();
            ((ContentControl)okBtn).Content = (object)"OK";
            ((FrameworkElement)okBtn).Width = 80.0;
            ((FrameworkElement)okBtn).Margin = new Thickness(0.0, 0.0, 8.0, 0.0);
            // IsDefault makes Enter trigger OK, and IsCancel makes Escape trigger Cancel.
            okBtn.IsDefault = true;

            ((ButtonBase)okBtn).Click += new RoutedEventHandler(Ok_Click);
            ((Panel)okRow).Children.Add((UIElement)okBtn);
            Button cancelBtn = new Button();
            ((ContentControl)cancelBtn).Content = (object)"Cancel";
            ((FrameworkElement)cancelBtn).Width = 80.0;
            cancelBtn.IsCancel = true;

            ((ButtonBase)cancelBtn).Click += new RoutedEventHandler((object s, RoutedEventArgs args) =>
            {
                DialogResult = new bool?(false);
                Close();
            });
            ((Panel)okRow).Children.Add((UIElement)cancelBtn);
            ((Panel)root).Children.Add((UIElement)okRow);

            ((ContentControl)this).Content = (object)root;
        }
        private void AddFile_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.AddFile_Click");
            OpenFileDialog openDlg = new OpenFileDialog();
            ((FileDialog)openDlg).Title = "Select Source Revit File";
            ((FileDialog)openDlg).Filter = "Revit Files (*.rvt)|*.rvt";
            ((FileDialog)openDlg).CheckFileExists = true;
            openDlg.Multiselect = true;

            bool? result = ((CommonDialog)openDlg).ShowDialog();
            // Only an explicit false stops here. A null result falls through to an empty FileNames
            // array, and the loop then does nothing.
            if (result == false)
                return;
            string[] fileNames = ((FileDialog)openDlg).FileNames;
            for (int i = 0; i < fileNames.Length; i++)
            {
                string newPath = fileNames[i];
                // The duplicate check is a case-insensitive match on the full path, against both
                // seeded and previously added files.
                if (this.IsAlreadyAdded(newPath))
                    continue;
                ListBoxItem item = new ListBoxItem();
                ((ContentControl)item).Content = (object)Path.GetFileName(newPath);
                ((FrameworkElement)item).Tag = (object)newPath;
                ((FrameworkElement)item).ToolTip = (object)newPath;
                ((ItemCollection)_listBox.Items).Add((object)item);
            }
        }

        private void AddCloudModel_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.AddCloudModel_Click");
            if (AutoDesk_Platform_Services.TokenHandler.CurrentToken == null)
            {
                MessageBox.Show("You must be signed in to ACC to pick a cloud model.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            ViewModels.HubsBrowserViewModel vm = new ViewModels.HubsBrowserViewModel(isShowItem: true);
            vm.FilterItemType = AutoDesk_Platform_Services.Models.APSFileType.Revit_CloudModel;
            Views.HubsBrowser browser = new Views.HubsBrowser(vm);

            WindowInteropHelper hbrOwner = new WindowInteropHelper((Window)browser);
            // Setting the owner through the native handle keeps the browser modal over and in
            // front of this dialog.
            hbrOwner.Owner = new WindowInteropHelper((Window)this).Handle;

            bool? result = browser.ShowDialog();
            if (result == false || vm.SelItem == null)
                return;
            // Items of any type other than a Revit cloud model are ignored silently.
            AutoDesk_Platform_Services.Models.APSRevitCloudModel cloudModel = vm.SelItem as AutoDesk_Platform_Services.Models.APSRevitCloudModel;
            if (cloudModel == null)
                return;
            RdoCloudSourceItem srcData = new RdoCloudSourceItem { DisplayName = cloudModel.NameWithoutExtension, ProjectGuid = cloudModel.ProjectGuid, ModelGuid = cloudModel.ModelGuid, ProjectId = cloudModel.ProjectId, FolderId = cloudModel.FolderId };

            foreach (object obj in (ItemCollection)_listBox.Items)
            {
                ListBoxItem item = (ListBoxItem)obj;
                RdoCloudSourceItem srctag = item.Tag as RdoCloudSourceItem;
                // Cloud duplicates are detected by model GUID, case-insensitive. Adding a model
                // already in the list does nothing.
                if (srctag != null && string.Equals(srctag.ModelGuid, srcData.ModelGuid, StringComparison.OrdinalIgnoreCase))
                    return;
            }
            ListBoxItem newItem = new ListBoxItem();
            ((ContentControl)newItem).Content = (object)(cloudModel.NameWithoutExtension + "  [ACC]");
            ((FrameworkElement)newItem).Tag = (object)srcData;
            ((FrameworkElement)newItem).ToolTip = (object)("ACC cloud model - Project: " + cloudModel.ProjectId);

            ((ItemCollection)_listBox.Items).Add((object)newItem);
        }

        private bool IsAlreadyAdded(string path)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.IsAlreadyAdded");
            foreach (object item in (ItemCollection)_listBox.Items)
            {
                // Cloud entries have non-string tags, which become null here and so never match a
                // file path.
                object tag = ((ListBoxItem)item).Tag as string;
                if (string.Equals((string)tag, path, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        private void Remove_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.Remove_Click");
            ListBoxItem selected = ((Selector)_listBox).SelectedItem as ListBoxItem;
            if (selected == null)
                return;
            ((ItemCollection)_listBox.Items).Remove((object)selected);
        }

        private void MoveUp_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.MoveUp_Click");
            int idx = ((Selector)_listBox).SelectedIndex;
            // Covers both no selection (-1) and the first item, which cannot move higher.
            if (idx <= 0)
                return;
            object item = _listBox.Items[idx];
            ((ItemCollection)_listBox.Items).RemoveAt(idx);
            ((ItemCollection)_listBox.Items).Insert(checked(idx - 1), item);
            ((Selector)_listBox).SelectedIndex = checked(idx - 1);
        }

        private void MoveDown_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.MoveDown_Click");
            int idx = ((Selector)_listBox).SelectedIndex;
            // Covers no selection and the last item, which cannot move lower.
            if ((idx < 0) || (idx >= checked(((ItemCollection)_listBox.Items).Count - 1)))
                return;
            object item = _listBox.Items[idx];
            ((ItemCollection)_listBox.Items).RemoveAt(idx);
            ((ItemCollection)_listBox.Items).Insert(checked(idx + 1), item);
            ((Selector)_listBox).SelectedIndex = checked(idx + 1);
        }

        private void Ok_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.Ok_Click");
            // All three result lists are rebuilt from scratch on each OK, so an earlier click that
            // failed validation leaves no stale entries.
            SelectedSourcePaths.Clear();
            SelectedCloudSources.Clear();
            SelectedSourcesInOrder.Clear();
            foreach (object item in (ItemCollection)_listBox.Items)
            {
                ListBoxItem listBoxItem = (ListBoxItem)item;
                string path = listBoxItem.Tag as string;
                // String tags are file paths and RdoCloudSourceItem tags are cloud models. Tags of
                // any other kind, or an empty path, are skipped.
                if (!string.IsNullOrEmpty(path))
                {
                    SelectedSourcePaths.Add(path);
                    SelectedSourcesInOrder.Add((path, null));
                    continue;
                }
                RdoCloudSourceItem srcdata = listBoxItem.Tag as RdoCloudSourceItem;
                if (srcdata != null)
                {
                    SelectedCloudSources.Add(srcdata);
                    SelectedSourcesInOrder.Add((null, srcdata));
                }
            }
            // At least one source of either kind is required. Otherwise the dialog stays open and
            // DialogResult is left unset.
            if (SelectedSourcePaths.Count == 0 && SelectedCloudSources.Count == 0)
            {
                MessageBox.Show("Please add at least one source file.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            DialogResult = new bool?(true);
            Close();
        }
    }
}
