// Stand-in for AdWindows.dll (Autodesk.Windows): the ribbon model behind the Revit UI library's
// RibbonItem wrappers (010's RibbonButton, PushButton, ComboBoxMember, TextBox): a control holding
// tabs, tabs holding panels, panels holding items. Nothing is drawn.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Media;

namespace Autodesk.Windows
{
    public class RibbonItem
    {
        public string Id { get; set; } = "";
        public string Name { get; set; } = "";
        public object Text { get; set; }
        public string GroupName { get; set; }
        public string Description { get; set; }
        public object ToolTip { get; set; }
        // Images are kept as object so that this class loads where WPF (PresentationCore) is missing, as under Mono.
        private object image, largeImage;
        public ImageSource Image { get => (ImageSource)image; set => image = value; }
        public ImageSource LargeImage { get => (ImageSource)largeImage; set => largeImage = value; }
        public bool IsEnabled { get; set; } = true;
        public bool IsVisible { get; set; } = true;
        public object Tag { get; set; }
    }

    public class RibbonCommandItem : RibbonItem
    {
        public object CommandParameter { get; set; }
    }

    public class RibbonButton : RibbonCommandItem
    {
    }

    public class RibbonToggleButton : RibbonButton
    {
        public bool IsChecked { get; set; }
    }

    public class RibbonSplitButton : RibbonButton
    {
        public ObservableCollection<RibbonItem> Items { get; } = new ObservableCollection<RibbonItem>();
    }

    public class RibbonTextBox : RibbonCommandItem
    {
        public object Value { get; set; }
    }

    public class RibbonSeparator : RibbonItem { }

    public class RibbonPanelSource
    {
        public string Id { get; set; } = "";
        public string Name { get; set; } = "";
        public string Title { get; set; } = "";
        public ObservableCollection<RibbonItem> Items { get; } = new ObservableCollection<RibbonItem>();
    }

    public class RibbonPanel
    {
        public RibbonPanelSource Source { get; set; } = new RibbonPanelSource();
        public bool IsVisible { get; set; } = true;
        public bool IsEnabled { get; set; } = true;
    }

    public class RibbonTab
    {
        public string Id { get; set; } = "";
        public string Name { get; set; } = "";
        public string Title { get; set; } = "";
        public bool IsVisible { get; set; } = true;
        public ObservableCollection<RibbonPanel> Panels { get; } = new ObservableCollection<RibbonPanel>();
    }

    public class RibbonControl
    {
        public ObservableCollection<RibbonTab> Tabs { get; } = new ObservableCollection<RibbonTab>();
        public RibbonTab FindTab(string id) => Tabs.FirstOrDefault(t => t.Id == id);
    }

    public class RibbonPropertyChangedEventArgs : EventArgs
    {
        public RibbonPropertyChangedEventArgs(object oldValue, object newValue) { OldValue = oldValue; NewValue = newValue; }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    /// <summary>The application's ribbon.</summary>
    public static class ComponentManager
    {
        /// <summary>
        /// The ribbon here starts with no tabs and nothing in this stub adds any, unlike the host
        /// application's ribbon, which already holds its built-in tabs.
        /// </summary>
        public static RibbonControl Ribbon { get; } = new RibbonControl();
    }
}
