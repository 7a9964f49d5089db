Imports System.Windows
Imports GarbeRen.Common
Imports GarbeRen.Common.Views

Namespace Views
''' <summary>
''' The settings MySettings holds, filled from My.MySettings. The caller reads them back and saves
''' them when ShowDialog returns True. The mail server is edited in GarbeRen.Common's EmailSettings.
''' </summary>
Public Class Settings
    Public Property IsAutoCAD As Boolean
    Public Property IsRevit As Boolean
    Public Property DispatchQueueFolder As String
    Public Property DefaultJobLocation As String
    Public Property DefaultOutputDWF As Boolean
    Public Property DefaultOutputDWFx As Boolean
    Public Property DefaultOutputPDF As Boolean
    Public Property DefaultNotifyEmailAddress As String
    Public Property SendNewJobEmail As Boolean
    Public Property EmailServerName As String
    Public Property EmailPort As String
    Public Property EmailAddress As String
    Public Property EmailPassword As String
    Public Property EmailUseSSL As Boolean

    Public Sub New()
        InitializeComponent()

        With My.MySettings.Default
            IsAutoCAD = .GarbeRenPlatform = GarbeRenPlatform.AutoCAD
            IsRevit = .GarbeRenPlatform = GarbeRenPlatform.Revit
            DispatchQueueFolder = .DispatchQueueFolder
            DefaultJobLocation = .DefaultJobLocation
            DefaultOutputDWF = .DefaultOutputDWF
            DefaultOutputDWFx = .DefaultOutputDWFx
            DefaultOutputPDF = .DefaultOutputPDF
            DefaultNotifyEmailAddress = .DefaultNotifyEmailAddress
            SendNewJobEmail = .SendNewJobEmail
            EmailServerName = .EmailServerName
            EmailPort = .EmailPort
            EmailAddress = .EmailAddress
            EmailPassword = .EmailPassword
            EmailUseSSL = .EmailUseSSL
        End With

        DataContext = Me
    End Sub

    Private Sub EmailSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New EmailSettings(EmailServerName, EmailPort, EmailAddress, EmailPassword, EmailUseSSL) With {.Owner = Me}
        If frm.ShowDialog().GetValueOrDefault(False) Then
            EmailServerName = frm.ServerName
            EmailPort = frm.Port
            EmailAddress = frm.EmailAddress
            EmailPassword = frm.EmailPassword
            EmailUseSSL = frm.UseSSL
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
End Namespace
