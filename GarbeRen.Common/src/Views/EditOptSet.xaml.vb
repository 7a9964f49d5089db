' Edits one option set in a dialog that is its own data context, so the controls bind straight to
' tmpOptSet, OptGroups and the AutoCode/AutoName flags. Each change to the option selection
' regenerates Code and Name while the matching flag is on, and any typed value that differs from
' the generated one turns that flag off. OkCommand_CanExecute reports the first failed rule
' through ErrorMessage. OkCommand_Execute copies the selected options into tmpOptSet.OptSels
' before closing with DialogResult True.
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Views
''' <summary>
''' Dialog that edits tmpOptSet in place through bindings. The caller must set tmpOptSet,
''' OriginalOptSet and OptGroups before showing it, because Window_Loaded and OkCommand_CanExecute
''' read them without checks (OK only stays disabled while tmpOptSet is unset). DialogResult tells
''' the caller whether OK was pressed.
''' </summary>
Public Class EditOptSet
    ''' <summary>
    ''' Path passed to GarbeRenXml.GetOptSet for the duplicate-code check.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Text that Code held just before AutoCode was switched on, so switching it off again can
    ''' restore it; emptied on every selection change.
    ''' </summary>
    Private _ManualCode As String
    ''' <summary>
    ''' Same role as _ManualCode, for Name.
    ''' </summary>
    Private _ManualName As String


    ''' <summary>
    ''' Holds the message for the first failed OK rule, or an empty string when all rules pass.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditOptSet))
    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OriginalOptSetProperty As DependencyProperty = DependencyProperty.Register("OriginalOptSet", GetType(OptSet), GetType(EditOptSet))
    Public Property OriginalOptSet() As OptSet
        Get
            Return GetValue(OriginalOptSetProperty)
        End Get
        Set(value As OptSet)
            SetValue(OriginalOptSetProperty, value)
        End Set
    End Property

    Public Shared ReadOnly tmpOptSetProperty As DependencyProperty = DependencyProperty.Register("tmpOptSet", GetType(OptSet), GetType(EditOptSet))
    Public Property tmpOptSet() As OptSet
        Get
            Return GetValue(tmpOptSetProperty)
        End Get
        Set(value As OptSet)
            SetValue(tmpOptSetProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptSet))
    Public Property OptGroups() As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoCodeProperty As DependencyProperty = DependencyProperty.Register("AutoCode", GetType(Boolean), GetType(EditOptSet))
    Public Property AutoCode() As Boolean
        Get
            Return GetValue(AutoCodeProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoCodeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoNameProperty As DependencyProperty = DependencyProperty.Register("AutoName", GetType(Boolean), GetType(EditOptSet))
    Public Property AutoName() As Boolean
        Get
            Return GetValue(AutoNameProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When True, Name and Description must also pass Tools.IsValidName, while Code is checked
    ''' either way; the constructor starts it at False.
    ''' </summary>
    Public Shared ReadOnly IsRevitProjectProperty As DependencyProperty = DependencyProperty.Register("IsRevitProject", GetType(Boolean), GetType(EditOptSet))
    Public Property IsRevitProject() As Boolean
        Get
            Return GetValue(IsRevitProjectProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsRevitProjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' An edit that leaves Code different from the generated value counts as manual and stops
    ''' regeneration; an edit that happens to equal it leaves AutoCode unchanged.
    ''' </summary>
    Private Sub Code_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Me.tmpOptSet.Code <> Me.GetAutoCode() Then
            Me.AutoCode = False
        End If
    End Sub

    Private Sub Name_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Me.tmpOptSet.Name <> Me.GetAutoName() Then
            Me.AutoName = False
        End If
    End Sub

    ''' <summary>
    ''' EvalOptions updates the selection in OptGroups first, so the values generated below reflect
    ''' the new selection; Window_Loaded also calls this once with Nothing arguments.
    ''' </summary>
    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        EvalSelections.EvalOptions(sender, Me.OptGroups, False)
        ' The saved text belongs to the old selection, so unticking auto after this keeps the
        ' generated value instead of restoring it.
        Me._ManualCode = ""
        Me._ManualName = ""
        If AutoCode Then
            Me.tmpOptSet.Code = Me.GetAutoCode()
        End If
        If AutoName Then
            Me.tmpOptSet.Name = Me.GetAutoName()
        End If
    End Sub

    ''' <summary>
    ''' Reads AutoCode as its new state: turning it on saves Code before overwriting it, and turning
    ''' it off restores the saved Code if one exists, otherwise the generated Code stays.
    ''' </summary>
    Private Sub AutoCode_Click(sender As Object, e As RoutedEventArgs)
        If Me.tmpOptSet Is Nothing Then
            Exit Sub
        End If
        If Me.AutoCode Then
            Me._ManualCode = Me.tmpOptSet.Code
            Me.tmpOptSet.Code = Me.GetAutoCode()
        Else
            If Not String.IsNullOrEmpty(Me._ManualCode) Then
                Me.tmpOptSet.Code = Me._ManualCode
            End If
        End If
    End Sub

    Private Sub AutoName_Click(sender As Object, e As RoutedEventArgs)
        If Me.tmpOptSet Is Nothing Then
            Exit Sub
        End If
        If Me.AutoName Then
            Me._ManualName = Me.tmpOptSet.Name
            Me.tmpOptSet.Name = Me.GetAutoName()
        Else
            If Not String.IsNullOrEmpty(Me._ManualName) Then
                Me.tmpOptSet.Name = Me._ManualName
            End If
        End If
    End Sub

    Private Function GetAutoCode() As String
        Return Me.tmpOptSet.GetAutoCode(Me.OptGroups.ToList(), Nothing)
    End Function

    Private Function GetAutoName() As String
        Return Me.tmpOptSet.GetAutoName(Me.OptGroups.ToList())
    End Function

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Rules run in order, and the first failure sets ErrorMessage and returns False, so only one
    ''' message shows; "A B" fails the space rule before any character rule is checked.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If Me.tmpOptSet Is Nothing Then Return False
        If String.IsNullOrEmpty(Me.tmpOptSet.Code) Then
            Me.ErrorMessage = "'Code' cannot be empty."
            Return False
        End If
        If Me.tmpOptSet.Code.Contains(" ") Then
            Me.ErrorMessage = "'Code' cannot contain spaces."
            Return False
        End If
        If String.IsNullOrEmpty(Me.tmpOptSet.Name) Then
            Me.ErrorMessage = "'Name' cannot be empty."
            Return False
        End If
        If Me.IsRevitProject AndAlso Not Tools.IsValidName(Me.tmpOptSet.Code, True) Then
            Me.ErrorMessage = "'Code' contains invalid character(s)."
            Return False
        End If
        If Me.IsRevitProject AndAlso Not Tools.IsValidName(Me.tmpOptSet.Name, True) Then
            Me.ErrorMessage = "'Name' contains invalid character(s)."
            Return False
        End If
        If Me.IsRevitProject AndAlso Not Tools.IsValidName(Me.tmpOptSet.Description, True) Then
            Me.ErrorMessage = "'Description' contains invalid character(s)."
            Return False
        End If
        If Not Me.IsRevitProject AndAlso Not Tools.IsValidName(Me.tmpOptSet.Code, True) Then
            Me.ErrorMessage = "'Code' contains invalid character(s)."
            Return False
        End If
        ' AndAlso binds tighter than OrElse, so the lookup runs when the original Code was set and
        ' has changed, or when the original has no Name; keeping Code "A1" skips it, and changing
        ' it to "A2" runs it.
        If Not String.IsNullOrEmpty(Me.OriginalOptSet.Code) AndAlso Me.OriginalOptSet.Code <> Me.tmpOptSet.Code OrElse String.IsNullOrEmpty(Me.OriginalOptSet.Name) Then
            ' A non-Nothing result (or DuplicateCodeCheck, when set) means the code is taken.
            If If(DuplicateCodeCheck IsNot Nothing, DuplicateCodeCheck(Me.tmpOptSet), GarbeRenXml.GetOptSet(Me.lspecFile, Me.tmpOptSet, True) IsNot Nothing) Then
                ' Builds the Code for the message with each underscore doubled: "A_B" becomes
                ' "A__B" and "AB" stays as is; a leading empty piece is skipped while name is
                ' still empty, so "_A" gives "A".
                Dim code() As String = Me.tmpOptSet.Code.Split("_"c)
                Dim name As String = ""
                If code.Count() > 1 Then
                    For Each s As String In code
                        If String.IsNullOrEmpty(name) Then
                            name = s
                        Else
                            name &= "__" & s
                        End If
                    Next
                Else
                    name = code(0)
                End If
                Me.ErrorMessage = "Code '" & name & "' already exists."
                Return False
            End If
        End If
        Me.ErrorMessage = ""
        Return True
    End Function
    ''' <summary>
    ''' Replaces OptSels with a new collection holding every selected option, taken group by group
    ''' in OptGroups order, so options deselected here are dropped.
    ''' </summary>
    Private Sub OkCommand_Execute(obj As Object)
        Dim tmpoptsels As New ObservableCollection(Of OptSel)
        For Each group In Me.OptGroups
            For Each sel As OptSel In group.GetSelOpts(False)
                tmpoptsels.Add(sel)
            Next
        Next
        Me.tmpOptSet.OptSels = tmpoptsels

        ' Setting DialogResult requires the window to have been opened with ShowDialog; this is
        ' how the caller learns that OK was pressed.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so ShowDialog returns False, although tmpOptSet may
    ''' already hold edits made through bindings.
    ''' </summary>
    Private Sub CancelCommand_Execute(obj As Object)
        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.IsRevitProject = False

        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Selections are evaluated while both flags are still False, so nothing is overwritten. A set
    ''' with no Code gets both Code and Name generated, including a Name that was already set, and
    ''' both flags are turned on. Otherwise, each flag is turned on only where the stored value
    ''' already equals the generated one.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        Me.tvOptions_Checked(Nothing, Nothing)

        If String.IsNullOrEmpty(Me.tmpOptSet.Code) Then
            Me.tmpOptSet.Code = Me.tmpOptSet.GetAutoCode(Me.OptGroups.ToList(), Nothing)
            Me.tmpOptSet.Name = Me.tmpOptSet.GetAutoName(Me.OptGroups.ToList())
            Me.AutoCode = True
            Me.AutoName = True
        Else
            If Me.tmpOptSet.Code = GetAutoCode() Then
                Me.AutoCode = True
            End If
            If Me.tmpOptSet.Name = GetAutoName() Then
                Me.AutoName = True
            End If
        End If
    End Sub

End Class
End Namespace
