' Fills every control of a maintenance form from one server read, then decides which control
' receives the initial focus. Mostrar reads a table for the given object name. If the table has a
' row, each control in _m6cns takes its value from the matching column of the first row, and falls
' back to global variables and defaults when that column is absent. If there is no row, controls
' take only globals and defaults. Grids, charts and schedules fetch further tables through
' _m6.Conexión, and after most of these reads the global "m6LoginResult" is checked: any value
' other than "0" hands over to Acció("LogOutToken") and abandons the rest of the load. Finally
' _CnPrimer, TextEnCurs and _CnFocus are set, or Mdi._Box.Primer on Tipus "B" forms, and focus is
' placed.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml
Imports DevExpress.Xpf.Editors
Imports Dralefen.Datos.Datos
Imports Dralefen.Datos

Partial Friend Class cFrmMantenimiento
    Inherits cFrm
    ''' <summary>
    ''' Loads the record named by sObjetoDB into the form's controls and picks the control to focus.
    ''' An empty sObjetoDB is still passed to DeSPaTable, and it also makes bEditablePerDef True, so
    ''' every control becomes editable. The method returns early whenever a login check fails. In
    ''' that case it neither sets focus nor shows the scroll area.
    ''' </summary>
    Private Sub Mostrar(Optional sObjetoDB As String = "")
        ' Only the first row of this table is ever used. A table with zero rows sends the method
        ' into the branch that fills controls from global variables and defaults only.
        Dim oTable As DataTable = _m6.Conexión.DeSPaTable(sObjetoDB)
        ' True when no object name was given or the form type Tipus is "P" or "L". It is the whole
        ' editability of controls whose Descripción starts with "#", and it is OR-ed into the
        ' editability of all others. Example: sObjetoDB = "X" and Tipus = "F" give False, so only
        ' a non-empty _Acció can then make a plain control editable.
        Dim bEditablePerDef As Boolean = String.IsNullOrEmpty(sObjetoDB) Or Tipus = "P"c Or Tipus = "L"c
        ' Holds the upper-cased default text while a check box's default is matched against the
        ' accepted true words.
        Dim t As String

        'Control d'inicialitzacio
        Dim CnTmp As UserControl = Nothing

        ' The main read above has already run, so this check catches a failed login from it before
        ' any control is touched. On failure the form is left exactly as it was.
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
            Acció("LogOutToken")
            Exit Sub
        End If

        'Netejem
        Doc = Nothing
        'rwButton de Documents
        Mdi.tbh.ButtonEnabled("DOC", False)
        Mdi.tbv.ButtonEnabled("DOC", False)

        'Camp a focalitzar Quan tota carrega
        _CnPrimer = Nothing

        If oTable.Rows.Count > 0 Then
            ' Marks that a record was read; the branch for an empty table sets NoDefinit instead.
            EstatForm = eEstatForm.Llegir
            Dim dRow As DataRow = oTable.Rows(0)
            ' The XML text of m6XmlDoc is parsed into an XmlDocument and then read into a fresh
            ' DataSet, which becomes Doc. LoadXml throws on text that is not well-formed XML, and
            ' this method does not catch it.
            If oTable.Columns.Contains("m6XmlDoc") Then
                Dim doc1 As New XmlDocument
                Doc = New DataSet()
                doc1.LoadXml(CStr(dRow("m6XmlDoc")))
                Doc.ReadXml(New XmlNodeReader(doc1))
                'rwButton de Documents
                Mdi.tbh.ButtonEnabled("DOC", Not IsNothing(Doc))
                Mdi.tbv.ButtonEnabled("DOC", Not IsNothing(Doc))
            End If

            ' Controls are visited in the order of _m6cns. That order decides which control
            ' becomes _CnPrimer and CnTmp, because each is taken only while it is still Nothing.
            ' Kinds with an empty branch, such as m6FreeGrid, m6GPS, m6MensajeM6 and m6Timer, are
            ' left untouched.
            For Each Ctl As UserControl In _m6cns
                If TypeOf Ctl Is m6Button Then '1
                    Dim oButton As m6Button = CType(Ctl, m6Button)
                    ' A button with no LinkDB, or whose LinkDB names no column of the row, keeps
                    ' its current image.
                    If Not String.IsNullOrEmpty(oButton.LinkDB) Then
                        If oTable.Columns.Contains(oButton.LinkDB) Then
                            ' A DBNull clears the image. Any other value is cast to a byte array
                            ' and wrapped in a MemoryStream for Imagen.
                            If IsDBNull(dRow(oButton.LinkDB)) Then
                                oButton.Imagen = Nothing
                            Else
                                Dim aImagen() As Byte = CType(dRow(oButton.LinkDB), Byte())
                                oButton.Imagen = New MemoryStream(aImagen)
                            End If
                        End If
                    End If
                    oButton = Nothing
                ElseIf TypeOf Ctl Is m6Calendar Then '2
                    Dim oCalendar As m6Calendar = CType(Ctl, m6Calendar)
                    If Not String.IsNullOrEmpty(oCalendar.LinkDB) Then
                        ' Three sources in falling priority: the row's column when it exists, then
                        ' a global variable of the same name when VarSet is on, then the Defecto
                        ' expression.
                        If oTable.Columns.Contains(oCalendar.LinkDB) Then 'existeix
                            ' Only a non-null value that IsDate accepts replaces Fecha. Otherwise
                            ' the calendar keeps the date it already had.
                            If Not IsDBNull(dRow(oCalendar.LinkDB)) Then
                                If IsDate(dRow(oCalendar.LinkDB)) Then
                                    oCalendar.Fecha = CDate(dRow(oCalendar.LinkDB))
                                End If
                            End If
                        Else 'no existeix
                            ' bDif records that the global variable supplied a valid date, which
                            ' blocks the default. If the global is empty or not a date, bDif stays
                            ' False and a default that IsDate accepts is applied. If the global is
                            ' a valid date, ValorDefecto is never called.
                            Dim bDif As Boolean = False
                            If oCalendar.VarSet Then
                                Dim sDat As String = _m6.Conexión.M6Global.VariableGet(oCalendar.LinkDB)
                                If IsDate(sDat) Then
                                    bDif = True
                                    oCalendar.Fecha = CDate(sDat)
                                End If
                            End If
                            If Not String.IsNullOrEmpty(oCalendar.Defecto) And Not bDif Then
                                Dim data As String = _m6.ValorDefecto(oCalendar.Defecto)
                                If IsDate(data) Then
                                    oCalendar.Fecha = CDate(data)
                                End If
                            End If
                        End If
                    End If
                    oCalendar = Nothing
                ElseIf TypeOf Ctl Is m6CalendarA Then '10
                    Dim oCalendarA As m6CalendarA = CType(Ctl, m6CalendarA)
                    If Not String.IsNullOrEmpty(oCalendarA.LinkDB) Then
                        ' Same priority as the date calendar, but Año is a plain string and is not
                        ' validated. A DBNull column leaves Año unchanged.
                        If oTable.Columns.Contains(oCalendarA.LinkDB) Then 'existeix
                            If Not IsDBNull(dRow(oCalendarA.LinkDB)) Then
                                oCalendarA.Año = CStr(dRow(oCalendarA.LinkDB))
                            End If
                        Else 'no existeix
                            If oCalendarA.VarSet Then
                                oCalendarA.Año = _m6.Conexión.M6Global.VariableGet(oCalendarA.LinkDB)
                            End If
                            ' The default fills in whenever Año is still empty after the global
                            ' read, so an empty global variable also falls through to Defecto.
                            If Not String.IsNullOrEmpty(oCalendarA.Defecto) And String.IsNullOrEmpty(oCalendarA.Año) Then
                                oCalendarA.Año = _m6.ValorDefecto(oCalendarA.Defecto)
                            End If
                        End If
                    End If
                    oCalendarA = Nothing
                ElseIf TypeOf Ctl Is m6Check Then '3
                    Dim oCheck As m6Check = CType(Ctl, m6Check)
                    With oCheck
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' With the column present, DBNull means unchecked and anything else
                            ' goes through CBool, which throws for text it cannot convert.
                            If oTable.Columns.Contains(.LinkDB) Then
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Check = False
                                Else
                                    .Check = CBool(dRow(.LinkDB))
                                End If
                            Else 'no existeix
                                ' With the column absent and VarSet on, the global variable
                                ' decides, and an empty one means unchecked. Without VarSet, the
                                ' Defecto expression decides.
                                If .VarSet Then
                                    Dim st As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                    If String.IsNullOrEmpty(st) Then
                                        .Check = False
                                    Else
                                        .Check = CBool(st)
                                    End If
                                Else 'VarSet
                                    ' The default's result is upper-cased and compared against a
                                    ' fixed list of true words. Example: "si" becomes "SI" and
                                    ' checks the box, while "no" or an empty result leaves it
                                    ' unchecked.
                                    t = _m6.ValorDefecto(.Defecto).ToUpper
                                    Select Case t
                                        Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                            .Check = True
                                        Case Else
                                            .Check = False
                                    End Select
                                End If 'VarSet
                            End If 'Existeix o no
                        End If 'LinkDB
                        ' Controls whose Descripción starts with "#" are editable only through
                        ' bEditablePerDef, while others are also editable whenever _Acció is
                        ' non-empty. Example: with _Acció = "Editar" and bEditablePerDef False, a
                        ' "#Total" box is read-only while a "Total" box is editable.
                        If oCheck.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'oCheck

                    ' _CnPrimer takes the first check box that is visible, enabled and editable.
                    ' CnTmp takes the first visible one that is enabled, or on a Tipus "B" form
                    ' any visible one, even if read-only.
                    If IsNothing(_CnPrimer) AndAlso oCheck.Visibility = Visibility.Visible And oCheck.M6Enabled And oCheck.Editable Then
                        _CnPrimer = oCheck
                    End If
                    If IsNothing(CnTmp) AndAlso oCheck.Visibility = Visibility.Visible And (oCheck.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oCheck
                    End If

                    oCheck = Nothing
                ElseIf TypeOf Ctl Is m6CheckList Then '4
                    Dim oCheckList As m6CheckList = CType(Ctl, m6CheckList)
                    With oCheckList
                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                ' The row's value, or "" for DBNull, is stored as a connection
                                ' variable under LinkDB before the element list is fetched below.
                                ' When VarSet is on, it is stored as a global variable as well.
                                _m6.Conexión.VariableSet(.LinkDB, If(IsDBNull(dRow(.LinkDB)), "", CStr(dRow(.LinkDB))))
                                If .VarSet Then
                                    VariableSetGlobal(.LinkDB, If(IsDBNull(dRow(.LinkDB)), "", CStr(dRow(.LinkDB))))
                                End If
                            Else 'no existeix
                                ' Without a matching column, only a non-empty Defecto sets Value,
                                ' and the connection variable is left as it was.
                                If Not String.IsNullOrEmpty(oCheckList.Defecto) Then
                                    oCheckList.Value = _m6.ValorDefecto(oCheckList.Defecto)
                                End If
                            End If
                        End If
                        ' The current selection is cleared except during the "Editar" action,
                        ' which keeps it.
                        If _Acció <> "Editar" Then .ClearSel()
                        ' The element list comes from the object named by the LinkDBSel parameter
                        ' and is fetched after the selection variable above has been set.
                        .Elementos = _m6.Conexión.DeSPaTable(oCheckList(m6CheckList.eParámetros.LinkDBSel))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then 'Token caducat, refer el login
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If oCheckList.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'oCheckList

                    If IsNothing(_CnPrimer) AndAlso oCheckList.Visibility = Visibility.Visible And oCheckList.M6Enabled And oCheckList.Editable Then
                        _CnPrimer = oCheckList
                    End If
                    If IsNothing(CnTmp) AndAlso oCheckList.Visibility = Visibility.Visible And (oCheckList.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oCheckList
                    End If

                    oCheckList = Nothing
                ElseIf TypeOf Ctl Is m6CrossGrid Then '15
                    Dim oCrossGrid As m6CrossGrid = CType(Ctl, m6CrossGrid)
                    With oCrossGrid
                        ' Four tables are read in turn, for columns, rows, elements and menu, each
                        ' from the object named by its parameter. The login result is checked only
                        ' after the first of these reads.
                        .Cols = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableCols))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        .Rows = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableRows))
                        .Elements = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableElements))
                        .Menú = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableMenú))
                    End With 'oCrossGrid
                    oCrossGrid = Nothing
                ElseIf TypeOf Ctl Is m6DataRW Then '17
                    Dim oDataRW As m6DataRW = CType(Ctl, m6DataRW)
                    ' Every action defined for the linked form is examined, not just the first.
                    ' M6LEC loads the table and stores the object name in Descripción, M6INS and
                    ' M6DEL turn on insert and delete, and M6UPD changes nothing. The flags are
                    ' only ever set to True here. If several M6LEC actions exist, each one reloads
                    ' the table and the last one wins.
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oDataRW.LinkForm)

                    For Each A As Datos.Accion In acciones
                        Select Case A.Accion
                            Case "M6LEC"
                                Dim obj As String = A.ObjetoDB
                                oDataRW.Descripción = obj
                                oDataRW.Table = _m6.Conexión.DeSPaTable(obj)
                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                    Acció("LogOutToken")
                                    Exit Sub
                                End If
                            Case "M6INS"
                                oDataRW.ValidInsert = True
                            Case "M6DEL"
                                oDataRW.ValidDelete = True
                            Case "M6UPD"
                        End Select
                    Next

                    ' Data grids qualify for CnTmp whenever they are visible, with no enabled
                    ' test, and they never become _CnPrimer.
                    If IsNothing(CnTmp) AndAlso oDataRW.Visibility = Visibility.Visible Then
                        CnTmp = oDataRW
                    End If

                ElseIf TypeOf Ctl Is m6Doc Then '17
                    Dim oDoc As m6Doc = CType(Ctl, m6Doc)
                    If Not String.IsNullOrEmpty(oDoc.LinkDB) Then
                        ' The document text lives in a column named LinkDB followed by "$"; for a
                        ' LinkDB of "Contrato" the column is "Contrato$". A missing column leaves
                        ' the document as it was, while an empty LinkDB clears it.
                        If oTable.Columns.Contains(oDoc.LinkDB & "$") Then
                            If IsDBNull(dRow(oDoc.LinkDB & "$")) Then
                                oDoc.Imagen = Nothing
                                oDoc.Documento = ""
                            Else
                                oDoc.Imagen = Nothing
                                oDoc.Documento = CStr(dRow(oDoc.LinkDB & "$"))
                            End If
                        End If
                    Else
                        oDoc.Imagen = Nothing
                        oDoc.Documento = ""
                    End If
                    ' Reset after loading so that the load itself does not count as a user change.
                    oDoc.DataModificado = False

                    With oDoc
                        If oDoc.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'oDoc

                    oDoc = Nothing
                ElseIf TypeOf Ctl Is m6Draw Then '18
                    Dim oDraw As m6Draw = CType(Ctl, m6Draw)
                    If Not String.IsNullOrEmpty(oDraw.LinkDB) Then
                        If oTable.Columns.Contains(oDraw.LinkDB) Then 'existeix
                            If IsDBNull(dRow(oDraw.LinkDB)) Then
                                oDraw.Imagen = Nothing
                            Else
                                ' A value that is not a byte array is dropped without notice, and
                                ' Imagen is cleared.
                                Try
                                    Dim aImagen() As Byte = CType(dRow(oDraw.LinkDB), Byte())
                                    oDraw.Imagen = New MemoryStream(aImagen)
                                Catch ex As Exception
                                    oDraw.Imagen = Nothing
                                End Try
                            End If
                        Else 'no existeix
                            ' With the column absent and VarSet on, the image comes from the
                            ' global image store under LinkDB. Otherwise it is left unchanged.
                            If oDraw.VarSet Then
                                oDraw.Imagen = _m6.Conexión.M6Global.ImageGet(oDraw.LinkDB)
                            End If
                        End If
                    End If

                    With oDraw
                        If oDraw.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'oDraw

                    oDraw = Nothing
                ElseIf TypeOf Ctl Is m6DropPanel Then '18
                    Dim oDropPanel As m6DropPanel = CType(Ctl, m6DropPanel)
                    ' Column definitions come from the object named by LinkDBColumns.
                    ' LlegirColumnsDropPanel runs only after that table is set and the login check
                    ' has passed.
                    oDropPanel.Table = _m6.Conexión.DeSPaTable(oDropPanel(m6DropPanel.eParámetros.LinkDBColumns))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    LlegirColumnsDropPanel(oDropPanel)
                ElseIf TypeOf Ctl Is m6EditGrid Then '17
                    Dim g1 As m6EditGrid = CType(Ctl, m6EditGrid)
                    ' Auxiliary tables, one for each grid column that names a BDD object, are
                    ' gathered into one DataSet, and each is renamed after its column control's
                    ' LinkDB. DataSet.Tables.Add rejects a second table with the same name, so two
                    ' columns whose controls share a LinkDB throw here.
                    Dim DS As New DataSet
                    'Definim les taules auxiliars, una per camp
                    For Each xCol As m6DataColumn In g1.Columns
                        If Not String.IsNullOrEmpty(xCol.BDD) Then
                            Dim Taula As DataTable = _m6.Conexión.DeSPaTable(xCol.BDD)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                                Exit Sub
                            End If
                            Taula.TableName = xCol.Control.LinkDB
                            DS.Tables.Add(Taula)
                        End If
                    Next xCol
                    ' TableAux is assigned before the main data, read from the M6LEC parameter, is
                    ' loaded into Table.
                    g1.TableAux = DS
                    'Dades
                    g1.Table = _m6.Conexión.DeSPaTable(g1.AParams(m6EditGrid.eParámetros.M6LEC))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                    If IsNothing(CnTmp) AndAlso g1.Visibility = Visibility.Visible Then
                        CnTmp = g1
                    End If

                ElseIf TypeOf Ctl Is m6FreeGrid Then '23
                ElseIf TypeOf Ctl Is m6Gadget Then '26
                    Dim oGadget As m6Gadget = CType(Ctl, m6Gadget)
                    ' Gadgets, Gantt charts and graphs each load one table from the object named
                    ' in their own parameter (BDD, LinkDBSel or LinkDBLec) and take nothing from
                    ' the row.
                    oGadget.Table = _m6.Conexión.DeSPaTable(oGadget(m6Gadget.eParámetros.BDD))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Gantt Then '27
                    Dim oGantt As m6Gantt = CType(Ctl, m6Gantt)
                    oGantt.Table = _m6.Conexión.DeSPaTable(oGantt(m6Gantt.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctl Is m6Gauge Then '28
                    Dim oGauge As m6Gauge = CType(Ctl, m6Gauge)
                    If Not String.IsNullOrEmpty(oGauge.LinkDB) Then
                        If oTable.Columns.Contains(oGauge.LinkDB) Then 'existeix
                            If IsDBNull(dRow(oGauge.LinkDB)) Then
                                ' DBNull shows as "0", and other values are turned into text and
                                ' trimmed. A missing column leaves the gauge unchanged.
                                oGauge.Value = "0"
                            Else
                                oGauge.Value = Trim(CStr(dRow(oGauge.LinkDB)))
                            End If
                        End If
                    End If
                    oGauge = Nothing
                ElseIf TypeOf Ctl Is m6GPS Then '31
                ElseIf TypeOf Ctl Is m6Graph Then '30
                    Dim oGraph As m6Graph = CType(Ctl, m6Graph)
                    oGraph.Table = _m6.Conexión.DeSPaTable(oGraph(m6Graph.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Html Then '33
                    Dim oHtml As m6Html = CType(Ctl, m6Html)

                    With oHtml
                        ' Editable is set here and set again below by the "#" rule, which gives
                        ' the final value.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Texto = ""
                                Else
                                    .Texto = Trim(CStr(dRow(.LinkDB)))
                                End If
                            Else 'no existeix
                                ' Without a column, the default is used only while Texto is still
                                ' empty, so text already in the control is kept.
                                If Not String.IsNullOrEmpty(oHtml.Defecto) AndAlso String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(oHtml.Defecto)
                                End If
                            End If 'OK o ko
                        End If 'Hi ha contingut

                        If oHtml.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'oHtml

                    If IsNothing(_CnPrimer) AndAlso oHtml.Visibility = Visibility.Visible And oHtml.M6Enabled And oHtml.Editable Then
                        _CnPrimer = oHtml
                    End If
                    If IsNothing(CnTmp) AndAlso oHtml.Visibility = Visibility.Visible And (oHtml.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oHtml
                    End If

                    oHtml = Nothing
                ElseIf TypeOf Ctl Is m6Grid2 Then '35
                    Dim oGrid2 As m6Grid2 = CType(Ctl, m6Grid2)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oGrid2.LinkForm)
                    ' Only the first M6LEC action of the linked form is used. When there is none,
                    ' the grid keeps its data and no login check is made.
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        ' Master-detail grids receive a whole DataSet through DeSPaDataset, and
                        ' other grids a single table.
                        If oGrid2.IsMasterDetail Then
                            oGrid2.DS = _m6.Conexión.DeSPaDataset(obj)
                        Else
                            oGrid2.Table = _m6.Conexión.DeSPaTable(obj)
                        End If

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso oGrid2.Visibility = Visibility.Visible Then
                        CnTmp = oGrid2
                    End If

                ElseIf TypeOf Ctl Is m6Grid2Card Then '40
                    Dim oGrid2Card As m6Grid2Card = CType(Ctl, m6Grid2Card)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oGrid2Card.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        oGrid2Card.Table = _m6.Conexión.DeSPaTable(obj)

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso oGrid2Card.Visibility = Visibility.Visible Then
                        CnTmp = oGrid2Card
                    End If

                ElseIf TypeOf Ctl Is m6TGrid Then '47
                    Dim oTGrid As m6TGrid = CType(Ctl, m6TGrid)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oTGrid.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        ' The filter is read before Table is replaced and, when non-empty, applied
                        ' again with Filtrar afterwards, so the newly loaded rows are shown under
                        ' the same filter.
                        Dim filtro As String = oTGrid.Filtro
                        oTGrid.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If Not String.IsNullOrEmpty(filtro) Then
                            oTGrid.Filtrar(filtro)
                        End If

                    End If

                    If IsNothing(CnTmp) AndAlso oTGrid.Visibility = Visibility.Visible Then
                        CnTmp = oTGrid
                    End If

                ElseIf TypeOf Ctl Is m6Link Then '48
                    Dim oLink As m6Link = CType(Ctl, m6Link)
                    ' Only a numeric column value is used. CInt rounds it to an Integer with ties
                    ' going to the even number (2.5 becomes 2, 3.5 becomes 4), and Estado receives
                    ' the result. Any exception from the conversion or from Estado is swallowed,
                    ' and the link keeps its state.
                    If Not String.IsNullOrEmpty(oLink.LinkDB) AndAlso oTable.Columns.Contains(oLink.LinkDB) Then
                        If IsNumeric(dRow(oLink.LinkDB)) Then
                            Try
                                Dim estado As Integer = CInt(dRow(oLink.LinkDB))
                                oLink.Estado(estado)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    oLink = Nothing
                ElseIf TypeOf Ctl Is m6Mapa Then '49
                    Dim oMapa As m6Mapa = CType(Ctl, m6Mapa)
                    With oMapa
                        ' The row's value, or "" for DBNull, is stored as a connection variable
                        ' under LinkDB before the map table is read from LinkDBLec.
                        If Not String.IsNullOrEmpty(.LinkDB) AndAlso oTable.Columns.Contains(.LinkDB) Then
                            If IsDBNull(dRow(.LinkDB)) Then
                                _m6.Conexión.VariableSet(.LinkDB, "")
                            Else
                                _m6.Conexión.VariableSet(.LinkDB, CStr(dRow(.LinkDB)))
                            End If
                        End If

                        .Table = _m6.Conexión.DeSPaTable(oMapa(m6Mapa.eParámetros.LinkDBLec))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End With

                ElseIf TypeOf Ctl Is m6MensajeM6 Then '51
                ElseIf TypeOf Ctl Is m6Picture Then '53
                    Dim oPicture As m6Picture = CType(Ctl, m6Picture)
                    If Not String.IsNullOrEmpty(oPicture.LinkDB) Then
                        If oTable.Columns.Contains(oPicture.LinkDB) Then 'existeix
                            If IsDBNull(dRow(oPicture.LinkDB)) Then
                                ' The picture's parameters choose one of three forms. With Color
                                ' set to "S" it stores an Integer colour, with File set to "S" a
                                ' file string, and otherwise image bytes. Color is tested first,
                                ' so it wins when both are "S". A DBNull resets the chosen form to
                                ' 0 or Nothing.
                                If oPicture(m6Picture.eParámetros.Color) = "S" Then
                                    oPicture.ColorImagen = 0
                                ElseIf oPicture(m6Picture.eParámetros.File) = "S" Then
                                    oPicture.FileImagen = Nothing
                                Else
                                    oPicture.Imagen = Nothing
                                End If
                            Else
                                If oPicture(m6Picture.eParámetros.Color) = "S" Then
                                    ' The colour form converts the column value with CInt. The
                                    ' file form stores the text as it is.
                                    oPicture.ColorImagen = CInt(dRow(oPicture.LinkDB))
                                ElseIf oPicture(m6Picture.eParámetros.File) = "S" Then
                                    oPicture.FileImagen = CStr(dRow(oPicture.LinkDB))
                                Else
                                    Try
                                        Dim aImagen() As Byte = CType(dRow(oPicture.LinkDB), Byte())
                                        oPicture.Imagen = New MemoryStream(aImagen)
                                    Catch ex As Exception
                                        oPicture.Imagen = Nothing
                                    End Try
                                End If
                            End If
                        Else 'no existeix
                            ' With the column absent, only VarSet loads anything. Colour and file
                            ' come from a global variable, where an empty value means 0 or
                            ' Nothing, and the image comes from the global image store.
                            If oPicture.VarSet Then
                                If oPicture(m6Picture.eParámetros.Color) = "S" Then
                                    If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB)) Then
                                        oPicture.ColorImagen = 0
                                    Else
                                        oPicture.ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB))
                                    End If
                                ElseIf oPicture(m6Picture.eParámetros.File) = "S" Then
                                    If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB)) Then
                                        oPicture.FileImagen = Nothing
                                    Else
                                        oPicture.FileImagen = CStr(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB))
                                    End If
                                Else
                                    oPicture.Imagen = _m6.Conexión.M6Global.ImageGet(oPicture.LinkDB)
                                End If
                            End If
                        End If
                    End If

                    With oPicture
                        If oPicture.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'oPicture

                    oPicture = Nothing
                ElseIf TypeOf Ctl Is m6Pdf Then '38
                    Dim oPdf As m6Pdf = CType(Ctl, m6Pdf)
                    ' The PDF's document comes from its own Documento parameter, never from the
                    ' row.
                    oPdf.Documento = oPdf(m6Pdf.eParámetros.Documento)
                ElseIf TypeOf Ctl Is m6PortCom Then '66
                    Dim oPortCom As m6PortCom = CType(Ctl, m6PortCom)
                    With oPortCom
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' A present column sets PortName, with "" for DBNull. With the column
                            ' absent, a non-empty global variable is used when VarSet is on, and
                            ' Defecto then applies while PortNameTmp is still empty.
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .PortName = ""
                                Else
                                    .PortName = CStr(dRow(.LinkDB))
                                End If
                            Else 'no existeix
                                Dim sKey As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                If .VarSet And Not String.IsNullOrEmpty(sKey) Then
                                    .PortName = sKey
                                End If
                                'Posem el valor per defecte
                                If Not String.IsNullOrEmpty(.Defecto) AndAlso String.IsNullOrEmpty(.PortNameTmp) Then
                                    .PortName = _m6.ValorDefecto(.Defecto)

                                End If
                            End If
                        End If
                    End With 'oPortCom
                    oPortCom = Nothing
                ElseIf TypeOf Ctl Is m6Schedulle Then '67
                    Dim oSchedulle As m6Schedulle = CType(Ctl, m6Schedulle)
                    ' Four tables load in a fixed order: types, states, resources and then the
                    ' main table. Each read is followed by a login check, so a failure stops
                    ' before the later reads.
                    oSchedulle.TableTipos = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDTypes))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.TableEstados = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDStatus))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.TableRecursos = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDResources))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.Table = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Text Then '46
                    Dim oText As m6Text = CType(Ctl, m6Text)
                    With oText
                        ' Editable is set before the text and recomputed after it, and the later
                        ' value stands.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            ' Text from the row is trimmed, and DBNull shows as "".
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Texto = ""
                                Else
                                    .Texto = Trim(CStr(dRow(.LinkDB)))
                                End If
                            Else 'no existeix
                                ' With the column absent and VarSet on, the global variable is the
                                ' starting text. Defecto replaces the text when it is empty or a
                                ' number equal to zero. Example: a global "0.00" passes IsNumeric
                                ' and Val gives 0, so the default is shown; "abc" or "12" is kept.
                                If .VarSet Then
                                    .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                    If Not String.IsNullOrEmpty(.Defecto) Then
                                        If String.IsNullOrEmpty(.Texto) Then
                                            .Texto = _m6.ValorDefecto(.Defecto)
                                        ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                            .Texto = _m6.ValorDefecto(.Defecto)
                                        End If
                                    End If
                                Else
                                    ' Without VarSet the text starts empty, so a non-empty Defecto
                                    ' always supplies it.
                                    .Texto = ""
                                    If Not String.IsNullOrEmpty(.Defecto) Then
                                        If String.IsNullOrEmpty(.Texto) Then
                                            .Texto = _m6.ValorDefecto(.Defecto)
                                        ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                            .Texto = _m6.ValorDefecto(.Defecto)
                                        End If
                                    End If
                                End If
                            End If 'OK o ko
                        End If 'Hi ha contingut
                        ' A code field (Código) is treated like a "#" control: it is editable only
                        ' through bEditablePerDef, whatever _Acció is.
                        If .Código Or oText.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                        ' On Tipus "I" forms, the text's editor is cast to the DevExpress
                        ' ButtonEdit and all its buttons are removed.
                        If Tipus = "I"c Then
                            CType(.tbkD, ButtonEdit).Buttons.Clear()
                        End If
                    End With 'oText

                    If IsNothing(_CnPrimer) AndAlso oText.Visibility = Visibility.Visible And oText.M6Enabled And oText.Editable Then
                        _CnPrimer = oText
                    End If
                    If IsNothing(CnTmp) AndAlso oText.Visibility = Visibility.Visible And (oText.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oText
                    End If

                    oText = Nothing
                ElseIf TypeOf Ctl Is m6Timer Then '50
                End If
            Next Ctl
        Else
            'No hi ha registre a llegir
            EstatForm = eEstatForm.NoDefinit

            ' With no row, controls are filled only from global variables and defaults. Controls
            ' that read only from the row, such as m6Button and m6Link, are left untouched.
            For Each Ctrl As UserControl In _m6cns
                If TypeOf Ctrl Is m6Button Then '1
                ElseIf TypeOf Ctrl Is m6Calendar Then '2
                    ' Same global-then-default order as when the column is missing in the row
                    ' branch.
                    Dim oCalendar As m6Calendar = CType(Ctrl, m6Calendar)
                    Dim bDif As Boolean = False
                    If oCalendar.VarSet Then
                        Dim sDat As String = _m6.Conexión.M6Global.VariableGet(oCalendar.LinkDB)
                        If IsDate(sDat) Then
                            bDif = True
                            oCalendar.Fecha = CDate(sDat)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(oCalendar.Defecto) And Not bDif Then
                        Dim data As String = _m6.ValorDefecto(oCalendar.Defecto)
                        If IsDate(data) Then
                            oCalendar.Fecha = CDate(data)
                        End If
                    End If
                    oCalendar = Nothing
                ElseIf TypeOf Ctrl Is m6CalendarA Then '10
                    Dim oCalendarA As m6CalendarA = CType(Ctrl, m6CalendarA)
                    If oCalendarA.VarSet Then
                        oCalendarA.Año = _m6.Conexión.M6Global.VariableGet(oCalendarA.LinkDB)
                    End If
                    If Not String.IsNullOrEmpty(oCalendarA.Defecto) And String.IsNullOrEmpty(oCalendarA.Año) Then
                        oCalendarA.Año = _m6.ValorDefecto(oCalendarA.Defecto)
                    End If
                    oCalendarA = Nothing
                ElseIf TypeOf Ctrl Is m6Check Then '3
                    Dim oCheck As m6Check = CType(Ctrl, m6Check)
                    With oCheck
                        ' In this branch the "#" prefix is not consulted: every check box gets the
                        ' plain rule of a non-empty _Acció or bEditablePerDef.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' data keeps the global text, and the default is applied only when
                            ' that text stays empty. If the global text cannot be converted, the
                            ' Catch unchecks the box. Because data is then non-empty, the default
                            ' is skipped.
                            Dim data As String = ""
                            If .VarSet Then
                                Try
                                    data = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                    If Not String.IsNullOrEmpty(data) Then
                                        .Check = CBool(_m6.Conexión.M6Global.VariableGet(.LinkDB))
                                    End If
                                Catch ex As Exception
                                    .Check = False
                                End Try
                            End If
                            If String.IsNullOrEmpty(data) Then
                                t = _m6.ValorDefecto(.Defecto).ToUpper
                                Select Case t
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        .Check = True
                                    Case Else
                                        .Check = False
                                End Select
                            End If
                        End If
                    End With 'oCheck

                    If IsNothing(_CnPrimer) AndAlso oCheck.Visibility = Visibility.Visible And oCheck.M6Enabled And oCheck.Editable Then
                        _CnPrimer = oCheck
                    End If
                    If IsNothing(CnTmp) AndAlso oCheck.Visibility = Visibility.Visible And (oCheck.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oCheck
                    End If

                    oCheck = Nothing
                ElseIf TypeOf Ctrl Is m6CheckList Then '4
                    Dim oCheckList As m6CheckList = CType(Ctrl, m6CheckList)
                    ' The global value is read before the element list is loaded but is assigned
                    ' to Value only afterwards. An empty value falls back to Defecto.
                    Dim x As String = ""
                    With oCheckList
                        If oCheckList.VarSet Then
                            x = _m6.Conexión.M6Global.VariableGet(oCheckList.LinkDB)
                        End If
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        .Elementos = _m6.Conexión.DeSPaTable(oCheckList(m6CheckList.eParámetros.LinkDBSel))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then 'Token caducat, refer el login
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        If String.IsNullOrEmpty(x) Then
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                .Value = _m6.ValorDefecto(oCheckList.Defecto)
                            End If
                        Else
                            .Value = x
                        End If

                    End With 'oCheckList

                    If IsNothing(_CnPrimer) AndAlso oCheckList.Visibility = Visibility.Visible And oCheckList.M6Enabled And oCheckList.Editable Then
                        _CnPrimer = oCheckList
                    End If
                    If IsNothing(CnTmp) AndAlso oCheckList.Visibility = Visibility.Visible And (oCheckList.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oCheckList
                    End If

                    oCheckList = Nothing
                ElseIf TypeOf Ctrl Is m6CrossGrid Then '15
                    Dim oCrossGrid As m6CrossGrid = CType(Ctrl, m6CrossGrid)
                    With oCrossGrid
                        .Cols = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableCols))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        .Rows = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableRows))
                        .Elements = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableElements))
                        .Menú = _m6.Conexión.DeSPaTable(oCrossGrid(m6CrossGrid.eParámetros.TableMenú))
                    End With 'oCrossGrid
                    oCrossGrid = Nothing
                ElseIf TypeOf Ctrl Is m6DataRW Then '17
                    Dim oDataRW As m6DataRW = CType(Ctrl, m6DataRW)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oDataRW.LinkForm)

                    For Each A As Datos.Accion In acciones
                        Select Case A.Accion
                            Case "M6LEC"
                                Dim obj As String = A.ObjetoDB
                                oDataRW.Descripción = obj
                                oDataRW.Table = _m6.Conexión.DeSPaTable(obj)
                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                    Acció("LogOutToken")
                                    Exit Sub
                                End If
                            Case "M6INS"
                                oDataRW.ValidInsert = True
                            Case "M6DEL"
                                oDataRW.ValidDelete = True
                            Case "M6UPD"
                        End Select
                    Next

                    If IsNothing(CnTmp) AndAlso oDataRW.Visibility = Visibility.Visible Then
                        CnTmp = oDataRW
                    End If

                ElseIf TypeOf Ctrl Is m6Doc Then '17
                    Dim oDoc As m6Doc = CType(Ctrl, m6Doc)
                    With oDoc
                        ' With a LinkDB, the document and image are cleared and DataModificado is
                        ' reset, since there is no row to read from.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            .Imagen = Nothing
                            .Documento = ""
                            .DataModificado = False
                        End If
                    End With 'oDoc
                    oDoc = Nothing
                ElseIf TypeOf Ctrl Is m6Draw Then '18
                    Dim oDraw As m6Draw = CType(Ctrl, m6Draw)
                    With oDraw
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        ' With VarSet, the image comes from the global store even when LinkDB is
                        ' empty. Otherwise only a control with a LinkDB is cleared.
                        If .VarSet Then
                            .Imagen = _m6.Conexión.M6Global.ImageGet(.LinkDB)
                        Else
                            If Not String.IsNullOrEmpty(.LinkDB) Then
                                .Imagen = Nothing
                            End If
                        End If
                    End With 'oDraw
                    oDraw = Nothing
                ElseIf TypeOf Ctrl Is m6DropPanel Then '18
                    Dim oDropPanel As m6DropPanel = CType(Ctrl, m6DropPanel)
                    oDropPanel.Table = _m6.Conexión.DeSPaTable(oDropPanel(m6DropPanel.eParámetros.LinkDBColumns))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    LlegirColumnsDropPanel(oDropPanel)
                ElseIf TypeOf Ctrl Is m6EditGrid Then '17
                    Dim g1 As m6EditGrid = CType(Ctrl, m6EditGrid)
                    Dim DS As New DataSet
                    'Definim les taules auxiliars, una per camp
                    For Each xCol As m6DataColumn In g1.Columns
                        If Not String.IsNullOrEmpty(xCol.BDD) Then
                            Dim Taula As DataTable = _m6.Conexión.DeSPaTable(xCol.BDD)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                                Exit Sub
                            End If
                            Taula.TableName = xCol.Control.LinkDB
                            DS.Tables.Add(Taula)
                        End If
                    Next xCol
                    g1.TableAux = DS
                    'Dades
                    g1.Table = _m6.Conexión.DeSPaTable(g1.AParams(m6EditGrid.eParámetros.M6LEC))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                    If IsNothing(CnTmp) AndAlso g1.Visibility = Visibility.Visible Then
                        CnTmp = g1
                    End If

                ElseIf TypeOf Ctrl Is m6FreeGrid Then '23
                ElseIf TypeOf Ctrl Is m6Gadget Then '26
                    Dim oGadget As m6Gadget = CType(Ctrl, m6Gadget)
                    oGadget.Table = _m6.Conexión.DeSPaTable(oGadget(m6Gadget.eParámetros.BDD))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctrl Is m6Gantt Then '27
                    Dim oGantt As m6Gantt = CType(Ctrl, m6Gantt)
                    oGantt.Table = _m6.Conexión.DeSPaTable(oGantt(m6Gantt.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Gauge Then '28
                    Dim oGauge As m6Gauge = CType(Ctrl, m6Gauge)
                    If Not String.IsNullOrEmpty(oGauge.LinkDB) Then
                        ' A linked gauge shows "0" when there is no row. An unlinked one keeps its
                        ' value.
                        oGauge.Value = "0"
                    End If
                    oGauge = Nothing
                ElseIf TypeOf Ctrl Is m6GPS Then '31
                ElseIf TypeOf Ctrl Is m6Graph Then '30
                    Dim oGraph As m6Graph = CType(Ctrl, m6Graph)
                    oGraph.Table = _m6.Conexión.DeSPaTable(oGraph(m6Graph.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Html Then '33
                    Dim oHtml As m6Html = CType(Ctrl, m6Html)
                    With oHtml
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            'Sempre es buit en no estar definit
                            .Texto = ""
                            ' The default is then applied on top of the cleared text whenever
                            ' Defecto is non-empty.
                            If Not String.IsNullOrEmpty(oHtml.Defecto) AndAlso String.IsNullOrEmpty(.Texto) Then
                                .Texto = _m6.ValorDefecto(oHtml.Defecto)
                            End If
                        End If 'Hi ha contingut
                    End With 'oHtml

                    If IsNothing(_CnPrimer) AndAlso oHtml.Visibility = Visibility.Visible And oHtml.M6Enabled And oHtml.Editable Then
                        _CnPrimer = oHtml
                    End If
                    If IsNothing(CnTmp) AndAlso oHtml.Visibility = Visibility.Visible And (oHtml.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oHtml
                    End If

                    oHtml = Nothing
                ElseIf TypeOf Ctrl Is m6Grid2 Then '35
                    Dim oGrid2 As m6Grid2 = CType(Ctrl, m6Grid2)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oGrid2.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        If oGrid2.IsMasterDetail Then
                            oGrid2.DS = _m6.Conexión.DeSPaDataset(obj)
                        Else
                            oGrid2.Table = _m6.Conexión.DeSPaTable(obj)
                        End If

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso oGrid2.Visibility = Visibility.Visible Then
                        CnTmp = oGrid2
                    End If

                ElseIf TypeOf Ctrl Is m6Grid2Card Then '40
                    Dim oGrid2Card As m6Grid2Card = CType(Ctrl, m6Grid2Card)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oGrid2Card.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        oGrid2Card.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso oGrid2Card.Visibility = Visibility.Visible Then
                        CnTmp = oGrid2Card
                    End If

                ElseIf TypeOf Ctrl Is m6TGrid Then '47
                    Dim oTGrid As m6TGrid = CType(Ctrl, m6TGrid)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(oTGrid.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        Dim filtro As String = oTGrid.Filtro
                        oTGrid.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If Not String.IsNullOrEmpty(filtro) Then
                            oTGrid.Filtrar(filtro)
                        End If

                    End If

                    If IsNothing(CnTmp) AndAlso oTGrid.Visibility = Visibility.Visible Then
                        CnTmp = oTGrid
                    End If

                ElseIf TypeOf Ctrl Is m6Link Then '48
                ElseIf TypeOf Ctrl Is m6Mapa Then '49
                    ' Unlike the row branch, no connection variable is set before the map table is
                    ' read.
                    Dim oMapa As m6Mapa = CType(Ctrl, m6Mapa)
                    oMapa.Table = _m6.Conexión.DeSPaTable(oMapa(m6Mapa.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctrl Is m6MensajeM6 Then '51
                ElseIf TypeOf Ctrl Is m6Picture Then '53
                    Dim oPicture As m6Picture = CType(Ctrl, m6Picture)
                    With oPicture
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        ' With VarSet, the picture comes from globals in the form chosen by the
                        ' Color and File parameters. Without it, a linked picture is reset to 0 or
                        ' Nothing.
                        If .VarSet Then
                            If oPicture(m6Picture.eParámetros.Color) = "S" Then
                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB)) Then
                                    oPicture.ColorImagen = 0
                                Else
                                    oPicture.ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB))
                                End If
                            ElseIf oPicture(m6Picture.eParámetros.File) = "S" Then
                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB)) Then
                                    oPicture.FileImagen = Nothing
                                Else
                                    oPicture.FileImagen = CStr(_m6.Conexión.M6Global.VariableGet(oPicture.LinkDB))
                                End If
                            Else
                                oPicture.Imagen = _m6.Conexión.M6Global.ImageGet(oPicture.LinkDB)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(oPicture.LinkDB) Then
                                If oPicture(m6Picture.eParámetros.Color) = "S" Then
                                    oPicture.ColorImagen = 0
                                ElseIf oPicture(m6Picture.eParámetros.File) = "S" Then
                                    oPicture.FileImagen = Nothing
                                Else
                                    oPicture.Imagen = Nothing
                                End If
                            End If
                        End If
                    End With 'oPicture

                    oPicture = Nothing
                ElseIf TypeOf Ctrl Is m6Pdf Then '38
                    Dim oPdf As m6Pdf = CType(Ctrl, m6Pdf)
                    oPdf.Documento = oPdf(m6Pdf.eParámetros.Documento)
                ElseIf TypeOf Ctrl Is m6PortCom Then '66
                    Dim oPortCom As m6PortCom = CType(Ctrl, m6PortCom)
                    With oPortCom
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' Without a row, only the global variable and Defecto can set
                            ' PortName.
                            Dim sKey As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                            If .VarSet And Not String.IsNullOrEmpty(sKey) Then
                                .PortName = sKey
                            End If
                            'Posem el valor per defecte
                            If Not String.IsNullOrEmpty(.Defecto) AndAlso String.IsNullOrEmpty(.PortNameTmp) Then
                                .PortName = _m6.ValorDefecto(.Defecto)

                            End If

                        End If

                    End With 'oPortCom
                    oPortCom = Nothing

                ElseIf TypeOf Ctrl Is m6Schedulle Then '67
                    Dim oSchedulle As m6Schedulle = CType(Ctrl, m6Schedulle)
                    oSchedulle.TableTipos = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDTypes))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.TableEstados = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDStatus))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.TableRecursos = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkBDResources))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    oSchedulle.Table = _m6.Conexión.DeSPaTable(oSchedulle(m6Schedulle.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Text Then '46
                    Dim oText As m6Text = CType(Ctrl, m6Text)
                    With oText
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' The text starts from the global variable only when VarSet is on, and
                            ' from "" otherwise. The same empty-or-zero default rule then applies.
                            .Texto = If(.VarSet, _m6.Conexión.M6Global.VariableGet(.LinkDB), "")
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                If String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                End If
                            End If
                        End If
                    End With 'oText

                    If IsNothing(_CnPrimer) AndAlso oText.Visibility = Visibility.Visible And oText.M6Enabled And oText.Editable Then
                        _CnPrimer = oText
                    End If
                    If IsNothing(CnTmp) AndAlso oText.Visibility = Visibility.Visible And (oText.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = oText
                    End If

                    oText = Nothing
                ElseIf TypeOf Ctrl Is m6Timer Then '51
                End If
            Next Ctrl

        End If 'Llegir o no registre agux

        'Establim el primer contingut del formulari
        If IsNothing(_CnPrimer) Then
            ' The first editable candidate wins, and otherwise the fallback is used. On Tipus "B"
            ' forms the chosen control goes to Mdi._Box.Primer, TextEnCurs is not set, and
            ' _CnPrimer stays Nothing in the fallback case. On other forms the control becomes
            ' TextEnCurs, and a fallback is also stored in _CnPrimer.
            If Not IsNothing(CnTmp) Then
                If Tipus = "B"c Then
                    Mdi._Box.Primer = CnTmp
                Else
                    _CnPrimer = CnTmp
                    TextEnCurs = CnTmp
                End If

            End If

        Else
            'Mostrem el contingut primer assignat per valor per defecte
            If Tipus = "B"c Then
                Mdi._Box.Primer = _CnPrimer
            Else
                TextEnCurs = _CnPrimer
            End If
        End If
        ' An existing _CnFocus is kept; TextEnCurs takes its place only when it is Nothing.
        If IsNothing(_CnFocus) AndAlso Not IsNothing(TextEnCurs) Then
            _CnFocus = TextEnCurs
        End If
        ' Focus is set only when cnDefTPV is Nothing. Grid kinds focus themselves at once through
        ' MakeFocus. Any other control is focused by FocusCN, queued on the form's dispatcher at
        ' Normal priority so that it runs after the current work on the UI thread.
        If IsNothing(cnDefTPV) AndAlso Not IsNothing(_CnFocus) Then
            If TypeOf _CnFocus Is m6Grid2 Then
                CType(_CnFocus, m6Grid2).MakeFocus()
            ElseIf TypeOf _CnFocus Is m6Grid2Card Then
                CType(_CnFocus, m6Grid2Card).MakeFocus()
            ElseIf TypeOf _CnFocus Is m6DataRW Then
                CType(_CnFocus, m6DataRW).MakeFocus()
            Else
                'Ho posem en marxa una mica mes tard
                frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
            End If
        End If
        ' Reached only when no login check has aborted the load, so after a logout the scroll area
        ' keeps its previous visibility.
        _frm.scroll.Visibility = Visibility.Visible
    End Sub


End Class
