' Decides whether a command may start, given which other command is active, and warns the user
' with a message box when it may not. IsCommandAvailable records the active command, then asks
' PreviewDrawingTool for the answer only when that command is PolyPreview.
Imports System.Windows
Imports Autodesk.AutoCAD.Runtime

Namespace Models
    Public Class CommandAvailabilityStatus
        Public Property IsAvailable As Boolean = True
        Public Property ErrorMessage As String = ""
        ''' <summary>
        ''' The setter is private, so only IsCommandAvailable changes this value. Setting it to
        ''' PolyPreview also fills ErrorMessage.
        ''' </summary>
        Public Property CommandInActive As CommandInActive
            Get
                Return _CommandInActive
            End Get
            Private Set(value As CommandInActive)
                _CommandInActive = value
                If _CommandInActive = CommandInActive.PolyPreview Then ErrorMessage = "Poly Preview is currently active." & System.Environment.NewLine & "Please restore or cancel the Poly Preview before proceeding."
            End Set
        End Property
        Private _CommandInActive As CommandInActive

        ''' <summary>
        ''' For any active command other than PolyPreview, this returns IsAvailable unchanged, which
        ''' is True on a fresh instance. Nothing in this class sets IsAvailable back to True, so a
        ''' reused instance can keep an earlier False.
        ''' </summary>
        Public Function IsCommandAvailable(ByVal activeCommand As CommandInActive, ByVal isAlwaysUnavailable As Boolean) As Boolean
            Me.CommandInActive = activeCommand
            If Me.CommandInActive = CommandInActive.PolyPreview Then
                ' For PolyPreview, the decision goes to
                ' PreviewDrawingTool.IsOtherCommandExecutable, which receives the
                ' isAlwaysUnavailable flag and IsAvailable.
                PreviewDrawingTool.IsOtherCommandExecutable(isAlwaysUnavailable, IsAvailable)
            End If
            ' The warning shows whatever ErrorMessage holds at this point. That text is set only
            ' for PolyPreview.
            If Not IsAvailable Then ShowWarningMessage()
            Return IsAvailable
        End Function

        Private Sub ShowWarningMessage()
            MessageBox.Show(ErrorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Sub

    End Class
End Namespace
