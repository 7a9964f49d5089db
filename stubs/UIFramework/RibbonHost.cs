// Stand-in for UIFramework.dll: RevitRibbonControl (the host's ribbon, an Autodesk.Windows
// RibbonControl) and RibbonGlobalHandler (the command handler ribbon buttons ask whether they can
// run). The Revit UI library (010) reaches both.
using Autodesk.Windows;

namespace UIFramework
{
    public static class RevitRibbonControl
    {
        /// <summary>The host's ribbon: the Add-Ins and Analyze tabs exist from the start.</summary>
        public static RibbonControl RibbonControl { get; } = Create();

        private static RibbonControl Create()
        {
            var c = ComponentManager.Ribbon;
            foreach (var name in new[] { "Add-Ins", "Analyze" })
                if (c.FindTab(name) == null) c.Tabs.Add(new RibbonTab { Id = name, Name = name, Title = name });
            return c;
        }
    }

    public interface IRibbonCommandHandler
    {
        bool CanExecute(RibbonCommandItem item);
        void Execute(RibbonCommandItem item);
    }

    public static class RibbonGlobalHandler
    {
        /// <summary>Null until the host installs a handler.</summary>
        public static IRibbonCommandHandler Command { get; set; }
    }
}
