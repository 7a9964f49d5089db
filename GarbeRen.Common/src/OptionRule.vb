' Decides whether a rule holds for the selected options. It rewrites each selected code to 1=1 and
' every other non-keyword word to 0=1, then evaluates the resulting expression with Evaluator; an
' evaluation error yields False.
Imports GarbeRen.Common.Models

Public Module OptionRule
	Public Function SolveRule(ByVal OptSels As List(Of OptSel), ByVal OptRule As String) As Boolean
		' An empty rule always passes. Tokens only match when separated by spaces: with codes {A},
		' the rule "A and B" becomes " 1=1 and 0=1 ".
		If String.IsNullOrEmpty(OptRule) Then OptRule = "1=1"

		OptRule = " " & OptRule.ToLower & " "
		OptRule = Replace(OptRule, " ! ", " not ")
		OptRule = Replace(OptRule, " always ", " 1=1 ")
		For Each os As OptSel In OptSels
			OptRule = Replace(OptRule, " " & os.Code.ToLower & " ", " 1=1 ")
		Next
		For Each optItem As String In OptRule.Split(CChar(" "))
			If optItem <> "" AndAlso optItem <> "not" AndAlso optItem <> "(" AndAlso optItem <> ")" AndAlso optItem <> "and" AndAlso optItem <> "or" AndAlso optItem <> "1=1" Then
				OptRule = Replace(OptRule, " " & optItem & " ", " 0=1 ")
			End If
		Next
		Dim eval = New Evaluator()
		Dim Ret As Boolean
		Try
			Ret = eval.Eval(OptRule)
		Catch
			Ret = False
		End Try
		Return Ret
	End Function
End Module
