' Dialog logic for editing an ObjectOpt's primary rule and its Else If rule, each held as a string
' and checked against the spec file named in lspecFile. The two rule buttons open a RuleBuilder
' window seeded with the current string. They write the result back only when that window is
' accepted. The OK command's CanExecute check validates both rules and the Else If action, and
' leaves the reason for any failure in ErrorMessage. OK then rewrites both strings through
' OptRule.GetRuleString and closes with a True dialog result.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
Public Class EditObjectOpt

#Region " Public Vars "
    ' lspec file name and path
    Public lspecFile As String
#End Region

#Region " Subs and Functions "
    ''' <summary>
    ''' Shows the builder through AutoCAD's ShowModalWindow, seeded with an OptRule parsed from rl
    ''' and the option groups read from the spec file. A True result returns the builder's rule as
    ''' GetRuleString writes it. A False or empty result returns rl unchanged, so cancelling the
    ''' builder leaves the stored rule as it was.
    ''' </summary>
    Private Function BuildRule(rl As String) As String
        Dim ruleBuilder As New RuleBuilder(lspecFile)
        ruleBuilder.Rule = New OptRule(lspecFile, rl)

        ruleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(ruleBuilder) Then
            Return ruleBuilder.Rule.GetRuleString
        End If

        Return rl
    End Function
#End Region

#Region " Events "
    ''' <summary>
    ''' Both rule buttons share BuildRule and differ only in which ObjectOpt string they pass in and
    ''' overwrite.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(RuleBuilder_Click)} START", Nothing)

        ObjectOpt.Rule = BuildRule(ObjectOpt.Rule)

        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(RuleBuilder_Click)} END", Nothing)
    End Sub

    Private Sub ElseIfRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(ElseIfRuleBuilder_Click)} START", Nothing)

        ObjectOpt.ElseIfRule = BuildRule(ObjectOpt.ElseIfRule)

        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(ElseIfRuleBuilder_Click)} END", Nothing)
    End Sub

    Private Sub Ok()
        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(Ok)} START", Nothing)

        ' Both strings are replaced with the text that OptRule's GetRuleString produces before the
        ' dialog reports success, so the caller receives rule text in that form rather than
        ' exactly as typed.
        Dim r As OptRule
        r = New OptRule(lspecFile, ObjectOpt.Rule)
        ObjectOpt.Rule = r.GetRuleString

        r = New OptRule(lspecFile, ObjectOpt.ElseIfRule)
        ObjectOpt.ElseIfRule = r.GetRuleString

        ' A True DialogResult is what tells the caller's ShowDialog that the edit was accepted;
        ' Cancel closes without setting it.
        Me.DialogResult = True
        Me.Close()

        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(Ok)} END", Nothing)
    End Sub
#End Region

#Region " Commands "
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Besides enabling OK, this sets ErrorMessage as a side effect and clears it only when every
    ''' check passes. Checks stop at the first failure, in this order: an Else If rule without a
    ''' primary rule, an error in the primary rule, an error in the Else If rule, and a missing Else
    ''' If action. For example, an empty Rule with a non-empty ElseIfRule fails at the first check
    ''' with the Keep If message.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Dim r As OptRule
        Dim rp As RulePart

        If String.IsNullOrEmpty(ObjectOpt.Rule) AndAlso (Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule)) Then
            ErrorMessage = $"Keep If must be set w/Else If"
            Return False
        End If

        r = New OptRule(lspecFile, ObjectOpt.Rule)
        ' ValidRule returns Nothing for an acceptable rule; otherwise the returned part's
        ' DisplayText is shown to mark where the error is.
        rp = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = $"Rule error near ' {rp.DisplayText} '"
            Return False
        End If

        r = New OptRule(lspecFile, ObjectOpt.ElseIfRule)
        rp = r.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = $"Rule error near ' {rp.DisplayText} '"
            Return False
        End If

        ' A non-empty Else If rule needs an action: either a layer name on ElseIfLayer or
        ' ReleaseAnchor set. The message says "action" when the release-anchor option is shown and
        ' "Layer" otherwise.
        If Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule) Then
            If String.IsNullOrEmpty(ObjectOpt.ElseIfLayer.Name) AndAlso Not ObjectOpt.ReleaseAnchor Then
                If ShowReleaseAnchor Then
                    ErrorMessage = $"No action selected for Else If rule"
                Else
                    ErrorMessage = $"No Layer selected for Else If rule"
                End If

                Return False
            End If
        End If

        ErrorMessage = String.Empty
        Return True
    End Function

    Private Sub OkCommand_Execute(oo As ObjectOpt)
        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(OkCommand_Execute)} START", Nothing)

        Ok()

        _logger.LogInformation($"{NameOf(EditObjectOpt)}.{NameOf(OkCommand_Execute)} END", Nothing)
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closing without setting DialogResult makes the caller's ShowDialog return False.
    ''' </summary>
    Private Sub CancelCommand_Execute(oo As ObjectOpt)
        Me.Close()
    End Sub
