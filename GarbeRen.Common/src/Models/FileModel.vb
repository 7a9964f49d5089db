' Holds one file's data for display and editing: its name, category, path, view details, whether
' it exists on disk and its last write time, plus collections of referenced files, layouts, solve
' items and option entries. Every FileModel setter stores the new value and then calls the
' inherited RaisePropertyChanged with the property's name for change notification. FileOpt
' attaches a rule, an override flag and a generated GUID to one FileModel, and carries a list of
' FileOptCond entries that each point back to a FileOpt. FileOpt, FileOptCond and FindReplace are
' WPF DependencyObjects whose CLR properties only forward to registered dependency properties.
' FindReplace pairs a search text with its replacement.
Imports System.Data.SQLite
Imports System.Security.Policy
Imports System.Windows
Imports System.Xml.Serialization

Namespace Models
    ''' <summary>
    ''' A plain property bag. No setter validates or compares values, so assigning the same value
    ''' again still raises a change notification.
    ''' </summary>
    Public Class FileModel : Inherits Helpers.ObjectBase


#Region "Properties"

        ''' <summary>
        ''' Neither constructor fills this, so it stays Nothing until a caller assigns it. FilePath,
        ''' Exists and DateModified are kept separately and are not derived from it.
        ''' </summary>
        Private _FileInfo As IO.FileInfo
        Public Property FileInfo As IO.FileInfo
            Get
                Return Me._FileInfo
            End Get
            Set(ByVal value As IO.FileInfo)
                Me._FileInfo = value
                ' The literal passed here must match the property name exactly. The same pattern
                ' repeats in every setter below, so a renamed property needs its string renamed
                ' too.
                Me.RaisePropertyChanged("FileInfo")
            End Set
        End Property

        Private _Name As String
        Public Property Name As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
                Me.RaisePropertyChanged("Name")
            End Set
        End Property

        Private _Description As String
        Public Property Description As String
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                Me._Description = value
                Me.RaisePropertyChanged("Description")
            End Set
        End Property

        Private _Category As String
        Public Property Category As String
            Get
                Return Me._Category
            End Get
            Set(ByVal value As String)
                Me._Category = value
                Me.RaisePropertyChanged("Category")
            End Set
        End Property

        ''' <summary>
        ''' The second constructor sets this integer code from fcat, separately from the Category
        ''' string. The parameterless constructor leaves it 0.
        ''' </summary>
        Private _FileCat As Integer
        Public Property FileCat As Integer
            Get
                Return Me._FileCat
            End Get
            Set(ByVal value As Integer)
                Me._FileCat = value
                Me.RaisePropertyChanged("FileCat")
            End Set
        End Property

        Private _FilePath As String
        Public Property FilePath As String
            Get
                Return Me._FilePath
            End Get
            Set(ByVal value As String)
                Me._FilePath = value
                Me.RaisePropertyChanged("FilePath")
            End Set
        End Property

        Private _ViewId As Integer
        Public Property ViewId As Integer
            Get
                Return Me._ViewId
            End Get
            Set(ByVal value As Integer)
                Me._ViewId = value
                Me.RaisePropertyChanged("ViewId")
            End Set
        End Property

        Private _ViewName As String
        Public Property ViewName As String
            Get
                Return Me._ViewName
            End Get
            Set(ByVal value As String)
                Me._ViewName = value
                Me.RaisePropertyChanged("ViewName")
            End Set
        End Property

        Private _ViewTitle As String
        Public Property ViewTitle As String
            Get
                Return Me._ViewTitle
            End Get
            Set(ByVal value As String)
                Me._ViewTitle = value
                Me.RaisePropertyChanged("ViewTitle")
            End Set
        End Property

        Private _ViewFamilyAndType As String
        Public Property ViewFamilyAndType As String
            Get
                Return Me._ViewFamilyAndType
            End Get
            Set(ByVal value As String)
                Me._ViewFamilyAndType = value
                Me.RaisePropertyChanged("ViewFamilyAndType")
            End Set
        End Property

