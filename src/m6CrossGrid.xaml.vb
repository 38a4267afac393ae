' Shows a cross-tab grid in a WPF DataGrid and lets the host react to it. Cols gives the columns,
' Rows gives the rows and their colours, and Elements gives the items placed where a row and a
' column meet. Setting Elements runs Mostrar, which builds a DataTable that holds one
' caret-delimited string per occupied cell. Cell clicks and selection raise events to the host,
' which can then call Actualizar to restyle the selected cell. The context menu keeps its first
' two fixed items, and MakeMenú rebuilds the rest from the Menú table.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class m6CrossGrid
    Inherits UserControl

    ''' <summary>
    ''' Raised only for a double-click over cell content, and only once Elements has been set.
    ''' </summary>
    Public Event m6CrossGrid_DobleClick(sender As Object, button As MouseButton)
    ''' <summary>
    ''' Despite the parameter names, the arguments are the selected row's Key, its Row label and the
    ''' cell's Tag (or an empty string).
    ''' </summary>
    Public Event m6CrossGrid_Changed(sender As Object, sColumna As String, sFila As String, sVars As String)


    Event m6CrossGrid_RowEdited(sender As Object, sID As String)

    ''' <summary>
    ''' Keyed collections of actions; the only key handled here is M6LNK, which the LinkForm setter
    ''' adds to or removes from AccionesClick.
    ''' </summary>
    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesRowEdited As New Collection


    ''' <summary>
    ''' Holds the default DataGridCellInfo when nothing is selected, so its Column is Nothing;
    ''' Actualizar relies on this.
    ''' </summary>
    Private _SelectedCell As DataGridCellInfo
    Private _Cols As DataTable
    Private _Rows As DataTable
    Private _Elements As DataTable
    Private _Menú As DataTable
    Private _AParams As String()
    Private _Params As String
    Private _LinkDB As String = ""
    Private _LinkForm As Integer

    Public Property Cols As DataTable
        Get
            Return _Cols
        End Get
        Set(ByVal value As DataTable)
            _Cols = value
        End Set
    End Property
    Public Property Rows As DataTable
        Get
            Return _Rows
        End Get
        Set(ByVal value As DataTable)
            _Rows = value
        End Set
    End Property
    Public Property Elements As DataTable
        Get
            Return _Elements
        End Get
        Set(ByVal value As DataTable)
            ' Setting this rebuilds the grid at once, so Cols and Rows must already be assigned or
            ' Mostrar fails on a null table.
            _Elements = value
            Mostrar()
        End Set
    End Property
    Public Property Menú As DataTable
        Get
            Return _Menú
        End Get
        Set(ByVal value As DataTable)
            _Menú = value
            ' Rebuilds the menu items from the new table; a Nothing table leaves only the two
            ' fixed items.
            MakeMenú()
        End Set
    End Property

    ''' <summary>
    ''' Positions within the Params string, starting at 0 for Control, as used by the aParams
    ''' indexer.
    ''' </summary>
    Public Enum eParámetros
        Control
        Width
        Height
        TableCols
        TableRows
        TableElements
        TableMenú
    End Enum

    Public Property Descripción As String
        Get
            Return cmOpciones_Título.Header
        End Get
        Set(value As String)
            ' The title is stored in upper case, so the getter returns the upper-cased text, not
            ' the value that was set.
            cmOpciones_Título.Header = value.ToUpper
        End Set
    End Property

    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            ' An index past the end of the split array gives an empty string instead of an
            ' exception.
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property


    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            ' Split on the middle-dot separator; for example, "x·120·40" gives Width "120" and
            ' Height "40".
            _AParams = value.Split("·")
        End Set
    End Property

    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(ByVal value As Integer)
            ' Zero clears the link and drops the M6LNK click action. A new non-zero value stores
            ' it and adds that action once, keyed by the same name so Contains finds it. Setting
            ' the same non-zero value again changes nothing.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                If value <> _LinkForm Then
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                End If
            End If
        End Set
    End Property

    Public Property FixedColumns As Integer
        Get
            Return dtg.FrozenColumnCount
        End Get
        Set(ByVal value As Integer)
            dtg.FrozenColumnCount = value
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' An empty value is ignored, so a tooltip button that is already visible stays
            ' visible.
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        _Cols = Nothing
        _Rows = Nothing
        _Elements = Nothing
        _Menú = Nothing
        _SelectedCell = Nothing
        Me.InitializeComponent()
        ' Gives the default a run of empty fields so that every eParámetros index reads as an
        ' empty string until the host sets Params.
        Params = "m6CrossGrid····················"
    End Sub

    Private Sub dtg_LoadingRow(sender As Object, e As DataGridRowEventArgs) Handles dtg.LoadingRow
        ' Column 2 of each grid row is the Color value copied from Rows. A numeric value goes
        ' through ColorFromARGB, and any other value goes through BrushConverter, for example
        ' "LightBlue" or "#FF336699".
        Dim sColor As String = CType(e.Row.DataContext, DataRowView).Item(2).ToString
        If Not String.IsNullOrEmpty(sColor) Then
            If IsNumeric(sColor) Then
                e.Row.Background = New SolidColorBrush(ColorFromARGB(sColor))
            Else
                e.Row.Background = New BrushConverter().ConvertFromString(sColor)
            End If
        End If
    End Sub

    Private Sub dtg_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dtg.MouseDoubleClick
        Dim oElement = dtg.InputHitTest(e.GetPosition(dtg))
        If Not IsNothing(_Elements) AndAlso Not IsNothing(oElement) Then
            ' Compares the hit element's type name, so double-clicks on headers or blank areas,
            ' which hit other element types, raise nothing.
            If oElement.ToString = "System.Windows.Controls.ContentPresenter" Then
                RaiseEvent m6CrossGrid_DobleClick(Me, e.ChangedButton)
            End If
        End If
    End Sub

    Private Sub dtg_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dtg.SelectedCellsChanged
        ' The menu is closed on every selection change. The selection is then reset, so that
        ' clearing the selection leaves Actualizar with nothing to act on.
        cmOpciones.IsOpen = False
        _SelectedCell = Nothing
        If Not IsNothing(e.AddedCells) AndAlso e.AddedCells.Count > 0 Then
            _SelectedCell = e.AddedCells(0)
            Dim oDR As DataRowView = CType(_SelectedCell.Item, DataRowView)
            Dim cell As m6CrossGridCell = CType(_SelectedCell.Column.GetCellContent(oDR), m6CrossGridCell)
            ' A cell with no Tag has no element data, so the options menu is hidden for it.
            If IsNothing(cell.Tag) Then
                RaiseEvent m6CrossGrid_Changed(Me, oDR(0), oDR(1), "")
                cmOpciones.Visibility = Visibility.Collapsed
            Else
                RaiseEvent m6CrossGrid_Changed(Me, oDR(0), oDR(1), cell.Tag)
                ' Items 0 and 1 are the fixed entries, so the menu is shown only when Menú has
                ' added at least one item.
                If cmOpciones.Items.Count > 2 Then
                    cmOpciones.Visibility = Visibility.Visible
                Else
                    cmOpciones.Visibility = Visibility.Collapsed
                End If
            End If
        End If
    End Sub

    Private Sub cmOpciones_Click(sender As Object, e As RoutedEventArgs)
        Dim menu As MenuItem = CType(sender, MenuItem)
        ' The Tag is the menu row's column 0, set in MakeMenú.
        RaiseEvent m6CrossGrid_RowEdited(Me, menu.Tag)
    End Sub

    Public Sub Actualizar(sPropiedad As String, sValor As String)
        ' Works on the visual elements of the selected cell only; the string in the underlying
        ' DataTable is left as it is, so the next Mostrar rebuild restores the original look.
        If Not IsNothing(_SelectedCell.Column) Then
            Dim oDR As DataRowView = CType(_SelectedCell.Item, DataRowView)
            Dim cell As m6CrossGridCell = CType(_SelectedCell.Column.GetCellContent(oDR), m6CrossGridCell)
            ' An unknown property name does nothing. Colour values follow the same rule as row
            ' colours: numeric values go through ColorFromARGB, and other values are parsed by
            ' BrushConverter.
            Select Case sPropiedad
                Case "A1Text"
                    cell.tbA1.Text = sValor
                Case "A2Text"
                    cell.tbA2.Text = sValor

                Case "B1Text"
                    cell.tbB1.Text = sValor
                Case "B2Text"
                    cell.tbB2.Text = sValor
                Case "B3Text"
                    cell.tbB3.Text = sValor

                Case "A1ColorFondo"
                    If IsNumeric(sValor) Then
                        cell.bdrA1.Background = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.bdrA1.Background = New BrushConverter().ConvertFromString(sValor)
                    End If
                Case "A2ColorFondo"
                    If IsNumeric(sValor) Then
                        cell.bdrA2.Background = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.bdrA2.Background = New BrushConverter().ConvertFromString(sValor)
                    End If

                Case "A1ColorLetra"
                    If IsNumeric(sValor) Then
                        cell.tbA1.Foreground = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.tbA1.Foreground = New BrushConverter().ConvertFromString(sValor)
                    End If
                Case "A2ColorLetra"
                    If IsNumeric(sValor) Then
                        cell.tbA2.Foreground = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.tbA2.Foreground = New BrushConverter().ConvertFromString(sValor)
                    End If

                Case "B1Color"
                    If IsNumeric(sValor) Then
                        cell.ellB1.Fill = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.ellB1.Fill = New BrushConverter().ConvertFromString(sValor)
                    End If
                Case "B2Color"
                    If IsNumeric(sValor) Then
                        cell.ellB2.Fill = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.ellB2.Fill = New BrushConverter().ConvertFromString(sValor)
                    End If
                Case "B3Color"
                    If IsNumeric(sValor) Then
                        cell.ellB3.Fill = New SolidColorBrush(ColorFromARGB(sValor))
                    Else
                        cell.ellB3.Fill = New BrushConverter().ConvertFromString(sValor)
                    End If
                Case "ToolTip"
                    If String.IsNullOrEmpty(sValor) Then
                        cell.ToolTip = Nothing
                    Else
                        cell.ToolTip = sValor
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Used by ValCol to turn image bytes into Base64 text that can be stored in the cell string.
    ''' </summary>
    Public Shared Function byteArrayToString(ByVal array() As Byte) As String
        Return System.Convert.ToBase64String(array)
    End Function

    Private Sub MakeMenú()
        ' Removes every item after the first two and detaches its Click handler, so repeated
        ' rebuilds do not stack handlers. The loop assumes the menu starts with at least two fixed
        ' items.
        While cmOpciones.Items.Count <> 2
            Dim menu As MenuItem = cmOpciones.Items(2)
            RemoveHandler menu.Click, AddressOf cmOpciones_Click
            cmOpciones.Items.Remove(menu)
        End While
        If Not IsNothing(_Menú) Then
            For Each dr As DataRow In _Menú.Rows
                Dim mi As New MenuItem()
                mi.Header = CStr(dr(1))
                mi.Cursor = Cursors.Hand
                mi.IsTabStop = False
                mi.Focusable = False
                mi.Tag = CStr(dr(0))
                ' Column 2 is optional image data; it is read only when the table has a third
                ' column and the value is not DBNull.
                If dr.Table.Columns.Count > 2 AndAlso Not IsDBNull(dr(2)) Then
                    Dim img As Byte() = CType(dr(2), System.Byte())
                    Using ms As New System.IO.MemoryStream(img)
                        If IsNothing(ms) Then
                            mi.Icon = Nothing
                        Else
                            ' OnLoad caching reads the whole bitmap at once, so the Using block
                            ' can dispose the stream immediately afterwards.
                            mi.Icon = New System.Windows.Controls.Image() With {.Source = System.Windows.Media.Imaging.BitmapFrame.Create(ms, System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)}
                        End If
                    End Using
                End If
                AddHandler mi.Click, AddressOf cmOpciones_Click
                cmOpciones.Items.Add(mi)
            Next
        End If
    End Sub

    Public Sub Mostrar()
        Dim dt As New DataTable
        ' The element size is published before any column or cell is created below.
        CrossGridElementWidth = Me.aParams(eParámetros.Width)
        CrossGridElementHeight = Me.aParams(eParámetros.Height)

        dtg.Columns.Clear()

        ' Key is the primary key so that Rows.Find can place elements; a duplicate key in Rows
        ' makes the Add below throw.
        Dim dcKey As New DataColumn With {.ColumnName = "Key", .DataType = GetType(System.String)}
        dt.Columns.Add(dcKey)
        dt.PrimaryKey = {dcKey}
        dt.Columns.Add("Row", GetType(System.String))
        dt.Columns.Add("Color", GetType(System.String))

        ' Each Cols row gives a binding name in column 0 and a header in column 1. The DataTable
        ' column gets the same name, so each grid column binds to its cell string.
        For Each dr As DataRow In _Cols.Rows
            Dim cell As New m6CrossGridCell()
            Dim CGC As New CrossGridColumn(cell) With {
                .Header = dr(1),
                .Binding = New System.Windows.Data.Binding(dr(0)),
                .IsReadOnly = True
            }
            dtg.Columns.Add(CGC)
            dt.Columns.Add(dr(0), GetType(System.String))
        Next

        For Each dr As DataRow In _Rows.Rows
            Dim drNouColumn As DataRow = dt.NewRow
            drNouColumn("Key") = dr(0)
            drNouColumn("Row") = dr(1)
            drNouColumn("Color") = dr(2)
            dt.Rows.Add(drNouColumn)
        Next

        ' Elements are placed only when some row in Rows has a key equal to the element's Row
        ' value.
        For Each dr As DataRow In _Elements.Rows
            Dim sRow As String = ""
            For Each dror As DataRow In _Rows.Rows
                If dror(0) = dr("Row") Then
                    sRow = dr(1)
                    Exit For
                End If
            Next
            If Not String.IsNullOrEmpty(sRow) Then
                Dim drFila As DataRow = dt.Rows.Find(sRow)
                Dim sVars As String = ""
                For Each dc As DataColumn In _Elements.Columns
                    ' Columns outside the known list become name=value pairs joined by "¨", for
                    ' example "Qty=3¨Lot=A". The test is a case-insensitive substring match, so a
                    ' name such as "Color" also counts as known.
                    If "Col^Row^A1Text^A2Text^B1Text^B2Text^B3Text^A1Image^A1Colorletra^A1ColorFondo^A2ColorLetra^A2ColorFondo^B1Color^B2Color^B3Color^ToolTip".IndexOf(dc.ColumnName, StringComparison.OrdinalIgnoreCase) = -1 Then
                        If Not String.IsNullOrEmpty(sVars) Then
                            sVars = sVars & "¨"
                        End If
                        sVars = sVars & dc.ColumnName & "=" & ValCol(dc.ColumnName, dr)
                    End If
                Next
                ' The first element for a cell writes fifteen caret-separated fields in a fixed
                ' order, with the extra variables last. For example, an element with only A1Text
                ' "X" and Qty 3 gives "X", thirteen empty fields and then "Qty=3".
                If IsDBNull(drFila.Item(dr("Col"))) Then
                    drFila.Item(dr("Col")) = ValCol("A1Text", dr) & "^" & ValCol("A2Text", dr) & "^" & ValCol("B1Text", dr) & "^" & ValCol("B2Text", dr) & "^" & ValCol("B3Text", dr) & "^" & ValCol("A1Image", dr) & "^" & ValCol("A1ColorLetra", dr) & "^" & ValCol("A1ColorFondo", dr) & "^" & ValCol("A2ColorLetra", dr) & "^" & ValCol("A2ColorFondo", dr) & "^" & ValCol("B1Color", dr) & "^" & ValCol("B2Color", dr) & "^" & ValCol("B3Color", dr) & "^" & ValCol("ToolTip", dr) & "^" & sVars
                Else
                    ' A second element at the same row and column replaces the cell with this
                    ' marker, which has "Alert" in the A1Image field and every other field empty.
                    drFila.Item(dr("Col")) = "^^^^^Alert^^^^^^^^^"
                End If
            End If
        Next

        ' Ends any pending edit before the items source is replaced.
        dtg.CancelEdit()
        dtg.ItemsSource = dt.DefaultView
    End Sub

    ''' <summary>
    ''' Clears the items but keeps the columns; the Tag value is set for other code to read.
    ''' </summary>
    Public Sub Netejar()
        With dtg
            .Tag = "Table"
            .ItemsSource = Nothing
            .UpdateLayout()
        End With
    End Sub

    ''' <summary>
    ''' Returns an empty string when the Elements table has no such column, so optional columns can
    ''' be left out.
    ''' </summary>
    Private Function ValCol(ByVal sCol As String, ByVal dr As DataRow) As String
        If _Elements.Columns.Contains(sCol) Then
            Select Case sCol
                Case "A1Image"
                    ' Byte-array images become Base64 text, with DBNull giving an empty string; an
                    ' A1Image column of any other type is returned as it is.
                    If dr.Table.Columns(sCol).DataType = System.Type.GetType("System.Byte[]") Then
                        If IsDBNull(dr(sCol)) Then
                            Return ""
                        Else
                            Dim sImage As String = byteArrayToString(dr(sCol))
                            Return sImage.Replace("^"c, "·"c)
                        End If
                    Else
                        Return dr(sCol)
                    End If
                Case Else
                    Return dr(sCol)
            End Select
        Else
            Return ""
        End If
    End Function

End Class
