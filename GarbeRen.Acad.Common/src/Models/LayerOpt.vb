' Holds one layer option as dependency properties that WPF can bind to: the LayerTableRecord it
' applies to, a Rule string, an ElseIfRule string and an ElseIfLayer LayerModel. The constructor
' starts both rule strings empty and gives ElseIfLayer a blank LayerModel.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class LayerOpt
        Inherits DependencyObject

#Region "Dependency Properites"
        Public Shared LayerTableRecordProperty As DependencyProperty = DependencyProperty.Register("LayerTableRecord", GetType(LayerTableRecord), GetType(LayerOpt))
        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(LayerOpt))
        Public Shared ElseIfRuleProperty As DependencyProperty = DependencyProperty.Register("ElseIfRule", GetType(String), GetType(LayerOpt))
        ''' <summary>
        ''' ReadOnly applies only to this field, not to the property, so ElseIfLayer can still be
        ''' set through its wrapper or SetValue.
        ''' </summary>
        Public Shared ReadOnly ElseIfLayerProperty As DependencyProperty = DependencyProperty.Register("ElseIfLayer", GetType(LayerModel), GetType(LayerOpt))
#End Region

#Region "Public Properties"
        Public Property LayerTableRecord As LayerTableRecord
            Get
                Return GetValue(LayerTableRecordProperty)
            End Get
            Set(ByVal value As LayerTableRecord)
                SetValue(LayerTableRecordProperty, value)
            End Set
        End Property
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property
        Public Property ElseIfRule As String
            Get
                Return GetValue(ElseIfRuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ElseIfRuleProperty, value)
            End Set
        End Property
        Public Property ElseIfLayer As LayerModel
            Get
                Return GetValue(ElseIfLayerProperty)
            End Get
            Set(ByVal value As LayerModel)
                SetValue(ElseIfLayerProperty, value)
            End Set
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
            Rule = ""
            ElseIfRule = ""
            ' The new LayerModel's own constructor sets its strings to empty, so bindings such as
            ' ElseIfLayer.Name start empty instead of failing on Nothing; LayerTableRecord is not
            ' set here and stays Nothing.
            ElseIfLayer = New LayerModel
        End Sub

#End Region

    End Class
End Namespace
