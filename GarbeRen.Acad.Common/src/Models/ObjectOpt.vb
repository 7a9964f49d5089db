' Holds one object option: a rule, an else-if rule with its layer, an anchor-release flag and an
' element, all stored as WPF dependency properties on top of the entity fields inherited from
' ObjectOptBase. FindDuplicate walks a list of other options and returns the first one whose
' settings match this one. It can also require DwgTools.GroupInPlaceOptionLabels to accept the
' pair of entities. The constructor fills the string and layer settings so that those comparisons
' have values to read.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Imports GarbeRen.Acad.Common.DwgTools
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Models
Public Class ObjectOpt
    Inherits ObjectOptBase

    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property
    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(ObjectOpt))
    Public Property ElseIfRule As String
        Get
            Return GetValue(ElseIfRuleProperty)
        End Get
        Set(value As String)
            SetValue(ElseIfRuleProperty, value)
        End Set
    End Property
    Public Shared ElseIfRuleProperty As DependencyProperty = DependencyProperty.Register("ElseIfRule", GetType(String), GetType(ObjectOpt))
    Public Property ElseIfLayer As LayerModel
        Get
            Return GetValue(ElseIfLayerProperty)
        End Get
        Set(value As LayerModel)
            SetValue(ElseIfLayerProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ElseIfLayerProperty As DependencyProperty = DependencyProperty.Register("ElseIfLayer", GetType(LayerModel), GetType(ObjectOpt))
    Public Property ReleaseAnchor As Boolean
        Get
            Return GetValue(ReleaseAnchorProperty)
        End Get
        Set(value As Boolean)
            SetValue(ReleaseAnchorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ReleaseAnchorProperty As DependencyProperty = DependencyProperty.Register("ReleaseAnchor", GetType(Boolean), GetType(ObjectOpt))

    ''' <summary>
    ''' Matching ignores case on Rule, ElseIfRule and ElseIfLayer.Name and is exact on
    ''' ReleaseAnchor, so a Rule of "Area&gt;5" matches "AREA&gt;5". The first match in list order
    ''' wins, and an empty list gives Nothing. ToLower is called on each value of both options, so
    ''' every candidate needs non-Nothing strings and a non-Nothing ElseIfLayer.
    ''' </summary>
    Public Function FindDuplicate(DistinctOpts As List(Of ObjectOpt), Optional CheckDistance As Boolean = False, Optional ps As ProjectSettings = Nothing) As ObjectOpt
        LogService._logger.LogInformation($"{GetType(ObjectOpt).Name}.{NameOf(FindDuplicate)} START")

        ' A default ProjectSettings is built when none is passed, because GroupInPlaceOptionLabels
        ' needs one.
        If ps Is Nothing Then ps = New ProjectSettings

        For Each opt As ObjectOpt In DistinctOpts
            If opt.Rule.ToLower = Rule.ToLower AndAlso
               opt.ElseIfRule.ToLower = ElseIfRule.ToLower AndAlso
               opt.ElseIfLayer.Name.ToLower = ElseIfLayer.Name.ToLower AndAlso
               opt.ReleaseAnchor = ReleaseAnchor Then
                If CheckDistance Then
                    ' When this check returns False, the loop moves on to the next candidate
                    ' rather than stopping.
                    If DwgTools.GroupInPlaceOptionLabels(ps, Ent, opt.Ent) Then
                        Return opt
                    End If
                Else
                    Return opt
                End If
            End If
        Next

        LogService._logger.LogInformation($"{GetType(ObjectOpt).Name}.{NameOf(FindDuplicate)} END")

        Return Nothing
    End Function

    Public Property Element As ElementModel
        Get
            Return GetValue(ElementProperty)
        End Get
        Set(value As ElementModel)
            SetValue(ElementProperty, value)
        End Set
    End Property
    Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(ElementModel), GetType(ObjectOpt))

    Public Sub New()
        Me.Rule = ""
        Me.ElseIfRule = ""
        Me.ElseIfLayer = New LayerModel
    End Sub
End Class
End Namespace
