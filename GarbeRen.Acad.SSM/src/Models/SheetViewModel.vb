' Bindable model for one sheet view. It wraps an IAcSmSheetView COM object with its object id and
' title, and adds a parent SheetModel, a checkbox state, a removal flag, and original and
' replacement option-set data. Each setter stores the value and raises PropertyChanged with the
' property's name, even when the value is unchanged. Both constructors set the same defaults while
' IsLoading is held True, and the one taking a view also reads its id and name. The new and
' original option sets, the new source view name, the views list and the parent sheet start as
' Nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.SSM.Helpers

Namespace Models
  Public Class SheetViewModel
    Inherits FileModel

    ''' <summary>
    ''' Registered once per type when shared fields initialise. DrawingViewModel registers the same
    ''' name under its own type, which is allowed because the owners differ.
    ''' </summary>
    Public Shared IsNotRemovedProperty As DependencyProperty = DependencyProperty.Register(
    "IsNotRemoved",
    GetType(Boolean),
    GetType(SheetViewModel))

    ''' <summary>
    ''' True only while a constructor assigns its defaults.
    ''' </summary>
    Public IsLoading As Boolean = False
    Private IsUserClick As Boolean = True 'This is for UI layer

#Region "Properties for Mapping to View Name"
    '----------------------------------------------------------

    Private _View As ACSMCOMPONENTSLib.IAcSmSheetView

    Public Property View As ACSMCOMPONENTSLib.IAcSmSheetView
      Get
        Return _View
      End Get
      Set(ByVal value As ACSMCOMPONENTSLib.IAcSmSheetView)
        _View = value
        RaisePropertyChanged("View")
      End Set
    End Property

    Private _ViewId As ACSMCOMPONENTSLib.IAcSmObjectId

    ''' <summary>
    ''' Holds the id read from the view at construction. Setting View later does not update ViewId
    ''' or ViewTitle.
    ''' </summary>
    Public Property ViewId As ACSMCOMPONENTSLib.IAcSmObjectId
      Get
        Return _ViewId
      End Get
      Set(ByVal value As ACSMCOMPONENTSLib.IAcSmObjectId)
        _ViewId = value
        RaisePropertyChanged("ViewId")
      End Set
    End Property

    Private _ViewTitle As String

    Public Property ViewTitle As String
      Get
        Return _ViewTitle
      End Get
      Set(ByVal value As String)
        _ViewTitle = value
        RaisePropertyChanged("ViewTitle")
      End Set
    End Property

    Private _IsChecked As Boolean
    ''' <summary>
    ''' Returns only True or False, because the value lives in a plain Boolean field.
    ''' </summary>
    Public Property IsChecked As Boolean?
      Get
        Return _IsChecked
      End Get
      Set(ByVal value As Boolean?)
        _IsChecked = value
        RaisePropertyChanged("IsChecked")
      End Set
    End Property

    Private _ParentSheet As SheetModel

    ''' <summary>
    ''' Typed as SheetModel here, whereas the parent in DrawingViewModel can be any FileModel.
    ''' </summary>
    Public Property ParentSheet As SheetModel
      Get
        Return _ParentSheet
      End Get
      Set(ByVal value As SheetModel)
        _ParentSheet = value
        RaisePropertyChanged("ParentSheet")
      End Set
    End Property

#End Region

#Region "OptSet Property. Stores original SourceViewName and new NewSourceViewName"
    '----------------------------------------------------------

    Private _OptSetCode As String
    Private _SourceViewName As String
    Private _IsNotRemoved As Boolean

    Public Property OptSetCode As String
      Get
        Return _OptSetCode
      End Get
      Set(ByVal value As String)
        _OptSetCode = value
        RaisePropertyChanged("OptSetCode")
      End Set
    End Property

    Public Property SourceViewName As String
      Get
        Return _SourceViewName
      End Get
      Set(ByVal value As String)
        _SourceViewName = value
        RaisePropertyChanged("SourceViewName")
      End Set
    End Property

    Public Property IsNotRemoved As Boolean
      Get
        Return _IsNotRemoved
      End Get
      Set(ByVal value As Boolean)
        _IsNotRemoved = value
        RaisePropertyChanged("IsNotRemoved")
      End Set
    End Property

    Private _NewOptSet As GarbeRen.Common.Models.OptSet

    Public Property NewOptSet As GarbeRen.Common.Models.OptSet
      Get
        Return _NewOptSet
      End Get
      Set(ByVal value As GarbeRen.Common.Models.OptSet)
        _NewOptSet = value
        RaisePropertyChanged("NewOptSet")
      End Set
    End Property

    Private _NewSourceViewName As String

    Public Property NewSourceViewName As String
      Get
        Return _NewSourceViewName
      End Get
      Set(ByVal value As String)
        _NewSourceViewName = value
        RaisePropertyChanged("NewSourceViewName")
      End Set
    End Property

#End Region

    Private _Views As ObservableCollection(Of String)

    ''' <summary>
    ''' Starts as Nothing in both constructors, so a collection must be assigned before use.
    ''' </summary>
    Public Property Views As ObservableCollection(Of String)
      Get
        Return _Views
      End Get
      Set(ByVal value As ObservableCollection(Of String))
        _Views = value
        RaisePropertyChanged("Views")
      End Set
    End Property

#Region "OptSet Property. Stores Original OptSet"
    '----------------------------------------------------------

    Private _OriginalOptSet As GarbeRen.Common.Models.OptSet

    Public Property OriginalOptSet As GarbeRen.Common.Models.OptSet
      Get
        Return _OriginalOptSet
      End Get
      Set(ByVal value As GarbeRen.Common.Models.OptSet)
        _OriginalOptSet = value
        RaisePropertyChanged("OriginalOptSet")
      End Set
    End Property

#End Region

    ''' <summary>
    ''' Used when no COM view is at hand: View and ViewId stay Nothing, while the text fields start
    ''' empty.
    ''' </summary>
    Public Sub New()
      IsLoading = True
      IsChecked = False
      SourceViewName = ""
      OptSetCode = ""
      ViewTitle = ""
      IsNotRemoved = True
      IsLoading = False
    End Sub

    ''' <summary>
    ''' v must not be Nothing, since its object id and name are read right after it is stored.
    ''' </summary>
    Public Sub New(v As ACSMCOMPONENTSLib.IAcSmSheetView)
      IsLoading = True
      View = v
      ViewId = v.GetObjectId
      ' GetName fills ViewTitle, while SourceViewName starts empty and is set separately.
      ViewTitle = v.GetName
      SourceViewName = ""
      OptSetCode = ""
      IsChecked = False
      IsNotRemoved = True
      IsLoading = False
    End Sub
  End Class
End Namespace
