' Pairs an old option code with the code that replaces it, and tells bindings about every change
' to either property.
Imports System.ComponentModel

Namespace Models
Public Class OptionCodeMapping
    Implements INotifyPropertyChanged

    Private _oldCode As String
    Public Property OldCode() As String
        Get
            Return _oldCode
        End Get
        Set(ByVal value As String)
            _oldCode = value
            ' This is raised on every set, even when the value is the same.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OldCode"))
        End Set
    End Property

    Private _newCode As String
    Public Property NewCode() As String
        Get
            Return _newCode
        End Get
        Set(ByVal value As String)
            _newCode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewCode"))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The constructor writes the fields directly, so no PropertyChanged event is raised. NewCode
    ''' starts as an empty string, not Nothing.
    ''' </summary>
    Public Sub New(ByVal oldCode As String)
        _oldCode = oldCode
        _newCode = ""
    End Sub

End Class
End Namespace
