' Paints the bdr background from an attached Integer property that packs alpha, red, green and
' blue into one number. The integer is unpacked through the System.Drawing ARGB layout, and its
' channels are copied into a WPF colour.
Imports System.Windows
Imports System.Windows.Media

Public Class m6GridColor

    Public Shared ReadOnly ColorProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("Color", GetType(Integer), GetType(m6GridColor),
      New FrameworkPropertyMetadata(AddressOf ColorChangedCallback))

    Public Shared Sub SetColor(ByVal element As DependencyObject, ByVal value As Integer)
        element.SetValue(ColorProperty, value)
    End Sub

    Public Shared Function GetColor(ByVal element As DependencyObject) As Integer
        Return element.GetValue(ColorProperty)
    End Function

    Private Shared Sub ColorChangedCallback(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As m6GridColor = CType(sender, m6GridColor)
        ' The top byte is alpha. For example, &HFF0000FF gives A=255, R=0, G=0, B=255, which is
        ' opaque blue.
        Dim data As System.Drawing.Color = System.Drawing.Color.FromArgb(CType(e.NewValue, Integer))
        c.bdr.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(data.A, data.R, data.G, data.B))
    End Sub

End Class
