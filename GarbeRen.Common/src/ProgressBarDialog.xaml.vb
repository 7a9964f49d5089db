' A WPF progress window whose range, value and text are dependency properties bound through
' DataContext = Me. Work running on the UI thread calls Update after each step. Update sets the
' value and the current-action text, then makes a synchronous Background-priority dispatcher call.
' Waiting on that call lets pending layout and render work run first, so the window repaints even
' though the caller keeps the thread busy.
Imports System.Windows
Imports System.Windows.Controls

Public Class ProgressBarDialog

    Public Property Min As Integer
        Get
            Return GetValue(MinProperty)
        End Get
        Set(value As Integer)
            SetValue(MinProperty, value)
        End Set
    End Property

    Public Property Max As Integer
        Get
            Return GetValue(MaxProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxProperty, value)
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Integer)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property ProgressAction As String
        Get
            Return GetValue(ProgressActionProperty)
        End Get
        Set(value As String)
            SetValue(ProgressActionProperty, value)
        End Set
    End Property

    Public Shared MinProperty As DependencyProperty = DependencyProperty.Register("Min", GetType(Integer), GetType(ProgressBarDialog))
    Public Shared MaxProperty As DependencyProperty = DependencyProperty.Register("Max", GetType(Integer), GetType(ProgressBarDialog))
    Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Integer), GetType(ProgressBarDialog))
    Public Shared ProgressActionProperty As DependencyProperty = DependencyProperty.Register("ProgressAction", GetType(String), GetType(ProgressBarDialog))

    ''' <summary>
    ''' Per-step text that changes through Update, unlike ProgressAction, which is set once at
    ''' construction.
    ''' </summary>
    Public Property CurrentAction As String
        Get
            Return GetValue(CurrentActionProperty)
        End Get
        Set(value As String)
            SetValue(CurrentActionProperty, value)
        End Set
    End Property
    Public Shared CurrentActionProperty As DependencyProperty = DependencyProperty.Register("CurrentAction", GetType(String), GetType(ProgressBarDialog))

    ''' <summary>
    ''' Call on the dispatcher thread after each unit of work so the new value and text become
    ''' visible before the work continues.
    ''' </summary>
    Public Sub Update(ByVal _value As Integer, ByVal _currentAction As String)

        Me.Value = _value
        Me.CurrentAction = _currentAction
        Me.Wakeup()

    End Sub

    Private Delegate Sub WakeUpDelegate()
    Private Sub WakeUpInvoke()
        Me.Focus()
    End Sub
    Public Sub Wakeup()
        ' Invoke blocks until the delegate runs, and Background is below Render priority. Queued
        ' rendering therefore happens first, and the focus call is merely the payload.
        progressBar1.Dispatcher.Invoke(New WakeUpDelegate(AddressOf WakeUpInvoke), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Properties are set after InitializeComponent and DataContext last, so the bindings pick up
    ''' the initial range, value and action text.
    ''' </summary>
    Public Sub New(ByVal _min As Integer, ByVal _max As Integer, ByVal _val As Integer, ByVal _pgAction As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Min = _min
        Me.Max = _max
        Me.Value = _val
        Me.ProgressAction = _pgAction
        Me.DataContext = Me

    End Sub


End Class
