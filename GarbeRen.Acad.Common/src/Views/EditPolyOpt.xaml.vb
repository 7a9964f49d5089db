' Dialog logic for editing a PolyOpt's list of conditions, each holding a rule string plus an
' origin handle and a destination handle, with rules checked against the spec file in lspecFile.
' The first condition is treated as the default: it alone may lack handles, and new conditions can
' be added only once it has both. Deleting a condition refreshes the poly option's label and
' regenerates the active drawing at once. The OK check validates every rule and handle and reports
' the first problem in ErrorMessage. OK then rewrites each rule through OptRule.GetRuleString and
' closes with a True dialog result.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Views
Public Class EditPolyOpt

#Region "Public Properties"
    ' poly options file name and path
    Public lspecFile As String

    ' Error message for user
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditPolyOpt))
    Public Property ErrorMessage As String
        Get
            Return CType(GetValue(ErrorMessageProperty), String)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PolyOptProperty As DependencyProperty =
        DependencyProperty.Register("PolyOpt", GetType(PolyOpt), GetType(EditPolyOpt))
    Public Property PolyOpt As PolyOpt
        Get
            Return GetValue(PolyOptProperty)
        End Get
        Set(value As PolyOpt)
            SetValue(PolyOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelCondProperty As DependencyProperty =
        DependencyProperty.Register("SelCond", GetType(PolyOptCond), GetType(EditPolyOpt))
    Public Property SelCond As PolyOptCond
        Get
            Return GetValue(SelCondProperty)
        End Get
        Set(value As PolyOptCond)
            SetValue(SelCondProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
        DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditPolyOpt))
    Public Property IsModalDialog As Boolean
        Get
            Return GetValue(IsModalDialogProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsModalDialogProperty, value)
        End Set
    End Property
#End Region

#Region "Button Command Definition"
    Public ReadOnly Property AddCondCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Only the first condition is inspected here. Until its origin and destination handles are
    ''' both set, no further condition can be added.
    ''' </summary>
    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        If PolyOpt Is Nothing Then Return False
        If String.IsNullOrEmpty(PolyOpt.Conditions(0).OriginHandle) OrElse
           String.IsNullOrEmpty(PolyOpt.Conditions(0).DestinationHandle) Then
            Return False
        End If

        Return True
    End Function

    Private Sub AddCondCommand_Execute()
        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(AddCondCommand_Execute)} START", Nothing)

        ' The new condition starts with an empty rule string and becomes SelCond, the selected
        ' condition.
        Dim poc As New PolyOptCond(PolyOpt, "")
        PolyOpt.Conditions.Add(poc)
        SelCond = poc

        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(AddCondCommand_Execute)} END", Nothing)
    End Sub

    Public ReadOnly Property DelCondCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Requiring more than one condition means a delete never empties the list, and
    ''' AddCondCommand_CanExecute relies on that when it reads Conditions(0).
    ''' </summary>
    Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
        If PolyOpt IsNot Nothing AndAlso (PolyOpt.Conditions.Count > 1) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The condition to remove arrives as the command parameter. RefreshPolyOptLabel is then called
    ''' for the PolyOpt and the active drawing is regenerated. The drawing therefore changes
    ''' immediately, even if the dialog is later cancelled.
    ''' </summary>
    Private Sub DelCondCommand_Execute(poc As PolyOptCond)
        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(DelCondCommand_Execute)} START", Nothing)

        PolyOpt.Conditions.Remove(poc)
        Call DwgTools.RefreshPolyOptLabel(PolyOpt, False, Nothing)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()

        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(DelCondCommand_Execute)} END", Nothing)
    End Sub

    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Runs two passes and stops at the first failure. In the first pass, every rule must be
    ''' non-empty and pass ValidRule. In the second, every condition after the first must have both
    ''' handles. For example, with three conditions whose rules are all valid but whose second lacks
    ''' DestinationHandle, the second pass fails at i = 2 with the Origin and Destination message.
    ''' ErrorMessage is cleared only when both passes succeed.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        Dim i As Integer
        Dim r As OptRule
        Dim rp As RulePart
        Dim condSel As PolyOptCond

        If PolyOpt Is Nothing Then Return False

        For Each cond As PolyOptCond In PolyOpt.Conditions
            If String.IsNullOrEmpty(cond.Rule) Then
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            End If

            r = New OptRule(lspecFile, cond.Rule)
            rp = r.ValidRule(lspecFile)
            If rp IsNot Nothing Then
                ErrorMessage = $"Rule error near ' {rp.DisplayText} '"
                Return False
            End If
        Next

        ' i counts from 1, so the first condition, which may have no handles, is the one skipped.
        i = 0
        For Each condSel In PolyOpt.Conditions
            i += 1
            If i = 1 Then
                ' Skip the default condition
            Else
                If String.IsNullOrEmpty(condSel.OriginHandle) OrElse
                    String.IsNullOrEmpty(condSel.DestinationHandle) Then
                    ErrorMessage = "Origin and Destination must be set."
                    Return False
                End If
            End If
        Next

        ErrorMessage = String.Empty
        Return True
    End Function

    Private Sub OkCommand_Execute()
        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(OkCommand_Execute)} START", Nothing)

        ' Each rule is replaced with OptRule's GetRuleString text before acceptance, so the caller
        ' reads rules in that form.
        For Each cond As PolyOptCond In PolyOpt.Conditions
            Dim r As New OptRule(lspecFile, cond.Rule)
            cond.Rule = r.GetRuleString
        Next

        Me.DialogResult = True
        Me.Close()

        _logger.LogInformation($"{NameOf(EditPolyOpt)}.{NameOf(OkCommand_Execute)} END", Nothing)
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closing without setting DialogResult makes ShowDialog return False. Conditions already
    ''' removed by DelCondCommand stay removed from the bound PolyOpt.
    ''' </summary>
    Private Sub CancelCommand_Execute()
        Me.Close()
    End Sub
#End Region


    ' Constructor
    Public Sub New()
        InitializeComponent()

        Me.DataContext = Me
    End Sub
End Class
End Namespace
