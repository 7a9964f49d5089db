' Dialog window for choosing which aspects of an AutoCAD entity to match in place: object options,
' property rules and text rules. The three option objects and three Boolean Match flags are
' dependency properties, so the XAML binds to them directly once the constructor sets DataContext
' to the window itself. OK is enabled only after at least one Match flag is set and closes the
' window with DialogResult True; Cancel closes it without a result. The chosen options stay on the
' window's properties after it closes.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports System.Windows.Input

Namespace Views
Public Class MatchInPlaceOptions
    Inherits Window

    ' ::#################### Bound properties Start

    Public Shared ReadOnly ObjectOptProperty As DependencyProperty = DependencyProperty.Register("ObjectOpt", GetType(ObjectOpt), GetType(MatchInPlaceOptions))
    ''' <summary>
    ''' Wrapper over ObjectOptProperty; WPF bindings read and write the dependency property
    ''' directly, so logic added to these accessors would be bypassed by bindings.
    ''' </summary>
    Public Property ObjectOpt As ObjectOpt
        Get
            Return GetValue(ObjectOptProperty)
        End Get
        Set(value As ObjectOpt)
            SetValue(ObjectOptProperty, value)

        End Set
    End Property
    ' ::#################### Bound properties End

    ' ::#################### Bound properties Start

    ' Property Rules Option 
    Public Shared ReadOnly PropertyOptProperty As DependencyProperty = DependencyProperty.Register("PropertyOpt", GetType(PropertyOpt), GetType(MatchInPlaceOptions))
    Public Property PropertyOpt As PropertyOpt
        Get
            Return GetValue(PropertyOptProperty)
        End Get
        Set(value As PropertyOpt)
            SetValue(PropertyOptProperty, value)

        End Set
    End Property
    ' ::#################### Bound properties End

    ' ::#################### Bound properties Start

    ' Text Rules Option
    Public Shared ReadOnly TextOptProperty As DependencyProperty = DependencyProperty.Register("TextOpt", GetType(TextOpt), GetType(MatchInPlaceOptions))
    Public Property TextOpt As TextOpt
        Get
            Return GetValue(TextOptProperty)
        End Get
        Set(value As TextOpt)
            SetValue(TextOptProperty, value)

        End Set
    End Property
    ' ::#################### Bound properties End

    ' ::#################### Bound properties Start

    ' MatchObjectOpt
    Public Shared ReadOnly MatchObjectOptProperty As DependencyProperty = DependencyProperty.Register("MatchObjectOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    ''' <summary>
    ''' Bindings set this flag through MatchObjectOptProperty; OkCommand_CanExecute reads it each
    ''' time the command re-queries, which enables or disables OK.
    ''' </summary>
    Public Property MatchObjectOpt As Boolean
        Get
            Return GetValue(MatchObjectOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchObjectOptProperty, value)

        End Set
    End Property



    ' ::#################### Bound properties Start

    ' MatchPropertyOpt
    Public Shared ReadOnly MatchPropertyOptProperty As DependencyProperty = DependencyProperty.Register("MatchPropertyOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    Public Property MatchPropertyOpt As Boolean
        Get
            Return GetValue(MatchPropertyOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchPropertyOptProperty, value)

        End Set
    End Property
    ' ::#################### Bound properties End

    ' ::#################### Bound properties Start

    ' MatchTextOpt
    Public Shared ReadOnly MatchTextOptProperty As DependencyProperty = DependencyProperty.Register("MatchTextOpt", GetType(Boolean), GetType(MatchInPlaceOptions))
    Public Property MatchTextOpt As Boolean
        Get
            Return GetValue(MatchTextOptProperty)
        End Get
        Set(value As Boolean)
            SetValue(MatchTextOptProperty, value)

        End Set
    End Property
    ' ::#################### Bound properties End

#Region " #################### Commands "

    Public ReadOnly Property OkCommand As ICommand
        Get
            ' A new RelayCommand is built on every read of the property, as with CancelCommand.
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' OK is enabled only when object, property or text matching is chosen.
    ''' All three flags start False because their dependency properties are registered without
    ''' metadata.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean

        ' Object matching on its own is enough to enable OK.
        If MatchObjectOpt Then
            Return True
        End If

        If MatchPropertyOpt OrElse MatchTextOpt Then
            Return True
        End If

        ' With none of the three flags set there is nothing to match, so OK stays disabled.
        Return False

    End Function

    Private Sub OkCommand_Execute()
        ' A True DialogResult is the only way the caller learns the choices were accepted; the
        ' explicit Close follows it.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closes without setting DialogResult, so a caller that opened the window with ShowDialog gets
    ''' False back.
    ''' </summary>
    Private Sub CancelCommand_Execute()
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' InitializeComponent runs first so the XAML tree exists before the bound properties are
    ''' filled. ObjectOpt is built without the entity, while the property and text options are built
    ''' from it and each seeded with one blank condition, so each condition list starts with one
    ''' entry.
    ''' </summary>
    Public Sub New(_ent As Entity)

        InitializeComponent()

        ObjectOpt = New ObjectOpt

        PropertyOpt = New PropertyOpt(_ent)
        PropertyOpt.Conditions.Add(New PropertyOptCond(PropertyOpt, ""))

        TextOpt = New TextOpt(_ent)
        TextOpt.Conditions.Add(New TextOptCond(TextOpt, ""))

        ' needed for binding commands
        Me.DataContext = Me
    End Sub


End Class
End Namespace
