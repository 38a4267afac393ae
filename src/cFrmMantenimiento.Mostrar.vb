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
    ''' Fills every control in _m6cns from the first row returned for sObjetoDB. With no row, it
    ''' fills them from global variables and defaults instead. It then picks the first field and the
    ''' focus. An expired token at any point runs Acció("LogOutToken") and stops.
    ''' </summary>
    Private Sub Mostrar(Optional sObjetoDB As String = "")
        Dim oTable As DataTable = _m6.Conexión.DeSPaTable(sObjetoDB)
        ' True when there is no object name or Tipus is "P" or "L". Fields whose Descripción
        ' starts with "#" (and m6Text with Código) take only this value. Other fields are also
        ' editable whenever _Acció is non-empty.
        Dim bEditablePerDef As Boolean = String.IsNullOrEmpty(sObjetoDB) Or Tipus = "P"c Or Tipus = "L"c
        Dim t As String

        'Control d'inicialitzacio
        Dim CnTmp As UserControl = Nothing

        ' Any value other than "0" means the token has expired. It logs out and leaves before Doc,
        ' the DOC buttons, _CnPrimer or any control is touched.
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
            Acció("LogOutToken")
            Exit Sub
        End If

        'Netejem
        Doc = Nothing
        'rwButton de Documents
        Mdi.tbh.ButtonEnabled("DOC", False)
        ' Both DOC buttons are disabled first. They stay disabled for a record without an m6XmlDoc
        ' column and when there is no record at all. They are re-enabled only after the XML has
        ' been read into Doc.
        Mdi.tbv.ButtonEnabled("DOC", False)

        'Camp a focalitzar Quan tota carrega
        _CnPrimer = Nothing

        ' Only Rows(0) is read; further rows are ignored. _CnPrimer was cleared above, so a field
        ' chosen for a previous record never carries over.
        If oTable.Rows.Count > 0 Then
            EstatForm = eEstatForm.Llegir
            Dim dRow As DataRow = oTable.Rows(0)
            If oTable.Columns.Contains("m6XmlDoc") Then
                Dim doc1 As New XmlDocument
                Doc = New DataSet()
                ' If LoadXml throws, the exception leaves Mostrar with Doc already set to a new
                ' empty DataSet and both DOC buttons still disabled.
                doc1.LoadXml(CStr(dRow("m6XmlDoc")))
                Doc.ReadXml(New XmlNodeReader(doc1))
                'rwButton de Documents
                Mdi.tbh.ButtonEnabled("DOC", Not IsNothing(Doc))
                Mdi.tbv.ButtonEnabled("DOC", Not IsNothing(Doc))
            End If

            ' Controls are visited in _m6cns order. For _CnPrimer and CnTmp the first qualifying
            ' control wins, so reordering _m6cns changes which field gets the first position.
            For Each Ctl As UserControl In _m6cns
                ' Only a record column sets the image. With no matching column the earlier image
                ' is kept; there is no variable or default fallback here.
                If TypeOf Ctl Is m6Button Then '1
                    Dim b1 As m6Button = CType(Ctl, m6Button)
                    If Not String.IsNullOrEmpty(b1.LinkDB) Then
                        If oTable.Columns.Contains(b1.LinkDB) Then
                            If IsDBNull(dRow(b1.LinkDB)) Then
                                b1.Imagen = Nothing
                            Else
                                Dim x1() As Byte = CType(dRow(b1.LinkDB), Byte())
                                b1.Imagen = New MemoryStream(x1)
                            End If
                        End If
                    End If
                    b1 = Nothing
                ElseIf TypeOf Ctl Is m6Calendar Then '2
                    Dim b2 As m6Calendar = CType(Ctl, m6Calendar)
                    If Not String.IsNullOrEmpty(b2.LinkDB) Then
                        If oTable.Columns.Contains(b2.LinkDB) Then 'existeix
                            If Not IsDBNull(dRow(b2.LinkDB)) Then
                                ' A value that is not a date leaves Fecha unchanged rather than
                                ' clearing it.
                                If IsDate(dRow(b2.LinkDB)) Then
                                    b2.Fecha = CDate(dRow(b2.LinkDB))
                                End If
                            End If
                        Else 'no existeix
                            ' bDif records that the global variable gave a valid date, and the
                            ' default is used only when it did not. For example, a variable
                            ' holding "abc" with a Defecto set ends with the default date.
                            Dim bDif As Boolean = False
                            If b2.VarSet Then
                                Dim sDat As String = _m6.Conexión.M6Global.VariableGet(b2.LinkDB)
                                If IsDate(sDat) Then
                                    bDif = True
                                    b2.Fecha = CDate(sDat)
                                End If
                            End If
                            If Not String.IsNullOrEmpty(b2.Defecto) And Not bDif Then
                                Dim data As String = _m6.ValorDefecto(b2.Defecto)
                                If IsDate(data) Then
                                    b2.Fecha = CDate(data)
                                End If
                            End If
                        End If
                    End If
                    b2 = Nothing
                ElseIf TypeOf Ctl Is m6CalendarA Then '10
                    Dim b10 As m6CalendarA = CType(Ctl, m6CalendarA)
                    If Not String.IsNullOrEmpty(b10.LinkDB) Then
                        If oTable.Columns.Contains(b10.LinkDB) Then 'existeix
                            If Not IsDBNull(dRow(b10.LinkDB)) Then
                                b10.Año = CStr(dRow(b10.LinkDB))
                            End If
                        Else 'no existeix
                            If b10.VarSet Then
                                b10.Año = _m6.Conexión.M6Global.VariableGet(b10.LinkDB)
                            End If
                            ' The default fills Año only if Año is still empty after the variable
                            ' step. Any non-empty variable text, even one that is not a year,
                            ' blocks the default.
                            If Not String.IsNullOrEmpty(b10.Defecto) And String.IsNullOrEmpty(b10.Año) Then
                                b10.Año = _m6.ValorDefecto(b10.Defecto)
                            End If
                        End If
                    End If
                    b10 = Nothing
                ElseIf TypeOf Ctl Is m6Check Then '3
                    Dim b3 As m6Check = CType(Ctl, m6Check)
                    With b3
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If oTable.Columns.Contains(.LinkDB) Then
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Check = False
                                Else
                                    .Check = CBool(dRow(.LinkDB))
                                End If
                            Else 'no existeix
                                If .VarSet Then
                                    Dim st As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                    If String.IsNullOrEmpty(st) Then
                                        .Check = False
                                    Else
                                        ' CBool accepts "True"/"False" and numeric text ("0" is
                                        ' False, "2" is True). Any other text throws and ends
                                        ' Mostrar.
                                        .Check = CBool(st)
                                    End If
                                Else 'VarSet
                                    ' The default is compared after ToUpper, so "true", "si" and
                                    ' "Check" all tick the box. An empty or unrecognised default
                                    ' leaves it unticked. This path is taken when VarSet is False,
                                    ' not when the variable is empty.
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
                        ' A Descripción starting with "#" ignores _Acció; the field is editable
                        ' only under bEditablePerDef.
                        If b3.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'b3

                    ' _CnPrimer takes the first control that is visible, M6Enabled and Editable.
                    ' Editable must therefore be decided above, before this test.
                    If IsNothing(_CnPrimer) AndAlso b3.Visibility = Visibility.Visible And b3.M6Enabled And b3.Editable Then
                        _CnPrimer = b3
                    End If
                    ' CnTmp is the fallback. It does not require Editable, and with Tipus "B" not
                    ' even M6Enabled.
                    If IsNothing(CnTmp) AndAlso b3.Visibility = Visibility.Visible And (b3.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b3
                    End If

                    b3 = Nothing
                ElseIf TypeOf Ctl Is m6CheckList Then '4
                    Dim b4 As m6CheckList = CType(Ctl, m6CheckList)
                    With b4
                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                ' The record value goes into a connection variable named by
                                ' LinkDB, not onto the control. With VarSet it is also copied to
                                ' the global variable. The default path below writes Value
                                ' directly instead.
                                _m6.Conexión.VariableSet(.LinkDB, If(IsDBNull(dRow(.LinkDB)), "", CStr(dRow(.LinkDB))))
                                If .VarSet Then
                                    VariableSetGlobal(.LinkDB, If(IsDBNull(dRow(.LinkDB)), "", CStr(dRow(.LinkDB))))
                                End If
                            Else 'no existeix
                                If Not String.IsNullOrEmpty(b4.Defecto) Then
                                    b4.Value = _m6.ValorDefecto(b4.Defecto)
                                End If
                            End If
                        End If
                        ' Unless the action is "Editar", the previous selection is cleared before
                        ' the item list is reloaded.
                        If _Acció <> "Editar" Then .ClearSel()
                        ' Elementos is fetched through the same connection after the variable
                        ' above has been set there. Keep that order.
                        .Elementos = _m6.Conexión.DeSPaTable(b4(m6CheckList.eParámetros.LinkDBSel))
                        ' Every DeSPaTable call in this method is followed by this check. An
                        ' expiry ends Mostrar at once: controls already filled keep their new
                        ' values, later ones are untouched and the scroll area is not made
                        ' visible.
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then 'Token caducat, refer el login
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If b4.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'b4

                    If IsNothing(_CnPrimer) AndAlso b4.Visibility = Visibility.Visible And b4.M6Enabled And b4.Editable Then
                        _CnPrimer = b4
                    End If
                    If IsNothing(CnTmp) AndAlso b4.Visibility = Visibility.Visible And (b4.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b4
                    End If

                    b4 = Nothing
                ElseIf TypeOf Ctl Is m6CrossGrid Then '15
                    Dim b5 As m6CrossGrid = CType(Ctl, m6CrossGrid)
                    With b5
                        ' The token is checked once, after Cols. Rows, Elements and Menú are
                        ' loaded only if it was still valid then.
                        .Cols = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableCols))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        .Rows = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableRows))
                        .Elements = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableElements))
                        .Menú = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableMenú))
                    End With 'b5
                    b5 = Nothing
                ElseIf TypeOf Ctl Is m6DataRW Then '17
                    Dim b7 As m6DataRW = CType(Ctl, m6DataRW)
                    ' Actions of the linked form are applied in list order. M6LEC loads the table
                    ' and shows the object name as Descripción; M6INS and M6DEL switch on insert
                    ' and delete; M6UPD changes nothing. The flags are only ever set to True here,
                    ' so a form without M6INS keeps whatever ValidInsert held before.
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b7.LinkForm)

                    For Each A As Datos.Accion In acciones
                        Select Case A.Accion
                            Case "M6LEC"
                                Dim obj As String = A.ObjetoDB
                                b7.Descripción = obj
                                b7.Table = _m6.Conexión.DeSPaTable(obj)
                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                    Acció("LogOutToken")
                                    Exit Sub
                                End If
                            Case "M6INS"
                                b7.ValidInsert = True
                            Case "M6DEL"
                                b7.ValidDelete = True
                            Case "M6UPD"
                        End Select
                    Next

                    ' Data grids compete only for CnTmp, never for _CnPrimer, and need only be
                    ' visible.
                    If IsNothing(CnTmp) AndAlso b7.Visibility = Visibility.Visible Then
                        CnTmp = b7
                    End If

                ElseIf TypeOf Ctl Is m6Doc Then '17
                    Dim b7 As m6Doc = CType(Ctl, m6Doc)
                    If Not String.IsNullOrEmpty(b7.LinkDB) Then
                        ' The document is read from a column named LinkDB plus "$": for LinkDB
                        ' "Nota" the column is "Nota$". Imagen is always cleared; only Documento
                        ' carries the value. A missing column leaves Documento unchanged.
                        If oTable.Columns.Contains(b7.LinkDB & "$") Then
                            If IsDBNull(dRow(b7.LinkDB & "$")) Then
                                b7.Imagen = Nothing
                                b7.Documento = ""
                            Else
                                b7.Imagen = Nothing
                                b7.Documento = CStr(dRow(b7.LinkDB & "$"))
                            End If
                        End If
                    Else
                        b7.Imagen = Nothing
                        b7.Documento = ""
                    End If
                    ' Set after Documento so the load itself leaves the flag False.
                    b7.DataModificado = False

                    With b7
                        If b7.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'b7

                    b7 = Nothing
                ElseIf TypeOf Ctl Is m6Draw Then '18
                    Dim b8 As m6Draw = CType(Ctl, m6Draw)
                    If Not String.IsNullOrEmpty(b8.LinkDB) Then
                        If oTable.Columns.Contains(b8.LinkDB) Then 'existeix
                            If IsDBNull(dRow(b8.LinkDB)) Then
                                b8.Imagen = Nothing
                            Else
                                ' A value that is not a byte array is dropped without notice, and
                                ' Imagen is cleared.
                                Try
                                    Dim x8() As Byte = CType(dRow(b8.LinkDB), Byte())
                                    b8.Imagen = New MemoryStream(x8)
                                Catch ex As Exception
                                    b8.Imagen = Nothing
                                End Try
                            End If
                        Else 'no existeix
                            If b8.VarSet Then
                                b8.Imagen = _m6.Conexión.M6Global.ImageGet(b8.LinkDB)
                            End If
                        End If
                    End If

                    With b8
                        If b8.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'b8

                    b8 = Nothing
                ElseIf TypeOf Ctl Is m6DropPanel Then '18
                    Dim b8 As m6DropPanel = CType(Ctl, m6DropPanel)
                    b8.Table = _m6.Conexión.DeSPaTable(b8(m6DropPanel.eParámetros.LinkDBColumns))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    ' Runs only after Table is assigned and the token is still valid.
                    LlegirColumnsDropPanel(b8)
                ElseIf TypeOf Ctl Is m6EditGrid Then '17
                    Dim g1 As m6EditGrid = CType(Ctl, m6EditGrid)
                    ' One lookup table is built per column with a BDD, named by that column's
                    ' control LinkDB. Columns without BDD get none. Two columns with the same
                    ' LinkDB make Tables.Add throw a DuplicateNameException.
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
                    ' TableAux is assigned before the grid data is loaded.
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
                    Dim b26 As m6Gadget = CType(Ctl, m6Gadget)
                    b26.Table = _m6.Conexión.DeSPaTable(b26(m6Gadget.eParámetros.BDD))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Gantt Then '27
                    Dim b27 As m6Gantt = CType(Ctl, m6Gantt)
                    b27.Table = _m6.Conexión.DeSPaTable(b27(m6Gantt.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctl Is m6Gauge Then '28
                    Dim b28 As m6Gauge = CType(Ctl, m6Gauge)
                    If Not String.IsNullOrEmpty(b28.LinkDB) Then
                        If oTable.Columns.Contains(b28.LinkDB) Then 'existeix
                            If IsDBNull(dRow(b28.LinkDB)) Then
                                ' A null column shows "0"; other values are shown as trimmed text.
                                ' A missing column leaves Value unchanged.
                                b28.Value = "0"
                            Else
                                b28.Value = Trim(CStr(dRow(b28.LinkDB)))
                            End If
                        End If
                    End If
                    b28 = Nothing
                ElseIf TypeOf Ctl Is m6GPS Then '31
                ElseIf TypeOf Ctl Is m6Graph Then '30
                    Dim b30 As m6Graph = CType(Ctl, m6Graph)
                    b30.Table = _m6.Conexión.DeSPaTable(b30(m6Graph.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Html Then '33
                    Dim b33 As m6Html = CType(Ctl, m6Html)

                    With b33
                        ' Set again below, where the "#" test decides the final value.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Texto = ""
                                Else
                                    .Texto = Trim(CStr(dRow(.LinkDB)))
                                End If
                            Else 'no existeix
                                ' The default applies only if the control is still empty, so text
                                ' already on it is kept when the column is missing.
                                If Not String.IsNullOrEmpty(b33.Defecto) AndAlso String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(b33.Defecto)
                                End If
                            End If 'OK o ko
                        End If 'Hi ha contingut

                        If b33.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                    End With 'b33

                    If IsNothing(_CnPrimer) AndAlso b33.Visibility = Visibility.Visible And b33.M6Enabled And b33.Editable Then
                        _CnPrimer = b33
                    End If
                    If IsNothing(CnTmp) AndAlso b33.Visibility = Visibility.Visible And (b33.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b33
                    End If

                    b33 = Nothing
                ElseIf TypeOf Ctl Is m6Grid2 Then '35
                    Dim b35 As m6Grid2 = CType(Ctl, m6Grid2)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b35.LinkForm)
                    ' Find returns Nothing when the form has no M6LEC action. Then no data is
                    ' loaded, no token check runs, and the grid keeps its earlier data.
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        ' Master-detail grids get the whole DataSet from DeSPaDataset; others get
                        ' a single table.
                        If b35.IsMasterDetail Then
                            b35.DS = _m6.Conexión.DeSPaDataset(obj)
                        Else
                            b35.Table = _m6.Conexión.DeSPaTable(obj)
                        End If

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso b35.Visibility = Visibility.Visible Then
                        CnTmp = b35
                    End If

                ElseIf TypeOf Ctl Is m6Grid2Card Then '40
                    Dim b40 As m6Grid2Card = CType(Ctl, m6Grid2Card)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b40.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        b40.Table = _m6.Conexión.DeSPaTable(obj)

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso b40.Visibility = Visibility.Visible Then
                        CnTmp = b40
                    End If

                ElseIf TypeOf Ctl Is m6TGrid Then '47
                    Dim b47 As m6TGrid = CType(Ctl, m6TGrid)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b47.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        ' Filtro is read before Table is replaced and applied again afterwards
                        ' when it is not empty.
                        Dim filtro As String = b47.Filtro
                        b47.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If Not String.IsNullOrEmpty(filtro) Then
                            b47.Filtrar(filtro)
                        End If

                    End If

                    If IsNothing(CnTmp) AndAlso b47.Visibility = Visibility.Visible Then
                        CnTmp = b47
                    End If

                ElseIf TypeOf Ctl Is m6Link Then '48
                    Dim b48 As m6Link = CType(Ctl, m6Link)
                    If Not String.IsNullOrEmpty(b48.LinkDB) AndAlso oTable.Columns.Contains(b48.LinkDB) Then
                        ' IsNumeric is False for DBNull, so a null column does nothing. CInt
                        ' rounds half to even ("2.5" becomes 2, "3.5" becomes 4). A value outside
                        ' Integer range throws and is ignored, as is any failure inside Estado.
                        If IsNumeric(dRow(b48.LinkDB)) Then
                            Try
                                Dim estado As Integer = CInt(dRow(b48.LinkDB))
                                b48.Estado(estado)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    b48 = Nothing
                ElseIf TypeOf Ctl Is m6Mapa Then '49
                    Dim b49 As m6Mapa = CType(Ctl, m6Mapa)
                    With b49
                        ' The column value (empty text for null) is stored as a connection
                        ' variable named LinkDB before the map table is read through the same
                        ' connection.
                        If Not String.IsNullOrEmpty(.LinkDB) AndAlso oTable.Columns.Contains(.LinkDB) Then
                            If IsDBNull(dRow(.LinkDB)) Then
                                _m6.Conexión.VariableSet(.LinkDB, "")
                            Else
                                _m6.Conexión.VariableSet(.LinkDB, CStr(dRow(.LinkDB)))
                            End If
                        End If

                        .Table = _m6.Conexión.DeSPaTable(b49(m6Mapa.eParámetros.LinkDBLec))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End With

                ElseIf TypeOf Ctl Is m6MensajeM6 Then '51
                ElseIf TypeOf Ctl Is m6Picture Then '53
                    Dim b53 As m6Picture = CType(Ctl, m6Picture)
                    If Not String.IsNullOrEmpty(b53.LinkDB) Then
                        If oTable.Columns.Contains(b53.LinkDB) Then 'existeix
                            If IsDBNull(dRow(b53.LinkDB)) Then
                                ' Parameter Color "S" takes precedence over File "S". With neither
                                ' set, the column is treated as image bytes. A null column resets
                                ' the matching property: colour 0, no file, or no image.
                                If b53(m6Picture.eParámetros.Color) = "S" Then
                                    b53.ColorImagen = 0
                                ElseIf b53(m6Picture.eParámetros.File) = "S" Then
                                    b53.FileImagen = Nothing
                                Else
                                    b53.Imagen = Nothing
                                End If
                            Else
                                If b53(m6Picture.eParámetros.Color) = "S" Then
                                    ' A non-numeric column value makes CInt throw and ends
                                    ' Mostrar.
                                    b53.ColorImagen = CInt(dRow(b53.LinkDB))
                                ElseIf b53(m6Picture.eParámetros.File) = "S" Then
                                    b53.FileImagen = CStr(dRow(b53.LinkDB))
                                Else
                                    Try
                                        Dim x53() As Byte = CType(dRow(b53.LinkDB), Byte())
                                        b53.Imagen = New MemoryStream(x53)
                                    Catch ex As Exception
                                        b53.Imagen = Nothing
                                    End Try
                                End If
                            End If
                        Else 'no existeix
                            If b53.VarSet Then
                                If b53(m6Picture.eParámetros.Color) = "S" Then
                                    If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(b53.LinkDB)) Then
                                        b53.ColorImagen = 0
                                    Else
                                        b53.ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(b53.LinkDB))
                                    End If
                                ElseIf b53(m6Picture.eParámetros.File) = "S" Then
                                    If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(b53.LinkDB)) Then
                                        b53.FileImagen = Nothing
                                    Else
                                        b53.FileImagen = CStr(_m6.Conexión.M6Global.VariableGet(b53.LinkDB))
                                    End If
                                Else
                                    b53.Imagen = _m6.Conexión.M6Global.ImageGet(b53.LinkDB)
                                End If
                            End If
                        End If
                    End If

                    With b53
                        If b53.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If
                    End With 'b53

                    b53 = Nothing
                ElseIf TypeOf Ctl Is m6Pdf Then '38
                    Dim b38 As m6Pdf = CType(Ctl, m6Pdf)
                    b38.Documento = b38(m6Pdf.eParámetros.Documento)
                ElseIf TypeOf Ctl Is m6PortCom Then '66
                    Dim b66 As m6PortCom = CType(Ctl, m6PortCom)
                    With b66
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .PortName = ""
                                Else
                                    .PortName = CStr(dRow(.LinkDB))
                                End If
                            Else 'no existeix
                                ' The variable is read even without VarSet but only used with it.
                                Dim sKey As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                If .VarSet And Not String.IsNullOrEmpty(sKey) Then
                                    .PortName = sKey
                                End If
                                'Posem el valor per defecte
                                If Not String.IsNullOrEmpty(.Defecto) AndAlso String.IsNullOrEmpty(.PortNameTmp) Then
                                    ' The test is made on PortNameTmp, not PortName. When
                                    ' PortNameTmp is empty, the default replaces anything set just
                                    ' above.
                                    .PortName = _m6.ValorDefecto(.Defecto)

                                End If
                            End If
                        End If
                    End With 'b66
                    b66 = Nothing
                ElseIf TypeOf Ctl Is m6Schedulle Then '67
                    Dim b67 As m6Schedulle = CType(Ctl, m6Schedulle)
                    ' The four schedule tables load in this order, each followed by a token check.
                    ' An expiry stops at the first failing one and leaves the later tables
                    ' unloaded.
                    b67.TableTipos = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDTypes))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.TableEstados = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDStatus))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.TableRecursos = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDResources))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.Table = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctl Is m6Text Then '46
                    Dim b46 As m6Text = CType(Ctl, m6Text)
                    With b46
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then 'Hi ha contingut
                            If oTable.Columns.Contains(.LinkDB) Then 'existeix
                                If IsDBNull(dRow(.LinkDB)) Then
                                    .Texto = ""
                                Else
                                    .Texto = Trim(CStr(dRow(.LinkDB)))
                                End If
                            Else 'no existeix
                                ' With a Defecto, the default replaces an empty variable and also
                                ' any numeric zero such as "0" or "0.00". "0abc" is not numeric
                                ' and is kept.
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
                                    ' Texto is cleared first, so without VarSet the default is
                                    ' always applied when one is configured.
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
                        ' Código fields, like "#" fields, ignore _Acció.
                        If .Código Or b46.Descripción.StartsWith("#") Then
                            .Editable = bEditablePerDef
                        Else
                            .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        End If

                        ' With Tipus "I" the buttons of tbkD are removed. The cast throws if tbkD
                        ' is not a ButtonEdit.
                        If Tipus = "I"c Then
                            CType(.tbkD, ButtonEdit).Buttons.Clear()
                        End If
                    End With 'b46

                    If IsNothing(_CnPrimer) AndAlso b46.Visibility = Visibility.Visible And b46.M6Enabled And b46.Editable Then
                        _CnPrimer = b46
                    End If
                    If IsNothing(CnTmp) AndAlso b46.Visibility = Visibility.Visible And (b46.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b46
                    End If

                    b46 = Nothing
                ElseIf TypeOf Ctl Is m6Timer Then '50
                End If
            Next Ctl
        Else
            'No hi ha registre a llegir
            EstatForm = eEstatForm.NoDefinit

            ' No record: every control is set from global variables, defaults or empty values, and
            ' no column is read. Buttons, links, timers, free grids, GPS and message controls are
            ' left as they are.
            For Each Ctrl As UserControl In _m6cns
                If TypeOf Ctrl Is m6Button Then '1
                ElseIf TypeOf Ctrl Is m6Calendar Then '2
                    Dim b2 As m6Calendar = CType(Ctrl, m6Calendar)
                    Dim bDif As Boolean = False
                    If b2.VarSet Then
                        Dim sDat As String = _m6.Conexión.M6Global.VariableGet(b2.LinkDB)
                        If IsDate(sDat) Then
                            bDif = True
                            b2.Fecha = CDate(sDat)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(b2.Defecto) And Not bDif Then
                        Dim data As String = _m6.ValorDefecto(b2.Defecto)
                        If IsDate(data) Then
                            b2.Fecha = CDate(data)
                        End If
                    End If
                    b2 = Nothing
                ElseIf TypeOf Ctrl Is m6CalendarA Then '10
                    Dim b10 As m6CalendarA = CType(Ctrl, m6CalendarA)
                    If b10.VarSet Then
                        b10.Año = _m6.Conexión.M6Global.VariableGet(b10.LinkDB)
                    End If
                    If Not String.IsNullOrEmpty(b10.Defecto) And String.IsNullOrEmpty(b10.Año) Then
                        b10.Año = _m6.ValorDefecto(b10.Defecto)
                    End If
                    b10 = Nothing
                ElseIf TypeOf Ctrl Is m6Check Then '3
                    Dim b3 As m6Check = CType(Ctrl, m6Check)
                    With b3
                        ' In this branch Editable does not look at the "#" prefix.
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            Dim data As String = ""
                            If .VarSet Then
                                ' A variable CBool cannot convert leaves the box unticked. Data is
                                ' still non-empty then, so the default below is skipped.
                                Try
                                    data = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                                    If Not String.IsNullOrEmpty(data) Then
                                        .Check = CBool(_m6.Conexión.M6Global.VariableGet(.LinkDB))
                                    End If
                                Catch ex As Exception
                                    .Check = False
                                End Try
                            End If
                            ' The default is used when VarSet is False or the variable is empty.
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
                    End With 'b3

                    If IsNothing(_CnPrimer) AndAlso b3.Visibility = Visibility.Visible And b3.M6Enabled And b3.Editable Then
                        _CnPrimer = b3
                    End If
                    If IsNothing(CnTmp) AndAlso b3.Visibility = Visibility.Visible And (b3.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b3
                    End If

                    b3 = Nothing
                ElseIf TypeOf Ctrl Is m6CheckList Then '4
                    Dim b4 As m6CheckList = CType(Ctrl, m6CheckList)
                    Dim x As String = ""
                    With b4
                        ' The variable is read before Elementos loads but applied after it. It
                        ' wins over the default whenever it is non-empty.
                        If b4.VarSet Then
                            x = _m6.Conexión.M6Global.VariableGet(b4.LinkDB)
                        End If
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        .Elementos = _m6.Conexión.DeSPaTable(b4(m6CheckList.eParámetros.LinkDBSel))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then 'Token caducat, refer el login
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        If String.IsNullOrEmpty(x) Then
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                .Value = _m6.ValorDefecto(b4.Defecto)
                            End If
                        Else
                            .Value = x
                        End If

                    End With 'b4

                    If IsNothing(_CnPrimer) AndAlso b4.Visibility = Visibility.Visible And b4.M6Enabled And b4.Editable Then
                        _CnPrimer = b4
                    End If
                    If IsNothing(CnTmp) AndAlso b4.Visibility = Visibility.Visible And (b4.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b4
                    End If

                    b4 = Nothing
                ElseIf TypeOf Ctrl Is m6CrossGrid Then '15
                    Dim b5 As m6CrossGrid = CType(Ctrl, m6CrossGrid)
                    With b5
                        .Cols = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableCols))
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                        .Rows = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableRows))
                        .Elements = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableElements))
                        .Menú = _m6.Conexión.DeSPaTable(b5(m6CrossGrid.eParámetros.TableMenú))
                    End With 'b5
                    b5 = Nothing
                ElseIf TypeOf Ctrl Is m6DataRW Then '17
                    Dim b7 As m6DataRW = CType(Ctrl, m6DataRW)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b7.LinkForm)

                    For Each A As Datos.Accion In acciones
                        Select Case A.Accion
                            Case "M6LEC"
                                Dim obj As String = A.ObjetoDB
                                b7.Descripción = obj
                                b7.Table = _m6.Conexión.DeSPaTable(obj)
                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                    Acció("LogOutToken")
                                    Exit Sub
                                End If
                            Case "M6INS"
                                b7.ValidInsert = True
                            Case "M6DEL"
                                b7.ValidDelete = True
                            Case "M6UPD"
                        End Select
                    Next

                    If IsNothing(CnTmp) AndAlso b7.Visibility = Visibility.Visible Then
                        CnTmp = b7
                    End If

                ElseIf TypeOf Ctrl Is m6Doc Then '17
                    Dim b7 As m6Doc = CType(Ctrl, m6Doc)
                    With b7
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        ' Clearing happens only when LinkDB is set, and DataModificado is reset
                        ' along with it.
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            .Imagen = Nothing
                            .Documento = ""
                            .DataModificado = False
                        End If
                    End With 'b7
                    b7 = Nothing
                ElseIf TypeOf Ctrl Is m6Draw Then '18
                    Dim b8 As m6Draw = CType(Ctrl, m6Draw)
                    With b8
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        ' With VarSet the image comes from ImageGet even when LinkDB is empty.
                        If .VarSet Then
                            .Imagen = _m6.Conexión.M6Global.ImageGet(.LinkDB)
                        Else
                            If Not String.IsNullOrEmpty(.LinkDB) Then
                                .Imagen = Nothing
                            End If
                        End If
                    End With 'b8
                    b8 = Nothing
                ElseIf TypeOf Ctrl Is m6DropPanel Then '18
                    Dim b8 As m6DropPanel = CType(Ctrl, m6DropPanel)
                    b8.Table = _m6.Conexión.DeSPaTable(b8(m6DropPanel.eParámetros.LinkDBColumns))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    LlegirColumnsDropPanel(b8)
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
                    Dim b26 As m6Gadget = CType(Ctrl, m6Gadget)
                    b26.Table = _m6.Conexión.DeSPaTable(b26(m6Gadget.eParámetros.BDD))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctrl Is m6Gantt Then '27
                    Dim b27 As m6Gantt = CType(Ctrl, m6Gantt)
                    b27.Table = _m6.Conexión.DeSPaTable(b27(m6Gantt.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Gauge Then '28
                    Dim b28 As m6Gauge = CType(Ctrl, m6Gauge)
                    If Not String.IsNullOrEmpty(b28.LinkDB) Then
                        b28.Value = "0"
                    End If
                    b28 = Nothing
                ElseIf TypeOf Ctrl Is m6GPS Then '31
                ElseIf TypeOf Ctrl Is m6Graph Then '30
                    Dim b30 As m6Graph = CType(Ctrl, m6Graph)
                    b30.Table = _m6.Conexión.DeSPaTable(b30(m6Graph.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Html Then '33
                    Dim b33 As m6Html = CType(Ctrl, m6Html)
                    With b33
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            'Sempre es buit en no estar definit
                            .Texto = ""
                            ' Texto was just cleared, so the default is always applied when one is
                            ' configured.
                            If Not String.IsNullOrEmpty(b33.Defecto) AndAlso String.IsNullOrEmpty(.Texto) Then
                                .Texto = _m6.ValorDefecto(b33.Defecto)
                            End If
                        End If 'Hi ha contingut
                    End With 'b33

                    If IsNothing(_CnPrimer) AndAlso b33.Visibility = Visibility.Visible And b33.M6Enabled And b33.Editable Then
                        _CnPrimer = b33
                    End If
                    If IsNothing(CnTmp) AndAlso b33.Visibility = Visibility.Visible And (b33.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b33
                    End If

                    b33 = Nothing
                ElseIf TypeOf Ctrl Is m6Grid2 Then '35
                    Dim b35 As m6Grid2 = CType(Ctrl, m6Grid2)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b35.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        If b35.IsMasterDetail Then
                            b35.DS = _m6.Conexión.DeSPaDataset(obj)
                        Else
                            b35.Table = _m6.Conexión.DeSPaTable(obj)
                        End If

                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso b35.Visibility = Visibility.Visible Then
                        CnTmp = b35
                    End If

                ElseIf TypeOf Ctrl Is m6Grid2Card Then '40
                    Dim b40 As m6Grid2Card = CType(Ctrl, m6Grid2Card)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b40.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        b40.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    End If

                    If IsNothing(CnTmp) AndAlso b40.Visibility = Visibility.Visible Then
                        CnTmp = b40
                    End If

                ElseIf TypeOf Ctrl Is m6TGrid Then '47
                    Dim b47 As m6TGrid = CType(Ctrl, m6TGrid)
                    Dim acciones As List(Of Datos.Accion) = _m6.Conexión.LeerFormAcciones(b47.LinkForm)
                    Dim A As Datos.Accion = acciones.Find(Function(x As Datos.Accion) x.Accion = "M6LEC")
                    If Not IsNothing(A) Then
                        Dim obj As String = A.ObjetoDB
                        Dim filtro As String = b47.Filtro
                        b47.Table = _m6.Conexión.DeSPaTable(obj)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If

                        If Not String.IsNullOrEmpty(filtro) Then
                            b47.Filtrar(filtro)
                        End If

                    End If

                    If IsNothing(CnTmp) AndAlso b47.Visibility = Visibility.Visible Then
                        CnTmp = b47
                    End If

                ElseIf TypeOf Ctrl Is m6Link Then '48
                ElseIf TypeOf Ctrl Is m6Mapa Then '49
                    Dim b49 As m6Mapa = CType(Ctrl, m6Mapa)
                    ' With no record, no connection variable is stored before the map table is
                    ' read.
                    b49.Table = _m6.Conexión.DeSPaTable(b49(m6Mapa.eParámetros.LinkDBLec))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If

                ElseIf TypeOf Ctrl Is m6MensajeM6 Then '51
                ElseIf TypeOf Ctrl Is m6Picture Then '53
                    Dim b53 As m6Picture = CType(Ctrl, m6Picture)
                    With b53
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If .VarSet Then
                            If b53(m6Picture.eParámetros.Color) = "S" Then
                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(b53.LinkDB)) Then
                                    b53.ColorImagen = 0
                                Else
                                    b53.ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(b53.LinkDB))
                                End If
                            ElseIf b53(m6Picture.eParámetros.File) = "S" Then
                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(b53.LinkDB)) Then
                                    b53.FileImagen = Nothing
                                Else
                                    b53.FileImagen = CStr(_m6.Conexión.M6Global.VariableGet(b53.LinkDB))
                                End If
                            Else
                                b53.Imagen = _m6.Conexión.M6Global.ImageGet(b53.LinkDB)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b53.LinkDB) Then
                                If b53(m6Picture.eParámetros.Color) = "S" Then
                                    b53.ColorImagen = 0
                                ElseIf b53(m6Picture.eParámetros.File) = "S" Then
                                    b53.FileImagen = Nothing
                                Else
                                    b53.Imagen = Nothing
                                End If
                            End If
                        End If
                    End With 'b53

                    b53 = Nothing
                ElseIf TypeOf Ctrl Is m6Pdf Then '38
                    Dim b38 As m6Pdf = CType(Ctrl, m6Pdf)
                    b38.Documento = b38(m6Pdf.eParámetros.Documento)
                ElseIf TypeOf Ctrl Is m6PortCom Then '66
                    Dim b66 As m6PortCom = CType(Ctrl, m6PortCom)
                    With b66
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            Dim sKey As String = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                            If .VarSet And Not String.IsNullOrEmpty(sKey) Then
                                .PortName = sKey
                            End If
                            'Posem el valor per defecte
                            If Not String.IsNullOrEmpty(.Defecto) AndAlso String.IsNullOrEmpty(.PortNameTmp) Then
                                .PortName = _m6.ValorDefecto(.Defecto)

                            End If

                        End If

                    End With 'b66
                    b66 = Nothing

                ElseIf TypeOf Ctrl Is m6Schedulle Then '67
                    Dim b67 As m6Schedulle = CType(Ctrl, m6Schedulle)
                    b67.TableTipos = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDTypes))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.TableEstados = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDStatus))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.TableRecursos = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkBDResources))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                    b67.Table = _m6.Conexión.DeSPaTable(b67(m6Schedulle.eParámetros.LinkDBSel))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                ElseIf TypeOf Ctrl Is m6Text Then '46
                    Dim b46 As m6Text = CType(Ctrl, m6Text)
                    With b46
                        .Editable = Not String.IsNullOrEmpty(_Acció) Or bEditablePerDef
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' VarSet picks the global variable. Otherwise Texto is empty, which
                            ' lets the default below apply.
                            .Texto = If(.VarSet, _m6.Conexión.M6Global.VariableGet(.LinkDB), "")
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                If String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                End If
                            End If
                        End If
                    End With 'b46

                    If IsNothing(_CnPrimer) AndAlso b46.Visibility = Visibility.Visible And b46.M6Enabled And b46.Editable Then
                        _CnPrimer = b46
                    End If
                    If IsNothing(CnTmp) AndAlso b46.Visibility = Visibility.Visible And (b46.M6Enabled Or Tipus = "B"c) Then
                        CnTmp = b46
                    End If

                    b46 = Nothing
                ElseIf TypeOf Ctrl Is m6Timer Then '51
                End If
            Next Ctrl

        End If 'Llegir o no registre agux

        'Establim el primer contingut del formulari
        If IsNothing(_CnPrimer) Then
            ' Reached only when no field qualified for _CnPrimer. CnTmp needs no Editable, and
            ' with Tipus "B" not even M6Enabled, so a read-only field or a grid can still take the
            ' first position.
            If Not IsNothing(CnTmp) Then
                If Tipus = "B"c Then
                    ' With Tipus "B" the fallback goes only to Mdi._Box.Primer. _CnPrimer and
                    ' TextEnCurs stay as they were, so the focus step below gets nothing new from
                    ' it.
                    Mdi._Box.Primer = CnTmp
                Else
                    _CnPrimer = CnTmp
                    ' _CnPrimer is set too, so the fallback field is treated as the first field
                    ' from here on.
                    TextEnCurs = CnTmp
                End If

            End If

        Else
            'Mostrem el contingut primer assignat per valor per defecte
            If Tipus = "B"c Then
                ' With Tipus "B" the first field goes to Mdi._Box.Primer. Otherwise it becomes
                ' TextEnCurs, which feeds _CnFocus below.
                Mdi._Box.Primer = _CnPrimer
            Else
                TextEnCurs = _CnPrimer
            End If
        End If
        ' A target already held in _CnFocus is kept. TextEnCurs only fills it when it is empty.
        If IsNothing(_CnFocus) AndAlso Not IsNothing(TextEnCurs) Then
            _CnFocus = TextEnCurs
        End If
        ' Nothing gets focus while cnDefTPV is set. The three grid types take focus at once
        ' through their own MakeFocus. Any other control is focused by FocusCN, queued on the
        ' dispatcher, so it runs only after this call and its callers have returned to the
        ' dispatcher.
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
        ' Reached only when no token expired; every early exit leaves the scroll area as it was.
        _frm.scroll.Visibility = Visibility.Visible
    End Sub


End Class
