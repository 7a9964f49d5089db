' Hosts a WPF panel that lists the current project's drawings and exposes RelayCommand properties
' for cloning, copying and pasting, deleting, and batch find-and-replace of text and option data.
' The control is its own DataContext, so XAML binds straight to Files, Clipboard and the commands.
' RefreshAll is the hub: it records the spec file path and the active project in public fields,
' reloads the folder tree and resets Clipboard. Most commands that change drawings call a
' SheetTools helper and then RefreshAll, so the selection and clipboard are cleared afterwards.
' Commands that read lspecFile or prj depend on an earlier refresh having found a current project.
Imports System.Windows.Controls
Imports System.IO
Imports GarbeRen.Acad.SSM.Helpers
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports GarbeRen.Common
Imports Aec = Autodesk.Aec.ApplicationServices
Imports GarbeRen.Common.Models
Imports Autodesk.Aec.Project
Imports System.Xml.Linq

Namespace Views
''' <summary>
''' Files, Clipboard and CloneDrawings are dependency properties, so bindings update when a refresh
''' or a command replaces the whole object or collection instead of changing it in place.
''' </summary>
Public Class ucQuickDrawings
    Inherits UserControl

    ''' <summary>
    ''' Root folder shown by the tree. RefreshAll replaces it wholesale, but keeps the previous
    ''' value when no folder comes back or the spec file is absent.
    ''' </summary>
    Public Shared ReadOnly FilesProperty As DependencyProperty = DependencyProperty.Register("Files", GetType(FolderModel), GetType(ucQuickDrawings))
    ''' <summary>
    ''' Drawings waiting to be pasted. Each copy command assigns a new collection rather than adding
    ''' to the old one, so only the latest copy survives.
    ''' </summary>
    Public Shared ReadOnly ClipboardProperty As DependencyProperty = DependencyProperty.Register("Clipboard", GetType(ObservableCollection(Of FileModel)), GetType(ucQuickDrawings))
    ''' <summary>
    ''' Reassigned to a new one-item collection before each SheetTools.CloneDrawings call, so every
    ''' clone request passes exactly one drawing.
    ''' </summary>
    Public Shared ReadOnly CloneDrawingsProperty As DependencyProperty = DependencyProperty.Register("CloneDrawings", GetType(ObservableCollection(Of FileModel)), GetType(ucQuickDrawings))

    Public Property Files As FolderModel
        Get
            Return GetValue(FilesProperty)
        End Get
        Set(ByVal value As FolderModel)
            SetValue(FilesProperty, value)
        End Set
    End Property
    Public Property Clipboard As ObservableCollection(Of FileModel)
        Get
            Return GetValue(ClipboardProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of FileModel))
            SetValue(ClipboardProperty, value)
        End Set
    End Property

    Public Property CloneDrawings As ObservableCollection(Of FileModel)
        Get
            Return GetValue(CloneDrawingsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of FileModel))
            SetValue(CloneDrawingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Full path of garberen.xml beside the project file. It is set whenever a project is current,
    ''' even if that file does not exist. Clone, find-replace and solve-item lookups read it.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Active project captured by RefreshAll and used to resolve each FileModel path into a
    ''' ProjectFile.
    ''' </summary>
    Public prj As Project
    ''' <summary>
    ''' Rebuilds the view from the current project. With no current project, only Clipboard is
    ''' reset. With IncludeXrefs true, every file is selected for a moment so GetSelectedFiles
    ''' returns them all, each one gets its nested SolveItems from the spec XML, and then all are
    ''' deselected. Without it, the user's checks are simply cleared.
    ''' </summary>
    Public Sub RefreshAll(Optional IncludeXrefs As Boolean = False)
        Using New WaitCursor()
            If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim fil As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                ' Built by plain concatenation: a project file at X:\Proj\Site.apj gives
                ' X:\Proj\garberen.xml.
                lspecFile = fil.DirectoryName & "\garberen.xml"
                prj = Common.ProjectTools.GetActiveProject
                If File.Exists(lspecFile) Then
                    ' Only the first folder returned by GetFolders is displayed.
                    Dim fldr = SheetTools.GetFolders()(0)
                    If fldr IsNot Nothing Then
                        Files = fldr
                    End If
                    'now get the xrefs if requested
                    If IncludeXrefs AndAlso Files IsNot Nothing Then
                        ' Selecting everything first is what lets the GetSelectedFiles loop below
                        ' visit every file in the tree.
                        Files.SelAllFiles(True)
                        ' The spec XML is loaded once and shared by every file in the loop.
                        Dim ldoc As XDocument = XDocument.Load(lspecFile)

                        For Each f In Files.GetSelectedFiles()
                            Dim pf As ProjectFile = prj.GetFile(f.FilePath)
                            Dim solveList = New List(Of SolveItem)

                            ' solveList is passed in empty and its contents become the file's
                            ' SolveItems. The same arguments, including the trailing False, are
                            ' used by both find-replace commands.
                            Common.ProjectTools.GetNestedSolveItems(ldoc, prj, pf, solveList, False)
                            ' A new ObservableCollection replaces SolveItems, so the bound list is
                            ' reset rather than added to.
                            f.SolveItems = New ObservableCollection(Of SolveItem)(solveList)
                        Next
                    End If

                    ' Clears the temporary selection from the xref pass. On a plain refresh it
                    ' also clears any checks the user left.
                    If Files IsNot Nothing Then Files.SelAllFiles(False)
                End If
            End If

            ' Runs on every refresh, even with no project. So after construction Clipboard is
            ' never Nothing and PasteCommand_CanExecute can read Count. It also means a paste must
            ' happen before any command that refreshes, because the refresh empties the clipboard.
            Clipboard = New ObservableCollection(Of FileModel)
        End Using
    End Sub

    ''' <summary>
    ''' Each read of this property returns a new RelayCommand wired to the handler pair. The command
    ''' keeps no state between reads.
    ''' </summary>
    Public ReadOnly Property CloneDrawingCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CloneDrawingCommand_Execute, AddressOf CloneDrawingCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only when the command parameter is a FileModel, the type the Execute handler takes.
    ''' </summary>
    Private Function CloneDrawingCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is FileModel Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clones one drawing through SheetTools using the spec file. It then reloads the panel and the
    ''' project so the new drawing appears.
    ''' </summary>
    Private Sub CloneDrawingCommand_Execute(ByVal fm As FileModel)
        Me.CloneDrawings = New ObservableCollection(Of FileModel)
        CloneDrawings.Add(fm)
        Dim optSets = GarbeRenXml.GetOptSets(lspecFile)
        SheetTools.CloneDrawings(CloneDrawings, lspecFile)
        RefreshAll()
        Common.ProjectTools.RefreshActiveProject()
    End Sub
    ''' <summary>
    ''' CLone Checked Drawings Command
    ''' </summary>
    Public ReadOnly Property CloneCheckedDrawingsCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CloneCheckedDrawingsCommand_Execute, AddressOf CloneCheckedDrawingsCommand_CanExecute)
        End Get
    End Property
    Private Function CloneCheckedDrawingsCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Reads Files, which stays Nothing until a refresh assigns it.
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Clones the checked drawings one at a time, each in its own one-item collection. The refresh
    ''' runs once, after the loop, so the selection being walked is not reset partway through.
    ''' </summary>
    Private Sub CloneCheckedDrawingsCommand_Execute(ByVal obj As Object)
        For Each fm In Me.Files.GetSelectedFiles
            Me.CloneDrawings = New ObservableCollection(Of FileModel)
            CloneDrawings.Add(fm)
            Dim optSets = GarbeRenXml.GetOptSets(lspecFile)
            SheetTools.CloneDrawings(CloneDrawings, lspecFile)
        Next
        RefreshAll()
        Common.ProjectTools.RefreshActiveProject()
    End Sub
    ''' <summary>
    ''' Folder Click Command - To expand/close branches
    ''' </summary>
    Public ReadOnly Property FolderClickCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FolderClickCommand_Execute, AddressOf FolderClickCommand_CanExecute)
        End Get
    End Property
    Private Function FolderClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Copies a folder's IsSelected onto all its files, so ticking a folder ticks its drawings and
    ''' unticking it clears them. Any parameter that is not a FolderModel is ignored.
    ''' </summary>
    Private Sub FolderClickCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            If fm.IsSelected Then
                fm.SelAllFiles(True)
            Else
                fm.SelAllFiles(False)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Refresh with filter and xrefs included
    ''' </summary>
    Public ReadOnly Property RefreshWithXrefsCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RefreshWithXrefsCommand_Execute, AddressOf RefreshWithXrefsCommand_CanExecute)
        End Get
    End Property
    Private Function RefreshWithXrefsCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Same reload as RefreshCommand, but it also loads nested solve items for every file from the
    ''' spec XML.
    ''' </summary>
    Private Sub RefreshWithXrefsCommand_Execute(ByVal obj As Object)
        RefreshAll(True)

    End Sub

    ''' <summary>
    ''' Refresh with filter
    ''' </summary>
    Public ReadOnly Property RefreshCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RefreshCommand_Execute, AddressOf RefreshCommand_CanExecute)
        End Get
    End Property
    Private Function RefreshCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub RefreshCommand_Execute(ByVal obj As Object)
        RefreshAll()

    End Sub

    ''' <summary>
    ''' Copy Drawing Command
    ''' </summary>
    Public ReadOnly Property CopyDrawingCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CopyDrawingCommand_Execute, AddressOf CopyDrawingCommand_CanExecute)
        End Get
    End Property
    Private Function CopyDrawingCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is FileModel Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Replaces Clipboard with just this drawing. Nothing is copied on disk until a paste runs.
    ''' </summary>
    Private Sub CopyDrawingCommand_Execute(ByVal fm As FileModel)
        Me.Clipboard = New ObservableCollection(Of FileModel)
        Me.Clipboard.Add(fm)
    End Sub

    ''' <summary>
    ''' Copy Checked Drawings Command 
    ''' </summary>
    Public ReadOnly Property CopyCheckedCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CopyCheckedCommand_Execute, AddressOf CopyCheckedCommand_CanExecute)
        End Get
    End Property
    Private Function CopyCheckedCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Takes a snapshot of the checked files into a new clipboard collection, so later ticks do not
    ''' change what will be pasted.
    ''' </summary>
    Private Sub CopyCheckedCommand_Execute(ByVal obj As Object)
        Clipboard = New ObservableCollection(Of FileModel)(Me.Files.GetSelectedFiles)
    End Sub
    ''' <summary>
    ''' Paste Command
    ''' </summary>
    Public ReadOnly Property PasteCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf PasteCommand_Execute, AddressOf PasteCommand_CanExecute)
        End Get
    End Property

    Private Function PasteCommand_CanExecute(ByVal obj As Object) As Boolean
        If Clipboard.Count > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' The target is a FolderModel's Location, or for a FileModel the drawing's directory plus a
    ''' trailing backslash. For example, X:\Proj\Sheets\A101.dwg gives X:\Proj\Sheets\. Any other
    ''' parameter pastes nothing but still refreshes. Clipboard.ToList hands over a copy before
    ''' RefreshAll empties the clipboard.
    ''' </summary>
    Private Sub PasteCommand_Execute(ByVal obj As Object)
        Dim targetPath As String
        If TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = TryCast(obj, FolderModel)
            SheetTools.PasteDrawings(Clipboard.ToList, fm.Location)
        ElseIf TypeOf obj Is FileModel Then
            Dim fm As FileModel = TryCast(obj, FileModel)
            targetPath = Path.GetDirectoryName(fm.FilePath) & "\"
            SheetTools.PasteDrawings(Clipboard.ToList, targetPath)
        End If

        RefreshAll()
        Common.ProjectTools.RefreshActiveProject()
    End Sub

    ''' <summary>
    ''' Delete Drawing Command 
    ''' </summary>
    Public ReadOnly Property DeleteDrawingCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DeleteDrawingCommand_Execute, AddressOf DeleteDrawingCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Blocks deletion while any open document's database file name matches the drawing path. The
    ''' match ignores case because both sides go through ToLower.
    ''' </summary>
    Private Function DeleteDrawingCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is FileModel Then
            'don't allow deleting open drawings
            Dim fm As FileModel = CType(obj, FileModel)
            Dim dm As DocumentCollection = Core.Application.DocumentManager
            For Each objDoc As Document In dm
                If objDoc.Database.Filename.ToLower = fm.FilePath.ToLower Then
                    Return False
                End If
            Next

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Deletes only after a Yes in the prompt. EnsureActiveDocument runs before the delete, and the
    ''' project is refreshed before the panel reloads.
    ''' </summary>
    Private Sub DeleteDrawingCommand_Execute(ByVal fm As FileModel)

        If Windows.MessageBox.Show("Delete '" & fm.Name & "' ?", "Delete Drawing?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim l As New List(Of FileModel)

            l.Add(fm)
            Common.DwgTools.EnsureActiveDocument()

            SheetTools.DeleteDrawings(l)
            Common.ProjectTools.RefreshActiveProject()


            RefreshAll()

        End If
    End Sub

    ''' <summary>
    ''' Delete Checked Drawings Command 
    ''' </summary>
    Public ReadOnly Property DeleteCheckedCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DeleteCheckedCommand_Execute, AddressOf DeleteCheckedCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteCheckedCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' The count guard returns without a prompt when nothing is checked. The same list shown in the
    ''' prompt count is the one deleted.
    ''' </summary>
    Private Sub DeleteCheckedCommand_Execute(ByVal obj As Object)
        Dim l As List(Of FileModel) = Me.Files.GetSelectedFiles
        If l.Count < 1 Then Return
        If Windows.MessageBox.Show("Delete (" & l.Count & ") drawings?", "Delete Drawings?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Common.DwgTools.EnsureActiveDocument()
            SheetTools.DeleteDrawings(l)
            Common.ProjectTools.RefreshActiveProject()


            RefreshAll()

        End If
    End Sub
    ''' <summary>
    ''' Find Replace OptSet Command 
    ''' </summary>
    Public ReadOnly Property FindReplaceOptSetCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FindReplaceOptSetCommand_Execute, AddressOf FindReplaceOptSetCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceOptSetCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function


    ''' <summary>
    ''' Gathers the option sets used by the checked drawings as Find choices, de-duplicated and
    ''' sorted by Code; for example, drawings using codes B, A, B give A, B. Replace choices are all
    ''' sets from the spec file plus the mirror sets. On OK, the chosen find set and replace set are
    ''' applied to every checked drawing. A refresh follows whatever the dialog result.
    ''' </summary>
    Private Sub FindReplaceOptSetCommand_Execute(ByVal obj As Object)

        'load the dataform.
        Dim ldoc As XDocument = XDocument.Load(lspecFile)

        Dim matchl As New List(Of OptSet)
        For Each f In Files.GetSelectedFiles()
            Dim pf As ProjectFile = prj.GetFile(f.FilePath)
            Dim solveList = New List(Of SolveItem)

            Common.ProjectTools.GetNestedSolveItems(ldoc, prj, pf, solveList, False)


            f.SolveItems = New ObservableCollection(Of SolveItem)(solveList)
            For Each si In f.SolveItems
                ' Keeps the first OptSet seen for each Code and skips later ones with the same
                ' Code.
                Dim olst = From os In matchl Where os.Code = si.OptSet.Code
                If olst.Count < 1 Then
                    matchl.Add(si.OptSet)
                End If
            Next
        Next
        Dim orderSet = matchl.OrderBy(Function(ost) ost.Code).ToList
        Dim finalOptSets As ObservableCollection(Of OptSet)
        finalOptSets = New ObservableCollection(Of OptSet)
        For Each ost In orderSet
            finalOptSets.Add(ost)
        Next

        Dim win As BatchFindReplaceSheetOptSet = New BatchFindReplaceSheetOptSet()
        win.FindOptSets = finalOptSets
        win.ReplaceOptSets = GarbeRenXml.GetOptSets(lspecFile)
        ' Mirror sets are appended after the spec sets in the replace list.
        For Each ost In Common.ProjectTools.GetMirrorOptSets()
            win.ReplaceOptSets.Add(ost)
        Next

        Dim ret As Boolean? = Core.Application.ShowModalWindow(win)
        ' ShowModalWindow returns a nullable Boolean. Only an explicit True goes on to the
        ' replace; False or Nothing skips it.
        If ret = True Then

            Dim optFind As New List(Of OptSet)
            optFind.Add(win.SelFindOptSet)

            Dim optReplace As New List(Of OptSet)
            optReplace.Add(win.SelReplaceOptSet)

            SheetTools.FindReplaceDrawingOptSet(optFind, optReplace, Files.GetSelectedFiles(), "", "")
        End If
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Find Replace OptSel Command 
    ''' </summary>
    Public ReadOnly Property FindReplaceOptSelCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FindReplaceOptSelCommand_Execute, AddressOf FindReplaceOptSelCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceOptSelCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function


    ''' <summary>
    ''' Same flow as the OptSet command, one level deeper. It gathers every OptSel of every solve
    ''' item's OptSet, de-duplicates them by Code and sorts them for the Find list. Replace choices
    ''' come from GetOptSels on the spec file.
    ''' </summary>
    Private Sub FindReplaceOptSelCommand_Execute(ByVal obj As Object)

        'load the dataform.
        Dim ldoc As XDocument = XDocument.Load(lspecFile)

        Dim matchl As New List(Of OptSel)
        For Each f In Files.GetSelectedFiles()
            Dim pf As ProjectFile = prj.GetFile(f.FilePath)
            Dim solveList = New List(Of SolveItem)

            Common.ProjectTools.GetNestedSolveItems(ldoc, prj, pf, solveList, False)


            f.SolveItems = New ObservableCollection(Of SolveItem)(solveList)
            For Each si In f.SolveItems
                For Each os In si.OptSet.OptSels
                    ' Compared by Code only, so two OptSels from different sets that share a Code
                    ' appear once.
                    Dim olst = From osTmp In matchl Where os.Code = osTmp.Code
                    If olst.Count < 1 Then
                        matchl.Add(os)
                    End If
                Next
            Next
        Next
        Dim orderSet = matchl.OrderBy(Function(os) os.Code).ToList
        Dim finalOptSels As ObservableCollection(Of OptSel)
        finalOptSels = New ObservableCollection(Of OptSel)
        For Each ost In orderSet
            finalOptSels.Add(ost)
        Next

        Dim win As BatchFindReplaceSheetOptSel = New BatchFindReplaceSheetOptSel()
        win.FindOptSels = finalOptSels
        win.ReplaceOptSels = GarbeRenXml.GetOptSels(lspecFile, True)

        Dim ret As Boolean? = Core.Application.ShowModalWindow(win)
        If ret = True Then

            ' Both lists start empty. They go to FindReplaceOptSel for each checked drawing and
            ' then to a single FindReplaceDrawingOptSet call, so that call sees whatever the
            ' per-drawing calls put in them.
            Dim optFind As New List(Of OptSet)
            Dim optReplace As New List(Of OptSet)

            For Each fm As FileModel In Files.GetSelectedFiles()
                SheetTools.FindReplaceOptSel(win.SelFindOptSel, win.SelReplaceOptSel, lspecFile, fm, optFind, optReplace)
            Next
            SheetTools.FindReplaceDrawingOptSet(optFind, optReplace, Files.GetSelectedFiles(), "", "")
        End If
        RefreshAll()
    End Sub


    ''' <summary>
    ''' Find Replace Drawing Text Command 
    ''' </summary>
    Public ReadOnly Property FindReplaceDrawingTextCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FindReplaceDrawingTextCommand_Execute, AddressOf FindReplaceDrawingTextCommand_CanExecute)
        End Get
    End Property
    Private Function FindReplaceDrawingTextCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is FileModel Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Reads the find and replace strings straight from the window's text boxes and applies them to
    ''' this one drawing. No refresh follows, so the tree and clipboard are kept.
    ''' </summary>
    Private Sub FindReplaceDrawingTextCommand_Execute(ByVal fm As FileModel)
        Dim win As BatchFindReplaceSheetText = New BatchFindReplaceSheetText()

        Dim ret As Boolean? = Core.Application.ShowModalWindow(win)
        If ret = True Then
            Dim fml As New List(Of FileModel)(New FileModel() {fm})
            SheetTools.FindReplaceDrawingText(win.tbFind.Text, win.tbReplace.Text, fml)
        End If
    End Sub
    ''' <summary>
    ''' Find Replace Text Checked Drawings Command 
    ''' </summary>
    Public ReadOnly Property FindReplaceTextCheckedDrawingsCommand As Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf FindReplaceTextCheckedDrawingsCommand_Execute, AddressOf FindReplaceTextCheckedDrawingsCommand_CanExecute)
        End Get
    End Property

    Private Function FindReplaceTextCheckedDrawingsCommand_CanExecute(ByVal obj As Object) As Boolean
        If Me.Files IsNot Nothing AndAlso Me.Files.GetSelectedFiles.Count > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Applies one find/replace pair to all checked drawings. The panel is not refreshed
    ''' afterwards, so the checks stay in place.
    ''' </summary>
    Private Sub FindReplaceTextCheckedDrawingsCommand_Execute(ByVal obj As Object)
        Dim win As BatchFindReplaceSheetText = New BatchFindReplaceSheetText()

        Dim ret As Boolean? = Core.Application.ShowModalWindow(win)
        If ret = True Then
            SheetTools.FindReplaceDrawingText(win.tbFind.Text, win.tbReplace.Text, Files.GetSelectedFiles())
        End If

    End Sub

    ''' <summary>
    ''' RefreshAll runs before DataContext is set. Bindings therefore first read values that are
    ''' already loaded, and Clipboard exists before any CanExecute is queried.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        RefreshAll()
        Me.DataContext = Me
        ' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
End Namespace
