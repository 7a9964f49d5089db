' A dialog for cloning a drawing: the constructor takes the source FileModel, folders, option sets
' and option selections, works out a sub-folder path below the drawing set, then reads the source
' drawing's top-level xrefs into OriginalViews before binding the window to itself.
' GetDrawingXRefs uses the drawing's open AutoCAD document if there is one, made active and
' locked, or otherwise reads the DWG into a side database. It turns each xref whose block name
' ends in "-" plus an option-set code into a DrawingViewModel. GetOptSetViews fills each row's
' Views list from DWG names in the matching SOLVED SETS folder, and the two combo-box handlers
' copy one row's new option set or source view to every selected, non-removed row of dgViews.
' OkCommand validates the inputs, reports the first failed rule in ErrorMessage and closes with
' DialogResult True, while CancelCommand just closes; the XAML binds to the dependency properties
' declared here.
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Views
Public Class CloneDrawing
    Inherits Window
    Public lspecFile As String


#Region "FormValidation"
    ''' <summary>
    ''' Set as a side effect of OkCommand_CanExecute: the text of the first rule that fails, or an
    ''' empty string once every rule passes.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(CloneDrawing))
    Public Property ErrorMessage As String
        Get
            Return CStr(GetValue(ErrorMessageProperty))
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

#End Region

#Region "Properties"
    ''' <summary>
    ''' Source drawing: its FilePath is matched against open documents, read as a DWG when none
    ''' matches, and split by the constructor to derive subFolder; GetDrawingXRefs also appends to
    ''' its SolveItems.
    ''' </summary>
    Public Shared ReadOnly OriginalDrawingProperty As DependencyProperty = DependencyProperty.Register("OriginalDrawing", GetType(FileModel), GetType(CloneDrawing))
    Public Property OriginalDrawing As FileModel
        Get
            Return GetValue(OriginalDrawingProperty)
        End Get
        Set(value As FileModel)
            SetValue(OriginalDrawingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Target drawing: the constructor seeds its Name from the original, and OK stays disabled
    ''' while that name is blank or whitespace.
    ''' </summary>
    Public Shared ReadOnly NewDrawingProperty As DependencyProperty = DependencyProperty.Register("NewDrawing", GetType(FileModel), GetType(CloneDrawing))
    Public Property NewDrawing As FileModel
        Get
            Return GetValue(NewDrawingProperty)
        End Get
        Set(value As FileModel)
            SetValue(NewDrawingProperty, value)
        End Set
    End Property
    Public Shared ReadOnly FoldersProperty As DependencyProperty = DependencyProperty.Register("Folders", GetType(ObservableCollection(Of FolderModel)), GetType(CloneDrawing))
    Public Property Folders As ObservableCollection(Of FolderModel)
        Get
            Return GetValue(FoldersProperty)
        End Get
        Set(value As ObservableCollection(Of FolderModel))
            SetValue(FoldersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Destination folder, required by OkCommand_CanExecute only when DrawingSetRoot is False and
    ''' cleared by DrawingSetRoot_Checked.
    ''' </summary>
    Public Shared ReadOnly SelFolderProperty As DependencyProperty = DependencyProperty.Register("SelFolder", GetType(FolderModel), GetType(CloneDrawing))
    Public Property SelFolder As FolderModel
        Get
            Return GetValue(SelFolderProperty)
        End Get
        Set(value As FolderModel)
            SetValue(SelFolderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True, the constructor's default, means no target folder is required.
    ''' </summary>
    Public Shared ReadOnly DrawingSetRootProperty As DependencyProperty = DependencyProperty.Register("DrawingSetRoot", GetType(Boolean), GetType(CloneDrawing))
    Public Property DrawingSetRoot As Boolean
        Get
            Return GetValue(DrawingSetRootProperty)
        End Get
        Set(value As Boolean)
            SetValue(DrawingSetRootProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptSelsProperty As DependencyProperty = DependencyProperty.Register("OptSels", GetType(ObservableCollection(Of OptSel)), GetType(CloneDrawing))
    Public Property OptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(OptSelsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(OptSelsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelOptSel and NewSelOptSel must be chosen together: OkCommand_CanExecute rejects either one
    ''' set without the other.
    ''' </summary>
    Public Shared ReadOnly SelOptSelProperty As DependencyProperty = DependencyProperty.Register("SelOptSel", GetType(OptSel), GetType(CloneDrawing))
    Public Property SelOptSel As OptSel
        Get
            Return GetValue(SelOptSelProperty)
        End Get
        Set(value As OptSel)
            SetValue(SelOptSelProperty, value)
        End Set
    End Property

    Public Shared ReadOnly NewOptSelsProperty As DependencyProperty = DependencyProperty.Register("NewOptSels", GetType(ObservableCollection(Of OptSel)), GetType(CloneDrawing))
    Public Property NewOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(NewOptSelsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(NewOptSelsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly NewSelOptSelProperty As DependencyProperty = DependencyProperty.Register("NewSelOptSel", GetType(OptSel), GetType(CloneDrawing))
    Public Property NewSelOptSel As OptSel
        Get
            Return GetValue(NewSelOptSelProperty)
        End Get
        Set(value As OptSel)
            SetValue(NewSelOptSelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A replacement text without a find text blocks OK; a find text alone is accepted.
    ''' </summary>
    Public Shared ReadOnly FindTextProperty As DependencyProperty = DependencyProperty.Register("FindTxt", GetType(String), GetType(CloneDrawing))
    Public Property FindTxt As String
        Get
            Return CStr(GetValue(FindTextProperty))
        End Get
        Set(value As String)
            SetValue(FindTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceTextProperty As DependencyProperty = DependencyProperty.Register("ReplaceTxt", GetType(String), GetType(CloneDrawing))
    Public Property ReplaceTxt As String
        Get
            Return CStr(GetValue(ReplaceTextProperty))
        End Get
        Set(value As String)
            SetValue(ReplaceTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One row per distinct xref block name found by GetDrawingXRefs, each carrying its original
    ''' option set and source view plus the new ones chosen in dgViews.
    ''' </summary>
    Public Shared ReadOnly OriginalViewsProperty As DependencyProperty = DependencyProperty.Register("OriginalViews", GetType(ObservableCollection(Of DrawingViewModel)), GetType(CloneDrawing))
    Public Property OriginalViews As ObservableCollection(Of DrawingViewModel)
        Get
            Return GetValue(OriginalViewsProperty)
        End Get
        Set(value As ObservableCollection(Of DrawingViewModel))
            SetValue(OriginalViewsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOriginalViewProperty As DependencyProperty = DependencyProperty.Register("SelOriginalView", GetType(ObservableCollection(Of DrawingViewModel)), GetType(CloneDrawing))

    Public Property SelOriginalView As ObservableCollection(Of DrawingViewModel)
        Get
            Return GetValue(SelOriginalViewProperty)
        End Get
        Set(value As ObservableCollection(Of DrawingViewModel))
            SetValue(SelOriginalViewProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only the directory of this path is used, as the base of the SOLVED SETS folders searched by
    ''' GetOptSetViews.
    ''' </summary>
    Public Shared ReadOnly ProjectPathProperty As DependencyProperty = DependencyProperty.Register("ProjectPath", GetType(String), GetType(CloneDrawing))
    Public Property ProjectPath As String
        Get
            Return CStr(GetValue(ProjectPathProperty))
        End Get
        Set(value As String)
            SetValue(ProjectPathProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' All available option sets, handed to each DrawingViewModel so a new option set can be picked
    ''' from them.
    ''' </summary>
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(CloneDrawing))
    Public Property OptSets As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(OptSetsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOptSetProperty As DependencyProperty = DependencyProperty.Register("SelOptSet", GetType(OptSet), GetType(CloneDrawing))
    Public Property SelOptSet As OptSet
        Get
            Return CType(GetValue(SelOptSetProperty), OptSet)
        End Get
        Set(value As OptSet)
            SetValue(SelOptSetProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Stays False unless GetDrawingXRefs added at least one row to OriginalViews.
    ''' </summary>
    Public Shared ReadOnly HasOptSetsProperty As DependencyProperty = DependencyProperty.Register("HasOptSets", GetType(Boolean), GetType(CloneDrawing))
    Public Property HasOptSets As Boolean
        Get
            Return CType(GetValue(HasOptSetsProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(HasOptSetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the folder segments between the drawing set and the file name, each followed by a
    ''' backslash, as built in the constructor; empty when the path has none.
    ''' </summary>
    Public Shared ReadOnly subSubSetProperty As DependencyProperty = DependencyProperty.Register("subSubSet", GetType(String), GetType(CloneDrawing))
    Public Property subFolder As String
        Get
            Return CType(GetValue(subSubSetProperty), String)
        End Get
        Set(value As String)
            SetValue(subSubSetProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Option sets of every solve item on OriginalDrawing, in order and with repeats kept;
    ''' GetDrawingXRefs searches xref names for each of their codes.
    ''' </summary>
    Public Shared ReadOnly DrawingOptSetsProperty As DependencyProperty = DependencyProperty.Register("DrawingOptSets", GetType(ObservableCollection(Of OptSet)), GetType(CloneDrawing))
    Public Property DrawingOptSets As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(DrawingOptSetsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(DrawingOptSetsProperty, value)
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Clearing SelFolder when the root option is on means no folder choice stays selected while
    ''' the clone targets the root.
    ''' </summary>
    Private Sub DrawingSetRoot_Checked(sender As Object, e As RoutedEventArgs)
        If DrawingSetRoot Then
            SelFolder = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Applies the option set picked in one row's combo box to every selected row that is not
    ''' removed; the row that raised the event is refreshed here only if it is among the selected
    ''' rows.
    ''' </summary>
    Private Sub CbNewOptSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cb As ComboBox = CType(sender, ComboBox)
        Dim oo As DrawingViewModel = CType(cb.DataContext, DrawingViewModel) 'source opt old

        For Each dvm As DrawingViewModel In dgViews.SelectedItems
            If dvm.IsNotRemoved Then
                dvm.NewOptSet = oo.NewOptSet 'update selection for all selected items
                ' Rebuilds this row's Views from the SOLVED SETS folder of the new code before the
                ' source view is checked against it.
                GetOptSetViews(dvm.NewOptSet.Code, dvm) 'update Views list based on new OptSet
            End If

            ' Removed rows are left alone. NewSourceViewName is overwritten only when the
            ' original SourceViewName is absent from the list; otherwise the current choice is
            ' kept.
            Dim r As Boolean = True 'default to true, then search
            ' For example, SourceViewName "Plan" with Views {"Elev","Plan"} leaves
            ' NewSourceViewName as it is, whereas Views {"Elev"} sets it to "Elev", the first
            ' entry.
            For Each s As String In dvm.Views
                If dvm.SourceViewName = s Then
                    r = False
                End If
            Next

            If r AndAlso dvm.IsNotRemoved Then 'reset NewSourceView selection if that Drawing does not have that available from the newOptSet
                dvm.NewSourceViewName = dvm.Views(0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills view.Views with the view names available for option-set code osc, searching below the
    ''' project file's directory: a row whose FilePath contains \Views\ searches Constructs\SOLVED
    ''' SETS, one containing \Constructs\ searches Elements\SOLVED SETS.
    ''' </summary>
    Private Sub GetOptSetViews(osc As String, ByRef view As DrawingViewModel)
        Try
            Dim fi As New IO.FileInfo(ProjectPath)
            Dim cp = ""
            If view.FilePath.Contains("\Views\") Then
                cp = "\Constructs\SOLVED SETS\"
            ElseIf view.FilePath.Contains("\Constructs\") Then
                cp = "\Elements\SOLVED SETS\"
            End If

            ' With code B2 and a project file in C:\Proj, a views drawing searches
            ' C:\Proj\Constructs\SOLVED SETS\B2.
            Dim t As String = fi.DirectoryName & cp & osc

            Dim toFind As New IO.DirectoryInfo(t)
            Dim files As IO.FileInfo() = toFind.GetFiles("*.dwg")
            ' The list is rebuilt from scratch on each call, so names found for a previous code
            ' never remain.
            view.Views = New ObservableCollection(Of String)
            For Each f As IO.FileInfo In files
                ' Keeps files whose names end in "-" & osc & ".dwg" and lists them without that
                ' suffix: with osc B2, Plan-B2.dwg yields "Plan" and Plan-B3.dwg is skipped.
                If f.Name.Contains("-" & osc) Then
                    If f.Name.Substring(f.Name.LastIndexOf("-" & osc & ".dwg")) = "-" & osc & ".dwg" Then
                        view.Views.Add(f.Name.Replace("-" & osc & ".dwg", ""))
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception, such as a missing folder, leaves the row with a single empty view
            ' name and logs a warning instead of propagating.
            view.Views = New ObservableCollection(Of String)
            view.Views.Add("")
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the source view picked in one row to every selected row not marked removed, like
    ''' CbNewOptSet_SelectionChanged but without refreshing Views.
    ''' </summary>
    Private Sub CbNewSourceView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cb As ComboBox = CType(sender, ComboBox)
        Dim si As DrawingViewModel = CType(cb.DataContext, DrawingViewModel) 'source item
        For Each dvm As DrawingViewModel In dgViews.SelectedItems
            If dvm.IsNotRemoved Then
                dvm.NewSourceViewName = si.NewSourceViewName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects the drawing's solve items, then lists its top-level xrefs whose block names end in
    ''' "-" plus one of those option-set codes, building one DrawingViewModel per distinct name.
    ''' </summary>
    Private Sub GetDrawingXRefs()
        ' Items are appended to OriginalDrawing.SolveItems, so entries already there also
        ' contribute their option sets below.
        For Each item As SolveItem In SheetTools.GetDrawingSolveItems(OriginalDrawing, False)
            OriginalDrawing.SolveItems.Add(item)
        Next
        DrawingOptSets = New ObservableCollection(Of OptSet)
        For Each item As SolveItem In OriginalDrawing.SolveItems
            DrawingOptSets.Add(item.OptSet)
        Next

        ' Side database created without a default drawing; it is used only when the drawing is not
        ' open in AutoCAD.
        Dim db As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim l As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tt As Boolean = False
        ' Open documents are matched by file name ignoring case; when one matches, the side
        ' database is disposed and the document's own database is used.
        For Each d As Autodesk.AutoCAD.ApplicationServices.Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
            If d.Database.Filename.ToLower = OriginalDrawing.FilePath.ToLower Then
                tt = True
                db.Dispose()
                db = d.Database
                doc = d
                Exit For
            End If
        Next
        Try
        If tt Then
            ' The matching document is made active and locked before WorkingDatabase, the active
            ' document's database, is opened for write.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc
            l = doc.LockDocument()
            db = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
        Else
            ' A closed drawing is read from disk while letting other processes keep reading and
            ' writing the file.
            db.ReadDwgFile(OriginalDrawing.FilePath, IO.FileShare.ReadWrite, False, "")
        End If

        Dim oids As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        Using t As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction
        ' True includes ghost xref nodes; node 0 of the graph is the host drawing itself, which is
        ' why the loop below starts at 1.
        Dim xrg As Autodesk.AutoCAD.DatabaseServices.XrefGraph = db.GetHostDwgXrefGraph(True)
        Dim bt As Autodesk.AutoCAD.DatabaseServices.BlockTable = t.GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
        For y = 0 To DrawingOptSets.Count - 1 'Original Drawing OptSet loop
            Dim f As Boolean = False 'OptSet Found
            Dim oc As String = DrawingOptSets(y).Code
            For i = 1 To xrg.NumNodes - 1
                Dim xGrNode As Autodesk.AutoCAD.DatabaseServices.XrefGraphNode = (xrg.GetXrefNode(i))
                ' Nested xrefs are skipped, so only xrefs attached directly to this drawing become
                ' rows.
                If xGrNode.IsNested = False Then
                    Dim btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = t.GetObject(xGrNode.BlockTableRecordId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    Try
                        If btr.Name.Contains("-" & oc) Then
                            ' Requires the last "-" & oc to sit at the very end of the block name:
                            ' with oc B2, Plan-B2 matches and Plan-B2-Rev does not.
                            If btr.Name.Substring(btr.Name.LastIndexOf("-" & oc)) = "-" & oc Then
                                Dim dvm As New DrawingViewModel
                                dvm.OptSetCode = DrawingOptSets(y).Code
                                Dim sv As String = ""
                                ' Replace strips every "-" & oc from the name, giving the bare
                                ' view name, e.g. Plan-B2 becomes Plan.
                                sv = btr.Name.Replace("-" & oc, "")
                                dvm.SourceViewName = sv
                                dvm.ViewTitle = btr.Name
                                dvm.OptSets = OptSets
                                dvm.OriginalOptSet = DrawingOptSets(y)
                                ' btr.Database is the database the block record was opened from,
                                ' so FilePath is the host drawing's path, and GetOptSetViews picks
                                ' its search folder from it.
                                dvm.FilePath = btr.Database.Filename
                                getOptSetViews(dvm.OptSetCode, dvm)

                                'Views List
                                'on select new opt set, use osc to read the folder to get view names
                                'remove extension, remove ends of string until last - and then add to list for each index

                                Dim p As Boolean = False
                                ' Rows are unique by ViewTitle, so a block name reached again
                                ' through a repeated code in DrawingOptSets is added only once.
                                For Each j As DrawingViewModel In OriginalViews
                                    If j.ViewTitle = dvm.ViewTitle Then
                                        p = True
                                    End If
                                Next

                                If Not p Then
                                    OriginalViews.Add(dvm)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one xref node is logged and the loop goes on with the next
                        ' node.
                        f = True
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End Try
                End If
            Next
            If f Then
            End If
        Next

        t.Commit()
        End Using
        Finally
            ' Runs even after an exception: the document lock is released, and the database is
            ' disposed only when it is the side database rather than an open document's.
            If l IsNot Nothing Then l.Dispose()
            If Not tt Then db.Dispose()
        End Try

        ' HasOptSets is only raised here and never cleared.
        If OriginalViews.Count > 0 Then
            HasOptSets = True
        End If
    End Sub

#Region "Commands"


#Region "Ok"
    ''' <summary>
    ''' A new RelayCommand is built on each read; the window reaches it through the DataContext set
    ''' in the constructor.
    ''' </summary>
    Public ReadOnly Property OkCommand As System.Windows.Input.ICommand
        Get
            Return New GarbeRen.Acad.SSM.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Rules are checked in order and the first failure returns False with its message in
    ''' ErrorMessage; e.g. with no find option, a replace option chosen and an empty name, the
    ''' find-option message is shown.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If SelOptSel Is Nothing AndAlso NewSelOptSel IsNot Nothing Then
            ErrorMessage = "Please select a 'Find Option'."
            Return False
        End If
        ' A blank or whitespace-only name fails, even though the constructor pre-fills it from the
        ' original.
        If String.IsNullOrWhiteSpace(Me.NewDrawing.Name) Then
            ErrorMessage = "Please provide a new drawing name."
            Return False
        End If

        If DrawingSetRoot = False AndAlso SelFolder Is Nothing Then
            ErrorMessage = "Please provide a new drawing folder."
            Return False
        End If

        If SelOptSel IsNot Nothing AndAlso NewSelOptSel Is Nothing Then
            ErrorMessage = "Please Select a 'Replace Option'."
            Return False
        End If

        If Not String.IsNullOrEmpty(ReplaceTxt) AndAlso String.IsNullOrEmpty(FindTxt) Then
            ErrorMessage = "'Find Text' cannot be empty."
            Return False
        End If

        ErrorMessage = ""
        Return True
    End Function

    ''' <summary>
    ''' DialogResult True is what ShowDialog returns to the caller; WPF only allows setting it on a
    ''' window opened with ShowDialog.
    ''' </summary>
    Private Sub OkCommand_Execute(obj As Object)
        Me.DialogResult = True
        Me.Close()
    End Sub

#End Region

#Region "Cancel"
    Public ReadOnly Property CancelCommand As System.Windows.Input.ICommand
        Get
            Return New GarbeRen.Acad.SSM.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closes without setting DialogResult, so ShowDialog does not return True.
    ''' </summary>
    Private Sub CancelCommand_Execute(obj As Object)
        Me.Close()
    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Window state and OriginalViews are set up before GetDrawingXRefs runs, since it reads
    ''' OriginalDrawing, OptSets and ProjectPath and appends to OriginalViews.
    ''' </summary>
    Public Sub New(ByVal fm As FileModel, ByVal fms As ObservableCollection(Of FolderModel), _OptSets As ObservableCollection(Of OptSet), _OptSels As ObservableCollection(Of OptSel), _APJPath As String)
        InitializeComponent()
        OriginalDrawing = fm
        NewDrawing = New FileModel
        NewDrawing.Name = OriginalDrawing.Name
        OptSets = _OptSets
        OptSels = _OptSels
        ' NewOptSels receives the same collection instance as OptSels, not a copy.
        NewOptSels = _OptSels
        ProjectPath = _APJPath
        HasOptSets = False
        DrawingSetRoot = True
        OriginalViews = New ObservableCollection(Of DrawingViewModel)
        subFolder = ""

        ':: DETERMINE THE RIGHT ORDER OF SUBFOLDERS TO RECREATE FOLDER-PATH IN upper LEVEL
        Dim fpa = OriginalDrawing.FilePath.Split("\")
        ' pf becomes the index of the first "Drawings" segment, or the segment count if there is
        ' none; segments from two past it up to the one before the file name go into subFolder.
        ' C:\P\Drawings\Set\A\B\x.dwg gives pf 2 and subFolder "A\B\", while a path with no
        ' "Drawings" segment leaves subFolder empty.
        Dim pf = 0
        For Each ste In fpa
            If ste = "Drawings" Then
                Exit For
            End If
            pf += 1
        Next
        If pf + 2 < fpa.Length - 1 Then
            For i = pf + 2 To fpa.Length - 2
                subFolder = subFolder & fpa(i) & "\"
            Next
        End If

        GetDrawingXRefs()

        Folders = fms
        ' DataContext is assigned last, after the xref scan, so bindings first resolve against
        ' fully populated properties.
        Me.DataContext = Me
    End Sub

End Class
End Namespace
