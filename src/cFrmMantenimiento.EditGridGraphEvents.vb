' Event handlers of the maintenance form for its grid, free grid, gadget, Gantt, gauge, GPS and
' chart controls. Each handler first copies what the user chose or edited into connection
' variables (VariableSet) and, in some cases, form globals (VariableSetGlobal), so that the
' database calls and refreshes that follow can read them. It then runs the control's configured
' actions by type: "M6CT" refreshes dependent controls through ActualitzarControls, "M6LNK" opens
' the linked form through Mdi.Opció, "M6EXE" runs ActualizarBDD and "M6ACC" passes a procedure's
' output to Acció. Before a linked form opens, the handlers record the source control in _CnLink
' and its LinkDB in _CnLinkS, then set _CT to False. After many database calls, an "m6LoginResult"
' other than "0" sends "LogOutToken" to Acció and stops the handler.
Imports Dralefen.Datos
Imports Dralefen.Datos.Datos
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraExport.Helpers
Imports System.Windows.Markup

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Declaraciones"

#End Region

#Region "Eventos"
    ''' <summary>
    ''' lFrm collects the results of the non-forced VariableSetGlobal calls, and Código_Changed runs
    ''' once at the end only if at least one of them returned True.
    ''' </summary>
    Private Sub m6EditGrid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)
        Dim lFrm As Boolean = False

        With CType(sender, m6EditGrid)
            For Each dc As m6DataColumn In .Columns
                ' The comparison with Nothing uses string semantics in VB, so empty text is
                ' skipped as well as Nothing, and a cleared cell does not overwrite the stored
                ' variable.
                Dim sV As String = .Texto(dc.Control.LinkDB)
                If sV <> Nothing Then
                    ' Code columns go to the connection and are forced into the globals. A second,
                    ' non-forced global set counts towards lFrm only when Multiform exists.
                    ' Non-code columns are published only when VarSet is on.
                    If dc.Control.Codigo Then
                        _m6.Conexión.VariableSet(dc.Control.LinkDB, sV, False)
                        VariableSetGlobal(dc.Control.LinkDB, sV, True)
                        ' Or, unlike OrElse, evaluates both sides, so VariableSetGlobal runs even
                        ' when lFrm is already True.
                        If Not IsNothing(Multiform) Then lFrm = lFrm Or VariableSetGlobal(dc.Control.LinkDB, sV, False)
                    Else
                        If dc.Control.VarSet Then lFrm = lFrm Or VariableSetGlobal(dc.Control.LinkDB, sV, False)
                    End If
                End If
            Next

            ' Changed actions run only when the caller passes lCT. The value copying above always
            ' runs.
            If lCT Then
                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                            If Not IsNothing(Multiform) Then
                                ' Inside a Multiform the grid takes focus only while _Releyendo is
                                ' 0. Otherwise it takes focus only if neither _CnFocus nor
                                ' cnDefTPV is set, so it does not steal focus from those controls.
                                If Multiform._Releyendo = 0 Then .MakeFocus()
                            Else
                                If IsNothing(_CnFocus) And IsNothing(cnDefTPV) Then .MakeFocus()

                            End If
                    End Select
                Next
            End If
        End With

        If lFrm Then Código_Changed(Me)
    End Sub

    ''' <summary>
    ''' Stores a single edited cell under the column's LinkDB, then runs that column's own "M6CT"
    ''' actions, passing lReCT straight through to ActualitzarControls.
    ''' </summary>
    Private Sub m6EditGrid_ColChanged(sender As Object, dc As m6DataColumn, value As Object, lReCT As Boolean)
        Dim sDBD As String = dc.Control.LinkDB

        ' DBNull becomes an empty string. A byte array stores the text "(Image)" as the variable
        ' and hands the bytes to ImageSet as a stream. Any other value is stored as it is.
        If IsDBNull(value) Then
            _m6.Conexión.VariableSet(sDBD, "", True)
        Else
            If value.GetType.Name = "Byte[]" Then
                Dim a As Byte() = CType(value, Byte())
                _m6.Conexión.VariableSet(sDBD, "(Image)", False)
                _m6.Conexión.ImageSet(sDBD, New System.IO.MemoryStream(a))
            Else
                _m6.Conexión.VariableSet(sDBD, value, True)
            End If
        End If

        For Each a As Datos.Datos.ControlAccion In dc.Control.AccionesControl
            Select Case a.Accion
                Case "M6CT"
                    ActualitzarControls(a.ObjetoDB, Nothing, lReCT)

            End Select
        Next
    End Sub

    ''' <summary>
    ''' _CnLink and _CnLinkS are set before the loop, so "M6CT" and "M6EXE" actions also run with
    ''' this grid recorded as the link source.
    ''' </summary>
    Private Sub m6EditGrid_DobleClick(sender As Object, button As System.Windows.Input.MouseButton)
        With CType(sender, m6EditGrid)
            _CnLink = sender
            _CnLinkS = sender.LinkDB
            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6LNK"
                        _CnLink = sender
                        _CnLinkS = .LinkDB
                        ' Each "M6LNK" action opens the form named in LinkForm at once, with the
                        ' form type looked up through LeerTipoForm.
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                        _CT = False

                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                End Select
            Next
        End With
    End Sub

    ''' <summary>
    ''' Reloads the grid. Every column with a BDD source gets a lookup table, named after the
    ''' column's LinkDB, in one DataSet. For example, two such columns give two tables. The main
    ''' table follows, then the row whose code was saved in sC is selected again.
    ''' </summary>
    Private Sub m6EditGrid_Refresh(sender As Object)
        With CType(sender, m6EditGrid)
            Dim sC As String = .CódigoDtg
            Dim dt As New DataSet
            For Each dc As m6DataColumn In .Columns
                If Not String.IsNullOrEmpty(dc.BDD) Then
                    Dim MyTable As DataTable = _m6.Conexión.DeSPaTable(dc.BDD, False)
                    ' A rejected login after any load returns at once. TableAux and Table are then
                    ' left as they were, and the grid position is not restored.
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Acció("LogOutToken")
                        Return
                    End If
                    MyTable.TableName = dc.Control.LinkDB
                    dt.Tables.Add(MyTable)
                End If
            Next

            .TableAux = dt
            .Table = _m6.Conexión.DeSPaTable(.AParams(m6EditGrid.eParámetros.M6LEC), False)
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                Acció("LogOutToken")
                Return
            End If
            .PosicionarGrid(sC)
        End With

    End Sub

    ''' <summary>
    ''' Saves one grid row. Every column value is copied into a connection variable named after the
    ''' column, with the same DBNull and image handling as ColChanged, so the insert or update
    ''' procedure can read the whole row.
    ''' </summary>
    Private Sub m6EditGrid_RowChanged(sender As Object, dr As System.Data.DataRow)
        With CType(sender, m6EditGrid)
            ' Values of a deleted row cannot be read through dr(c) in ADO.NET, so a delete runs
            ' with whatever variables were set last.
            If dr.RowState <> DataRowState.Deleted Then
                For Each c As DataColumn In dr.Table.Columns
                    If IsDBNull(dr(c)) Then
                        _m6.Conexión.VariableSet(c.ColumnName, "", True)
                    Else
                        If c.DataType.Name = "Byte[]" Then
                            Dim a As Byte() = CType(dr(c), Byte())
                            _m6.Conexión.VariableSet(c.ColumnName, "(Image)", False)
                            _m6.Conexión.ImageSet(c.ColumnName, New System.IO.MemoryStream(a))
                        Else
                            _m6.Conexión.VariableSet(c.ColumnName, dr(c), True)
                        End If
                    End If
                Next
            End If
            'Creo que es necesario en caso de una actualización que necesite todos los datos
            'para ejecutar la actualización

            Select Case dr.RowState
                Case DataRowState.Added
                    _m6.Conexión.ActualizarBDD(.AParams(m6EditGrid.eParámetros.M6INS))
                Case DataRowState.Deleted
                    _m6.Conexión.ActualizarBDD(.AParams(m6EditGrid.eParámetros.M6DEL))
                Case DataRowState.Modified
                    _m6.Conexión.ActualizarBDD(.AParams(m6EditGrid.eParámetros.M6UPD))
            End Select

            ' AcceptChanges marks the row Unchanged, or removes it if it was deleted, so the same
            ' change is not sent again on the next RowChanged.
            dr.AcceptChanges()
        End With
    End Sub

    ''' <summary>
    ''' Runs only when the free grid has a LinkDB. Column, row and cell text are published both to
    ''' the connection and, forced, to the globals before any action runs.
    ''' </summary>
    Private Sub m6FreeGrid_Click(sender As Object, sColumna As String, sFila As String, sValue As String)
        With CType(sender, m6FreeGrid)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet("m6ColGrid", sColumna, False)
                VariableSetGlobal("m6ColGrid", sColumna, True)
                _m6.Conexión.VariableSet("m6RowGrid", sFila, False)
                VariableSetGlobal("m6RowGrid", sFila, True)
                _m6.Conexión.VariableSet("m6ColTextGrid", sValue, False)
                VariableSetGlobal("m6ColTextGrid", sValue, True)
                For Each a As m6Acción In .AccionesClick
                    Select Case a.TipoAcción
                        Case "M6ACC"
                            ' When Tipus occurs within "ZGW", the connection's M6 flag is turned
                            ' off only for the duration of this procedure call and Acció, then
                            ' turned back on.
                            If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                            _CnLink = sender
                            _CnLinkS = sender.LinkDB
                            Acció(_m6.Conexión.ObtenerOutputSP(a.ObjetoAcción))
                            If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True

                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)

                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                Acció("LogOutToken")
                                ' Exit Sub also skips any actions that follow the failed call.
                                Exit Sub
                            End If
                    End Select
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same as the free grid click, but it publishes to the connection only, not to the globals,
    ''' and runs the AccionesColEdited list, which has no "M6ACC" case.
    ''' </summary>
    Private Sub m6FreeGrid_ColEdited(sender As Object, sColumna As String, sFila As String, sValue As String)
        If Not String.IsNullOrEmpty(CType(sender, m6FreeGrid).LinkDB) Then
            _m6.Conexión.VariableSet("m6ColGrid", sColumna, False)
            _m6.Conexión.VariableSet("m6RowGrid", sFila, False)
            _m6.Conexión.VariableSet("m6ColTextGrid", sValue, False)
            For Each a As m6Acción In CType(sender, m6FreeGrid).AccionesColEdited
                Select Case a.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                End Select
            Next
        End If
    End Sub

    Private Sub m6Gadget_Click(sender As Object)
        With CType(sender, m6Gadget)
            ' A copy of VariablesLink, made of new m6Variables with the same names and values, is
            ' taken before anything runs. It is put back at the end, so changes made to
            ' VariablesLink during the actions or the linked form's opening do not survive the
            ' click.
            Dim _Variables As New List(Of m6Variables)
            For Each l As m6Variables In VariablesLink
                _Variables.Add(New m6Variables(l.Variable, l.Valor))
            Next

            If IsNothing(cnDefTPV) Then
                .Focus()
            Else
                cnDefTPV.Focus()
            End If

            Dim a As m6Acción = Nothing
            If Not IsNothing(.Table) Then
                If .Table.Rows.Count > 0 Then
                    Dim dR As DataRow = .Table.Rows(0)
                    For i As Integer = 0 To .Table.Columns.Count - 1
                        ' Only columns from index 2 onward of the first row are published. With
                        ' columns A, B, C and D, only C and D become globals.
                        If i > 1 Then
                            VariableSetGlobal(.Table.Columns(i).ColumnName, dR(i), True)
                        End If
                    Next
                End If
            End If

            For Each b As m6Acción In .AccionesClick
                Select Case b.TipoAcción
                    Case "M6LNK"
                        ' Only the last "M6LNK" action is kept. The linked form opens once, after
                        ' all "M6CT" refreshes have run.
                        a = b
                    Case "M6CT"
                        ActualitzarControls(b.ObjetoAcción, Nothing, False)
                End Select
            Next

            If Not IsNothing(a) Then
                _CnFocusCT = Nothing
                _CnLink = sender
                _CnLinkS = sender.LinkDB
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                _CT = False
            End If

            VariablesLink = _Variables
        End With
    End Sub

    ''' <summary>
    ''' All seven Gantt values are written before the LinkDBUpd call, which reads them. Only an
    ''' "INSERT" reloads the chart's table through LinkDBSel.
    ''' </summary>
    Private Sub m6Gantt_Actualizar(sender As Object, sAcción As String, sElementoID As String, sID As String, dInicio As Date, dFin As Date, sTexto As String, nColor As Integer)
        With CType(sender, m6Gantt)
            _m6.Conexión.VariableSet("m6Gantt_ElementoID", sElementoID, False)
            _m6.Conexión.VariableSet("m6Gantt_Inicio", dInicio, False)
            _m6.Conexión.VariableSet("m6Gantt_Fin", dFin, False)
            _m6.Conexión.VariableSet("m6Gantt_ID", sID, False)
            _m6.Conexión.VariableSet("m6Gantt_Texto", sTexto, False)
            _m6.Conexión.VariableSet("m6Gantt_Color", nColor, False)
            _m6.Conexión.VariableSet("m6Gantt_Acción", sAcción, False)
            _m6.Conexión.ActualizarBDD(.AParams(m6Gantt.eParámetros.LinkDBUpd))
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                Acció("LogOutToken")
                Exit Sub
            End If
            If sAcción = "INSERT" Then
                .Table = _m6.Conexión.DeSPaTable(.AParams(m6Gantt.eParámetros.LinkDBSel), False)
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                    Acció("LogOutToken")
                    Exit Sub
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Publishes the clicked element and ID as non-forced globals, then runs the click actions. As
    ''' in the gadget click, the link is deferred until after the loop.
    ''' </summary>
    Private Sub m6Gantt_Click(sender As Object, sElementoID As String, sID As String)
        VariableSetGlobal("m6Gantt_ElementoID", sElementoID, False)
        VariableSetGlobal("m6Gantt_ID", sID, False)
        With CType(sender, m6Gantt)
            Dim a As m6Acción = Nothing
            For Each b As m6Acción In .AccionesClick
                Select Case b.TipoAcción
                    Case "M6LNK"
                        a = b
                    Case "M6CT"
                        ActualitzarControls(b.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(b.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                            ' Clearing a stops the deferred link from opening after a rejected
                            ' login. Exit For also skips the remaining actions.
                            a = Nothing
                            Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
            If Not IsNothing(a) Then
                _CnFocusCT = Nothing
                _CnLink = sender
                _CnLinkS = .LinkDB
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                _CT = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Marks a bound DataRW for writing only when m6AcciónData is neither "OK" nor "CANCEL" and
    ''' DataRW is not in the middle of displaying data.
    ''' </summary>
    Private Sub m6Gauge_Changed(sender As Object)
        With CType(sender, m6Gauge)
            If Not IsNothing(.DataRW) Then
                Dim sAcción As String = _m6.Conexión.VariableGet("m6AcciónData")
                'Desde una calificación, cuando cambia en un TPV
                If sAcción <> "OK" And sAcción <> "CANCEL" AndAlso Not .DataRW.Mostrant Then
                    .DataRW.EstatData = eEstatData.Escriure
                End If
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, .Value, False)
                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ' Unlike the other handlers, the gauge passes its DataRW to
                            ' ActualitzarControls.
                            ActualitzarControls(a.ObjetoAcción, .DataRW, False)
                    End Select
                Next
            End If
        End With
    End Sub

    Private Sub m6GPS_Changed(sender As Object, e As System.Device.Location.GeoCoordinate)
        With CType(sender, m6GPS)
            ' An unknown position stores numeric 0 in all seven GPS variables. A known one stores
            ' each value converted by DoubleToString. The "M6CT" actions run in both cases.
            If e.IsUnknown Then
                _m6.Conexión.VariableSet("m6GPS_Latitude", 0, False)
                _m6.Conexión.VariableSet("m6GPS_Longitude", 0, False)
                _m6.Conexión.VariableSet("m6GPS_Altitude", 0, False)
                _m6.Conexión.VariableSet("m6GPS_Course", 0, False)
                _m6.Conexión.VariableSet("m6GPS_Speed", 0, False)
                _m6.Conexión.VariableSet("m6GPS_HAccuracy", 0, False)
                _m6.Conexión.VariableSet("m6GPS_VAccuracy", 0, False)
            Else
                _m6.Conexión.VariableSet("m6GPS_Latitude", DoubleToString(e.Latitude), False)
                _m6.Conexión.VariableSet("m6GPS_Longitude", DoubleToString(e.Longitude), False)
                _m6.Conexión.VariableSet("m6GPS_Altitude", DoubleToString(e.Altitude), False)
                _m6.Conexión.VariableSet("m6GPS_Course", DoubleToString(e.Course), False)
                _m6.Conexión.VariableSet("m6GPS_Speed", DoubleToString(e.Speed), False)
                _m6.Conexión.VariableSet("m6GPS_HAccuracy", DoubleToString(e.HorizontalAccuracy), False)
                _m6.Conexión.VariableSet("m6GPS_VAccuracy", DoubleToString(e.VerticalAccuracy), False)

            End If
            For Each a As m6Acción In .AccionesChanged
                Select Case a.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                End Select
            Next
        End With
    End Sub

    Private Sub m6Graph_Changed(sender As Object, e As m6GraphSerie)
        With CType(sender, m6Graph)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                ' The chart publishes the name of the selected series, not a value, under its
                ' LinkDB.
                _m6.Conexión.VariableSet(.LinkDB, e.Nombre, False)
                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End Select
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Focus goes to cnDefTPV when it exists, otherwise to the chart. Unlike the gadget and Gantt
    ''' clicks, each "M6LNK" action opens its form immediately inside the loop.
    ''' </summary>
    Private Sub m6Graph_Click(sender As Object)
        With CType(sender, m6Graph)
            If IsNothing(cnDefTPV) Then
                .Focus()
            Else
                cnDefTPV.Focus()
            End If
            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6LNK"
                        _CnLink = sender
                        _CnLinkS = .LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                        _CT = False
                End Select
            Next
        End With
    End Sub
#End Region

End Class
