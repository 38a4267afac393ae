' Builds a tabular print preview of a DataTable by generating a report definition as an XML string
' at run time and loading it into the report viewer `rv`. The caller sets the properties first:
' Columns before Tabla, because the Tabla setter fills the checkbox list `lst` from `_Columns`.
' The user then picks columns in that list. The printer button concatenates four XML fragments
' (connection and page settings, table body, page header, dataset fields) and binds `_Tabla` under
' the name "Consulta". Each column's control type decides its width, title, alignment, number
' format and whether it prints as text, a database image or an external image.
Imports System.IO
Imports System.Windows.Controls
Imports Microsoft.Reporting.WinForms

Public Class frmPDS

    ''' <summary>
    ''' Quote character used to wrap every XML attribute value and every string literal inside
    ''' report expressions.
    ''' </summary>
    Private ReadOnly Comillas As String = ControlChars.Quote
    ''' <summary>
    ''' Font family written into every textbox style; Verdana is used unless the Fuente property is
    ''' set.
    ''' </summary>
    Private _Fuente As String = "Verdana"
    Private _Tabla As DataTable
    Private _Titulo As String
    ''' <summary>
    ''' Expected to hold only Control instances: each loop over it casts items with `As Control`.
    ''' The first control whose LinkDB matches a column supplies that column's metadata.
    ''' </summary>
    Private _Columns As New Collection
    ''' <summary>
    ''' Empty means no Sorting block is emitted. Otherwise it must be a bare field name, because it
    ''' is placed after `Fields!` in a sort expression.
    ''' </summary>
    Private _Sort As String = ""
    Private _AscDesc As String = ""
    Private _Filtro As String = ""
    ''' <summary>
    ''' Inserted verbatim into the report's ConnectString. The rows shown still come from `_Tabla`,
    ''' bound locally in btnPrinter_Click.
    ''' </summary>
    Private _Connexió As String

    Public WriteOnly Property Fuente As String
        Set(value As String)
            _Fuente = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the table rebuilds the column checklist and clears the viewer. Columns must
    ''' therefore be assigned before this property, or the list is built from an empty collection.
    ''' </summary>
    Public WriteOnly Property Tabla() As DataTable
        Set(value As DataTable)
            _Tabla = value
            CargarCampos()
            rv.BorderStyle = System.Windows.Forms.BorderStyle.None
            ' Clears any previously rendered report, so no stale output stays visible until the
            ' printer button is pressed again.
            rv.Reset()
        End Set
    End Property

    Public WriteOnly Property Titulo As String
        Set(value As String)
            _Titulo = value
        End Set
    End Property

    Public WriteOnly Property Columns As Collection
        Set(value As Collection)
            _Columns = value
        End Set
    End Property

    Public WriteOnly Property Sort As String
        Set(value As String)
            _Sort = value
        End Set
    End Property

    Public WriteOnly Property AscDesc As String
        Set(value As String)
            _AscDesc = value
        End Set
    End Property

    Public WriteOnly Property Filtro As String
        Set(value As String)
            _Filtro = value
        End Set
    End Property

    ''' <summary>
    ''' Main window reference. btnExit_Click needs it, and so does Column_Mask whenever a text
    ''' column has a MáscaraLinkDB, because it reads M6Global through this reference.
    ''' </summary>
    Friend Property Mdi As MainWindow

    Friend WriteOnly Property Connexió As String
        Set(value As String)
            _Connexió = value
        End Set
    End Property

    ''' <summary>
    ''' Closing is delegated to the main window's printer button rather than handled in this form.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object) Handles btnExit.Button1_Click
        _Mdi.btnPrinter.PerformClick(True)
    End Sub

    Private Sub btnMark_Click(sender As Object) Handles btnMark.Button1_Click
        Marcar(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole report definition on every click, so the current checkbox selection,
    ''' filter and sort apply to each run.
    ''' </summary>
    Private Sub btnPrinter_Click(sender As Object) Handles btnPrinter.Button1_Click

        Dim rds As New Microsoft.Reporting.WinForms.ReportDataSource
        ' The name must equal the DataSet name declared in xmlDataset and the DataSetName of the
        ' table in xmlBody, or the report cannot find its rows.
        rds.Name = "Consulta"
        rds.Value = _Tabla

        With rv
            .Reset()
            .ProcessingMode = ProcessingMode.Local
            .Name = "Visor de consultas"

            ' The definition is reloaded after Reset and before the data sources are attached. The
            ' order of the four fragments matters, because xmlConexion opens the Report element
            ' and xmlDataset closes it.
            .LocalReport.LoadReportDefinition(CrearReportMemoryString())

            .LocalReport.DataSources.Clear()
            .LocalReport.DataSources.Add(rds)

            ' Required for columns rendered by xmlTableCell_File, whose images have an External
            ' source taken from the field value.
            .LocalReport.EnableExternalImages = True

            .RefreshReport()
        End With

    End Sub

    Private Sub btnUnMark_Click(sender As Object) Handles btnUnMark.Button1_Click
        Marcar(False)
    End Sub

    ''' <summary>
    ''' Adds one checkbox per visible control whose LinkDB names an existing column of `_Tabla`. Tag
    ''' keeps the column name and Content shows the description. Columns flagged as code start
    ''' checked.
    ''' </summary>
    Private Sub CargarCampos()
        lst.Items.Clear()
        For Each cnx As Control In _Columns
            ' Doc controls never become selectable columns.
            If TypeOf cnx Is m6Doc Then Continue For

            If TypeOf cnx Is m6Picture Then
                ' Pictures whose Color parameter is "S" are left out of the list. The other
                ' pictures go through the same checks as the remaining control types.
                If CType(cnx, m6Picture)(m6Picture.eParámetros.Color) = "S" Then Continue For
                Dim sColumn As String = Column_LinkDB(cnx)
                ' `Columns.Item(name)` returns Nothing for an unknown column, so controls linked
                ' to fields missing from the table are skipped silently.
                If Not IsNothing(_Tabla.Columns.Item(sColumn)) AndAlso cnx.Visibility = Visibility.Visible Then
                    Dim Descripc As String = Column_Título(cnx, sColumn)
                    Dim IsCodePrimary As Boolean = Column_IsCódigo(cnx)

                    Dim itm As New System.Windows.Controls.CheckBox With {.Content = Descripc, .IsChecked = IsCodePrimary, .Tag = sColumn}
                    lst.Items.Add(itm)
                End If
            Else
                Dim sColumn As String = Column_LinkDB(cnx)
                If Not IsNothing(_Tabla.Columns.Item(sColumn)) AndAlso cnx.Visibility = Visibility.Visible Then
                    Dim Descripc As String = Column_Título(cnx, sColumn)
                    Dim IsCodePrimary As Boolean = Column_IsCódigo(cnx)

                    Dim itm As New System.Windows.Controls.CheckBox With {.Content = Descripc, .IsChecked = IsCodePrimary, .Tag = sColumn}
                    lst.Items.Add(itm)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a relative width weight for a control. xmlAnchoColumnas only uses the proportions,
    ''' not the absolute values. Unknown types, including Nothing, give 0.
    ''' </summary>
    Private Shared Function Column_Ancho(cnx As Control) As Integer
        Dim _ancho As Integer = 0
        If TypeOf cnx Is m6Check Then
            _ancho = 32
        ElseIf TypeOf cnx Is m6Picture Then
            _ancho = CType(cnx, m6Picture).Tamaño
        ElseIf TypeOf cnx Is m6Link Then
            _ancho = 32
        ElseIf TypeOf cnx Is m6Doc Then
            _ancho = 0
        ElseIf TypeOf cnx Is m6Text Then
            ' Assigning a Double to an Integer rounds to the nearest integer, with halves going to
            ' the even one. For example, Ancho 108 gives (108-8)/1.25 = 80, and Ancho 100 gives
            ' 73.6, stored as 74.
            _ancho = (CType(cnx, m6Text).Ancho - 8) / 1.25
        ElseIf TypeOf cnx Is m6Gauge Then
            _ancho = 72
        End If
        Return _ancho
    End Function

    ''' <summary>
    ''' Linear search for the first control whose LinkDB equals the column name. It returns Nothing
    ''' when none matches; Column_Ancho then yields 0 and Column_Título falls back to the column
    ''' name.
    ''' </summary>
    Private Function Column_Control(sColumn As String) As Control
        Dim _control As Control = Nothing
        For Each cnx As Control In _Columns
            If TypeOf cnx Is m6Check Then
                If CType(cnx, m6Check).LinkDB = sColumn Then _control = cnx
            ElseIf TypeOf cnx Is m6Picture Then
                If CType(cnx, m6Picture).LinkDB = sColumn Then _control = cnx
            ElseIf TypeOf cnx Is m6Link Then
                If CType(cnx, m6Link).LinkDB = sColumn Then _control = cnx
            ElseIf TypeOf cnx Is m6Doc Then
                If CType(cnx, m6Doc).LinkDB = sColumn Then _control = cnx
            ElseIf TypeOf cnx Is m6Text Then
                If CType(cnx, m6Text).LinkDB = sColumn Then _control = cnx
            ElseIf TypeOf cnx Is m6Gauge Then
                If CType(cnx, m6Gauge).LinkDB = sColumn Then _control = cnx
            End If
            If Not IsNothing(_control) Then Exit For
        Next
        Return _control
    End Function

    ''' <summary>
    ''' Only text controls can mark a column as a code. That flag pre-checks the column in the list;
    ''' all other types report False.
    ''' </summary>
    Private Shared Function Column_IsCódigo(cnx As Control) As Boolean
        Dim _IsCode As Boolean = False
        If TypeOf cnx Is m6Check Then
            _IsCode = False
        ElseIf TypeOf cnx Is m6Picture Then
            _IsCode = False
        ElseIf TypeOf cnx Is m6Link Then
            _IsCode = False
        ElseIf TypeOf cnx Is m6Doc Then
            _IsCode = False
        ElseIf TypeOf cnx Is m6Text Then
            _IsCode = CType(cnx, m6Text).Código
        ElseIf TypeOf cnx Is m6Gauge Then
            _IsCode = False
        End If
        Return _IsCode
    End Function

    ''' <summary>
    ''' Starts from the column name, so a control of an unlisted type, or Nothing, still gets a
    ''' usable header text.
    ''' </summary>
    Private Shared Function Column_Título(cnx As Control, sColumn As String) As String
        Dim _title = sColumn
        If TypeOf cnx Is m6Check Then
            _title = CType(cnx, m6Check).Descripción
        ElseIf TypeOf cnx Is m6Picture Then
            _title = CType(cnx, m6Picture).Descripción
        ElseIf TypeOf cnx Is m6Link Then
            _title = CType(cnx, m6Link).Descripción
        ElseIf TypeOf cnx Is m6Doc Then
            _title = CType(cnx, m6Doc).Descripción
        ElseIf TypeOf cnx Is m6Text Then
            _title = CType(cnx, m6Text).Descripción
        ElseIf TypeOf cnx Is m6Gauge Then
            _title = CType(cnx, m6Gauge).Descripción
        End If
        Return _title
    End Function

    ''' <summary>
    ''' Returns "" for control types not listed. With that name, CargarCampos' lookup in
    ''' `_Tabla.Columns` finds nothing and the control is skipped.
    ''' </summary>
    Private Shared Function Column_LinkDB(cnx As Control) As String
        Dim _name As String = ""
        If TypeOf cnx Is m6Check Then
            _name = CType(cnx, m6Check).LinkDB
        ElseIf TypeOf cnx Is m6Picture Then
            _name = CType(cnx, m6Picture).LinkDB
        ElseIf TypeOf cnx Is m6Link Then
            _name = CType(cnx, m6Link).LinkDB
        ElseIf TypeOf cnx Is m6Doc Then
            _name = CType(cnx, m6Doc).LinkDB
        ElseIf TypeOf cnx Is m6Text Then
            _name = CType(cnx, m6Text).LinkDB
        ElseIf TypeOf cnx Is m6Gauge Then
            _name = CType(cnx, m6Gauge).LinkDB
        End If
        Return _name
    End Function

    ''' <summary>
    ''' Reverse lookup from a displayed description to its database column name. The first match
    ''' wins, and the result is "" when no control has that description.
    ''' </summary>
    Private Function Column_LinkDB(sColumna As String) As String
        Dim _name As String = ""
        For Each cnx As Control In _Columns
            If TypeOf cnx Is m6Check Then
                With CType(cnx, m6Check)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            ElseIf TypeOf cnx Is m6Picture Then
                With CType(cnx, m6Picture)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            ElseIf TypeOf cnx Is m6Link Then
                With CType(cnx, m6Link)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            ElseIf TypeOf cnx Is m6Doc Then
                With CType(cnx, m6Doc)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            ElseIf TypeOf cnx Is m6Text Then
                With CType(cnx, m6Text)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            ElseIf TypeOf cnx Is m6Gauge Then
                With CType(cnx, m6Gauge)
                    If .Descripción = sColumna Then _name = .LinkDB : Exit For
                End With
            End If
        Next
        Return _name
    End Function

    ''' <summary>
    ''' Builds a mask of the form "alignment·format" for a column, for example "Right·#,##0.00".
    ''' Pictures instead return the bare codes "F" or "I", which xmlBody uses to choose an image
    ''' cell. The result is "" when no control matches or the mask type is unknown.
    ''' </summary>
    Private Function Column_Mask(sColumna As String) As String
        Dim _frmt As String = ""
        For Each cnx As Control In _Columns
            If TypeOf cnx Is m6Check Then
                ' "√" is not a number format: xmlTableCell turns it into an expression that prints
                ' a check mark when the field is true and nothing otherwise.
                If CType(cnx, m6Check).LinkDB = sColumna Then _frmt = "Center·√" : Exit For
            ElseIf TypeOf cnx Is m6Picture Then
                With CType(cnx, m6Picture)
                    ' "F" selects an external image whose path comes from the field; "I" selects
                    ' an image stored in the field itself.
                    If .LinkDB = sColumna Then _frmt = IIf(.AParams(m6Picture.eParámetros.File) = "S", "F", "I") : Exit For
                End With
            ElseIf TypeOf cnx Is m6Link Then
                If CType(cnx, m6Link).LinkDB = sColumna Then _frmt = "Center" : Exit For
            ElseIf TypeOf cnx Is m6Doc Then
                If CType(cnx, m6Doc).LinkDB = sColumna Then _frmt = "" : Exit For
            ElseIf TypeOf cnx Is m6Text Then
                With CType(cnx, m6Text)
                    If .LinkDB = sColumna Then
                        ' InFormat is set around the assignment, and the mask is fetched from
                        ' M6Global only when it exists, so that Máscara is refreshed from the
                        ' global variable before MáscaraTipo and the decimals are read.
                        If Not String.IsNullOrEmpty(.MáscaraLinkDB) Then
                            .InFormat = True
                            If Not IsNothing(_Mdi.M6Global) Then
                                .Máscara = _Mdi.M6Global.VariableGet(.MáscaraLinkDB, False)
                            End If
                            .InFormat = False
                        End If
                        Select Case .MáscaraTipo
                            ' Zero-padded to the control's size. Tamaño 5 gives "Right·00000",
                            ' which prints 42 as 00042.
                            Case "0" : _frmt = "Right·" & New String("0", .Tamaño)
                            ' MáscaraDecimales 2 gives "Right·#,##0.00", and 0 gives
                            ' "Right·#,##0". The "M" case adds a space and the symbol, so 0
                            ' decimals with symbol "€" gives "Right·#,##0 €".
                            Case "N" : _frmt = If(.MáscaraDecimales = 0, "Right·#,##0", "Right·#,##0." & New String("0", .MáscaraDecimales))
                            Case "M" : _frmt = If(.MáscaraDecimales = 0, "Right·#,##0 " & .MáscaraSímbolo, "Right·#,##0." & New String("0", .MáscaraDecimales) & " " & .MáscaraSímbolo)
                            Case "C" : _frmt = "Center·√"
                            Case "D" : _frmt = "Right·d"
                            Case "G" : _frmt = "Right·G"
                            Case "H" : _frmt = "Right·hh:mm:ss"
                            Case "%" : _frmt = "Right·#,##0.00"
                            ' An unknown mask type leaves the result empty. The cell then gets no
                            ' alignment or Format element and shows the raw field value.
                            Case Else : Exit For
                        End Select
                        Exit For
                    End If
                End With
            ElseIf TypeOf cnx Is m6Gauge Then
                If CType(cnx, m6Gauge).LinkDB = sColumna Then _frmt = "" : Exit For
            End If
        Next
        Return _frmt
    End Function

    ''' <summary>
    ''' Wraps the concatenated definition in a StringReader, the form LoadReportDefinition accepts.
    ''' The order is header, body, page header, datasets.
    ''' </summary>
    Private Function CrearReportMemoryString() As System.IO.StringReader

        Return New System.IO.StringReader(Me.xmlConexion & Me.xmlBody & Me.xmlPageHeader & Me.xmlDataset)

    End Function

    ''' <summary>
    ''' Parses one filter condition without its field name, such as "&gt;= 'abc'". With sTipo
    ''' "Operador" it returns the report operator name, for example "GreaterThanOrEqual". With any
    ''' other sTipo it returns the value with the quotes removed, for example "abc". Parentheses are
    ''' ignored throughout.
    ''' </summary>
    Private Shared Function TipoFiltro(sTipo As String, _Filtro As String) As String
        Dim sPart As String = ""
        Dim sTexto As String = ""
        Dim lOperator As Boolean = False
        Dim lLiteral As Boolean = False

        For Each c As Char In _Filtro

            Select Case c
                Case "(", ")" : Continue For
                ' Quotes only toggle literal mode and are never copied, so a space inside a quoted
                ' value is kept. "= 'New York'" yields "New York".
                Case Chr(39) : lLiteral = Not lLiteral
                Case " "
                    ' In operator mode the first space ends the operator word. "like 'A*'" stops
                    ' after "like", which Operador maps to "Like".
                    If sTipo = "Operador" Then
                        lOperator = True
                        sPart = Operador(sTexto)
                        Exit For
                    Else
                        ' Outside quotes, a space discards the text gathered so far. The operator
                        ' word before the value is dropped this way, and only the final token
                        ' survives.
                        If lLiteral Then sTexto += " " Else sTexto = ""
                    End If

                Case "<", ">", "="
                    sTexto += c : lOperator = True

                Case Else
                    ' The first ordinary character after operator symbols ends the operator. "=5"
                    ' therefore still gives "Equal" in operator mode, and the value "5" in value
                    ' mode.
                    If lOperator Then
                        If sTipo = "Operador" Then
                            sPart = Operador(sTexto)
                            Exit For
                        Else
                            lOperator = False : sTexto = ""
                        End If
                    End If
                    sTexto += c
            End Select
        Next

        ' If the loop ended while the operator flag was still set, as in operator mode, sPart
        ' already holds the operator and is kept. Otherwise the gathered text is returned as the
        ' value.
        If Not lOperator Then sPart = sTexto.Replace("'", "")
        Return sPart
    End Function

    ''' <summary>
    ''' Every item in `lst` is cast to CheckBox, which holds because CargarCampos adds nothing else.
    ''' </summary>
    Private Sub Marcar(lMarcar As Boolean)
        For idx As Integer = 0 To lst.Items.Count - 1
            CType(lst.Items(idx), System.Windows.Controls.CheckBox).IsChecked = lMarcar
        Next
    End Sub

    ''' <summary>
    ''' Maps SQL-style comparison operators to report filter operator names without regard to case.
    ''' Anything unrecognised passes through unchanged.
    ''' </summary>
    Private Shared Function Operador(sOperador As String) As String
        Dim sTemporal As String
        Select Case sOperador.ToLower
            Case "like" : sTemporal = "Like"
            Case "=" : sTemporal = "Equal"
            Case "!=", "<>" : sTemporal = "NotEqual"
            Case ">" : sTemporal = "GreaterThan"
            Case ">=" : sTemporal = "GreaterThanOrEqual"
            Case "<" : sTemporal = "LessThan"
            Case "<=" : sTemporal = "LessThanOrEqual"
            Case "in" : sTemporal = "In"

            Case Else : sTemporal = sOperador
        End Select
        Return sTemporal
    End Function

    ''' <summary>
    ''' Shares 26 cm among the checked columns in proportion to their width weights. Weights 32, 80
    ''' and 48 sum to 160 and give 5.2 cm, 13 cm and 7.8 cm. The result matches the table's 26 cm
    ''' width.
    ''' </summary>
    Private Function xmlAnchoColumnas() As String
        Const _ANCHO_MAXIMO As Integer = 26
        Dim sXml As String = ""
        Dim nTotalAncho As Single = 0
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            ' The first pass totals the weights of the checked columns. The second pass needs this
            ' total to turn each weight into a share.
            If itm.IsChecked Then nTotalAncho += Column_Ancho(Column_Control(itm.Tag.ToString))
        Next
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            If itm.IsChecked Then
                Dim nAncho As Integer = Column_Ancho(Column_Control(itm.Tag.ToString))
                ' The division is done in floating point, so shares are fractional centimetres
                ' rather than truncated integers.
                sXml &= xmlColumns((_ANCHO_MAXIMO * nAncho) / nTotalAncho)
            End If
        Next
        Return sXml
    End Function

    ''' <summary>
    ''' Emits one table bound to the "Consulta" dataset. The footer, detail and header rows and the
    ''' column list each loop over the checked items in the same order, so every row has exactly one
    ''' cell per declared column.
    ''' </summary>
    Private Function xmlBody() As String
        Dim strBody As String = "<Body>" & vbCrLf & "<ColumnSpacing>1cm</ColumnSpacing>" & vbCrLf & "<ReportItems>" & vbCrLf

        'Table
        strBody += "<Table Name=" & Comillas & "table1" & Comillas & ">" & vbCrLf
        'filtros
        If Not String.IsNullOrEmpty(_Filtro) Then
            ' Conditions are split only on the exact uppercase " AND " with surrounding spaces.
            ' "Nombre like 'A%' AND Edad > 30" becomes two filters, and OR is not split.
            Dim sTextoAux As String = _Filtro.Replace(" AND ", "^")
            Dim arrFiltros As String() = sTextoAux.Split("^"c)

            strBody += "<Filters>" & vbCrLf
            For Each sTextoAux In arrFiltros
                ' Each condition must contain a space after its field name, because the text
                ' before the first space becomes the field and the rest goes to TipoFiltro.
                Dim nIndexEspacio As Integer = sTextoAux.IndexOf(" "c)
                strBody += "  <Filter>" & vbCrLf
                Dim sAux As String = "Fields!" & sTextoAux.Substring(0, nIndexEspacio) & ".value"
                ' Rewrites a converted field into a report expression.
                ' "convert(Codigo,'System.String')" becomes "Cstr(Fields!Codigo.value)" after the
                ' two replacements.
                If sTextoAux.IndexOf("convert") <> -1 Then
                    sAux = Replace(sTextoAux.Substring(0, nIndexEspacio), "convert(", "Cstr(Fields!")
                    sAux = Replace(sAux, ",'System.String'", ".value")
                End If
                strBody += "    <FilterExpression>=" & sAux & "</FilterExpression>" & vbCrLf
                strBody += "    <Operator>" & TipoFiltro("Operador", sTextoAux.Substring(nIndexEspacio + 1)) & "</Operator>" & vbCrLf
                strBody += "    <FilterValues>" & vbCrLf
                ' For Like, the SQL wildcards % and _ become the report's * and ?, before TipoFiltro
                ' strips the quotes.
                Dim sValor As String = sTextoAux.Substring(nIndexEspacio + 1)
                If TipoFiltro("Operador", sValor) = "Like" Then sValor = sValor.Replace("%", "*").Replace("_", "?")
                ' Escape turns characters such as < and & into entities, so a filter value cannot
                ' break the XML.
                strBody += "      <FilterValue>" & System.Security.SecurityElement.Escape(TipoFiltro("Valor", sValor)) & "</FilterValue>" & vbCrLf
                strBody += "    </FilterValues>" & vbCrLf
                strBody += "  </Filter>" & vbCrLf
            Next
            strBody += "</Filters>" & vbCrLf
        End If

        'Pie
        strBody += "<Footer>" & vbCrLf & "<TableRows>" & vbCrLf & "<TableRow>" & vbCrLf & "<TableCells>" & vbCrLf

        'Recorrido del listado de columnas
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            ' Footer cells are empty, type 3. They exist only so the footer row has as many cells
            ' as there are columns.
            If itm.IsChecked Then strBody &= Me.xmlTableCell(itm.Tag.ToString, 3)
        Next

        strBody &= "</TableCells>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "</TableRow>" & vbCrLf & "</TableRows>" & vbCrLf & "</Footer>" & vbCrLf
        strBody &= "<Left>0.5cm</Left>" & vbCrLf

        strBody &= "<DataSetName>Consulta</DataSetName>" & vbCrLf

        strBody &= "<Top>0.2cm</Top>" & vbCrLf & "<ZIndex>2</ZIndex>" & vbCrLf & "<Width>26cm</Width>" & vbCrLf

        'Detalle
        strBody &= "<Details>" & vbCrLf & "<TableRows>" & vbCrLf & "<TableRow>" & vbCrLf & "<TableCells>" & vbCrLf

        'Recorrido listado de columnas
        Dim sLinkDB As String
        ' The mask code decides the cell kind: "I" is a database image, "F" an external image, and
        ' anything else a formatted textbox.
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            If itm.IsChecked Then
                sLinkDB = itm.Tag.ToString()
                Select Case Column_Mask(sLinkDB)
                    Case "I" : strBody &= Me.xmlTableCell_Image(sLinkDB, 2, sLinkDB)
                    Case "F" : strBody &= Me.xmlTableCell_File(sLinkDB, 2, sLinkDB)
                    Case Else : strBody &= Me.xmlTableCell(sLinkDB, 2, sLinkDB)
                End Select
            End If
        Next

        strBody &= "</TableCells>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "</TableRow>" & vbCrLf & "</TableRows>" & vbCrLf

        'ordenar
        If Not String.IsNullOrEmpty(_Sort) Then
            ' A single sort key on the detail rows. Its Direction is copied verbatim from AscDesc,
            ' so that value must be a direction name the report schema accepts.
            strBody += "<Sorting>" & vbCrLf
            strBody += "  <SortBy>" & vbCrLf
            strBody += "    <SortExpression>=Fields!" & _Sort & ".value</SortExpression>" & vbCrLf
            strBody += "    <Direction>" & _AscDesc & "</Direction>" & vbCrLf
            strBody += "  </SortBy>" & vbCrLf
            strBody += "</Sorting>" & vbCrLf
        End If

        strBody &= "</Details>" & vbCrLf

        'Cabecera 
        strBody &= "<Header>" & vbCrLf & "<TableRows>" & vbCrLf & "<TableRow>" & vbCrLf & "<TableCells>" & vbCrLf

        ' Header cells show each column's title as a literal value, using the same title lookup as
        ' the checkbox captions.
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            If itm.IsChecked Then
                sLinkDB = itm.Tag.ToString()
                Dim cnx As Control = Column_Control(sLinkDB)
                strBody &= Me.xmlTableCell(sLinkDB, 1, Column_Título(cnx, sLinkDB))
            End If
        Next

        strBody &= "</TableCells>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "</TableRow>" & vbCrLf & "</TableRows>" & vbCrLf & "<RepeatOnNewPage>true</RepeatOnNewPage>" & vbCrLf & "</Header>" & vbCrLf

        'Columnas
        strBody += "<TableColumns>" & vbCrLf
        ' Column widths come last in the table, after the rows whose cell counts they must match.
        strBody += Me.xmlAnchoColumnas
        strBody += "</TableColumns>" & vbCrLf

        'Final del Table
        strBody += "<Height>1.50794cm</Height>" & vbCrLf & "</Table>" & vbCrLf

        'Final del Report Items
        strBody += "</ReportItems>" & vbCrLf

        strBody += "<Height>3.5cm</Height>" & vbCrLf & "</Body>" & vbCrLf

        Return strBody
    End Function

    ''' <summary>
    ''' Opens the Report element, declares a data source with the connection string, and sets the
    ''' margins and the page size. The page is wider than it is tall, which fits the 26 cm table
    ''' plus its left offset. The Report element is left open for the fragments that follow.
    ''' </summary>
    Private Function xmlConexion() As String
        Dim strHeader As String = "<?xml version=" + Comillas + "1.0" + Comillas
        strHeader += " encoding=" + Comillas + "utf-8" + Comillas + "?>" & vbCrLf

        'Inicio del report
        strHeader += "<Report xmlns=" & Comillas & "http://schemas.microsoft.com/sqlserver/reporting/2005/01/reportdefinition" & Comillas
        strHeader += " xmlns:rd=" & Comillas & "http://schemas.microsoft.com/SQLServer/reporting/reportdesigner" & Comillas & ">" & vbCrLf

        'Connection String
        strHeader += "<DataSources>" + vbCrLf + "<DataSource Name=" + Comillas + "Consulta" + Comillas + ">" & vbCrLf & "<ConnectionProperties> " & vbCrLf
        ' The DataProvider is declared as SQL, but in local processing mode the rows come from the
        ' ReportDataSource attached in btnPrinter_Click.
        strHeader += "<ConnectString>" & _Connexió & "</ConnectString>" & vbCrLf & "<DataProvider>SQL</DataProvider>" & vbCrLf & "</ConnectionProperties>" & vbCrLf
        strHeader += "<rd:DataSourceID>59131d6f-1f99-4069-a5e7-8113ba5fe48e</rd:DataSourceID>" & vbCrLf & "</DataSource>" & vbCrLf & "</DataSources>" & vbCrLf

        'Márgenes y tamaño de la página
        strHeader += "<BottomMargin>1.0cm</BottomMargin>" + vbCrLf
        strHeader += "<RightMargin>1.0cm</RightMargin>" + vbCrLf

        strHeader += "<PageWidth>11.69in</PageWidth>" & vbCrLf & "<PageHeight>8.27in</PageHeight>" & vbCrLf & "<rd:DrawGrid>true</rd:DrawGrid>" & vbCrLf
        strHeader += "<InteractiveWidth>11.69in</InteractiveWidth>" & vbCrLf & "<InteractiveHeight>8.27in</InteractiveHeight>" & vbCrLf & "<rd:GridSpacing>0.25cm</rd:GridSpacing>" & vbCrLf & "<rd:SnapToGrid>true</rd:SnapToGrid> "

        Return strHeader
    End Function

    ''' <summary>
    ''' Formats one column width in centimetres for the TableColumns list.
    ''' </summary>
    Private Shared Function xmlColumns(ByVal nAncho As Single) As String
        ' Single.ToString follows the current culture, so a decimal comma is swapped for a dot:
        ' "5,2" becomes "5.2".
        Dim strWidth As String = nAncho.ToString().Replace(","c, "."c)
        Return "<TableColumn>" + vbCrLf + "<Width>" + strWidth + "cm</Width> " + vbCrLf & "</TableColumn>" & vbCrLf
    End Function

    ''' <summary>
    ''' Declares the dataset and its fields, then closes the Report element that xmlConexion opened.
    ''' The query text is empty because the data is supplied locally.
    ''' </summary>
    Private Function xmlDataset() As String
        Dim sDataset As String = "<rd:ReportID>339767d6-86fd-4ee1-a346-d4bb843eb94e</rd:ReportID> " & vbCrLf & "<LeftMargin>1.0cm</LeftMargin> " & vbCrLf & "<DataSets>" & vbCrLf & "<DataSet Name=" & Comillas & "Consulta" & Comillas & ">" & vbCrLf
        sDataset += "<rd:DataSetInfo>" + vbCrLf
        sDataset += "<rd:TableAdapterGetDataMethod>GetData</rd:TableAdapterGetDataMethod>" & vbCrLf & "<rd:DataSetName>Consulta</rd:DataSetName>" & vbCrLf
        sDataset += "<rd:TableAdapterFillMethod>Fill</rd:TableAdapterFillMethod>" & vbCrLf & "<rd:TableAdapterName>ConsultaTableAdapter</rd:TableAdapterName>" & vbCrLf
        sDataset += "<rd:TableName>Consulta</rd:TableName>" & vbCrLf & "</rd:DataSetInfo>" & vbCrLf
        sDataset += "<Query>" & vbCrLf & "<rd:UseGenericDesigner>true</rd:UseGenericDesigner>" & vbCrLf & "<CommandText></CommandText>" & vbCrLf & "<DataSourceName>Consulta</DataSourceName>" & vbCrLf & "</Query>" & vbCrLf & "<Fields>" & vbCrLf

        ' Declares a field for every listed column, checked or not, so any Fields! reference to a
        ' listed column resolves.
        For Each itm As System.Windows.Controls.CheckBox In lst.Items
            sDataset += Me.xmlField(_Tabla.Columns.Item(itm.Tag.ToString))
        Next

        ' The es-ES language setting affects how the report renders dates and the number formats
        ' written into cells.
        sDataset += "</Fields>" & vbCrLf & "</DataSet>" & vbCrLf & "</DataSets>" & vbCrLf & "<Width>16cm</Width>" & vbCrLf & "<Language>es-ES</Language>" & vbCrLf & "<TopMargin>1.0cm</TopMargin>" & vbCrLf & "</Report>" & vbCrLf
        Return sDataset
    End Function

    ''' <summary>
    ''' The field name and the data field are both the DataColumn name, so `Fields!Name` in cell
    ''' expressions must use the same name as the table column. The type name is the full .NET type,
    ''' such as "System.String".
    ''' </summary>
    Private Function xmlField(Columna As DataColumn) As String
        Dim strXML As String = "<Field Name=" + Comillas + Columna.ColumnName + Comillas & ">" & vbCrLf
        strXML += "<rd:TypeName>" + Columna.DataType.ToString() + "</rd:TypeName>" & vbCrLf
        strXML += "<DataField>" + Columna.ColumnName + "</DataField> " & vbCrLf
        strXML += "</Field>" & vbCrLf

        Return strXML
    End Function

    ''' <summary>
    ''' Page header shown on every page. It has a title at the left, the date with page and total at
    ''' the right, a rule under them, and the raw filter text when a filter is set.
    ''' </summary>
    Private Function xmlPageHeader() As String
        Dim xmlCabecera As String = "<PageHeader>" + "<ReportItems>" + "<Line Name=" + Comillas + "line1" + Comillas + ">" + vbCrLf
        xmlCabecera += "<Left>0.5cm</Left>" & vbCrLf & "<Top>0.82937cm</Top>" & vbCrLf & "<ZIndex>1</ZIndex>" & vbCrLf & "<Width>26cm</Width>" & vbCrLf
        xmlCabecera += "<Style>" & vbCrLf & "<BorderStyle>" & vbCrLf & "<Default>Solid</Default>" & vbCrLf & "</BorderStyle>" & vbCrLf & "</Style>" & vbCrLf
        xmlCabecera += "<Height>0cm</Height>" & vbCrLf + "</Line>" + vbCrLf

        xmlCabecera += "<Textbox Name=" + Comillas + "textbox1" + Comillas + ">" & vbCrLf & "<Left>0.5cm</Left>" & vbCrLf & "<Top>0.25cm</Top>" & vbCrLf & "<rd:DefaultName>textbox1</rd:DefaultName>" & vbCrLf
        xmlCabecera += "<Width>16cm</Width>" & vbCrLf & "<Style>" & vbCrLf & "<PaddingLeft>2pt</PaddingLeft>" & vbCrLf & "<PaddingBottom>2pt</PaddingBottom>" & vbCrLf
        xmlCabecera += "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontWeight>700</FontWeight>" & vbCrLf & "<FontSize>12pt</FontSize>" & vbCrLf
        xmlCabecera += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf & "</Style>" & vbCrLf
        xmlCabecera += "<CanGrow>true</CanGrow>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "<Value>" & _Titulo & "</Value>" & vbCrLf
        xmlCabecera += "</Textbox>" & vbCrLf
        ' Starts at 16.5 cm and is 10 cm wide, so its right edge lines up with the end of the 26
        ' cm table, which starts at 0.5 cm.
        xmlCabecera += "<Textbox Name=" + Comillas + "textbox2" + Comillas + ">" & "<Left>16.5cm</Left>" & "<Top>0.25cm</Top>" & vbCrLf & "<rd:DefaultName>textbox2</rd:DefaultName>" & vbCrLf
        xmlCabecera += "<Width>10cm</Width>" & vbCrLf & "<Style>" & vbCrLf & "<PaddingLeft>2pt</PaddingLeft>" & vbCrLf & "<PaddingBottom>2pt</PaddingBottom>" & vbCrLf
        xmlCabecera += "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontWeight>700</FontWeight>" & vbCrLf & "<FontSize>10pt</FontSize>" & vbCrLf
        xmlCabecera += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf & "<TextAlign>Right</TextAlign>" & vbCrLf & "</Style>" & vbCrLf
        ' &amp; is the escaped & of the report expression. It renders the date and time, three
        ' spaces, then page and total, as in "3/12".
        xmlCabecera += "<CanGrow>true</CanGrow>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "<Value>=cstr(Now) &amp; " & Comillas & "   " & Comillas & " &amp; cstr(Globals!PageNumber) &amp; " & Comillas & "/" & Comillas & " &amp;  cstr(Globals!TotalPages)</Value>" & vbCrLf & "</Textbox>" & vbCrLf

        ' The filter is shown as typed, escaped for XML, so the printout records which rows were
        ' selected.
        If Not String.IsNullOrEmpty(_Filtro) Then
            xmlCabecera += "<Textbox Name=" + Comillas + "textbox3" + Comillas + ">" & vbCrLf
            xmlCabecera += "<Left>0.5cm</Left>" & vbCrLf & "<Top>1.25cm</Top>" & vbCrLf & "<rd:DefaultName>textbox3</rd:DefaultName>" & vbCrLf & "<Width>26cm</Width>" & vbCrLf
            xmlCabecera += "<Style>" & vbCrLf & "<PaddingLeft>2pt</PaddingLeft>" & vbCrLf & "<PaddingBottom>2pt</PaddingBottom>" & vbCrLf & "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontWeight>400</FontWeight>" & vbCrLf & "<FontSize>8pt</FontSize>" & vbCrLf
            xmlCabecera += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf & "</Style>" & vbCrLf
            xmlCabecera += "<CanGrow>true</CanGrow>" & vbCrLf & "<Height>0.50265cm</Height>" & vbCrLf & "<Value>" & System.Security.SecurityElement.Escape(_Filtro) & "</Value>" & vbCrLf & "</Textbox>" & vbCrLf
        End If

        xmlCabecera += "</ReportItems>" & vbCrLf & "<Height>1.0cm</Height>" & vbCrLf & "<PrintOnLastPage>true</PrintOnLastPage>" & vbCrLf & "<PrintOnFirstPage>true</PrintOnFirstPage>" & vbCrLf & "</PageHeader>" & vbCrLf

        Return xmlCabecera
    End Function

    ''' <summary>
    ''' Builds one table cell. nTipo 1 is a header with a bottom border and literal text. nTipo 2 is
    ''' a detail row bound to the field named by sValue, with alternating shading. nTipo 3 is an
    ''' empty footer. The textbox name "txt"+column+"_"+type keeps names distinct across the three
    ''' rows.
    ''' </summary>
    Private Function xmlTableCell(ByVal sColumna As String, ByVal nTipo As Integer, Optional ByVal sValue As String = "") As String
        Dim xmlLinea As String
        Dim sCampo As String = sColumna
        Dim sMáscara As String = Column_Mask(sColumna)
        Dim sAlineación As String = Rutinas.TreuVar(sMáscara, 1, "·"c)
        Dim sFormato As String = Rutinas.TreuVar(sMáscara, 2, "·"c)

        ' Image codes carry no alignment. An empty format also matches, because every string
        ' contains the empty string, so masks without a format part get no TextAlign either.
        If "IF".Contains(sFormato) Then sAlineación = ""

        xmlLinea = "<TableCell>" + vbCrLf + "<ReportItems>" & vbCrLf & _
                   "<Textbox Name=" + Comillas + "txt" + sCampo + "_" + nTipo.ToString + Comillas + ">" & vbCrLf & "<rd:DefaultName>txt" + sCampo + "_" + nTipo.ToString + "</rd:DefaultName>" & vbCrLf & "<Style>" & vbCrLf

        ' Only the header row gets the bottom border, which separates the titles from the data.
        If nTipo = 1 Then xmlLinea += "<BorderStyle>" & vbCrLf & "<Bottom>Solid</Bottom>" & vbCrLf & "</BorderStyle>" & vbCrLf

        If Not String.IsNullOrEmpty(sAlineación) Then xmlLinea += "<TextAlign>" + sAlineación + "</TextAlign>" + vbCrLf
        xmlLinea += "<PaddingLeft>2pt</PaddingLeft> " & vbCrLf & "<PaddingBottom>2pt</PaddingBottom>" & vbCrLf

        Select Case nTipo
            Case 1
                xmlLinea += "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontSize>6pt</FontSize> " & vbCrLf
                xmlLinea += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf & "</Style>" & vbCrLf
                xmlLinea += "<CanGrow>true</CanGrow>" & vbCrLf
                xmlLinea += "<Value>" & sValue & "</Value>" & vbCrLf

            Case 2
                ' RowNumber Mod 2 is nonzero on odd rows, so rows 1, 3, 5 are white and rows 2, 4
                ' are Gainsboro.
                xmlLinea += "<BackgroundColor>=iif(RowNumber(Nothing) Mod 2, " + Comillas + "#ffffff" + Comillas + ", " + Comillas + "Gainsboro" + Comillas + ")</BackgroundColor>" & vbCrLf
                xmlLinea += "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontSize>8pt</FontSize> " & vbCrLf
                xmlLinea += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf
                ' The format is written as a quoted string expression, for example ="#,##0.00".
                ' The check-mark code is excluded because it is handled in the value instead.
                If Not String.IsNullOrEmpty(sFormato) And sFormato <> "√" Then xmlLinea += "<Format>=" + Comillas + sFormato + Comillas + "</Format>" + vbCrLf

                xmlLinea += "</Style>" & vbCrLf & "<CanGrow>true</CanGrow>" & vbCrLf
                ' For check columns the field must evaluate as a Boolean. True prints "√" and
                ' False prints an empty string.
                If sFormato = "√" Then
                    xmlLinea += "<Value>=iif(Fields!" + sValue + ".Value," + Comillas + sFormato + Comillas + "," + Comillas + Comillas + ")</Value>" + vbCrLf
                Else
                    xmlLinea += "<Value>=Fields!" + sValue + ".Value</Value>" + vbCrLf
                End If

            Case 3
                xmlLinea += "<FontFamily>" & _Fuente & "</FontFamily>" & vbCrLf & "<FontSize>6pt</FontSize> " & vbCrLf
                xmlLinea += "<PaddingRight>2pt</PaddingRight>" & vbCrLf & "<PaddingTop>2pt</PaddingTop>" & vbCrLf & "</Style>" & vbCrLf
                xmlLinea += "<CanGrow>true</CanGrow>" & vbCrLf
                ' An empty value keeps the footer cell present but blank.
                xmlLinea += "<Value />" & vbCrLf

        End Select

        xmlLinea += "</Textbox>" & vbCrLf & "</ReportItems>" & vbCrLf & "</TableCell>" & vbCrLf

        Return xmlLinea
    End Function

    ''' <summary>
    ''' Image cell for pictures whose bytes are stored in the field. The Database source with a JPEG
    ''' MIME type means the field value is rendered as image data, scaled proportionally to fit the
    ''' cell.
    ''' </summary>
    Private Function xmlTableCell_Image(ByVal sColumna As String, ByVal nTipo As Short, Optional ByVal sValue As String = "") As String
        Dim sXmlLinea As String
        Dim sCampo As String = sColumna

        sXmlLinea = "<TableCell>" + vbCrLf + "<ReportItems>" & vbCrLf

        sXmlLinea += "<Image Name=" + Comillas + "img" + sCampo + "_" + nTipo.ToString() + Comillas + ">" + vbCrLf + _
                     "<Sizing>FitProportional</Sizing>" & vbCrLf & "<MIMEType>image/jpeg</MIMEType>" & vbCrLf & "<Source>Database</Source>" & vbCrLf & "<Style>" & vbCrLf

        sXmlLinea += "<BackgroundColor>=iif(RowNumber(Nothing) Mod 2, " + Comillas + "#ffffff" + Comillas + ", " + Comillas + "Gainsboro" + Comillas + ")</BackgroundColor>" & vbCrLf
        sXmlLinea += "</Style>" + vbCrLf + "<Value>=Fields!" + sValue + ".Value</Value>" & vbCrLf & "</Image>" & vbCrLf

        sXmlLinea += "</ReportItems>" & vbCrLf & "</TableCell>" & vbCrLf

        Return sXmlLinea
    End Function

    ''' <summary>
    ''' Image cell for pictures stored as files. The External source takes the image location from
    ''' the field value, and it only renders because btnPrinter_Click enables external images.
    ''' </summary>
    Private Function xmlTableCell_File(ByVal sColumna As String, ByVal nTipo As Short, Optional ByVal sValue As String = "") As String
        Dim sXmlLinea As String
        Dim sCampo As String = sColumna

        sXmlLinea = "<TableCell>" + vbCrLf + "<ReportItems>" & vbCrLf

        sXmlLinea += "<Image Name=" + Comillas + "img" + sCampo + "_" + nTipo.ToString() + Comillas + ">" + vbCrLf + _
                     "<Sizing>FitProportional</Sizing>" & vbCrLf & "<Source>External</Source>" & vbCrLf & "<Style>" & vbCrLf

        sXmlLinea += "<BackgroundColor>=iif(RowNumber(Nothing) Mod 2, " + Comillas + "#ffffff" + Comillas + ", " + Comillas + "Gainsboro" + Comillas + ")</BackgroundColor>" & vbCrLf
        sXmlLinea += "</Style>" + vbCrLf + "<Value>=Fields!" + sValue + ".Value</Value>" & vbCrLf & "</Image>" & vbCrLf

        sXmlLinea += "</ReportItems>" & vbCrLf & "</TableCell>" & vbCrLf

        Return sXmlLinea
    End Function
End Class
