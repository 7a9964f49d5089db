' Dialog logic for creating or editing an option group stored in an XML spec file, with the window
' itself as the binding source. The dialog edits the working copy tmpOptGroup. OriginalOptGroup
' stays the reference used to decide whether the name, code or prefix is new or changed, and so
' whether it must be checked for uniqueness in the file. OkCommand's can-execute check validates
' the copy and leaves the first failure in ErrorMessage. Ok then normalizes the rule string and
' closes with a true DialogResult. Two commands keep Elevations and FloorsFoundations mutually
' exclusive, and isRevit turns on the prefix and elevation checks.
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Common.Models

Namespace Views
Public Class EditOptGroup

    ''' <summary>
    ''' Path of the spec file that every lookup, rule parse and duplicate check reads, so it must be
    ''' set before the dialog is shown.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Text of the first failed validation, or empty once all checks pass; it is written as a side
    ''' effect of each can-execute evaluation.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditOptGroup))
    Public Property ErrorMessage() As String
        Get
            Return Me.GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Group as it was before editing. An empty Name, Code or Prefix here marks a new group or a
    ''' newly filled field, and that triggers the uniqueness checks.
    ''' </summary>
    Public Shared ReadOnly OriginalOptGroupProperty As DependencyProperty =
    DependencyProperty.Register("OriginalOptGroup", GetType(OptGroup), GetType(EditOptGroup))
    Public Property OriginalOptGroup() As OptGroup
        Get
            Return CType(Me.GetValue(OriginalOptGroupProperty), OptGroup)
        End Get
        Set(ByVal value As OptGroup)
            Me.SetValue(OriginalOptGroupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Working copy that the dialog edits and that Ok writes the normalized rule back into.
    ''' </summary>
    Public Shared ReadOnly tmpOptGroupProperty As DependencyProperty =
        DependencyProperty.Register("tmpOptGroup", GetType(OptGroup), GetType(EditOptGroup))
    Public Property tmpOptGroup() As OptGroup
        Get
            Return CType(Me.GetValue(tmpOptGroupProperty), OptGroup)
        End Get
        Set(ByVal value As OptGroup)
            Me.SetValue(tmpOptGroupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Enables the Prefix and Elevations validation and decides the value of visOptGroup.
    ''' </summary>
    Public Shared ReadOnly isRevitProperty As DependencyProperty =
        DependencyProperty.Register("isRevit", GetType(Boolean), GetType(EditOptGroup))
    Public Property isRevit() As Boolean
        Get
            Return Me.GetValue(isRevitProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(isRevitProperty, value)
        End Set
    End Property

    Public Shared ReadOnly visOptGroupProperty As DependencyProperty =
    DependencyProperty.Register("visOptGroup", GetType(String), GetType(String))
    ''' <summary>
    ''' Either "Visible" or "Collapsed", derived once in the constructor from isRevit; setting
    ''' isRevit later does not update it.
    ''' </summary>
    Public Property visOptGroup() As String
        Get
            Return Me.GetValue(visOptGroupProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(visOptGroupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With no selection required, no default is kept; clearing DefaultSel here keeps the
    ''' RequireSel/DefaultSel check in OkCommand_CanExecute consistent.
    ''' </summary>
    Private Sub RequireSel_Unchecked(sender As Object, e As RoutedEventArgs)
        Me.tmpOptGroup.DefaultSel = Nothing
    End Sub

    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the builder on a parsed copy of the current rule, together with every option group
        ' in the file. The rule text is replaced only when ShowDialog returns True; False or
        ' Nothing leaves it unchanged.
        Dim builder = New RuleBuilder(Me.lspecFile)
        builder.Rule = New OptRule(Me.lspecFile, Me.tmpOptGroup.Rule)
        builder.OptGroups = GarbeRenXml.GetOptGroups(Me.lspecFile, Nothing, Nothing, True)
        If builder.ShowDialog() Then
            Dim rule As OptRule = builder.Rule
            Me.tmpOptGroup.Rule = rule.GetRuleString()
        End If
    End Sub

    Private Sub Ok()
        ' Round-trips the rule through OptRule so the stored string is in the form GetRuleString
        ' produces, then accepts the dialog.
        Dim rule = New OptRule(Me.lspecFile, Me.tmpOptGroup.Rule)
        Me.tmpOptGroup.Rule = rule.GetRuleString()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reports whether another group in the file already has Elevations set. Groups with no Name,
    ''' or whose name equals name ignoring case, are skipped so the edited group never matches
    ''' itself. A file failing ValRootElem gives False, and so does any exception, such as an
    ''' Elevations value that CBool cannot convert.
    ''' </summary>
    Public Function CheckDuplicateElevationOptGroup(path As String, name As String) As Boolean
        Try
            If GarbeRenXml.ValRootElem(path, "OptGroups", False) Then
                Dim lspec As XDocument = XDocument.Load(path)
                For Each elem In lspec.Root.Element("OptGroups").Elements()
                    Dim nameAttr = elem.Attribute("Name")
                    If nameAttr Is Nothing OrElse nameAttr.Value.ToLower() = name.ToLower() Then
                        Continue For
                    End If
                    Dim elevAttr = elem.Attribute("Elevations")
                    If elevAttr Is Nothing OrElse CBool(elevAttr.Value) = False Then
                        Continue For
                    End If

                    Return True
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Ok command to add the option
    Public ReadOnly Property OkCommand() As ICommand
        Get
            ' Each read builds a new RelayCommand; its can-execute runs the full validation below.
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Checks tmpOptGroup in a fixed order and stops at the first failure. A command parameter that
    ''' is not an OptGroup disables the command without a message. Both tmpOptGroup and
    ''' OriginalOptGroup must be set, because their Name is dereferenced.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptGroup Then
            If tmpOptGroup.Name.Length < 1 Then
                ErrorMessage = "'Name' cannot be empty."
                Return False
            End If

            If tmpOptGroup.Name.ToLower() = "system" Then
                ErrorMessage = "'SYSTEM' group cannot be created."
                Return False
            End If

            ' AndAlso binds tighter than OrElse, so the file is searched only for a new group or a
            ' name changed beyond case. Example: "Roof" to "ROOF" skips the search, while "Roof"
            ' to "Walls" runs it.
            If OriginalOptGroup.Name.Length > 0 AndAlso OriginalOptGroup.Name.ToLower() <> tmpOptGroup.Name.ToLower() OrElse
                OriginalOptGroup.Name.Length < 1 Then
                If garbeRenXml.GetOptGroup(lspecFile, tmpOptGroup, False) IsNot Nothing Then
                    ErrorMessage = "Name '" & tmpOptGroup.Name & "' already exists."
                    Return False
                End If
            End If

            If tmpOptGroup.Code.Contains(" ") Then
                ErrorMessage = "Code cannot contain spaces."
                Return False
            End If

            ' Same rule for Code, but a changed or newly added code must be unused by both option
            ' selections and option groups; an empty code is never searched.
            If (Not String.IsNullOrEmpty(tmpOptGroup.Code) AndAlso OriginalOptGroup.Code.Length > 0 AndAlso OriginalOptGroup.Code.ToLower() <> tmpOptGroup.Code.ToLower()) OrElse
                (String.IsNullOrEmpty(OriginalOptGroup.Code) AndAlso Not String.IsNullOrEmpty(tmpOptGroup.Code)) Then
                If garbeRenXml.GetOptSel(lspecFile, New OptSel(tmpOptGroup.Code, "", False), False) IsNot Nothing OrElse
                    garbeRenXml.GetOptGroupByCode(lspecFile, tmpOptGroup.Code, False) IsNot Nothing Then
                    ErrorMessage = "Code '" & tmpOptGroup.Code & "' already exists."
                    Return False
                End If
            End If

            If isRevit = True Then
                If Not String.IsNullOrEmpty(tmpOptGroup.Prefix) Then
                    ' Prefix uniqueness is searched only when the prefix is new or changed beyond
                    ' case; the space and character checks below run on every non-empty prefix.
                    If OriginalOptGroup.Prefix.Length > 0 AndAlso OriginalOptGroup.Prefix.ToLower() <> tmpOptGroup.Prefix.ToLower() OrElse
                    OriginalOptGroup.Prefix.Length < 1 Then
                        If garbeRenXml.GetOptGroupByPrefix(lspecFile, tmpOptGroup.Prefix, False) IsNot Nothing Then
                            ErrorMessage = "Prefix '" & tmpOptGroup.Prefix & "' already exists."
                            Return False
                        End If
                    End If
                    If tmpOptGroup.Prefix.Contains(" ") Then
                        ErrorMessage = "Prefix cannot contain spaces."
                        Return False
                    End If
                    If Not Tools.IsValidName(tmpOptGroup.Prefix, False) Then
                        ErrorMessage = "Prefix contains invalid character(s)."
                        Return False
                    End If
                End If
                'check for duplicated elevations optgroup
                If tmpOptGroup.Elevations = True AndAlso CheckDuplicateElevationOptGroup(Me.lspecFile, If(OriginalOptGroup.Name.Length > 0, OriginalOptGroup.Name, tmpOptGroup.Name)) = True Then
                    ErrorMessage = "Group Elevations already exists."
                    Return False
                End If
            End If


            ' A group that requires a selection must name its default one.
            If tmpOptGroup.RequireSel = True AndAlso tmpOptGroup.DefaultSel Is Nothing Then
                ErrorMessage = "Please select Default Option."
                Return False
            End If

            ' ValidRule returns Nothing for a valid rule, otherwise the offending part, whose
            ' DisplayText is quoted in the message.
            Dim rule = New OptRule(Me.lspecFile, tmpOptGroup.Rule)
            Dim isValidRule = rule.ValidRule(Me.lspecFile)
            If isValidRule IsNot Nothing Then
                ErrorMessage = "Rule error near ' " & isValidRule.DisplayText & " '"
                Return False
            End If

            ' Clearing the message matters because can-execute is re-evaluated as the user edits;
            ' otherwise an earlier error would remain in ErrorMessage.
            ErrorMessage = ""
            Return True
        End If
        Return False
    End Function
    Private Sub OkCommand_Execute(grp As OptGroup)
        Ok()
    End Sub

    ' Cancel command to cancel the changes
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            ' Cancel closes without setting DialogResult, so ShowDialog returns False and Ok's
            ' rule normalization does not run.
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(grp As OptGroup)
        Me.Close()
    End Sub

    Public ReadOnly Property CheckElevCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CheckElevCommand_Execute, AddressOf CheckElevCommand_CanExecute)
        End Get
    End Property
    Private Function CheckElevCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Checking Elevations clears FloorsFoundations; unchecking it leaves the other flag alone.
    ''' </summary>
    Private Sub CheckElevCommand_Execute(obj As Object)
        If tmpOptGroup.Elevations = True Then
            tmpOptGroup.FloorsFoundations = False
        End If
    End Sub

    Public ReadOnly Property CheckFloorFndCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CheckFloorFndCommand_Execute, AddressOf CheckFloorFndCommand_CanExecute)
        End Get
    End Property
    Private Function CheckFloorFndCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Mirror of CheckElevCommand_Execute: checking FloorsFoundations clears Elevations.
    ''' </summary>
    Private Sub CheckFloorFndCommand_Execute(obj As Object)
        If tmpOptGroup.FloorsFoundations = True Then
            tmpOptGroup.Elevations = False
        End If
    End Sub

    Public Sub New(_isRevit As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.isRevit = _isRevit
        ' isRevit must be assigned first, since visOptGroup is derived from it; DataContext is the
        ' window itself, so bindings reach these properties and commands.
        If isRevit = True Then visOptGroup = "Visible" Else visOptGroup = "Collapsed"
        Me.DataContext = Me

    End Sub

End Class
End Namespace
