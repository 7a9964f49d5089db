' Backs a WPF dialog that edits a LocationOpt as a list of conditions, each with a rule plus
' origin and destination handles. Bindings resolve against the window's own dependency properties
' and commands. AddCondCommand appends a blank condition and selects it, and DelCondCommand
' removes the condition passed as its parameter and then calls DwgTools.RefreshLocationOptLabel.
' OkCommand requires every rule to parse against lspecFile and both handles to be set on every
' condition; on success it rewrites each rule into GetRuleString form and closes with DialogResult
' True. The constructor sets neither LocationOpt nor lspecFile, so the caller supplies both.
Imports GarbeRen.Acad.Common.Models
Imports System.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports System.Windows.Input
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging


Namespace Views
    Public Class EditLocationOpt
        ''' <summary>
        ''' Specification file path passed to every OptRule built to parse, validate or rewrite a
        ''' condition rule.
        ''' </summary>
        Public lspecFile As String

        ''' <summary>
        ''' Text of the check that last failed in OkCommand_CanExecute; it is set to Nothing once
        ''' all checks pass.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditLocationOpt))
        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        Public Shared ReadOnly LocationOptProperty As DependencyProperty = DependencyProperty.Register("LocationOpt", GetType(LocationOpt), GetType(EditLocationOpt))
        Property LocationOpt As LocationOpt
            Get
                Return GetValue(LocationOptProperty)
            End Get
            Set(value As LocationOpt)
                SetValue(LocationOptProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Condition currently selected; AddCondCommand_Execute points it at the condition it just
        ''' created.
        ''' </summary>
        Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register("SelCond", GetType(LocationOptCond), GetType(EditLocationOpt))
        Property SelCond As LocationOptCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(ByVal value As LocationOptCond)
                SetValue(SelCondProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsModalDialogProperty As DependencyProperty = DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditLocationOpt))
        Property IsModalDialog As Boolean
            Get
                Return GetValue(IsModalDialogProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsModalDialogProperty, value)
            End Set
        End Property


#Region " Command Add Cond "
        Public ReadOnly Property AddCondCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
            End Get
        End Property

        Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The new condition is built with LocationOpt as its owner and an empty rule, so OK stays
        ''' unavailable until its rule is filled in and both pick points are set.
        ''' </summary>
        Private Sub AddCondCommand_Execute()
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(AddCondCommand_Execute) & " START", Nothing)
            Dim cond As New LocationOptCond(LocationOpt, "")
            LocationOpt.Conditions.Add(cond)
            Me.SelCond = cond
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(AddCondCommand_Execute) & " END", Nothing)
        End Sub

#End Region

#Region " Command Del Cond "
        Public ReadOnly Property DelCondCommand As ICommand
            Get
                Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Deletion is offered only when an option exists and holds at least one condition, so a
        ''' list of zero conditions disables it.
        ''' </summary>
        Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
            If (LocationOpt IsNot Nothing AndAlso LocationOpt.Conditions.Count > 0) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' cond comes from the command parameter. After it is removed,
        ''' DwgTools.RefreshLocationOptLabel is called with the updated option.
        ''' </summary>
        Private Sub DelCondCommand_Execute(ByVal cond As LocationOptCond)
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(DelCondCommand_Execute) & " START", Nothing)
            Me.LocationOpt.Conditions.Remove(cond)
            DwgTools.RefreshLocationOptLabel(Me.LocationOpt, Nothing)
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(DelCondCommand_Execute) & " END", Nothing)
        End Sub

#End Region


#Region " Command Ok "
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Returns False without touching ErrorMessage while LocationOpt is Nothing. Otherwise all
        ''' rules are checked in one pass and all pick points in a second, so a rule problem
        ''' anywhere outranks a missing handle. For example, if condition 1 lacks an origin and
        ''' condition 2 has an empty rule, the message is the empty-rule one. With zero conditions
        ''' both loops are skipped and OK is enabled.
        ''' </summary>
        Private Function OkCommand_CanExecute() As Boolean
            If LocationOpt Is Nothing Then Return False

            'validate conditions
            For Each cond As LocationOptCond In LocationOpt.Conditions
                ' Empty rules are caught before OptRule parsing so they get their own message.
                If (String.IsNullOrEmpty(cond.Rule)) Then
                    ErrorMessage = "'Rule' cannot be empty."
                    Return False
                End If

                Dim r = New OptRule(lspecFile, cond.Rule)
                Dim err As RulePart = r.ValidRule(lspecFile)
                If (Not err Is Nothing) Then
                    ErrorMessage = "Rule error near ' " & err.DisplayText & " '"
                    Return False
                End If
            Next

            'Validate pick points
            For Each cond As Models.LocationOptCond In LocationOpt.Conditions
                If (String.IsNullOrEmpty(cond.OriginHandle) OrElse String.IsNullOrEmpty(cond.DestinationHandle)) Then
                    ErrorMessage = "Origin and Destination must be set."
                    Return False
                End If
            Next

            ErrorMessage = Nothing
            Return True

        End Function
        ''' <summary>
        ''' Each rule is parsed and re-emitted in GetRuleString form, the same round trip
        ''' EditLayerOpt.Ok applies. Setting DialogResult before Close makes ShowDialog return True.
        ''' </summary>
        Private Sub OkCommand_Execute()
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(OkCommand_Execute) & " START", Nothing)

            For Each cond As LocationOptCond In LocationOpt.Conditions
                Dim r = New OptRule(lspecFile, cond.Rule)
                cond.Rule = r.GetRuleString()
            Next

            DialogResult = True
            Me.Close()
            LogService._logger.LogInformation(NameOf(EditLocationOpt) & "." & NameOf(OkCommand_Execute) & " END", Nothing)

        End Sub
#End Region

#Region " Command Cancel "
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Closing without DialogResult makes ShowDialog return False. Condition additions and
        ''' removals stay in place, since they were made directly on LocationOpt.Conditions.
        ''' </summary>
        Private Sub CancelCommand_Execute()
            Me.Close()
        End Sub
#End Region


        Public Sub New()
            ' LocationOpt is left Nothing here, so OK stays disabled until a caller assigns one.
            Me.InitializeComponent()
            ' Set the Window.DataContext to this class so the 
            ' DataBindings can be established from XAML
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
