' Code-behind for a WPF window built around a pivot grid `pg`, with a chart `pgc` fed from the
' grid, a side column `col` for the field list, and a list panel `gl` that swaps places with
' `panCR`. Buttons store their on/off mode in their `Tipo` string. Handlers export the grid to
' Excel, toggle the chart and the field column, and raise `Print` with the chart mode. Check boxes
' and `tbFormat` change grand totals and cell formats. Friend methods let outside code add,
' toggle, remove and select entries in `gl.Nodos`.
Imports DevExpress.Export
Imports DevExpress.Office
Imports DevExpress.Utils
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Xpf.PivotGrid
Imports System.Windows

Public Class frmOLA
    Event Print(sTipo As String)
    ''' <summary>
    ''' Both grand totals are turned on at load. The check box handlers only act once `IsLoaded` is
    ''' true, so Checked or Unchecked events raised while the window is still loading do not change
    ''' the grid.
    ''' </summary>
    Private Sub frmOLA_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        With pg
            .ShowColumnGrandTotals = True
            .ShowRowGrandTotals = True
        End With
    End Sub
    ''' <summary>
    ''' An open dialog is used with `CheckFileExists` off, so a new file name can be typed. A name
    ''' ending in ".xlsx" (any case) gets XLSX export; every other name, ".xls" included, gets XLS
    ''' export.
    ''' </summary>
    Private Sub btnExcel_Button1_Click(sender As Object) Handles btnExcel.Button1_Click
        Dim o As New System.Windows.Forms.OpenFileDialog()
        o.AddExtension = True
        o.CheckFileExists = False
        o.CheckPathExists = True
        o.DefaultExt = "xls"
        o.Filter = "xls|*.xls|xlsx|*.xlsx"
        o.FilterIndex = 1
        o.Multiselect = False
        If o.ShowDialog() = Forms.DialogResult.OK Then
            If o.FileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
                Dim xlsx As New DevExpress.Xpf.PivotGrid.PivotGridXlsxExportOptions()
                xlsx.ExportType = DevExpress.Export.ExportType.WYSIWYG
                xlsx.ShowGridLines = False
                xlsx.LayoutMode = DevExpress.Export.LayoutMode.Standard
                pg.ExportToXlsx(o.FileName, xlsx)
            Else
                Dim xls As New PivotGridXlsExportOptions()
                xls.ExportType = DevExpress.Export.ExportType.WYSIWYG
                xls.ShowGridLines = False
                xls.LayoutMode = DevExpress.Export.LayoutMode.Standard
                pg.ExportToXls(o.FileName, xls)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only the exact value "Vars" widens the field column to 0.3 star and sets "VarsOn". Any other
    ''' value sets "Vars" again and shrinks the column to zero width.
    ''' </summary>
    Private Sub btnFields_Button1_Click(sender As Object) Handles btnFields.Button1_Click
        If btnFields.Tipo = "Vars" Then
            btnFields.Tipo = "VarsOn"
            col.Width = New Windows.GridLength(0.3, System.Windows.GridUnitType.Star)
        Else
            btnFields.Tipo = "Vars"
            col.Width = New Windows.GridLength(0, System.Windows.GridUnitType.Star)
        End If
    End Sub
    ''' <summary>
    ''' "Cube" means the chart is showing, so this click hides it and clears its data source. A
    ''' selection that still matches the whole-grid rectangle set when the chart was shown is
    ''' cleared, and a selection made by the user is kept.
    ''' </summary>
    Private Sub btnGraph_Click(sender As Object) Handles btnGraph.Button1_Click
        If btnGraph.Tipo = "Cube" Then
            Dim r As System.Drawing.Rectangle = pg.Selection
            If Not r.IsEmpty Then
                If pg.Selection = New System.Drawing.Rectangle(0, 0, pg.ColumnCount - 1, pg.RowCount - 1) Then
                    pg.Selection = New System.Drawing.Rectangle()
                End If
            End If
            pgc.DataSource = Nothing
            pgc.Visibility = Visibility.Collapsed
            btnGraph.Tipo = "Chart"
        Else
            ' With nothing selected, the whole grid is selected so the chart has data. For
            ' example, 5 columns and 3 rows give Rectangle(0, 0, 4, 2).
            Dim r As System.Drawing.Rectangle = pg.Selection
            If r.IsEmpty Then
                pg.Selection = New System.Drawing.Rectangle(0, 0, pg.ColumnCount - 1, pg.RowCount - 1)
            End If
            btnGraph.Tipo = "Cube"
            pgc.Visibility = Visibility.Visible
            pgc.DataSource = pg.ChartDataSource
        End If
    End Sub
    Private Sub btnLista_Click(sender As Object) Handles btnLista.Button1_Click
        panCR.Visibility = Visibility.Hidden
        gl.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' The handler receives the current chart mode string and decides what to print.
    ''' </summary>
    Private Sub btnPrint_Button1_Click(sender As Object) Handles btnPrint.Button1_Click
        RaiseEvent Print(btnGraph.Tipo)
    End Sub
    Private Sub chkSumC_Checked(sender As Object, e As RoutedEventArgs) Handles chkSumC.Checked
        If IsLoaded Then pg.ShowColumnGrandTotals = True
    End Sub
    Private Sub chkSumC_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSumC.Unchecked
        If IsLoaded Then pg.ShowColumnGrandTotals = False
    End Sub
    Private Sub chkSumR_Checked(sender As Object, e As RoutedEventArgs) Handles chkSumR.Checked
        If IsLoaded Then pg.ShowRowGrandTotals = True
    End Sub
    Private Sub chkSumR_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSumR.Unchecked
        If IsLoaded Then pg.ShowRowGrandTotals = False
    End Sub
    Private Sub gl_m6List_Close(sender As Object) Handles gl.m6List_Close
        gl.Visibility = Visibility.Hidden
        panCR.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' A field moved to any area takes the format text currently in `tbFormat`.
    ''' </summary>
    Private Sub pg_FieldAreaChanged(sender As Object, e As PivotFieldEventArgs) Handles pg.FieldAreaChanged
        e.Field.CellFormat = tbFormat.Text
    End Sub
    Private Sub tbFormat_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbFormat.TextChanged
        If Me.IsLoaded Then
            ' Only fields in the data area get the new format.
            For Each f In pg.Fields.Where(Function(x) x.Area = FieldArea.DataArea)
                f.CellFormat = tbFormat.Text
            Next
        End If
    End Sub
    Friend Function AddList(sNombre As String, sFiltro As String) As m6ListElement
        ' A trailing " *" flags the entry. For example, "Ventas *" gives text "Ventas" with the
        ' flag True. `Replace` removes every " *", not only the last one.
        Dim MitemNew As New m6ListElement(sFiltro, sNombre.Replace(" *", ""), sNombre.EndsWith(" *"))
        gl.Nodos.Add(MitemNew)
        Return MitemNew
    End Function
    ''' <summary>
    ''' Finds the first node with matching text, flips its `Checked` value and moves it to the end
    ''' of `Nodos`. Returns Nothing when no node matches.
    ''' </summary>
    Friend Function DefList(sNom As String) As m6ListElement
        Dim nodo As m6ListElement = Nothing
        For Each n As m6ListElement In gl.Nodos
            If n.Text = sNom Then
                gl.Nodos.Remove(n)
                n.Checked = Not n.Checked.Value
                gl.Nodos.Add(n)
                nodo = n
                Exit For
            End If
        Next
        Return nodo
    End Function
    Friend Sub DelList(sNom As String)
        ' `Exit For` is needed because the overload removes the node from `Nodos`, which is being
        ' enumerated here.
        For Each n As m6ListElement In gl.Nodos
            If n.Text = sNom Then
                DelList(n)
                Exit For
            End If
        Next
    End Sub
    Friend Sub DelList(node As m6ListElement)
        gl.Nodos.Remove(node)
        ' After the removal, a click is performed on the list's `btnList`.
        gl.btnList.PerformClick(True)
    End Sub
    Friend Sub PerfornClickList(node As m6ListElement)
        gl.SelectNode(node)
    End Sub
End Class
