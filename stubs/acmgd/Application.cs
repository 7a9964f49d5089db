// Stand-in for acmgd.dll, class Autodesk.AutoCAD.ApplicationServices.Application (AutoCAD managed API):
// the same application as CoreApp.Application plus the menus (partial CUIX files, recorded by name).
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.Windows;
using CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => CoreApp.DocumentManager;
        public static Version Version => CoreApp.Version;
        public static Window MainWindow => CoreApp.MainWindow;
        public static UserConfigurationManager UserConfigurationManager => CoreApp.UserConfigurationManager;
        public static LongTransactionManager LongTransactionManager => CoreApp.LongTransactionManager;
        public static PlottingServices.Publisher Publisher => CoreApp.Publisher;
        public static object AcadApplication => CoreApp.AcadApplication;
        public static bool IsQuiescent => CoreApp.IsQuiescent;

        public static event EventHandler Idle { add => CoreApp.Idle += value; remove => CoreApp.Idle -= value; }
        public static event EventHandler QuitWillStart { add => CoreApp.QuitWillStart += value; remove => CoreApp.QuitWillStart -= value; }
        public static event EventHandler BeginQuit { add => CoreApp.BeginQuit += value; remove => CoreApp.BeginQuit -= value; }
        public static event SystemVariableChangedEventHandler SystemVariableChanged { add => CoreApp.SystemVariableChanged += value; remove => CoreApp.SystemVariableChanged -= value; }
        public static event SystemVariableChangingEventHandler SystemVariableChanging { add => CoreApp.SystemVariableChanging += value; remove => CoreApp.SystemVariableChanging -= value; }
        public static event BeginDoubleClickEventHandler BeginDoubleClick { add => CoreApp.BeginDoubleClick += value; remove => CoreApp.BeginDoubleClick -= value; }

        public static object GetSystemVariable(string name) => CoreApp.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => CoreApp.SetSystemVariable(name, value);
        public static void ShowAlertDialog(string message) => CoreApp.ShowAlertDialog(message);
        public static bool? ShowModalWindow(System.Windows.Window formToShow) => CoreApp.ShowModalWindow(formToShow);
        public static bool? ShowModalWindow(IntPtr owner, System.Windows.Window formToShow) => CoreApp.ShowModalWindow(owner, formToShow);
        public static bool? ShowModalWindow(IntPtr owner, System.Windows.Window formToShow, bool persistSizeAndPosition) => CoreApp.ShowModalWindow(owner, formToShow, persistSizeAndPosition);
        public static void ShowModelessWindow(System.Windows.Window formToShow) => CoreApp.ShowModelessWindow(formToShow);
        public static void ShowModelessWindow(IntPtr owner, System.Windows.Window formToShow) => CoreApp.ShowModelessWindow(owner, formToShow);
        public static void ShowModelessWindow(IntPtr owner, System.Windows.Window formToShow, bool persistSizeAndPosition) => CoreApp.ShowModelessWindow(owner, formToShow, persistSizeAndPosition);
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.Form formToShow) => CoreApp.ShowModalDialog(formToShow);
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.IWin32Window owner, System.Windows.Forms.Form formToShow) => CoreApp.ShowModalDialog(owner, formToShow);
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.IWin32Window owner, System.Windows.Forms.Form formToShow, bool persistSizeAndPosition) => CoreApp.ShowModalDialog(owner, formToShow, persistSizeAndPosition);
        public static void ShowModelessDialog(System.Windows.Forms.Form formToShow) => CoreApp.ShowModelessDialog(formToShow);
        public static void UpdateScreen() => CoreApp.UpdateScreen();
        public static void Quit() => CoreApp.Quit();

        /// <summary>Stand-in only: the partial menu files loaded, by full path.</summary>
        public static List<string> LoadedPartialMenus { get; } = new List<string>();
        /// <summary>Loads a partial CUIX file (the file must exist); the menu itself is not read.</summary>
        public static void LoadPartialMenu(string fileName)
        {
            if (!File.Exists(fileName)) throw new Runtime.Exception(Runtime.ErrorStatus.FileNotFound, fileName);
            if (!LoadedPartialMenus.Contains(fileName)) LoadedPartialMenus.Add(fileName);
        }
        public static bool UnloadPartialMenu(string fileName) => LoadedPartialMenus.Remove(fileName);
        /// <summary>
        /// This returns the file name without its extension. AutoCAD returns the menu group name
        /// stored inside the CUIX file, which may differ from the file name.
        /// </summary>
        public static string GetMenuGroupName(string fileName) => Path.GetFileNameWithoutExtension(fileName);
    }
}
