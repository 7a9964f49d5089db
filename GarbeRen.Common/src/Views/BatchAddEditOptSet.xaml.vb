' Provides a dialog that copies or edits a batch of option sets, adding one chosen option
' selection to each set or removing it. The constructor fixes the mode from batchType and
' RemoveOpt, loads the available selections from lspecFile, and sets the window as its own
' DataContext so the XAML binds to the dependency properties. The OK command first validates the
' inputs in CanExecute. It then runs either the copy loop or the edit loop. Both loops build each
' new set through GetNewOptSet, write it through GarbeRenXml, and count successes in
' NumSetsProceeded, which ShowCompletionMessage reports after the dialog closes.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models

Namespace Views
    Public Class BatchAddEditOptSet

        Inherits Window

        ' Replace view data backing properties with Dependency Properties ------------------
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Every option selection read from lspecFile in the constructor; this is the pool the user
        ''' picks SelOptSel from.
        ''' </summary>
        Public Shared ReadOnly OptSelsProperty As DependencyProperty = DependencyProperty.Register("OptSels", GetType(ObservableCollection(Of OptSel)), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' The single option added to or removed from every set in the batch; OK stays disabled
        ''' while this is Nothing.
        ''' </summary>
        Public Shared ReadOnly SelOptSelProperty As DependencyProperty = DependencyProperty.Register("SelOptSel", GetType(OptSel), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' The sets the batch works on, copied from the list passed to the constructor;
        ''' ShowCompletionMessage uses its count as the total.
        ''' </summary>
        Public Shared ReadOnly SelOptSetsProperty As DependencyProperty = DependencyProperty.Register("SelOptSets", GetType(ObservableCollection(Of OptSet)), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Receives the original sets that the edit loop actually rewrote, so the caller can tell
        ''' them apart from skipped ones; it is never cleared.
        ''' </summary>
        Public Shared ReadOnly ProceededSelOptSetsProperty As DependencyProperty = DependencyProperty.Register("ProceededSelOptSets", GetType(ObservableCollection(Of OptSet)), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Holds the set the edit loop last built; after the loop ends it keeps the final
        ''' candidate, which may be Nothing.
        ''' </summary>
        Public Shared ReadOnly TmpOptSetProperty As DependencyProperty = DependencyProperty.Register("TmpOptSet", GetType(OptSet), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Suffix appended to each set's code when adding, or text stripped from it when removing,
        ''' unless AutoCode is on.
        ''' </summary>
        Public Shared ReadOnly CodeTxtProperty As DependencyProperty = DependencyProperty.Register("CodeTxt", GetType(String), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Suffix appended to each set's name when adding, or text stripped from it when removing,
        ''' unless AutoName is on.
        ''' </summary>
        Public Shared ReadOnly NameTxtProperty As DependencyProperty = DependencyProperty.Register("NameTxt", GetType(String), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' When True, GetNewOptSet generates codes from the option groups and the click handler
        ''' fills CodeTxt with "." plus the option's abbreviation.
        ''' </summary>
        Public Shared ReadOnly AutoCodeProperty As DependencyProperty = DependencyProperty.Register("AutoCode",  GetType(Boolean), GetType(BatchAddEditOptSet))

        Public Shared ReadOnly AutoNameProperty As DependencyProperty = DependencyProperty.Register("AutoName",  GetType(Boolean), GetType(BatchAddEditOptSet))

        Public Shared ReadOnly RePathVisibilityProperty As DependencyProperty = DependencyProperty.Register("RePathVisibility", GetType(Visibility), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Its checked and enabled state is driven as a side effect of OkCommand_CanExecute in edit
        ''' mode.
        ''' </summary>
        Public Shared ReadOnly RePathProperty As DependencyProperty = DependencyProperty.Register("RePath", GetType(Boolean), GetType(BatchAddEditOptSet))

        Public Shared ReadOnly RePathEnabledProperty As DependencyProperty = DependencyProperty.Register("RePathEnabled", GetType(Boolean), GetType(BatchAddEditOptSet))

        ''' <summary>
        ''' Count of sets written in the current run; each batch loop resets it to zero first.
        ''' </summary>
        Public Shared ReadOnly NumSetsProceededProperty As DependencyProperty = DependencyProperty.Register("NumSetsProceeded", GetType(Integer), GetType(BatchAddEditOptSet))

        Public Property ErrorMessage As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get

            Set(value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        Public Property OptSels As ObservableCollection(Of OptSel)
            Get
                Return GetValue(OptSelsProperty)
            End Get

            Set(value As ObservableCollection(Of OptSel))
                SetValue(OptSelsProperty, value)
            End Set
        End Property

        Public Property SelOptSel As OptSel
            Get
                Return GetValue(SelOptSelProperty)
            End Get

            Set(value As OptSel)
                SetValue(SelOptSelProperty, value)
            End Set
        End Property

        Public Property SelOptSets As ObservableCollection(Of OptSet)
            Get
                Return GetValue(SelOptSetsProperty)
            End Get

            Set(value As ObservableCollection(Of OptSet))
                SetValue(SelOptSetsProperty, value)
            End Set
        End Property

        Public Property ProceededSelOptSets As ObservableCollection(Of OptSet)
            Get
                Return GetValue(ProceededSelOptSetsProperty)
            End Get

            Set(value As ObservableCollection(Of OptSet))
                SetValue(ProceededSelOptSetsProperty, value)
            End Set
        End Property

        Public Property TmpOptSet As OptSet
            Get
                Return GetValue(TmpOptSetProperty)
            End Get

            Set(value As OptSet)
                SetValue(TmpOptSetProperty, value)
            End Set
        End Property

        Public Property CodeTxt As String
            Get
                Return GetValue(CodeTxtProperty)
            End Get

            Set(value As String)
                SetValue(CodeTxtProperty, value)
            End Set
        End Property

        Public Property NameTxt As String
            Get
                Return GetValue(NameTxtProperty)
            End Get

            Set(value As String)
                SetValue(NameTxtProperty, value)
            End Set
        End Property

        Public Property AutoCode As Boolean
            Get
                Return GetValue(AutoCodeProperty)
            End Get

            Set(value As Boolean)
                SetValue(AutoCodeProperty, value)
            End Set
        End Property

        Public Property AutoName As Boolean
            Get
                Return GetValue(AutoNameProperty)
            End Get

            Set(value As Boolean)
                SetValue(AutoNameProperty, value)
            End Set
        End Property

        Public Property RePathVisibility As Visibility
            Get
                Return GetValue(RePathVisibilityProperty)
            End Get

            Set(value As Visibility)
                SetValue(RePathVisibilityProperty, value)
            End Set
        End Property

        Public Property RePath As Boolean
            Get
                Return GetValue(RePathProperty)
            End Get

            Set(value As Boolean)
                SetValue(RePathProperty, value)
            End Set
        End Property

        Public Property RePathEnabled As Boolean
            Get
                Return GetValue(RePathEnabledProperty)
            End Get

            Set(value As Boolean)
                SetValue(RePathEnabledProperty, value)
            End Set
        End Property

        ' Non-view properties ----------------------------------------------------------------
        Public Property NumSetsProceeded As Integer
            Get
                Return GetValue(NumSetsProceededProperty)
            End Get

            Set(value As Integer)
                SetValue(NumSetsProceededProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' File path passed to every GarbeRenXml read and write in this dialog.
        ''' </summary>
        Public lspecFile As String

        ''' <summary>
        ''' Chooses between the copy loop and the edit loop, and selects the validation branch used
        ''' by OK.
        ''' </summary>
        Public batchType As BatchOptionType

        ''' <summary>
        ''' False adds SelOptSel to each set; True removes it and turns the code and name texts into
        ''' strings to strip.
        ''' </summary>
        Public RemoveOpt As Boolean

        ''' <summary>
        ''' Turns on name character validation and hides the RePath control in edit mode.
        ''' </summary>
        Public IsRevitProject As Boolean

        ''' <summary>
        ''' Refreshes CodeTxt from the chosen option only while AutoCode is on; both batch types
        ''' produce the same text, for example Abbr "GL" gives ".GL".
        ''' </summary>
        Private Sub AutoCode_Click(ByVal sender As Object,
                                       ByVal e As RoutedEventArgs)
            If SelOptSel Is Nothing Then Return

            If batchType = BatchOptionType.BatchCopyAddRemoveOption Then

                If AutoCode Then CodeTxt = "." & SelOptSel.Abbr

            Else

                If AutoCode Then CodeTxt = "." & SelOptSel.Abbr

            End If

        End Sub

        ''' <summary>
        ''' Same as the code handler, but for names: Name "Glazed" gives ", Glazed" when AutoName is
        ''' on.
        ''' </summary>
        Private Sub AutoName_Click(ByVal sender As Object,
                                       ByVal e As RoutedEventArgs)
            If SelOptSel Is Nothing Then Return

            If batchType = BatchOptionType.BatchCopyAddRemoveOption Then

                If AutoName Then NameTxt = ", " & SelOptSel.Name

            Else

                If AutoName Then NameTxt = ", " & SelOptSel.Name

            End If

        End Sub

        ''' <summary>
        ''' Re-runs both handlers so the texts follow a newly picked option; the arguments are
        ''' unused, so Nothing is passed.
        ''' </summary>
        Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
            AutoCode_Click(Nothing, Nothing)
            AutoName_Click(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Adds a new set to lspecFile for each selected set whose transformed copy is valid and
        ''' does not already exist, counting each addition.
        ''' </summary>
        Private Sub BatchCopyAddRemoveOption()
            Dim _xdoc = GarbeRenXml.GetXdoc(lspecFile)
            NumSetsProceeded = 0
            For Each _lstOptSet In SelOptSets
                Dim _newOptSet As OptSet = GetNewOptSet(_lstOptSet)
                ' Nothing means the option could not be applied, or the result lacked a code or
                ' name, so the set is skipped.
                If _newOptSet Is Nothing Then Continue For
                ' A match already in the file means adding would duplicate it, so the set is
                ' skipped.
                Dim _existOs = GarbeRenXml.GetOptSet(lspecFile, _newOptSet, True)
                If _existOs IsNot Nothing Then Continue For
                GarbeRenXml.AddOptSet(lspecFile, _newOptSet)
                NumSetsProceeded += 1
            Next
        End Sub

        ''' <summary>
        ''' Builds a changed copy of oldOptSet, or returns Nothing when the change cannot apply. The
        ''' copy keeps the old code, name, description and ForMaterials. Its selections are rebuilt
        ''' from codes only. SelOptSel is then added or removed, and the rule checks run against the
        ''' file and the resulting groups. Finally the code and name are derived, either
        ''' automatically or from the suffix texts. Both the copy loop and the edit loop call it.
        ''' </summary>
        Public Function GetNewOptSet(oldOptSet As OptSet) As OptSet
            Dim os As New OptSet(oldOptSet.Code, oldOptSet.Name)
            os.IsSelected = True
            os.Description = oldOptSet.Description
            os.ForMaterials = oldOptSet.ForMaterials
            Dim _newOptSels As New ObservableCollection(Of OptSel)
            ' The new selections carry only the code, with an empty name and False, so nothing
            ' else from the old selections is carried over.
            For Each _os In oldOptSet.OptSels
                _newOptSels.Add(New OptSel(_os.Code, "", False))
            Next

            ' With SelOptSel Nothing the comparison yields Nothing rather than True, so this guard
            ' does not return.
            If SelOptSel?.IsAbleToBeSelectedWithinOptionSet(lspecFile, _newOptSels) = False Then
                Return Nothing
            End If

            If SelOptSel IsNot Nothing Then
                ' All existing selections with the chosen option's code; in add mode this decides
                ' whether to append it, and in remove mode it is what gets removed.
                Dim _selected = _newOptSels.Where(Function(os1) os1.Code = SelOptSel.Code).ToList

                If RemoveOpt = False Then
                    If _selected.Count < 1 Then _newOptSels.Add(SelOptSel)
                Else
                    If _selected.Count > 0 Then
                        For Each _selected1 In _selected
                            _newOptSels.Remove(_selected1)
                        Next
                    End If

                End If

                ' A set that already held the option exactly once is left out of an add batch,
                ' because it would be unchanged.
                If RemoveOpt = False AndAlso _selected.Count = 1 Then
                    Return Nothing
                End If
            End If

            ' Groups the final selection list so that group rules and automatic code and name
            ' generation see the changed set.
            Dim _optGrps As ObservableCollection(Of OptGroup) = GarbeRenXml.GetOptGroups(lspecFile, _newOptSels.ToList, Nothing, True)

            If SelOptSel.IsAbleToBeSelectedWithinGroup(_optGrps) = False Then
                _newOptSels.Remove(SelOptSel)
                Return Nothing
            End If

            os.OptSels = _newOptSels
            ' Without automatic code and with CodeTxt empty, the code stays the old code set in
            ' the constructor.
            If AutoCode Then
                os.Code = os.GetAutoCode(_optGrps.ToList, Nothing)
            Else
                If Not String.IsNullOrEmpty(CodeTxt) Then
                    If RemoveOpt = False Then
                        os.Code = oldOptSet.Code & CodeTxt
                    Else
                        ' Replace strips every occurrence: old code "W10.GL" with CodeTxt ".GL"
                        ' gives "W10".
                        Dim ct As String = oldOptSet.Code.Replace(CodeTxt, "")
                        os.Code = ct
                    End If
                End If
            End If
            If AutoName Then
                os.Name = os.GetAutoName(_optGrps.ToList)
            Else
                If Not String.IsNullOrEmpty(NameTxt) Then
                    If RemoveOpt = False Then
                        os.Name = oldOptSet.Name & NameTxt
                    Else
                        ' Same stripping for names: "Wall, Glazed" with NameTxt ", Glazed" gives
                        ' "Wall".
                        Dim nt As String = oldOptSet.Name.Replace(NameTxt, "")
                        os.Name = nt
                    End If
                End If
            End If

            ' Stripping a text equal to the whole code or name leaves it empty, and such a set is
            ' rejected.
            If String.IsNullOrEmpty(os.Code) OrElse String.IsNullOrEmpty(os.Name) Then Return Nothing
            os.AddExtraOptionSelectionAsGroupCode(lspecFile)

            Return os
        End Function

        ''' <summary>
        ''' Rewrites each selected set in place through EditOptSet, records the originals it
        ''' changed, and counts them.
        ''' </summary>
        Private Sub BatchEditAddRemoveOption()
            NumSetsProceeded = 0
            For Each _lstOptSet In SelOptSets
                TmpOptSet = GetNewOptSet(_lstOptSet)
                If TmpOptSet Is Nothing Then Continue For
                ' The uniqueness lookup runs only when the code changes, because an unchanged code
                ' would find the set being edited.
                If _lstOptSet.Code <> TmpOptSet.Code Then
                    Dim _existOs = GarbeRenXml.GetOptSet(lspecFile, TmpOptSet, True)
                    If _existOs IsNot Nothing Then Continue For
                End If
                GarbeRenXml.EditOptSet(lspecFile, _lstOptSet, TmpOptSet)
                NumSetsProceeded += 1
                ProceededSelOptSets.Add(_lstOptSet)
            Next
        End Sub

        ' OK command -------------------------------------------------------------------------
        Public ReadOnly Property OkCommand As ICommand
            Get
                ' A fresh RelayCommand is created on each read, wired to the execute and
                ' can-execute methods below.
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Validates the inputs for the current mode, stores the reason in ErrorMessage, and
        ''' returns whether OK may run.
        ''' </summary>
        Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
            If batchType = BatchOptionType.BatchEditAddRemoveOption Then
                If NameTxt IsNot Nothing AndAlso CodeTxt IsNot Nothing Then
                    ' Side effect in edit mode: RePath is unchecked and disabled unless CodeTxt
                    ' has text, for example Name ", X" with empty Code disables it.
                    If NameTxt.Length = 0 And
                       CodeTxt.Length = 0 Then
                        RePath = False
                        RePathEnabled = False
                    Else
                        If NameTxt.Length > 0 AndAlso CodeTxt.Length = 0 Then
                            RePathEnabled = False
                            RePath = False
                        Else
                            RePathEnabled = True
                        End If
                    End If
                End If
            End If

            ' Copy mode requires the option, a non-empty code without spaces, a non-empty name,
            ' and valid code characters; name characters are checked only when IsRevitProject.
            If batchType = BatchOptionType.BatchCopyAddRemoveOption Then
                If SelOptSel Is Nothing Then
                    ErrorMessage = "Please specify 'Option'"
                    Return False
                ElseIf String.IsNullOrEmpty(CodeTxt) Then
                    If batchType = BatchOptionType.BatchCopyAddRemoveOption Then
                        ErrorMessage = "'Code' cannot be empty."
                        Return False
                    End If
                ElseIf CodeTxt.Contains(" ") Then
                    ErrorMessage = "'Code' cannot contain spaces."
                    Return False
                ElseIf String.IsNullOrEmpty(NameTxt) Then
                    If batchType = BatchOptionType.BatchCopyAddRemoveOption Then
                        ErrorMessage = "'Name' cannot be empty."
                        Return False
                    End If
                ElseIf Not Tools.IsValidName(CodeTxt, True) Then
                    ErrorMessage = "'Code' contains invalid character(s)."
                    Return False
                ElseIf IsRevitProject AndAlso Not Tools.IsValidName(NameTxt, True) Then
                    ErrorMessage = "'Name' contains invalid character(s)."
                    Return False
                Else
                    ErrorMessage = ""
                    Return True
                End If
            Else
                ' Edit mode allows empty code and name texts; the constructor sets both to "", so
                ' the Contains call receives a string.
                If SelOptSel Is Nothing Then
                    ErrorMessage = "Please specify 'Option'"
                    Return False
                ElseIf CodeTxt.Contains(" ") Then
                    ErrorMessage = "'Code' cannot contain spaces."
                    Return False
                ElseIf Not Tools.IsValidName(CodeTxt, True) Then
                    ErrorMessage = "'Code' contains invalid character(s)."
                    Return False
                ElseIf IsRevitProject AndAlso Not Tools.IsValidName(NameTxt, True) Then
                    ErrorMessage = "'Name' contains invalid character(s)."
                    Return False
                Else
                    ErrorMessage = ""
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Runs the loop that matches batchType, then closes with a True result so the caller can
        ''' show the completion message.
        ''' </summary>
        Private Sub OkCommand_Execute()
            If batchType = BatchOptionType.BatchEditAddRemoveOption Then
                BatchEditAddRemoveOption()
            ElseIf batchType = BatchOptionType.BatchCopyAddRemoveOption Then
                BatchCopyAddRemoveOption()
            End If

            ' Setting DialogResult requires the window to have been opened with ShowDialog.
            Me.DialogResult = True
            Me.Close()
        End Sub

        ' Cancel Command ---------------------------------------------------------------------
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Closes without setting DialogResult, so ShowDialog returns False and nothing is written.
        ''' </summary>
        Private Sub CancelCommand_Execute()
            Me.Close()
        End Sub

        ''' <summary>
        ''' Reports successes against the total: three of five edited reads "(3) of (5) Option Sets
        ''' edited successfully."
        ''' </summary>
        Public Sub ShowCompletionMessage(isEditProcess As Boolean)
            Dim actionResult As String = "created"
            If isEditProcess Then
                actionResult = "edited"
            End If

            MessageBox.Show("(" & NumSetsProceeded & ") of (" & SelOptSets.Count & ") Option Sets " & actionResult & " successfully.",
                                "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        ''' <summary>
        ''' Must run before ShowDialog; the mode fields are set before anything else reads them.
        ''' </summary>
        Public Sub New(ByVal _lspecFile As String,
                       ByVal ostList As List(Of OptSet),
                       ByVal _batchType As BatchOptionType,
                       ByVal _isRevitProject As Boolean,
                       Optional ByVal _removeOpt As Boolean = False)

            ' This call is required by the designer.
            InitializeComponent()
            RePath = False
            ' Add any initialization after the InitializeComponent() call.
            lspecFile = _lspecFile
            batchType = _batchType
            IsRevitProject = _isRevitProject
            ' RemoveOpt stays at its default False unless removal is requested.
            If _removeOpt Then RemoveOpt = True

            ' Copy mode starts with automatic code and name on and RePath hidden.
            If batchType = BatchOptionType.BatchCopyAddRemoveOption Then
                AutoCode = True
                AutoName = True
                RePathVisibility = Visibility.Collapsed
            Else
                ' Edit mode starts with empty texts, so an untouched OK keeps codes and names and
                ' only changes selections.
                AutoCode = False
                AutoName = False
                RePathEnabled = True
                CodeTxt = ""
                NameTxt = ""
                If IsRevitProject Then
                    RePathVisibility = Visibility.Collapsed
                Else
                    RePathVisibility = Visibility.Visible
                End If

            End If

            OptSels = GarbeRenXml.GetOptSels(lspecFile, True)
            ' Copies the caller's list into a new collection; the OptSet objects themselves are
            ' shared.
            SelOptSets = New ObservableCollection(Of OptSet)(ostList)
            ProceededSelOptSets = New ObservableCollection(Of OptSet)

            ' Self DataContext lets the XAML bind directly to the dependency properties above.
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
