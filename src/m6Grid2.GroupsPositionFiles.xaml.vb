' Builds the grid's grouping and summaries, loads it from text or XML files, writes it back to
' XML, and moves its focus to a row by code. Group and total settings come from colon-separated
' parameter strings and are applied to the grid's group and total summaries. Loading goes through
' Fichero and works only when _FileTxt is non-empty afterwards; the result is assigned to Table.
' PosicionarGrid first looks the code up in the column whose header ends with "#", then steps the
' focus row by row, calling Código() each time, until _CódigoDtg starts with the requested code.
' Scroll runs that walk twice, with _Scroll and _Posicionant marking the state while it runs.
Imports Dralefen.Datos
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports DevExpress.Utils.Serializing
Imports DevExpress.Xpf.PivotGrid
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid.ConditionalFormatting
Imports System.ServiceModel
Imports System.Text
Imports System.IO
Imports Dralefen.Windows
Imports System.Xml
Imports System.Windows.Controls

Partial Public Class m6Grid2
    Inherits UserControl

#Region "Variables"

#End Region

#Region "Controles"

#End Region

    Private Sub MostrarGroups()
        ' Group footers are turned on only when at least one non-empty name was grouped.
        Dim bGroup As Boolean = False
        dtg.GroupSummary.Clear()
        ' For "Zona::Cliente" the grid groups by Zona, then by Cliente, and the empty middle entry
        ' is skipped; each group level also gets a Count summary.
        For Each cGroup As String In _AParams(eParámetros.Groups).Split(CChar(":"))
            If Not String.IsNullOrEmpty(cGroup) Then
                bGroup = True
                dtg.GroupBy("RowData.Row." & cGroup)
                dtg.GroupSummary.Add(DevExpress.Data.SummaryItemType.Count, "RowData.Row." & cGroup)
            End If
        Next
        If bGroup Then view.ShowGroupFooters = bGroup
        If AParams(eParámetros.ExpandGroups) = "S" Then dtg.ExpandAllGroups()
    End Sub

    Private Sub MostrarTotals()
        ' GroupSummary is also cleared in MostrarGroups, so only the group summaries of whichever
        ' method runs last remain.
        dtg.TotalSummary.Clear()
        dtg.GroupSummary.Clear()
        For Each cTotal As String In AParams(eParámetros.Totals).Split(CChar(":"))
            ' Each entry has the form "Field|Type". Entries without "|" or with an empty field
            ' name are skipped.
            If cTotal.Contains("|") And Not String.IsNullOrEmpty(cTotal.Split(CChar("|"))(0)) Then
                Dim cFieldName As String = "RowData.Row." & cTotal.Split(CChar("|"))(0)
                Dim oGridGroupSummaryItem As New GridSummaryItem
                ' For "Importe|Sum", a Sum total is added on RowData.Row.Importe, along with a Sum
                ' group summary for the same field. A type not listed here adds no total, and the
                ' group item keeps its default SummaryType.
                Select Case cTotal.Split(CChar("|"))(1)
                    Case "Sum"
                        dtg.TotalSummary.Add(SummaryItemType.Sum, cFieldName)
                        oGridGroupSummaryItem.SummaryType = SummaryItemType.Sum
                    Case "Min"
                        dtg.TotalSummary.Add(SummaryItemType.Min, cFieldName)
                        oGridGroupSummaryItem.SummaryType = SummaryItemType.Min
                    Case "Max"
                        dtg.TotalSummary.Add(SummaryItemType.Max, cFieldName)
                        oGridGroupSummaryItem.SummaryType = SummaryItemType.Max
                    Case "Count"
                        dtg.TotalSummary.Add(SummaryItemType.Count, cFieldName)
                        oGridGroupSummaryItem.SummaryType = SummaryItemType.Count
                    Case "Average"
                        dtg.TotalSummary.Add(SummaryItemType.Average, cFieldName)
                        oGridGroupSummaryItem.SummaryType = SummaryItemType.Average
                End Select
                oGridGroupSummaryItem.FieldName = cFieldName
                ' The group summary is shown in the footer of the same field's column.
                oGridGroupSummaryItem.ShowInGroupColumnFooter = cFieldName
                dtg.GroupSummary.Add(oGridGroupSummaryItem)
            End If
        Next
    End Sub

    Public Sub Netejar()
        With dtg
            .Tag = "Table"
            .ItemsSource = Nothing
            .UpdateLayout()
            _GCs.Clear()
        End With
    End Sub

    Public Sub OpenText(Optional sFile As String = "*.*")
        Fichero(sFile)
        If Not String.IsNullOrEmpty(_FileTxt) Then
            Try
                _Columns.Clear()
                Table = Nothing
                _CódigoDtg = ""

                ' The line-number column is marked as the code column, and its description ends
                ' with "#", the same ending PosicionarGrid looks for in column headers.
                Dim oTElement As New m6Text With {
                    .LinkDB = "Line",
                    .Descripción = "Line #",
                    .Código = True
                }
                _Columns.Add(oTElement)
                oTElement = New m6Text With {
                    .LinkDB = "Text",
                    .Descripción = "Text",
                    .VarSet = True
                }
                _Columns.Add(oTElement)

                Dim oDataTable As DataTable = New DataTable()
                Dim iLine As Integer = 1
                oDataTable.Columns.Add(New DataColumn("Line", GetType(Integer)))
                oDataTable.Columns.Add(New DataColumn("Text", GetType(String)))

                ' _Encode values 1 to 5 select a specific encoding. Any other value keeps
                ' Encoding.Default.
                Dim Encode As System.Text.Encoding = Encoding.Default
                Select Case _Encode
                    Case 1
                        Encode = Encoding.ASCII
                    Case 4
                        Encode = Encoding.Unicode
                    Case 5
                        Encode = Encoding.UTF32
                    Case 2
                        Encode = Encoding.UTF7
                    Case 3
                        Encode = Encoding.UTF8
                End Select

                Using oSr As New StreamReader(_FileTxt, Encode)
                    ' The loop reads until Peek reports no more characters. The first line is
                    ' numbered 1.
                    Do While oSr.Peek() >= 0
                        Dim cText As String = oSr.ReadLine
                        oDataTable.Rows.Add(iLine, cText)
                        iLine += 1
                    Loop
                    oSr.Close()
                End Using
                ' Table is assigned only after the whole file has been read. If reading fails, the
                ' error is shown and Table stays Nothing from the reset above.
                Table = oDataTable
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Public Sub PosicionarGrid(sCódigo As String)
        Dim sColumna As String = ""
        Dim iFocusedRowHandle As Integer
        If Not IsNothing(_Table) Then
            ' If the table is empty, or the code is already the current one, nothing is searched.
            ' Código() runs only when the code differs, and the current row is brought into view.
            If _Table.Rows.Count = 0 Or sCódigo = _CódigoDtg Then
                If sCódigo <> _CódigoDtg Then
                    Código()
                End If

                Visualizar()
                Return
            End If

            ' _Posicionant stays True while the focus is being walked. It is reset before
            ' m6Grid_CódigoChanged is raised.
            _Posicionant = True

            If Not _Scroll Then
                Dim cNColumna As String = ""
                For Each oColumn As GridColumn In dtg.Columns
                    If Not IsNothing(oColumn.Header) Then
                        If CType(oColumn.Header, String).EndsWith("#") Then
                            cNColumna = oColumn.Name
                            Exit For
                        End If
                    End If
                Next
                If Not String.IsNullOrEmpty(cNColumna) And Not String.IsNullOrEmpty(sCódigo) Then
                    Try
                        ' Only the part before "·" is searched, so "A12·x" looks up "A12". A
                        ' handle of Integer.MinValue means no row was found, and any lookup error
                        ' is ignored.
                        Dim iRowHandle As Integer = dtg.FindRowByValue(cNColumna, (sCódigo & "·").Split(CChar("·"))(0))
                        If iRowHandle <> Integer.MinValue Then
                            view.FocusedRowHandle = iRowHandle
                            Código()
                            iFocusedRowHandle = iRowHandle
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            If _Scroll AndAlso view.FocusedRowHandle = 0 Then
                RaiseEvent m6Grid_Scroll(Me, _CódigoDtg)
            End If

            ' If no row was found, iFocusedRowHandle is still 0, so the focus goes to row 0 and
            ' the walk starts from the top.
            If view.FocusedRowHandle <> 0 Then
                view.FocusedRowHandle = iFocusedRowHandle
                Código()
            Else
                Código()
            End If

            ' The Like test is case-insensitive and matches any code that starts with sCódigo, so
            ' wildcard characters in sCódigo act as patterns. The walk stops once a step leaves
            ' _CódigoDtg unchanged; the focus then returns to row 0 and _Scroll is cleared.
            Do Until _CódigoDtg.ToUpper Like sCódigo.ToUpper & "*"
                view.FocusedRowHandle += 1
                Código()
                If _CódigoDtg = sColumna Then
                    _Scroll = False
                    view.FocusedRowHandle = 0
                    Código()
                    Exit Do
                Else
                    sColumna = _CódigoDtg
                End If
            Loop

            _Posicionant = False
            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)

            Visualizar()
        End If
    End Sub

    Public Sub Scroll()
        Dim sColumna As String = _CódigoDtg
        _Scroll = True
        ' Unless a code starts with these bars, this call walks the rows until the code stops
        ' changing and then returns to row 0. The second call positions the grid back on the code
        ' saved before the scroll.
        PosicionarGrid("||||||||||")
        _Scroll = False
        PosicionarGrid(sColumna)
        RaiseEvent m6Grid_Scrolled(Me)
    End Sub

    Public Sub Visualizar()
        Try
            dtg.UpdateLayout()
            ' An error from bringing the row into view is ignored, and MakeFocus runs either way.
            view.ScrollIntoView(dtg.SelectedItem)
        Catch ex As Exception
        End Try
        MakeFocus()
    End Sub

    Public Sub XML_Read(sFile As String)
        ' A name without a dot gets ".xml" appended, so "Clientes" becomes "Clientes.xml". An
        ' empty name opens with the "*.xml" filter.
        If String.IsNullOrEmpty(sFile) Then
            sFile = "*.xml"
        ElseIf Not sFile.Contains(".") Then
            sFile &= ".xml"
        End If
        Fichero(sFile)
        If Not String.IsNullOrEmpty(_FileTxt) Then
            If File.Exists(_FileTxt) Then
                Using ds As New DataSet() 'read the shema of the XML before reading the data
                    ds.ReadXml(_FileTxt, XmlReadMode.InferTypedSchema)
                    ' Only the first table of the file is used.
                    Table = ds.Tables(0)
                End Using
            End If
        End If
    End Sub

    Public Sub XML_Write(sFile As String)
        ' Nothing is written unless a row is selected and the table has rows.
        If IsNothing(dtg.SelectedItem) OrElse _Table.Rows.Count = 0 Then Return
        Fichero(sFile, "XML")
        If Not String.IsNullOrEmpty(_FileTxt) Then
            Using ds As New DataSet
                ' A DataTable can belong to only one DataSet, and _Table may still belong to the one
                ' it was read or loaded with (XML_Read, DS), so a copy is written.
                ds.Tables.Add(_Table.Copy())
                ds.WriteXml(_FileTxt)
            End Using
            Dim cXml As String = File.ReadAllText(_FileTxt)
            ' The written file is edited as plain text: the declaration's standalone attribute is
            ' replaced by a UTF-8 encoding attribute.
            cXml = cXml.Replace("standalone=""yes""", "encoding=""UTF-8""")
            If Not String.IsNullOrEmpty(_DocumentXML) Then
                ' With _DocumentXML set to, say, version="2", every "NewDataSet" in the text
                ' becomes "Document", and the root tag becomes <Document version="2">.
                cXml = cXml.Replace("NewDataSet", "Document")
                cXml = cXml.Replace("<Document>", "<Document " & _DocumentXML & ">")
            End If
            File.WriteAllText(_FileTxt, cXml)
        End If
    End Sub

End Class
