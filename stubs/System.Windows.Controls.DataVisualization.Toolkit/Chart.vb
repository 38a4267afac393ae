' Stand-in for the WPF Toolkit charting (System.Windows.Controls.DataVisualization.Toolkit): plain controls that hold their series and settings; they draw nothing.
Imports System.Collections.ObjectModel

Namespace System.Windows.Controls.DataVisualization.Charting
    Public Class Chart
        Inherits System.Windows.Controls.Control

        Public Property Title As Object
        Public ReadOnly Property Series As New Collection(Of DataPointSeries)
    End Class

    ''' <summary>A series of data points taken from ItemsSource; the stand-in holds its settings and draws no point.</summary>
    Public MustInherit Class DataPointSeries
        Inherits System.Windows.Controls.Control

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

        Public Property GlobalSeriesIndex As Integer?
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
