' A WPF dialog lists groups of AutoCAD entities (ObjectOpt), highlights the entities of the
' selected group, and can strip the object-option extension dictionary from a group's entities.
' The window is its own DataContext, so the XAML binds straight to its dependency properties and
' command properties. The caller must fill ObjectOpts before showing the dialog. On load, the
' first group becomes SelObjOpt, and each selection change moves the highlight from the last group
' to the new one. Deleting a group merges its entities into a group that has no Rule; OK or Select
' sets DialogResult to True, while Cancel only closes.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Logging

Namespace Views
Public Class SelObjectOpt
    Inherits Window

    ''' <summary>
    ''' Holds the option whose entities the last selection change highlighted, so the next change
    ''' can turn that highlight off; it is Nothing until the first change.
    ''' </summary>
    Private LastSelObjOpt As ObjectOpt = Nothing

#Region " Properties "
    ''' <summary>
    ''' These properties are registered against this window type so that XAML bound through
    ''' DataContext = Me can read and write them; the wrappers only forward to GetValue and
    ''' SetValue.
    ''' </summary>
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = _
        DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(SelObjectOpt))

    Public Property SelEntCount() As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ObjectOptsProperty As DependencyProperty = _
        DependencyProperty.Register("ObjectOpts", GetType(ObservableCollection(Of ObjectOpt)), GetType(SelObjectOpt))

    Public Property ObjectOpts() As ObservableCollection(Of ObjectOpt)
        Get
            Return GetValue(ObjectOptsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of ObjectOpt))
            SetValue(ObjectOptsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelObjOptProperty As DependencyProperty = _
        DependencyProperty.Register("SelObjOpt", GetType(ObjectOpt), GetType(SelObjectOpt))

    Public Property SelObjOpt() As ObjectOpt
        Get
            Return GetValue(SelObjOptProperty)
        End Get
        Set(ByVal value As ObjectOpt)
            SetValue(SelObjOptProperty, value)
        End Set
    End Property
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Highlight the selected Object Option's entities when Selection Changes.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        LogService._logger.LogInformation($"{NameOf(SelObjectOpt)}.{NameOf(ListBox_SelectionChanged)} START", Nothing)

        ' RefreshObjectOptLabels takes a list, so the single selected option is wrapped in a
        ' one-item list and only its labels are refreshed.
        Dim selObjOpts As New List(Of ObjectOpt)
        selObjOpts.Add(SelObjOpt)

        DwgTools.RefreshObjectOptLabels(selObjOpts, Nothing)

        ' The previous highlight is cleared and the editor regenerated before the new option is
        ' highlighted, so only the current option's entities end up highlighted; on the first
        ' change there is nothing to clear.
        If LastSelObjOpt IsNot Nothing Then
            DwgTools.HighlightEnts(LastSelObjOpt.Ents.ToList, False)
        End If
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()

        DwgTools.HighlightEnts(SelObjOpt.Ents.ToList, True)

        LastSelObjOpt = SelObjOpt
        LogService._logger.LogInformation($"{NameOf(SelObjectOpt)}.{NameOf(ListBox_SelectionChanged)} END", Nothing)
    End Sub

    Private Sub Select_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Close()
    End Sub
#End Region

#Region " Public Command Properties "
    ''' <summary>
    ''' Each read builds a new RelayCommand; the OK and Cancel commands behave like Select_Click and
    ''' Cancel_Click.
    ''' </summary>
    Public ReadOnly Property OkCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub OkCommand_Execute(ByVal obj As Object)
        DialogResult = True
        Close()
    End Sub
    Public ReadOnly Property CancelCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Close()
    End Sub
#Region " Delete Command "
    Public ReadOnly Property DeleteCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' An option with an empty Rule is the group that deleted options merge into, so it cannot be
    ''' deleted itself; this also keeps the merge target in DeleteCommand_Execute distinct from the
    ''' option being removed.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelObjOpt Is Nothing OrElse String.IsNullOrEmpty(SelObjOpt.Rule) Then
            Return False
        End If

        Return True
    End Function

    Private Sub DeleteCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SelObjectOpt)}.{NameOf(DeleteCommand_Execute)} START", Nothing)

        If MessageBox.Show($"Remove Object Option from ({SelObjOpt.Ents.Count}) object(s)?", "Remove Object Option(S)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' The message returned through msg is not examined.
            For Each e As Entity In SelObjOpt.Ents
                Dim msg As String = ""
                DwgTools.RemoveExtDict(e, GarbeRenDefaults.ObjectOptDictName, Nothing, msg, False)
            Next

            ' Example: with A (Rule set, 3 entities) selected and B (empty Rule, 2 entities)
            ' present, A's entities are appended to B, giving 5, and A is removed. With no
            ' empty-Rule option, a new one holding A's entities is appended instead.
            Dim emptyRuleOpts As List(Of ObjectOpt) = ObjectOpts.Where(Function(ObjOpt) String.IsNullOrEmpty(ObjOpt.Rule)).ToList
            ' if ObjectOpts already has an ObjectOpt without a Rule, insert into that ObjectOpt
            Dim singleObjectOpt As ObjectOpt
            If emptyRuleOpts.Count > 0 Then
                singleObjectOpt = emptyRuleOpts(0)
                For Each ent In SelObjOpt.Ents
                    singleObjectOpt.Ents.Add(ent)
                Next
            Else
                singleObjectOpt = New ObjectOpt
                singleObjectOpt.Ents = New ObservableCollection(Of Entity)(SelObjOpt.Ents.ToList)
                ObjectOpts.Add(singleObjectOpt)
            End If

            ' The selection moves to the merged option before the old one leaves the collection,
            ' so SelObjOpt is not left pointing at the removed item.
            Dim intermediateOptOpt As ObjectOpt = SelObjOpt
            SelObjOpt = singleObjectOpt
            ObjectOpts.Remove(intermediateOptOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(SelObjectOpt)}.{NameOf(DeleteCommand_Execute)} END", Nothing)
    End Sub
#End Region
#End Region


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Dim version As Version = Application.Version
        ' The background is converted only when the host reports major 24 or above, or major 23
        ' with minor 1 or above: 23.0 keeps the XAML background, while 23.1 and 24.0 get the
        ' brush.
        If version.Major >= 24 OrElse (version.Major >= 23 AndAlso version.Minor >= 1) Then
            Dim bc As New System.Windows.Media.BrushConverter
            Background = bc.ConvertFrom("#3B4453")
        End If

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' ObjectOpts must hold at least one option before the window loads; this gives SelObjOpt a
        ' value before any command reads it.
        SelObjOpt = ObjectOpts(0)
    End Sub

    Private Sub Zoom_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' StartUserInteraction lets the user work in the drawing until the Using block disposes
        ' it. The prompt only holds that state open and its result is not read; AllowSpaces =
        ' False makes a space end the prompt like Enter.
        Using Application.DocumentManager.MdiActiveDocument.Editor.StartUserInteraction(Me)
            Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
            Dim str As New PromptStringOptions(vbLf & "Zoom...(Escape to return)")
            str.AllowSpaces = False
            Dim intPromptResult As PromptResult = ed.GetString(str)
        End Using
    End Sub

End Class
End Namespace
