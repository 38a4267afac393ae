' Stand-in for the DevExpress WPF gauges (DevExpress.Xpf.Gauges): circular, linear and state-indicator gauges with their
' scales, ranges, level bars and needles as src/ uses them. Plain behaviour: properties hold what is set, nothing is drawn.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace DevExpress.Xpf.Gauges

    Public Enum IndicatorState
        Off
        Normal
        Warning
        Alert
    End Enum

    Public Enum LinearScaleLayoutMode
        BottomToTop
        LeftToRight
    End Enum

    Public Enum LinearScaleLabelOrientation
        BottomToTop
        LeftToRight
    End Enum

    Public Enum RangeValueType
        Native
        Relative
    End Enum

    Public Enum AnimationMode
        SetValueToCurrent
    End Enum

    ''' <summary>A range limit: a value in the scale's units (Native) or a percentage of the scale (Relative).</summary>
    Public Structure RangeValue
        Public Sub New(value As Double, type As RangeValueType)
            Me.Value = value
            Me.RangeValueType = type
        End Sub

        Public ReadOnly Property Value As Double
        Public ReadOnly Property RangeValueType As RangeValueType
    End Structure

    <ContentProperty("Scales")>
    Public Class CircularGaugeControl
        Inherits Control

        Public ReadOnly Property Scales As New Collection(Of ArcScale)
    End Class

    <ContentProperty("Scales")>
    Public Class LinearGaugeControl
        Inherits Control

        Public ReadOnly Property Scales As New Collection(Of LinearScale)
    End Class

    Public Class StateIndicatorControl
        Inherits Control

        ''' <summary>
        ''' A plain property here, so it cannot be bound or animated as the library's dependency
        ''' property can.
        ''' </summary>
        Public Property StateIndex As Integer
    End Class

    Public Class ArcScale
        Inherits DependencyObject

        Public Property StartValue As Double
        Public Property EndValue As Double
        Public ReadOnly Property Needles As New Collection(Of ArcScaleNeedle)
        Public ReadOnly Property Ranges As New Collection(Of ArcScaleRange)
    End Class

    Public Class LinearScale
        Inherits DependencyObject

        Public Property StartValue As Double
        Public Property EndValue As Double
        Public ReadOnly Property LabelOptions As New LinearScaleLabelOptions
        Public Property LayoutMode As LinearScaleLayoutMode
        Public ReadOnly Property LevelBars As New Collection(Of LinearScaleLevelBar)
        Public ReadOnly Property Ranges As New Collection(Of LinearScaleRange)
        Public ReadOnly Property RangeBars As New Collection(Of LinearRangeBarComponent)
    End Class

    Public Class LinearScaleLabelOptions
        Public Property Multiplier As Double
        Public Property Orientation As LinearScaleLabelOrientation
    End Class

    Public Class ArcScaleNeedle
        Inherits DependencyObject

        ''' <summary>
        ''' A plain property here, unlike the library's dependency property, so a XAML binding
        ''' cannot target a needle's value.
        ''' </summary>
        Public Property Value As Double
    End Class

    Public Class LinearScaleLevelBar
        Inherits DependencyObject

        ''' <summary>
        ''' A plain property here as well, so a binding cannot target it as it can in the library.
        ''' </summary>
        Public Property Value As Double
    End Class

    Public Class ArcScaleRange
        Inherits DependencyObject

        Public Property StartValue As RangeValue
        Public Property EndValue As RangeValue
    End Class

    Public Class LinearScaleRange
        Inherits DependencyObject

        Public Property StartValue As RangeValue
        Public Property EndValue As RangeValue
    End Class

    Public Class LinearRangeBarComponent
        Inherits Control

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(Double), GetType(LinearRangeBarComponent))
        Public Shared ReadOnly StartThicknessProperty As DependencyProperty =
            DependencyProperty.Register("StartThickness", GetType(Double), GetType(LinearRangeBarComponent))
        Public Shared ReadOnly EndThicknessProperty As DependencyProperty =
            DependencyProperty.Register("EndThickness", GetType(Double), GetType(LinearRangeBarComponent))

        Public Property AnimationMode As AnimationMode
        Public Property BrushOpacity As Double
        Public Property NeedResetValue As Boolean
        Public Property Offset As Double

        Public Property Value As Double
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property StartThickness As Double
            Get
                Return GetValue(StartThicknessProperty)
            End Get
            Set(value As Double)
                SetValue(StartThicknessProperty, value)
            End Set
        End Property

        Public Property EndThickness As Double
            Get
                Return GetValue(EndThicknessProperty)
            End Get
            Set(value As Double)
                SetValue(EndThicknessProperty, value)
            End Set
        End Property
    End Class

End Namespace
