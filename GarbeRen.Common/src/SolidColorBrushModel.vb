' Pairs a display name with a SolidColorBrush as dependency properties that views can bind to.
Imports System.Windows
Imports System.Windows.Media

Public Class SolidColorBrushModel
	Inherits DependencyObject

	Public Shared NameProperty As DependencyProperty = _
		DependencyProperty.Register("Name", _
		GetType(String), _
		GetType(SolidColorBrushModel))
	Public Shared SolidColorBrushProperty As DependencyProperty = _
		DependencyProperty.Register("SolidColorBrush", _
		GetType(SolidColorBrush), _
		GetType(SolidColorBrushModel))

	Public Property Name As String
		Get
			Return GetValue(NameProperty)
		End Get
		Set(ByVal value As String)
			SetValue(NameProperty, value)
		End Set
	End Property
	Public Property SolidColorBrush As SolidColorBrush
		Get
			Return GetValue(SolidColorBrushProperty)
		End Get
		Set(value As SolidColorBrush)
			SetValue(SolidColorBrushProperty, value)
		End Set
	End Property

	''' <summary>
	''' The brush is left Nothing here, the registration's default for a reference type, so code
	''' that reads SolidColorBrush must allow for Nothing.
	''' </summary>
	Public Sub New()
		Name = ""
	End Sub
	''' <summary>
	''' The name defaults to empty text, matching the parameterless constructor.
	''' </summary>
	Public Sub New(ByVal _scb As SolidColorBrush, Optional ByVal _name As String = "")
		Name = _name
		SolidColorBrush = _scb
	End Sub
End Class
