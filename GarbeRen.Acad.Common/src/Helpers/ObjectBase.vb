Imports System.ComponentModel

Namespace Helpers
    ''' <summary>
    ''' Abstracts ObjectModel for future status/changed flagging support
    ''' Implements INotifyPropertyChanged to support WPF 2-way binding
    ''' </summary>
    Public MustInherit Class ObjectBase
        Implements INotifyPropertyChanged, ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler _
                        Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' WPF refreshes only the bindings whose path matches propertyName, so callers must pass
        ''' the exact property name.
        ''' </summary>
        Public Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, _
                                       New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' This is a shallow copy: reference fields and any existing PropertyChanged subscribers
        ''' are shared with the original.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function
    End Class
End Namespace
