/*
 * Hosts a data grid of option sets whose columns are built in code while the grid auto-generates
 * them. Cell edits, checkbox events and the grid selection are handed to a BulkOptionSetViewModel,
 * which the constructor creates from the spec file path, the option sets to edit, the initial code
 * generation mode and this window. The AutoGeneratingColumn handler keeps only the code, name,
 * description, material and option-base properties. It replaces the option-base property with one
 * checkbox column for each option selection in the view model's groups. FirstTimeOpen stays true
 * from construction until the grid first raises Loaded.
 */
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using Control = System.Windows.Controls.Control;
using MessageBox = System.Windows.MessageBox;
using Window = System.Windows.Window;
using GarbeRen.Common.Utilities;
using ToggleButton = System.Windows.Controls.Primitives.ToggleButton;

namespace GarbeRen.Revit.Views;

public partial class BulkOptionSet : Window
{
    /// <summary>
    /// Set to true in the constructor and cleared by the grid's first Loaded event.
    /// </summary>
    public bool FirstTimeOpen;

    public BulkOptionSet(string lSpecFile, ObservableCollection<OptSet> editOptSets,
        EnumAutoGenerateCode initAutoGenerateCode = EnumAutoGenerateCode.Abbreviation)
    {
        FirstTimeOpen = true;
        InitializeComponent();
        // The Loaded handler is attached after InitializeComponent, so the grid exists, and before
        // DataContext is set.
        DataGridOptSet.Loaded += DataGridOptSet_Loaded;
        var viewModel = new BulkOptionSetViewModel(lSpecFile, this, editOptSets, initAutoGenerateCode);
        DataContext = viewModel;
    }

    /// <summary>
    /// The column is returned as object, so callers assign CellStyle to it by name and cast it back
    /// to DataGridColumn. Edits write back to the row on every keystroke because the binding is
    /// two-way with a PropertyChanged trigger.
    /// </summary>
    public object CreateDataGridTextColumn(string header, string propertyName)
    {
        var textColumn = new DataGridTextColumn();
        textColumn.Header = header;
        var binding = new Binding(propertyName)
        {
            Mode = BindingMode.TwoWay,
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };
        textColumn.Binding = binding;
        return textColumn;
    }

