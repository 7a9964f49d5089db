Imports System.Windows

Namespace Models
''' <summary>
''' One named checkbox entry in ObjectTypeModel's lists. No defaults: both values come from the
''' caller.
''' </summary>
Public Class OptionTypeModel
    Inherits DependencyObject

    ''' <summary>
    ''' IsChecked keeps no field of its own: it reads and writes the value held under
    ''' IsCheckedProperty, so bindings see each change, and the Object from GetValue is converted to
    ''' Boolean on return.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered without metadata, so the unset default is False; the constructor always
    ''' overwrites it.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(OptionTypeModel))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Name's unset default is Nothing, but the constructor always assigns a value.
    ''' </summary>
    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(OptionTypeModel))

    ''' <summary>
    ''' Both assignments go through the property setters, so the values land in the dependency
    ''' property store.
    ''' </summary>
    Public Sub New(isChecked As Boolean, name As String)
        Me.IsChecked = isChecked
        Me.Name = name
    End Sub
End Class
End Namespace
