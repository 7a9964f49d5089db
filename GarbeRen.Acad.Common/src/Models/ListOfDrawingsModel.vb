' Keeps a list of DrawingModel items with a ShowAllDrawings switch that checks or unchecks every
' drawing at once. The change callback walks Drawings and copies the switch value to each item's
' IsChecked. It lowers the public IsUserCheck flag during the loop, so code reading the flag can
' tell the change comes from here.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models

	Public Class ListOfDrawingsModel
		Inherits DependencyObject

		''' <summary>
		''' This is True except while the callback pushes the switch value to the drawings; if other
		''' code leaves it False, changing ShowAllDrawings updates no drawing.
		''' </summary>
		Public IsUserCheck As Boolean = True

#Region "Dependency Properites"
		Public Shared ReadOnly ShowAllDrawingsProperty As DependencyProperty = DependencyProperty.Register(
		NameOf(ShowAllDrawings),
		GetType(Boolean),
		GetType(ListOfDrawingsModel),
		New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnShowAllDrawingsPropertyChanged)))
		Public Shared ReadOnly DrawingsProperty As DependencyProperty = DependencyProperty.Register(NameOf(Drawings), GetType(ObservableCollection(Of DrawingModel)), GetType(ListOfDrawingsModel))
#End Region

#Region "Public Properties"
		Public Property ShowAllDrawings As Boolean
			Get
				Return GetValue(ShowAllDrawingsProperty)
			End Get
			Set(value As Boolean)
				SetValue(ShowAllDrawingsProperty, value)
			End Set
		End Property
		Public Property Drawings As ObservableCollection(Of DrawingModel)
			Get
				Return GetValue(DrawingsProperty)
			End Get
			Set(ByVal value As ObservableCollection(Of DrawingModel))
				SetValue(DrawingsProperty, value)
			End Set
		End Property
#End Region

#Region "Functions"
		''' <summary>
		''' WPF calls this only when the value actually changes, and Drawings must not be Nothing at
		''' that point.
		''' </summary>
		Private Shared Sub OnShowAllDrawingsPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Logging.LogService._logger.LogInformation($"{NameOf(ListOfDrawingsModel)}.{NameOf(OnShowAllDrawingsPropertyChanged)} START", Nothing)

			Dim model = DirectCast(d, ListOfDrawingsModel)
			If (model.IsUserCheck = True) Then
				model.IsUserCheck = False
				For Each drawing As DrawingModel In model.Drawings
					drawing.IsChecked = model.ShowAllDrawings
				Next
				model.IsUserCheck = True
			End If
			Logging.LogService._logger.LogInformation($"{NameOf(ListOfDrawingsModel)}.{NameOf(OnShowAllDrawingsPropertyChanged)} END", Nothing)
		End Sub
#End Region

#Region "Contructors"
		Sub New()
			Drawings = New ObservableCollection(Of DrawingModel)
			' Drawings already exists here, so the callback fired by the change from the default
			' False loops over an empty collection.
			Me.ShowAllDrawings = True
		End Sub
#End Region

	End Class
End Namespace
