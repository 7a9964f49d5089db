Imports System.Windows

Namespace Helpers
  ''' <summary>
  ''' Carries a binding's value into a view's resources, which are outside the element tree, so
  ''' templates there can bind to the control through Data.
  ''' </summary>
  Public Class BindingProxy
    Inherits Freezable

    Public Shared ReadOnly DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(Object), GetType(BindingProxy))

    Public Property Data As Object
      Get
        Return GetValue(DataProperty)
      End Get
      Set(value As Object)
        SetValue(DataProperty, value)
      End Set
    End Property

    Protected Overrides Function CreateInstanceCore() As Freezable
      Return New BindingProxy()
    End Function
  End Class
End Namespace
