/*
 * Shows a monitor window for two folder paths read from application settings, the dispatch queue
 * and the default job location, and lets the user open either folder or refresh. RefreshAll
 * reloads both settings and hands the queue path to the embedded ucRemoteMonitor before refreshing
 * it. The constructor loads nothing, so both paths stay unset until RefreshAll runs.
 */
#region Namespaces
using Autodesk.Revit.DB;
using System;
using System.Reflection;
using System.Windows;
using GarbeRen.Common;
using System.ComponentModel;
using GarbeRen.Revit.Models;
#endregion

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for ServerMonitor.xaml
    /// </summary>
    public partial class ServerMonitor : Window
    {
        #region Attributes  
        /// <summary>
        /// Registered as dependency properties so bindings against the window's own DataContext
        /// update whenever RefreshAll assigns them.
        /// </summary>
        public static readonly DependencyProperty DispatchQueueProperty =
            DependencyProperty.Register("DispatchQueue", typeof(String), typeof(ServerMonitor));
        public static readonly DependencyProperty DefaultJobFolderProperty =
            DependencyProperty.Register("DefaultJobFolder", typeof(String), typeof(ServerMonitor));
        #endregion
        #region Properties
        public string DispatchQueue { get => (string)GetValue(DispatchQueueProperty); set => SetValue(DispatchQueueProperty, value); }
        public string DefaultJobFolder { get => (string)GetValue(DefaultJobFolderProperty); set => SetValue(DefaultJobFolderProperty, value); }
        #endregion
        #region Methods
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Clears the app-level reference so ExtApp.thisApp no longer points at this window;
            // nothing here cancels the close.
            ExtApp.thisApp.ServerMonitor = null;
        }
        public void RefreshAll()
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
            DefaultJobFolder = SettingTools.GetAppSetting("DefaultJobLocation");
            // DispatchQueue is read from settings first because its new value is what the user
            // control receives before its own refresh.
            ucRemoteMonitor.DispatchQueue = DispatchQueue;
            ucRemoteMonitor.RefreshAll();
        }
        #endregion
        #region Events
        private void OpenQueueFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            try
            {
                // Any exception from opening the folder is shown in an error dialog and logged
                // instead of leaving the click handler.
                BackwardCompatibleFactory.ProcessStart(DispatchQueue);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening Queue Folder");
                Logger.LogError("OpenQueueFolder_Click", ex);
            }
        }
        private void OpenJobsFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            try
            {
                // Handled the same way as the queue folder, with its own dialog text and log
                // source.
                BackwardCompatibleFactory.ProcessStart(DefaultJobFolder);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening Job Folder");
                Logger.LogError("OpenJobsFolder_Click", ex);
            }
        }
        private void Refresh_Click(object sender, RoutedEventArgs e)
        {
            RefreshAll();
        }
        #endregion
        #region Constructor
        public ServerMonitor()
        {
            InitializeComponent();
            DataContext = this;

        }
        #endregion
    }
}
