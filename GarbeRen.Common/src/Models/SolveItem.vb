' Groups what belongs to one solve: the option set, the source and solved files, any sheet files
' and a fixed document sequence, plus flags for selection, solve date, staleness and validity.
' Each setter stores the value and then raises a change notification named after the property, so
' bound views refresh.
Imports GarbeRen.Common.Helpers

Namespace Models
Public Class SolveItem
	Inherits ObjectBase

	Private _OptSet As OptSet
	Public Property OptSet As OptSet
		Get
			Return _OptSet
		End Get
		Set(value As OptSet)
			_OptSet = value
			RaisePropertyChanged("OptSet")
		End Set
	End Property
	Private _SourceFile As FileModel
	Public Property SourceFile As FileModel
		Get
			Return _SourceFile
		End Get
		Set(value As FileModel)
			_SourceFile = value
			RaisePropertyChanged("SourceFile")
		End Set
	End Property
	Private _SolveFile As FileModel
	Public Property SolveFile As FileModel
		Get
			Return _SolveFile
		End Get
		Set(value As FileModel)
			_SolveFile = value
			RaisePropertyChanged("SolveFile")
		End Set
	End Property
	Private _FixDocSeq As Windows.Documents.FixedDocumentSequence
	Public Property FixDocSeq As Windows.Documents.FixedDocumentSequence
		Get
			Return _FixDocSeq
		End Get
		Set(value As Windows.Documents.FixedDocumentSequence)
			_FixDocSeq = value
			RaisePropertyChanged("FixDocSeq")
		End Set
	End Property
	''' <summary>
	''' Starts as an empty list. Adding to or removing from it raises no notification; only
	''' assigning a new list does.
	''' </summary>
	Private _Sheets As New List(Of FileModel)
	Public Property Sheets As List(Of FileModel)
		Get
			Return _Sheets
		End Get
		Set(value As List(Of FileModel))
			_Sheets = value
			RaisePropertyChanged("Sheets")
		End Set
	End Property
	Private _IsSelected As Boolean
	Public Property IsSelected As Boolean
		Get
			Return _IsSelected
		End Get
		Set(ByVal value As Boolean)
			_IsSelected = value
			RaisePropertyChanged("IsSelected")
		End Set
	End Property
	Private _DateSolved As DateTime
	Public Property DateSolved As DateTime
		Get
			Return _DateSolved
		End Get
		Set(value As DateTime)
			_DateSolved = value
			RaisePropertyChanged("DateSolved")
		End Set
	End Property
	Private _OutOfDate As Boolean
	Public Property OutOfDate As Boolean
		Get
			Return _OutOfDate
		End Get
		Set(value As Boolean)
			_OutOfDate = value
			RaisePropertyChanged("OutOfDate")
		End Set
	End Property
	''' <summary>
	''' Items start valid, while every other flag starts False.
	''' </summary>
	Private _IsValid As Boolean = True
	Public Property IsValid As Boolean
		Get
			Return _IsValid
		End Get
		Set(value As Boolean)
			_IsValid = value
			RaisePropertyChanged("IsValid")
		End Set
	End Property

	Public Sub New()

	End Sub
	''' <summary>
	''' Assigns the backing fields directly, so no change notifications fire. Omitting shts stores
	''' Nothing in Sheets, replacing the empty default list.
	''' </summary>
	Public Sub New(ost As OptSet, srcFile As FileModel, Optional slvFile As FileModel = Nothing, Optional shts As List(Of FileModel) = Nothing)
		_OptSet = ost
		_SourceFile = srcFile
		_SolveFile = slvFile
		_Sheets = shts
	End Sub

End Class
End Namespace
