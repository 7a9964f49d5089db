' Shows a progress window for a running solve and binds its XAML to itself through four dependency
' properties: a maximum, a current value, whether solving is still on, and whether progress can be
' counted. The close command reads IsSolving, so the window can only be closed through it once the
' caller sets IsSolving to False. WakeUp lets code on another thread ask the window to take focus
' by queuing the call on the window's own dispatcher.
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers

Namespace Views

Public Class SolveProjectProgress
    Inherits Window

    ''' <summary>
    ''' Registered without metadata, so each of these properties reads as its type's default (0 or
    ''' False) until it is set.
    ''' </summary>
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register(
        "MaxValue", GetType(Integer), GetType(SolveProjectProgress))

    Public Shared ReadOnly CurrentValueProperty As DependencyProperty = DependencyProperty.Register(
        "CurrentValue", GetType(Integer), GetType(SolveProjectProgress))

    Public Shared ReadOnly IsSolvingProperty As DependencyProperty = DependencyProperty.Register(
        "IsSolving", GetType(Boolean), GetType(SolveProjectProgress))

    Public Shared ReadOnly IsCountableProperty As DependencyProperty = DependencyProperty.Register(
        "IsCountable", GetType(Boolean), GetType(SolveProjectProgress))

    Public Property MaxValue() As Integer
        Get
            ' GetValue returns Object, and the value is converted to the property type on return.
            Return GetValue(MaxValueProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Property CurrentValue() As Integer
        Get
            Return GetValue(CurrentValueProperty)
        End Get
        Set(value As Integer)
            SetValue(CurrentValueProperty, value)
        End Set
    End Property

    Public Property IsSolving() As Boolean
        Get
            Return GetValue(IsSolvingProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSolvingProperty, value)
        End Set
    End Property

    Public Property IsCountable() As Boolean
        Get
            Return GetValue(IsCountableProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCountableProperty, value)
        End Set
    End Property

    Public ReadOnly Property CloseCommand() As ICommand
        Get
            ' Each read of this property builds a new RelayCommand, and its can-execute check is
            ' read from the live IsSolving value.
            Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
        End Get
    End Property

    Private Function CloseCommand_CanExecute() As Boolean
        'if solving is still on do not shut down progress form
        If IsSolving = True Then Return False
        Return True
    End Function

    Private Sub CloseCommand_Execute()
        Me.Close()
    End Sub

    Private Delegate Sub WakeUpDelegate()

    Private Sub WakeUpInvoke()
        Me.Focus()
    End Sub

    Public Sub WakeUp()
        ' Invoke is synchronous, so the caller waits until the focus call has run at Background
        ' priority, after pending work of higher priority.
        Me.Dispatcher.Invoke(
            New WakeUpDelegate(AddressOf WakeUpInvoke),
            System.Windows.Threading.DispatcherPriority.Background,
            {}
            )
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Starting with IsSolving True keeps the close command disabled until whoever drives the
        ' solve clears it.
        IsSolving = True
        IsCountable = False
        ' The window is its own DataContext, so the XAML bindings resolve against the properties
        ' and CloseCommand above.
        DataContext = Me
    End Sub

End Class

End Namespace
