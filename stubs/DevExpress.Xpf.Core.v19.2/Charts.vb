' Stand-in for the DevExpress WPF chart control (DevExpress.Xpf.Charts): chart, diagrams, axes, series, series models,
' labels, legend and palette as src/ uses them. Plain behaviour: properties hold what is set, nothing is drawn.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace DevExpress.Xpf.Charts

    Public Enum ElementSelectionMode
        None
        [Single]
    End Enum

    Public Enum SeriesSelectionMode
        Series
    End Enum

    Public Enum HorizontalPosition
        LeftOutside
    End Enum

    Public Enum ScaleType
        Numerical
    End Enum

    Public Enum DateTimeGridAlignment
        Minute
    End Enum

    Public Enum Bar2DLabelPosition
        Outside
    End Enum

    <ContentProperty("Diagram")>
    Public Class ChartControl
        Inherits Control

        ''' <summary>
        ''' Setting it here makes no points. The library builds series points from it through each
        ''' series' ArgumentDataMember and ValueDataMember.
        ''' </summary>
        Public Property DataSource As Object
        Public Property Diagram As Diagram
        Public Property Legend As Legend
        Public ReadOnly Property Legends As New Collection(Of Legend)
        Public Property Palette As Palette
        ''' <summary>
        ''' This holds only what code sets. Nothing is drawn here, so no click selects an item, and
        ''' setting it does not add it to SelectedItems. In the library, the user's clicks on points
        ''' select them.
        ''' </summary>
        Public Property SelectedItem As Object
        Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)
        Public Property SelectionMode As ElementSelectionMode
        Public Property SeriesSelectionMode As SeriesSelectionMode

        ''' <summary>Nothing is drawn, so no point lies under any position.</summary>
        Public Function CalcHitInfo(point As Point) As ChartHitInfo
            Return New ChartHitInfo
        End Function

        ''' <summary>
        ''' Opens nothing here; the library shows a print preview window for the chart.
        ''' </summary>
        Public Sub ShowPrintPreview(owner As Window, documentName As String, title As String)
        End Sub
    End Class

    Public Class ChartHitInfo
        Public Property SeriesPoint As SeriesPoint
    End Class

    Public Class SeriesPoint
        Public Property Argument As String
    End Class

    Public Class Palette
    End Class

    Public Class PastelKitPalette
        Inherits Palette
    End Class

    Public Class Legend
        Inherits Control

        Public Property HorizontalPosition As HorizontalPosition
    End Class

    Public Class Diagram
        Inherits Control

        Public ReadOnly Property Series As New Collection(Of Series)
        ''' <summary>
        ''' No series is generated here, and Series holds only what is added to it. The library
        ''' builds one series from SeriesTemplate for each distinct value of this member in the
        ''' chart's DataSource.
        ''' </summary>
        Public Property SeriesDataMember As String
        Public Property SeriesTemplate As Series
    End Class

    Public Class SimpleDiagram2D
        Inherits Diagram
    End Class

    Public Class SimpleDiagram3D
        Inherits Diagram
    End Class

    Public Class XYDiagram2D
        Inherits Diagram

        Private ReadOnly _EjeX As New AxisX2D
        Private ReadOnly _EjeY As New AxisY2D

        Public Property AxisY As AxisY2D
        Public Property Rotated As Boolean

        ''' <summary>
        ''' Always the diagram's own axis, since this stub has no AxisX to set. The library returns
        ''' AxisX when one is set.
        ''' </summary>
        Public ReadOnly Property ActualAxisX As AxisX2D
            Get
                Return _EjeX
            End Get
        End Property

        ''' <summary>The axis set in AxisY, or the diagram's own one while none is set.</summary>
        Public ReadOnly Property ActualAxisY As AxisY2D
            Get
                Return If(AxisY, _EjeY)
            End Get
        End Property
    End Class

    Public Class XYDiagram3D
        Inherits Diagram

        Public Property RuntimeRotation As Boolean
        Public Property RuntimeZooming As Boolean
    End Class

    Public Class Axis2D
        Inherits Control

        Public ReadOnly Property ActualLabel As New AxisLabel
        Public Property DateTimeScaleOptions As DateTimeScaleOptions
    End Class

    Public Class AxisX2D
        Inherits Axis2D
    End Class

    Public Class AxisY2D
        Inherits Axis2D

        Public ReadOnly Property ConstantLinesInFront As New Collection(Of ConstantLine)
    End Class

    Public Class AxisLabel
        Public Property TextPattern As String
        Public Property Visible As Boolean
    End Class

    Public Class ConstantLine
        Inherits Control

        Public Property Brush As Brush
        Public Property Value As Object
    End Class

    Public Class DateTimeScaleOptions
    End Class

    Public Class ContinuousDateTimeScaleOptions
        Inherits DateTimeScaleOptions

        Public Property AutoGrid As Boolean
        Public Property GridAlignment As DateTimeGridAlignment
    End Class

    Public Class SeriesLabel
        Inherits Control

        Public Property TextPattern As String
    End Class

    Public Class PieTotalLabel
        Inherits Control

        Public Property TextPattern As String
    End Class

    Public Class LineStyle
        Public Property DashStyle As DashStyle
    End Class

    ' Series

    Public Class Series
        Inherits Control

        Public Property ArgumentDataMember As String
        Public Property ColorDataMember As String
        Public Property ColorEach As Boolean
        Public Property DisplayName As String
        Public Property Label As SeriesLabel
        Public Property LabelsVisibility As Boolean
        Public Property LegendTextPattern As String
        Public Property ToolTipEnabled As Boolean?
        Public Property ToolTipPointPattern As String
        Public Property ToolTipSeriesPattern As String
        Public Property ValueDataMember As String
        Public Property ValueScaleType As ScaleType
    End Class

    Public Class XYSeries2D
        Inherits Series

        Public Property CrosshairEnabled As Boolean?
        Public Property CrosshairLabelPattern As String
    End Class

    Public Class AreaSeries2D
        Inherits XYSeries2D
    End Class

    Public Class AreaStackedSeries2D
        Inherits AreaSeries2D
    End Class

    Public Class AreaFullStackedSeries2D
        Inherits AreaStackedSeries2D
    End Class

    Public Class AreaStepSeries2D
        Inherits AreaSeries2D
    End Class

    Public Class AreaStepStackedSeries2D
        Inherits AreaStackedSeries2D
    End Class

    Public Class AreaStepFullStackedSeries2D
        Inherits AreaFullStackedSeries2D
    End Class

    Public Class AreaSeries3D
        Inherits Series
    End Class

    Public Class AreaStackedSeries3D
        Inherits AreaSeries3D
    End Class

    Public Class AreaFullStackedSeries3D
        Inherits AreaStackedSeries3D
    End Class

    Public Class BarSeries2D
        Inherits XYSeries2D

        Public Property Model As Bar2DModel
    End Class

    Public Class BarSideBySideSeries2D
        Inherits BarSeries2D

        Public Shared ReadOnly LabelPositionProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("LabelPosition", GetType(Bar2DLabelPosition), GetType(BarSideBySideSeries2D))

        Public Shared Sub SetLabelPosition(label As SeriesLabel, position As Bar2DLabelPosition)
            label.SetValue(LabelPositionProperty, position)
        End Sub
    End Class

    Public Class BarStackedSeries2D
        Inherits BarSeries2D
    End Class

    Public Class BarFullStackedSeries2D
        Inherits BarSeries2D
    End Class

    Public Class BarSeries3D
        Inherits Series

        Public Property Model As Bar3DModel
    End Class

    Public Class BarSideBySideSeries3D
        Inherits BarSeries3D
    End Class

    Public Class BubbleSeries2D
        Inherits XYSeries2D

        Public Property WeightDataMember As String
    End Class

    Public Class BubbleSeries3D
        Inherits Series

        Public Property WeightDataMember As String
    End Class

    Public Class FinancialSeries2D
        Inherits XYSeries2D

        Public Property CloseValueDataMember As String
        Public Property HighValueDataMember As String
        Public Property LowValueDataMember As String
        Public Property OpenValueDataMember As String
    End Class

    Public Class CandleStickSeries2D
        Inherits FinancialSeries2D
    End Class

    Public Class StockSeries2D
        Inherits FinancialSeries2D
    End Class

    Public Class FunnelSeries2D
        Inherits Series
    End Class

    Public Class LineSeries2D
        Inherits XYSeries2D

        Public Property LineStyle As LineStyle
    End Class

    Public Class LineStepSeries2D
        Inherits LineSeries2D
    End Class

    Public Class PointSeries2D
        Inherits XYSeries2D

        Public Property MarkerModel As Marker2DModel
    End Class

    Public Class PieSeries2D
        Inherits Series

        Public Property HoleRadiusPercent As Double
        Public Property Model As Pie2DModel
        Public Property TotalLabel As PieTotalLabel
    End Class

    Public Class PieSeries3D
        Inherits Series

        Public Property Model As Pie3DModel
    End Class

    Public Class RadarAreaSeries2D
        Inherits Series
    End Class

    ' Series models: they only name a look.

    Public MustInherit Class Bar2DModel
    End Class

    Public Class BorderlessGradientBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class FlatBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class FlatGlassBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class GlassCylinderBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class GradientBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class OutsetBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class SimpleBar2DModel
        Inherits Bar2DModel
    End Class

    Public Class SteelColumnBar2DModel
        Inherits Bar2DModel
    End Class

    Public MustInherit Class Bar3DModel
    End Class

    Public Class BoxBar3DModel
        Inherits Bar3DModel
    End Class

    Public Class ConeBar3DModel
        Inherits Bar3DModel
    End Class

    Public Class CylinderBar3DModel
        Inherits Bar3DModel
    End Class

    Public Class HexagonBar3DModel
        Inherits Bar3DModel
    End Class

    Public Class PyramidBar3DModel
        Inherits Bar3DModel
    End Class

    Public MustInherit Class Marker2DModel
    End Class

    Public Class DiamondMarker2DModel
        Inherits Marker2DModel
    End Class

    Public Class CrossMarker2DModel
        Inherits Marker2DModel
    End Class

    Public Class PlusMarker2DModel
        Inherits Marker2DModel
    End Class

    Public Class SquareMarker2DModel
        Inherits Marker2DModel
    End Class

    Public Class TriangleMarker2DModel
        Inherits Marker2DModel
    End Class

    Public MustInherit Class Pie2DModel
    End Class

    Public Class SimplePie2DModel
        Inherits Pie2DModel
    End Class

    Public MustInherit Class Pie3DModel
    End Class

    Public Class CirclePie3DModel
        Inherits Pie3DModel
    End Class

    Public Class SemiRectanglePie3DModel
        Inherits Pie3DModel
    End Class

End Namespace