#End Region

#Region "Button Command Definition"
    Public ReadOnly Property ReleaseAnchorCheckCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ReleaseAnchorCheckCommand_Execute, AddressOf ReleaseAnchorCheckCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The release-anchor option is enabled only while an Else If rule is present, in line with the
    ''' Else If action check in OkCommand_CanExecute.
    ''' </summary>
    Private Function ReleaseAnchorCheckCommand_CanExecute(obj As Object) As Boolean
        If Not String.IsNullOrEmpty(ObjectOpt.ElseIfRule) Then
            Return True
        End If

        Return False
    End Function

    Private Sub ReleaseAnchorCheckCommand_Execute(obj As Object)
    End Sub
#End Region

#Region " Dependency Properties "
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditObjectOpt))
    Public Property ErrorMessage As String
        Get
            Return CType(GetValue(ErrorMessageProperty), String)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelEntCountProperty As DependencyProperty =
        DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(EditObjectOpt))
    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ObjectOptProperty As DependencyProperty =
        DependencyProperty.Register("ObjectOpt", GetType(ObjectOpt), GetType(EditObjectOpt))
    Public Property ObjectOpt As ObjectOpt
        Get
            Return GetValue(ObjectOptProperty)
        End Get
        Set(value As ObjectOpt)
            SetValue(ObjectOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LayersProperty As DependencyProperty =
        DependencyProperty.Register("Layers", GetType(ObservableCollection(Of LayerModel)), GetType(EditObjectOpt))
    Public Property Layers As ObservableCollection(Of LayerModel)
        Get
            Return CType(GetValue(LayersProperty), ObservableCollection(Of LayerModel))
        End Get
        Set(value As ObservableCollection(Of LayerModel))
            SetValue(LayersProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CurrentLayerProperty As DependencyProperty =
        DependencyProperty.Register("CurrentLayer", GetType(LayerModel), GetType(EditObjectOpt))
    Public Property CurrentLayer As LayerModel
        Get
            Return CType(GetValue(CurrentLayerProperty), LayerModel)
        End Get
        Set(value As LayerModel)
            SetValue(CurrentLayerProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowReleaseAnchorProperty As DependencyProperty =
        DependencyProperty.Register("ShowReleaseAnchor", GetType(Boolean), GetType(EditObjectOpt))
    Public Property ShowReleaseAnchor As Boolean
        Get
            Return GetValue(ShowReleaseAnchorProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowReleaseAnchorProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Creating an empty ObjectOpt gives bindings and the OK check a target before the caller
    ''' assigns one. Setting DataContext to the window makes bindings resolve against its own
    ''' properties.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Initialize Objects
        ObjectOpt = New ObjectOpt

        Me.DataContext = Me
    End Sub
End Class
End Namespace
