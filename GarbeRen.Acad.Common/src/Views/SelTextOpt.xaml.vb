' Backs a WPF dialog that lets the user pick one text option from the bound Opts list and
' highlights the drawing entities that belong to it. Opts must be set before the window loads,
' because Window_Loaded selects its first item. Each selection change refreshes the chosen
' option's labels, unhighlights the previous option's entities, regenerates the active drawing and
' highlights the new ones, with LastSelOpt carrying the previous choice between calls. The delete
' command strips the option dictionary from the selected option's entities and moves them into an
' option without conditions. Ok, Cancel and the click handlers close the window, and only the Ok
' paths set DialogResult to True.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers
Imports Autodesk.AutoCAD.ApplicationServices
Imports GarbeRen.Logging
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Views
Public Class SelTextOpt
  ''' <summary>
  ''' Holds the option highlighted by the previous selection change so that its entities can be
  ''' unhighlighted before the new ones are highlighted; it stays Nothing until the first change.
  ''' </summary>
  Private LastSelOpt As TextOpt = Nothing

  Public Shared ReadOnly SelEntCountProperty As DependencyProperty _
    = DependencyProperty.Register("SelEntCount",
                                  GetType(Integer), GetType(SelTextOpt))
  ''' <summary>
  ''' Count of selected entities, exposed as a dependency property so XAML bindings can read it;
  ''' nothing in this class writes it.
  ''' </summary>
  Public Property SelEntCount As Integer
    Get
      Return CInt(GetValue(SelEntCountProperty))
    End Get
    Set(ByVal value As Integer)
      SetValue(SelEntCountProperty, value)
    End Set
  End Property

  Public Shared ReadOnly OptsProperty As DependencyProperty _
    = DependencyProperty.Register("Opts",
                                  GetType(ObservableCollection(Of TextOpt)),
                                  GetType(SelTextOpt))
  ''' <summary>
  ''' The options the dialog lists; the delete command adds to it and removes from it, so a bound
  ''' list updates through the collection's change notifications.
  ''' </summary>
  Public Property Opts As ObservableCollection(Of TextOpt)
    Get
      Return CType(GetValue(OptsProperty), ObservableCollection(Of TextOpt))
    End Get
    Set(ByVal value As ObservableCollection(Of TextOpt))
      SetValue(OptsProperty, value)
    End Set
  End Property

  Public Shared ReadOnly SelOptProperty As DependencyProperty _
    = DependencyProperty.Register("SelOpt",
                                  GetType(TextOpt),
                                  GetType(SelTextOpt))
  ''' <summary>
  ''' The option currently chosen; the delete command's CanExecute reads it, and it is what callers
  ''' read after the dialog closes with DialogResult True.
  ''' </summary>
  Public Property SelOpt() As TextOpt
    Get
      Return CType(GetValue(SelOptProperty), TextOpt)
    End Get
    Set(ByVal value As TextOpt)
      SetValue(SelOptProperty, value)
    End Set
  End Property

#Region "Test"
  Private Sub ListBox_SelectionChanged(
    sender As Object, e As SelectionChangedEventArgs
  )
    LogService._logger.LogInformation($"{NameOf(SelTextOpt)}.{NameOf(ListBox_SelectionChanged)} START", Nothing)

    ' RefreshTextOptLabels takes a list, so the single selected option is wrapped in a one-item
    ' list.
    Dim opts As New List(Of Models.TextOpt)
    opts.Add(SelOpt)
    RefreshTextOptLabels(opts, Nothing)

    If LastSelOpt IsNot Nothing Then

      HighlightEnts(LastSelOpt.Ents.ToList, False)

    End If

    ' Regenerating the active document's editor between unhighlighting and highlighting redraws
    ' the view before the new entities are highlighted.
    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()

    HighlightEnts(SelOpt.Ents.ToList, True)

    LastSelOpt = SelOpt

    LogService._logger.LogInformation($"{NameOf(SelTextOpt)}.{NameOf(ListBox_SelectionChanged)} END", Nothing)
  End Sub

  Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
    DialogResult = True
    Close()
  End Sub

  Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

