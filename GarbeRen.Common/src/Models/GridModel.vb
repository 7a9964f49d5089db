' Holds the data objects behind tree and grid bindings: a folder tree of files and their solve
' items, plus layout, sheet, option group and option link records. FolderModel nests FolderModels
' and FileModels in observable collections and raises a change notification from each setter. Each
' of its public tree operations passes this node to a private recursive helper, which visits
' subfolders depth-first before the current folder's own files. Selection and expansion flags are
' pushed down from the starting node, while GetSelectedFiles and GetSelectedSolveItems gather
' matches into one shared list. AddSolveItems attaches solve items to files, flags the out-of-date
' ones and prunes files that have none, so in this file it is the step that fills the data the
' solve-item methods read. The remaining classes are DependencyObjects whose values live in
' registered dependency properties, with constructors that fill string and collection defaults.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports GarbeRen.Common.Helpers

Namespace Models

    ''' <summary>
    ''' Tree node for either a group (DirInfo left Nothing) or a directory. Every public walk method
    ''' starts at this node but changes only its descendants' flags, never this node's own
    ''' IsSelected or IsExpanded, so a caller that wants the root changed sets it separately.
    ''' </summary>
    Public Class FolderModel
        Inherits ObjectBase

        ''' <summary>
        ''' File System object for the Directory
        ''' </summary>
        ''' <remarks>null for Group</remarks>
        Private _DirInfo As DirectoryInfo
        ''' <summary>
        ''' The setter raises a notification under the literal property name, and every property in
        ''' this class follows that pattern, so renaming a property also means changing its string.
        ''' </summary>
        Public Property DirInfo() As DirectoryInfo
            Get
                Return _DirInfo
            End Get
            Set(ByVal value As DirectoryInfo)
                _DirInfo = value
                Me.RaisePropertyChanged("DirInfo")
            End Set
        End Property

        ''' <summary>
        ''' Name of the Group or Directory
        ''' </summary>
        ''' <remarks></remarks>
        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
                Me.RaisePropertyChanged("Name")
            End Set
        End Property

        ''' <summary>
        ''' Assigned Groups or Directories
        ''' </summary>
        ''' <remarks></remarks>
        Private _Folders As ObservableCollection(Of FolderModel) = New ObservableCollection(Of FolderModel)
        ''' <summary>
        ''' The field initializer gives each instance its own empty collection, so the recursive
        ''' walks below find an empty list rather than Nothing on a fresh node.
        ''' </summary>
        Public Property Folders() As ObservableCollection(Of FolderModel)
            Get
                Return _Folders
            End Get
            Set(ByVal value As ObservableCollection(Of FolderModel))
                _Folders = value
                Me.RaisePropertyChanged("Folders")
            End Set
        End Property

        ''' <summary>
        ''' Assigned Files
        ''' </summary>
        ''' <remarks></remarks>
        Private _Files As ObservableCollection(Of FileModel) = New ObservableCollection(Of FileModel)
        ''' <summary>
        ''' Also starts as a per-instance empty collection. AddSolveItems removes entries from it
        ''' and fills each remaining file's SolveItems.
        ''' </summary>
        Public Property Files() As ObservableCollection(Of FileModel)
            Get
                Return _Files
            End Get
            Set(ByVal value As ObservableCollection(Of FileModel))
                _Files = value
                Me.RaisePropertyChanged("Files")
            End Set
        End Property

        ''' <summary>
        ''' Combined Collection of Folders and Files for Treeview binding
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Children() As System.Collections.IList
            Get
                ' Each read builds a new CompositeCollection. Its containers wrap whichever
                ' Folders and Files instances are current at that moment, so items added to those
                ' collections show up through it, with all folders listed ahead of all files.
                Dim ccFolders As New System.Windows.Data.CollectionContainer With {.Collection = Me.Folders}
                Dim ccFiles As New System.Windows.Data.CollectionContainer With {.Collection = Me.Files}
                Dim cc As New System.Windows.Data.CompositeCollection
                cc.Add(ccFolders)
                cc.Add(ccFiles)
                Return cc
            End Get
        End Property

        Private _IsSelected As Boolean
        ''' <summary>
        ''' For subfolders this flag is written by the walk methods; SelFiles sets it from whether
        ''' any file directly inside that folder matched.
        ''' </summary>
        Public Property IsSelected() As Boolean
            Get
                Return _IsSelected
            End Get
            Set(ByVal value As Boolean)
                _IsSelected = value
                Me.RaisePropertyChanged("IsSelected")
            End Set
        End Property

        ''' <summary>
        ''' Starts True, so a newly built tree shows fully opened until ExpandAllFiles(False) is
        ''' called.
        ''' </summary>
        Private _IsExpanded As Boolean = True
        Public Property IsExpanded() As Boolean
            Get
                Return _IsExpanded
            End Get
            Set(ByVal value As Boolean)
                _IsExpanded = value
                Me.RaisePropertyChanged("IsExpanded")
            End Set
        End Property

        ''' <summary>
        ''' Directory Location for Group
        ''' </summary>
        Private _Location As String = ""
        ''' <summary>
        ''' Defaults to an empty string, not Nothing, so string operations on a fresh node do not
        ''' fail.
        ''' </summary>
        Public Property Location() As String
            Get
                Return _Location
            End Get
            Set(ByVal value As String)
                _Location = value
                Me.RaisePropertyChanged("Location")
            End Set
        End Property


        ''' <summary>
        ''' Files come back in depth-first order, with deeper folders first: a root with selected
        ''' file R and a subfolder S with selected file F gives [F, R].
        ''' </summary>
        Public Function GetSelectedFiles() As List(Of FileModel)
            Dim SelFiles As New List(Of FileModel)
            RecursiveGetSelFiles(SelFiles, Me)
            Return SelFiles
        End Function

        ''' <summary>
        ''' The same list instance is passed through every level of recursion, so each call appends
        ''' to one shared result instead of merging lists.
        ''' </summary>
        Private Sub RecursiveGetSelFiles(ByRef SelFiles As List(Of FileModel), fldr As FolderModel)

            'Recurse thru the Subfolders
            For Each fldrx In fldr.Folders
                RecursiveGetSelFiles(SelFiles, fldrx)
            Next

            'Add its selected Files
            For Each fl In fldr.Files
                ' Only the file's own flag is checked; the folder's IsSelected is not consulted,
                ' so a selected file inside an unselected folder is still returned.
                If fl.IsSelected Then
                    SelFiles.Add(fl)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Collects selected solve items from every file in the subtree, whether or not the file or
        ''' folder itself is selected. The order is the same depth-first order as GetSelectedFiles.
        ''' </summary>
        Public Function GetSelectedSolveItems() As List(Of SolveItem)
            Dim SelSolveItems As New List(Of SolveItem)
            RecursiveGetSelSolveItems(SelSolveItems, Me)
            Return SelSolveItems
        End Function

        Private Sub RecursiveGetSelSolveItems(ByRef SelSolveItems As List(Of SolveItem), fldr As FolderModel)

            'Recurse thru the Subfolders
            For Each fldrx In fldr.Folders
                RecursiveGetSelSolveItems(SelSolveItems, fldrx)
            Next

            'Add its Solve Items
            For Each fl In fldr.Files
                For Each si In fl.SolveItems
                    ' Both conditions must hold: a selected item whose IsValid is False is left
                    ' out.
                    If si.IsValid AndAlso si.IsSelected Then
                        SelSolveItems.Add(si)
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' Cascades one value to every descendant folder, every file and every solve item under
        ''' this node, but leaves this node's own IsSelected unchanged. After SelAllFiles(True),
        ''' GetSelectedSolveItems returns every item whose IsValid is True.
        ''' </summary>
        Public Sub SelAllFiles(sel As Boolean)

            RecursiveSelAllFiles(Me, sel)

        End Sub
        Private Sub RecursiveSelAllFiles(fldr As FolderModel, sel As Boolean)

            'Recurse thru the Subfolders
            For Each fldrx In fldr.Folders
                fldrx.IsSelected = sel
                RecursiveSelAllFiles(fldrx, sel)
            Next

            For Each fl In fldr.Files
                fl.IsSelected = sel
                ' Solve items get the same value as their file, so clearing a file here also
                ' clears all of its solve items.
                For Each si In fl.SolveItems
                    si.IsSelected = sel
                Next
            Next    'fl

        End Sub

        ''' <summary>
        ''' Each entry is compared with a key built as Category &amp; "\" &amp; Name, not with the
        ''' full FilePath that AddSolveItems matches on. Files whose key is absent are deselected,
        ''' so the call replaces the whole selection rather than adding to it.
        ''' </summary>
        Public Sub SelFiles(files As List(Of String))

            'Spider thru tree, select nodes that match collection of FilePaths
            RecursiveSelFiles(Me, files)

        End Sub
        ''' <summary>
        ''' Returns True only when at least one file directly in fldr matched; matches in deeper
        ''' folders do not count. Example: root contains A, A contains B, and only B has a matching
        ''' file; B.IsSelected becomes True, but A's call returns False, so A.IsSelected becomes
        ''' False.
        ''' </summary>
        Private Function RecursiveSelFiles(fldr As FolderModel, files As List(Of String)) As Boolean

            Dim AFileIsSelected As Boolean = False

            'Recurse thru the Subfolders
            For Each fldrx As FolderModel In fldr.Folders
                If RecursiveSelFiles(fldrx, files) Then
                    fldrx.IsSelected = True
                Else
                    fldrx.IsSelected = False
                End If
            Next

            'Then Select/Deselect the Files in this folder
            For Each fl As FileModel In fldr.Files
                ' An exact, case-sensitive string match: with Category "Plans" and Name "a.dwg",
                ' only the entry "Plans\a.dwg" matches, not "plans\A.dwg". The query runs again
                ' for each file, so the cost grows with files times entries.
                Dim myfile = From fl2 In files Where fl2 = fl.Category & "\" & fl.Name
                If myfile.Count > 0 Then
                    fl.IsSelected = True
                    AFileIsSelected = True
                Else
                    fl.IsSelected = False
                End If
            Next    'fl

            ' Reports only this folder's own files; the caller uses it to set this folder's
            ' IsSelected.
            Return AFileIsSelected

        End Function

        ''' <summary>
        ''' Clears folder and file selections below this node and selects exactly the solve items
        ''' flagged OutOfDate. That flag is set in AddSolveItems, so without that step every item
        ''' ends up deselected.
        ''' </summary>
        Public Sub SelOutOfDateSolveItems()

            RecursiveSelOutOfDateSolveItems(Me)

        End Sub

        Private Sub RecursiveSelOutOfDateSolveItems(fldr As FolderModel)

            'Recurse thru the Subfolders
            For Each fldrx In fldr.Folders
                fldrx.IsSelected = False
                RecursiveSelOutOfDateSolveItems(fldrx)
            Next

            For Each fl In fldr.Files
                fl.IsSelected = False
                For Each si In fl.SolveItems
                    ' Written both ways: items that are not out of date are deselected, not left
                    ' as they were.
                    si.IsSelected = si.OutOfDate
                Next    'SolveItem
            Next    'FileModel

        End Sub

        ''' <summary>
        ''' Sets IsExpanded on every descendant folder and file, but not on this node itself. Solve
        ''' items are not touched.
        ''' </summary>
        Public Sub ExpandAllFiles(exp As Boolean)

            RecursiveExpandAllFiles(Me, exp)

        End Sub
        Private Sub RecursiveExpandAllFiles(fldr As FolderModel, exp As Boolean)

            'Recurse thru the Subfolders
            For Each fldrx In fldr.Folders
                fldrx.IsExpanded = exp
                RecursiveExpandAllFiles(fldrx, exp)
            Next

            For Each fl In fldr.Files
                fl.IsExpanded = exp
            Next

        End Sub

        ''' <summary>
        ''' Matches each file to solve items through their SourceFile path, ignoring case, then
        ''' prunes files with no match. The list passed in is only read; its items are appended to
        ''' the files.
        ''' </summary>
        Public Sub AddSolveItems(SolveItems As List(Of SolveItem))

            ''Validate the Files and Add SolveItems
            RecursiveAddSolveItems(Me, SolveItems)

        End Sub
        Private Sub RecursiveAddSolveItems(fldr As FolderModel, SolveItems As List(Of SolveItem))

            'Recurse thru the Subfolders
            For Each fldrx As FolderModel In fldr.Folders
                RecursiveAddSolveItems(fldrx, SolveItems)
            Next

            'Then Add/Remove the SolveItems at this level
            For Each fl As FileModel In fldr.Files.ToList

                ' The outer loop walks a ToList snapshot of Files, which lets the removal below
                ' take the current file out of the live ObservableCollection without breaking the
                ' enumeration. Paths are lowered on both sides, so "C:\A\B.DWG" matches
                ' "c:\a\b.dwg". The query is deferred, so Count and the For Each each scan the
                ' full SolveItems list.
                Dim SolveItemsForThisFile = From si In SolveItems Where si.SourceFile.FilePath.ToLower = fl.FilePath.ToLower
                ' With matches, each one is appended to the file's SolveItems; without any, the
                ' file is removed from this folder. In both cases the file's SolveItems is then
                ' replaced by a new collection ordered out-of-date first (descending on a Boolean
                ' puts True ahead of False), then by OptSet.Code ascending.
                If SolveItemsForThisFile.Count > 0 Then
                    ''Add matching SolveItems
                    For Each SI In SolveItemsForThisFile
                        ' An item solved before the file's last modification is marked out of
                        ' date: solved at 10:00 with the file saved at 11:00 gives True. The flag
                        ' is only ever raised here, never cleared, so an item already marked True
                        ' stays True.
                        If SI.DateSolved < fl.DateModified Then SI.OutOfDate = True
                        ' Items are appended to whatever the file already holds; running this
                        ' twice with the same list adds the same items again.
                        fl.SolveItems.Add(SI)
                    Next
                Else
                    ''File no longer Assigned!
                    fldr.Files.Remove(fl)
                End If
                'Sort this File's SolveItems
                fl.SolveItems = New ObservableCollection(Of SolveItem)(fl.SolveItems.OrderByDescending(Function(si) si.OutOfDate).ThenBy(Function(si) si.OptSet.Code).ToList)
            Next

        End Sub

        ''' <summary>
        ''' Leaves the field defaults in place: empty Folders and Files, IsExpanded True, Location
        ''' empty and Name Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Sets Name through the property, so a change notification is raised during construction.
        ''' </summary>
        Public Sub New(FolderName As String)

            Me.Name = FolderName

        End Sub

    End Class

    ''' <summary>
    ''' Values live in the dependency property system instead of backing fields, so bindings get
    ''' change notification without an explicit event. As a DependencyObject, an instance can only
    ''' be read or written on the thread that created it.
    ''' </summary>
    Public Class LayoutModel
        Inherits DependencyObject

        ''' <summary>
        ''' Registered without metadata, so an unset Boolean reads False and an unset reference
        ''' reads Nothing. Each name can be registered only once per owner type; a second Register
        ''' with the same pair throws.
        ''' </summary>
        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked",
                                                                                            GetType(Boolean),
                                                                                            GetType(LayoutModel))
        ''' <summary>
        ''' if this Layout is selected
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsChecked() As Boolean
            Get
                ' CBool of the stored value; since the registered default is False, this never
                ' fails on an unset instance.
                Return CBool(Me.GetValue(LayoutModel.IsCheckedProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(LayoutModel.IsCheckedProperty, value)
            End Set
        End Property

        Public Shared FileModelProperty As DependencyProperty = DependencyProperty.Register("FileModel",
                                                                                            GetType(FileModel),
                                                                                            GetType(LayoutModel))
        ''' <summary>
        ''' Application file that creates this Layout
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FileModel() As FileModel
            Get
                ' Returns Nothing until a FileModel has been assigned; the constructor assigns
                ' whatever is passed, including Nothing.
                Return CType(Me.GetValue(LayoutModel.FileModelProperty), FileModel)
            End Get
            Set(ByVal value As FileModel)
                Me.SetValue(LayoutModel.FileModelProperty, value)
            End Set
        End Property

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name",
                                                                                       GetType(String),
                                                                                       GetType(LayoutModel))
        ''' <summary>
        ''' Revit or AutoCAD Layout Name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Name() As String
            Get
                Return CStr(Me.GetValue(LayoutModel.NameProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(LayoutModel.NameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets IsChecked False explicitly, which matches the registered default, then stores the
        ''' owning file and the name.
        ''' </summary>
        Public Sub New(fm As FileModel, _name As String)

            IsChecked = False
            Me.FileModel = fm
            Me.Name = _name

        End Sub

    End Class

    ''' <summary>
    ''' Sheet record for placement, storing its values as dependency properties like LayoutModel.
    ''' Unlike OptGroup, its constructor does not set IsEnabled, so a new LotSheet starts with
    ''' IsEnabled False.
    ''' </summary>
    Public Class LotSheet
        Inherits DependencyObject

        ''' <summary>
        ''' Registered without metadata, so it reads False until something sets it.
        ''' </summary>
        Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected",
                                                                                         GetType(Boolean),
                                                                                         GetType(LotSheet))

        ''' <summary>
        ''' if this LotSheet is selected for placement
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property IsSelected() As Boolean
            Get
                Return CBool(Me.GetValue(LotSheet.IsSelectedProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(LotSheet.IsSelectedProperty, value)
            End Set
        End Property

        Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled",
                                                                                         GetType(Boolean),
                                                                                         GetType(LotSheet))

        ''' <summary>
        ''' Whether this LotSheet is named in the workbook
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsEnabled() As Boolean
            Get
                Return CBool(Me.GetValue(LotSheet.IsEnabledProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(LotSheet.IsEnabledProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor sets this to an empty string; without that it would read Nothing.
        ''' </summary>
        Public Shared SortProperty As DependencyProperty = DependencyProperty.Register("Sort",
                                                                                       GetType(String),
                                                                                       GetType(LotSheet))

        ''' <summary>
        ''' The sort identifier for this LotSheet
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Sort() As String
            Get
                Return CStr(Me.GetValue(LotSheet.SortProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(LotSheet.SortProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' May stay Nothing, because the constructor parameter is optional and is stored as given.
        ''' </summary>
        Public Shared FileModelProperty As DependencyProperty = DependencyProperty.Register("FileModel",
                                                                                            GetType(FileModel),
                                                                                            GetType(LotSheet))

        ''' <summary>
        ''' Host file parameter
        ''' </summary>
        ''' <value>Title Block family in Revit</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FileModel() As FileModel
            Get
                Return CType(Me.GetValue(LotSheet.FileModelProperty), FileModel)
            End Get
            Set(ByVal value As FileModel)
                Me.SetValue(LotSheet.FileModelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor starts this as an empty string, the same value the remarks give for the
        ''' non-sheet case.
        ''' </summary>
        Public Shared LayoutProperty As DependencyProperty = DependencyProperty.Register("Layout",
                                                                                         GetType(String),
                                                                                         GetType(LotSheet))

        ''' <summary>
        ''' Name of Revit sheet that defines layout for a LotSheet
        ''' </summary>
        ''' <remarks>Empty for AutoCAD</remarks>
        Public Property Layout() As String
            Get
                Return CStr(Me.GetValue(LotSheet.LayoutProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(LotSheet.LayoutProperty, value)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule",
                                                                                       GetType(String),
                                                                                       GetType(LotSheet))
        ''' <summary>
        ''' Placement rule for this LotSheet 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Rule() As String
            Get
                Return CStr(Me.GetValue(LotSheet.RuleProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(LotSheet.RuleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets Sort, Layout and Rule to empty strings so bindings and comparisons see "" rather
        ''' than Nothing; IsSelected and IsEnabled keep their registered default of False.
        ''' </summary>
        Public Sub New(Optional fm As FileModel = Nothing)

            Me.FileModel = fm
            Sort = ""
            Layout = ""
            Rule = ""

        End Sub

    End Class

    ''' <summary>
    ''' Option group whose OptSels are selected in a grid. The group's own IsSelected and IsEnabled
    ''' gate which options SelAllOpts changes, and GetSelOpts turns the selection into a list,
    ''' optionally adding an extra entry built from the group's Code and Name.
    ''' </summary>
    Public Class OptGroup
        Inherits DependencyObject

        ''' <summary>
        ''' Not set anywhere in this class, so it reads False unless outside code assigns it.
        ''' </summary>
        Public Shared IsLinkedProperty As DependencyProperty = DependencyProperty.Register("IsLinked",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))
        Public Property IsLinked() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.IsLinkedProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.IsLinkedProperty, value)
            End Set
        End Property

        Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))
        Public Property IsSelected() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.IsSelectedProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.IsSelectedProperty, value)
            End Set
        End Property

        Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))

        Public Property IsEnabled() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.IsEnabledProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.IsEnabledProperty, value)
            End Set
        End Property

        Public Shared IsVisibleProperty As DependencyProperty = DependencyProperty.Register("IsVisible",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))

        Public Property IsVisible() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.IsVisibleProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.IsVisibleProperty, value)
            End Set
        End Property

        Public Shared SortProperty As DependencyProperty = DependencyProperty.Register("Sort",
                                                                                     GetType(String),
                                                                                     GetType(OptGroup))
        Public Property Sort() As String
            Get
                Return CStr(Me.GetValue(OptGroup.SortProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptGroup.SortProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Both constructors set this to an empty string; GetSelOpts appends its extra entry only
        ''' after a non-empty Code has been assigned.
        ''' </summary>
        Public Shared CodeProperty As DependencyProperty = DependencyProperty.Register("Code",
                                                                                       GetType(String),
                                                                                       GetType(OptGroup))
        Public Property Code() As String
            Get
                Return CStr(Me.GetValue(OptGroup.CodeProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptGroup.CodeProperty, value)
            End Set
        End Property


        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name",
                                                                                       GetType(String),
                                                                                       GetType(OptGroup))
        Public Property Name() As String
            Get
                Return CStr(Me.GetValue(OptGroup.NameProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptGroup.NameProperty, value)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule",
                                                                                       GetType(String),
                                                                                       GetType(OptGroup))
        ''' <summary>
        ''' The selection rule for this OptGroup
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Rule() As String
            Get
                Return CStr(Me.GetValue(OptGroup.RuleProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptGroup.RuleProperty, value)
            End Set
        End Property

        Public Shared PrefixProperty As DependencyProperty = DependencyProperty.Register("Prefix",
                                                                                        GetType(String),
                                                                                        GetType(OptGroup))
        ''' <summary>
        ''' The Revit Sheet Number Prefix for this OptGroup
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Empty for AutoCAD</remarks>
        Public Property Prefix() As String
            Get
                Return CStr(Me.GetValue(OptGroup.PrefixProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptGroup.PrefixProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The registered default is Nothing, so each constructor assigns a new collection, which
        ''' gives every group its own list for SelAllOpts and GetSelOpts to iterate.
        ''' </summary>
        Public Shared OptSelsProperty As DependencyProperty = DependencyProperty.Register("OptSels",
                                                                                       GetType(ObservableCollection(Of OptSel)),
                                                                                       GetType(OptGroup))
        ''' <summary>
        ''' Collection of OptSels available for selection for this OptGroup
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Binds to data grid</remarks>
        Public Property OptSels() As ObservableCollection(Of OptSel)
            Get
                Return CType(Me.GetValue(OptGroup.OptSelsProperty), ObservableCollection(Of OptSel))
            End Get
            Set(ByVal value As ObservableCollection(Of OptSel))
                Me.SetValue(OptGroup.OptSelsProperty, value)
            End Set
        End Property

        Public Shared MultiSelProperty As DependencyProperty = DependencyProperty.Register("MultiSel",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))
        ''' <summary>
        ''' whether this OptGroup allows multiple OptSels to be selected
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property MultiSel As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.MultiSelProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.MultiSelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Assigned only by the second constructor; the first leaves it at False.
        ''' </summary>
        Public Shared RequireSelProperty As DependencyProperty = DependencyProperty.Register("RequireSel",
                                                                                           GetType(Boolean),
                                                                                           GetType(OptGroup))
        ''' <summary>
        ''' whether this OptGroup must have a default OptSel for placement when no OptSel is selected
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RequireSel As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.RequireSelProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.RequireSelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only the second constructor assigns it, and that value may be Nothing; the first
        ''' constructor leaves it Nothing.
        ''' </summary>
        Public Shared DefaultSelProperty As DependencyProperty = DependencyProperty.Register("DefaultSel",
                                                                                           GetType(OptSel),
                                                                                           GetType(OptGroup))
        ''' <summary>
        ''' Default OptSel for placement when no OptSel is selected
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Used only for RequireSel OptGroups</remarks>
        Public Property DefaultSel As OptSel
            Get
                Return CType(Me.GetValue(OptGroup.DefaultSelProperty), OptSel)
            End Get
            Set(ByVal value As OptSel)
                Me.SetValue(OptGroup.DefaultSelProperty, value)
            End Set
        End Property

        Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded",
                                                                                             GetType(Boolean),
                                                                                             GetType(OptGroup))
        Public Property IsExpanded() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.IsExpandedProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.IsExpandedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set only by the second constructor, and only when its last optional flag is True;
        ''' otherwise it stays False.
        ''' </summary>
        Public Shared ElevationsProperty As DependencyProperty = DependencyProperty.Register("Elevations",
                                                                                             GetType(Boolean),
                                                                                             GetType(OptGroup))

        ''' <summary>
        ''' Whether this OptGroup affects Elevations (Revit only)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Elevations() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.ElevationsProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.ElevationsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Follows the same rule as Elevations: assigned only by the second constructor when its
        ''' flag is True.
        ''' </summary>
        Public Shared FloorsFoundationsProperty As DependencyProperty = DependencyProperty.Register("FloorsFoundations",
                                                                                             GetType(Boolean),
                                                                                             GetType(OptGroup))

        ''' <summary>
        ''' Whether this OptGroup affects Floors and Foundations (Revit only)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FloorsFoundations() As Boolean
            Get
                Return CBool(Me.GetValue(OptGroup.FloorsFoundationsProperty))
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(OptGroup.FloorsFoundationsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Example: with sel True, a disabled group, and options E (enabled) and D (disabled), the
        ''' group flag stays as it was, E becomes selected and D is untouched. With sel False, the
        ''' group, E and D are all cleared.
        ''' </summary>
        Public Sub SelAllOpts(sel As Boolean)

            ''Select/Deselect all OptSels
            If IsEnabled OrElse sel = False Then IsSelected = sel
            For Each os As OptSel In OptSels
                ' Disabled options are skipped only when selecting; when deselecting every option
                ' is cleared, whether enabled or not.
                If sel = True AndAlso os.IsEnabled = False Then
                    Continue For
                Else
                    os.IsSelected = sel
                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns only options that are both selected and enabled. Example: a selected enabled
        ''' option a, a selected disabled option b and an unselected option c with Code "K" give [a,
        ''' extra]; with ignoreExtraOptSel True, only [a].
        ''' </summary>
        Public Function GetSelOpts(Optional ignoreExtraOptSel As Boolean = False) As List(Of OptSel)

            ''return a list of selected Options
            Dim SelOpts As New List(Of OptSel)
            For Each os As OptSel In OptSels
                If os.IsSelected AndAlso os.IsEnabled Then SelOpts.Add(os)
            Next

            ''Add Extra OptSel (Key Characters) for placement
            If Not ignoreExtraOptSel AndAlso SelOpts.Count > 0 AndAlso Not String.IsNullOrEmpty(Code) Then
                ' A new OptSel is built on each call and is never added to OptSels, so it appears
                ' only in the returned list. No extra entry is added when nothing is selected.
                Dim ExtraOptSel As New OptSel(Code, Name, False)
                SelOpts.Add(ExtraOptSel)
            End If

            Return SelOpts

        End Function

        ''' <summary>
        ''' Finds the first group in ogList whose Name equals this group's Name exactly, with case
        ''' counted; other properties are not compared.
        ''' </summary>
        Public Function GetOptGroupFromList(ogList As List(Of OptGroup)) As OptGroup

            ''Get the match of this OptGroup in list passed to function
            Dim OG = From tmpOG As OptGroup In ogList Where tmpOG.Name = Me.Name
            Try
                ' Indexing the query returns its first match. If that fails, the Catch returns
                ' Nothing, so callers must handle a Nothing result.
                Return OG(0)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sets the strings, visibility, enabling and expansion defaults and a fresh OptSels list.
        ''' RequireSel, DefaultSel, Elevations and FloorsFoundations keep their registered defaults.
        ''' </summary>
        Public Sub New(Optional isRevit As Boolean = False)

            Sort = ""
            Code = ""
            Name = ""
            Rule = ""
            ' Prefix gets an empty string only when the flag is True; otherwise it keeps the
            ' registered default, Nothing.
            If isRevit Then Prefix = ""
            MultiSel = False
            OptSels = New ObservableCollection(Of OptSel)
            IsEnabled = True
            IsVisible = True
            IsExpanded = True

        End Sub

        ''' <summary>
        ''' Takes sort, name, rule, multi-select and require-select values, plus an optional default
        ''' option. Code is always reset to an empty string here, so a caller must assign it
        ''' afterwards for GetSelOpts to add its extra entry.
        ''' </summary>
        Public Sub New(srt As String, nm As String, rl As String, ms As Boolean, rs As Boolean,
                       Optional def As OptSel = Nothing, Optional isRevit As Boolean = False,
                       Optional pre As String = "", Optional elev As Boolean = False, Optional flsFnds As Boolean = False)

            Sort = srt
            Code = ""
            Name = nm
            Rule = rl
            MultiSel = ms
            RequireSel = rs
            DefaultSel = def
            ' Prefix, Elevations and FloorsFoundations are stored only when the flag is True;
            ' otherwise the passed values are ignored.
            If isRevit Then
                Prefix = pre
                Elevations = elev
                FloorsFoundations = flsFnds
            End If
            OptSels = New ObservableCollection(Of OptSel)
            IsEnabled = True
            IsVisible = True
            IsExpanded = True

        End Sub

    End Class

    ''' <summary>
    ''' Record pairing a file path and a rule with its own list of option groups, stored as
    ''' dependency properties for binding.
    ''' </summary>
    Public Class OptionLink
        Inherits DependencyObject

        Public Shared FilePathProperty As DependencyProperty = DependencyProperty.Register("FilePath",
                                                                                         GetType(String),
                                                                                         GetType(OptionLink))
        Public Property FilePath() As String
            Get
                Return CStr(Me.GetValue(OptionLink.FilePathProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptionLink.FilePathProperty, value)
            End Set
        End Property


        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule",
                                                                                       GetType(String),
                                                                                       GetType(OptionLink))
        Public Property Rule() As String
            Get
                Return CStr(Me.GetValue(OptionLink.RuleProperty))
            End Get
            Set(ByVal value As String)
                Me.SetValue(OptionLink.RuleProperty, value)
            End Set
        End Property

        Public Shared OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups",
                                                                                       GetType(ObservableCollection(Of OptGroup)),
                                                                                       GetType(OptionLink))
        Public Property OptGroups() As ObservableCollection(Of OptGroup)
            Get
                Return CType(Me.GetValue(OptionLink.OptGroupsProperty), ObservableCollection(Of OptGroup))
            End Get
            Set(ByVal value As ObservableCollection(Of OptGroup))
                Me.SetValue(OptionLink.OptGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gives every instance empty strings and its own OptGroups collection, since the
        ''' registered defaults would otherwise leave all three as Nothing.
        ''' </summary>
        Public Sub New()
            FilePath = ""
            Rule = ""
            OptGroups = New ObservableCollection(Of OptGroup)
        End Sub

        ''' <summary>
        ''' Stores the path and rule as passed, so either may be Nothing if the caller supplies it,
        ''' while OptGroups always starts as a new empty collection.
        ''' </summary>
        Public Sub New(_filepath As String, _rule As String)
            FilePath = _filepath
            Rule = _rule
            OptGroups = New ObservableCollection(Of OptGroup)
        End Sub

    End Class


End Namespace
