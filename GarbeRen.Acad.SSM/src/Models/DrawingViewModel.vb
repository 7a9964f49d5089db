' Bindable model for a drawing row. It pairs the original option set and source view name with
' replacement values, and adds a checkbox state, a removal flag and a parent file. Every property
' setter stores its value and then raises PropertyChanged with the property's name, even when the
' value is unchanged. The constructor fills in defaults while IsLoading is held True. It leaves
' the new and original option sets, the new source view name, the views list and the parent at
' Nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.SSM.Helpers

Namespace Models
  Public Class DrawingViewModel
    Inherits FileModel

    ''' <summary>
    ''' Registered once, when the type's shared fields initialise. SheetViewModel registers the same
    ''' name for its own type, which is allowed because the owner types differ.
    ''' </summary>
    Public Shared IsNotRemovedProperty As DependencyProperty = DependencyProperty.Register(
    "IsNotRemoved",
    GetType(Boolean),
    GetType(DrawingViewModel))

    ''' <summary>
    ''' Set True only while the constructor assigns defaults, then set back to False.
    ''' </summary>
    Public IsLoading As Boolean = False
    Private IsUserClick As Boolean = True 'This is for UI layer

    Private _IsChecked As Boolean
    ''' <summary>
    ''' The getter always yields True or False, never Nothing, because the value is held in a plain
    ''' Boolean field.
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

    Private _ParentSheet As FileModel

    ''' <summary>
    ''' Typed as the general FileModel, so any file model can be the parent, not only a SheetModel.
    ''' </summary>
    Public Property ParentSheet As FileModel
      Get
        Return _ParentSheet
      End Get
      Set(ByVal value As FileModel)
        _ParentSheet = value
        RaisePropertyChanged("ParentSheet")
      End Set
    End Property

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
    ''' Starts as Nothing, so a collection must be assigned before anything is added or bound to it.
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

    Public Sub New()
      IsLoading = True
      IsChecked = False
      ' SourceViewName and OptSetCode start as empty strings rather than Nothing, so they can be
      ' compared or concatenated straight away.
      SourceViewName = ""
      OptSetCode = ""
      ' Each new drawing starts as not removed. Every assignment here raises PropertyChanged, even
      ' during construction.
      IsNotRemoved = True
      IsLoading = False
    End Sub
  End Class
End Namespace
