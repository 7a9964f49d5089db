' Backs a WPF dialog that edits one LayerOpt, made of a Keep If rule, an optional Else If rule and
' the layer tied to the Else If branch. XAML binds to the window itself, so it reads the
' dependency properties and the OkCommand and CancelCommand objects directly. A rule string can be
' typed as text or edited in the modal RuleBuilder. Both rules are validated against lspecFile
' whenever the OK command is queried. Just before the window closes with DialogResult True, both
' are rewritten into the form GetRuleString produces; Escape and Cancel close without setting
' DialogResult, so ShowDialog reports False.
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Acad.Common.Views
Imports System.Windows.Input
Imports GarbeRen.Logging


Namespace Views
    Public Class EditLayerOpt
        ''' <summary>
        ''' Path of the specification file handed to every OptRule and to the RuleBuilder. The
        ''' caller fills it before showing the window, since both rule parsing and validation read
        ''' it.
        ''' </summary>
        Public lspecFile As String

        ''' <summary>
        ''' Holds the message that OkCommand_CanExecute leaves behind: the text of the check that
        ''' failed, or empty after a passing run.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditLayerOpt))
        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        Public Shared ReadOnly LayerOptProperty As DependencyProperty = DependencyProperty.Register("LayerOpt", GetType(LayerOpt), GetType(EditLayerOpt))
        Property LayerOpt As LayerOpt
            Get
                Return GetValue(LayerOptProperty)
            End Get
            Set(value As LayerOpt)
                SetValue(LayerOptProperty, value)
            End Set
        End Property
        Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register("Layers", GetType(ObservableCollection(Of LayerModel)), GetType(EditLayerOpt))
        Public Property Layers() As ObservableCollection(Of LayerModel)
            Get
                Return GetValue(LayersProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of LayerModel))
                SetValue(LayersProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CurrentLayerProperty As DependencyProperty = DependencyProperty.Register("CurrentLayer", GetType(LayerModel), GetType(EditLayerOpt))
        Public Property CurrentLayer() As LayerModel
            Get
                Return GetValue(CurrentLayerProperty)
            End Get
            Set(ByVal value As LayerModel)
                SetValue(CurrentLayerProperty, value)
            End Set
        End Property

#Region " Rule "
        ''' <summary>
        ''' Opens the RuleBuilder modally on an OptRule parsed from rl, with option groups read from
        ''' lspecFile. When the builder returns True, the rule string is rebuilt from its edited
        ''' Rule. Otherwise, including a Nothing result, rl comes back unchanged, so cancelling
        ''' leaves the caller's rule as it was.
        ''' </summary>
        Private Function BuildRule(ByVal rl As String) As String
            Dim rb = New GarbeRen.Common.Views.RuleBuilder(lspecFile)
            rb.Rule = New OptRule(lspecFile, rl)
            rb.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            If (ShowModalWindow(rb) = True) Then
                Return rb.Rule.GetRuleString()
            End If
            Return rl
        End Function

        ''' <summary>
        ''' Both rule buttons share BuildRule, and each writes the result straight back to its own
        ''' LayerOpt field.
        ''' </summary>
        Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(RuleBuilder_Click) & " START", Nothing)
            LayerOpt.Rule = BuildRule(LayerOpt.Rule)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(RuleBuilder_Click) & " END", Nothing)
        End Sub
        Private Sub ElseIfRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(ElseIfRuleBuilder_Click) & " START", Nothing)
            LayerOpt.ElseIfRule = BuildRule(LayerOpt.ElseIfRule)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(ElseIfRuleBuilder_Click) & " END", Nothing)
        End Sub
#End Region

