' Models for WPF option packages and the groups that hold them, built as DependencyObjects so
' bindings see every property change. An OptPackage lists the option codes it covers in OptSels.
' SelOptsFromGroups pushes the package's check state into the matching OptSel entries of a set of
' option groups. Each OptSel keeps a CheckedFromPackages list that records which packages
' currently claim it. An OptPackageGroup owns a collection of packages and reports the checked
' ones through GetSelPacks. GetOptPackageGroupFromList finds this group's counterpart in another
' list by name.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media

Namespace Models


''' <summary>
''' A selectable package of options with a name, an optional colour and a possible link back to its
''' owning OptPackageGroup.
''' </summary>
Public Class OptPackage
    Inherits DependencyObject
    ''' <summary>
    ''' None of these registrations supplies metadata, so each value starts at its type default
    ''' (Nothing or False) until a constructor or caller sets it. The getters below hand back
    ''' GetValue's Object and depend on implicit conversion to the property type.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(OptPackage))
    Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(OptPackage))
    Public Shared OptPackageGroupProperty As DependencyProperty = DependencyProperty.Register("OptPackageGroup", GetType(OptPackageGroup), GetType(OptPackage))
    Public Shared OptPackageProperty As DependencyProperty = DependencyProperty.Register("OptPackage", GetType(OptPackage), GetType(OptPackage))
    Public Shared IsDefaultProperty As DependencyProperty = DependencyProperty.Register("IsDefault", GetType(Boolean), GetType(OptPackage))
    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(OptPackage))
    Public Shared ColorProperty As DependencyProperty = DependencyProperty.Register("Color", GetType(SolidColorBrushModel), GetType(OptPackage))
    Public Shared OptSelsProperty As DependencyProperty = DependencyProperty.Register("OptSels", GetType(ObservableCollection(Of OptSel)), GetType(OptPackage))

    ''' <summary>
    ''' Three-state value: True, False, or Nothing for the indeterminate state. GetSelPacks treats
    ''' both True and Nothing as selected.
    ''' </summary>
    Public Property IsChecked As Boolean?
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(ByVal value As Boolean?)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Public Property OptPackageGroup As OptPackageGroup
        Get
            Return GetValue(OptPackageGroupProperty)
        End Get
        Set(ByVal value As OptPackageGroup)
            SetValue(OptPackageGroupProperty, value)
        End Set
    End Property

    Public Property OptPackage As OptPackage
        Get
            Return GetValue(OptPackageProperty)
        End Get
        Set(ByVal value As OptPackage)
            SetValue(OptPackageProperty, value)
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return GetValue(IsDefaultProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDefaultProperty, value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Property Color As SolidColorBrushModel
        Get
            Return GetValue(ColorProperty)
        End Get
        Set(ByVal value As SolidColorBrushModel)
            SetValue(ColorProperty, value)
        End Set
    End Property

    Public Property OptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(OptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(OptSelsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Applies this package to every OptSel in OptGroups whose Code appears in this package's
    ''' OptSels. Packages are told apart by a case-insensitive match on Name, not by reference.
    ''' Checking adds a claim and selects the option. Unchecking removes the claim and selects the
    ''' option only while another package still claims it.
    ''' </summary>
    Public Sub SelOptsFromGroups(ByRef OptGroups As ObservableCollection(Of OptGroup), chk As Boolean)
        For Each og As OptGroup In OptGroups
            For Each os As OptSel In og.OptSels
                ' Matching uses Code alone, so a code listed in several groups is updated in each
                ' of them.
                Dim os2 = Me.OptSels.Where(Function(tmpOS) tmpOS.Code = os.Code)
                If os2.Count > 0 Then
                    ' CheckedFromPackages is created here on first use, so the add and remove
                    ' calls below always have a list to work on.
                    If os.CheckedFromPackages Is Nothing Then os.CheckedFromPackages = New ObservableCollection(Of OptPackage)
                    If chk = True Then
                        ' A package whose Name matches in lower case is already counted, so a
                        ' repeated check adds no second claim.
                        Dim tmp5 = os.CheckedFromPackages.Where(Function(opTmp) opTmp.Name.ToLower = Name.ToLower)
                        If tmp5.Count < 1 Then os.CheckedFromPackages.Add(Me)
                        ' A disabled option still records the claim but is not switched on here.
                        If os.IsEnabled Then os.IsSelected = True
                    Else
                        ' ToList copies the matches first because removing items from the list
                        ' while a lazy query still enumerates it would throw.
                        Dim tmp5 = os.CheckedFromPackages.Where(Function(opTmp) opTmp.Name.ToLower = Name.ToLower).ToList
                        For Each tmp5OP In tmp5
                            os.CheckedFromPackages.Remove(tmp5OP)
                        Next
                        ' Example: an option claimed by packages "A" and "B" stays selected after
                        ' "a" is unchecked, since one claim is left. It becomes unselected after
                        ' "B" is unchecked too. This path ignores IsEnabled.
                        If os.CheckedFromPackages.Count > 0 Then os.IsSelected = True Else os.IsSelected = False
                    End If
                End If
            Next os
        Next og
    End Sub


    Public Sub New()
        Me.Name = ""
        Me.OptSels = New ObservableCollection(Of OptSel)
        Me.IsChecked = False
        Me.IsEnabled = True
    End Sub

    ''' <summary>
    ''' IsChecked is not set here, so it keeps its registered default of Nothing. GetSelPacks
    ''' therefore counts such a package as selected.
    ''' </summary>
    Public Sub New(ByVal nm As String)
        Me.Name = nm
        Me.OptSels = New ObservableCollection(Of OptSel)
        Me.IsEnabled = True
    End Sub

    Public Sub New(ByVal nm As String, ByVal clr As SolidColorBrushModel, ByVal def As Boolean, Optional opg As OptPackageGroup = Nothing)
        Me.Name = nm
        Me.IsDefault = def
        Me.OptPackageGroup = opg
        Me.OptSels = New ObservableCollection(Of OptSel)
        ' The package gets a new SolidColorBrushModel built from the given one's SolidColorBrush
        ' instead of sharing the passed instance. If clr is Nothing, Color stays Nothing.
        If Not clr Is Nothing Then Me.Color = New SolidColorBrushModel(clr.SolidColorBrush, "")
        Me.IsChecked = False
        Me.IsEnabled = True
    End Sub

    Public Sub New(ByVal nm As String, ByVal hex As String, ByVal def As Boolean, Optional opg As OptPackageGroup = Nothing)
        Me.Name = nm
        Me.IsDefault = def
        Me.OptPackageGroup = opg
        Me.OptSels = New ObservableCollection(Of OptSel)
        ' BrushConverter parses colour strings such as "#FF0000". An empty string skips parsing
        ' and leaves Color as Nothing.
        If hex <> "" Then Me.Color = New SolidColorBrushModel(New BrushConverter().ConvertFrom(hex), "")
        Me.IsChecked = False
        Me.IsEnabled = True
    End Sub

End Class


#Region "OptPackageGroup class"
''' <summary>
''' A named, sortable group of packages with settings for multiple selection, required selection, a
''' default package and expansion state in the UI.
''' </summary>
Public Class OptPackageGroup
    Inherits DependencyObject
    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(OptPackageGroup))
    Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(OptPackageGroup))
    Public Shared SortProperty As DependencyProperty = DependencyProperty.Register("Sort", GetType(String), GetType(OptPackageGroup))
    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(OptPackageGroup))
    Public Shared OptPackagesProperty As DependencyProperty = DependencyProperty.Register("OptPackages", GetType(ObservableCollection(Of OptPackage)), GetType(OptPackageGroup))
    Public Shared MultiSelProperty As DependencyProperty = DependencyProperty.Register("MultiSel", GetType(Boolean), GetType(OptPackageGroup))
    Public Shared RequireSelProperty As DependencyProperty = DependencyProperty.Register("RequireSel", GetType(Boolean), GetType(OptPackageGroup))
    Public Shared DefaultPackageProperty As DependencyProperty = DependencyProperty.Register("DefaultPackage", GetType(OptPackage), GetType(OptPackageGroup))
    Public Shared ColorProperty As DependencyProperty = DependencyProperty.Register("Color", GetType(SolidColorBrushModel), GetType(OptPackageGroup))
    Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(OptPackageGroup))

    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Public Property Sort As String
        Get
            Return GetValue(SortProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SortProperty, value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Property OptPackages As ObservableCollection(Of OptPackage)
        Get
            Return GetValue(OptPackagesProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptPackage))
            SetValue(OptPackagesProperty, value)
        End Set
    End Property

    Public Property MultiSel As Boolean
        Get
            Return GetValue(MultiSelProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(MultiSelProperty, value)
        End Set
    End Property

    Public Property RequireSel As Boolean
        Get
            Return GetValue(RequireSelProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(RequireSelProperty, value)
        End Set
    End Property

    Public Property DefaultPackage As OptPackage
        Get
            Return GetValue(DefaultPackageProperty)
        End Get
        Set(ByVal value As OptPackage)
            SetValue(DefaultPackageProperty, value)
        End Set
    End Property

    Public Property Color As SolidColorBrushModel
        Get
            Return GetValue(ColorProperty)
        End Get
        Set(ByVal value As SolidColorBrushModel)
            SetValue(ColorProperty, value)
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns every package whose IsChecked is True or Nothing. Example: packages with True,
    ''' Nothing and False give a list of the first two. An empty group gives an empty list.
    ''' </summary>
    Public Function GetSelPacks() As List(Of OptPackage)
        Dim r = New List(Of OptPackage)
        For Each op In OptPackages
            If op.IsChecked = True OrElse op.IsChecked Is Nothing Then r.Add(op)
        Next op
        Return r
    End Function

    ''' <summary>
    ''' Returns the first group in opgList whose Name equals this group's Name under VB's default
    ''' string comparison. If no group matches, it returns Nothing.
    ''' </summary>
    Public Function GetOptPackageGroupFromList(opgList As List(Of OptPackageGroup)) As OptPackageGroup
        Dim opg As OptPackageGroup
        Dim tmp2 = opgList.Where(Function(tmpOPG) tmpOPG.Name = Name)
        Try
            ' Indexing a VB query result calls ElementAtOrDefault, which already yields Nothing on
            ' no match. The Catch covers any exception raised while the query runs.
            opg = tmp2(0)
        Catch ex As Exception
            opg = Nothing
        End Try
        Return opg
    End Function

    ''' <summary>
    ''' RequireSel, DefaultPackage and Color stay at their defaults of False and Nothing. Groups
    ''' start enabled and expanded.
    ''' </summary>
    Public Sub New()
        Me.Sort = ""
        Me.Name = ""
        Me.MultiSel = False
        Me.OptPackages = New ObservableCollection(Of OptPackage)
        Me.IsEnabled = True
        Me.IsExpanded = True
    End Sub

    Public Sub New(ByVal srt As String, ByVal nm As String, ByVal ms As Boolean, ByVal rs As Boolean, ByVal clr As SolidColorBrushModel, Optional def As OptPackage = Nothing)
        Me.Sort = srt
        Me.Name = nm
        Me.MultiSel = ms
        Me.RequireSel = rs
        Me.DefaultPackage = def
        Me.OptPackages = New ObservableCollection(Of OptPackage)
        ' As in OptPackage, the group stores a fresh copy built from clr's SolidColorBrush instead
        ' of the passed object.
        If Not clr Is Nothing Then Me.Color = New SolidColorBrushModel(clr.SolidColorBrush, "")
        Me.IsEnabled = True
        Me.IsExpanded = True
    End Sub

    Public Sub New(ByVal srt As String, ByVal nm As String, ByVal ms As Boolean, ByVal rs As Boolean, ByVal hex As String, Optional def As OptPackage = Nothing)
        Me.Sort = srt
        Me.Name = nm
        Me.MultiSel = ms
        Me.RequireSel = rs
        Me.DefaultPackage = def
        Me.OptPackages = New ObservableCollection(Of OptPackage)
        ' An empty string leaves Color as Nothing. Any other value goes to BrushConverter to be
        ' parsed as a colour.
        If hex <> "" Then Me.Color = New SolidColorBrushModel(New BrushConverter().ConvertFrom(hex), "")
        Me.IsEnabled = True
        Me.IsExpanded = True
    End Sub

End Class
#End Region
End Namespace
