Imports System.Globalization
Imports System.Windows.Input
Imports DevExpress.Data
Imports DevExpress.Xpf.Grid

''' <summary>
''' The handlers that m6Grid2.xaml names: hover and focus frame, keys, the header's sort and
''' filter marks, the up/down button's right click and the copy of a cell.
''' </summary>
Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

    Private _Ratón As Boolean = False
    Private _Foco As Boolean = False

    ''' <summary>
    ''' The toolbar frame (bdr) shows while the pointer is over the control or the grid has the
    ''' focus.
    ''' </summary>
    Private Sub Resaltar()
        bdr.BorderThickness = New Thickness(If(_Ratón Or _Foco, 1, 0))
    End Sub

    Private Sub m6_MouseEnter(sender As Object, e As MouseEventArgs)
        _Ratón = True
        Resaltar()
    End Sub

    Private Sub m6_MouseLeave(sender As Object, e As MouseEventArgs)
        _Ratón = False
        Resaltar()
    End Sub

    Private Sub view_GotFocus(sender As Object, e As RoutedEventArgs)
        _Foco = True
        Resaltar()
    End Sub

    Private Sub view_LostFocus(sender As Object, e As RoutedEventArgs)
        _Foco = False
        Resaltar()
    End Sub

    Private Sub m6_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Escape in the open search box only closes it, so the host does not take it as the
        ' form's Escape.
        If e.Key = Key.Escape And spSearch.Visibility = Visibility.Visible Then
            e.Handled = True
            btSearch_Click(btSearch, Nothing)
        End If
    End Sub

    Private Sub view_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' A new context (Táctil sets it) changes the row and header sizes, so the columns are
        ' fitted again.
        BestFit()
    End Sub

    ''' <summary>
    ''' The header's sort mark. Each press goes from no order to ascending, to descending and
    ''' back to no order.
    ''' </summary>
    Private Sub btnSort_Click(sender As Object, e As RoutedEventArgs)
        Dim Col As GridColumn = ColumnaHeader(sender)
        If IsNothing(Col) Then Exit Sub
        Select Case Col.SortOrder
            Case ColumnSortOrder.None
                Col.SortOrder = ColumnSortOrder.Ascending
            Case ColumnSortOrder.Ascending
                Col.SortOrder = ColumnSortOrder.Descending
            Case Else
                Col.SortOrder = ColumnSortOrder.None
        End Select
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The header's filter mark filters the column on the focused row's value, added to the
    ''' filter already set (Filtrar). The text is written as FiltroSQL reads it back: a null value
    ''' gives IsNullOrEmpty, numbers go bare and any other value goes quoted.
    ''' </summary>
    Private Sub rctFilter_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim Col As GridColumn = ColumnaHeader(sender)
        If IsNothing(Col) Or view.FocusedRowHandle < 0 Then Exit Sub
        Dim sCampo As String = "[RowData.Row." & Col.Name & "]"
        Dim oValor As Object = dtg.GetCellValue(view.FocusedRowHandle, Col.Name)
        e.Handled = True
        If IsNothing(oValor) OrElse IsDBNull(oValor) Then
            Filtrar("IsNullOrEmpty(" & sCampo & ")")
        ElseIf TypeOf oValor Is Byte Or TypeOf oValor Is Short Or TypeOf oValor Is Integer Or TypeOf oValor Is Long Or TypeOf oValor Is Decimal Or TypeOf oValor Is Double Or TypeOf oValor Is Single Then
            Filtrar(sCampo & " = " & CType(oValor, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture))
        Else
            Filtrar(sCampo & " = '" & oValor.ToString.Replace("'", "''") & "'")
        End If
    End Sub

    ''' <summary>
    ''' The right button folds everything back: all groups, or without groups every master row,
    ''' so the next left click expands again.
    ''' </summary>
    Private Sub btnUpDown_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If dtg.GroupCount > 0 Then
            dtg.CollapseAllGroups()
        Else
            For i As Integer = 0 To dtg.VisibleRowCount - 1
                dtg.CollapseMasterRow(dtg.GetRowHandleByVisibleIndex(i))
            Next
        End If
        _GroupsExpanded = False
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Ctrl+C copies the focused cell, as the menu's cell copy does, instead of whole rows.
    ''' </summary>
    Private Sub dtg_CopyingToClipboard(sender As Object, e As CopyingToClipboardEventArgs)
        If IsNothing(dtg.GetFocusedValue) Then Exit Sub
        e.Handled = True
        cmOpciones_CopiaCelda_Click(sender, Nothing)
    End Sub

    ''' <summary>
    ''' The column of a header element: the first element up the visual tree whose DataContext is
    ''' the column.
    ''' </summary>
    Private Shared Function ColumnaHeader(o As Object) As GridColumn
        Dim d As DependencyObject = TryCast(o, DependencyObject)
        Do Until IsNothing(d)
            If TypeOf d Is FrameworkElement AndAlso TypeOf CType(d, FrameworkElement).DataContext Is GridColumn Then
                Return CType(d, FrameworkElement).DataContext
            End If
            d = VisualTreeHelper.GetParent(d)
        Loop
        Return Nothing
    End Function

End Class
