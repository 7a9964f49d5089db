/*
 * A dockable Revit page that shows and edits the dispatch server's settings (queue folder, global
 * priority, email account, administrator email) and starts or stops the server. RefreshAll copies
 * stored app settings into dependency properties, which the page binds to because DataContext is
 * the page itself. Each edit handler saves through SettingTools and then calls RefreshAll, so the
 * properties always come back from the saved values. Start and stop replace ExtApp.thisApp.Server,
 * write a request into m_Handler and raise m_ExEvent, so both fields must be assigned before
 * either runs.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using static GarbeRen.Common.DispatchTools;

namespace GarbeRen.Revit.Views
{
    public partial class ServerPanel : Page, Autodesk.Revit.UI.IDockablePaneProvider
    {
        /// <summary>
        /// Revit calls this when the pane is registered; the page itself becomes the pane content
        /// and opens docked on the right.
        /// </summary>
        public void SetupDockablePane(Autodesk.Revit.UI.DockablePaneProviderData data)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(SetupDockablePane)));
            data.FrameworkElement = this;
            data.InitialState = new Autodesk.Revit.UI.DockablePaneState();
            data.InitialState.DockPosition = Autodesk.Revit.UI.DockPosition.Right;
        }

        /// <summary>
        /// Neither field is set in this class, and start and stop dereference both without a null
        /// check. The request value is written just before Raise each time.
        /// </summary>
        public ServerPanelHandler m_Handler = null;
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent = null;

        /// <summary>
        /// Only RefreshAll sets this, from the DispatchQueueFolder setting. The folder button saves
        /// the setting first and then refreshes.
        /// </summary>
        public static readonly DependencyProperty DispatchQueueProperty = DependencyProperty.Register("DispatchQueue", typeof(string), typeof(ServerPanel));
        public string DispatchQueue
        {
            get { return (string)GetValue(DispatchQueueProperty); }
            set { SetValue(DispatchQueueProperty, value); }
        }

        public static readonly DependencyProperty EmailSettingsProperty = DependencyProperty.Register("EmailSettings", typeof(string), typeof(ServerPanel));
        public string EmailSettings
        {
            get { return (string)GetValue(EmailSettingsProperty); }
            set { SetValue(EmailSettingsProperty, value); }
        }

        /// <summary>
        /// Set true on start and false on stop. While true, StartServerCommand_CanExecute returns
        /// false.
        /// </summary>
        public static readonly DependencyProperty IsOnProperty = DependencyProperty.Register("IsOn", typeof(bool), typeof(ServerPanel));
        public bool IsOn
        {
            get { return (bool)GetValue(IsOnProperty); }
            set { SetValue(IsOnProperty, value); }
        }

        public static readonly DependencyProperty IsProcessingProperty = DependencyProperty.Register("IsProcessing", typeof(bool), typeof(ServerPanel));
        public bool IsProcessing
        {
            get { return (bool)GetValue(IsProcessingProperty); }
            set { SetValue(IsProcessingProperty, value); }
        }

        /// <summary>
        /// Written as a side effect of StartServerCommand_CanExecute, so it changes whenever WPF
        /// re-queries the command.
        /// </summary>
        public static readonly DependencyProperty DispatchQueueMessageProperty = DependencyProperty.Register("DispatchQueueMessage", typeof(string), typeof(ServerPanel));
        public string DispatchQueueMessage
        {
            get { return (string)GetValue(DispatchQueueMessageProperty); }
            set { SetValue(DispatchQueueMessageProperty, value); }
        }

        /// <summary>
        /// Maps each GlobalPriority value to a display string. The constructor fills it from
        /// DictGlobalPriority, which comes in through the static import of DispatchTools.
        /// </summary>
        public static DependencyProperty GlobalPriorityProperty = DependencyProperty.Register("GlobalPriority", typeof(Dictionary<GlobalPriority, string>), typeof(ServerPanel));

        public Dictionary<GlobalPriority, string> GlobalPriority
        {
            get { return (Dictionary<GlobalPriority, string>)GetValue(GlobalPriorityProperty); }
            set { SetValue(GlobalPriorityProperty, value); }
        }

        public static DependencyProperty SelGlobalPriorityProperty = DependencyProperty.Register("SelGlobalPriority", typeof(GlobalPriority), typeof(ServerPanel));

        /// <summary>
        /// Persisted as the enum's integer text under the GlobalPriority setting, and read back
        /// through an int cast.
        /// </summary>
        public GlobalPriority SelGlobalPriority
        {
            get { return (GlobalPriority)(int)GetValue(SelGlobalPriorityProperty); }
            set { SetValue(SelGlobalPriorityProperty, value); }
        }

        /// <summary>
        /// Every change to ServerAdministratorEmail goes through OnServerAdministratorEmailChanged.
        /// That includes the assignment inside RefreshAll.
        /// </summary>
        public static readonly DependencyProperty ServerAdministratorEmailProperty = DependencyProperty.Register("ServerAdministratorEmail", typeof(string), typeof(ServerPanel), new FrameworkPropertyMetadata(new PropertyChangedCallback(ServerPanel.OnServerAdministratorEmailChanged)));
        public static readonly DependencyProperty AdministratorEmailMessageProperty = DependencyProperty.Register("AdministratorEmailMessage", typeof(string), typeof(ServerPanel));

        public string ServerAdministratorEmail
        {
            get { return (string)GetValue(ServerAdministratorEmailProperty); }
            set { SetValue(ServerAdministratorEmailProperty, value); }
        }

        public string AdministratorEmailMessage
        {
            get { return (string)GetValue(AdministratorEmailMessageProperty); }
            set { SetValue(AdministratorEmailMessageProperty, value); }
        }

        /// <summary>
        /// A null new value does nothing and leaves the message as it was. An invalid address sets
        /// the message and is not saved. A valid one clears the message and is written back to the
        /// ServerAdministratorEmail setting, even when it was just read from that setting.
        /// </summary>
        private static void OnServerAdministratorEmailChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(OnServerAdministratorEmailChanged)));
            var controlContainer = d as ServerPanel; if (controlContainer != null)
            {
                var myVar = e.NewValue as string;
                if (myVar != null)
                {
                    if (Tools.ValidateEmailAddress(myVar) == false)
                    {
                        controlContainer.AdministratorEmailMessage = "Invalid email address.";
                    }
                    else
                    {
                        controlContainer.AdministratorEmailMessage = "";
                        SettingTools.SaveAppSetting("ServerAdministratorEmail", controlContainer.ServerAdministratorEmail);
                    }
                }
            }
        }

        /// <summary>
        /// The constructor has already refreshed once. This second refresh picks up settings
        /// changed after construction.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(Page_Loaded)));
            this.RefreshAll();
        }

        /// <summary>
        /// The GlobalPriority setting is text converted with the VisualBasic ToInteger and cast to
        /// the enum. The administrator email is assigned last, so its change callback runs after
        /// the other values are in place.
        /// </summary>
        public void RefreshAll()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(RefreshAll)));
            // DispatchQueue
            this.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
            // GlobalPriority
            this.SelGlobalPriority = (GlobalPriority)Conversions.ToInteger(SettingTools.GetAppSetting("GlobalPriority"));
            // Email
            this.EmailSettings = SettingTools.GetAppSetting("EmailServerName") + ", " + SettingTools.GetAppSetting("EmailPort") + ", " + SettingTools.GetAppSetting("EmailAddress") + ", " + SettingTools.GetAppSetting("EmailUseSSL");
            // ServerAdministratorEmail
            this.ServerAdministratorEmail = SettingTools.GetAppSetting("ServerAdministratorEmail");
        }

        /// <summary>
        /// The folder dialog result is saved only on OK. RefreshAll runs even on cancel or a failed
        /// save, so DispatchQueue always shows what is stored. A failed save shows the exception
        /// text with a hint to run Revit as administrator and logs the error.
        /// </summary>
        private void DispatchQueue_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(DispatchQueue_Click)));
            System.Windows.Forms.FolderBrowserDialog folderDialog = new();
            if (folderDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                try
                {
                    SettingTools.SaveAppSetting("DispatchQueueFolder", folderDialog.SelectedPath);
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message + "\r\n\r\nTry opening Revit using 'Run as administrator'.", "GarbeRen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    Logger.LogError(nameof(DispatchQueue_Click), ex);
                }
            }
            this.RefreshAll();
        }

        private void EmailSettings_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(EmailSettings_Click)));
            // SSL defaults to false when the stored value is empty or cannot be converted. A
            // conversion failure is only logged as a warning.
            bool useEmailUseSSL = false;
            try
            {
                var myVar = SettingTools.GetAppSetting("EmailUseSSL");
                if (string.IsNullOrEmpty(myVar) == false) useEmailUseSSL = Conversions.ToBoolean(myVar);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            Common.Views.EmailSettings dialog = new(SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"), SettingTools.GetAppSetting("EmailAddress"), SettingTools.GetAppSetting("EmailPassword"), useEmailUseSSL);
            // On OK the five values are saved one after another. If one save throws, the ones
            // before it stay saved and the rest are skipped. UseSSL is stored as the text of the
            // bool, which the ToBoolean call above reads back.
            if (dialog.ShowDialog() == true)
            {
                try
                {
                    SettingTools.SaveAppSetting("EmailServerName", dialog.ServerName);
                    SettingTools.SaveAppSetting("EmailPort", dialog.Port);
                    SettingTools.SaveAppSetting("EmailAddress", dialog.EmailAddress);
                    SettingTools.SaveAppSetting("EmailPassword", dialog.EmailPassword);
                    SettingTools.SaveAppSetting("EmailUseSSL", dialog.UseSSL.ToString());
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message + "\r\n\r\nTry opening Revit using 'Run as administrator'.", "GarbeRen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    Logger.LogError(nameof(EmailSettings_Click), ex);
                }
            }
            this.RefreshAll();
        }

        private void Stop_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(Stop_Click)));
            this.StopServer();
        }

        /// <summary>
        /// IsOn drops first, then the server object is stopped and released, and the stop request
        /// goes out through the external event. Any exception in these steps, including an unset
        /// handler or event, is logged as a warning rather than thrown.
        /// </summary>
        public void StopServer()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(StopServer)));
            try
            {
                this.IsOn = false;
                if (ExtApp.thisApp.Server is object) ExtApp.thisApp.Server.StopServer();
                ExtApp.thisApp.Server = null;
                this.m_Handler.request = ServerPanelRequest.StopServer;
                this.m_ExEvent.Raise();
                // When the queue folder is missing, file cleanup is skipped, but the server has
                // already been stopped above.
                if (Directory.Exists(this.DispatchQueue) == false) return;
                var di = new DirectoryInfo(this.DispatchQueue);
                // The second argument is false here and true in StartServerCommand_Execute.
                var diSession = GetServerSessionDispatchDir(di, false);
                if (diSession.Exists)
                {
                    foreach (var fi in diSession.GetFiles())
                    {
                        // Each file moves back to the queue root under its own name.
                        // FileInfo.MoveTo throws if a file of that name already exists there; such
                        // files are logged and left in the session folder.
                        try { fi.MoveTo(di.FullName + "\\" + fi.Name); }
                        catch (Exception ex) { Logger.LogWarning(ex); }
                    }
                    // The session folder is deleted recursively, and only when no files remain
                    // after the moves.
                    if (diSession.GetFiles().Length == 0) diSession.Delete(true);
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        private void CbGlobalPriority_DropDownClosed(object sender, EventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(CbGlobalPriority_DropDownClosed)));
            // The selected value is converted to an int, so an enum value of 2 is saved as the
            // text "2".
            this.SelGlobalPriority = (GlobalPriority)Conversions.ToInteger(CbGlobalPriority.SelectedValue);
            SettingTools.SaveAppSetting("GlobalPriority", Conversions.ToString((int)this.SelGlobalPriority));
        }

        public ICommand StartServerCommand
        {
            get
            {
                // Each read of the property builds a new RelayCommand around the same two methods.
                return new RelayCommand(StartServerCommand_Execute, StartServerCommand_CanExecute);
            }
        }

        /// <summary>
        /// The checks run in order: already on, then no folder, then a missing folder. Only the
        /// last two set a message, and success clears it.
        /// </summary>
        private bool StartServerCommand_CanExecute(object obj)
        {
            if (this.IsOn)
            {
                return false;
            }
            else if (string.IsNullOrEmpty(this.DispatchQueue))
            {
                this.DispatchQueueMessage = "Please specify Dispatch Queue.";
                return false;
            }
            else if (Directory.Exists(this.DispatchQueue) == false)
            {
                this.DispatchQueueMessage = "Dispatch Queue folder does not exist.";
                return false;
            }
            else
            {
                this.DispatchQueueMessage = "";
                return true;
            }
        }

        private void StartServerCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ServerPanel), nameof(StartServerCommand_Execute)));
            // IsOn is set before the try block, so it stays true even if creating the server
            // throws.
            this.IsOn = true;
            try
            {
                if (string.IsNullOrEmpty(this.ServerAdministratorEmail)) SettingTools.SaveAppSetting("ServerAdministratorEmail", this.ServerAdministratorEmail);
                var diDispatch = new DirectoryInfo(DispatchQueue);
                var diSession = GetServerSessionDispatchDir(diDispatch, true);
                // The server is built over the queue folder itself, not the session subfolder.
                ExtApp.thisApp.Server = Server.Create(new DirectoryInfo(this.DispatchQueue), ServerType.GarbeRen_Dispatch_Manager);
                this.m_Handler.request = ServerPanelRequest.StartServer;
                this.m_ExEvent.Raise();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        public ServerPanel()
        {
            InitializeComponent();
            this.DispatchQueueMessage = "";
            // RefreshAll runs before the priority dictionary and DataContext are assigned. Setting
            // DataContext last lets bindings resolve against properties that are already filled.
            this.RefreshAll();
            this.GlobalPriority = new Dictionary<GlobalPriority, string>();
            this.GlobalPriority = DictGlobalPriority;
            this.DataContext = this;
        }
    }
}
