Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models

Namespace Views
    ''' <summary>
    ''' Copies the chosen option sets into the garberen.xml under new codes, names and
    ''' descriptions made by find and replace, optionally swapping one option for another. Choosing
    ''' the options fills the name and code boxes with their names and abbreviations; while the
    ''' boxes still match, names and codes are rebuilt from the options (UseName, UseAbbr),
    ''' otherwise the box texts are replaced as plain text. CopyOptSetDialogViewModel does the work.
    ''' </summary>
    Partial Public Class CopyOptSet
        Inherits Window

        Public lspecFile As String
        ''' <summary>The sets being copied (copies of the caller's, changed while copying).</summary>
        Public Property CopyOptSets As List(Of OptSet)
        ''' <summary>Untouched copies taken before each try, put back when a try fails.</summary>
        Public Property CopyOfCopyOptSets As List(Of OptSet)
        Public Property OptSelCodes As ObservableCollection(Of OptSel)
        Public Property SelCopyOptSetFindName As String
        Public Property SelCopyOptSetReplaceName As String
        Public Property UseAbbr As Boolean
        Public Property UseName As Boolean

        Public Sub New(_lspecFile As String, optSets As List(Of OptSet))
            InitializeComponent()
            lspecFile = _lspecFile
            CopyOptSets = CloneOptSets(optSets)
            OptSelCodes = GarbeRenXml.GetOptSels(lspecFile, True)
            cbFind.ItemsSource = OptSelCodes
            cbReplace.ItemsSource = OptSelCodes
        End Sub

        Private Shared Function CloneOptSets(optSets As IEnumerable(Of OptSet)) As List(Of OptSet)
            Dim mapper As New OptSetMapper()
            Return optSets.Select(Function(os) mapper.MapToDomain(mapper.MapToDto(os))).ToList()
        End Function

        ''' <summary>
        ''' The new code of a set built from the option abbreviations in the code boxes.
        ''' </summary>
        Public Function GetOptSetCode(optSet As OptSet) As String
            Return CopyOptSetDialogViewModel.GenerateNewOptSetCode(optSet, tbFind3.Text, tbReplace3.Text)
        End Function

        Private Sub Options_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim findSel = TryCast(cbFind.SelectedItem, OptSel)
            Dim replaceSel = TryCast(cbReplace.SelectedItem, OptSel)
            If findSel IsNot Nothing Then
                tbFind1.Text = findSel.Name
                tbFind3.Text = findSel.Abbr
            End If
            If replaceSel IsNot Nothing Then
                tbReplace1.Text = replaceSel.Name
                tbReplace3.Text = replaceSel.Abbr
            End If
        End Sub

        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            tbError.Text = ""
            Dim findSel = TryCast(cbFind.SelectedItem, OptSel)
            Dim replaceSel = TryCast(cbReplace.SelectedItem, OptSel)
            Dim optionChosen = findSel IsNot Nothing OrElse replaceSel IsNot Nothing

            Dim msg As String = Nothing
            If optionChosen Then msg = CopyOptSetDialogViewModel.ValidateFindReplaceSelection(findSel, replaceSel)
            If msg Is Nothing Then msg = CopyOptSetDialogViewModel.ValidateFindReplaceTextboxes(tbFind1.Text, tbReplace1.Text, tbFind2.Text, tbReplace2.Text, tbFind3.Text, tbReplace3.Text)
            If msg IsNot Nothing Then
                tbError.Text = msg
                Return
            End If

            UseName = optionChosen AndAlso CopyOptSetDialogViewModel.ValidateNameTextboxesAgainstCombo(tbFind1.Text, tbReplace1.Text, findSel, replaceSel)
            UseAbbr = optionChosen AndAlso CopyOptSetDialogViewModel.ValidateAbbrTextboxesAgainstCombo(tbFind3.Text, tbReplace3.Text, findSel, replaceSel)
            SelCopyOptSetFindName = If(findSel?.Name, "")
            SelCopyOptSetReplaceName = If(replaceSel?.Name, "")

            If CopyOptSetDialogViewModel.AnyOptSetNameBecomesEmpty(CopyOptSets, tbFind1.Text, tbReplace1.Text) = True Then
                tbError.Text = "Option set name can not be empty"
                Return
            End If
            Dim check = CopyOptSetDialogViewModel.ValidateAbbrOrCodeReplacement(CopyOptSets, UseAbbr, tbFind3.Text, tbReplace3.Text, lspecFile)
            If check.Item1 OrElse check.Item2 OrElse check.Item3 Then
                tbError.Text = If(check.Item2, "Option set code can not be empty or already exists", "Option set code already exists")
                Return
            End If

            CopyOfCopyOptSets = CloneOptSets(CopyOptSets)
            ' A counter turns 0 once its list has an entry (see HandleResultMessages).
            Dim existCounter As Integer = 1
            Dim failedRuleCounter As Integer = 1
            Dim existList As String = ""
            Dim failedRuleList As String = ""
            For Each ost As OptSet In CopyOptSets
                Dim newCode = CopyOptSetDialogViewModel.GetNewOptionSetCode(Me, ost)
                Dim newName = CopyOptSetDialogViewModel.GetNewOptionSetName(Me, ost)
                Dim newDescription = CopyOptSetDialogViewModel.GetNewOptionSetDescription(Me, ost)
                Dim failedRule = optionChosen AndAlso CopyOptSetDialogViewModel.UpdateOptSelsAndCheckRules(Me, ost)
                If CopyOptSetDialogViewModel.CheckIfOptSetExists(Me, newCode) Then
                    existCounter = 0
                    existList = CopyOptSetDialogViewModel.UpdateOptionSetsString(Me, existList, ost, newCode, 0)
                ElseIf failedRule Then
                    failedRuleCounter = 0
                    failedRuleList = CopyOptSetDialogViewModel.UpdateOptionSetsString(Me, failedRuleList, ost, newCode, 0)
                Else
                    ost.Code = newCode
                    ost.Name = newName
                    ost.Description = newDescription
                    GarbeRenXml.AddOptSet(lspecFile, ost)
                End If
            Next
            CopyOptSetDialogViewModel.HandleResultMessages(Me, existCounter, failedRuleCounter, existList, failedRuleList)
        End Sub
    End Class
End Namespace
