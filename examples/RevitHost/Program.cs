using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Diagnostics;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace RevitHost
{
    /// <summary>
    /// Does for the GarbeRen add-in (GarbeRen.Revit.dll) what Revit does, on the Revit stand-ins: loads
    /// the assembly by path, starts its IExternalApplication (ExtApp, the class its add-in manifest
    /// names), raises ApplicationInitialized once the start is done, lists the ribbon the add-in built
    /// and asks each button's availability class, then opens a document and runs commands by their
    /// class names as the buttons would: a command runs only when its button's availability class lets
    /// it. At the end it calls OnShutdown, as Revit does when it closes. Windows Forms windows (the
    /// licence wizard the start shows) are closed unanswered, as by a user who has nothing to enter; WPF windows and message boxes cannot be shown here (the WPF stand-in
    /// traces each message box's text). Usage: RevitHost.exe [command class ...] (full or short names).
    /// </summary>
    internal static class Program
    {
        private const string AddIn = "GarbeRen.Revit.dll";
        private const string StartClass = "GarbeRen.Revit.ExtApp";
        private static readonly string[] DefaultCommands = { "EditSettings", "OptionBrowser", "UpgradeProjects", "AboutGarbeRen" };

        private static Assembly addIn;
        private static readonly List<PushButton> Buttons = new List<PushButton>();

        private static int Main(string[] args)
        {
            // The message boxes the add-in asks for.
            Trace.Listeners.Add(new TextWriterTraceListener(Console.Out));
            Trace.IndentSize = 2;
            Trace.IndentLevel = 1;
            var revit = new Application();
            var startApp = new UIControlledApplication(new ControlledApplication(revit));

            addIn = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AddIn));
            var extApp = (IExternalApplication)Activator.CreateInstance(addIn.GetType(StartClass, true));
            Result started;
            try
            {
                // The start shows the licence wizard when no licence is found; it is closed without a key.
                System.Windows.Forms.Application.Idle += CloseWindows;
                started = extApp.OnStartup(startApp);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"{AddIn}: OnStartup stopped: {ex.GetType().FullName}: {ex.GetBaseException().Message}");
                return 1;
            }
            Console.WriteLine($"{AddIn}: OnStartup returned {started}; QlmValid = {extApp.GetType().GetField("QlmValid").GetValue(extApp)}");

            // Revit raises ApplicationInitialized once every add-in has started; a handler that throws
            // does not stop Revit.
            try
            {
                revit.RaiseApplicationInitialized();
                Console.WriteLine("ApplicationInitialized: handlers completed");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"ApplicationInitialized: a handler stopped: {ex.GetType().Name}: {ex.Message}");
            }

            var ui = new UIApplication(revit);
            ListRibbon(startApp, ui);
            ListPanes(ui);

            string rvt = Path.Combine(Path.GetTempPath(), "GarbeRen", "RevitHost", Guid.NewGuid().ToString("N"), "House.rvt");
            Directory.CreateDirectory(Path.GetDirectoryName(rvt));
            ui.OpenAndActivateDocument(rvt);
            Console.WriteLine($"Document {rvt} open");

            foreach (string name in args.Length > 0 ? args : DefaultCommands)
                RunCommand(ui, name);

            // Revit calls each add-in's OnShutdown when it closes.
            try
            {
                Console.WriteLine($"{AddIn}: OnShutdown returned {extApp.OnShutdown(startApp)}");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"{AddIn}: OnShutdown stopped: {ex.GetType().FullName}: {ex.GetBaseException().Message}");
                return 1;
            }
            return 0;
        }

        private static void CloseWindows(object sender, EventArgs e)
        {
            foreach (System.Windows.Forms.Form form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList())
            {
                Console.WriteLine($"  window \"{form.Text}\" shown: closed unanswered");
                form.Close();
            }
        }

        /// <summary>Every tab that holds panels, each panel's buttons with their command and availability classes.</summary>
        private static void ListRibbon(UIControlledApplication app, UIApplication ui)
        {
            foreach (Autodesk.Windows.RibbonTab tab in UIFramework.RevitRibbonControl.RibbonControl.Tabs.Where(t => t.Panels.Count > 0))
            {
                Console.WriteLine($"Tab {tab.Id}");
                foreach (RibbonPanel panel in app.GetRibbonPanels(tab.Id))
                {
                    Console.WriteLine($"  Panel {panel.Name.Trim()}");
                    foreach (RibbonItem item in panel.GetItems())
                    {
                        if (item is PulldownButton pulldown)
                        {
                            Console.WriteLine($"    {Label(item)} (list)");
                            foreach (PushButton b in pulldown.GetItems()) ListButton(b, ui, "      ");
                        }
                        else if (item is PushButton b)
                            ListButton(b, ui, "    ");
                    }
                }
            }
            Console.WriteLine($"{Buttons.Count} buttons, {Buttons.Count(b => b.IsAvailable(ui))} available");
        }

        private static void ListButton(PushButton b, UIApplication ui, string indent)
        {
            Buttons.Add(b);
            string gate = string.IsNullOrEmpty(b.CommandAvailabilityClassName) ? "no availability class" : Short(b.CommandAvailabilityClassName) + (b.IsAvailable(ui) ? " lets it" : " refuses");
            Console.WriteLine($"{indent}{Label(b)}: {b.CommandClassName} ({gate})");
        }

        private static string Label(RibbonItem item) => (item.ItemText ?? item.Name).Replace(" \r\n", " ").Replace("\r\n", " ");

        private static string Short(string className) => className.Substring(className.LastIndexOf('.') + 1);

        /// <summary>The add-in's dockable panes (named by the GarbeRenDefaults *PaletteId ids) that are registered.</summary>
        private static void ListPanes(UIApplication ui)
        {
            foreach (FieldInfo f in addIn.GetType("GarbeRen.Revit.GarbeRenDefaults", true).GetFields().Where(f => f.Name.EndsWith("PaletteId")))
            {
                try
                {
                    DockablePane pane = ui.GetDockablePane(new DockablePaneId(new Guid((string)f.GetValue(null))));
                    Console.WriteLine($"Pane {pane.GetTitle()} registered ({(pane.IsShown() ? "shown" : "hidden")})");
                }
                catch (Autodesk.Revit.Exceptions.InvalidOperationException)
                {
                    Console.WriteLine($"Pane {f.Name.Replace("PaletteId", "")} not registered");
                }
            }
        }

        /// <summary>
        /// Runs a command as a press of its button: the button's availability class is asked first, and
        /// only a command it lets through is run, through UIApplication.RunCommand.
        /// </summary>
        private static void RunCommand(UIApplication ui, string name)
        {
            Console.WriteLine($"> {name}");
            PushButton b = Buttons.FirstOrDefault(x => x.CommandClassName == name || Short(x.CommandClassName) == name);
            if (b == null)
            {
                Console.WriteLine("  no button runs this command");
                return;
            }
            if (!b.IsAvailable(ui))
            {
                Console.WriteLine($"  not available: {Short(b.CommandAvailabilityClassName)} refuses it");
                return;
            }
            var command = (IExternalCommand)Activator.CreateInstance(Assembly.LoadFrom(b.CommandAssemblyName).GetType(b.CommandClassName, true));
            try
            {
                Result r = ui.RunCommand(command, out string message);
                Console.WriteLine($"  {r}{(string.IsNullOrEmpty(message) ? "" : ": " + message)}");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"  stopped: {ex.GetType().Name}: {ex.Message}");
            }
        }
    }
}
