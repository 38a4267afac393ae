' Colours the text of the control's txt element from an integer code held in an attached property.
' Each change runs LinkChangedCallback, which maps the codes -1 to 4 to a colour and paints txt
' with a new solid brush.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class m6GridLink
    Inherits UserControl

#Region "s'ha de definir un integer a la propietat Link"

    ''' <summary>
    ''' This property should only be set on an m6GridLink, because the callback casts its sender to
    ''' that type.
    ''' </summary>
    Public Shared ReadOnly LinkProperty As DependencyProperty = DependencyProperty.RegisterAttached("Link", GetType(Integer), GetType(m6GridLink), New FrameworkPropertyMetadata(AddressOf LinkChangedCallback))
    Public Shared Sub SetLink(element As DependencyObject, value As Integer)
        element.SetValue(LinkProperty, value)
    End Sub
    Public Shared Function GetLink(element As DependencyObject) As Integer
        Return CType(element.GetValue(LinkProperty), Integer)
    End Function

#End Region

    Private Shared Sub LinkChangedCallback(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim obj As m6GridLink = CType(sender, m6GridLink)
        Dim Color As Media.Color
        ' For example, code 2 gives green, and -1 gives transparent, which hides the text but
        ' keeps its space.
        Select Case CType(e.NewValue, Integer)
            Case -1
                Color = Media.Colors.Transparent
            Case 0
                Color = Media.Colors.Black
            Case 1 'Danger
                Color = Media.Colors.Red
            Case 2 'Factura
                Color = Media.Colors.Green
            Case 3 'Nomina
                Color = Media.Colors.LightGray
            Case 4
                Color = Media.Colors.Blue
            ' Leaving here skips the brush assignment, so an unknown code such as 7 keeps the
            ' previous colour.
            Case Else
                Exit Sub
        End Select
        obj.txt.Foreground = New SolidColorBrush(Color)
    End Sub


End Class
