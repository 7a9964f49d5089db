// Stand-in for what WPF's PresentationFramework gives a window's generated code when it is made:
// Application.LoadComponent, which does not read the markup but makes its named controls (each
// field of a WPF control type that is still unset gets a new, empty control of that type), and the
// control types of the fields of the Revit add-in's windows and panes, so that such a window can be
// made under Mono as the data its handler reads and fills. Nothing is drawn and no window is shown.
using System.Collections;
using System.Collections.Generic;

namespace System.Windows
{
    public class Application
    {
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            const Reflection.BindingFlags fields = Reflection.BindingFlags.Instance | Reflection.BindingFlags.Public | Reflection.BindingFlags.NonPublic | Reflection.BindingFlags.DeclaredOnly;
            foreach (var field in component.GetType().GetFields(fields))
            {
                var type = field.FieldType;
                if (type.Assembly == typeof(Application).Assembly && typeof(DependencyObject).IsAssignableFrom(type) && !type.IsAbstract
                    && type.GetConstructor(Type.EmptyTypes) != null && field.GetValue(component) == null)
                    field.SetValue(component, Activator.CreateInstance(type));
            }
        }
    }
}

namespace System.Windows.Controls
{
    public class TextBox : Control
    {
        public string Text { get; set; } = "";
    }

    public class DataGrid : Primitives.MultiSelector
    {
        public Collections.ObjectModel.ObservableCollection<DataGridColumn> Columns { get; } = new Collections.ObjectModel.ObservableCollection<DataGridColumn>();
    }

    /// <summary>A grid column: its header and whether it shows.</summary>
    public class DataGridColumn : DependencyObject
    {
        public object Header { get; set; }
        public Visibility Visibility { get; set; }
    }

    public class DataGridTemplateColumn : DataGridColumn { }

    public class TabControl : Primitives.Selector { }

    public class Button : Primitives.ButtonBase { }
}

namespace System.Windows.Controls.Primitives
{
    /// <summary>The tab or item the user selected (the test host selects it).</summary>
    public class Selector : ItemsControl
    {
        public int SelectedIndex { get; set; }
        public object SelectedItem { get; set; }
    }

    /// <summary>The items the user selected in a grid (the test host selects them).</summary>
    public class MultiSelector : Selector
    {
        public IList SelectedItems { get; } = new List<object>();
    }
}
