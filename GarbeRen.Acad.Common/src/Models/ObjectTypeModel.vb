' Holds two lists of option types and a ShowAllOptionTypes switch. Changing the switch pushes its
' value into IsChecked on every item in both lists. The public IsUserCheck flag gates that push,
' and the callback clears the flag while the push runs.
Imports System.Collections.ObjectModel
Imports System.Windows

Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Models
Public Class ObjectTypeModel
    Inherits DependencyObject

    ''' <summary>
    ''' While this is False, a change to ShowAllOptionTypes updates only the switch itself, so
    ''' callers can clear it to set the switch without touching the items.
    ''' </summary>
    Public IsUserCheck As Boolean = True

    Public Property ShowAllOptionTypes As Boolean
        Get
            Return GetValue(ShowAllOptionTypesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowAllOptionTypesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowAllOptionTypesProperty As DependencyProperty = DependencyProperty.Register("ShowAllOptionTypes", GetType(Boolean), GetType(ObjectTypeModel), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnShowAllOptionTypesPropertyChanged)))
    Public Property OptionTypes1 As ObservableCollection(Of OptionTypeModel)
        Get
            Return GetValue(OptionTypes1Property)
        End Get
        Set(value As ObservableCollection(Of OptionTypeModel))
            SetValue(OptionTypes1Property, value)
        End Set
    End Property
    Public Shared ReadOnly OptionTypes1Property As DependencyProperty = DependencyProperty.Register("OptionTypes1", GetType(ObservableCollection(Of OptionTypeModel)), GetType(ObjectTypeModel))
    Public Property OptionTypes2 As ObservableCollection(Of OptionTypeModel)
        Get
            Return GetValue(OptionTypes2Property)
        End Get
        Set(value As ObservableCollection(Of OptionTypeModel))
            SetValue(OptionTypes2Property, value)
        End Set
    End Property
    Public Shared ReadOnly OptionTypes2Property As DependencyProperty = DependencyProperty.Register("OptionTypes2", GetType(ObservableCollection(Of OptionTypeModel)), GetType(ObjectTypeModel))

    ''' <summary>
    ''' WPF calls this only when the value actually changes. For example, if the switch goes from
    ''' False to True with three items in OptionTypes1 and two in OptionTypes2, all five items get
    ''' IsChecked True. Because IsUserCheck is cleared first, a switch change raised during the loop
    ''' skips the loop.
    ''' </summary>
    Private Shared Sub OnShowAllOptionTypesPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        LogService._logger.LogInformation($"{GetType(ObjectTypeModel).Name}.{NameOf(OnShowAllOptionTypesPropertyChanged)} START")
        Dim otm As ObjectTypeModel = d
        If otm.IsUserCheck = True Then
            otm.IsUserCheck = False
            For Each item In otm.OptionTypes1
                item.IsChecked = otm.ShowAllOptionTypes
            Next
            For Each item In otm.OptionTypes2
                item.IsChecked = otm.ShowAllOptionTypes
            Next
            otm.IsUserCheck = True
        End If


        LogService._logger.LogInformation($"{GetType(ObjectTypeModel).Name}.{NameOf(OnShowAllOptionTypesPropertyChanged)} END")
    End Sub

    Public Sub New()
        ' Both lists must exist before ShowAllOptionTypes is set, because moving it from its False
        ' default to True runs the callback, which loops over both lists.
        Me.OptionTypes1 = New ObservableCollection(Of OptionTypeModel)
        Me.OptionTypes2 = New ObservableCollection(Of OptionTypeModel)
        Me.ShowAllOptionTypes = True
    End Sub
End Class
End Namespace
