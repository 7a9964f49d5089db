using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class BulkOptionSet : Window
    {
        
        /// <summary>
        /// Set true before InitializeComponent and cleared by DataGridOptSet_Loaded, so it stays
        /// true until the grid's Loaded event fires.
        /// </summary>
        public bool FirstTimeOpen;
        public BulkOptionSet(string lSpecFile, ObservableCollection<OptSet> editOptSets, EnumAutoGenerateCode initAutoGenerateCode = EnumAutoGenerateCode.Abbreviation)
        {
            // This call is required by the designer.
            this.FirstTimeOpen = true;
            this.InitializeComponent();

            // The view model receives this window, the spec file path, the option sets to edit and
            // the initial auto-code mode; as DataContext it becomes the binding source for the
            // grid.
            var viewModel = new BulkOptionSetViewModel(lSpecFile, this, editOptSets, initAutoGenerateCode);
            this.DataContext = viewModel;
        }
        /// <summary>
        /// Returns a text column whose two-way binding writes to the row property on every change
        /// rather than on focus loss; the result is typed as object, so callers cast or late-bind
        /// it.
        /// </summary>
        public object CreateDataGridTextColumn(string header, string propertyName)
        {
            DataGridTextColumn val = new DataGridTextColumn();
            val.Header = header;
            Binding val2 = new Binding(propertyName);
            val2.Mode = BindingMode.TwoWay;
            val2.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
            val.Binding = val2;
            return val;
        }
        private void DataGridOptSet_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            // Cast up front because the OptSetBase branch reads OptGroups; the cast requires
            // DataContext to be a BulkOptionSetViewModel.
            var viewModel = (BulkOptionSetViewModel)this.DataContext;
            
            if (Operators.CompareString(Conversions.ToString(e.Column.Header), "OptionSetCode", false) == 0)
            {
                // The code column is headed Code, and its cells become disabled and grey whenever
                // the row's IsAutoCode is true; CellStyle is set by late binding because the
                // column is held as object.
                Style cellStyleReadOnly = this.GetStyleReadOnly("IsAutoCode");
                object val = RuntimeHelpers.GetObjectValue(this.CreateDataGridTextColumn("Code", e.PropertyName));
                NewLateBinding.LateSet(val, null, "CellStyle", new object[]
                {
                    cellStyleReadOnly
                }, null, null);
                e.Column = (DataGridColumn)val;
            }
            else if (Operators.CompareString(Conversions.ToString(e.Column.Header), "OptionSetName", false) == 0)
            {
                Style cellStyleReadOnly2 = this.GetStyleReadOnly("IsAutoName");
                object val2 = RuntimeHelpers.GetObjectValue(this.CreateDataGridTextColumn("Name", e.PropertyName));
                NewLateBinding.LateSet(val2, null, "CellStyle", new object[]
                {
                cellStyleReadOnly2
                }, null, null);
                e.Column = (DataGridColumn)val2;
            }
            else if (Operators.CompareString(Conversions.ToString(e.Column.Header), "OptionSetDescription", false) == 0)
            {
                // Description gets a plain cell style with no triggers, so its cells stay
                // editable.
                object val3 = RuntimeHelpers.GetObjectValue(this.CreateDataGridTextColumn("Description", e.PropertyName));
                NewLateBinding.LateSet(val3, null, "CellStyle", new object[]
                {
                new Style(typeof(DataGridCell))
                }, null, null);
                e.Column = (DataGridColumn)val3;
            }
            else if (Operators.CompareString(Conversions.ToString(e.Column.Header), "ForMaterials", false) == 0)
            {
                // ForMaterials becomes a centred checkbox template column, which lets the template
                // attach the material Checked and Unchecked handlers to each cell's checkbox.
                DataGridTemplateColumn val4 = new DataGridTemplateColumn();
                DataGridTemplateColumn withClause = val4;
                withClause.Header = "Include For Material Collection";
                FrameworkElementFactory val5 = new FrameworkElementFactory(typeof(CheckBox));
                val5.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
                val5.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
                val5.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(this.CheckBoxMaterial_Checked));
                val5.AddHandler(ToggleButton.UncheckedEvent, new RoutedEventHandler(this.CheckBoxMaterial_Unchecked));
                Binding val6 = new Binding(e.PropertyName);
                val6.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                val6.Mode = BindingMode.TwoWay;
                val5.SetBinding(ToggleButton.IsCheckedProperty, val6);
                DataTemplate val7 = new DataTemplate();
                val7.VisualTree = val5;
                val4.CellTemplate = val7;
                e.Column = val4;
            }
            else if (Operators.CompareString(Conversions.ToString(e.Column.Header), "OptSetBase", false) == 0)
            {
                // num counts option groups, not columns, because it is incremented after each
                // group's inner loop; all columns of one group share a header colour, and the
                // colour alternates between groups, e.g. groups 0 and 2 get LightBlue and group 1
                // gets LightSkyBlue.
                int num = 0;
                foreach (var optGroup in viewModel.OptGroups)
                {
                    foreach (var optSel in optGroup.OptSels)
                    {
                        DataGridTemplateColumn dgtc = new DataGridTemplateColumn();

                        TextBlock headerTextBlock = new TextBlock();
                        // Header text is Code, then -Number when Number is non-empty, then
                        // (Default) for a default selection; e.g. Code A, Number 2 and a default
                        // selection give A-2(Default).
                        headerTextBlock.Text = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(optSel.Code, RuntimeHelpers.GetObjectValue(Interaction.IIf(!(string.IsNullOrEmpty(optSel.Number) == true), "-" + optSel.Number, ""))), RuntimeHelpers.GetObjectValue(Interaction.IIf(optSel.IsDefault, "(Default)", ""))));
                        // A LayoutTransform rotation makes the layout reserve the slanted header's
                        // rotated size, rather than only drawing it rotated.
                        headerTextBlock.LayoutTransform = new RotateTransform(315d);

                        var tmpStyle = new Style(typeof(DataGridColumnHeader));

                        if (num % 2 == 0)
                            tmpStyle.Setters.Add(new Setter(DataGridColumnHeader.BackgroundProperty, new SolidColorBrush(Colors.LightBlue)));
                        else
                        {
                            tmpStyle.Setters.Add(new Setter(DataGridColumnHeader.BackgroundProperty, new SolidColorBrush(Colors.LightSkyBlue)));
                        }
                        // Default selections are shown in bold as well as being marked with the
                        // (Default) suffix.
                        if (optSel.IsDefault)
                            tmpStyle.Setters.Add(new Setter(DataGridColumnHeader.FontWeightProperty, FontWeights.Bold));

                        dgtc.Header = headerTextBlock;
                        dgtc.HeaderStyle = tmpStyle;

                        FrameworkElementFactory val9 = new FrameworkElementFactory(typeof(CheckBox));

                        val9.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center);
                        val9.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
                        val9.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(this.CheckBoxOption_Checked));
                        val9.AddHandler(ToggleButton.UncheckedEvent, new RoutedEventHandler(this.CheckBoxOption_Unchecked));


                        // Checked state binds to a DynamicObject key of Code or Code-Number, which
                        // matches the header without the (Default) suffix; e.g. Code A, Number 2
                        // gives DynamicObject.A-2.
                        var dynamicObjectPropertyName = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("DynamicObject." + optSel.Code, RuntimeHelpers.GetObjectValue(Interaction.IIf(!(string.IsNullOrEmpty(optSel.Number) == true), "-" + optSel.Number, ""))), ""));
                        Binding val10 = new Binding(dynamicObjectPropertyName);
                        val10.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                        val10.Mode = BindingMode.TwoWay;
                        val9.SetBinding(ToggleButton.IsCheckedProperty, val10);
                        
                        // The enable key is built from Code plus -Enable and leaves out Number, so
                        // selections that share a Code read the same enable key.
                        Binding val11 = new Binding("DynamicObject." + optSel.Code + "-Enable");
                        val11.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                        val11.Mode = BindingMode.TwoWay;
                        val9.SetBinding(UIElement.IsEnabledProperty, val11);

                        var val12 = new DataTemplate();
                        val12.VisualTree = val9;
                        dgtc.CellTemplate = val12;

                        // Columns are added directly to the grid while the event is handled, in
                        // group order and then in selection order.
                        DataGridOptSet.Columns.Add(dgtc);
                    }
                    num = checked(num + 1);
                }
                e.Cancel = true;
            }
            else
            {
                // Any property not named in the branches above gets no column.
                e.Cancel = true;
                return;
            }
        }
        
        /// <summary>
        /// Builds a cell style that disables the cell and paints it light grey while the row
        /// property named by propertyName is true; both triggers watch that same binding, and each
        /// has one setter.
        /// </summary>
        private Style GetStyleReadOnly(string propertyName)
        {
            Style style = new Style(typeof(System.Windows.Controls.DataGridCell));
            
            DataTrigger trigger = new DataTrigger();
            
            Binding binding1 = new Binding(propertyName);
            binding1.Mode = BindingMode.TwoWay;
            binding1.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            trigger.Binding = binding1;
            trigger.Value = true;
            trigger.Setters.Add(new Setter(UIElement.IsEnabledProperty, false));

            DataTrigger trigger2 = new DataTrigger();

            Binding binding2 = new Binding(propertyName);
            binding2.Mode = BindingMode.TwoWay;
            binding2.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            trigger2.Binding = binding2;
            trigger2.Value = true;
            trigger2.Setters.Add(new Setter(Control.BackgroundProperty, new SolidColorBrush(Colors.LightGray)));

            style.Triggers.Add(trigger);
            style.Triggers.Add(trigger2);

            return style;
        }
        /// <summary>
        /// Checked and unchecked both call the same EvalOptions method, passing the sending
        /// checkbox and the event args.
        /// </summary>
        private void CheckBoxOption_Checked(object sender, RoutedEventArgs e)
        {
            ((BulkOptionSetViewModel)this.DataContext).EvalOptions(RuntimeHelpers.GetObjectValue(sender), e);
        }
        private void CheckBoxOption_Unchecked(object sender, RoutedEventArgs e)
        {
            ((BulkOptionSetViewModel)this.DataContext).EvalOptions(RuntimeHelpers.GetObjectValue(sender), e);
        }
        private void CheckBoxMaterial_Checked(object sender, RoutedEventArgs e)
        {
            // HandleCheckMaterial is skipped while the view model marks the change as coming from
            // adding a row; the flag is then cleared either way, so only one material event is
            // suppressed per flag set.
            if (!((BulkOptionSetViewModel)this.DataContext).EventFromAddRow)
                ((BulkOptionSetViewModel)this.DataContext).HandleCheckMaterial(RuntimeHelpers.GetObjectValue(sender), e);

            ((BulkOptionSetViewModel)this.DataContext).EventFromAddRow = false;
        }
        /// <summary>
        /// Mirrors CheckBoxMaterial_Checked, using the same one-shot EventFromAddRow suppression.
        /// </summary>
        private void CheckBoxMaterial_Unchecked(object sender, RoutedEventArgs e)
        {
            if (!((BulkOptionSetViewModel)this.DataContext).EventFromAddRow)
                ((BulkOptionSetViewModel)this.DataContext).HandleCheckMaterial(RuntimeHelpers.GetObjectValue(sender), e);

            ((BulkOptionSetViewModel)this.DataContext).EventFromAddRow = false;
        }
        private void DataGridOptSet_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Selection can change before DataContext is assigned, and returning here avoids using
            // a null view model.
            if(this.DataContext == null)
                return;

            ((BulkOptionSetViewModel)this.DataContext).ListOptionSetSelected = new ObservableCollection<OptionSet>();
            // The list is replaced and refilled from the grid's whole current SelectedItems, not
            // from the added and removed items in e, so it reflects the full selection.
            foreach (object current in this.DataGridOptSet.SelectedItems)
            {
                // Requires every selected row to be an OptionSet.
                OptionSet OptionSet = (OptionSet)current;
                ((BulkOptionSetViewModel)this.DataContext).ListOptionSetSelected.Add(OptionSet);
            }
        }
        private void DataGridOptSet_Loaded(object sender, RoutedEventArgs e)
        {
            // Clearing the flag here marks that the grid has finished its first load.
            this.FirstTimeOpen = false;
        }
    }
}