#Region " Dialog "
        Private Sub Ok()
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(Ok) & " START", Nothing)

            'Make sure the rules meet the requirements of the rule builder interface
            Dim r = New OptRule(lspecFile, LayerOpt.Rule)
            ' The parse-and-emit round trip turns hand-typed text into the same string form the
            ' RuleBuilder would produce; the Else If rule below gets the same treatment.
            LayerOpt.Rule = r.GetRuleString()

            r = New OptRule(lspecFile, LayerOpt.ElseIfRule)
            LayerOpt.ElseIfRule = r.GetRuleString()

            ' Setting DialogResult before Close is what makes ShowDialog return True; the Escape
            ' and Cancel paths skip this step.
            DialogResult = True
            Close()
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(Ok) & " END", Nothing)
        End Sub

        ''' <summary>
        ''' PreviewKeyDown sees keys before the focused control does. Return is marked handled in
        ''' every case, so it never reaches that control, and it runs Ok only while btnOk is
        ''' enabled, which ties Enter to the button's state.
        ''' </summary>
        Private Sub Window_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(Window_PreviewKeyDown) & " START", Nothing)

            If (e.Key = Key.Escape) Then
                Close()
            ElseIf (e.Key = Key.Return) Then
                e.Handled = True
                If (btnOk.IsEnabled) Then
                    Ok()
                End If
            End If
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(Window_PreviewKeyDown) & " END", Nothing)
        End Sub

#End Region

        '========================================================
        '
        ' Execute Commands on this view.
        '
        '========================================================

#Region " Add Opt "

        ''' <summary>
        ''' A new RelayCommand is built on every read, each wrapping the same two methods.
        ''' </summary>
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Checks run in order and stop at the first failure, writing its text to ErrorMessage as a
        ''' side effect. For example, an empty Rule with a set ElseIfRule gives the Keep If message
        ''' before any parsing, while both rules empty pass that check and go on to be parsed. A
        ''' non-Nothing RulePart from ValidRule marks the failure, and its DisplayText is quoted in
        ''' the message.
        ''' </summary>
        Private Function OkCommand_CanExecute(obj As Object) As Boolean
            If (String.IsNullOrEmpty(LayerOpt.Rule) AndAlso Not String.IsNullOrEmpty(LayerOpt.ElseIfRule)) Then
                ErrorMessage = "Keep If must be set w/Else If"
                Return False
            End If

            'Make sure the system vars are defined in the variables collection.
            Dim r = New OptRule(lspecFile, LayerOpt.Rule)
            Dim err As RulePart = r.ValidRule(lspecFile)
            If (Not err Is Nothing) Then
                ErrorMessage = "Rule error near ' " & err.DisplayText & " '"
                Return False
            End If

            'Make sure the system vars are defined in the variables collection.
            r = New OptRule(lspecFile, LayerOpt.ElseIfRule)
            err = r.ValidRule(lspecFile)
            If (Not err Is Nothing) Then
                ErrorMessage = "Rule error near ' " & err.DisplayText & " '"
                Return False
            End If

            ' Only an Else If rule needs a target layer; with no Else If rule the layer name is
            ' not checked.
            If (Not String.IsNullOrEmpty(LayerOpt.ElseIfRule)) Then
                If (String.IsNullOrEmpty(LayerOpt.ElseIfLayer.Name)) Then
                    ErrorMessage = "No Layer selected for Else If rule"
                    Return False
                End If
            End If

            ' Clearing the message here removes any text left by an earlier failing run.
            ErrorMessage = String.Empty
            Return True
        End Function

        Private Sub OkCommand_Execute(ByVal oo As ObjectOpt)
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(OkCommand_Execute) & " START", Nothing)
            Ok()
            LogService._logger.LogInformation(NameOf(EditLayerOpt) & "." & NameOf(OkCommand_Execute) & " END", Nothing)
        End Sub
#End Region

#Region " Cancel Opt "
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Private Function CancelCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        Private Sub CancelCommand_Execute(ByVal oo As ObjectOpt)
            Close()
        End Sub
#End Region

        Public Sub New()
            InitializeComponent()
            ' A fresh LayerOpt gives the bindings and rule checks an object before the caller
            ' assigns the one to edit.
            Me.LayerOpt = New LayerOpt()
            ' Set the Window.DataContext to this class so the 
            ' DataBindings can be established from XAML
            Me.DataContext = Me
        End Sub

    End Class
End Namespace
