' Models a text option as an ordered list of text conditions tied to a drawing entity, and finds
' whether an equivalent option already exists in a list of distinct ones. Each TextOptCond holds a
' rule, prefix, text, suffix and replace flag, and may point back to its owning TextOpt.
' FindDuplicate compares condition lists position by position. On request, it also lets
' DwgTools.GroupInPlaceOptionLabels decide, from the two entities, whether matching options count
' as duplicates.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Models
    Partial Public Class TextOpt
        Inherits ObjectOptBase
        Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of TextOptCond)), GetType(TextOpt))

        Property Conditions As ObservableCollection(Of TextOptCond)
            Get
                Return GetValue(TextOpt.ConditionsProperty)
            End Get
            Set(value As ObservableCollection(Of TextOptCond))
                SetValue(TextOpt.ConditionsProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register("SelCond", GetType(TextOptCond), GetType(TextOpt))

        Property SelCond As TextOptCond
            Get
                Return GetValue(TextOpt.SelCondProperty)
            End Get
            Set(value As TextOptCond)
                SetValue(TextOpt.SelCondProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the first option in DistinctOpts whose conditions equal this option's in count
        ''' and order, or Nothing when none does. Order matters, so conditions [X, Y] do not match
        ''' [Y, X]. Two options with no conditions match each other, because the comparison loop
        ''' never runs.
        ''' </summary>
        Function FindDuplicate(DistinctOpts As List(Of TextOpt),
                               Optional CheckDistance As Boolean = False,
                               Optional ps As ProjectSettings = Nothing) As TextOpt
            LogService._logger.LogInformation($"{NameOf(FindDuplicate)}.{NameOf(FindDuplicate)} START")

            ' Supplies default project settings so GroupInPlaceOptionLabels does not receive
            ' Nothing when the caller omits ps.
            If IsNothing(ps) Then ps = New ProjectSettings

            For Each distinctOpt In DistinctOpts
                If distinctOpt.Conditions.Count = Conditions.Count Then
                    Dim match As Boolean = True
                    For index1 As Integer = 0 To distinctOpt.Conditions.Count - 1
                        Dim cond1 = distinctOpt.Conditions(index1)
                        Dim cond2 = Conditions(index1)
                        ' A pair differs when Rule differs ignoring case, or when Prefix, Text,
                        ' Suffix or ReplaceText differs exactly. For example, rules "Equals" and
                        ' "equals" match, but prefixes "A" and "a" do not.
                        If Not (cond1.Rule.ToLower = cond2.Rule.ToLower AndAlso
                        cond1.Prefix = cond2.Prefix AndAlso
                        cond1.Text = cond2.Text AndAlso
                        cond1.Suffix = cond2.Suffix) OrElse
                        Not cond1.ReplaceText = cond2.ReplaceText Then
                            match = False
                            Exit For
                        End If
                    Next
                    If match Then
                        ' With CheckDistance, a condition match is not enough: the entity check
                        ' must also return True, otherwise the search moves on to the next
                        ' candidate.
                        If Not CheckDistance OrElse DwgTools.GroupInPlaceOptionLabels(ps, Me.Ent, distinctOpt.Ent) Then
                            Return distinctOpt
                        End If
                    End If
                End If
            Next
            ' Reached only when no duplicate is found. A successful match returns before this END
            ' message is logged.
            LogService._logger.LogInformation($"{NameOf(FindDuplicate)}.{NameOf(FindDuplicate)} END")

            Return Nothing
        End Function
        Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(ElementModel), GetType(TextOpt))

        Property Element As ElementModel
            Get
                Return GetValue(TextOpt.ElementProperty)
            End Get
            Set(value As ElementModel)
                SetValue(TextOpt.ElementProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The entity defaults to Nothing. FindDuplicate passes it to the entity check only when
        ''' CheckDistance is set.
        ''' </summary>
        Public Sub New(Optional _ent As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing)
            Me.Ent = _ent
            Me.Conditions = New ObservableCollection(Of TextOptCond)
        End Sub
    End Class

    ''' <summary>
    ''' One condition of a text option. All four strings start empty, so FindDuplicate's comparisons
    ''' and the ToLower call on Rule do not meet Nothing by default. ReplaceText defaults to False.
    ''' </summary>
    Public Class TextOptCond
        Inherits DependencyObject

        ''' <summary>
        ''' Back reference to the owning option. The parameterless constructor leaves it Nothing.
        ''' </summary>
        Public Shared TextOptProperty As DependencyProperty = DependencyProperty.Register("TextOpt", GetType(TextOpt), GetType(TextOptCond))

        Property TextOpt As TextOpt
            Get
                Return GetValue(TextOptCond.TextOptProperty)
            End Get
            Set(value As TextOpt)
                SetValue(TextOptCond.TextOptProperty, value)
            End Set
        End Property
        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(TextOptCond))

        Property Rule As String
            Get
                Return GetValue(TextOptCond.RuleProperty)
            End Get
            Set(value As String)
                SetValue(TextOptCond.RuleProperty, value)
            End Set
        End Property
        Public Shared PrefixProperty As DependencyProperty = DependencyProperty.Register("Prefix", GetType(String), GetType(TextOptCond))

        Property Prefix As String
            Get
                Return GetValue(TextOptCond.PrefixProperty)
            End Get
            Set(value As String)
                SetValue(TextOptCond.PrefixProperty, value)
            End Set
        End Property
        Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(TextOptCond))

        Property Text As String
            Get
                Return GetValue(TextOptCond.TextProperty)
            End Get
            Set(value As String)
                SetValue(TextOptCond.TextProperty, value)
            End Set
        End Property
        Public Shared SuffixProperty As DependencyProperty = DependencyProperty.Register("Suffix", GetType(String), GetType(TextOptCond))

        Property Suffix As String
            Get
                Return GetValue(TextOptCond.SuffixProperty)
            End Get
            Set(value As String)
                SetValue(TextOptCond.SuffixProperty, value)
            End Set
        End Property
        Public Shared ReplaceTextProperty As DependencyProperty = DependencyProperty.Register("ReplaceText", GetType(Boolean), GetType(TextOptCond))

        Property ReplaceText As Boolean
            Get
                Return GetValue(TextOptCond.ReplaceTextProperty)
            End Get
            Set(value As Boolean)
                SetValue(TextOptCond.ReplaceTextProperty, value)
            End Set
        End Property

        Sub New()
            Me.Rule = ""
            Me.Prefix = ""
            Me.Text = ""
            Me.Suffix = ""
        End Sub
        Public Sub New(opt As TextOpt, Optional r As String = "")
            Me.TextOpt = opt
            Me.Rule = r
            Me.Prefix = ""
            Me.Text = ""
            Me.Suffix = ""
        End Sub
    End Class

End Namespace
