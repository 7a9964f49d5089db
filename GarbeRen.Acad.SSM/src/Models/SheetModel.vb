' Bindable model of one sheet in a sheet set. It adds sheet number, title, name and layout name to
' the file data inherited from FileModel. It can be built empty, from a file path with a category,
' or from an AcSmSheet COM object whose values are read once at construction.
Imports GarbeRen.Common.Models
Imports System.IO

Namespace Models
  Public Class SheetModel
    Inherits FileModel

#Region "Properties for Sheets"
    '------------------------------------------

    Private _SheetNumber As String

    Public Property SheetNumber As String
      Get
        Return _SheetNumber
      End Get
      Set(ByVal value As String)
        _SheetNumber = value
        RaisePropertyChanged("SheetNumber")
      End Set
    End Property

    Private _SheetTitle As String

    Public Property SheetTitle As String
      Get
        Return _SheetTitle
      End Get
      Set(ByVal value As String)
        _SheetTitle = value
        RaisePropertyChanged("SheetTitle")
      End Set
    End Property

    Private _SheetName As String

    Public Property SheetName As String
      Get
        Return _SheetName
      End Get
      Set(ByVal value As String)
        _SheetName = value
        RaisePropertyChanged("SheetName")
      End Set
    End Property

    Private _LayoutName As String

    Public Property LayoutName As String
      Get
        Return _LayoutName
      End Get
      Set(ByVal value As String)
        _LayoutName = value
        RaisePropertyChanged("LayoutName")
      End Set
    End Property

#End Region

    Public Sub New()
    End Sub

    Public Sub New(nm As String, cat As String, fpath As String, fcat As Integer, ss As ACSMCOMPONENTSLib.AcSmSubset)
      Name = nm
      Category = cat
      FilePath = fpath
      FileCat = fcat
      ' File.Exists returns False rather than throwing for a missing or unreadable path.
      ' DateModified is read only when the file is found, so for a missing file it keeps its prior
      ' value.
      Exists = IO.File.Exists(fpath)
      If Exists Then
        DateModified = IO.File.GetLastWriteTime(fpath)
      End If
    End Sub

    Public Sub New(sh As ACSMCOMPONENTSLib.AcSmSheet)
      SheetNumber = sh.GetNumber
      SheetTitle = sh.GetTitle
      SheetName = sh.GetName
      ' GetLayout is called twice, once for the layout name and once for the drawing file path.
      ' This constructor does not set Exists or DateModified.
      LayoutName = sh.GetLayout.GetName
      FilePath = sh.GetLayout.GetFileName
    End Sub
  End Class
End Namespace
