' Base class for the option-type view models below: it holds a selection count as a WPF dependency
' property, so bindings get change notification without INotifyPropertyChanged.
Imports System.Data.Common
Imports System.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace ViewModel
Public Class BaseViewModel
    Inherits DependencyObject


#Region "Properties"

    ''' <summary>
    ''' It is registered without metadata, so the value is 0 until something sets it.
    ''' </summary>
    Public Shared ReadOnly CountSelectedItemProperty As DependencyProperty = DependencyProperty.Register(
       "CountSelectedItem", GetType(Integer), GetType(BaseViewModel))

    Public Property CountSelectedItem As Integer
        Get
            Return CInt(GetValue(CountSelectedItemProperty))
        End Get
        Set(value As Integer)
            SetValue(CountSelectedItemProperty, value)
        End Set
    End Property

#End Region

End Class
End Namespace
