' Models one subset of a sheet set as a node in a bindable tree. Each node holds its child subsets
' and sheets in observable collections, and every property setter raises a change notification by
' property name. Children merges both collections into one list, so a hierarchical view shows
' subsets followed by sheets. The helper methods all walk the tree depth-first, handling child
' subsets before the current node's own sheets, to gather sheets, set selection or expansion, or
' attach solve items. AddSolveItems also prunes the tree, so after it runs the tree holds only
' sheets that received items.
Imports System.Windows.Data

Namespace Models
    Public Class SubsetModel
        Inherits Helpers.ObjectBase

#Region "Properties"

        Private _Handle As String

        Public Property Handle As String
            Get
                Return _Handle
            End Get
            Set(value As String)
                _Handle = value
                RaisePropertyChanged("Handle")
            End Set
        End Property

        Private _Name As String

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
                RaisePropertyChanged("Name")
            End Set
        End Property

        Private _NewSheetLocation As String

        Public Property NewSheetLocation As String
            Get
                Return _NewSheetLocation
            End Get
            Set(value As String)
                _NewSheetLocation = value
                RaisePropertyChanged("NewSheetLocation")
            End Set
        End Property

        ''' <summary>
        ''' Both constructors replace this with a new collection, so Subsets and Sheets are not
        ''' Nothing unless a caller assigns Nothing.
        ''' </summary>
        Private _Subsets As New ObjectModel.ObservableCollection(Of SubsetModel)

        Public Property Subsets As ObjectModel.ObservableCollection(Of SubsetModel)
            Get
                Return _Subsets
            End Get
            Set(value As ObjectModel.ObservableCollection(Of SubsetModel))
                _Subsets = value
                RaisePropertyChanged("Subsets")
            End Set
        End Property

        Private _Sheets As New ObjectModel.ObservableCollection(Of SheetModel)

        Public Property Sheets As ObjectModel.ObservableCollection(Of SheetModel)
            Get
                Return _Sheets
            End Get
            Set(value As ObjectModel.ObservableCollection(Of SheetModel))
                _Sheets = value
                RaisePropertyChanged("Sheets")
            End Set
        End Property

        ''' <summary>
        ''' A new CompositeCollection is built on every read. Its containers point at the live
        ''' Subsets and Sheets collections, so items added to them show up. Assigning a new Subsets
        ''' or Sheets collection raises no notice for Children, so a binding sees the new collection
        ''' only after it reads Children again.
        ''' </summary>
        Public ReadOnly Property Children As IList
            Get
                Dim cc_subsets As New CollectionContainer()
                cc_subsets.Collection = Subsets
                Dim cc_sheets As New CollectionContainer()
                cc_sheets.Collection = Sheets

                Dim cmpcol As New CompositeCollection()
                ' The order of these two calls sets the display order: all subsets come first,
                ' then sheets.
                cmpcol.Add(cc_subsets)
                cmpcol.Add(cc_sheets)

                Return cmpcol
            End Get
        End Property

        Private _IsSelected As Boolean

        Public Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
            Set(value As Boolean)
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

        ''' <summary>
        ''' New nodes start expanded.
        ''' </summary>
        Private _IsExpanded As Boolean = True

        Public Property IsExpanded As Boolean
            Get
                Return _IsExpanded
            End Get
            Set(value As Boolean)
                _IsExpanded = value
                RaisePropertyChanged("IsExpanded")
            End Set
        End Property

#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Returns every sheet under this node at any depth, in traversal order. A child subset's
        ''' sheets come before this node's own sheets: a root with sheet A and a child subset
        ''' holding B gives [B, A].
        ''' </summary>
        Public Function GetAllSheets() As List(Of SheetModel)
            Dim AllSheets As New List(Of SheetModel)
            RecursiveGetAllSheets(AllSheets, Me)
            Return AllSheets
        End Function

        'Enters every subset and recursively collects all sheets
        Private Sub RecursiveGetAllSheets(ByRef AllSheets As List(Of SheetModel), ss As SubsetModel)
            For Each subss As SubsetModel In ss.Subsets
                RecursiveGetAllSheets(AllSheets, subss)
            Next
            For Each sh As SheetModel In ss.Sheets
                AllSheets.Add(sh)
            Next
        End Sub

        ''' <summary>
        ''' Uses the same traversal and order as GetAllSheets but keeps only sheets whose IsSelected
        ''' is True. The selection state of subsets plays no part.
        ''' </summary>
        Public Function GetSelectedSheets() As List(Of SheetModel)
            Dim SelSheets As New List(Of SheetModel)
            RecursiveGetSelSheets(SelSheets, Me)
            Return SelSheets
        End Function

        'Enters every subset and recursively collects all selected sheets
        Private Sub RecursiveGetSelSheets(ByRef SelSheets As List(Of SheetModel), ss As SubsetModel)
            For Each subss As SubsetModel In ss.Subsets
                RecursiveGetSelSheets(SelSheets, subss)
            Next
            For Each sh As SheetModel In ss.Sheets
                If sh.IsSelected Then SelSheets.Add(sh)
            Next
        End Sub

        'Selects all the sheets in the subset
        Public Sub SelAllSheets(ByVal sel As Boolean)
            ' Sets IsSelected on every descendant subset, every sheet and each sheet's solve
            ' items. This node's own IsSelected is left unchanged.
            RecursiveSelAllSheets(Me, sel)
        End Sub

        'Enters every subset and sets all contained sheets to be selected
        Private Sub RecursiveSelAllSheets(ss As SubsetModel, sel As Boolean)
            For Each subss As SubsetModel In ss.Subsets
                subss.IsSelected = sel
                RecursiveSelAllSheets(subss, sel)
            Next
            For Each sh As SheetModel In ss.Sheets
                sh.IsSelected = sel
                ' Selection cascades to the sheet's solve items, so they follow their sheet.
                For Each item As GarbeRen.Common.Models.SolveItem In sh.SolveItems
                    item.IsSelected = sel
                Next
            Next
        End Sub

        'Selects the sheets in the supplied list
        Public Sub SelSheets(ByVal sheets As List(Of String))
            ' Every sheet is set to True or False, so sheets not in the list are deselected and an
            ' empty list clears all selection. An entry matches only the form Category & "\" &
            ' Name: a sheet with Category "Arch" and Name "A-101" matches "Arch\A-101".
            RecursiveSelSheets(Me, sheets)
        End Sub

        'Enters every subset and selects the sheets in the supplied list
        Private Function RecursiveSelSheets(ss As SubsetModel, sheets As List(Of String)) As Boolean
            ' This becomes True only when a sheet held directly by ss matches. A match found
            ' deeper down does not set it, so a subset is marked selected only through its own
            ' sheets.
            Dim doExpand As Boolean = False
            For Each subss As SubsetModel In ss.Subsets
                ' The child's return value sets the child subset's IsSelected. The root's own flag
                ' is never touched here.
                If RecursiveSelSheets(subss, sheets) Then
                    subss.IsSelected = True
                Else
                    subss.IsSelected = False
                End If
            Next
            For Each sh As SheetModel In ss.Sheets
                ' Duplicate entries in the list change nothing, because only Count > 0 is tested.
                If (From shTmp In sheets
                    Where shTmp = sh.Category & "\" & sh.Name).Count > 0 Then
                    sh.IsSelected = True
                    doExpand = True
                Else
                    sh.IsSelected = False
                End If
            Next
            Return doExpand
        End Function

        Public Sub ExpandAll(ByVal exp As Boolean)
            ' Sets IsExpanded on all descendant subsets and sheets, leaving this node's own flag
            ' unchanged.
            RecursiveExpandAll(Me, exp)
        End Sub

        Private Sub RecursiveExpandAll(ss As SubsetModel, exp As Boolean)
            For Each subss As SubsetModel In ss.Subsets
                subss.IsExpanded = exp
                RecursiveExpandAll(subss, exp)
            Next
            For Each sh As SheetModel In ss.Sheets
                sh.IsExpanded = exp
            Next
        End Sub

        'Adds the SolveItems to the proper sheet
        Public Sub AddSolveItems(ByVal SolveItems As List(Of GarbeRen.Common.Models.SolveItem))
            ' Items are matched to sheets by comparing each item's SourceFile.FilePath with the
            ' sheet's FilePath. Calling this twice appends the same items again.
            RecursiveAddSolveItems(Me, SolveItems)
        End Sub

        'Enters every subset and adds the SolveItems to the proper sheet; sheets without any are removed
        Private Sub RecursiveAddSolveItems(ss As SubsetModel, SolveItems As List(Of GarbeRen.Common.Models.SolveItem))
            For Each subss As SubsetModel In ss.Subsets
                RecursiveAddSolveItems(subss, SolveItems)
            Next
            ' The loop runs over a ToList snapshot because removing from ss.Sheets while
            ' enumerating it directly would throw.
            For Each sh As SheetModel In ss.Sheets.ToList
                ' The query is deferred, so Count and the loop below each rerun the filter over
                ' SolveItems.
                Dim shSolveItems = From si In SolveItems
                                   Where si.SourceFile.FilePath = sh.FilePath
                If shSolveItems.Count > 0 Then
                    For Each item As GarbeRen.Common.Models.SolveItem In shSolveItems
                        sh.SolveItems.Add(item)
                    Next
                Else
                    ' Only the sheet is removed. A subset left with no sheets stays in the tree.
                    ss.Sheets.Remove(sh)
                End If
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Handle, Name and NewSheetLocation stay Nothing.
        ''' </summary>
        Public Sub New()
            Subsets = New ObjectModel.ObservableCollection(Of SubsetModel)
            Sheets = New ObjectModel.ObservableCollection(Of SheetModel)
        End Sub

        ''' <summary>
        ''' Copies the handle, the name and the new-sheet location's file name from the COM subset.
        ''' Child subsets and sheets are not read here and start empty, so the caller must fill
        ''' them.
        ''' </summary>
        Public Sub New(ByVal subset As ACSMCOMPONENTSLib.AcSmSubset)
            Handle = subset.GetObjectId.GetHandle
            Name = subset.GetName
            NewSheetLocation = subset.GetNewSheetLocation.GetFileName

            Subsets = New ObjectModel.ObservableCollection(Of SubsetModel)
            Sheets = New ObjectModel.ObservableCollection(Of SheetModel)
        End Sub

    End Class

End Namespace
