' Keeps option and package selections consistent after a change. For options, the changed option's
' siblings are cleared in a single-select group, and defaults are filled into required groups.
' Group and option rules are then solved against the current selections, repeating until no
' selected option is disabled, and defaults are filled again. Packages get only the exclusivity
' and default steps. LoadUserOptSels sets selections from codes read from a user file.
Imports GarbeRen.Common.Models

Imports System.Windows.Controls
Imports System.Collections.ObjectModel

Public Module EvalSelections

	Public Sub EvalOptions(sender As Object, OptGroups As ObservableCollection(Of OptGroup), Mirror As Boolean)

		If sender IsNot Nothing Then
			Dim OS As OptSel = Nothing
			' The sender may be a checkbox bound to an option or the option itself; any other
			' sender skips exclusivity but still re-evaluates.
			If TypeOf (sender) Is CheckBox Then
				Dim CB As CheckBox = DirectCast(sender, CheckBox)
				OS = DirectCast(CB.DataContext, OptSel)
			ElseIf TypeOf (sender) Is OptSel Then
				OS = DirectCast(sender, OptSel)
			End If
			If OS IsNot Nothing Then EvalMultiSel(OS)
		End If
		' Defaults are filled before rules are solved so they count as selections, and again
		' afterwards because solving may clear a required group's only selection.
		EvalDefaultSels(OptGroups)
		EvalOptSels(OptGroups, Mirror)
		EvalDefaultSels(OptGroups)

	End Sub

	Public Sub EvalOptionPackages(sender As Object, OptPackageGroups As ObservableCollection(Of OptPackageGroup))

		If sender IsNot Nothing Then
			Dim Checkbox As CheckBox = DirectCast(sender, CheckBox)
			Dim OP As OptPackage = DirectCast(Checkbox.Tag, OptPackage)
			EvalMultiSelOptPackage(OP)
		End If
		EvalDefaultOptPackages(OptPackageGroups)

	End Sub

	Public Sub EvalMultiSel(ByRef os As OptSel)

		' Acts only when a single-select group gains a selection; clearing an option leaves its
		' siblings alone.
		If Not os.OptGroup.MultiSel Then
			If os.IsSelected Then
				For Each tmpOS As OptSel In os.OptGroup.OptSels
					If tmpOS IsNot os Then
						tmpOS.IsSelected = False
					End If
				Next
			End If
		End If

	End Sub

	Public Sub EvalMultiSelOptPackage(ByRef op As OptPackage)

		If Not op.OptPackageGroup.MultiSel Then
			' An indeterminate (Nothing) state counts as selected and also clears the other
			' packages.
			If op.IsChecked OrElse op.IsChecked Is Nothing Then
				For Each tmpOP As OptPackage In op.OptPackageGroup.OptPackages
					If tmpOP IsNot op Then
						tmpOP.IsChecked = False
					End If
				Next
			End If
		End If

	End Sub

	Public Sub EvalDefaultSels(ByRef OptGroups As ObservableCollection(Of OptGroup))

		' Only enabled groups that require a selection are considered; a group with no default, or
		' with any option selected, is left as is.
		Dim OGs As List(Of OptGroup) = OptGroups.Where(Function(og) og.RequireSel AndAlso og.IsEnabled).ToList()

		For Each OG As OptGroup In OGs

			If OG.DefaultSel Is Nothing Then Continue For

			Dim selOpts As List(Of OptSel) = OG.OptSels.Where(Function(os) os.IsSelected).ToList
			If selOpts.Count < 1 Then
				OG.DefaultSel.IsSelected = True
			End If

		Next

	End Sub

	Public Sub EvalDefaultOptPackages(ByRef OptPackageGroups As ObservableCollection(Of OptPackageGroup))

		Dim OPGs As List(Of OptPackageGroup) = OptPackageGroups.Where(Function(opg) opg.RequireSel AndAlso opg.IsEnabled).ToList()

		For Each OPG As OptPackageGroup In OPGs

			If OPG.DefaultPackage Is Nothing Then Continue For

			Dim selOPs As List(Of OptPackage) = OPG.OptPackages.Where(Function(op) op.IsChecked).ToList
			If selOPs.Count < 1 Then
				OPG.DefaultPackage.IsChecked = True
			End If

		Next

	End Sub

	Public Sub EvalOptSels(ByRef OptGroups As ObservableCollection(Of OptGroup), Mirror As Boolean)

		If OptGroups Is Nothing Then Return

		' Nothing in this loop selects an option, and each restart follows clearing one, so the
		' loop ends.
		Dim allValid As Boolean = False
		Do Until allValid

			Dim SelOpts As New List(Of OptSel)
			For Each og As OptGroup In OptGroups
				For Each os As OptSel In og.GetSelOpts(False)
					SelOpts.Add(os)
				Next
				If Mirror Then
					' Pseudo-selections coded MIRROR (when Mirror is set) and ALWAYS join the real
					' selections passed to the rule solver.
					SelOpts.Add(New OptSel("MIRROR", "", False))
				End If
				SelOpts.Add(New OptSel("ALWAYS", "", False))
			Next

			' ogs
			For Each tmpOG As OptGroup In OptGroups
				If String.IsNullOrEmpty(tmpOG.Rule) Then
					tmpOG.IsEnabled = True
				Else
					If OptionRule.SolveRule(SelOpts, tmpOG.Rule) Then
						tmpOG.IsEnabled = True
					Else
						tmpOG.IsEnabled = False
						' option groups disabled so disable the options within.
						For Each tmpOS As OptSel In tmpOG.OptSels
							tmpOS.IsEnabled = False
							If tmpOS.IsSelected Then
								tmpOS.IsSelected = False
								' Restarting rebuilds the stale selection list, so any group or
								' option whose rule depended on the cleared option is rechecked
								' without it.
								Continue Do
							End If
						Next
					End If
				End If
			Next

			' os
			Dim enabledOGs As IEnumerable(Of OptGroup) = OptGroups.Where(Function(tmpOG) tmpOG.IsEnabled)
			' Options in disabled groups were already disabled above.
			For Each enabledOG As OptGroup In enabledOGs
				For Each tmpOS As OptSel In enabledOG.OptSels
					If String.IsNullOrEmpty(tmpOS.Rule) Then
						tmpOS.IsEnabled = True
					Else
						If OptionRule.SolveRule(SelOpts, tmpOS.Rule) Then
							tmpOS.IsEnabled = True
						Else
							tmpOS.IsEnabled = False
							If tmpOs.IsSelected Then
								tmpOs.IsSelected = False
								Continue Do
							End If
						End If
					End If		' rule not empty
				Next			' os
			Next			' ogs

			allValid = True

		Loop			' until allValid

	End Sub

	Public Sub LoadUserOptSels(lspecfile As String, ByRef OptGroups As ObservableCollection(Of OptGroup))

		Dim UserSelOpts As List(Of OptSel) = GarbeRenXml.GetUserOptSels(lspecfile)
		' An empty user list leaves selections unchanged; otherwise an option is selected exactly
		' when its code appears in the list.
		If UserSelOpts.Count > 0 Then
			For Each OG As OptGroup In OptGroups
				For Each OS As OptSel In OG.OptSels
					Dim tmpOS As OptSel = OS
					Dim userOptSel = From tmpSelOpt In UserSelOpts
									 Where tmpSelOpt.Code = tmpOs.Code
					If userOptSel.Count > 0 Then
						tmpOs.IsSelected = True
					Else
						tmpOs.IsSelected = False
					End If
				Next
			Next
		End If

	End Sub

End Module
