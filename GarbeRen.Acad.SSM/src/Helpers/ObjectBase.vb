' Abstract base that gives derived models property-change notification and a shallow copy.
Imports System.ComponentModel

Namespace Helpers
  Public MustInherit Class ObjectBase
    Implements INotifyPropertyChanged
    Implements System.ICloneable

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub RaisePropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
      ' MemberwiseClone copies fields only, so reference-typed fields are shared with the copy,
      ' and that includes the PropertyChanged handler list.
      Return Me.MemberwiseClone()
    End Function
  End Class
End Namespace
