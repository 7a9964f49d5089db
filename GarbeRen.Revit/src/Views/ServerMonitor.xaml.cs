/*
 * Shows two folder paths read from app settings and passes the dispatch queue path on to an
 * embedded remote-monitor control. RefreshAll reloads both settings and then refreshes that
 * control; the open-folder buttons launch whatever path the last refresh read.
 */
using System;
using System.Windows;
using GarbeRen.Common.Views;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for ServerMonitor.xaml
    /// </summary>
    public partial class ServerMonitor
    {
        public static readonly DependencyProperty DispatchQueueProperty =
            DependencyProperty.Register(nameof(DispatchQueue), typeof(string), typeof(ServerMonitor));

        public static readonly DependencyProperty DefaultJobFolderProperty =
            DependencyProperty.Register(nameof(DefaultJobFolder), typeof(string), typeof(ServerMonitor));

        public string DispatchQueue
        {
            get => (string)GetValue(DispatchQueueProperty);
            set => SetValue(DispatchQueueProperty, value);
        }

        public string DefaultJobFolder
        {
            get => (string)GetValue(DefaultJobFolderProperty);
            set => SetValue(DefaultJobFolderProperty, value);
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Clears the app-level reference to this window; closing is never cancelled here.
            ExtApp.thisApp.ServerMonitor = null;
        }

        public void RefreshAll()
        {
            Logger.LogDebug($"{nameof(ServerMonitor)}.{nameof(RefreshAll)}");

            // Both paths are reread on every refresh, and the queue path is copied to the child
            // control before its own RefreshAll so it refreshes with the new value.
            DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
            DefaultJobFolder = SettingTools.GetAppSetting("DefaultJobLocation");

            ucRemoteMonitor.DispatchQueue = DispatchQueue;
            ucRemoteMonitor.RefreshAll();
        }

        private void Refresh_Click(object sender, RoutedEventArgs e) => RefreshAll();

        private void OpenQueueFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ServerMonitor)}.{nameof(OpenQueueFolder_Click)}");
            // Before any RefreshAll the path is unset; any failure is shown in an error dialog and
            // logged, and the exception does not leave the handler.
            try
            {
                BackwardCompatibleFactory.ProcessStart(DispatchQueue);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening Queue Folder");
                Logger.LogError($"{nameof(OpenQueueFolder_Click)}", ex);
            }
        }

        private void OpenJobsFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ServerMonitor)}.{nameof(OpenJobsFolder_Click)}");
            try
            {
                // Same handling as the queue folder: errors are shown and logged, not rethrown.
                BackwardCompatibleFactory.ProcessStart(DefaultJobFolder);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening Job Folder");
                Logger.LogError($"{nameof(OpenJobsFolder_Click)}", ex);
            }
        }

        public ServerMonitor()
        {
            InitializeComponent();
            // The window is its own DataContext so XAML binds to DispatchQueue and
            // DefaultJobFolder.
            DataContext = this;
        }
    }
}