#Region "Commands"
  ''' <summary>
  ''' Each read of the property builds a new RelayCommand; the command keeps no state, so the
  ''' instances behave the same.
  ''' </summary>
  Public ReadOnly Property OkCommand As ICommand
    Get
      Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
    End Get
  End Property

  Private Function OkCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function

  Private Sub OkCommand_Execute(obj As Object)
    DialogResult = True
    Close()
  End Sub

  Public ReadOnly Property CancelCommand As ICommand
    Get
      Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
    End Get
  End Property

  Private Function CancelCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function

  Private Sub CancelCommand_Execute(obj As Object)
    Close()
  End Sub

  Public ReadOnly Property DeleteCommand As ICommand
    Get
      Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
    End Get
  End Property

  Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
    ' Delete is allowed only for an option with at least one condition. This also keeps the
    ' selected option out of the condition-less options that Execute looks for, so entities are
    ' never moved into the option that is then removed.
    If SelOpt Is Nothing OrElse SelOpt.Conditions.Count < 1 Then
      Return False
    Else
      Return True
    End If
  End Function

  Private Sub DeleteCommand_Execute(obj As Object)
    LogService._logger.LogInformation($"{NameOf(SelTextOpt)}.{NameOf(DeleteCommand_Execute)} START", Nothing)

    If MessageBox.Show("Remove Text Option from (" &
                       SelOpt.Ents.Count & ") object(s)?",
                       "Remove Text Option(s)?",
                       MessageBoxButton.YesNo,
                       MessageBoxImage.Question) _
          = MessageBoxResult.Yes Then

      For Each ent As Entity In SelOpt.Ents
        RemoveExtDict(ent, CStr(TextOptDictName), Nothing, "", False)
      Next

      ' Looks for an option that already has no conditions so that the stripped entities join it
      ' instead of a duplicate being made. Example: if the second option in Opts has zero
      ' conditions, the entities are appended to it and no option is added.
      Dim matchOpts As List(Of TextOpt) =
        Opts.
        Where(Function(optTmp As Models.TextOpt) optTmp.Conditions.Count < 1).
        ToList

      Dim newOpt As TextOpt

      If matchOpts.Count > 0 Then
        newOpt = matchOpts(0)

        For Each ent As Entity In SelOpt.Ents
          newOpt.Ents.Add(ent)
        Next
      Else
        ' With no such option, a new one is built from the first entity and given a copy of the
        ' entity list.
        newOpt = New TextOpt(SelOpt.Ents(0))
        newOpt.Ents = New ObservableCollection(Of Entity)(SelOpt.Ents.ToList)
        Opts.Add(newOpt)
      End If

      Dim orgOpt As TextOpt = SelOpt
      ' SelOpt is moved to the new option before the old one is removed from Opts, so the
      ' selection never points at an item that has left the list.
      SelOpt = newOpt
      Opts.Remove(orgOpt)

    End If

    LogService._logger.LogInformation($"{NameOf(SelTextOpt)}.{NameOf(DeleteCommand_Execute)} END", Nothing)
  End Sub
#End Region
  Public Sub New()

    InitializeComponent()

    Dim ver As Version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version
    ' The dark background applies from major version 24 up, or in major 23 from minor 1 up.
    ' Example: 23.1 and 24.0 get it, 23.0 does not.
    If ver.Major >= 24 OrElse (ver.Major >= 23 AndAlso ver.Minor >= 1) Then
      Dim bc As New System.Windows.Media.BrushConverter
      Background = CType(bc.ConvertFrom("#3B4453"), System.Windows.Media.Brush)
    End If

    ' Binding to itself lets the XAML reach the dependency properties and commands directly.
    DataContext = Me
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    SelOpt = Opts(0)
  End Sub
#End Region

End Class
End Namespace