#Region "Layout Views"

        ''' <summary>
        ''' Both constructors leave ViewType and ViewScale at 0 until a caller assigns them.
        ''' </summary>
        Private _ViewType As Integer
        Public Property ViewType As Integer
            Get
                Return Me._ViewType
            End Get
            Set(ByVal value As Integer)
                Me._ViewType = value
                Me.RaisePropertyChanged("ViewType")
            End Set
        End Property

        Private _ViewScale As Integer
        Public Property ViewScale As Integer
            Get
                Return Me._ViewScale
            End Get
            Set(ByVal value As Integer)
                Me._ViewScale = value
                Me.RaisePropertyChanged("ViewScale")
            End Set
        End Property

#End Region

#Region "Reference Files"

        ''' <summary>
        ''' Referenced files as a FolderModel tree, while XrefsFlat holds them as one flat list.
        ''' Xrefs stays Nothing after construction and nothing here keeps the two in step, so code
        ''' that changes one must update the other.
        ''' </summary>
        Private _Xrefs As FolderModel
        Public Property Xrefs As FolderModel
            Get
                Return Me._Xrefs
            End Get
            Set(ByVal value As FolderModel)
                Me._Xrefs = value
                Me.RaisePropertyChanged("Xrefs")
            End Set
        End Property

        Private _XrefsFlat As ObjectModel.ObservableCollection(Of FileModel)
        Public Property XrefsFlat As ObjectModel.ObservableCollection(Of FileModel)
            Get
                Return Me._XrefsFlat
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of FileModel))
                Me._XrefsFlat = value
                Me.RaisePropertyChanged("XrefsFlat")
            End Set
        End Property

#End Region


#Region "Layouts"

        Private _Layouts As ObjectModel.ObservableCollection(Of LayoutModel)
        Public Property Layouts As ObjectModel.ObservableCollection(Of LayoutModel)
            Get
                Return Me._Layouts
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of LayoutModel))
                Me._Layouts = value
                Me.RaisePropertyChanged("Layouts")
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Of these three flags only IsSelected can be set through a constructor. IsExpanded and
        ''' IsOpened always start False.
        ''' </summary>
        Private _IsSelected As Boolean
        Public Property IsSelected As Boolean
            Get
                Return Me._IsSelected
            End Get
            Set(ByVal value As Boolean)
                Me._IsSelected = value
                Me.RaisePropertyChanged("IsSelected")
            End Set
        End Property


        Private _IsExpanded As Boolean
        Public Property IsExpanded As Boolean
            Get
                Return Me._IsExpanded
            End Get
            Set(ByVal value As Boolean)
                Me._IsExpanded = value
                Me.RaisePropertyChanged("IsExpanded")
            End Set
        End Property


        Private _IsOpened As Boolean
        Public Property IsOpened As Boolean
            Get
                Return Me._IsOpened
            End Get
            Set(ByVal value As Boolean)
                Me._IsOpened = value
                Me.RaisePropertyChanged("IsOpened")
            End Set
        End Property

        ''' <summary>
        ''' Taken once by the second constructor. It is not refreshed when the file later appears or
        ''' is deleted.
        ''' </summary>
        Private _Exists As Boolean
        Public Property Exists As Boolean
            Get
                Return Me._Exists
            End Get
            Set(ByVal value As Boolean)
                Me._Exists = value
                Me.RaisePropertyChanged("Exists")
            End Set
        End Property

