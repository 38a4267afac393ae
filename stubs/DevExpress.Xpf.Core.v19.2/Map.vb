' Stand-in for the DevExpress WPF map control (DevExpress.Xpf.Map): map, vector layer, shapefile adapter, map items and
' their attributes, choropleth colorizer and legend as src/ uses them. Plain behaviour: properties hold what is set,
' no file is read and nothing is drawn.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace DevExpress.Xpf.Map

    Public Enum ElementSelectionMode
        None
        [Single]
    End Enum

    Public Enum VisibilityMode
        Hidden
        Visible
    End Enum

    <ContentProperty("Layers")>
    Public Class MapControl
        Inherits Control

        Public Property EnableScrolling As Boolean
        Public Property EnableZooming As Boolean
        Public ReadOnly Property Layers As New Collection(Of VectorLayer)
        Public ReadOnly Property Legends As New Collection(Of ColorListLegend)
        Public Property SelectionMode As ElementSelectionMode
        Public Property ToolTipEnabled As Boolean

        Public Event SelectionChanged As EventHandler(Of MapSelectionChangedEventArgs)

        ''' <summary>
        ''' This does nothing, unlike the DevExpress map, which zooms and pans so that all items of
        ''' its layers fit the view.
        ''' </summary>
        Public Sub ZoomToFitLayerItems()
        End Sub
    End Class

    Public Class VectorLayer
        Inherits FrameworkElement

        Public Property Colorizer As ChoroplethColorizer
        Public Property Data As ShapefileDataAdapter
        Public Property EnableSelection As Boolean
        Public Property ShapeTitleOptions As ShapeTitleOptions
        Public Property ToolTipPattern As String
    End Class

    Public Class ShapefileDataAdapter
        Inherits DependencyObject

        Public ReadOnly Property DisplayItems As New Collection(Of MapItem)
        ''' <summary>
        ''' Setting FileUri loads nothing here, so DisplayItems holds only what code adds; the
        ''' DevExpress adapter reads its shapes from that file.
        ''' </summary>
        Public Property FileUri As Uri
    End Class

    Public Class ShapeTitleOptions
        Inherits DependencyObject

        Public Property Pattern As String
        Public Property VisibilityMode As VisibilityMode
    End Class

    Public Class MapSelectionChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Selection As New List(Of MapItem)
    End Class

    Public Class MapItem
        Public ReadOnly Property Attributes As New MapItemAttributeCollection
    End Class

    Public Class MapItemAttributeCollection
        Inherits Collection(Of MapItemAttribute)

        ''' <summary>The attribute of that name, or Nothing when the item has none.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As MapItemAttribute
            Get
                Return Me.FirstOrDefault(Function(a) a.Name = name)
            End Get
        End Property
    End Class

    Public Class MapItemAttribute
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ChoroplethColorizer
        Public Property RangeStops As DoubleCollection
        Public Property ValueProvider As ShapeAttributeValueProvider
    End Class

    Public Class ShapeAttributeValueProvider
        Public Property AttributeName As String
    End Class

    Public Class ColorListLegend
        Inherits Control

        Public Property Layer As VectorLayer
    End Class

End Namespace
