// Stand-in for what WPF's PresentationFramework gives a window's generated code when it is made:
// Application.LoadComponent, which reads nothing here (the markup's named controls stay unset), and
// the control types of the fields of the Revit add-in's option windows, so that such a window can
// be made under Mono as the data its handler reads and fills. Nothing is drawn and no window is
// shown.
using System.Collections;
using System.Collections.Generic;

namespace System.Windows
{
    public class Application
    {
        public static void LoadComponent(object component, Uri resourceLocator) { }
    }
}

namespace System.Windows.Controls
{
    public class TextBox : Control
    {
        public string Text { get; set; } = "";
    }

    public class DataGrid : Control
    {
        public IList SelectedItems { get; } = new List<object>();
        public Collections.ObjectModel.ObservableCollection<DataGridColumn> Columns { get; } = new Collections.ObjectModel.ObservableCollection<DataGridColumn>();
    }

    /// <summary>A grid column: its header and whether it shows.</summary>
    public class DataGridColumn : DependencyObject
    {
        public object Header { get; set; }
        public Visibility Visibility { get; set; }
    }

    public class TabControl : Control
    {
        public int SelectedIndex { get; set; }
    }

    public class Button : Primitives.ButtonBase { }
}
