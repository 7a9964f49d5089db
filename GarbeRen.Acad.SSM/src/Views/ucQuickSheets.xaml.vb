' A WPF user control that shows the active project's sheets as a tree rooted at a SubsetModel and
' exposes the tree's actions as ICommands: refresh, check a subset, copy and paste, clone, delete,
' and batch find/replace of option sets, option selections and sheet text. Each command that
' changes the sheet set calls SheetTools or ProjectTools and then calls RefreshAll, which rebuilds
' Sheets from the spec file beside the current project file. RefreshAll also sets lspecFile and
' prj, which the clone and find/replace commands read. The constructor calls RefreshAll before it
' sets the data context. Every RefreshAll empties Clipboard, so copied sheets can only be pasted
' until the next refresh.
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Common
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports ACSMCOMPONENTSLib
Imports GarbeRen.Acad.Common
Imports Autodesk.Aec.PropertyData
Imports GarbeRen.Common.Models
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Xml.Linq
Imports System.Windows.Controls
Imports Autodesk.Aec.ApplicationServices
Imports System.Collections.Generic
Imports GarbeRen.Acad.SSM.Helpers
Imports System.Windows.Input

Namespace Views
''' <summary>
''' Interaction logic for ucQuickSheets.xaml
''' </summary>
Partial Public Class ucQuickSheets
    Inherits UserControl

    ''GarbeRen
    Public lspecFile As String
    ''Project
    Public prj As Project

    ''' <summary>
    ''' Icommand for reloading the tree from db
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property RefreshCommand As ICommand
        Get
            ' Every read of this property builds a new RelayCommand around the two private
            ' handlers below, so no command state survives between reads.
            Return New RelayCommand(AddressOf RefreshCommand_Execute,
                                    AddressOf RefreshCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Refresh is always enabled, even when no project is current; RefreshAll then shows an empty
    ''' root.
    ''' </summary>
    Private Function RefreshCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub RefreshCommand_Execute(ByVal obj As Object)
        ' False leaves xrefs out of the rebuilt tree; RefreshWithXrefsCommand is the only caller
        ' here that passes True.
        RefreshAll(False)
    End Sub

    ''' <summary>
    ''' Icommand for reloading the tree from db, including xrefs
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property RefreshWithXrefsCommand As ICommand
        Get
            ' This follows the same pattern as RefreshCommand: a new RelayCommand on each read.
            Return New RelayCommand(AddressOf RefreshWithXrefsCommand_Execute,
                                    AddressOf RefreshWithXrefsCommand_CanExecute)

        End Get
    End Property
    Private Function RefreshWithXrefsCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub RefreshWithXrefsCommand_Execute(ByVal obj As Object)
        ' True is passed on to SheetTools.GetProjectSheets, so xrefs are included in the rebuilt
        ' tree.
        RefreshAll(True)
    End Sub

    ''' <summary>
    ''' ICommand to check off subset
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SubsetClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SubsetClickCommand_Execute,
                                    AddressOf SubsetClickCommand_CanExecute)
        End Get
    End Property
    Private Function SubsetClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SubsetClickCommand_Execute(obj As Object)
        ' The command parameter comes from the view, and anything that is not a SubsetModel is
        ' ignored without a message.
        If Not TypeOf (obj) Is SubsetModel Then Exit Sub

        Dim sm As SubsetModel = CType(obj, SubsetModel)
        ' The subset's current IsSelected value is pushed down to its sheets through SelAllSheets,
        ' so checking or unchecking a subset gives all of its sheets the same state.
        If sm.IsSelected Then
            sm.SelAllSheets(True)
        Else
            sm.SelAllSheets(False)
        End If
    End Sub
    ''' <summary>
    ''' ICommand to delete the sheet
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DeleteSheetCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteSheetCommand_Execute,
                                    AddressOf DeleteSheetCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteSheetCommand_CanExecute(ByVal obj As Object) As Boolean

        ' Deleting is disabled while the sheet's drawing is open in any AutoCAD document. Paths
        ' are compared after ToLower, so "C:\P\A-101.dwg" and "c:\p\a-101.dwg" count as the same
        ' file, and the command is disabled.
        If TypeOf (obj) Is SheetModel Then
            Dim sm As SheetModel = CType(obj, SheetModel)
            ''check if file is loaded in autocad
            Dim docs As DocumentCollection = acApp.DocumentManager
            For Each doc As Document In docs
                If doc.Database.Filename.ToLower = sm.FilePath.ToLower Then Return False
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The parameter is typed SheetModel here. CanExecute has already returned False for any other
    ''' parameter type.
    ''' </summary>
    Private Sub DeleteSheetCommand_Execute(sh As SheetModel)
        ' Nothing is deleted unless the user answers Yes.
        If MessageBox.Show("Delete '" + sh.SheetName + "' ?", "Delete Sheet?", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        Dim coll As New List(Of SheetModel)
        coll.Add(sh)
        ' The active document is ensured before SheetTools.DeleteSheets runs, in the same order as
        ' in DeleteCheckedCommand_Execute.
        DwgTools.EnsureActiveDocument()
        SheetTools.DeleteSheets(Of SheetModel)(coll, True)
        ' The project is refreshed first and then the tree is rebuilt. The rebuild also empties
        ' Clipboard.
        ProjectTools.RefreshActiveProject()
        RefreshAll(False)
    End Sub

    ''' <summary>
    ''' ICommand to copy the sheet
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CopySheetCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CopySheetCommand_Execute,
                                    AddressOf CopySheetCommand_CanExecute)
        End Get
    End Property
    Private Function CopySheetCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Enabled only when the parameter is a single SheetModel.
        If TypeOf (obj) Is SheetModel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CopySheetCommand_Execute(sh As SheetModel)
        ' The clipboard is replaced rather than appended to, so copying one sheet discards any
        ' sheets marked before it.
        Clipboard = New ObservableCollection(Of SheetModel)
        Clipboard.Add(sh)
    End Sub

    ''' <summary>
    ''' ICommand to clone the sheet
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CloneSheetCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CloneSheetCommand_Execute,
                                    AddressOf CloneSheetCommand_CanExecute)
        End Get
    End Property
    Private Function CloneSheetCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is SheetModel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CloneSheetCommand_Execute(sh As SheetModel)
        ' CloneSheets is rebuilt to hold only this one sheet before it is handed to
        ' SheetTools.CloneSheets.
        CloneSheets = New ObservableCollection(Of SheetModel)
        CloneSheets.Add(sh)

        ''get parent subset
        Dim tgtSubset As AcSmSubset = Nothing
        ' The clone goes into the sheet's owner when that owner is a subset. If the owner is any
        ' other type, tgtSubset stays Nothing and is passed on as Nothing.
        Dim asmSheet As AcSmSheet = SheetTools.GetSheet(sh)
        Dim owner As IAcSmPersist = asmSheet.GetOwner
        If owner.GetTypeName = "AcSmSubset" Then tgtSubset = SheetTools.GetSubset(New SubsetModel(owner))
        ''save optsets
        Dim optsets As ObservableCollection(Of OptSet) = GarbeRenXml.GetOptSets(lspecFile)
        SheetTools.CloneSheets(tgtSubset, CloneSheets, lspecFile)
        ' Here the tree is rebuilt before the project refresh, which is the reverse of the delete
        ' commands' order.
        RefreshAll(False)
        ProjectTools.RefreshActiveProject()
    End Sub
    ''' <summary>
    ''' ICommand to clone the sheet
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CloneCheckedSheetsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CloneCheckedSheetsCommand_Execute,
                                    AddressOf CloneCheckedSheetsCommand_CanExecute)
        End Get
    End Property
    Private Function CloneCheckedSheetsCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Enabled only when at least one sheet is checked anywhere in the tree; GetSelectedSheets
        ' is evaluated again on each query.
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CloneCheckedSheetsCommand_Execute(obj As Object)
        ' Each checked sheet is cloned on its own, with a fresh CloneSheets and its own parent
        ' subset, so checked sheets from different subsets are cloned into their own subsets. The
        ' refresh runs once, after the loop.
        For Each sh As SheetModel In Sheets.GetSelectedSheets
            CloneSheets = New ObservableCollection(Of SheetModel)
            CloneSheets.Add(sh)
            ''get parent subset
            Dim tgtSubset As AcSmSubset = Nothing
            Dim asmSheet As AcSmSheet = SheetTools.GetSheet(sh)
            Dim owner As IAcSmPersist = asmSheet.GetOwner
            If owner.GetTypeName = "AcSmSubset" Then tgtSubset = SheetTools.GetSubset(New SubsetModel(owner))
            ''save optsets
            Dim optsets As ObservableCollection(Of OptSet) = GarbeRenXml.GetOptSets(lspecFile)
            SheetTools.CloneSheets(tgtSubset, CloneSheets, lspecFile)
        Next
        RefreshAll(False)
        ProjectTools.RefreshActiveProject()
    End Sub


    ''' <summary>
    ''' Icommand to mark selected sheets to be copied
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CopyCheckedCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CopyCheckedCommand_Execute,
                                    AddressOf CopyCheckedCommand_CanExecute)
        End Get
    End Property
    Private Function CopyCheckedCommand_CanExecute(ByVal obj As Object) As Boolean
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CopyCheckedCommand_Execute(obj As Object)
        ' Takes a copy of the checked sheets at this moment. Checking or unchecking sheets later
        ' does not change what Paste will use.
        Clipboard = New ObservableCollection(Of SheetModel)(Sheets.GetSelectedSheets)
    End Sub

    ''' <summary>
    ''' ICommand to paste sheets currently in clipboard
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property PasteCommand As ICommand
        Get
            Return New RelayCommand(AddressOf PasteCommand_Execute,
                                    AddressOf PasteCommand_CanExecute)
        End Get
    End Property
    Private Function PasteCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Because RefreshAll empties Clipboard, Paste is enabled only between a copy and the next
        ' refresh.
        If Clipboard.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The paste target depends on the parameter. A SubsetModel is used directly, and a SheetModel
    ''' resolves to its owning subset. Any other parameter, or a sheet not owned by a subset, leaves
    ''' the target as Nothing.
    ''' </summary>
    Private Sub PasteCommand_Execute(obj As Object)
        Dim tgtSubset As AcSmSubset = Nothing
        If TypeOf (obj) Is SubsetModel Then
            tgtSubset = SheetTools.GetSubset(TryCast(obj, SubsetModel))
        ElseIf TypeOf obj Is SheetModel Then
            ''get parent subset if not existing
            Dim asmSheet As AcSmSheet = SheetTools.GetSheet(CType(obj, SheetModel))
            Dim owner As IAcSmPersist = asmSheet.GetOwner
            If owner.GetTypeName = "AcSmSubset" Then tgtSubset = SheetTools.GetSubset(New SubsetModel(owner))
        End If
        ' ToList hands SheetTools a separate list. The RefreshAll that follows empties Clipboard,
        ' so a second paste needs a new copy first.
        SheetTools.PasteSheets(tgtSubset, Clipboard.ToList)
        RefreshAll(False)
        ProjectTools.RefreshActiveProject()
    End Sub

    ''' <summary>
    ''' ICommand to delete marked sheets
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DeleteCheckedCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteCheckedCommand_Execute,
                                    AddressOf DeleteCheckedCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteCheckedCommand_CanExecute(ByVal obj As Object) As Boolean
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DeleteCheckedCommand_Execute(obj As Object)

        ' The checked sheets are read again here instead of being reused from CanExecute.
        Dim coll As List(Of SheetModel) = Sheets.GetSelectedSheets
        ' If the checked set is empty by now, nothing happens and no prompt is shown.
        If coll.Count < 1 Then Exit Sub
        ' The prompt shows the count; with three sheets checked it reads "Delete (3) sheets?".
        If MessageBox.Show("Delete (" + CStr(coll.Count) + ") sheets?", "Delete Sheets?", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        DwgTools.EnsureActiveDocument()
        SheetTools.DeleteSheets(Of SheetModel)(coll, True)
        ProjectTools.RefreshActiveProject()
        RefreshAll(False)
    End Sub

    ''' <summary>
    ''' ICommand to batch find/replace optsets
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FindReplaceOptSetCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FindReplaceOptSetCommand_Execute,
                                    AddressOf FindReplaceOptSetCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceOptSetCommand_CanExecute(ByVal obj As Object) As Boolean
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the list of option sets used by the checked sheets, lets the user choose one to find
    ''' and one to replace, and applies that single pair to the checked sheets.
    ''' </summary>
    Private Sub FindReplaceOptSetCommand_Execute(obj As Object)
        ''send a list of optsets affected by find value
        ''user could choose a replace which would affect non-selected sheets

        Dim lXDoc As XDocument = XDocument.Load(lspecFile)
        Dim affOptSets As New List(Of OptSet)

        ''get optsets for each sheet in selected sheets
        For Each sh As SheetModel In Sheets.GetSelectedSheets
            ' The project file is looked up by the sheet's path, so the sheet must belong to prj,
            ' which RefreshAll set.
            Dim tgtFile As ProjectFile = prj.GetFile(sh.FilePath)
            Dim solveItems As New List(Of SolveItem)
            ProjectTools.GetNestedSolveItems(lXDoc, prj, tgtFile, solveItems, False)
            ' The solve result replaces the sheet model's SolveItems, so the tree shows the
            ' freshly solved items.
            sh.SolveItems = New ObservableCollection(Of SolveItem)(solveItems)
            For Each item As SolveItem In sh.SolveItems
                ' Duplicates are removed by Code, and the first instance found is kept. If two
                ' sheets both use the same code, it appears once.
                Dim qry = From ost As GarbeRen.Common.Models.OptSet In affOptSets Where ost.Code = item.OptSet.Code
                If qry.Count < 1 Then ''not already in the list
                    affOptSets.Add(item.OptSet)
                End If

            Next
        Next
        ''sort list
        Dim reSorted As List(Of OptSet) = affOptSets.OrderBy(Function(ost) ost.Code).ToList
        ' The list is sorted by Code and copied into an ObservableCollection that serves as the
        ' dialog's find list.
        Dim optSets As New ObservableCollection(Of OptSet)
        For Each os As OptSet In reSorted
            optSets.Add(os)
        Next
        Dim bpOptSet As New BatchFindReplaceSheetOptSet
        bpOptSet.FindOptSets = optSets
        ' The replace choices are every option set in the spec plus the mirror option sets, not
        ' only those found on the checked sheets.
        bpOptSet.ReplaceOptSets = GarbeRenXml.GetOptSets(lspecFile)
        For Each mOptSet As OptSet In ProjectTools.GetMirrorOptSets()
            bpOptSet.ReplaceOptSets.Add(mOptSet)
        Next
        ' ShowModalWindow returns the dialog result. Only True continues; False or no result
        ' leaves the sheets unchanged.
        Dim ret = acApp.ShowModalWindow(bpOptSet)
        If ret Then
            Dim find As New List(Of OptSet)
            ' Exactly one find entry and one replace entry are passed, taken from the dialog's
            ' selections.
            find.Add(bpOptSet.SelFindOptSet)
            Dim repl As New List(Of OptSet)
            repl.Add(bpOptSet.SelReplaceOptSet)
            ''do the replace
            SheetTools.FindReplaceSheetOptSet(Of SheetModel)(find, repl, Sheets.GetSelectedSheets, True, "", "")

            ' The tree is rebuilt only when the replace ran.
            RefreshAll(False)
        End If
    End Sub

    ''' <summary>
    ''' ICommand to batch find/replace optsels
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FindReplaceOptSelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FindReplaceOptSelCommand_Execute,
                                    AddressOf FindReplaceOptSelCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceOptSelCommand_CanExecute(ByVal obj As Object) As Boolean
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Works like the option set replace, but collects the distinct option selections across all
    ''' option sets of the checked sheets. The chosen find/replace pair is then turned into option
    ''' set pairs per sheet.
    ''' </summary>
    Private Sub FindReplaceOptSelCommand_Execute(obj As Object)
        ''send a list of optsets affected by find value
        ''user could choose a replace which would affect non-selected sheets
        ''also if they select a replace OS which is not in all sheets,
        ''this would make those sheets have a bad project continuity and would require action

        ''first, we must load and solve the selected sheets
        Dim lXDoc As XDocument = XDocument.Load(lspecFile)
        ' Solve items are gathered per sheet exactly as in FindReplaceOptSetCommand_Execute, and
        ' sh.SolveItems is replaced the same way.
        Dim affOptSels As New List(Of OptSel)

        ''get optsets for each sheet in selected sheets
        For Each sh As SheetModel In Sheets.GetSelectedSheets
            Dim tgtFile As ProjectFile = prj.GetFile(sh.FilePath)
            Dim solveItems As New List(Of SolveItem)
            ProjectTools.GetNestedSolveItems(lXDoc, prj, tgtFile, solveItems, False)
            sh.SolveItems = New ObservableCollection(Of SolveItem)(solveItems)
            For Each item As SolveItem In sh.SolveItems
                For Each curOptSel As OptSel In item.OptSet.OptSels
                    ' Duplicates are removed by Code across all sheets and option sets, and the
                    ' first OptSel seen is kept.
                    Dim qry = From osTmp As OptSel In affOptSels Where curOptSel.Code = osTmp.Code
                    If qry.Count < 1 Then ''not already in the list
                        affOptSels.Add(curOptSel)
                    End If
                Next
            Next
        Next
        ''sort list
        Dim reSorted As List(Of OptSel) = affOptSels.OrderBy(Function(os) os.Code).ToList
        Dim optSels As New ObservableCollection(Of OptSel)
        For Each os As OptSel In reSorted
            optSels.Add(os)
        Next
        Dim bpOptSel As New BatchFindReplaceSheetOptSel
        bpOptSel.FindOptSels = optSels
        ' The replace choices come straight from the spec through GarbeRenXml.GetOptSels.
        bpOptSel.ReplaceOptSels = GarbeRenXml.GetOptSels(lspecFile, True)

        Dim ret = acApp.ShowModalWindow(bpOptSel)
        If ret Then
            ' The same two lists are handed to SheetTools.FindReplaceOptSel for every checked
            ' sheet and are then given to a single FindReplaceSheetOptSet call. Whatever pairs
            ' they hold after the loop are applied in one pass.
            Dim find As New List(Of OptSet)
            Dim repl As New List(Of OptSet)
            For Each sh As SheetModel In Sheets.GetSelectedSheets
                SheetTools.FindReplaceOptSel(bpOptSel.SelFindOptSel, bpOptSel.SelReplaceOptSel, lspecFile, sh, find, repl)
            Next
            SheetTools.FindReplaceSheetOptSet(Of SheetModel)(find, repl, Sheets.GetSelectedSheets, True, "", "")
            RefreshAll(False)
        End If
    End Sub

    ''' <summary>
    ''' ICommand batch FR sheet text
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FindReplaceSheetTextCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FindReplaceSheetTextCommand_Execute,
                                    AddressOf FindReplaceSheetTextCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceSheetTextCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Enabled only when the parameter is a single SheetModel.
        If TypeOf (obj) Is SheetModel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub FindReplaceSheetTextCommand_Execute(sh As SheetModel)
        Dim bp As New BatchFindReplaceSheetText
        Dim ret = acApp.ShowModalWindow(bp)
        If ret Then
            ' The one sheet is wrapped in a list so the same batch method serves single and
            ' checked sheets.
            Dim sheetList As New List(Of SheetModel)({sh})
            ' The find and replace strings are read from the dialog's text boxes after it closes.
            ' No tree refresh follows.
            SheetTools.FindReplaceSheetText(Of SheetModel)(bp.tbFind.Text, bp.tbReplace.Text, sheetList, True)
        End If
    End Sub

    ''' <summary>
    ''' ICommand batch FR sheet text for all selected sheets
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FindReplaceTextCheckedSheetsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf FindReplaceTextCheckedSheetsCommand_Execute,
                                    AddressOf FindReplaceTextCheckedSheetsCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceTextCheckedSheetsCommand_CanExecute(ByVal obj As Object) As Boolean
        If Sheets.GetSelectedSheets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub FindReplaceTextCheckedSheetsCommand_Execute(obj As Object)
        Dim bp As New BatchFindReplaceSheetText
        Dim ret = acApp.ShowModalWindow(bp)
        If ret Then
            ' Applies the replace to every checked sheet in one call. As with the single-sheet
            ' version, the tree is not rebuilt.
            SheetTools.FindReplaceSheetText(Of SheetModel)(bp.tbFind.Text, bp.tbReplace.Text, Sheets.GetSelectedSheets, True)

        End If
    End Sub


    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        '' Load the tree
        RefreshAll(False)
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Sheets is first reset to an empty root named "Root". It stays empty when no project is
    ''' current, when the spec file is missing, or when GetProjectSheets returns Nothing. lspecFile
    ''' and prj are updated only when a project is current; otherwise they keep their earlier
    ''' values.
    ''' </summary>
    Public Sub RefreshAll(ByVal IncludeXrefs As Boolean)
        ' The wait cursor is disposed at the end of the block, including when an exception
        ' escapes.
        Using New WaitCursor
            ''SheetSets
            Sheets = New SubsetModel()
            Sheets.Name = "Root"

            If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim fi As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                ' The spec file sits beside the project file. For a project file in folder D, the
                ' spec is D\garberen.xml.
                lspecFile = fi.DirectoryName + "\garberen.xml"
                ' prj is taken from ProjectTools and later used to look up sheet files during the
                ' find/replace solves.
                prj = ProjectTools.GetActiveProject

                ' A missing spec file is not reported; the tree simply stays at the empty root.
                If IO.File.Exists(lspecFile) Then
                    Dim xDoc As XDocument = XDocument.Load(lspecFile)
                    Dim coll As SubsetModel = SheetTools.GetProjectSheets(xDoc, IncludeXrefs)
                    ' A Nothing result keeps the empty root, so Sheets is never left as Nothing.
                    If coll IsNot Nothing Then Sheets = coll
                End If
            End If
            ' Clipboard is emptied on every refresh, whether or not a project is current.
            Clipboard = New ObservableCollection(Of SheetModel)
        End Using
    End Sub


#Region "Properties"


    ''' <summary>
    ''' Sheets is a dependency property, so bindings see each new SubsetModel that RefreshAll
    ''' assigns in place of the old one.
    ''' </summary>
    Public Shared ReadOnly SheetsProperty As DependencyProperty = DependencyProperty.Register("Sheets",
        GetType(GarbeRen.Acad.SSM.Models.SubsetModel),
        GetType(ucQuickSheets))
    Public Property Sheets As SubsetModel
        Get
            Return GetValue(SheetsProperty)
        End Get
        Set(value As SubsetModel)
            SetValue(SheetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' List of sheets marked as to be copied
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly ClipboardProperty As DependencyProperty = DependencyProperty.Register("Clipboard",
        GetType(System.Collections.ObjectModel.ObservableCollection(Of SheetModel)),
        GetType(ucQuickSheets))
    ''' <summary>
    ''' Clipboard holds the sheets marked for Paste. PasteCommand's CanExecute reads its Count, so
    ''' it must never be Nothing, and RefreshAll guarantees this by always assigning an empty
    ''' collection.
    ''' </summary>
    Public Property Clipboard As ObservableCollection(Of SheetModel)
        Get
            Return GetValue(ClipboardProperty)
        End Get
        Set(value As ObservableCollection(Of SheetModel))
            SetValue(ClipboardProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' List of Sheets to be cloned
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly CloneSheetsProperty As DependencyProperty = DependencyProperty.Register("CloneSheets",
        GetType(System.Collections.ObjectModel.ObservableCollection(Of SheetModel)),
        GetType(ucQuickSheets))
    ''' <summary>
    ''' CloneSheets holds only the sheet currently being cloned. It is replaced before each clone,
    ''' including on every pass of the checked-sheets loop.
    ''' </summary>
    Public Property CloneSheets As ObservableCollection(Of SheetModel)
        Get
            Return GetValue(CloneSheetsProperty)
        End Get
        Set(value As ObservableCollection(Of SheetModel))
            SetValue(CloneSheetsProperty, value)
        End Set
    End Property


#End Region


End Class
End Namespace
