' Code-behind for a WPF dialog that edits an option selection, following the same pattern as the
' package-group editor. The constructor's isRevit flag turns on Revit-only checks and sets
' visOptSel to a visibility name for the bindings. CanExecute runs its checks in a fixed order,
' covering group, name, code, abbreviation, number, default-versus-rule and rule syntax. The first
' failing check sets ErrorMessage and returns False, and most uniqueness checks search the file at
' lspecFile. On confirmation, Ok rewrites the rule through OptRule into its formatted string
' before closing with DialogResult True. RuleBuilder_Click opens a rule editor seeded with the
' current rule and writes back only when that editor is confirmed.
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows


Namespace Views

Public Class EditOptSel

    ''' <summary>
    ''' File path that every lookup, rule parse and the rule editor receive.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register _
    ("ErrorMessage", GetType(String), GetType(EditOptSel))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OriginalOptSelProperty As DependencyProperty = DependencyProperty.Register _
    ("OriginalOptSel", GetType(OptSel), GetType(EditOptSel))

    ''' <summary>
    ''' The selection before editing; its name, code, abbreviation and number decide whether each
    ''' uniqueness lookup runs.
    ''' </summary>
    Public Property OriginalOptSel() As OptSel
        Get
            Return GetValue(OriginalOptSelProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(OriginalOptSelProperty, value)
        End Set
    End Property

    Public Shared ReadOnly tmpOptSelProperty As DependencyProperty = DependencyProperty.Register _
    ("tmpOptSel", GetType(OptSel), GetType(EditOptSel))

    Public Property tmpOptSel() As OptSel
        Get
            Return GetValue(tmpOptSelProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(tmpOptSelProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register _
    ("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptSel))

    Public Property OptGroups() As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly isRevitProperty As DependencyProperty = DependencyProperty.Register _
     ("isRevit", GetType(Boolean), GetType(EditOptSel))

    ''' <summary>
    ''' Set once by the constructor; enables the character checks on name and code and every number
    ''' check.
    ''' </summary>
    Public Property isRevit() As Boolean
        Get
            Return GetValue(isRevitProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(isRevitProperty, value)
        End Set
    End Property

    Public Shared ReadOnly visOptSelProperty As DependencyProperty = DependencyProperty.Register _
    ("visOptSel", GetType(String), GetType(String))

    Public Property visOptSel() As String
        Get
            Return GetValue(visOptSelProperty)
        End Get
        Set(ByVal value As String)
            SetValue(visOptSelProperty, value)
        End Set
    End Property


    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        'Open Rule Builder
        Dim r As New RuleBuilder(lspecFile)
        r.Rule = New OptRule(Me.lspecFile, Me.tmpOptSel.Rule)
        ' Offers the option groups read from the file; the last argument is True here, and the
        ' meaning of the two Nothing filters is defined in GarbeRenXml.
        r.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        ' ShowDialog returns a nullable Boolean, so a cancelled or closed editor leaves the
        ' existing rule untouched.
        If r.ShowDialog Then
            tmpOptSel.Rule = r.Rule.GetRuleString
        End If
    End Sub

    Private Sub Ok()
        'Format rule.
        Dim r As New OptRule(lspecFile, tmpOptSel.Rule)

        ' Stores the rule as OptRule formats it, so the saved text matches what the syntax check
        ' parsed.
        tmpOptSel.Rule = r.GetRuleString

        'Close the window.
        DialogResult = True
        Close()
    End Sub

#Region "OK Command"

    Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
        Get
            Dim s As New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            Return s
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj IsNot OptSel Then
            Return False
        End If

        'Put checks to prevent usage here.

        'Check that Option Group is selected
        If tmpOptSel.OptGroup Is Nothing Then
            ErrorMessage = "Please select an Option Group."
            Return False
        End If

        'Check that Name is not empty
        If tmpOptSel.Name.Length < 1 Then
            ErrorMessage = "'Name' cannot be empty."
            Return False
        End If

        'Check that Name does not exist .
        If ((OriginalOptSel.Name.Length > 0 AndAlso OriginalOptSel.Name.ToLower <> tmpOptSel.Name.ToLower) OrElse OriginalOptSel.Name.Length < 1) _
                    AndAlso GarbeRenXml.GetOptSelByName(lspecFile, tmpOptSel, False) IsNot Nothing Then
            ErrorMessage = "Name '" & tmpOptSel.Name & "' already exists."
            Return False
        End If

        'Check that Name is valid chars
        If isRevit AndAlso Not Tools.IsValidName(tmpOptSel.Name, False) Then
            ErrorMessage = "Name contains invalid character(s)."
            Return False
        End If

        'Check that code is not empty
        If tmpOptSel.Code.Length < 1 Then
            ErrorMessage = "Code cannot be empty."
            Return False
        End If

        'Check that code contains no spaces
        If tmpOptSel.Code.Contains(" ") Then
            ErrorMessage = "Code cannot contain spaces."
            Return False
        End If

        'Check that code is valid chars
        If isRevit AndAlso Not Tools.IsValidName(tmpOptSel.Code, False) Then
            ErrorMessage = "Code contains invalid character(s)."
            Return False
        End If

        'Check that code is not ALWAYS, NEVER, or MIRROR.
        If tmpOptSel.Code.ToLower = "always" OrElse tmpOptSel.Code.ToLower = "never" OrElse tmpOptSel.Code.ToLower = "mirror" Then
            ErrorMessage = "ALWAYS/NEVER/MIRROR cannot be created."
            Return False
        End If

        'Check that Code does not exist.
        If ((OriginalOptSel.Code.Length > 0 AndAlso OriginalOptSel.Code.ToLower <> tmpOptSel.Code.ToLower) OrElse OriginalOptSel.Code.Length < 1) _
                    AndAlso (GarbeRenXml.GetOptSel(lspecFile, tmpOptSel, False) IsNot Nothing OrElse GarbeRenXml.GetOptGroupByCode(lspecFile, tmpOptSel.Code, True) IsNot Nothing) Then

            ' Builds the displayed code with each underscore doubled: "A_B" splits into "A" and
            ' "B" and becomes "A__B", while a code without underscores is shown unchanged.
            Dim codeSplit As String() = tmpOptSel.Code.Split("_")
            Dim showCode As String = ""
            If codeSplit.Count > 1 Then
                For Each s In codeSplit
                    If String.IsNullOrEmpty(showCode) Then
                        showCode = s
                    Else
                        showCode += "__" & s
                    End If
                Next
            Else
                showCode = codeSplit(0)
            End If

            ErrorMessage = "Code '" & showCode & "' already exists."
            Return False
        End If

        'Check that AttName does not exist.
        If Not String.IsNullOrEmpty(tmpOptSel.Abbr) Then
            If (OriginalOptSel.Abbr.Length > 0 And OriginalOptSel.Abbr.ToLower <> tmpOptSel.Abbr.ToLower _
        Or OriginalOptSel.Abbr.Length < 1) AndAlso GarbeRenXml.GetOptSelByAbbr(lspecFile, tmpOptSel, False) IsNot Nothing Then
                ErrorMessage = "Abbreviation '" & tmpOptSel.Abbr & "' already exists."
                Return False
            End If
        End If

        If tmpOptSel.Abbr.Contains(" ") Then
            ErrorMessage = "Abbreviation cannot contain spaces."
            Return False
        End If

        'Check that AttName is valid chars
        If Not Tools.IsValidName(tmpOptSel.Abbr, False) Then
            ErrorMessage = "Abbreviation contains invalid character(s)."
            Return False
        End If

        'Check that Number does not exist.
        If isRevit AndAlso Not String.IsNullOrEmpty(tmpOptSel.Number) Then
            If (OriginalOptSel.Number.Length > 0 AndAlso OriginalOptSel.Number.ToLower <> tmpOptSel.Number.ToLower _
        OrElse (OriginalOptSel.Number.Length < 1)) _
        AndAlso GarbeRenXml.GetOptSelByNumber(lspecFile, tmpOptSel, False) IsNot Nothing Then
                ErrorMessage = "Number '" & tmpOptSel.Number & "' already exists."
                Return False
            End If

            If tmpOptSel.Number.Contains(" ") Then
                ErrorMessage = "Number cannot contain spaces."
                Return False
            End If

            'Check that Number is valid chars
            If Not Tools.IsValidName(tmpOptSel.Number, False) Then
                ErrorMessage = "Number contains invalid character(s)."
                Return False
            End If
        End If

        'Check that if IsDefault, there is no Rule.
        If tmpOptSel.IsDefault AndAlso Not String.IsNullOrEmpty(tmpOptSel.Rule) Then
            ErrorMessage = "Cannot apply Rule to Default Option."
            Return False
        End If

        'Check rule syntax
        Dim r As New OptRule(lspecFile, tmpOptSel.Rule)

        ' ValidRule returns the rule part where parsing failed, or Nothing when the rule is valid;
        ' the message shows that part's display text.
        Dim m As RulePart = r.ValidRule(lspecFile)
        If m IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & m.DisplayText & " '"
            Return False
        End If

        ' Reached only after every check passes, clearing the last message.
        ErrorMessage = ""
        Return True

    End Function


    Private Sub OkCommand_Execute(ByVal sel As OptSel)
        Ok()
    End Sub

#End Region

#Region "CancelCommand"

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Dim s As New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            Return s
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal sel As OptSel)
        Me.Close()
    End Sub

#End Region

    Private Function VisibilityNumber() As Boolean

        If isRevit Then

            visOptSel = CByte(0)

        Else

            visOptSel = CByte(1)

        End If


        ' The result reflects the window's own Visibility, not visOptSel.
        Return Visibility = Windows.Visibility.Visible

    End Function

    Sub New(ByVal _isRevit As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        isRevit = _isRevit

        If isRevit Then

            ' Text that WPF can convert to a Visibility value, so Revit-only controls bound to it
            ' appear only in Revit mode.
            visOptSel = "Visible"

        Else

            visOptSel = "Collapsed"

        End If

        Me.DataContext = Me


    End Sub

End Class

End Namespace