    private void DataGridOptSet_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
    {
        var viewModel = (BulkOptionSetViewModel)DataContext;
        switch (e.Column.Header.ToString())
        {
            case "OptionSetCode":
            {
                // Code cells are disabled and grayed while the row's IsAutoCode is true, so
                // generated codes cannot be typed over.
                var readOnlyCellStyle = GetStyleReadOnly("IsAutoCode");
                var column = CreateDataGridTextColumn("Code", e.PropertyName);
                NewLateBinding.LateSet(column, null, "CellStyle", new object[] { readOnlyCellStyle }, null, null);
                e.Column = (DataGridColumn)RuntimeHelpers.GetObjectValue(column);
                break;
            }
            case "OptionSetName":
            {
                // The same read-only rule as for the code, driven by the row's IsAutoName.
                var readOnlyCellStyle = GetStyleReadOnly("IsAutoName");
                var column = CreateDataGridTextColumn("Name", e.PropertyName);
                NewLateBinding.LateSet(column, null, "CellStyle", new object[] { readOnlyCellStyle }, null, null);
                e.Column = (DataGridColumn)RuntimeHelpers.GetObjectValue(column);
                break;
            }
            case "OptionSetDescription":
            {
                var column = CreateDataGridTextColumn("Description", e.PropertyName);
                // A plain DataGridCell style gives description cells no read-only triggers, so
                // they are always editable.
                NewLateBinding.LateSet(column, null, "CellStyle", new object[] { new Style(typeof(DataGridCell)) },
                    null, null);
                e.Column = (DataGridColumn)RuntimeHelpers.GetObjectValue(column);
                break;
            }
            case "ForMaterials":
            {
                var column = new DataGridTemplateColumn();
                column.Header = "Include For Material Collection";
                // The checkbox is built with a FrameworkElementFactory because a template column
                // needs a DataTemplate visual tree, not a live control.
                var checkCompFactory = new FrameworkElementFactory(typeof(CheckBox));
                checkCompFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
                checkCompFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
                // Both handlers go to the view model unless the EventFromAddRow flag suppresses
                // them.
                checkCompFactory.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(CheckBoxMaterial_Checked));
                checkCompFactory.AddHandler(ToggleButton.UncheckedEvent,
                    new RoutedEventHandler(CheckBoxMaterial_Unchecked));
                var isCheckedBinding = new Binding(e.PropertyName);
                isCheckedBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                isCheckedBinding.Mode = BindingMode.TwoWay;
                checkCompFactory.SetBinding(ToggleButton.IsCheckedProperty, isCheckedBinding);
                var cellTemplate = new DataTemplate();
                cellTemplate.VisualTree = checkCompFactory;
                column.CellTemplate = cellTemplate;
                e.Column = column;
                break;
            }
            case "OptSetBase":
            {
                // The index counts groups, not selections, so all columns of one group share a
                // header colour, and the colour alternates from group to group.
                var i = 0;
                foreach (var optGroup in viewModel.OptGroups)
                {
                    foreach (var optSel in optGroup.OptSels)
                    {
                        var column = new DataGridTemplateColumn();
                        var textBlock = new TextBlock();
                        // The header is the code, then "-" and the number if the number is
                        // non-empty, then "(Default)" for the default selection. For example, code
                        // A, number 2 and default give "A-2(Default)", while code B with an empty
                        // number gives "B".
                        textBlock.Text = Conversions.ToString(Operators.ConcatenateObject(
                            Operators.ConcatenateObject(optSel!.Code,
                                Interaction.IIf(!string.IsNullOrEmpty(optSel.Number), "-" + optSel.Number, "")),
                            Interaction.IIf(optSel.IsDefault, "(Default)", "")));
                        // A 315 degree rotation tilts the header text so that many narrow checkbox
                        // columns fit side by side.
                        textBlock.LayoutTransform = new RotateTransform(315.0);
                        var headerStyle = new Style(typeof(DataGridColumnHeader));
                        if (i % 2 == 0)
                            headerStyle.Setters.Add(new Setter(BackgroundProperty, new SolidColorBrush(Colors.LightBlue)));
                        else
                            headerStyle.Setters.Add(new Setter(BackgroundProperty,
                                new SolidColorBrush(Colors.LightSkyBlue)));

                        if (optSel.IsDefault)
                            headerStyle.Setters.Add(new Setter(FontWeightProperty, FontWeights.Bold));
                        column.Header = textBlock;
                        column.HeaderStyle = headerStyle;
                        var checkCompFactory = new FrameworkElementFactory(typeof(CheckBox));
                        checkCompFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty,
                            HorizontalAlignment.Center);
                        checkCompFactory.SetValue(FrameworkElement.VerticalAlignmentProperty,
                            VerticalAlignment.Center);
                        checkCompFactory.AddHandler(ToggleButton.CheckedEvent,
                            new RoutedEventHandler(CheckBoxOption_Checked));
                        checkCompFactory.AddHandler(ToggleButton.UncheckedEvent,
                            new RoutedEventHandler(CheckBoxOption_Unchecked));
                        // The checked state binds to a member of the row's DynamicObject named by
                        // the code and optional number. For code A and number 2 the path is
                        // "DynamicObject.A-2". The trailing empty string adds nothing to the path.
                        var isCheckedBinding = new Binding(Conversions.ToString(
                            Operators.ConcatenateObject(
                                Operators.ConcatenateObject("DynamicObject." + optSel.Code,
                                    Interaction.IIf(!string.IsNullOrEmpty(optSel.Number), "-" + optSel.Number, "")),
                                "")));
                        isCheckedBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                        isCheckedBinding.Mode = BindingMode.TwoWay;
                        checkCompFactory.SetBinding(ToggleButton.IsCheckedProperty, isCheckedBinding);
                        // The enabled state uses only the code plus "-Enable", for example
                        // "DynamicObject.A-Enable", without the number.
                        var isEnableBinding = new Binding("DynamicObject." + optSel.Code + "-Enable");
                        isEnableBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                        isEnableBinding.Mode = BindingMode.TwoWay;
                        checkCompFactory.SetBinding(IsEnabledProperty, isEnableBinding);
                        var cellTemplate = new DataTemplate();
                        cellTemplate.VisualTree = checkCompFactory;
                        column.CellTemplate = cellTemplate;
                        // These columns are added straight to the grid's Columns collection
                        // instead of being assigned to e.Column.
                        DataGridOptSet.Columns.Add(column);
                    }

                    // The increment is checked, so an overflow throws instead of wrapping.
                    i = checked(i + 1);
                }

                e.Cancel = true;
                break;
            }
            default:
                e.Cancel = true;
                break;
        }
    }

    /// <summary>
    /// Two DataTriggers share one binding to the given row property. When that property is true,
    /// one trigger disables the cell and the other paints it light gray. When it is false, neither
    /// setter applies.
    /// </summary>
    private Style GetStyleReadOnly(string propertyName)
    {
        var readOnlyCellStyle = new Style(typeof(DataGridCell));
        var isReadOnlyTrigger = new DataTrigger();
        var binding = new Binding(propertyName)
        {
            Mode = BindingMode.TwoWay,
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };
        isReadOnlyTrigger.Binding = binding;
        isReadOnlyTrigger.Value = true;
        isReadOnlyTrigger.Setters.Add(new Setter(IsEnabledProperty, false));
        var isReadOnlyTrigger2 = new DataTrigger();
        isReadOnlyTrigger2.Binding = binding;
        isReadOnlyTrigger2.Value = true;
        isReadOnlyTrigger2.Setters.Add(new Setter(BackgroundProperty, new SolidColorBrush(Colors.LightGray)));
        readOnlyCellStyle.Triggers.Add(isReadOnlyTrigger);
        readOnlyCellStyle.Triggers.Add(isReadOnlyTrigger2);
        return readOnlyCellStyle;
    }

    /// <summary>
    /// Checking and unchecking both forward the checkbox and the event to EvalOptions, which tells
    /// the two apart through the event arguments.
    /// </summary>
    private void CheckBoxOption_Checked(object sender, RoutedEventArgs e)
    {
        ((BulkOptionSetViewModel)DataContext).EvalOptions(RuntimeHelpers.GetObjectValue(sender), e);
    }

    private void CheckBoxOption_Unchecked(object sender, RoutedEventArgs e)
    {
        ((BulkOptionSetViewModel)DataContext).EvalOptions(RuntimeHelpers.GetObjectValue(sender), e);
    }

    private void CheckBoxMaterial_Checked(object sender, RoutedEventArgs e)
    {
        var viewModel = (BulkOptionSetViewModel)DataContext;
        // EventFromAddRow suppresses HandleCheckMaterial for one event.
        if (!viewModel.EventFromAddRow)
            viewModel.HandleCheckMaterial(RuntimeHelpers.GetObjectValue(sender), e);

        // The flag is cleared on every call, so only the first material checkbox event after it is
        // set is skipped.
        viewModel.EventFromAddRow = false;
    }

    private void CheckBoxMaterial_Unchecked(object sender, RoutedEventArgs e)
    {
        var viewModel = (BulkOptionSetViewModel)DataContext;
        if (!viewModel.EventFromAddRow)
            viewModel.HandleCheckMaterial(RuntimeHelpers.GetObjectValue(sender), e);

        viewModel.EventFromAddRow = false;
    }

    private void DataGridOptSet_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // The constructor assigns DataContext only after InitializeComponent, so a selection
        // change raised earlier finds it null and is ignored.
        if (DataContext == null) return;

        ((BulkOptionSetViewModel)DataContext).ListOptionSetSelected = new ObservableCollection<OptionSet>();
        IEnumerator enumerator = default;
        try
        {
            enumerator = DataGridOptSet.SelectedItems.GetEnumerator();
            while (enumerator.MoveNext())
            {
                // Every selected item is cast to OptionSet. An item of any other type throws
                // InvalidCastException.
                var item = (OptionSet)enumerator.Current!;
                ((BulkOptionSetViewModel)DataContext).ListOptionSetSelected.Add(item);
            }
        }
        finally
        {
            // IEnumerator does not implement IDisposable, so the enumerator is disposed only when
            // its runtime type supports it.
            if (enumerator is IDisposable disposable) disposable.Dispose();
        }
    }

    private void DataGridOptSet_Loaded(object sender, RoutedEventArgs e)
    {
        // Loaded can be raised again if the grid is reloaded, but that only sets the field to
        // false again.
        FirstTimeOpen = false;
    }
}
