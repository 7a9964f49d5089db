' Pairs one AutoCAD block reference with a group name, a level name and the GroupAutoDimension row
' that applies to it. The constructor fills every property, including KeyGroup, which it derives
' from the two names.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class BlockReferenceGroup
        Inherits DependencyObject

        ''' <summary>
        ''' The registered name matches the wrapper property name. A binding can use that name when it
        ''' refers to the property by registered name.
        ''' </summary>
        Public Shared BlockReferenceObjectProperty As DependencyProperty = DependencyProperty.Register("BlockReferenceObject", GetType(BlockReference), GetType(BlockReferenceGroup))

        Public Shared GroupNameProperty As DependencyProperty = DependencyProperty.Register("GroupName", GetType(String), GetType(BlockReferenceGroup))

        Public Shared LevelNameProperty As DependencyProperty = DependencyProperty.Register("LevelName", GetType(String), GetType(BlockReferenceGroup))

        ''' <summary>
        ''' KeyGroup is computed only in the constructor. Setting GroupName or LevelName later does
        ''' not update it.
        ''' </summary>
        Public Shared KeyGroupProperty As DependencyProperty = DependencyProperty.Register("KeyGroup", GetType(String), GetType(BlockReferenceGroup))

        Public Shared SelGroupAutoDimensionProperty As DependencyProperty = DependencyProperty.Register("SelGroupAutoDimension", GetType(GroupAutoDimension), GetType(BlockReferenceGroup))

        Public Property BlockReferenceObject As BlockReference
            Get
                Return GetValue(BlockReferenceObjectProperty)
            End Get
            Set(value As BlockReference)
                SetValue(BlockReferenceObjectProperty, value)
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return GetValue(GroupNameProperty)
            End Get
            Set(value As String)
                SetValue(GroupNameProperty, value)
            End Set
        End Property

        Public Property LevelName As String
            Get
                Return GetValue(LevelNameProperty)
            End Get
            Set(value As String)
                SetValue(LevelNameProperty, value)
            End Set
        End Property

        Public Property KeyGroup As String
            Get
                Return GetValue(KeyGroupProperty)
            End Get
            Set(value As String)
                SetValue(KeyGroupProperty, value)
            End Set
        End Property

        Public Property SelGroupAutoDimension As GroupAutoDimension
            Get
                Return GetValue(SelGroupAutoDimensionProperty)
            End Get
            Set(value As GroupAutoDimension)
                SetValue(SelGroupAutoDimensionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stores the arguments as given, without checking any of them for Nothing.
        ''' </summary>
        Public Sub New(ByVal bref As BlockReference, ByVal groupNameValue As String, ByVal levelNameValue As String, ByVal groupAutoDim As GroupAutoDimension)
            BlockReferenceObject = bref
            GroupName = groupNameValue
            LevelName = levelNameValue
            ' The two names are joined with no separator: group "A" with level "B1" gives "AB1",
            ' and so do group "AB" with level "1". VB's & treats Nothing as empty text, so a
            ' Nothing group name with level "L1" gives "L1".
            KeyGroup = groupNameValue & levelNameValue
            ' Holds the GroupAutoDimension object passed in, so this group is tied to that row.
            SelGroupAutoDimension = groupAutoDim
        End Sub
    End Class

End Namespace
