' Handles the user's actions on a DevExpress grid: deleting and applying saved layouts,
' incremental search on a clicked column, drag-and-drop forwarding, row stepping, filtering and
' fixed-width text export. Código builds the current row's key and raises the change events, and
' most methods that move focus or change filters call it afterwards. Filtrar combines grid
' filters, and FiltroSQL rewrites the grid's filter text into SQL-like condition text. For export,
' AppendText or CreateText splits the file name, Fichero sets _FileTxt from the name or a dialog,
' and MakeText then writes one line per row.
#Region "Imports"
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PivotGrid
Imports DevExpress.Xpf.Printing
Imports Dralefen.Datos
Imports Microsoft.Win32
#End Region

Partial Public Class m6Grid2
	Inherits UserControl

#Region "Eventos"
#End Region

	''' <summary>
	''' Layouts named _CYV, "Top10" or "Last10" are never passed to m6Grid_DeleteLayout, but btnList
	''' is clicked in every case.
	''' </summary>
	Private Sub gl_m6List_Del(sender As Object, node As m6ListElement) Handles gl.m6List_Del
		' Delete layout
		If node.Text <> _CYV And node.Text <> "Top10" And node.Text <> "Last10" Then
			RaiseEvent m6Grid_DeleteLayout(Me, node.Text)
		End If
		gl.btnList.PerformClick(True)
	End Sub

	Private Sub tbSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbSearch.TextChanged
		' Static, so the previous search text survives between calls and typing more letters
		' continues from the current row instead of starting over.
		Static cm As String = ""

		Dim lNuevoElemento As Boolean

		' The search restarts only when the new text does not extend the previous one, or the
		' previous one was empty: at row 0 when ascending, at the last visible row when
		' descending. After "A", typing "AB" continues, but "B" restarts.
		If spSearch.Visibility = Visibility.Visible And (Not tbSearch.Text.StartsWith(cm) Or String.IsNullOrEmpty(cm)) Then
			If _SearchAscDesc = "A"c Then
				_SearchHandle = 0
			Else
				_SearchHandle = dtg.VisibleRowCount - 1
			End If
		End If

		cm = tbSearch.Text
		If spSearch.Visibility = Visibility.Visible Then

			lNuevoElemento = False
			' Steps through rows in the _SearchAscDesc direction until the cell in the column
			' named by btSearch.Content starts with the text, ignoring case. IsValidRowHandle ends
			' the walk at either end, and a match is kept in _SearchHandle.
			Do While dtg.IsValidRowHandle(_SearchHandle)
				If dtg.GetCellValue(_SearchHandle, btSearch.Content.ToString).ToString.ToUpper.StartsWith(tbSearch.Text.ToUpper) Then
					lNuevoElemento = True
					view.FocusedRowHandle = _SearchHandle
					Exit Do
				Else
					If _SearchAscDesc = "A"c Then
						_SearchHandle += 1
					Else
						_SearchHandle -= 1
					End If
				End If
			Loop

			' With no matching row, btSearch_Click is run with Nothing as its event arguments.
			If Not lNuevoElemento Then btSearch_Click(btSearch, Nothing)
		End If
	End Sub

	Private Sub _Tm_Tick(sender As Object, e As EventArgs) Handles _Tm.Tick
		' One-shot timer: it stops itself before fitting columns and hiding the loading panel, and
		' computes the key only if none exists yet.
		_Tm.Stop()
		BestFit()
		dtg.ShowLoadingPanel = False
		If String.IsNullOrEmpty(_CódigoDtg) Then Código()
	End Sub

	Private Sub view_CellValueChanging(sender As System.Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles view.CellValueChanging
		RaiseEvent m6Grid_ColChanged(Me, e.Column, e.Cell.Value)
	End Sub

	Private Sub view_ColumnHeaderClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.ColumnHeaderClickEventArgs) Handles view.ColumnHeaderClick
		spSearch.Visibility = Visibility.Visible
		' The column name put in btSearch.Content is the field that tbSearch_TextChanged compares
		' against. Clearing non-empty text fires TextChanged, which resets the search handle.
		btSearch.Content = e.Column.Name
		tbSearch.Text = ""
		tbSearch.Focus()
	End Sub

	Private Sub view_CompleteRecordDragDrop(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Core.CompleteRecordDragDropEventArgs) Handles view.CompleteRecordDragDrop
		If _AutoRefresh Then
			e.Handled = True
		End If
	End Sub

	Private Sub view_DragRecordOver(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Core.DragRecordOverEventArgs) Handles view.DragRecordOver
		' Only drags from outside the grid that carry "Dralefen.m6DropElement" data get the Move
		' effect. Other drags keep the default handling.
		If e.IsFromOutside And e.Data.GetDataPresent("Dralefen.m6DropElement") Then
			e.Effects = DragDropEffects.Move
			e.Handled = True
		End If
	End Sub

	Private Sub view_DropRecord(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Core.DropRecordEventArgs) Handles view.DropRecord
		If e.Data.GetDataPresent("Dralefen.m6DropElement") Then
			RaiseEvent m6Grid_Drop(Me, CType(e.Data.GetData("Dralefen.m6DropElement"), m6DropElement))
		End If
	End Sub

	Public Sub Abajo()
		With view
			' A move past the last row throws, which is swallowed, so Código is not run.
			If Row >= 0 Then
				Try
					.FocusedRowHandle += 1
					Código()
				Catch ex As Exception
				End Try
			End If
		End With
		If Not _Posicionant Then Visualizar()
	End Sub

	''' <summary>
	''' Returns without writing when no row is selected or the table is empty. With an empty sFile,
	''' Fichero is not called, so rows are appended to the previous _FileTxt. "out.csv" gives
	''' Fichero("out", "csv"), which sets _FileTxt to "out.csv". A name with no extension, such as
	''' "data", gives "data.TXT".
	''' </summary>
	Sub AppendText(Optional sFile As String = "")
		Dim sExt As String = "TXT"
		Dim nEncode As Integer = _Encode

		If IsNothing(dtg.SelectedItem) OrElse _Table.Rows.Count = 0 Then Return

		If Not String.IsNullOrEmpty(sFile) Then

			'Comprobamos que no haya extensión en sFile
			If sFile.ToLower.EndsWith(".txt") Then
				sExt = "txt"
				sFile = sFile.Substring(0, sFile.Length - 4)
			ElseIf sFile.ToLower.EndsWith(".csv") Then
				sExt = "csv"
				sFile = sFile.Substring(0, sFile.Length - 4)
			ElseIf sFile.ToLower.EndsWith(".xml") Then
				sExt = "xml"
				sFile = sFile.Substring(0, sFile.Length - 4)
				' XML export forces _Encode 3, which is UTF-8 in MakeText. The old value is
				' restored after writing.
				_Encode = 3
			ElseIf IO.Path.HasExtension(sFile) Then
				' For an unknown extension the last one is used, so "a.b.c" gives file "a.b" with
				' extension "C".
				sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
				sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
			End If
			Fichero(sFile, sExt)
		End If

		MakeText(True)
		_Encode = nEncode
	End Sub

	Public Sub Arriba()
		With view
			' Row > 0 keeps focus from moving above the first row. Visualizar runs even when focus
			' did not move.
			If Row > 0 Then
				Try
					.FocusedRowHandle -= 1
					Código()
				Catch ex As Exception
				End Try
			End If
		End With
		Visualizar()
	End Sub

	Private Sub BestFit()
		view.BestFitColumns()
	End Sub

	''' <summary>
	''' Builds the row key from every column whose string header ends in "#": each trimmed value is
	''' joined with "·". Columns "Emp#" and "Code#" holding "01 " and "A7" give "01·A7".
	''' </summary>
	Friend Sub Código()
		Dim sClave = ""
		Dim sCampo As String

		If Not IsNothing(_GC.CurrentItem) Then _GC.SelectedItem = _GC.CurrentItem

		For Each col As ColumnBase In _GC.Columns
			If Not IsNothing(col.Header) And Not TypeOf (col.Header) Is DataTemplate AndAlso CType(col.Header, String).EndsWith("#"c) Then
				sCampo = Me(col.Name).TrimEnd()
				sClave &= If(String.IsNullOrEmpty(sClave), "", "·") & sCampo
			End If
		Next

		' Events fire only when the key changed or _Mostrar forces them. In _Scroll mode, only a
		' real change to a non-empty key raises m6Grid_Scroll. Otherwise m6Grid_CódigoChanged is
		' raised unless _Posicionant is set.
		If sClave <> _CódigoDtg Or _Mostrar Then
			_Mostrar = False

			If _Scroll Then
				If sClave <> _CódigoDtg And Not String.IsNullOrEmpty(sClave) Then
					RaiseEvent m6Grid_Scroll(Me, sClave)
				End If
			Else
				If Not _Posicionant Then
					RaiseEvent m6Grid_CódigoChanged(Me, sClave, True)
				End If
			End If

			_CódigoDtg = sClave

			If _MultiSelección And Not IsNothing(_GC.SelectedItem) Then
				_GC.CurrentColumn = _GC.Columns(0)
			End If
		End If
	End Sub

	Private Function Columna(sLinkDB_value As String) As Integer
		' Gives the index of the grid column for the field, or -1 when the grid has no such column.
		For i As Integer = 0 To dtg.Columns.Count - 1
			If dtg.Columns(i).Name = sLinkDB_value Then Return i
		Next
		Return -1
	End Function

	''' <summary>
	''' Returns the SortFieldName of the first column whose header equals sCabecera, or "" when none
	''' matches.
	''' </summary>
	Private Function ColumnaCabecera(sCabecera As String) As String
		For Each col As GridColumn In dtg.Columns
			If CType(col.Header, String) = sCabecera Then
				Return col.SortFieldName
			End If
		Next
		Return ""
	End Function

	''' <summary>
	''' Unlike AppendText, this always calls Fichero, so an empty name opens the save dialog.
	''' MakeText(False) then overwrites the file.
	''' </summary>
	Sub CreateText(Optional sFile As String = "")
		Dim sExt = "TXT"
		Dim nEncode As Integer = _Encode

		If IsNothing(dtg.SelectedItem) OrElse _Table.Rows.Count = 0 Then Return

		'Comprobamos que no haya extensión en sFile
		If sFile.ToLower.EndsWith(".txt") Then
			sExt = "txt"
			sFile = sFile.Substring(0, sFile.Length - 4)
		ElseIf sFile.ToLower.EndsWith(".csv") Then
			sExt = "csv"
			sFile = sFile.Substring(0, sFile.Length - 4)
		ElseIf sFile.ToLower.EndsWith(".xml") Then
			sExt = "xml"
			sFile = sFile.Substring(0, sFile.Length - 4)
			_Encode = 3
		ElseIf IO.Path.HasExtension(sFile) Then
			sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
			sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
		End If
		Fichero(sFile, sExt)

		MakeText(False)
		_Encode = nEncode
	End Sub

	Private Sub Fichero(sFile As String)
		' A mask such as "*.dat" becomes the open-dialog filter "*.dat|*.dat" with DefaultExt
		' "dat". Cancelling sets _FileTxt to "", which makes MakeText write nothing.
		If sFile.StartsWith("*.") Then
			'Mascara
			_ofd.Filter = sFile & "|" & sFile
			_ofd.DefaultExt = sFile.Split("."c)(1)
			If _ofd.ShowDialog Then
				_FileTxt = _ofd.FileName
			Else
				_FileTxt = ""
			End If
		Else
			_FileTxt = sFile
		End If
	End Sub

	Private Sub Fichero(sFile As String, sExt As String)
		' For any other extension the save dialog keeps whatever filter it had before.
		Select Case sExt.ToUpper
			'Es extensión
			Case "TXT"
				_sfd.Filter = "*.txt|*.txt|*.*|*.*"
				_sfd.DefaultExt = "txt"
			Case "XML"
				_sfd.Filter = "*.xml|*.xml"
				_sfd.DefaultExt = "xml"
			Case "CSV"
				_sfd.Filter = "*.csv|*.csv"
				_sfd.DefaultExt = "csv"
		End Select

		' A blank name or "*" asks through the save dialog. Otherwise the name and extension are
		' joined with a dot.
		If String.IsNullOrEmpty(sFile.Trim) Or sFile.Trim = "*" Then
			If _sfd.ShowDialog Then
				_FileTxt = _sfd.FileName
			Else
				_FileTxt = ""
			End If
		Else
			_FileTxt = sFile & "." & sExt
		End If
	End Sub

	Public Sub Filtrar(ByVal sFiltro_value As String)
		Dim sClave = ""
		' The key is remembered only while a row is selected, so focus can return to that row
		' after filtering.
		If Not IsNothing(dtg.SelectedItem) Then
			sClave = _CódigoDtg
		End If
		If String.IsNullOrEmpty(sFiltro_value) Then
			dtg.FilterString = ""
		Else
			If String.IsNullOrEmpty(dtg.FilterString) Then
				dtg.FilterString = sFiltro_value
			Else
				' Existing "[A] = 1" plus "[B] > 2" gives "([A] = 1) AND ([B] > 2)". An empty
				' value clears every filter.
				dtg.FilterString = "(" + dtg.FilterString + ") AND (" + sFiltro_value + ")"
			End If
		End If
		MakeFocus()
		If Not String.IsNullOrEmpty(sClave) Then
			PosicionarGrid(sClave)
		Else
			Código()
		End If
	End Sub

	Private Function FiltroSQL() As String
		' Strips "RowData.Row." prefixes and square brackets. Each later Replace acts on the whole
		' text, not just one function call. "StartsWith([Name], 'Ab')" ends as "Name like  'Ab%'".
		Dim sFiltro As String = dtg.FilterString.Replace("RowData.Row.", "").Replace("b,", ",").Replace("b)", ")").Replace("[", "").Replace("]", "")

		If sFiltro.Contains("StartsWith(") Then
			sFiltro = sFiltro.Replace("StartsWith(", "").Replace(",", " like ").Replace("')", "%'")
		End If
		If sFiltro.Contains("EndsWith(") Then
			sFiltro = sFiltro.Replace("EndsWith(", "").Replace(", '", " like '%").Replace(")", "")
		End If
		If sFiltro.Contains("Between(") Then
			sFiltro = sFiltro.Replace("Between(", "between ").Replace("', '", "' and '").Replace(")", "")
		End If
		If sFiltro.Contains("Contains(") Then
			sFiltro = sFiltro.Replace("Contains(", "").Replace(", '", " like '%").Replace("')", "%'")
		End If
		If sFiltro.Contains("IsNullOrEmpty(") Then
			sFiltro = sFiltro.Replace("IsNullOrEmpty(", "isnull(").Replace(")", ",'')=''")
		End If

		' The grid's search text becomes one condition: every column except m6GridCheck is
		' converted to varchar and concatenated, then matched with like '%text%' after single
		' quotes are doubled. The condition is ANDed to any filter.
		If Not String.IsNullOrEmpty(view.SearchString) Then
			Dim sSearch As String = ""
			For Each col In dtg.Columns
				If col.Name <> "m6GridCheck" Then
					If Not String.IsNullOrEmpty(sSearch) Then
						sSearch += "+"
					End If
					sSearch += "convert(varchar," & col.Name & ")"
				End If
			Next
			sSearch += " like '%" & view.SearchString.Replace("'", "''") & "%'"
			If Not String.IsNullOrEmpty(sFiltro) Then
				sFiltro += " and "
			End If
			sFiltro += sSearch
		End If

		Return sFiltro
	End Function

	Public Sub GlPerformClick(ByVal node As m6ListElement)
		' Grouping, sorting and filters are cleared and m6Grid_Refresh is raised before any layout
		' is applied.
		With dtg
			.ClearGrouping()
			.ClearSorting()
			.ClearMRUFilter()
			.FilterString = ""
		End With
		RaiseEvent m6Grid_Refresh(Me)

		gl.btnList.PerformClick(True)
		chkGroups.IsChecked = False
		chkSumC.IsChecked = False
		If node.Text = _CYV Then
			txt.Text = ""
			txt.Visibility = Visibility.Collapsed
		Else
			txt.Text = node.Text
			txt.Visibility = Visibility.Visible
		End If
		Select Case node.Text
			Case _CYV
				gl.UnselectNode()
				Exit Sub
			' For these two built-in entries, node.Key holds the filter itself.
			Case "Last10", "Top10"
				dtg.FilterString = node.Key
				Return
		End Select
		Using ms As New IO.MemoryStream
			Using sw As New IO.StreamWriter(ms)
				' node.Key is read through Rutinas.TreuVar with "^" as separator: position 2 is
				' the layout, 1 the filter, and 3 and 4 the group and sum flags.
				sw.Write(Rutinas.TreuVar(node.Key, 2, "^"c))
				' Flush before rewinding, or RestoreLayoutFromStream would read a stream the
				' writer had not yet filled.
				sw.Flush()
				ms.Position = 0
				dtg.RestoreLayoutFromStream(ms)
			End Using
		End Using

		dtg.FilterString = Rutinas.TreuVar(node.Key, 1, "^"c).Replace("''", "'")
		' The appended "^0" and "^0^0" supply a trailing "0" for keys that stop before the flag
		' positions.
		chkGroups.IsChecked = (Rutinas.TreuVar(node.Key + "^0", 3, "^"c) = "1")
		chkSumC.IsChecked = (Rutinas.TreuVar(node.Key + "^0^0", 4, "^"c) = "1")
	End Sub

	Sub MakeFocus()
		dtg.Focus()
	End Sub

	Private Sub MakeText(lAppend As Boolean)
		If Not String.IsNullOrEmpty(_FileTxt) Then
			Try
				Dim nRow = view.FocusedRowHandle
				Dim encText As System.Text.Encoding = System.Text.Encoding.Default
				' _Encode values 1 to 5 choose an encoding; any other value keeps
				' Encoding.Default.
				Select Case _Encode
					Case 1
						encText = System.Text.Encoding.ASCII
					Case 2
						encText = System.Text.Encoding.UTF7
					Case 3
						encText = System.Text.Encoding.UTF8
					Case 4
						encText = System.Text.Encoding.Unicode
					Case 5
						encText = System.Text.Encoding.UTF32
				End Select
				Using sw As New IO.StreamWriter(_FileTxt, lAppend, encText)
					With dtg
						_LTxt = True
						' Export walks the rows by moving focus from row 0, with _LTxt set while
						' it runs. Focus is restored to nRow afterwards.
						view.FocusedRowHandle = 0

						If Not IsNothing(dtg.CurrentItem) Then dtg.SelectedItem = dtg.CurrentItem
						Dim str As String
						Do
							str = ""
							For Each elemento In _Columns
								If TypeOf (elemento) Is Controls.Control Then
									Dim oelemento As Controls.Control = elemento
									Dim sValor As String = ""
									Dim nTamaño As Integer = 0
									Dim Col As Integer = 0
									If oelemento.Visibility = Visibility.Visible Then
										If TypeOf (oelemento) Is m6Text Then
											Dim oTexto As m6Text = oelemento
											Col = Columna(oTexto.LinkDB)
											Dim oValor As Object = CType(.SelectedItem, DataRowView)(oTexto.LinkDB)
											If IsDBNull(oValor) Then
												oTexto.Texto = ""
											Else
												oTexto.Texto = CStr(oValor)
											End If
											sValor = oTexto.Texto.Replace(vbCrLf, "")
											nTamaño = oTexto.Tamaño
										ElseIf TypeOf (oelemento) Is m6Check Then
											Dim oCheck As m6Check = oelemento
											Col = Columna(oCheck.LinkDB)
											' Check boxes are written as "1" or "0", one character
											' wide.
											sValor = If(CType(.SelectedItem, DataRowView)(oCheck.LinkDB), "1", "0")
											nTamaño = 1
										ElseIf TypeOf (oelemento) Is m6Link Then
											Dim oLink As m6Link = oelemento
											Col = Columna(oLink.LinkDB)
											sValor = CType(.SelectedItem, DataRowView)(oLink.LinkDB).ToString
											' A link's width is its own length, so its value is
											' never cut or padded.
											nTamaño = sValor.Length
										End If
									End If
									' A width of 0, as for hidden controls, writes the value as it
									' is. Longer values are cut to the width. Shorter ones are
									' padded on the left when the column's StringFormat starts
									' with N, M or %: width 5, "12" and "N2" give "   12".
									If nTamaño <> 0 Then
										If sValor.Length > nTamaño Then
											sValor = sValor.Substring(0, nTamaño)
										ElseIf sValor.Length < nTamaño Then
											Dim sFormat As String = If(IsNothing(.Columns(Col).Binding), "", If(.Columns(Col).Binding.StringFormat, ""))
											If sFormat.StartsWith("N") Or sFormat.StartsWith("M") Or sFormat.StartsWith("%") Then
												sValor = sValor.PadLeft(nTamaño)
											Else
												sValor = sValor.PadRight(nTamaño)
											End If
										End If
									End If
									str += sValor
								End If
							Next

							' A one-row table is written with no line break.
							If _Table.Rows.Count = 1 Then
								sw.Write(str)
							Else
								sw.WriteLine(str)
							End If
							' Moving past the last row throws or leaves a negative handle. Either
							' one ends the loop.
							Try
								view.FocusedRowHandle += 1
							Catch ex As Exception
								Exit Do
							End Try
							If view.FocusedRowHandle < 0 Then Exit Do

							If Not IsNothing(dtg.CurrentItem) Then dtg.SelectedItem = dtg.CurrentItem
						Loop
					End With
					sw.Close()
				End Using
				view.FocusedRowHandle = nRow
				If Not IsNothing(dtg.CurrentItem) Then dtg.SelectedItem = dtg.CurrentItem
				_LTxt = False
			Catch ex As Exception
				' On failure _LTxt is cleared and the message is shown, but focus is not restored.
				_LTxt = False
				MsgBox(ex.Message)
			End Try
		End If
	End Sub

End Class