#Region "Date Modified"

        ''' <summary>
        ''' CDate(Nothing) yields the default Date (Date.MinValue). That value remains when the
        ''' parameterless constructor was used or the file was missing at construction, so test
        ''' Exists before trusting this value.
        ''' </summary>
        Private _DateModified As Date = CDate(Nothing)
        Public Property DateModified As Date
            Get
                Return Me._DateModified
            End Get
            Set(ByVal value As Date)
                Me._DateModified = value
                Me.RaisePropertyChanged("DateModified")
            End Set
        End Property

#End Region

        ''' <summary>
        ''' The field initializer creates a collection, but both constructors replace it with
        ''' another new one. After construction each instance owns its own empty list; the same
        ''' holds for OptSets and OptSels.
        ''' </summary>
        Private _SolveItems As New ObjectModel.ObservableCollection(Of SolveItem)
        Public Property SolveItems As ObjectModel.ObservableCollection(Of SolveItem)
            Get
                Return _SolveItems
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of SolveItem))
                _SolveItems = value
                Me.RaisePropertyChanged("SolveItems")
            End Set
        End Property

        Private _OptSets As New ObjectModel.ObservableCollection(Of OptSet)
        Public Property OptSets As ObjectModel.ObservableCollection(Of OptSet)
            Get
                Return _OptSets
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of OptSet))
                _OptSets = value
                RaisePropertyChanged("OptSets")
            End Set
        End Property

        Private _OptSels As New ObjectModel.ObservableCollection(Of OptSel)
        Public Property OptSels As ObjectModel.ObservableCollection(Of OptSel)
            Get
                Return _OptSels
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of OptSel))
                _OptSels = value
                Me.RaisePropertyChanged("OptSels")
            End Set
        End Property

        ''' <summary>
        ''' Its own FileModel property may point back here. Neither setter updates the other side,
        ''' so callers must set both links to keep the pair consistent.
        ''' </summary>
        Private _FileOpt As FileOpt = Nothing
        Public Property FileOpt As FileOpt
            Get
                Return _FileOpt
            End Get
            Set(ByVal value As FileOpt)
                _FileOpt = value
                Me.RaisePropertyChanged("FileOpt")
            End Set
        End Property

        ''' <summary>
        ''' Gives every item currently in SolveItems the same IsSelected value; for example, False
        ''' clears the selection. An empty list does nothing, and the loop throws if SolveItems has
        ''' been set to Nothing.
        ''' </summary>
        Public Sub SelAllSolveItems(sel As Boolean)
            For Each si As SolveItem In SolveItems
                si.IsSelected = sel
            Next
        End Sub

#End Region

        '   Constructors

#Region "Constructors"

        ''' <summary>
        ''' Name, Category and FilePath start as empty strings rather than Nothing. Description and
        ''' the view text properties stay Nothing, Exists is False and DateModified keeps its
        ''' default.
        ''' </summary>
        Public Sub New()

            Name = ""
            Category = ""
            FilePath = ""

            XrefsFlat = New ObjectModel.ObservableCollection(Of FileModel)
            Layouts = New ObjectModel.ObservableCollection(Of LayoutModel)

            SolveItems = New ObjectModel.ObservableCollection(Of SolveItem)
            OptSets = New ObjectModel.ObservableCollection(Of OptSet)
            OptSels = New ObjectModel.ObservableCollection(Of OptSel)


        End Sub

        ''' <summary>
        ''' fpath is checked with IO.File.Exists, which returns False rather than throwing for
        ''' Nothing, empty or invalid paths. Each assignment raises its own change notification.
        ''' </summary>
        Public Sub New(nm As String, cat As String, fpath As String, fcat As Integer, Optional IsSel As Boolean = False)

            Name = nm
            Category = cat
            FilePath = fpath
            FileCat = fcat
            IsSelected = IsSel
            Exists = IO.File.Exists(fpath)
            ' The write time is read only for an existing file. For a missing path
            ' GetLastWriteTime returns a fixed placeholder time instead of failing, which would
            ' look like a real modification time.
            If Exists Then
                DateModified = IO.File.GetLastWriteTime(fpath)
            End If

            XrefsFlat = New ObjectModel.ObservableCollection(Of FileModel)
            Layouts = New ObjectModel.ObservableCollection(Of LayoutModel)

            SolveItems = New ObjectModel.ObservableCollection(Of SolveItem)
            OptSets = New ObjectModel.ObservableCollection(Of OptSet)
            OptSels = New ObjectModel.ObservableCollection(Of OptSel)

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' A condition entry kept in a FileOpt's Conditions list. The parameterless constructor leaves
    ''' all three properties at their registered defaults, which are Nothing because no metadata is
    ''' given.
    ''' </summary>
    Public Class FileOptCond : Inherits DependencyObject
        Public Property FileOpt As FileOpt
            Get
                ' WPF bindings and styles call GetValue and SetValue directly and bypass these
                ' wrappers, so logic added to a getter or setter would not run for bound changes.
                Return GetValue(FileOptProperty)
            End Get
            Set(ByVal value As FileOpt)
                SetValue(FileOptProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered as "FileOpt" with owner FileOptCond. The name must match the CLR property for
        ''' XAML and bindings to resolve it, and registering the same name twice for one owner
        ''' throws.
        ''' </summary>
        Public Shared FileOptProperty As DependencyProperty = _
            DependencyProperty.Register("FileOpt", _
            GetType(FileOpt), GetType(FileOptCond))

        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' FileOpt also registers a "Rule" property, which is allowed because the owner types
        ''' differ.
        ''' </summary>
        Public Shared RuleProperty As DependencyProperty = _
            DependencyProperty.Register("Rule", _
            GetType(String), GetType(FileOptCond))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Shared NameProperty As DependencyProperty = _
            DependencyProperty.Register("Name", _
            GetType(String), GetType(FileOptCond))

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The optional parameters default to empty strings, so a condition built with only a
        ''' FileOpt gets Rule and Name as "" rather than Nothing.
        ''' </summary>
        Public Sub New(_fo As FileOpt, Optional _rule As String = "", Optional _name As String = "")
            FileOpt = _fo
            Rule = _rule
            Name = _name
        End Sub

    End Class

    ''' <summary>
    ''' As a DependencyObject, an instance may only be read or written on the thread that created
    ''' it.
    ''' </summary>
    Public Class FileOpt : Inherits DependencyObject
        ' Unique id for this file opt change or possibly reference preferences
        Public Property GUID As String
            Get
                Return GetValue(GUIDProperty)
            End Get
            Set(ByVal value As String)
                SetValue(GUIDProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor fills this with a new Guid in its default hyphenated text form, so two
        ''' FileOpt objects for the same file still get different ids.
        ''' </summary>
        Public Shared GUIDProperty As DependencyProperty = _
            DependencyProperty.Register("GUID", _
            GetType(String), GetType(FileOpt))


        ' Reference back to the file model this preference applies to
        Public Property FileModel As FileModel
            Get
                Return GetValue(FileModelProperty)
            End Get
            Set(ByVal value As FileModel)
                SetValue(FileModelProperty, value)
            End Set
        End Property

        Public Shared FileModelProperty As DependencyProperty = _
            DependencyProperty.Register("FileModel", _
            GetType(FileModel), GetType(FileOpt))

        ' Override any default settings with what is set in this FileOpt
        Public Property RefreshOverrideSetting As Boolean
            Get
                Return GetValue(RefreshOverrideSettingProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(RefreshOverrideSettingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered without metadata, so a new FileOpt reads False here until it is set.
        ''' </summary>
        Public Shared RefreshOverrideSettingProperty As DependencyProperty = _
            DependencyProperty.Register("RefreshOverrideSetting", _
            GetType(Boolean), GetType(FileOpt))

        ' The preference rule (i.e. On or Off)
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = _
            DependencyProperty.Register("Rule", _
            GetType(String), GetType(FileOpt))


        ' When issues are order to surface, prioritize files based on following conditions
        '   ** Presently these conditions are not used, nor are they capable of being set/modified via UI
        Public Property Conditions As ObjectModel.ObservableCollection(Of FileOptCond)
            Get
                Return GetValue(ConditionsProperty)
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of FileOptCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' No default value is registered. The constructor gives each instance its own collection,
        ''' so FileOpt objects do not share one list through a property default.
        ''' </summary>
        Public Shared ConditionsProperty As DependencyProperty = _
            DependencyProperty.Register("Conditions", _
            GetType(ObjectModel.ObservableCollection(Of FileOptCond)), _
            GetType(FileOpt))

        ''' <summary>
        ''' fm may be Nothing, which leaves FileModel unset. FileModel.FileOpt is not assigned here,
        ''' so the caller must set the back link. Rule starts as "" and a fresh GUID is generated on
        ''' every construction.
        ''' </summary>
        Public Sub New(Optional fm As FileModel = Nothing)
            FileModel = fm
            Rule = ""
            Conditions = New ObjectModel.ObservableCollection(Of FileOptCond)
            GUID = System.Guid.NewGuid.ToString
        End Sub

    End Class

    ''' <summary>
    ''' Both texts default to empty strings when the parameterless constructor is used.
    ''' </summary>
    Public Class FindReplace : Inherits DependencyObject
        Public Property Find As String
            Get
                Return GetValue(FindProperty)
            End Get
            Set(ByVal value As String)
                SetValue(FindProperty, value)
            End Set
        End Property

        Public Shared FindProperty As DependencyProperty = _
            DependencyProperty.Register("Find", _
            GetType(String), GetType(FindReplace))

        Public Property Replace As String
            Get
                Return GetValue(ReplaceProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ReplaceProperty, value)
            End Set
        End Property

        Public Shared ReplaceProperty As DependencyProperty = _
            DependencyProperty.Register("Replace", _
            GetType(String), GetType(FindReplace))

        Public Sub New()
            Find = ""
            Replace = ""
        End Sub

        ''' <summary>
        ''' Values are stored as given, including Nothing. No check is made that f is non-empty.
        ''' </summary>
        Public Sub New(ByVal f As String, ByVal r As String)
            Find = f
            Replace = r
        End Sub
    End Class

End Namespace
