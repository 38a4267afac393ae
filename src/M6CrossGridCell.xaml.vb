' A WPF grid cell whose entire content comes from one attached string property. When that property
' changes, the callback parses the string into a DataItem once and sizes the cell from shared
' Rutinas values. It then fills five text blocks and one image, and applies optional colors to two
' borders, two text foregrounds and three ellipses. Last, it sets the tooltip and Tag and
' collapses each grid row and column whose content ended up hidden. RestoreRow and RestoreColumn
' keep each definition's first size in its Tag, so a reused cell can grow back after an earlier
' value collapsed part of it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class m6CrossGridCell
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' In order to attach property to DependencyProperty one should follow specific style:
    ''' 1) register dependency property with "Property" postfix at the end of its name
    ''' 2) create Set and Get helper methods for attaching property to the dependent objects
    ''' 3) Set property changed callback with RegisterAttached to do actual work with UI element
    ''' </summary>
    Public Shared ReadOnly DataItemProperty As DependencyProperty = DependencyProperty.RegisterAttached("DataItem",
            GetType(String), GetType(m6CrossGridCell), New FrameworkPropertyMetadata(AddressOf DataItemChangedCallback))
    ''' <summary>
    ''' Helper setter
    ''' </summary>
    Public Shared Sub SetDataItem(element As DependencyObject, value As String)
        ' The change callback casts the target with CType, so setting this on anything other than
        ' an m6CrossGridCell raises InvalidCastException there.
        element.SetValue(DataItemProperty, value)
    End Sub

    ''' <summary>
    ''' Helper getter
    ''' </summary>
    Public Shared Function GetDataItem(element As DependencyObject) As String
        Return CStr(element.GetValue(DataItemProperty))
    End Function

    ''' <summary>
    ''' Change callback called when our property is actually attached to dependent object
    ''' </summary>
    Private Shared Sub DataItemChangedCallback(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' let's convert our raw data once for all ItemsControl elements
        Dim Me1 As m6CrossGridCell = CType(sender, m6CrossGridCell)
        ' The raw string is parsed once per change, and every step below reads only from pInfo.
        Dim pInfo As DataItem = New DataItem(CStr(e.NewValue))
        ' Size comes from shared values rather than content, so every cell gets the same width and
        ' height.
        Me1.Width = Rutinas.CrossGridElementWidth
        Me1.Height = Rutinas.CrossGridElementHeight
        With Me1.tbA1
            .Text = pInfo.A1Text
            ' Empty or Nothing text collapses the block, and that visibility later decides whether
            ' its grid row and column shrink to zero.
            .Visibility = IIf(String.IsNullOrEmpty(pInfo.A1Text), Visibility.Collapsed, Visibility.Visible)
        End With
        With Me1.tbA2
            .Text = pInfo.A2Text
            .Visibility = IIf(String.IsNullOrEmpty(pInfo.A2Text), Visibility.Collapsed, Visibility.Visible)
        End With
        With Me1.tbB1
            .Text = pInfo.B1Text
            .Visibility = IIf(String.IsNullOrEmpty(pInfo.B1Text), Visibility.Collapsed, Visibility.Visible)
        End With
        With Me1.tbB2
            .Text = pInfo.B2Text
            .Visibility = IIf(String.IsNullOrEmpty(pInfo.B2Text), Visibility.Collapsed, Visibility.Visible)
        End With
        With Me1.tbB3
            .Text = pInfo.B3Text
            .Visibility = IIf(String.IsNullOrEmpty(pInfo.B3Text), Visibility.Collapsed, Visibility.Visible)
        End With

        With Me1.imgA1
            If String.IsNullOrEmpty(pInfo.A1Image) Then
                .Source = Nothing
                .Visibility = Visibility.Collapsed
            Else
                Try
                    If pInfo.A1Image.StartsWith("http://") Or pInfo.A1Image.StartsWith("https://") Then
                        Dim imagencli As New Image
                        Dim bi As BitmapImage = New BitmapImage()
                        ' BitmapImage.UriSource must be in a BeginInit/EndInit block.
                        bi.BeginInit()
                        bi.UriSource = New Uri(pInfo.A1Image, UriKind.Absolute)
                        bi.EndInit()
                        .Source = bi

                        .Visibility = Visibility.Visible
                    ElseIf pInfo.A1Image = "Alert" Then
                        ' The literal Alert leaves Source untouched, so the image shows whatever
                        ' source it already has from markup or an earlier value.
                        .Visibility = Visibility.Visible
                    Else
                        ' Any other non-empty string is treated as encoded image bytes; a
                        ' conversion failure lands in the Catch.
                        .Source = Rutinas.byteArrayToImage(Rutinas.stringToByteArray(pInfo.A1Image))
                        .Visibility = Visibility.Visible
                    End If
                Catch ex As Exception
                    ' Any exception from the three branches ends with no source and a collapsed
                    ' image, which can then let row A1 collapse as well.
                    .Source = Nothing
                    .Visibility = Visibility.Collapsed
                End Try
            End If
        End With

        With Me1
            ' An empty color leaves the current brush as it is, so on a reused cell an earlier
            ' color stays. A numeric string goes through CInt to Rutinas.ColorFromARGB, while
            ' anything else such as #FF0000 or Red is parsed by BrushConverter.
            If Not String.IsNullOrEmpty(pInfo.A1ColorFondo) Then
                If IsNumeric(pInfo.A1ColorFondo) Then
                    .bdrA1.Background = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.A1ColorFondo)))
                Else
                    .bdrA1.Background = CType(New BrushConverter().ConvertFromString(pInfo.A1ColorFondo), Brush)
                End If

            End If
            If Not String.IsNullOrEmpty(pInfo.A1ColorLetra) Then
                If IsNumeric(pInfo.A1ColorLetra) Then
                    .tbA1.Foreground = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.A1ColorLetra)))
                Else
                    .tbA1.Foreground = CType(New BrushConverter().ConvertFromString(pInfo.A1ColorLetra), Brush)
                End If
            End If

            If Not String.IsNullOrEmpty(pInfo.A2ColorFondo) Then
                If IsNumeric(pInfo.A2ColorFondo) Then
                    .bdrA2.Background = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.A2ColorFondo)))
                Else
                    .bdrA2.Background = CType(New BrushConverter().ConvertFromString(pInfo.A2ColorFondo), Brush)
                End If
            End If
            If Not String.IsNullOrEmpty(pInfo.A2ColorLetra) Then
                If IsNumeric(pInfo.A2ColorLetra) Then
                    .tbA2.Foreground = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.A2ColorLetra)))
                Else
                    .tbA2.Foreground = CType(New BrushConverter().ConvertFromString(pInfo.A2ColorLetra), Brush)
                End If
            End If
            ' puntos
            If Not String.IsNullOrEmpty(pInfo.B1Color) Then
                ' The three ellipse fills follow the same empty, numeric or named rule as the
                ' borders and text colors above.
                If IsNumeric(pInfo.B1Color) Then
                    .ellB1.Fill = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.B1Color)))
                Else
                    .ellB1.Fill = CType(New BrushConverter().ConvertFromString(pInfo.B1Color), Brush)
                End If
            End If
            If Not String.IsNullOrEmpty(pInfo.B2Color) Then
                If IsNumeric(pInfo.B2Color) Then
                    .ellB2.Fill = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.B2Color)))
                Else
                    .ellB2.Fill = CType(New BrushConverter().ConvertFromString(pInfo.B2Color), Brush)
                End If
            End If
            If Not String.IsNullOrEmpty(pInfo.B3Color) Then
                If IsNumeric(pInfo.B3Color) Then
                    .ellB3.Fill = New SolidColorBrush(Rutinas.ColorFromARGB(CInt(pInfo.B3Color)))
                Else
                    .ellB3.Fill = CType(New BrushConverter().ConvertFromString(pInfo.B3Color), Brush)
                End If

            End If
        End With
        ' An empty tooltip clears any tooltip left from a previous value instead of showing an
        ' empty popup.
        If String.IsNullOrEmpty(pInfo.ToolTip) Then
            Me1.ToolTip = Nothing
        Else
            Me1.ToolTip = pInfo.ToolTip
        End If
        ' Tag is overwritten on every change with the Vars part of the parsed string.
        Me1.Tag = pInfo.Vars
        With Me1
            ' Row A1 holds both the label and the image, so it collapses only when both are
            ' hidden. Each row and column first gets back its first size, then is set to zero if hidden.
            RestoreRow(.grA.RowDefinitions.Item(0))
            RestoreRow(.grA.RowDefinitions.Item(1))
            RestoreRow(.grB.RowDefinitions.Item(0))
            RestoreRow(.grB.RowDefinitions.Item(1))
            RestoreRow(.grB.RowDefinitions.Item(2))
            RestoreColumn(.gr.ColumnDefinitions.Item(0))
            RestoreColumn(.gr.ColumnDefinitions.Item(1))
            ' And evaluates both sides; row A1 is zeroed only when both the label and the image
            ' are hidden.
            If .tbA1.Visibility <> Visibility.Visible And .imgA1.Visibility <> Visibility.Visible Then
                .grA.RowDefinitions.Item(0).Height = New GridLength(0)
            End If
            If .tbA2.Visibility <> Visibility.Visible Then
                .grA.RowDefinitions.Item(1).Height = New GridLength(0)
            End If
            If .tbB1.Visibility <> Visibility.Visible Then
                .grB.RowDefinitions.Item(0).Height = New GridLength(0)
            End If
            If .tbB2.Visibility <> Visibility.Visible Then
                .grB.RowDefinitions.Item(1).Height = New GridLength(0)
            End If
            If .tbB3.Visibility <> Visibility.Visible Then
                .grB.RowDefinitions.Item(2).Height = New GridLength(0)
            End If
            ' Column 0 holds the A rows and column 1 the B rows. For example, if only B2 has text,
            ' grB rows 0 and 2 and column 0 all become zero, leaving just the B2 row visible.
            If .tbA1.Visibility <> Visibility.Visible And .tbA2.Visibility <> Visibility.Visible And .imgA1.Visibility <> Visibility.Visible Then
                .gr.ColumnDefinitions.Item(0).Width = New GridLength(0)
            End If
            If .tbB1.Visibility <> Visibility.Visible And .tbB2.Visibility <> Visibility.Visible And .tbB3.Visibility <> Visibility.Visible Then
                .gr.ColumnDefinitions.Item(1).Width = New GridLength(0)
            End If
        End With
        ' The cell is shown on every change, even when all content is hidden, so an empty value
        ' still takes up the fixed cell size.
        Me1.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' On the first call the declared Height is cached in Tag, and later calls copy it back. This
    ''' has to run before the zeroing above, or a collapsed 0 would be cached as the row's size. For
    ''' example, an Auto row zeroed for one value returns to Auto on the next.
    ''' </summary>
    Private Shared Sub RestoreRow(row As RowDefinition)
        If row.Tag Is Nothing Then row.Tag = row.Height
        row.Height = CType(row.Tag, GridLength)
    End Sub

    ''' <summary>
    ''' Same caching as RestoreRow, for column widths; the definition's Tag is used only as this
    ''' cache.
    ''' </summary>
    Private Shared Sub RestoreColumn(col As ColumnDefinition)
        If col.Tag Is Nothing Then col.Tag = col.Width
        col.Width = CType(col.Tag, GridLength)
    End Sub
End Class
