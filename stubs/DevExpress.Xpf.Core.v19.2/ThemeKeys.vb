' Stand-in for the DevExpress WPF grid theme keys (DevExpress.Xpf.Grid and DevExpress.Xpf.Grid.Themes): the resource keys that src/*.xaml looks up; no theme supplies resources for them here.
Imports System.Windows

Namespace DevExpress.Xpf.Grid

    Public NotInheritable Class GridColumnHeaderTheme
        Public Shared ReadOnly Property BackgroundKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "Background")
        Public Shared ReadOnly Property BorderBrushKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "BorderBrush")
        Public Shared ReadOnly Property BorderThicknessKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "BorderThickness")
        Public Shared ReadOnly Property ForegroundKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "Foreground")
        Public Shared ReadOnly Property MouseOverBackgroundKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "MouseOverBackground")
        Public Shared ReadOnly Property MouseOverBorderBrushKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "MouseOverBorderBrush")
        Public Shared ReadOnly Property PaddingKey As New ComponentResourceKey(GetType(GridColumnHeaderTheme), "Padding")
    End Class

End Namespace

Namespace DevExpress.Xpf.Grid.Themes

    Public NotInheritable Class GridColorKeys
        Public Shared ReadOnly Property CardViewCardGridBorderColorKey As New ComponentResourceKey(GetType(GridColorKeys), "CardViewCardGridBorderColor")
        Public Shared ReadOnly Property HighlightedCellBackgroundBrushKey As New ComponentResourceKey(GetType(GridColorKeys), "HighlightedCellBackgroundBrush")
    End Class

    ' {GridOthersResourceKey ResourceKey=...}: a key that equals any other key of the same name.
    Public Class GridOthersResourceKey
        Inherits ResourceKey

        Public Property ResourceKey As String

        Public Overrides ReadOnly Property Assembly As Reflection.Assembly
            Get
                Return GetType(GridOthersResourceKey).Assembly
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, GridOthersResourceKey)
            Return other IsNot Nothing AndAlso other.ResourceKey = ResourceKey
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(ResourceKey, "").GetHashCode()
        End Function
    End Class

End Namespace
