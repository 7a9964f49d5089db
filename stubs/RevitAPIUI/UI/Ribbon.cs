// Stand-in for the Revit UI API (RevitAPIUI.dll): the ribbon. RibbonPanel, RibbonItem, PulldownButton
// and the item data classes (ButtonData, PushButtonData, PulldownButtonData), beside 010's
// RibbonButton, PushButton and ToggleButtonData. Items live in the Autodesk.Windows ribbon model, so
// a host can list the tabs, panels and buttons an add-in added and press a button: Press loads the
// command class named by the button and runs it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Media;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Keeps the ribbon in the Autodesk.Windows model, but only the parts that push, toggle and
    /// pulldown buttons need; Revit's other item kinds and its stacked layout are not built here.
    /// </summary>
    public enum Tab { AddIns = 0, Analyze = 1 }

    public enum RibbonItemType { PushButton, PulldownButton, SplitButton, ToggleButton, RadioButtonGroup, ComboBoxMember, ComboBox, TextBox, SlideOut }

    public class RibbonItem
    {
        private readonly Autodesk.Windows.RibbonItem m_item;
        private readonly string m_parentId;
        internal RibbonItemType m_ItemType;
        private ContextualHelp contextualHelp;

        internal RibbonItem(Autodesk.Windows.RibbonItem item, string parentId)
        {
            m_item = item;
            m_parentId = parentId;
        }

        internal Autodesk.Windows.RibbonItem getRibbonItem() => m_item;
        internal string ParentId => m_parentId;

        /// <summary>Item ids are "parentId%name".</summary>
        internal static string getNameFromId(string id)
        {
            var i = id?.LastIndexOf('%') ?? -1;
            return i < 0 ? id : id.Substring(i + 1);
        }

        protected virtual void setItemText(string text) { m_item.Text = text; }

        public string Name => getNameFromId(m_item.Id);
        public string ItemText { get => m_item.Text as string; set => setItemText(value); }
        public string ToolTip { get => m_item.ToolTip as string; set => m_item.ToolTip = value; }
        public string LongDescription { get => m_item.Description; set => m_item.Description = value; }
        // Images are kept as object so that these classes load where WPF (PresentationCore) is missing, as under Mono.
        private object toolTipImage;
        public ImageSource ToolTipImage { get => (ImageSource)toolTipImage; set => toolTipImage = value; }
        public bool Enabled { get => m_item.IsEnabled; set => m_item.IsEnabled = value; }
        public bool Visible { get => m_item.IsVisible; set => m_item.IsVisible = value; }
        public RibbonItemType ItemType => m_ItemType;
        public ContextualHelp GetContextualHelp() => contextualHelp;
        public void SetContextualHelp(ContextualHelp help) { contextualHelp = help; }

        internal void Apply(ButtonData data)
        {
            m_item.Text = data.Text;
            m_item.ToolTip = data.ToolTip;
            m_item.Description = data.LongDescription;
            m_item.Image = data.Image;
            m_item.LargeImage = data.LargeImage;
            ToolTipImage = data.ToolTipImage;
            contextualHelp = data.GetContextualHelp();
        }
    }

    public class ButtonData : RibbonItemData
    {
        protected ButtonData(string name, string text) : base(name) { Text = text; }
        public string Name => getProxyAsItemDataProxy().Name;
        public string Text { get; set; }
        public string ToolTip { get; set; }
        private object image, largeImage;
        public ImageSource Image { get => (ImageSource)image; set => image = value; }
        public ImageSource LargeImage { get => (ImageSource)largeImage; set => largeImage = value; }
    }

    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text)
        {
            AssemblyName = assemblyName; ClassName = className;
        }
        protected PushButtonData(string name, string text) : base(name, text) { }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
        public string AvailabilityClassName { get; set; }

        /// <summary>Makes the button for the data (a ToggleButton for ToggleButtonData) under the parent item id.</summary>
        internal static PushButton createButton(PushButtonData data, bool isInPulldown, string parentId)
        {
            var rb = data is ToggleButtonData ? new Autodesk.Windows.RibbonToggleButton() : new Autodesk.Windows.RibbonButton();
            rb.Id = parentId + "%" + data.Name;
            rb.Name = data.Name;
            var b = data is ToggleButtonData ? new ToggleButton(rb, parentId) : new PushButton(rb, parentId);
            b.isInPulldown = isInPulldown;
            b.Apply(data);
            return b;
        }
    }

    public class PulldownButtonData : ButtonData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
    }

    public partial class PushButton
    {
        private string assemblyName, className, availabilityClassName;

        internal PushButton(Autodesk.Windows.RibbonButton item, string parentId) : base(item, parentId)
        {
            m_ItemType = RibbonItemType.PushButton;
        }

        private void setAssemblyName(string value) { assemblyName = value; }
        private void setClassName(string value) { className = value; getRibbonButton().CommandParameter = value; }
        private void setAvailabilityClassName(string value) { availabilityClassName = value; }

        // Host hooks: what the button runs (010's ClassName and AvailabilityClassName can only be set).
        public string CommandAssemblyName => assemblyName;
        public string CommandClassName => className;
        public string CommandAvailabilityClassName => availabilityClassName;

        /// <summary>Host hook: asks the button's availability class (if any), as Revit does before it enables the button.</summary>
        public bool IsAvailable(UIApplication application)
        {
            if (string.IsNullOrEmpty(availabilityClassName)) return true;
            var availability = (IExternalCommandAvailability)Activator.CreateInstance(Assembly.LoadFrom(assemblyName).GetType(availabilityClassName, true));
            return availability.IsCommandAvailable(application, new CategorySet());
        }

        /// <summary>
        /// Host hook for a click: loads the button's assembly and command class, asks its availability
        /// class (if any), then runs the command. Returns Cancelled when the command is not available.
        /// </summary>
        public Result Press(UIApplication application, out string message)
        {
            message = "";
            if (!IsAvailable(application)) return Result.Cancelled;
            var asm = Assembly.LoadFrom(assemblyName);
            return application.RunCommand((IExternalCommand)Activator.CreateInstance(asm.GetType(className, true)), out message);
        }

        internal void Apply(PushButtonData data)
        {
            base.Apply(data);
            AssemblyName = data.AssemblyName;
            ClassName = data.ClassName;
            AvailabilityClassName = data.AvailabilityClassName;
        }
    }

    public class PulldownButton : RibbonButton
    {
        private readonly List<RibbonItem> items = new List<RibbonItem>();

        internal PulldownButton(Autodesk.Windows.RibbonSplitButton item, string parentId) : base(item, parentId)
        {
            m_ItemType = RibbonItemType.PulldownButton;
        }

        private Autodesk.Windows.RibbonSplitButton Split => (Autodesk.Windows.RibbonSplitButton)getRibbonItem();

        public PushButton AddPushButton(PushButtonData buttonData)
        {
            var b = buttonData is ToggleButtonData t ? ToggleButtonData.createToggleButton(t, getRibbonItem().Id) : PushButtonData.createButton(buttonData, true, getRibbonItem().Id);
            b.isInPulldown = true;
            b.ItemText = buttonData.Text;
            Split.Items.Add(b.getRibbonItem());
            items.Add(b);
            return b;
        }
        public void AddSeparator() { Split.Items.Add(new Autodesk.Windows.RibbonSeparator()); }
        public IList<PushButton> GetItems() => items.OfType<PushButton>().ToList();
    }

    /// <summary>A panel of one ribbon tab; keeps the items added to it in order.</summary>
    public class RibbonPanel
    {
        private readonly Autodesk.Windows.RibbonPanel panel;
        private readonly string tabId;
        private readonly List<RibbonItem> items = new List<RibbonItem>();
        private bool slideOutAdded;

        internal RibbonPanel(Autodesk.Windows.RibbonPanel panel, string tabId) { this.panel = panel; this.tabId = tabId; }

        public string Name => panel.Source.Name;
        public string Title { get => panel.Source.Title; set => panel.Source.Title = value; }
        public bool Enabled { get => panel.IsEnabled; set => panel.IsEnabled = value; }
        public bool Visible { get => panel.IsVisible; set => panel.IsVisible = value; }
        internal bool HasSlideOut => slideOutAdded;
        internal string TabId => tabId;

        public RibbonItem AddItem(RibbonItemData itemData)
        {
            var item = Make(itemData);
            panel.Source.Items.Add(item.getRibbonItem());
            items.Add(item);
            return item;
        }

        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) => Stack(item1, item2);
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) => Stack(item1, item2, item3);
        /// <summary>
        /// Adds each item as a separate entry of the panel, one after another, with no stacking,
        /// unlike Revit, where the items are laid out stacked in one column.
        /// </summary>
        private IList<RibbonItem> Stack(params RibbonItemData[] data) => data.Select(AddItem).ToList();

        public void AddSeparator() { panel.Source.Items.Add(new Autodesk.Windows.RibbonSeparator()); }
        public void AddSlideOut()
        {
            if (slideOutAdded) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The panel already has a slide-out.");
            slideOutAdded = true;
            panel.Source.Items.Add(new Autodesk.Windows.RibbonSeparator { Name = "SlideOut" });
        }
        public IList<RibbonItem> GetItems() => items.ToList();

        private RibbonItem Make(RibbonItemData data)
        {
            var parent = panel.Source.Id;
            if (items.Any(i => i.Name == data.getProxyAsItemDataProxy().Name))
                throw new Autodesk.Revit.Exceptions.ArgumentException("An item with this name already exists in the panel.", "itemData");
            switch (data)
            {
                case ToggleButtonData tb: return ToggleButtonData.createToggleButton(tb, parent);
                case PushButtonData pb: return PushButtonData.createButton(pb, false, parent);
                case PulldownButtonData pd:
                    var split = new Autodesk.Windows.RibbonSplitButton { Id = parent + "%" + pd.Name, Name = pd.Name };
                    var pull = new PulldownButton(split, parent);
                    pull.Apply(pd);
                    return pull;
                // Data for split buttons, combo boxes, text boxes and radio button groups ends
                // here with an ArgumentException, unlike Revit, where AddItem accepts those kinds.
                default: throw new Autodesk.Revit.Exceptions.ArgumentException("This kind of item cannot be added here.", "itemData");
            }
        }
    }
}
