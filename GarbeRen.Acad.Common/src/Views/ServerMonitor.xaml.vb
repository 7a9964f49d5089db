' Backs a WPF window that shows the dispatch queue folder and the default job folder read from the
' AutoCAD settings, and that hosts a remote monitor control. RefreshAll reloads both paths, passes
' the queue path to the child control and then has the control refresh itself. The two buttons
' open their folder through the shell, and any failure is logged and shown in a warning box
' instead of being thrown. Closing the window sets the running flag on psServer to False.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GarbeRen.Logging
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Views
''' <summary>
''' Interaction logic for ServerMonitor.xaml
''' </summary>
Public Class ServerMonitor

  Public Shared ReadOnly DispatchQueueProperty As DependencyProperty _
      = DependencyProperty.Register("DispatchQueue", GetType(String), GetType(ServerMonitor))
  Public Property DispatchQueue As String
    Get
      Return CStr(GetValue(DispatchQueueProperty))
    End Get
    Set(value As String)
      SetValue(DispatchQueueProperty, value)
    End Set
  End Property

  Public Shared ReadOnly DefaultJobFolderProperty As DependencyProperty _
      = DependencyProperty.Register("DefaultJobFolder", GetType(String), GetType(ServerMonitor))
  Public Property DefaultJobFolder As String
    Get
      Return CStr(GetValue(DefaultJobFolderProperty))
    End Get
    Set(value As String)
      SetValue(DefaultJobFolderProperty, value)
    End Set
  End Property

  Public Sub RefreshAll()
    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(RefreshAll)} START", Nothing)

    DispatchQueue = GetAcadSetting(ServerSectionName, DispatchQueueFolderSettingName)
    DefaultJobFolder = GetAcadSetting(ServerSectionName, DefaultJobLocationSettingName)
    ' The child control gets the queue path before its own RefreshAll runs, so that refresh uses
    ' the path just read.
    ucRemoteMonitor.DispatchQueue = DispatchQueue
    ucRemoteMonitor.RefreshAll()

    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(RefreshAll)} END", Nothing)
  End Sub

  Private Sub OpenQueueFolder_Click(sender As Object, e As RoutedEventArgs)
    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(OpenQueueFolder_Click)} START", Nothing)

    Try
      LogService._logger.LogDebug($"{NameOf(OpenQueueFolder_Click)}",
                                  New Dictionary(Of String, String) From {
        {"DispatchQueue", DispatchQueue}
      })
      ' With UseShellExecute True, the shell opens the path in its default handler, such as a file
      ' browser for a folder.
      Dim psi As New ProcessStartInfo(DispatchQueue) With {.UseShellExecute = True}
      Process.Start(psi)
    Catch ex As Exception
      LogService._logger.LogError($"Error in {NameOf(OpenQueueFolder_Click)}", ex)
      MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Try

    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(OpenQueueFolder_Click)} END", Nothing)
  End Sub

  Private Sub OpenJobsFolder_Click(sender As Object, e As RoutedEventArgs)
    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(OpenJobsFolder_Click)} START", Nothing)

    Try
      LogService._logger.LogDebug($"{NameOf(OpenJobsFolder_Click)}",
                                  New Dictionary(Of String, String) From {
        {"DefaultJobFolder", DefaultJobFolder}
      })
      ' Works the same way as the queue folder button, but uses the default job folder path.
      Dim psi As New ProcessStartInfo(DefaultJobFolder) With {.UseShellExecute = True}
      Process.Start(psi)
    Catch ex As Exception
      LogService._logger.LogError($"Error in {NameOf(OpenJobsFolder_Click)}", ex)
      MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Try

    LogService._logger.LogInformation($"{NameOf(ServerMonitor)}.{NameOf(OpenJobsFolder_Click)} END", Nothing)
  End Sub

  Private Sub Window_Closed(sender As Object, e As EventArgs)
    ' Clearing this flag on close records that the remote monitor window is no longer open.
    psServer.TortetorRemoteMonitorRunning = False
  End Sub

  Public Sub New()

    InitializeComponent()

    DataContext = Me

  End Sub

End Class
End Namespace
