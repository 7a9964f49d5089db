' Represents one token of a rule as bindable dependency properties: an option selection, an
' operator, a negation or a parenthesis, together with its display text.
Imports System.Windows

Namespace Models
Public Class RulePart
	Inherits DependencyObject

	''' <summary>
	''' Members start at 1, so the unset value 0, which the parameterless constructor leaves in
	''' PartType, matches none of them.
	''' </summary>
	Enum RulePartType
		OptSel = 1
		Oper = 2
		Neg = 3
		OpenParen = 4
		CloseParen = 5
	End Enum

	Public Shared DisplayTextProperty As DependencyProperty = _
		DependencyProperty.Register("DisplayText", _
		GetType(String), _
		GetType(RulePart))
	Public Shared OptSelProperty As DependencyProperty = _
		DependencyProperty.Register("OptSel", _
		GetType(OptSel), _
		GetType(RulePart))
	Public Shared PartTypeProperty As DependencyProperty = _
		DependencyProperty.Register("PartType", _
		GetType(RulePartType), _
		GetType(RulePart))
	Public Shared IsTmpProperty As DependencyProperty = _
		DependencyProperty.Register("IsTmp", _
		GetType(Boolean), _
		GetType(RulePart))

	Public Property DisplayText As String
		Get
			Return GetValue(DisplayTextProperty)
		End Get
		Set(ByVal value As String)
			SetValue(DisplayTextProperty, value)
		End Set
	End Property
	Public Property OptSel As OptSel
		Get
			Return GetValue(OptSelProperty)
		End Get
		Set(ByVal value As OptSel)
			SetValue(OptSelProperty, value)
		End Set
	End Property
	Public Property PartType As RulePartType
		Get
			Return GetValue(PartTypeProperty)
		End Get
		Set(ByVal value As RulePartType)
			SetValue(PartTypeProperty, value)
		End Set
	End Property
	Public Property IsTmp As Boolean
		Get
			Return GetValue(IsTmpProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsTmpProperty, value)
		End Set
	End Property

	Public Sub New()

	End Sub
	''' <summary>
	''' os defaults to Nothing, so a part built without one carries no OptSel. IsTmp starts False.
	''' </summary>
	Public Sub New(ByVal dt As String, ByVal rpt As RulePartType, Optional ByVal os As OptSel = Nothing)
		DisplayText = dt
		PartType = rpt
		OptSel = os
		IsTmp = False
	End Sub
End Class
End Namespace
