Imports System.Windows
Imports Autodesk.Aec.Project

Namespace Models
    ''' <summary>
    ''' Holds the settings for one group and level as plain Doubles rather than UnitViewModels.
    ''' </summary>
    Public Class DictDataAutoDimBlock
        Inherits DependencyObject
        ''' <summary>
        ''' SelLevel is an AutoCAD Architecture project level, not a DimLevelModel.
        ''' </summary>
        Public Shared SelLevelProperty As DependencyProperty = DependencyProperty.Register("SelLevel", GetType(ProjectLevel), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' Each Register call runs once, when this type's shared fields are first initialized, and
        ''' ties the name to this owner type; registering one name twice for the same owner throws,
        ''' so every name here must stay distinct.
        ''' </summary>
        Public Shared SelGroupProperty As DependencyProperty = DependencyProperty.Register("SelGroup", GetType(String), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' No metadata is given here either, so an unset layer reads back as Nothing rather than a
        ''' default LayerModel.
        ''' </summary>
        Public Shared SelLayerProperty As DependencyProperty = DependencyProperty.Register("SelLayer", GetType(LayerModel), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' None of these registrations passes a validation or coercion callback, so the property
        ''' system accepts any value of the registered type unchanged.
        ''' </summary>
        Public Shared SelStyleProperty As DependencyProperty = DependencyProperty.Register("SelStyle", GetType(DimStyleModel), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' With no default metadata, every offset and spacing reads 0.0 until it is set.
        ''' </summary>
        Public Shared FrontOffsetProperty As DependencyProperty = DependencyProperty.Register("FrontOffset", GetType(Double), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' Like FrontOffset, the back offset has no callback, so a negative or NaN Double is stored
        ''' exactly as given.
        ''' </summary>
        Public Shared BackOffsetProperty As DependencyProperty = DependencyProperty.Register("BackOffset", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Shared LeftOffsetProperty As DependencyProperty = DependencyProperty.Register("LeftOffset", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Shared RightOffsetProperty As DependencyProperty = DependencyProperty.Register("RightOffset", GetType(Double), GetType(DictDataAutoDimBlock))

        ''' <summary>
        ''' The four spacing properties follow the same pattern as the offsets: plain Doubles with a
        ''' 0.0 default and no range check.
        ''' </summary>
        Public Shared FrontSpacingProperty As DependencyProperty = DependencyProperty.Register("FrontSpacing", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Shared BackSpacingProperty As DependencyProperty = DependencyProperty.Register("BackSpacing", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Shared LeftSpacingProperty As DependencyProperty = DependencyProperty.Register("LeftSpacing", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Shared RightSpacingProperty As DependencyProperty = DependencyProperty.Register("RightSpacing", GetType(Double), GetType(DictDataAutoDimBlock))

        Public Property SelLevel As ProjectLevel
            Get
                ' GetValue returns Object, and the Return converts it to ProjectLevel; an unset
                ' level converts to Nothing without error.
                Return GetValue(SelLevelProperty)
            End Get
            Set(ByVal value As ProjectLevel)
                ' Setting through SetValue lets bound targets see the new level, which a plain
                ' field would not do.
                SetValue(SelLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SelGroup stores the group as plain text, not as a GroupAutoDimension.
        ''' </summary>
        Public Property SelGroup As String
            Get
                ' An unset group reads back as Nothing, not as empty text, so callers comparing
                ' names must allow for that.
                Return GetValue(SelGroupProperty)
            End Get
            Set(ByVal value As String)
                SetValue(SelGroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The chosen layer and style start as Nothing because this class has no constructor that
        ''' sets them.
        ''' </summary>
        Public Property SelLayer As LayerModel
            Get
                ' Returns the LayerModel instance last set on this object, or Nothing.
                Return GetValue(SelLayerProperty)
            End Get
            Set(ByVal value As LayerModel)
                SetValue(SelLayerProperty, value)
            End Set
        End Property

        Public Property SelStyle As DimStyleModel
            Get
                Return GetValue(SelStyleProperty)
            End Get
            Set(ByVal value As DimStyleModel)
                SetValue(SelStyleProperty, value)
            End Set
        End Property

        Public Property FrontOffset As Double
            Get
                ' GetValue hands back the Double boxed as Object, and the Return unboxes it;
                ' because the unset value is a boxed 0.0, this never meets Nothing.
                Return GetValue(FrontOffsetProperty)
            End Get
            Set(ByVal value As Double)
                ' SetValue boxes the Double; for example, setting -2.5 stores -2.5 and reads back
                ' as -2.5, since nothing clamps it.
                SetValue(FrontOffsetProperty, value)
            End Set
        End Property

        Public Property BackOffset As Double
            Get
                Return GetValue(BackOffsetProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(BackOffsetProperty, value)
            End Set
        End Property

        Public Property LeftOffset As Double
            Get
                ' Reads the left offset the same way as FrontOffset, unboxing the stored Double.
                Return GetValue(LeftOffsetProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(LeftOffsetProperty, value)
            End Set
        End Property

        Public Property RightOffset As Double
            Get
                Return GetValue(RightOffsetProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(RightOffsetProperty, value)
            End Set
        End Property

        Public Property FrontSpacing As Double
            Get
                ' Spacing reads unbox exactly as the offset reads do, giving 0.0 when unset.
                Return GetValue(FrontSpacingProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(FrontSpacingProperty, value)
            End Set
        End Property

        Public Property BackSpacing As Double
            Get
                Return GetValue(BackSpacingProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(BackSpacingProperty, value)
            End Set
        End Property

        Public Property LeftSpacing As Double
            Get
                Return GetValue(LeftSpacingProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(LeftSpacingProperty, value)
            End Set
        End Property

        Public Property RightSpacing As Double
            Get
                Return GetValue(RightSpacingProperty)
            End Get
            Set(ByVal value As Double)
                ' As with every setter here, the value belongs to this instance only; other
                ' DictDataAutoDimBlock objects keep their own values.
                SetValue(RightSpacingProperty, value)
            End Set
        End Property


    End Class
End Namespace
