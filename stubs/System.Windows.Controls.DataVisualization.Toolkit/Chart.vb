' Stand-in for the WPF Toolkit charting (System.Windows.Controls.DataVisualization.Toolkit): plain controls that hold their series and settings; they draw nothing.
Imports System.Collections.ObjectModel

Namespace System.Windows.Controls.DataVisualization.Charting
    Public Class Chart
        Inherits System.Windows.Controls.Control

        Public Property Title As Object
        Public ReadOnly Property Series As Collection(Of DataPointSeries)

        Public Sub New()
            _Series = New ChartSeries(Me)
        End Sub

        ''' <summary>The chart's series list; it tells each series which chart holds it.</summary>
        Private NotInheritable Class ChartSeries
            Inherits Collection(Of DataPointSeries)
            Private ReadOnly _Chart As Chart
            Public Sub New(chart As Chart)
                _Chart = chart
            End Sub
            Protected Overrides Sub InsertItem(index As Integer, item As DataPointSeries)
                MyBase.InsertItem(index, item)
                item.SeriesHost = _Chart
            End Sub
            Protected Overrides Sub SetItem(index As Integer, item As DataPointSeries)
                Me(index).SeriesHost = Nothing
                MyBase.SetItem(index, item)
                item.SeriesHost = _Chart
            End Sub
            Protected Overrides Sub RemoveItem(index As Integer)
                Me(index).SeriesHost = Nothing
                MyBase.RemoveItem(index)
            End Sub
            Protected Overrides Sub ClearItems()
                For Each s As DataPointSeries In Me
                    s.SeriesHost = Nothing
                Next
                MyBase.ClearItems()
            End Sub
        End Class
    End Class

    ''' <summary>A series of data points taken from ItemsSource; the stand-in holds its settings and draws no point.</summary>
    Public MustInherit Class DataPointSeries
        Inherits System.Windows.Controls.Control

        Friend Property SeriesHost As Chart

        Public Property Title As Object
        Public Property ItemsSource As System.Collections.IEnumerable
        Public Property DependentValuePath As String
        Public Property IndependentValuePath As String
        Public Property DataPointStyle As Style
        Public Property IsSelectionEnabled As Boolean
        Public Property SelectedItem As Object
        ''' <summary>The legend entries of the series; the stand-in shows no legend, so none are made.</summary>
        Public ReadOnly Property LegendItems As New ObservableCollection(Of Object)

        ''' <summary>Raised when the user picks a data point; the stand-in draws none, so it is never raised.</summary>
        Public Event SelectionChanged As SelectionChangedEventHandler
    End Class

    Public MustInherit Class DataPointSingleSeriesWithAxes
        Inherits DataPointSeries

        ''' <summary>The position of the series in its chart's Series; Nothing while no chart holds it.</summary>
        Public ReadOnly Property GlobalSeriesIndex As Integer?
            Get
                If SeriesHost Is Nothing Then Return Nothing
                Return SeriesHost.Series.IndexOf(Me)
            End Get
        End Property
    End Class

    Public Class BarSeries
        Inherits DataPointSingleSeriesWithAxes
    End Class

    Public Class ColumnSeries
        Inherits DataPointSingleSeriesWithAxes
    End Class

    Public Class LineSeries
        Inherits DataPointSingleSeriesWithAxes
    End Class

    Public Class PieSeries
        Inherits DataPointSeries
    End Class
End Namespace
