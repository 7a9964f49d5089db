' A WPF dialog that collects the settings for cloning one sheet-set sheet: the new number and
' title, the target subset, and, for each option-set xref found on the original drawing, a
' replacement option set and source view. The constructor stores its inputs in dependency
' properties and derives subSubSet from the sheet's path. It then calls GetSheetXRefs, which reads
' the sheet's solve items, scans the drawing's top-level xrefs for names ending in "-<code>" and
' builds one SheetViewModel row per match, with its candidate views listed on disk by
' GetOptSetViews. The grid's combo-box handlers apply an edit to every selected row.
' OkCommand_CanExecute validates the input, including a disk check in CheckIfSheetNumberExists,
' and OK closes with DialogResult True, leaving the entered values on the window's properties.
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.ObjectModel
Imports ACSMCOMPONENTSLib
Imports GarbeRen.Common.Models
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.IO
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Logging

Imports GarbeRen.Acad.SSM.Helpers

Namespace Views
Public Class CloneSheet
    Inherits Window

#Region "Variables & Properties"

    Public lspecFile As String
    ''' <summary>
    ''' Set by OkCommand_CanExecute to the first validation failure, and to an empty string when
    ''' every check passes.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
         DependencyProperty.Register("ErrorMessage", GetType(String), GetType(CloneSheet))
    Public Shared ReadOnly OriginalSheetProperty As DependencyProperty =
         DependencyProperty.Register("OriginalSheet", GetType(SheetModel), GetType(CloneSheet))
    Public Shared ReadOnly NewSheetProperty As DependencyProperty =
         DependencyProperty.Register("NewSheet", GetType(SheetModel), GetType(CloneSheet))
    Public Shared ReadOnly SubsetsProperty As DependencyProperty =
         DependencyProperty.Register("Subsets", GetType(ObservableCollection(Of SubsetModel)), GetType(CloneSheet))
    Public Shared ReadOnly SelSubsetProperty As DependencyProperty =
         DependencyProperty.Register("SelSubset", GetType(SubsetModel), GetType(CloneSheet))
    ''' <summary>
    ''' When True, CheckIfSheetNumberExists targets the original sheet's own subfolder under
    ''' "Sheets"; when False, it targets SelSubset. The constructor starts it True.
    ''' </summary>
    Public Shared ReadOnly SheetSetRootProperty As DependencyProperty =
         DependencyProperty.Register("SheetSetRoot", GetType(Boolean), GetType(CloneSheet))
    Public Shared ReadOnly OriginalViewsProperty As DependencyProperty =
         DependencyProperty.Register("OriginalViews", GetType(ObservableCollection(Of SheetViewModel)), GetType(CloneSheet))
    Public Shared ReadOnly SelOriginalViewProperty As DependencyProperty =
         DependencyProperty.Register("SelOriginalView", GetType(ObservableCollection(Of SheetViewModel)), GetType(CloneSheet))
    Public Shared ReadOnly OptSetsProperty As DependencyProperty =
         DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(CloneSheet))
    Public Shared ReadOnly SelOptSetProperty As DependencyProperty =
         DependencyProperty.Register("SelOptSet", GetType(OptSet), GetType(CloneSheet))
    Public Shared ReadOnly OptSelsProperty As DependencyProperty =
         DependencyProperty.Register("OptSels", GetType(ObservableCollection(Of OptSel)), GetType(CloneSheet))
    Public Shared ReadOnly SelOptSelProperty As DependencyProperty =
         DependencyProperty.Register("SelOptSel", GetType(OptSel), GetType(CloneSheet))
    Public Shared ReadOnly SheetOptSetsProperty As DependencyProperty =
         DependencyProperty.Register("SheetOptSets", GetType(ObservableCollection(Of OptSet)), GetType(CloneSheet))
    Public Shared ReadOnly ProjectPathProperty As DependencyProperty =
         DependencyProperty.Register("ProjectPath", GetType(String), GetType(CloneSheet))
    Public Shared ReadOnly NewOptSelsProperty As DependencyProperty =
         DependencyProperty.Register("NewOptSels", GetType(ObservableCollection(Of OptSel)), GetType(CloneSheet))
    Public Shared ReadOnly NewSelOptSelProperty As DependencyProperty =
         DependencyProperty.Register("NewSelOptSel", GetType(OptSel), GetType(CloneSheet))
    ''' <summary>
    ''' Stays False unless GetSheetXRefs produced at least one row in OriginalViews.
    ''' </summary>
    Public Shared ReadOnly HasOptSetsProperty As DependencyProperty =
         DependencyProperty.Register("HasOptSets", GetType(Boolean), GetType(CloneSheet))
    ''' <summary>
    ''' Path segments, each ending in "\", that lie below the first folder after "Sheets" in the
    ''' original sheet's path; built in the constructor.
    ''' </summary>
    Public Shared ReadOnly subSubSetProperty As DependencyProperty = DependencyProperty.Register("subSubSet", GetType(String), GetType(CloneSheet))
    Public Shared ReadOnly FindTextProperty As DependencyProperty = DependencyProperty.Register("FindTxt", GetType(String), GetType(CloneSheet))
    Public Shared ReadOnly ReplaceTextProperty As DependencyProperty = DependencyProperty.Register("ReplaceTxt", GetType(String), GetType(CloneSheet))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property OriginalSheet As SheetModel
        Get
            Return GetValue(OriginalSheetProperty)
        End Get
        Set(value As SheetModel)
            SetValue(OriginalSheetProperty, value)
        End Set
    End Property

    Public Property NewSheet As SheetModel
        Get
            Return GetValue(NewSheetProperty)
        End Get
        Set(value As SheetModel)
            SetValue(NewSheetProperty, value)
        End Set
    End Property

    Public Property Subsets As ObservableCollection(Of SubsetModel)
        Get
            Return GetValue(SubsetsProperty)
        End Get
        Set(value As ObservableCollection(Of SubsetModel))
            SetValue(SubsetsProperty, value)
        End Set
    End Property

    Public Property SelSubset As SubsetModel
        Get
            Return GetValue(SelSubsetProperty)
        End Get
        Set(value As SubsetModel)
            SetValue(SelSubsetProperty, value)
        End Set
    End Property

    Public Property SheetSetRoot As Boolean
        Get
            Return GetValue(SheetSetRootProperty)
        End Get
        Set(v As Boolean)
            SetValue(SheetSetRootProperty, v)
        End Set
    End Property

    Public Property OriginalViews As ObservableCollection(Of SheetViewModel)
        Get
            Return GetValue(OriginalViewsProperty)
        End Get
        Set(v As ObservableCollection(Of SheetViewModel))
            SetValue(OriginalViewsProperty, v)
        End Set
    End Property

    Public Property SelOriginalView As ObservableCollection(Of SheetViewModel)
        Get
            Return GetValue(SelOriginalViewProperty)
        End Get
        Set(v As ObservableCollection(Of SheetViewModel))
            SetValue(SelOriginalViewProperty, v)
        End Set
    End Property

    Public Property OptSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(v As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, v)
        End Set
    End Property

    Public Property SelOptSet As OptSet
        Get
            Return GetValue(SelOptSetProperty)
        End Get
        Set(v As OptSet)
            SetValue(SelOptSetProperty, v)
        End Set
    End Property

    Public Property OptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(OptSelsProperty)
        End Get
        Set(v As ObservableCollection(Of OptSel))
            SetValue(OptSelsProperty, v)
        End Set
    End Property

    Public Property SelOptSel As OptSel
        Get
            Return GetValue(SelOptSelProperty)
        End Get
        Set(v As OptSel)
            SetValue(SelOptSelProperty, v)
        End Set
    End Property

    Public Property SheetOptSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(SheetOptSetsProperty)
        End Get
        Set(v As ObservableCollection(Of OptSet))
            SetValue(SheetOptSetsProperty, v)
        End Set
    End Property

    Public Property ProjectPath As String
        Get
            Return GetValue(ProjectPathProperty)
        End Get
        Set(v As String)
            SetValue(ProjectPathProperty, v)
        End Set
    End Property

    Public Property NewOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(NewOptSelsProperty)
        End Get
        Set(v As ObservableCollection(Of OptSel))
            SetValue(NewOptSelsProperty, v)
        End Set
    End Property

    Public Property NewSelOptSel As OptSel
        Get
            Return GetValue(NewSelOptSelProperty)
        End Get
        Set(v As OptSel)
            SetValue(NewSelOptSelProperty, v)
        End Set
    End Property

    Public Property HasOptSets As Boolean
        Get
            Return GetValue(HasOptSetsProperty)
        End Get
        Set(v As Boolean)
            SetValue(HasOptSetsProperty, v)
        End Set
    End Property

    Public Property subSubSet As String
        Get
            Return GetValue(subSubSetProperty)
        End Get
        Set(value As String)
            SetValue(subSubSetProperty, value)
        End Set
    End Property

    Public Property FindTxt As String
        Get
            Return GetValue(FindTextProperty)
        End Get
        Set(v As String)
            SetValue(FindTextProperty, v)
        End Set
    End Property

    Public Property ReplaceTxt As String
        Get
            Return GetValue(ReplaceTextProperty)
        End Get
        Set(v As String)
            SetValue(ReplaceTextProperty, v)
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Clearing the subset when the root option is checked keeps a stale SelSubset from being used
    ''' as the target location.
    ''' </summary>
    Private Sub SheetSetRoot_Checked(sender As Object, e As RoutedEventArgs)
        If SheetSetRoot = True Then
            SelSubset = Nothing
        End If
    End Sub

    ''' <summary>
    ''' cb.DataContext is the grid row whose combo box changed. Its new source view is copied to
    ''' every selected row that is not removed, so a multi-row selection is edited in one step.
    ''' </summary>
    Private Sub CbNewSourceView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cb As ComboBox = sender
        Dim vm As SheetViewModel = cb.DataContext
        For Each v As SheetViewModel In dgViews.SelectedItems
            If v.IsNotRemoved Then
                v.NewSourceViewName = vm.NewSourceViewName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Bulk-applies the changed row's option set to all selected, non-removed rows and reloads each
    ''' row's candidate view names for the new code before choosing a default view.
    ''' </summary>
    Private Sub CbNewOptSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cb As ComboBox = sender
        Dim vm As SheetViewModel = cb.DataContext

        For Each v As SheetViewModel In dgViews.SelectedItems
            If v.IsNotRemoved Then
                v.NewOptSet = vm.NewOptSet
                GetOptSetViews(v.NewOptSet.Code, v)
            End If

            ' selected stays True only when the row's original SourceViewName is absent from the
            ' new list. For example, source "PLAN" with views {"PLAN","ROOF"} keeps the current
            ' choice, while views {"ROOF"} set NewSourceViewName to "ROOF".
            Dim selected As Boolean = True
            For Each V2 As String In v.Views
                If v.SourceViewName = V2 Then
                    selected = False
                End If
            Next

            If selected AndAlso v.IsNotRemoved AndAlso v.Views.Count > 0 Then
                v.NewSourceViewName = v.Views(0)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Fills OriginalSheet.SolveItems, SheetOptSets and OriginalViews from the sheet and its
    ''' drawing. It needs OriginalSheet, OptSets, ProjectPath and OriginalViews to be set first.
    ''' </summary>
    Private Sub GetSheetXRefs()
        Dim sheet As AcSmSheet = SheetTools.GetSheet(OriginalSheet)
        Dim sheetviews As AcSmSheetViews = sheet.GetSheetViews
        'Get SolveItems
        For Each si As SolveItem In SheetTools.GetSheetSolveItems(sheet, False)
            ' Solve items are appended to the existing collection, not replacing it.
            OriginalSheet.SolveItems.Add(si)
        Next

        ' Holds one entry per solve item, in the same order, so an option set shared by two items
        ' appears twice.
        SheetOptSets = New ObservableCollection(Of OptSet)
        For Each si As SolveItem In OriginalSheet.SolveItems
            SheetOptSets.Add(si.OptSet)
        Next

        ' An empty database with no document attached, used to read the drawing from disk when it
        ' is not open.
        Dim nd As New Database(False, True)
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim docLock As DocumentLock = Nothing
        Dim docOpen As Boolean = False
        Dim docCollection As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager

        ' Paths are compared case-insensitively. If the drawing is already open, the side database
        ' is disposed and the open document's database is used instead.
        For Each d As Document In docCollection
            If d.Database.Filename.ToLower = OriginalSheet.FilePath.ToLower Then
                docOpen = True
                nd.Dispose()
                nd = d.Database
                doc = d
                Exit For
            End If
        Next
        Try
        If docOpen Then
            ' The open document is made active and locked before its database is read inside a
            ' transaction. nd is then taken from the working database.
            docCollection.MdiActiveDocument = doc
            docLock = doc.LockDocument
            nd = HostApplicationServices.WorkingDatabase
        Else
            ' FileShare.ReadWrite lets the file be read while another process has it open; the
            ' empty string is the password argument.
            nd.ReadDwgFile(OriginalSheet.FilePath, FileShare.ReadWrite, False, "")
        End If

        Dim ModelSpaceIds As New ObjectIdCollection

        Using tx As Transaction = nd.TransactionManager.StartTransaction
        ' Node 0 of the xref graph is the host drawing itself, so the node loop below starts at 1.
        Dim hostDrawingXrefGraph As XrefGraph = nd.GetHostDwgXrefGraph(True)

        Dim bt As BlockTable = tx.GetObject(nd.BlockTableId, OpenMode.ForWrite)
        ' Every top-level xref node is checked once for each option-set code, so the cost is the
        ' number of codes times the number of nodes.
        For i = 0 To SheetOptSets.Count - 1
            Dim hasSubSetSuffix As Boolean = False
            Dim optSetCode As String = SheetOptSets(i).Code
            For nodeNum As Integer = 1 To hostDrawingXrefGraph.NumNodes - 1
                Dim node As XrefGraphNode = hostDrawingXrefGraph.GetXrefNode(nodeNum)

                ' Only xrefs attached directly to the sheet are considered; nested ones are
                ' skipped.
                If Not node.IsNested Then
                    Dim block As BlockTableRecord = tx.GetObject(node.BlockTableRecordId, OpenMode.ForWrite)

                    Try
                        If block.Name.Contains("-" & optSetCode) Then
                            ' The name must end in "-<code>". With code "A1", "FLOOR-A1" passes
                            ' because the text from the last "-A1" is exactly "-A1", while
                            ' "FLOOR-A1X" contains "-A1" but fails this test.
                            If block.Name.Substring(block.Name.LastIndexOf("-" & optSetCode)) = "-" & optSetCode Then
                                Dim view As New SheetViewModel

                                view.OptSetCode = SheetOptSets(i).Code
                                Dim s As String = ""
                                ' Replace removes every occurrence of the suffix, not only the
                                ' last one: "X-A1-A1" becomes "X".
                                s = block.Name.Replace("-" & optSetCode, "")
                                view.SourceViewName = s
                                view.ViewTitle = block.Name
                                view.OptSets = OptSets
                                view.OriginalOptSet = SheetOptSets(i)

                                ' Loads the view names available for the xref's current option
                                ' set, so the row's combo box has choices.
                                GetOptSetViews(view.OptSetCode, view)

                                ' Rows are deduplicated by ViewTitle (the full block name), so a
                                ' block matched under a repeated option set is added only once.
                                Dim sameView As Boolean = False
                                For Each ov As SheetViewModel In OriginalViews
                                    If ov.ViewTitle = view.ViewTitle Then
                                        sameView = True
                                    End If
                                Next

                                If Not sameView Then
                                    OriginalViews.Add(view)
                                End If

                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one block is logged and the scan continues with the next
                        ' node.
                        hasSubSetSuffix = True
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End Try
                End If
            Next

            If hasSubSetSuffix Then
            End If

        Next

        tx.Commit()
        End Using
        Finally
            ' The lock is released in every case. Only the side-loaded database is disposed,
            ' because an open document's database belongs to that document.
            If docLock IsNot Nothing Then docLock.Dispose()
            If Not docOpen Then nd.Dispose()
        End Try

        If OriginalViews.Count > 0 Then
            HasOptSets = True
        End If
    End Sub

    ''' <summary>
    ''' Sets view.Views to the names of the .dwg files in "&lt;project folder&gt;\Views\SOLVED
    ''' SETS\&lt;osc&gt;" whose names end in "-&lt;osc&gt;.dwg", with that suffix removed. For
    ''' example, "LEVEL1-A1.dwg" with osc "A1" gives "LEVEL1".
    ''' </summary>
    Private Sub GetOptSetViews(osc As String, ByRef view As SheetViewModel)
        Try
            Dim p As New FileInfo(ProjectPath)
            Dim optPath As String = p.DirectoryName & "\Views\SOLVED SETS\" & osc
            Dim d As New DirectoryInfo(optPath)
            Dim f() As FileInfo = d.GetFiles("*.dwg")
            view.Views = New ObservableCollection(Of String)
            For Each v As FileInfo In f
                If v.Name.Contains("-" & osc & ".dwg") Then
                    If v.Name.Substring(v.Name.LastIndexOf("-" & osc & ".dwg")) = "-" & osc & ".dwg" Then
                        view.Views.Add(v.Name.Replace("-" & osc & ".dwg", ""))
                    End If
                End If
            Next
        Catch ex As Exception
            ' On any failure, such as a missing folder, Views holds a single empty name, so the
            ' combo box still has one entry.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            view.Views = New ObservableCollection(Of String)
            view.Views.Add("")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a .dwg file in the target folder has a name containing the new sheet
    ''' number. This is a substring test, so number "A1" also matches "A10.dwg". A folder that does
    ''' not exist returns False.
    ''' </summary>
    Private Function CheckIfSheetNumberExists() As Boolean
        Dim ret As Boolean = False
        Dim proj As New FileInfo(ProjectPath)
        Dim subpath As String = ""
        Dim sheetLoc As String
        Dim sheetsPath As DirectoryInfo
        Dim sheets() As FileInfo

        ' Rebuilds the folders between "Sheets" and the file name. For
        ' "C:\P\Sheets\S1\S2\A101.dwg", dirCount is 2 and pieces 3 to 4 give "S1\S2\". With no
        ' "Sheets" segment, start exceeds finish and subpath stays empty.
        If SheetSetRoot = True Then
            Dim pathPieces() As String = OriginalSheet.FilePath.Split("\")
            Dim dirCount As Integer = 0
            For Each piece In pathPieces
                If piece = "Sheets" Then
                    Exit For
                End If
                dirCount += 1
            Next
            Dim start As Integer = dirCount + 1
            Dim finish As Integer = pathPieces.Length - 2
            For subFolder = start To finish
                subpath = subpath & pathPieces(subFolder) & "\"
            Next
        Else
            If SelSubset Is Nothing Then
                subpath = ""
            Else
                subpath = SelSubset.Name & "\"
            End If
        End If

        ' The default target is "<project folder>\Sheets\" plus the subpath.
        sheetLoc = proj.DirectoryName & "\Sheets\" & subpath
        If SheetSetRoot = False Then
            If Not SelSubset Is Nothing Then
                ' A selected subset's own NewSheetLocation replaces the default, with a trailing
                ' backslash added if it is missing.
                sheetLoc = SelSubset.NewSheetLocation
                If Right(sheetLoc, 1) <> "\" Then
                    sheetLoc = sheetLoc & "\"
                End If
            End If
        End If

        sheetsPath = New DirectoryInfo(sheetLoc)
        If Not sheetsPath.Exists Then
            Return False
        End If
        sheets = sheetsPath.GetFiles("*.dwg")

        For Each sh In sheets
            If sh.Name.Contains(NewSheet.SheetNumber) Then
                ret = True
            End If
        Next

        Return ret
    End Function

#End Region

#Region "Commands"

    Private _okcmd As ICommand
    ''' <summary>
    ''' Binds OK to OkCommand_Execute, which is enabled only while OkCommand_CanExecute returns
    ''' True.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return If(_okcmd, New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute))
        End Get
    End Property

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure sets ErrorMessage. Find and replace
    ''' options must both be chosen or both left empty. Replace text without find text is rejected,
    ''' while find text alone is allowed. The sheet-number check reads the disk on every evaluation.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        If String.IsNullOrWhiteSpace(NewSheet.SheetNumber) Then
            ErrorMessage = "Please provide a new sheet number."
            Return False
        ElseIf String.IsNullOrWhiteSpace(NewSheet.SheetTitle) Then
            ErrorMessage = "Please provide a new sheet title."
            Return False
        ElseIf SelOptSel Is Nothing AndAlso Not NewSelOptSel Is Nothing Then
            ErrorMessage = "Please select a 'Find Option'."
            Return False
        ElseIf Not SelOptSel Is Nothing AndAlso NewSelOptSel Is Nothing Then
            ErrorMessage = "Please select a 'Replace Option'."
            Return False
        Else
            If Not String.IsNullOrWhiteSpace(NewSheet.SheetNumber) Then
                If CheckIfSheetNumberExists() Then
                    ErrorMessage = "Sheet Number must be unique."
                    Return False
                End If
            End If
            If Not String.IsNullOrEmpty(ReplaceTxt) AndAlso String.IsNullOrEmpty(FindTxt) Then
                ErrorMessage = "'Find Text' cannot be empty."
                Return False
            End If
        End If

        ' Clearing the message when all checks pass removes any earlier error from the display.
        ErrorMessage = ""
        Return True

    End Function

    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' Setting DialogResult to True closes a window shown with ShowDialog and makes that call
        ' return True.
        DialogResult = True
        Close()
    End Sub

    '
    ' CancelCommand Command
    '
    Private _cancelcmd As ICommand
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return If(_cancelcmd, New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute))
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        ' Closing without setting DialogResult makes ShowDialog return False.
        Close()
    End Sub

#End Region

    ''' <summary>
    ''' Inputs are stored before GetSheetXRefs runs because the scan reads them. Only the title is
    ''' copied to NewSheet, so OK stays disabled until a sheet number is entered. NewOptSels and
    ''' OptSels refer to the same collection object.
    ''' </summary>
    Public Sub New(sh As SheetModel, ss As ObservableCollection(Of SubsetModel),
                   _OptSets As ObservableCollection(Of OptSet),
                   _OptSels As ObservableCollection(Of OptSel),
                   _APJPath As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        OriginalSheet = sh
        NewSheet = New SheetModel
        NewSheet.SheetTitle = sh.SheetTitle

        OptSets = _OptSets
        OptSels = _OptSels
        NewOptSels = _OptSels
        ProjectPath = _APJPath
        HasOptSets = False
        SheetSetRoot = True
        OriginalViews = New ObservableCollection(Of SheetViewModel)
        subSubSet = ""
        Dim pathPieces() As String = OriginalSheet.FilePath.Split("\")
        Dim dirCount As Integer = 0
        For Each piece In pathPieces
            If piece = "Sheets" Then
                Exit For
            End If
            dirCount += 1
        Next
        ' Starts two segments past "Sheets", skipping the first subfolder.
        ' "C:\P\Sheets\S1\S2\A.dwg" gives "S2\", while "C:\P\Sheets\S1\A.dwg" fails the test and
        ' leaves subSubSet empty.
        If dirCount + 2 < pathPieces.Length - 1 Then
            Dim start As Integer = dirCount + 2
            Dim finish As Integer = pathPieces.Length - 2
            For subFolder = start To finish
                subSubSet = subSubSet & pathPieces(subFolder) & "\"
            Next
        End If
        ' Runs the drawing scan while the constructor is still executing, so the rows exist before
        ' the dialog is shown.
        GetSheetXRefs()

        'Get Subsets
        Subsets = ss

        ' XAML bindings resolve against the window itself, that is, against its dependency
        ' properties and commands.
        Me.DataContext = Me
    End Sub

End Class
End Namespace
