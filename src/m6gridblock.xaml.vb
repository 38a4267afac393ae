' Keeps a grid cell's text and colours in step with an attached string property whose value can
' carry colour codes after its text. A value containing "·" splits into the text plus one or two
' colour descriptors. A descriptor is a bare colour, applied to the foreground; "F:colour", also
' foreground; or "B:colour", for the background. A value without "·" is shown as is, and its
' foreground comes from the sixth "·" field of the control's Tag. The separate "Params" property
' copies that same sixth field into ForeColor.
Imports System.Windows
Imports System.Windows.Media

Public Class m6GridBlock

    Public Shared ReadOnly BlockProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Block", GetType(String), GetType(m6GridBlock),
      New FrameworkPropertyMetadata(AddressOf BlockChangedCallback))

    Public Shared Sub SetBlock(ByVal element As DependencyObject, ByVal value As String)
        element.SetValue(BlockProperty, value)
    End Sub

    Public Shared Function GetBlock(ByVal element As DependencyObject) As String
        Return element.GetValue(BlockProperty)
    End Function

    Private Shared Sub BlockChangedCallback(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As m6GridBlock = sender
        Dim data As String = e.NewValue
        ' A null value clears the text and leaves every colour as it was.
        If IsNothing(data) Then
            c.tb.Text = data
            Exit Sub
        End If
        If data.Contains("·") Then
            Dim desc As String = data.Split("·")(1)
            If desc.Contains(":") Then
                ' In the second field, "B:" also forces a white foreground so the text stays
                ' readable. A descriptor with ":" but neither prefix changes nothing.
                If desc.StartsWith("B:") Then
                    c.bd.Background = New SolidColorBrush(ColorFrom(desc.Substring(2)))
                    c.tb.Foreground = New SolidColorBrush(ColorFrom("White"))
                End If
                If desc.StartsWith("F:") Then c.tb.Foreground = New SolidColorBrush(ColorFrom(desc.Substring(2)))
            Else
                c.tb.Foreground = New SolidColorBrush(ColorFrom(desc))
            End If
            ' The third field is applied last, so it overrides the second. For example,
            ' "Total·B:Red·F:Black" gives a red background and black text, not white. A "B:" here
            ' does not force white.
            If data.Split("·").Length = 3 Then
                desc = data.Split("·")(2)
                If desc.Contains(":") Then
                    If desc.StartsWith("B:") Then c.bd.Background = New SolidColorBrush(ColorFrom(desc.Substring(2)))
                    If desc.StartsWith("F:") Then c.tb.Foreground = New SolidColorBrush(ColorFrom(desc.Substring(2)))
                Else

                    c.tb.Foreground = New SolidColorBrush(ColorFrom(desc))
                End If
            End If

            c.tb.Text = data.Split("·")(0)
            Exit Sub
        End If
        ' Index 5 needs the Tag to hold at least six "·"-separated fields.
        If Not String.IsNullOrEmpty(CStr(c.Tag).Split("·")(5)) Then
            c.tb.Foreground = New SolidColorBrush(ColorFrom(CStr(c.Tag).Split("·")(5)))
        End If
        c.tb.Text = data
    End Sub

    Public Shared ReadOnly AParamsProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("Params", GetType(String), GetType(m6GridBlock),
      New FrameworkPropertyMetadata(AddressOf AParamsChangedCallback))

    Private Shared Sub AParamsChangedCallback(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As m6GridBlock = sender
        Dim data As String = e.NewValue
        ' Reads the sixth "·" field into ForeColor. The value needs at least six fields.
        c.ForeColor = ColorFrom(data.Split("·")(5))
    End Sub

    Public Property ForeColor As Color

End Class
