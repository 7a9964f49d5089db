' A WPF dialog lists groups of AutoCAD entities (PropertyOpt), highlights the entities of the
' selected group, and can strip the property-option extension dictionary from a group's entities.
' The window is its own DataContext, so the XAML binds straight to its dependency properties and
' commands. The caller must fill PropertyOpts before showing the dialog. On load, the first group
' is selected, and each selection change moves the highlight from the last group to the new one.
' Deleting a group merges its entities into a condition-less group of the same entity type; OK or
' Select sets DialogResult to True, while Cancel only closes.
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
Public Class SelPropertyOpt
    Inherits Window

    ''' <summary>
    ''' Holds the option highlighted by the last selection change so its highlight can be cleared
    ''' next time; it is Nothing until the first change.
    ''' </summary>
    Private LastSelPropertyOpt As PropertyOpt = Nothing

#Region " Properties "
    ''' <summary>
    ''' These properties are registered against this window type for XAML binding; the wrappers only
    ''' forward to GetValue and SetValue.
    ''' </summary>
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = _
        DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(SelPropertyOpt))

    Public Property SelEntCount() As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly PropertyOptsProperty As DependencyProperty = _
        DependencyProperty.Register("PropertyOpts", GetType(ObservableCollection(Of PropertyOpt)), GetType(SelPropertyOpt))

    Public Property PropertyOpts() As ObservableCollection(Of PropertyOpt)
        Get
            Return GetValue(PropertyOptsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of PropertyOpt))
            SetValue(PropertyOptsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelPropertyOptProperty As DependencyProperty = _
        DependencyProperty.Register("SelPropertyOpt", GetType(PropertyOpt), GetType(SelPropertyOpt))

    Public Property SelPropertyOpt() As PropertyOpt
        Get
            Return GetValue(SelPropertyOptProperty)
        End Get
        Set(ByVal value As PropertyOpt)
            SetValue(SelPropertyOptProperty, value)
        End Set
    End Property
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Highlight the selected Property Option's entities when Selection Changes.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        LogService._logger.LogInformation($"{NameOf(SelPropertyOpt)}.{NameOf(ListBox_SelectionChanged)} START", Nothing)

        ' The selected option is wrapped in a one-item list so that only its labels are refreshed.
        Dim selPropertyOpts As New List(Of PropertyOpt)
        selPropertyOpts.Add(SelPropertyOpt)

        DwgTools.RefreshPropertyOptLabels(selPropertyOpts, Nothing)

        ' The previous entities are unhighlighted and the editor regenerated before the new option
        ' is highlighted; on the first change there is nothing to clear.
        If LastSelPropertyOpt IsNot Nothing Then
            DwgTools.HighlightEnts(LastSelPropertyOpt.Ents.ToList, False)
        End If
        Application.DocumentManager.MdiActiveDocument.Editor.Regen()

        DwgTools.HighlightEnts(SelPropertyOpt.Ents.ToList, True)

        LastSelPropertyOpt = SelPropertyOpt
        LogService._logger.LogInformation($"{NameOf(SelPropertyOpt)}.{NameOf(ListBox_SelectionChanged)} END", Nothing)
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
    ''' Each read builds a new RelayCommand; the OK and Cancel commands behave like the click
    ''' handlers.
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
    ''' A condition-less option is the merge target for deletions, so it cannot be deleted itself,
    ''' which keeps that target distinct from the option being removed.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelPropertyOpt Is Nothing OrElse SelPropertyOpt.Conditions.Count < 1 Then
            Return False
        End If

        Return True
    End Function

    Private Sub DeleteCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SelPropertyOpt)}.{NameOf(DeleteCommand_Execute)} START", Nothing)

        If MessageBox.Show($"Remove Property Option from ({SelPropertyOpt.Ents.Count}) object(s)?", "Remove Style Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Each entity of the selected option loses its property-option extension dictionary;
            ' msg is not examined.
            For Each e As Entity In SelPropertyOpt.Ents
                Dim msg As String = ""
                DwgTools.RemoveExtDict(e, GarbeRenDefaults.PropertyOptDictName, Nothing, msg, False)
            Next

            ' A match needs no Conditions and the same runtime type of Ent. Example: deleting a
            ' Line-based option with 4 entities, when a condition-less Line option with 1 entity
            ' exists, leaves that option with 5; a condition-less Circle option does not match, so
            ' a new option is created.
            Dim emptyPropertyOpts As List(Of PropertyOpt) = PropertyOpts.Where(Function(poTmp) poTmp.Conditions.Count < 1 AndAlso poTmp.Ent.GetType() Is SelPropertyOpt.Ent.GetType).ToList
            ' if PropertyOpts already has a PropertyOpt without Conditions for the same entity type, insert into that PropertyOpt
            Dim singlePropertyOpt As PropertyOpt
            If emptyPropertyOpts.Count > 0 Then
                singlePropertyOpt = emptyPropertyOpts(0)
                For Each ent In SelPropertyOpt.Ents
                    singlePropertyOpt.Ents.Add(ent)
                Next
            Else
                ' The new option takes its Ent from the deleted option's first entity, which fixes
                ' the type later merges match on; the deleted option is expected to hold at least
                ' one entity.
                Dim ent As Entity = SelPropertyOpt.Ents(0)
                singlePropertyOpt = New PropertyOpt(Nothing) With {.Ent = ent}
                singlePropertyOpt.Ents = New ObservableCollection(Of Entity)(SelPropertyOpt.Ents.ToList)
                PropertyOpts.Add(singlePropertyOpt)
            End If

            ' The selection moves to the merged option before the old one is removed, so
            ' SelPropertyOpt is not left pointing at a removed item.
            Dim intermediatePropertyOpt As PropertyOpt = SelPropertyOpt
            SelPropertyOpt = singlePropertyOpt
            PropertyOpts.Remove(intermediatePropertyOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(SelPropertyOpt)}.{NameOf(DeleteCommand_Execute)} END", Nothing)
    End Sub
#End Region
#End Region


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Dim version As Version = Application.Version
        ' Example: 23.0 keeps the XAML background, while 23.1, 24.0 and above get the converted
        ' brush.
        If version.Major >= 24 OrElse (version.Major >= 23 AndAlso version.Minor >= 1) Then
            Dim bc As New System.Windows.Media.BrushConverter
            Background = bc.ConvertFrom("#3B4453")
        End If

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' PropertyOpts must hold at least one option before load; this gives SelPropertyOpt a
        ' value before any command reads it.
        SelPropertyOpt = PropertyOpts(0)
    End Sub

End Class
End Namespace
