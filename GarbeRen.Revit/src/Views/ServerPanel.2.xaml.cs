/*
 * Backs a dockable WPF pane in Revit where the user sets up and runs a dispatch-queue server. The
 * dependency properties hold values read from app settings by RefreshAll, which the constructor,
 * the Loaded handler and both settings-dialog handlers call so the pane shows what was stored.
 * Starting and stopping go through StartServerCommand and StopServer. Each sets IsOn, creates or
 * stops the Server held on ExtApp.thisApp, then writes a request into m_Handler and raises
 * m_ExEvent, so both fields must be set before either path runs. Stopping also moves the session
 * folder's files back into the queue folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views;

/// <summary>
/// Interaction logic for ServerPanel.xaml
/// </summary>
public partial class ServerPanel : IDockablePaneProvider
{
    /// <summary>
    /// Receives the ServerPanelRequest that start and stop write just before m_ExEvent.Raise(), so
    /// the request must be set first.
    /// </summary>
    public ServerPanelHandler? m_Handler;
    public ExternalEvent? m_ExEvent;

    /// <summary>
    /// Supplies this control as the pane's content and docks it on the left when first shown.
    /// </summary>
    public void SetupDockablePane(DockablePaneProviderData data)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(SetupDockablePane)}");

        data.FrameworkElement = this;
        data.InitialState = new DockablePaneState();
        data.InitialState.DockPosition = DockPosition.Left;
    }

    /// <summary>
    /// Folder path of the dispatch queue, loaded from the DispatchQueueFolder setting and checked
    /// by StartServerCommand_CanExecute.
    /// </summary>
    public static readonly DependencyProperty DispatchQueueProperty = DependencyProperty.Register("DispatchQueue", typeof(string), typeof(ServerPanel));

    public string DispatchQueue
    {
        get => (string)GetValue(DispatchQueueProperty);
        set => SetValue(DispatchQueueProperty, value);
    }

    public static readonly DependencyProperty EmailSettingsProperty = DependencyProperty.Register("EmailSettings", typeof(string), typeof(ServerPanel));

    public string EmailSettings
    {
        get => (string)GetValue(EmailSettingsProperty);
        set => SetValue(EmailSettingsProperty, value);
    }

    /// <summary>
    /// True while the server is running. It blocks StartServerCommand_CanExecute and is cleared
    /// first thing in StopServer.
    /// </summary>
    public static readonly DependencyProperty IsOnProperty = DependencyProperty.Register("IsOn", typeof(bool), typeof(ServerPanel));

    public bool IsOn
    {
        get => (bool)GetValue(IsOnProperty);
        set => SetValue(IsOnProperty, value);
    }

    public static readonly DependencyProperty IsProcessingProperty = DependencyProperty.Register("IsProcessing", typeof(bool), typeof(ServerPanel));

    public bool IsProcessing
    {
        get => (bool)GetValue(IsProcessingProperty);
        set => SetValue(IsProcessingProperty, value);
    }

    public static readonly DependencyProperty DispatchQueueMessageProperty = DependencyProperty.Register("DispatchQueueMessage", typeof(string), typeof(ServerPanel));

    public string DispatchQueueMessage
    {
        get => (string)GetValue(DispatchQueueMessageProperty);
        set => SetValue(DispatchQueueMessageProperty, value);
    }

    /// <summary>
    /// Maps priority values to display text, filled from DispatchTools.DictGlobalPriority in the
    /// constructor.
    /// </summary>
    public static DependencyProperty GlobalPriorityProperty = DependencyProperty.Register("GlobalPriority", typeof(Dictionary<GlobalPriority, string>), typeof(ServerPanel));

    public Dictionary<GlobalPriority, string> GlobalPriority
    {
        get => (Dictionary<GlobalPriority, string>)GetValue(GlobalPriorityProperty);
        set => SetValue(GlobalPriorityProperty, value);
    }

    public static DependencyProperty SelGlobalPriorityProperty = DependencyProperty.Register("SelGlobalPriority", typeof(GlobalPriority), typeof(ServerPanel));

    public GlobalPriority SelGlobalPriority
    {
        get => (GlobalPriority)GetValue(SelGlobalPriorityProperty);
        set => SetValue(SelGlobalPriorityProperty, value);
    }


    /// <summary>
    /// Registered with a change callback, so every assignment, including the one in RefreshAll, is
    /// validated and saved.
    /// </summary>
    public static readonly DependencyProperty ServerAdministratorEmailProperty =
            DependencyProperty.Register("ServerAdministratorEmail", typeof(string), typeof(ServerPanel),
                new FrameworkPropertyMetadata(OnServerAdministratorEmailChanged));

    public string ServerAdministratorEmail
    {
        get => (string)GetValue(ServerAdministratorEmailProperty);
        set => SetValue(ServerAdministratorEmailProperty, value);
    }

    public static readonly DependencyProperty AdministratorEmailMessageProperty = DependencyProperty.Register("AdministratorEmailMessage", typeof(string), typeof(ServerPanel));

    public string AdministratorEmailMessage
    {
        get => (string)GetValue(AdministratorEmailMessageProperty);
        set => SetValue(AdministratorEmailMessageProperty, value);
    }

    /// <summary>
    /// Runs on each value change. An invalid address shows a message and is not saved. A valid one
    /// clears the message and is written back to settings. A null new value fails the string
    /// pattern, so nothing changes.
    /// </summary>
    private static void OnServerAdministratorEmailChanged(DependencyObject? d, DependencyPropertyChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(OnServerAdministratorEmailChanged)}");

        if (d is ServerPanel sp)
            if (e.NewValue is string email)
                if (!Tools.ValidateEmailAddress(email))
                    sp.AdministratorEmailMessage = "Invalid email address.";
                else
                {
                    sp.AdministratorEmailMessage = "";
                    // Inside the callback the property already holds the new value, so saving it
                    // stores e.NewValue.
                    SettingTools.SaveAppSetting("ServerAdministratorEmail", sp.ServerAdministratorEmail);
                }
    }

    /// <summary>
    /// RefreshAll runs before DataContext is assigned, so the bindings pick up the loaded values
    /// once they attach.
    /// </summary>
    public ServerPanel()
    {
        InitializeComponent();

        DispatchQueueMessage = "";
        RefreshAll();

        GlobalPriority = [];
        // Replaces the empty dictionary set just above. The explicit cast throws if
        // DictGlobalPriority is not a Dictionary<GlobalPriority, string> at runtime.
        GlobalPriority = (Dictionary<GlobalPriority, string>)DispatchTools.DictGlobalPriority;

        // Makes the pane's bindings resolve against its own dependency properties.
        DataContext = this;
    }

    private void Page_Loaded(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(Page_Loaded)}");

        RefreshAll();
    }

    /// <summary>
    /// Reloads every displayed value from settings, so the pane matches what was actually stored.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(RefreshAll)}");

        DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
        // The setting holds the enum's integer as text, as written by
        // CbGlobalPriority_DropDownClosed; for example "2" becomes (GlobalPriority)2.
        SelGlobalPriority = (GlobalPriority)Convert.ToInt32(SettingTools.GetAppSetting("GlobalPriority"));
        // Builds a one-line summary for display, leaving out the password. For example server
        // "mail", port "25" and SSL "False" give "mail, 25, <address>, False".
        EmailSettings =
            $"{SettingTools.GetAppSetting("EmailServerName")}, " +
            $"{SettingTools.GetAppSetting("EmailPort")}, " +
            $"{SettingTools.GetAppSetting("EmailAddress")}, " +
            $"{SettingTools.GetAppSetting("EmailUseSSL")}";
        ServerAdministratorEmail = SettingTools.GetAppSetting("ServerAdministratorEmail");
    }

    private void DispatchQueue_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(DispatchQueue_Click)}");

        // Uses the WinForms folder picker and stores only a path the user confirmed with OK.
        System.Windows.Forms.FolderBrowserDialog dialog = new();
        if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
            try
            {
                SettingTools.SaveAppSetting("DispatchQueueFolder", dialog.SelectedPath);
            }
            catch (Exception ex)
            {
                // A failed save is reported to the user and logged, and the previous value stays
                // in place.
                System.Windows.Forms.MessageBox.Show($"{ex.Message}\r\n\r\nTry opening Revit using 'Run as administrator'.", "GarbeRen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                Logger.LogError($"{nameof(DispatchQueue_Click)}", ex);
            }
        }
        // Runs after cancel or failure too, so the display always reflects the stored folder.
        RefreshAll();
    }

    private void EmailSettings_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(EmailSettings_Click)}");

        // Stays false when the setting is empty or can't be parsed. Convert.ToBoolean reads the
        // "True"/"False" text that is saved below from bool.ToString.
        bool use_ssl = false;
        try
        {
            string value = SettingTools.GetAppSetting("EmailUseSSL");
            if (!string.IsNullOrEmpty(value))
                use_ssl = Convert.ToBoolean(value);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }

        Common.Views.EmailSettings dlg = new(
            SettingTools.GetAppSetting("EmailServerName"),
            SettingTools.GetAppSetting("EmailPort"),
            SettingTools.GetAppSetting("EmailAddress"),
            SettingTools.GetAppSetting("EmailPassword"),
            use_ssl
        );

        // ShowDialog returns bool?, so comparing with true leaves out both false and null.
        if (dlg.ShowDialog() == true)
        {
            try
            {
                // Saved one after another. An exception stops the remaining saves, while the
                // earlier ones stay stored.
                SettingTools.SaveAppSetting("EmailServerName", dlg.ServerName);
                SettingTools.SaveAppSetting("EmailPort", dlg.Port);
                SettingTools.SaveAppSetting("EmailAddress", dlg.EmailAddress);
                SettingTools.SaveAppSetting("EmailPassword", dlg.EmailPassword);
                SettingTools.SaveAppSetting("EmailUseSSL", dlg.UseSSL.ToString());
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show($"{ex.Message}\r\n\r\nTry opening Revit using 'Run as administrator'.", "GarbeRen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                Logger.LogError($"{nameof(EmailSettings_Click)}", ex);
            }
        }
        RefreshAll();
    }

    private void Stop_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(Stop_Click)}");

        StopServer();
    }

    /// <summary>
    /// Order: clear IsOn, stop and drop the server, raise the stop request, then return the session
    /// files to the queue. One try block covers everything, so a failure at any step skips the rest
    /// and is only logged.
    /// </summary>
    public void StopServer()
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(StopServer)}");

        try
        {
            IsOn = false;
            if (ExtApp.thisApp.Server != null)
                ExtApp.thisApp.Server.StopServer();
            ExtApp.thisApp.Server = null;

            m_Handler!.request = ServerPanelRequest.StopServer;
            m_ExEvent!.Raise();

            if (Directory.Exists(DispatchQueue))
            {
                DirectoryInfo dirDispatchQueue = new(DispatchQueue);
                // The session folder is found under the queue folder, and its Exists flag is
                // checked before any files are moved.
                DirectoryInfo di =
                    Common.DispatchTools.GetServerSessionDispatchDir(dirDispatchQueue, false);
                if (di.Exists)
                {
                    FileInfo[] files = di.GetFiles();
                    bool all_moved = true;
                    for (int i = 0; i < files.Length; i++)
                    {
                        FileInfo file_info = files[i];
                        try
                        {
                            // Each file goes to the queue root under the same name.
                            // FileInfo.MoveTo throws if a file with that name is already there,
                            // and that counts as a failed move.
                            file_info.MoveTo(Path.Combine(dirDispatchQueue.FullName, file_info.Name));
                        }
                        catch (Exception ex)
                        {
                            all_moved = false;
                            Logger.LogWarning(ex);
                        }
                    }
                    // The session folder is deleted recursively only when every file was moved,
                    // so any file whose move failed above is kept.
                    if (all_moved)
                        di.Delete(true);
                }
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// Saves the selection as its integer text each time the drop-down closes, even when the choice
    /// is unchanged.
    /// </summary>
    private void CbGlobalPriority_DropDownClosed(object sender, EventArgs e)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(CbGlobalPriority_DropDownClosed)}");

        SelGlobalPriority = (GlobalPriority)Convert.ToInt32(CbGlobalPriority.SelectedValue);
        SettingTools.SaveAppSetting("GlobalPriority", Convert.ToString((int)SelGlobalPriority));
    }

    public System.Windows.Input.ICommand StartServerCommand
    {
        // Each read builds a new RelayCommand bound to the two methods below.
        get => new RelayCommand(new Action<object>(StartServerCommand_Execute), new Predicate<object>(StartServerCommand_CanExecute));
    }

    /// <summary>
    /// Besides returning the answer, it sets DispatchQueueMessage. An empty path shows "Please
    /// specify…". A missing folder shows "does not exist". When IsOn is true it returns false and
    /// leaves the message as it was.
    /// </summary>
    private bool StartServerCommand_CanExecute(object obj)
    {
        if (IsOn)
            return false;
        else if (string.IsNullOrEmpty(DispatchQueue))
        {
            DispatchQueueMessage = "Please specify Dispatch Queue.";
            return false;
        }
        else if (!Directory.Exists(DispatchQueue))
        {
            DispatchQueueMessage = "Dispatch Queue folder does not exist.";
            return false;
        }

        DispatchQueueMessage = "";
        return true;
    }

    private void StartServerCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(ServerPanel)}.{nameof(StartServerCommand_Execute)}");

        // IsOn is set before anything else, so CanExecute refuses a second start while this one
        // runs.
        IsOn = true;

        try
        {
            if (string.IsNullOrEmpty(ServerAdministratorEmail))
                SettingTools.SaveAppSetting("ServerAdministratorEmail", ServerAdministratorEmail);

            DirectoryInfo di = new(DispatchQueue);
            // The session folder under the queue is prepared before the server is created.
            DispatchTools.GetServerSessionDispatchDir(di, true);

            // Stored on ExtApp.thisApp so StopServer can reach and stop it.
            ExtApp.thisApp.Server = Server.Create(new DirectoryInfo(DispatchQueue), ServerType.Revit);

            // The request is written before Raise so the handler reads StartServer.
            m_Handler!.request = ServerPanelRequest.StartServer;
            m_ExEvent!.Raise();
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }
}
