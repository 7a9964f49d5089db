' Keeps a list of CategoryModel items with a ShowAllCategories switch that sets every category's
' IsChecked to the switch value in one step. The property change callback does the copying,
' keeping the public IsUserCheck flag False while it runs and setting it back to True afterwards.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
    Public Class ObjectCategoriesModel
        Inherits DependencyObject

        ''' <summary>
        ''' Acts as a guard: the callback propagates only while this is True, so code that sets it
        ''' False before changing ShowAllCategories can flip the switch without touching the
        ''' categories.
        ''' </summary>
        Public IsUserCheck As Boolean = True

#Region "Dependency Properites"
        Public Shared ReadOnly ShowAllCategoriesProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ShowAllCategories),
        GetType(Boolean),
        GetType(ObjectCategoriesModel),
        New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnShowAllCategoriesPropertyChanged)))
        Public Shared ReadOnly CategoriesProperty As DependencyProperty = DependencyProperty.Register(NameOf(Categories), GetType(ObservableCollection(Of CategoryModel)), GetType(ObjectCategoriesModel))
#End Region

#Region "Public Properties"
        Public Property ShowAllCategories As Boolean
            Get
                Return GetValue(ShowAllCategoriesProperty)
            End Get
            Set(value As Boolean)
                SetValue(ShowAllCategoriesProperty, value)
            End Set
        End Property
        Public Property Categories As ObservableCollection(Of CategoryModel)
            Get
                Return GetValue(CategoriesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of CategoryModel))
                SetValue(CategoriesProperty, value)
            End Set
        End Property
#End Region

#Region "Functions"
        ''' <summary>
        ''' For example, with three categories and ShowAllCategories going from True to False, each
        ''' of the three gets IsChecked False while IsUserCheck reads False, and the flag is True
        ''' again when the method returns.
        ''' </summary>
        Private Shared Sub OnShowAllCategoriesPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logging.LogService._logger.LogInformation($"{NameOf(ObjectCategoriesModel)}.{NameOf(OnShowAllCategoriesPropertyChanged)} START", Nothing)

            Dim model = DirectCast(d, ObjectCategoriesModel)
            If (model.IsUserCheck = True) Then
                model.IsUserCheck = False
                For Each category As CategoryModel In model.Categories
                    category.IsChecked = model.ShowAllCategories
                Next
                model.IsUserCheck = True
            End If
            Logging.LogService._logger.LogInformation($"{NameOf(ObjectCategoriesModel)}.{NameOf(OnShowAllCategoriesPropertyChanged)} END", Nothing)
        End Sub
#End Region

#Region "Contructors"
        Sub New()
            Categories = New ObservableCollection(Of CategoryModel)
            ' Setting True after Categories is created fires the callback over an empty
            ' collection, because the default is False.
            Me.ShowAllCategories = True
        End Sub
#End Region

    End Class
End Namespace
