' Handles events from the form's custom controls (schedule, text fields, calendar popup, timer,
' web request and side panels) and turns them into variable updates, stored-procedure calls and
' refreshes of dependent controls. Values are looked up first in the connection's variables, then
' in the global store with the flag True, then with False, and the first non-empty result wins.
' Many handlers walk a control's action list and dispatch on TipoAcción, where "M6CT" refreshes
' controls through ActualitzarControls. After a procedure call, a non-zero "m6LoginResult"
' triggers the "LogOutToken" action. The popup calendar lives in the shared fields _m6CalendarTmp
' and _CalendarTmp, which ShowCalendar fills and HideCalendar clears.
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Shell
Imports System.Windows.Media.TextFormatting
Imports System.Data.Common
Imports Elvitor.Datos
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports System.Security

Partial Class cFrmMantenimiento
    Inherits cFrm

    ''' <summary>
    ''' Moves a schedule item: it rebuilds the end from the drop start and the duration, saves
    ''' through m6Schedulle_Actualizar, then reloads the schedule's table.
    ''' </summary>
    Private Sub m6Schedulle_Drop(sender As Object, dInicio As Date, sRecursos As String)
        Dim m As m6Schedulle = sender
        Dim sID As String = _m6.Conexión.VariableGet("m6Schedulle_ID")
        Dim sInicio As String = _m6.Conexión.VariableGet("m6Schedulle_Inicio")
        Dim sFin As String = _m6.Conexión.VariableGet("m6Schedulle_Fin")
        Dim sDuración As String = _m6.Conexión.VariableGet("m6Schedulle_Duración")
        Dim sRecursosVar As String = _m6.Conexión.VariableGet("m6Schedulle_Recursos")

        ' Each value falls back from the connection variable to the global store with True, then
        ' with False.
        If String.IsNullOrEmpty(sID) Then sID = _m6.Conexión.M6Global.VariableGet("m6Schedulle_ID", True)
        If String.IsNullOrEmpty(sID) Then sID = _m6.Conexión.M6Global.VariableGet("m6Schedulle_ID", False)
        If String.IsNullOrEmpty(sInicio) Then sInicio = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Inicio", True)
        If String.IsNullOrEmpty(sInicio) Then sInicio = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Inicio", False)
        If String.IsNullOrEmpty(sFin) Then sFin = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Fin", True)
        If String.IsNullOrEmpty(sFin) Then sFin = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Fin", False)
        If String.IsNullOrEmpty(sDuración) Then sDuración = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Duración", True)
        If String.IsNullOrEmpty(sDuración) Then sDuración = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Duración", False)
        If String.IsNullOrEmpty(sRecursosVar) Then sRecursosVar = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Recursos", True)
        If String.IsNullOrEmpty(sRecursosVar) Then sRecursosVar = _m6.Conexión.M6Global.VariableGet("m6Schedulle_Recursos", False)

        ' A drop onto a resource id ending in "EmptyResourceId" keeps the resources held in the
        ' variable instead.
        If sRecursos.EndsWith("EmptyResourceId") Then sRecursos = sRecursosVar
        ' With no usable duration but valid start and end, the duration becomes their gap in
        ' minutes (10:00 to 11:30 gives 90). Any other zero or non-numeric duration becomes "0",
        ' so CInt below gets a number.
        If (String.IsNullOrEmpty(sDuración) Or Val(sDuración) = 0) And IsDate(sInicio) And IsDate(sFin) Then
            sDuración = DateDiff(DateInterval.Minute, CDate(sInicio), CDate(sFin))
        ElseIf Val(sDuración) = 0 Then
            sDuración = "0"
        End If

        ' The new end is the drop start plus the duration, so a drop at 14:00 with 90 minutes ends
        ' at 15:30.
        sFin = DateAdd(DateInterval.Minute, CInt(sDuración), dInicio)
        m6Schedulle_Actualizar(sender, sID, dInicio, CDate(sFin), CInt(sDuración), sRecursos, False)
        ' Reloading after the save shows the item as it was stored.
        m.Table = _m6.Conexión.DeSPaTable(m(m6Schedulle.eParámetros.LinkDBSel), False)
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then Acció("LogOutToken")
    End Sub

    ''' <summary>
    ''' Reloads the schedule's table from its select procedure, with the same login check as a drop.
    ''' </summary>
    Private Sub m6Schedulle_Releer(sender As Object)
        Dim m As m6Schedulle = sender
        m.Table = _m6.Conexión.DeSPaTable(m(m6Schedulle.eParámetros.LinkDBSel), False)
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then Acció("LogOutToken")
    End Sub

    ''' <summary>
    ''' Builds a lookup query from the source text of the procedure named in LinkDBDesc and assigns
    ''' the result to TableDesc.
    ''' </summary>
    Private Sub m6Text_DescChanged(sender As Object, sDesc As String)
        Dim m6 As m6Text = sender
        Dim sTable As String = m6(m6Text.eParámetros.LinkDBDesc)

        With m6
            If Not String.IsNullOrEmpty(.LinkDB) Then
                ' For form types in "ZGW" the connection's M6 flag is off during these calls and
                ' is set back on at the end.
                If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                ' Doubling "]" keeps the procedure name a single bracketed identifier.
                Dim dt As DataTable = _m6.Conexión.DeSQLaTable("EXEC sp_helptext [" & Replace(sTable, "]", "]]") & "]")
                Dim sSelect As String = ""
                Dim sOutput As String = ""
                Dim sCodi As String = ""
                Dim lSelect As Boolean = False

                ' A line with " OUTPUT" gives the output parameter name (e.g. @ID). The first
                ' "--(SELECT)" starts collecting lines, and a second one drops what was collected
                ' and stops. "RETURN" ends the scan and appends the ORDER BY.
                For Each i As DataRow In dt.Rows
                    Dim sText As String = CStr(i(0)).Trim
                    Dim sTextU As String = sText.ToUpper
                    If sTextU.Contains(" OUTPUT") Then
                        sOutput = sText.Trim.Split(" ")(0)    '@ID
                    ElseIf sTextU.Equals("--(SELECT)") Then
                        If lSelect Then
                            sSelect = ""
                            Exit For
                        Else
                            lSelect = True
                        End If
                    ElseIf sTextU.Equals("RETURN") Then
                        If String.IsNullOrEmpty(sSelect) Then
                            Exit For
                        Else
                            ' Cuts a trailing condition joiner: "x = 1 AND " loses its last five
                            ' characters and becomes "x = 1".
                            If sSelect.Trim.EndsWith("AND") Then
                                sSelect = sSelect.Substring(0, sSelect.Length - 5)
                            End If
                            ' Orders by the right side of the output-parameter line, so "@ID=Codi"
                            ' gives "ORDER BY Codi".
                            sSelect &= "ORDER BY " & sCodi.Split("=")(1)
                            Exit For
                        End If
                    Else
                        If lSelect Then
                            ' The "@Output=" line is kept as sCodi. A line naming the LinkDB
                            ' parameter is dropped from the query, and its left side is added
                            ' beside the code column instead: "@ID=Codi" plus "Nom=@Cliente"
                            ' becomes "Codi, Nom".
                            If sText.ToUpper.StartsWith(sOutput.ToUpper & "=") Then
                                sCodi = sText
                            ElseIf sText.ToUpper.Contains("@" & .LinkDB.ToUpper) Then
                                sSelect = sSelect.Replace(sCodi, sCodi.Split("=")(1) & ", " & sText.Split("=")(0))
                                sText = ""
                            End If
                            sSelect &= sText & " "
                        End If
                    End If
                Next
                ' Removes a WHERE left empty once its conditions were taken out.
                sSelect = sSelect.Replace("WHERE  ORDER BY", "ORDER BY")

                'Cerquem variables
                Dim nPos As Integer = 0
                ' Each @variable, ending at a space, comma or "=", is replaced by its quoted value
                ' with quotes doubled, so A'B becomes 'A''B'. nPos skips past the inserted value,
                ' so an "@" inside a value is not scanned again.
                While sSelect.IndexOf("@", nPos) <> -1
                    Dim nIni As Integer = sSelect.IndexOf("@", nPos)
                    Dim sVariable As String = sSelect.Substring(nIni).Split(" ")(0)
                    If sVariable.Contains(",") Then sVariable = sVariable.Split(",")(0)
                    If sVariable.Contains("=") Then sVariable = sVariable.Split("=")(0)

                    Dim sVariableVar As String = _m6.Conexión.VariableGet(sVariable.Substring(1))
                    If String.IsNullOrEmpty(sVariableVar) Then sVariableVar = _m6.Conexión.M6Global.VariableGet(sVariable.Substring(1), True)
                    If String.IsNullOrEmpty(sVariableVar) Then sVariableVar = _m6.Conexión.M6Global.VariableGet(sVariable.Substring(1), False)

                    Dim sValor As String = "'" & Replace(sVariableVar, "'", "''") & "'"
                    sSelect = sSelect.Substring(0, nIni) & sValor & sSelect.Substring(nIni + sVariable.Length)
                    nPos = nIni + sValor.Length
                End While

                ' LogOutToken is saved, set True for this query and restored afterwards.
                Dim lLogOut As Boolean = Rutinas.LogOutToken
                Rutinas.LogOutToken = True
                If String.IsNullOrEmpty(sSelect) Then
                    dt = Nothing
                Else
                    Try
                        dt = _m6.Conexión.DeSQLaTable(sSelect)
                        ' An exception, or a result with fewer than two columns, leaves TableDesc
                        ' as Nothing.
                        If Not IsNothing(dt) Then If dt.Columns.Count < 2 Then dt = Nothing
                    Catch ex As Exception
                        dt = Nothing
                    End Try
                End If
                Rutinas.LogOutToken = lLogOut

                .TableDesc = dt
                If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' Spreads a text change: it marks the bound record as being written, stores the text in
    ''' variables, refreshes the description, runs the change actions and, when flagged, calls the
    ''' record's Función.
    ''' </summary>
    Private Sub m6Text_Changed(ByVal Sender As Object)
        Dim m6 As m6Text = Sender
        Dim sTable As String = m6(m6Text.eParámetros.LinkDBDesc)
        Dim sFunció As String = m6(m6Text.eParámetros.Función)
        Dim lCodi As Boolean = False

        With m6
            Dim lModificat As Boolean = False

            If Not IsNothing(.DataRW) Then
                Dim sAcciónData = _m6.Conexión.VariableGet("m6AcciónData")
                ' The record's state is left alone while the data action is OK, CANCEL or INSERT,
                ' or while the record is only being shown.
                If sAcciónData <> "OK" And sAcciónData <> "CANCEL" And sAcciónData <> "INSERT" Then
                    If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
                End If
            End If

            ' Modification is read before the text is propagated and is used at the end to decide
            ' whether Función runs.
            If Not IsNothing(.DataRW) And Not String.IsNullOrEmpty(sFunció) Then
                If Not .DataRW.Mostrant Then lModificat = .DataModificado
            End If

            If Not String.IsNullOrEmpty(.LinkDB) Then
                If .Log Then GravarLog(.LinkDB, .Texto, Connexió.VariableGet("m6Acción"))

                _m6.Conexión.VariableSet(.LinkDB, .Texto, False)
                ' With DataRW present and Código set, the second global set decides lCodi and
                ' overrides the first.
                If .VarSet Then lCodi = VariableSetGlobal(.LinkDB, .Texto, False)
                If Not IsNothing(.DataRW) Then
                    If .Código Then lCodi = VariableSetGlobal(.LinkDB, .Texto, True)
                End If

                If Not String.IsNullOrEmpty(sTable) Then
                    'obtenemos el origen de datos del store procedure
                    If (String.IsNullOrEmpty(.Texto) Or m6.Visibility = Windows.Visibility.Collapsed) Then
                        .LinkDesc = ""
                    Else
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                        .LinkDesc = _m6.Conexión.ObtenerOutputSP(sTable)
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                    End If
                End If

                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, .DataRW, False)
                    End Select
                Next

                If lModificat Then .DataRW.Funció(sFunció, .LinkDB, True)
            End If
        End With

        ' Código_Changed runs only after all of the text's updates are done.
        If lCodi Then Código_Changed(Me)
    End Sub

    ''' <summary>
    ''' Focus goes to cnDefTPV when it exists, otherwise to the text. "M6LNK" publishes the value,
    ''' records the link source in _CnLink and _CnLinkS and opens the linked form. "M6RV" replaces
    ''' the text with the output of the named procedure.
    ''' </summary>
    Private Sub m6Text_Click(ByVal Sender As Object)
        Dim m6 As m6Text = Sender

        If IsNothing(cnDefTPV) Then
            m6.Focus()
        Else
            cnDefTPV.Focus()
        End If

        With m6
            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, .Texto, True)
                        _CnLink = m6
                        _CnLinkS = .LinkDB
                        Mdi.TextDesc = .TextDesc
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False, "", 0, "", 0, "", False)
                        _CT = False
                    Case "M6RV"
                        .Texto = _m6.Conexión.ObtenerOutputSP(a.ObjetoAcción)
                End Select
            Next
        End With

    End Sub

    ''' <summary>
    ''' TextEnCurs tracks the text field that last received focus.
    ''' </summary>
    Private Sub m6Text_GotFocus(ByVal Sender As Object)
        Dim m6 As m6Text = Sender

        TextEnCurs = m6
    End Sub

    ''' <summary>
    ''' A changed date fires m6Text_Changed before the popup is removed and unhooked. The two fields
    ''' are then cleared so ShowCalendar can open a new one.
    ''' </summary>
    Private Sub m6Text_HideCalendar(ByVal Sender As Object)
        Dim m6 As m6Text = Sender

        If Not IsNothing(_m6CalendarTmp) Then
            If m6.Texto <> _CalendarTmp Then m6Text_Changed(m6)
            If Not IsNothing(_m6CalendarTmp) Then
                _frm.pan.Children.Remove(_m6CalendarTmp)
                RemoveHandler _m6CalendarTmp.m6Calendar_Changed, AddressOf m6CalendarTmp_Changed
                _m6CalendarTmp = Nothing
                _CalendarTmp = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Key handling is delegated to KeyData.
    ''' </summary>
    Private Sub m6Text_KeyDown(sender As UserControl, key As Key)
        KeyData(sender, key)
    End Sub

    ''' <summary>
    ''' Opens at most one popup at a time, and only for editable text. It sits at the text's
    ''' position within _frm.pan, 4 left and height minus 20 down, so a field at (100,50) with
    ''' height 30 puts it at (96,60).
    ''' </summary>
    Private Sub m6Text_ShowCalendar(ByVal Sender As Object)
        Dim m6 As m6Text = Sender

        If m6.Editable And IsNothing(_m6CalendarTmp) Then
            Dim m As New m6Calendar
            Dim Point As Point = m6.TransformToAncestor(_frm.pan).Transform(New Point(0, 0))
            _frm.pan.Children.Add(m)
            m.RenderTransform = New TranslateTransform(Point.X - 4, Point.Y + m6.ActualHeight - 20)
            m.IsTabStop = False
            m.HorizontalAlignment = Windows.HorizontalAlignment.Left
            m.VerticalAlignment = Windows.VerticalAlignment.Top

            _m6CalendarTmp = m
            With m
                .Name = "CalendarTmp"
                .Params = ""
                .Visibility = Windows.Visibility.Visible
                .IsEnabled = True
                ' Tag keeps the source text so the calendar's change handler can reach it.
                .Tag = m6

                ' A date that can't be parsed starts the calendar at the current time.
                If IsDate(m6.Texto) Then
                    .Fecha = CDate(m6.Texto)
                Else
                    .Fecha = Now
                End If

                AddHandler .m6Calendar_Changed, AddressOf m6CalendarTmp_Changed
            End With
            ' The snapshot lets HideCalendar tell whether the date really changed.
            _CalendarTmp = m6.Texto
        End If
    End Sub

    Private Sub m6Text_ShowText(ByVal Sender As Object)
        Dim m6 As m6Text = Sender

        ' Shows help for the text through Mdi.Help.
        Mdi.Help(m6)
    End Sub

    ''' <summary>
    ''' Runs the timer's actions in order. "M6EXE" executes a procedure, and a non-zero login result
    ''' logs out and skips the remaining actions.
    ''' </summary>
    Private Sub m6Timer_Tick(sender As Object)
        Dim m As m6Timer = sender

        With m
            For Each a As m6Acción In .AccionesTick
                Select Case a.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                            Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
        End With
    End Sub

    Private Sub m6WebRequest_Changed(sender As Object, sMsg As String, lError As Boolean)
        Dim m As m6WebRequest = sender

        ' Errors are shown titled with LinkDB. Otherwise the response is stored in the variable
        ' named by LinkDB and the change actions run, and without LinkDB the response is ignored.
        If lError Then
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "m6WebRequest " & m.LinkDB)
        Else
            If Not String.IsNullOrEmpty(m.LinkDB) Then
                _m6.Conexión.VariableSet(m.LinkDB, sMsg, False)

                For Each a As m6Acción In m.AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End Select
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads headers and then body from their procedures. A failed login check after either returns
    ''' before Send, so no request goes out half-built.
    ''' </summary>
    Private Sub m6WebRequest_Send(sender As Object)
        Dim m As m6WebRequest = sender

        m.TableHeaders = _m6.Conexión.DeSPaTable(m(m6WebRequest.eParámetros.LEC_Headers), False)
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
            Acció("LogOutToken")
            Exit Sub
        End If

        m.TableBody = _m6.Conexión.DeSPaTable(m(m6WebRequest.eParámetros.LEC_Body), False)
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
            Acció("LogOutToken")
            Exit Sub
        End If

        m.Send()

    End Sub

    Private Sub Panel_Activate(ByVal sender As Object, ByVal nPanel As Integer, ByVal nLabel As Integer)
        ' Only vertical panels inside grids that are direct children of pan are visited. The one
        ' whose Label equals nLabel becomes active, and any flagged Visible but not shown is made
        ' visible before the layout refresh.
        For Each g As Grid In _frm.pan.Children.OfType(Of Grid)()
            For Each c As UIElement In g.Children
                If TypeOf (c) Is Panel Then
                    Dim m6 As Panel = c
                    If m6.IsVertical Then
                        m6.IsActivo = (m6.Label = nLabel)
                        If m6.Visible And Not m6.IsVisible Then m6.Visibility = Visibility.Visible
                    End If
                End If
            Next
        Next

        ActualitzarPanels()
    End Sub

    Private Sub Panel_IsExpandedChange(sender As Object)
        Dim m6PanelMov As Panel = sender

        ' Layout is refreshed before the expand or contract actions run.
        ActualitzarPanels()

        If m6PanelMov.IsExpanded Then
            For Each a As m6Acción In m6PanelMov.AccionesExpanded
                Select Case a.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                End Select
            Next
        Else
            For Each a As m6Acción In m6PanelMov.AccionesContracted
                Select Case a.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                End Select
            Next
        End If
    End Sub

    Private Sub Panel_IsVisibleChange(sender As Object)
        Dim m6PanelMov As Panel = sender

        ' Every vertical panel is told the changed panel's Label and Visible flag so it can hide
        ' or show itself.
        For Each g As Grid In _frm.pan.Children.OfType(Of Grid)()
            For Each c As UIElement In g.Children
                If TypeOf (c) Is Panel Then
                    Dim m6 As Panel = c
                    If m6.IsVertical Then
                        m6.Ocultar(m6PanelMov.Label, m6PanelMov.Visible)
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub AbrirDoc()
        ' Passes Doc to the form's own AbrirDoc.
        _frm.AbrirDoc(Doc)
    End Sub

End Class
