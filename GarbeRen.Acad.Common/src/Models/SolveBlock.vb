Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Windows

Namespace Models
    ''' <summary>
    ''' Pairs a block definition with a flag saying whether that block is to be resolved. The flag
    ''' defaults to False when omitted.
    ''' </summary>
    Public Class SolveBlock
        Inherits DependencyObject

        ''' <summary>
        ''' Registering the block as a dependency property keeps its value in the object's property
        ''' store, where WPF data binding can read and observe it.
        ''' </summary>
        Public Shared BlockTableRecordProperty As DependencyProperty = DependencyProperty.Register("BlockTableRecord", GetType(BlockTableRecord), GetType(SolveBlock))

        Public Property BlockTableRecord() As BlockTableRecord
            Get
                ' GetValue returns Object, so this return depends on an implicit narrowing
                ' conversion to BlockTableRecord.
                Return GetValue(BlockTableRecordProperty)
            End Get
            Set(value As BlockTableRecord)
                SetValue(BlockTableRecordProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The metadata supplies only a change callback, which WPF invokes each time the stored
        ''' flag actually changes value.
        ''' </summary>
        Public Shared IsSolveBlockProperty As DependencyProperty = DependencyProperty.Register("IsSolveBlock", GetType(Boolean), GetType(SolveBlock), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnIsSolveBlockChanged)))

        Public Property IsSolveBlock() As Boolean
            Get
                Return GetValue(IsSolveBlockProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSolveBlockProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsSolveBlockChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim source As SolveBlock = d
        End Sub

        ''' <summary>
        ''' Both arguments go through the property setters, so passing True raises the IsSolveBlock
        ''' change callback during construction, while the default False leaves the value unchanged.
        ''' </summary>
        Public Sub New(_btr As BlockTableRecord, Optional _IsSolveBlock As Boolean = False)
            BlockTableRecord = _btr
            IsSolveBlock = _IsSolveBlock
        End Sub
    End Class
End Namespace
