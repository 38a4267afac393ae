' Stand-in for the DevExpress WPF tree map (DevExpress.Xpf.TreeMap): the tree map control, its flat data adapter, group
' definitions and gradient colorizer as src/ uses them. Plain behaviour: properties hold what is set, nothing is drawn.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace DevExpress.Xpf.TreeMap

    Public Enum SelectionMode
        None
        [Single]
    End Enum

    Public Class TreeMapControl
        Inherits Control

        Public Property Colorizer As TreeMapGroupGradientColorizer
        Public Property DataAdapter As TreeMapFlatDataAdapter
        Public Property SelectionMode As SelectionMode
        Public Property ToolTipEnabled As Boolean
        Public Property ToolTipGroupPattern As String
        Public Property ToolTipPattern As String

        Public Event SelectionChanged As EventHandler(Of TreeMapSelectionChangedEventArgs)
    End Class

    Public Class TreeMapSelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Selection As IList
    End Class

    Public Class TreeMapFlatDataAdapter
        Public Property DataSource As Object
        Public ReadOnly Property Groups As New Collection(Of TreeMapGroupDefinition)
        Public Property LabelDataMember As String
        Public Property ValueDataMember As String
    End Class

    Public Class TreeMapGroupDefinition
        Public Property GroupDataMember As String
    End Class

    Public Class TreeMapGroupGradientColorizer
        Public Property GradientColor As Color
        Public Property Max As Double
        Public Property Min As Double
        Public Property Palette As DevExpress.Xpf.Charts.Palette
    End Class

End Namespace
