' Handles form and control events for a maintenance form built from configurable m6 controls. Each
' control handler writes the control's value into a connection variable named by its LinkDB,
' optionally logging it and copying it to the global variables. It then walks the control's action
' list: M6CT refreshes other controls through ActualitzarControls, M6EXE runs ActualizarBDD, M6ACC
' runs the action name a stored procedure returns through Acció, and M6LNK opens the linked form
' through Mdi.Opció. After database calls, an m6LoginResult other than "0" sends the form to
' Acció("LogOutToken"), and a True result from VariableSetGlobal ends the handler with
' Código_Changed(Me).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Dralefen.Datos
Partial Friend Class cFrmMantenimiento
    Inherits cFrm
#Region "Declaraciones"
    ''' <summary>
    ''' Declared WithEvents so the GotFocus and SizeChanged handlers below are bound to this form
    ''' instance.
    ''' </summary>
    Private WithEvents _frm As frmMantenimiento
    Private WithEvents _DocEnCurs As m6Doc = Nothing
    Private _m6 As Mantenimiento
    ''' <summary>
    ''' Focus order used by the KeyDown handlers of controls that are not inside a DataRW; moving
    ''' past the last entry wraps to index 0.
    ''' </summary>
    Private ReadOnly _m6cns As New List(Of UserControl)
    Private _ADFS As String = ""
    Private _ADFSToken As String = ""
    Private _CalendarTmp As String
    Private _CnFocus As IInputElement = Nothing
    Private _CnFocusCT As IInputElement = Nothing
    ''' <summary>
    ''' The control that started the latest link or stored-procedure action, and its LinkDB,
    ''' recorded before Mdi.Opció or Acció is called.
    ''' </summary>
    Private _CnLink As UserControl = Nothing
    Private _CnLinkS As String = ""
    Private _CnPrimer As UserControl = Nothing
    Private _CodiAvansIns As String = ""
    Private _Docs As Boolean = False
    Private _DocsData As Boolean = False
    Private _FileTxt As String = ""
    Private _Firma As Boolean = False
    Private _LeerDEnlace As Boolean = False
    Private _LeerEnlazar As String = "0"
    Private _SHA1 As String = ""
    Private _SHA2 As String = ""
    Private _InPanels As Boolean = False
    Private _InLoad As Boolean = False
    Private _InResize As Boolean = False
    Private _InColEdited As Boolean = False
    Private _HasDraw As Boolean = False
    Private _BorrarChecklist As Boolean = False
    Private _Htmls As Boolean = False
    Private _m6CalendarTmp As m6Calendar = Nothing
    Private _m6Opción As Integer = 0
    Private _m6Box As MsgBoxResult = 0
    Private _m6EditGrid As m6EditGrid = Nothing
    ''' <summary>
    ''' Read through Tancant; while True, size changes no longer re-lay out the panels.
    ''' </summary>
    Private _Tancant As Boolean = False

    Friend ReadOnly Property Tancant As Boolean
        Get
            Return _Tancant
        End Get
    End Property
#End Region
#Region "Eventos Form"
    ''' <summary>
    ''' Reports this form as activated to Multiform, except when there is no Multiform or it is
    ''' rereading (_InReleer).
    ''' </summary>
    Private Sub ofrm_GotFocus(sender As Object, e As RoutedEventArgs) Handles _frm.GotFocus
        If IsNothing(Multiform) Then Exit Sub
        If Multiform._InReleer Then Exit Sub
        Call Multiform.Frm_Activado(Me)
    End Sub
    Private Sub ofrm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles _frm.SizeChanged
        ' Static local kept per instance across calls; it starts at 0x0, so the first real size
        ' always counts as a change. Repeated events with the same size are ignored.
        Static dMida As New Size(0, 0)
        ' Forms whose Tipus is "B" never re-lay out on resize.
        If Tipus <> "B"c Then
            If Not e.NewSize.Equals(dMida) Then
                dMida = e.NewSize
                ' No relayout while panels are being built (_InPanels) or while the form is
                ' closing (_Tancant).
                If _InPanels = False And _Tancant = False Then
                    ' _InResize stays True only for the relayout and the HTML refresh, and is
                    ' reset afterwards.
                    _InResize = True
                    Call ActualitzarPanels()
                    If _Htmls Then Call ActualizarHtmls()
                    _InResize = False
                End If
            End If
        End If
    End Sub
#End Region
#Region "Eventos Controles"
    ''' <summary>
    ''' Stores the integer result as text under LinkDB and then runs only the M6CT actions. With an
    ''' empty LinkDB nothing is stored and no action runs.
    ''' </summary>
    Private Sub m62FA_Changed(ByVal sender As Object, ByVal nResult As Integer)
        Dim cn As m62FA = CType(sender, m62FA)
        If Not String.IsNullOrEmpty(cn.LinkDB) Then
            _m6.Conexión.VariableSet(cn.LinkDB, CStr(nResult))
            For Each Acción As m6Acción In cn.AccionesChanged
                Select Case Acción.TipoAcción
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, Nothing, False)
                End Select
            Next
        End If
    End Sub
    Private Sub m6Button_Click(ByVal sender As Object)
        Dim cn As m6Button = CType(sender, m6Button)
        ' Focus leaves the button before any action runs: to cnDefTPV if set, else to the DataRW
        ' panel, else to the form panel. Mdi.DoEvents is then called before the actions read any
        ' variables.
        If IsNothing(cnDefTPV) Then
            If IsNothing(cn.DataRW) Then
                _frm.pan.Focus()
            Else
                cn.DataRW.panData.Focus()
            End If
        Else
            cnDefTPV.Focus()
        End If
        Call Mdi.DoEvents()
        With cn
            Dim Ac As m6Acción = Nothing
            ' For Tipus "B", the ESC and OK parameters set Mdi.m6BoxResult. If both are "S", the
            ' result is "OK" because it is assigned last.
            If Tipus = "B"c Then
                If cn(m6Button.eParámetros.ESC) = "S" Then Mdi.m6BoxResult = "ESC"
                If cn(m6Button.eParámetros.OK) = "S" Then Mdi.m6BoxResult = "OK"
            End If
            ' Actions run in list order. M6LNK is only remembered, so the link opens after every
            ' other action. If several M6LNK entries exist, only one link opens.
            For Each Acción As m6Acción In .AccionesClick
                Select Case Acción.TipoAcción
                    Case "M6LNK"
                        Ac = Acción
                    Case "M6ACC"
                        ' True when Tipus is Z, G or W. For those forms the connection's M6 flag
                        ' is off while the stored procedure runs and the returned action executes,
                        ' then it is set back.
                        If "ZGW".IndexOf(Tipus) <> -1 Then
                            _m6.Conexión.M6 = False
                        End If
                        _CnLink = cn
                        _CnLinkS = cn.LinkDB
                        Call Acció(_m6.Conexión.ObtenerOutputSP(Acción.ObjetoAcción))
                        If "ZGW".IndexOf(Tipus) <> -1 Then
                            _m6.Conexión.M6 = True
                        End If
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, .DataRW, False)
                    Case "M6EXE"
                        Call _m6.Conexión.ActualizarBDD(Acción.ObjetoAcción)
                        ' A login result other than "0" drops any pending link, logs out and stops
                        ' the loop, so no later action runs.
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Ac = Nothing
                            Call Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
            If Not IsNothing(Ac) Then
                ' Opening the link clears _CnFocusCT first and resets _CT afterwards.
                _CnFocusCT = Nothing
                _CnLink = cn
                _CnLinkS = cn.LinkDB
                Call Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                _CT = False
            End If
        End With

    End Sub
    ''' <summary>
    ''' Sets the date variable, then reloads the day values from the procedure named by LinkDBSel.
    ''' Only after that does it check the login result and run the M6CT actions.
    ''' </summary>
    Private Sub m6Calendar_Changed(ByVal sender As Object)
        Dim cn As m6Calendar = CType(sender, m6Calendar)
        Dim bData As Boolean = False
        With cn
            If Not String.IsNullOrEmpty(cn.LinkDB) Then
                ' When Log is set, the log entry is written before the variable is changed.
                If cn.Log Then
                    Call GravarLog(.LinkDB, CStr(cn.Fecha), Connexió.VariableGet("m6Acción"))
                End If
                _m6.Conexión.VariableSet(cn.LinkDB, CStr(cn.Fecha))
                If cn.VarSet Then
                    bData = VariableSetGlobal(cn.LinkDB, CStr(cn.Fecha))
                End If
                cn.ValoresDías = _m6.Conexión.DeSPaTable(cn(m6Calendar.eParámetros.LinkDBSel))
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                    Call Acció("LogOutToken")
                    ' On logout the handler returns early, so Código_Changed is skipped even if
                    ' the global variable changed.
                    Exit Sub
                Else
                    For Each Acción As m6Acción In .AccionesChanged
                        Select Case Acción.TipoAcción
                            Case "M6CT"
                                Call ActualitzarControls(Acción.ObjetoAcción, Nothing)
                        End Select
                    Next
                End If
            End If
        End With
        ' Runs after the With block, so it follows every M6CT refresh.
        If bData Then Call Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' The four m6CalendarA_* variables are set before the LinkDBUpd update so that call can read
    ''' the clicked day, key and colours. A nonzero result counts as True and redraws the calendar.
    ''' </summary>
    Private Sub m6Calendar_DayChanged(ByVal sender As Object, ByVal dFecha As Date, ByVal sKey As String, ByVal nColor As Integer, ByVal nFondoTexto As Integer)
        Dim cn As m6Calendar = CType(sender, m6Calendar)
        _m6.Conexión.VariableSet("m6CalendarA_Fecha", CStr(dFecha))
        _m6.Conexión.VariableSet("m6CalendarA_Key", sKey)
        _m6.Conexión.VariableSet("m6CalendarA_Color", CStr(nColor))
        _m6.Conexión.VariableSet("m6CalendarA_FondoTexto", CStr(nFondoTexto))
        Dim nResult As Integer = _m6.Conexión.ActualizarBDD(cn(m6Calendar.eParámetros.LinkDBUpd))
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
            Call Acció("LogOutToken")
        Else
            If nResult Then cn.Mostrar()
        End If
    End Sub
    ''' <summary>
    ''' Annual counterpart of m6Calendar_Changed keyed on Año. It writes no log, and the
    ''' VariableSetGlobal result is discarded, so Código_Changed is never called from here.
    ''' </summary>
    Private Sub m6CalendarA_Changed(ByVal sender As Object)
        Dim cn As m6CalendarA = CType(sender, m6CalendarA)
        With cn
            If Not String.IsNullOrEmpty(cn.LinkDB) Then
                _m6.Conexión.VariableSet(cn.LinkDB, cn.Año)
                If cn.VarSet Then
                    VariableSetGlobal(cn.LinkDB, cn.Año)
                End If
                cn.ValoresDías = _m6.Conexión.DeSPaTable(cn(m6CalendarA.eParámetros.LinkDBSel))
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                    Call Acció("LogOutToken")
                Else
                    For Each Acción As m6Acción In cn.AccionesChanged
                        Select Case Acción.TipoAcción
                            Case "M6CT"
                                Call ActualitzarControls(Acción.ObjetoAcción, Nothing)
                        End Select
                    Next
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Same update as m6Calendar_DayChanged, but the redraw is positioned on dFecha. The DayChanged
    ''' actions then run, and an M6EXE that logs out stops the loop.
    ''' </summary>
    Private Sub m6CalendarA_DayChanged(ByVal sender As Object, ByVal dFecha As Date, ByVal sKey As String, ByVal nColor As Integer, ByVal nFondoTexto As Integer)
        Dim cn As m6CalendarA = CType(sender, m6CalendarA)
        _m6.Conexión.VariableSet("m6CalendarA_Fecha", CStr(dFecha))
        _m6.Conexión.VariableSet("m6CalendarA_Key", sKey)
        _m6.Conexión.VariableSet("m6CalendarA_Color", CStr(nColor))
        _m6.Conexión.VariableSet("m6CalendarA_FondoTexto", CStr(nFondoTexto))
        Dim nResult As Integer = _m6.Conexión.ActualizarBDD(cn(m6CalendarA.eParámetros.LinkDBUpd))
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
            Call Acció("LogOutToken")
        Else
            If nResult Then cn.Mostrar(dFecha)
            For Each Acción As m6Acción In cn.AccionesDayChanged
                Select Case Acción.TipoAcción
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        Call _m6.Conexión.ActualizarBDD(Acción.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Call Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
        End If
    End Sub
    ''' <summary>
    ''' The temporary calendar reaches its text box through Tag, which must hold an m6Text.
    ''' </summary>
    Private Sub m6CalendarTmp_Changed(sender As Object)
        Dim cn As m6Calendar = CType(sender, m6Calendar)
        Dim cnText As m6Text = CType(cn.Tag, m6Text)
        Dim bInfocus As Boolean = cnText.InFocus
        ' InFocus is turned off while the date text is written and selected, then restored to its
        ' earlier value.
        With cnText
            .InFocus = False
            .Texto = CStr(cn.Fecha)
            Call .SelectAll()
            .InFocus = bInfocus
        End With
        _CalendarTmp = cnText.Texto
        ' The popup closes only when a day was clicked, so other date changes keep it open.
        If cn.ClickDay Then cnText.HideCalendar()
    End Sub
    Private Sub m6Check_Changed(ByVal sender As Object)
        Dim cn As m6Check = CType(sender, m6Check)
        Dim bData As Boolean = False
        With cn
            ' The DataRW is switched to eEstatData.Escriure unless m6AcciónData is "OK" or
            ' "CANCEL" or the DataRW is showing data (Mostrant).
            If Not IsNothing(.DataRW) Then
                Select Case _m6.Conexión.VariableGet("m6AcciónData")
                    Case "OK", "CANCEL"
                    Case Else
                        If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
                End Select
            End If
            If Not String.IsNullOrEmpty(cn.LinkDB) Then
                If cn.Log Then
                    Call GravarLog(cn.LinkDB, IIf(cn.Check, "1", "0"), Connexió.VariableGet("m6Acción"))
                End If
                ' The check state is stored as "1" or "0".
                _m6.Conexión.VariableSet(cn.LinkDB, IIf(cn.Check, "1", "0"))
                If cn.VarSet Then
                    bData = VariableSetGlobal(cn.LinkDB, IIf(cn.Check, "1", "0"))
                End If
                For Each Acción As m6Acción In cn.AccionesChanged
                    Select Case Acción.TipoAcción
                        Case "M6CT"
                            Call ActualitzarControls(Acción.ObjetoAcción, cn.DataRW, False)
                    End Select
                Next
            End If
        End With
        ' Called after the actions only when VariableSetGlobal reported a change.
        If bData Then Call Código_Changed(Me)
    End Sub
    Private Sub m6Check_Click(ByVal sender As Object)
        Dim cn As m6Check = CType(sender, m6Check)
        If IsNothing(cnDefTPV) Then
            cn.Focus()
        Else
            cnDefTPV.Focus()
        End If
        With cn
            ' Unlike the button, M6LNK opens its form as soon as it is reached. It first copies
            ' the check state to the globals with the extra True argument.
            For Each Acción As m6Acción In .AccionesClick
                Select Case Acción.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(cn.LinkDB, IIf(cn.Check, "1", "0"), True)
                        _CnLink = cn
                        _CnLinkS = cn.LinkDB
                        Call Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                        _CT = False
                    Case "M6RV"
                        ' Uses the stored procedure's output as the new check state.
                        cn.Check = _m6.Conexión.ObtenerOutputSP(Acción.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    Private Sub m6Check_GotFocus(ByVal sender As Object)
        ' Records this check as the current input control.
        TextEnCurs = CType(sender, m6Check)
    End Sub
    Private Sub m6Check_KeyDown(sender As UserControl, [key] As Key)
        Dim cn As m6Check = CType(sender, m6Check)
        If IsNothing(cn.DataRW) Then
            ' Moves focus to the next control in the form's list, wrapping around: with 3
            ' controls, index 2 goes to index 0. Inside a DataRW, the DataRW's own list is used.
            ' KeyData runs after the focus change.
            Dim nFoc As Integer = _m6cns.IndexOf(cn)
            If nFoc = _m6cns.Count - 1 Then
                _m6cns(0).Focus()
            Else
                _m6cns(nFoc + 1).Focus()
            End If
        Else
            Dim nFoc As Integer = cn.DataRW._m6cns.IndexOf(cn)
            If nFoc = cn.DataRW._m6cns.Count - 1 Then
                cn.DataRW._m6cns(0).Focus()
            Else
                cn.DataRW._m6cns(nFoc).Focus()
            End If
        End If
        Call KeyData(sender, key)
    End Sub
    Private Sub m6CheckList_Changed(ByVal sender As Object)
        Dim cn As m6CheckList = CType(sender, m6CheckList)
        Dim bData As Boolean = False
        With cn
            If Not String.IsNullOrEmpty(cn.LinkDB) Then
                ' Acts only when the value differs from ValueOld, except for Tipus "I", which
                ' always acts. ValueOld is updated first, so a later event with the same value is
                ' ignored.
                If (cn.Value <> cn.ValueOld) Or Tipus = "I"c Then
                    cn.ValueOld = cn.Value
                    If cn.Log Then
                        Call GravarLog(cn.LinkDB, cn.Value, Connexió.VariableGet("m6Acción"))
                    End If
                    _m6.Conexión.VariableSet(cn.LinkDB, cn.Value)
                    If cn.VarSet Then
                        bData = VariableSetGlobal(cn.LinkDB, cn.Value)
                    End If
                    For Each Acción As m6Acción In cn.AccionesChanged
                        Select Case Acción.TipoAcción
                            Case "M6CT"
                                Call ActualitzarControls(Acción.ObjetoAcción, Nothing)
                        End Select
                    Next
                End If
            End If
        End With
        If bData Then Call Código_Changed(Me)
    End Sub
    Private Sub m6CheckList_Click(ByVal sender As Object)
        Dim cn As m6CheckList = CType(sender, m6CheckList)
        If IsNothing(cnDefTPV) Then
            cn.Focus()
        Else
            cnDefTPV.Focus()
        End If
        With cn
            For Each Acción As m6Acción In .AccionesClick
                Select Case Acción.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(cn.LinkDB, CStr(cn.Value), True)
                        _CnLink = cn
                        _CnLinkS = cn.LinkDB
                        ' Opens the linked form with the third argument False, unlike the other
                        ' link handlers.
                        Call Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False)
                        _CT = False
                    Case "M6RV"
                        ' Replaces the list value with the stored procedure's output.
                        cn.Value = _m6.Conexión.ObtenerOutputSP(Acción.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Always cycles through the form-level list, even when the control sits inside a DataRW.
    ''' </summary>
    Private Sub m6CheckList_KeyDown(sender As UserControl, [key] As Key)
        Dim cn As m6CheckList = CType(sender, m6CheckList)
        Dim nFoc As Integer = _m6cns.IndexOf(cn)
        If nFoc = _m6cns.Count - 1 Then
            _m6cns(0).Focus()
        Else
            _m6cns(nFoc + 1).Focus()
        End If
        Call KeyData(sender, key)
    End Sub
    Private Sub m6CrossGrid_Changed(ByVal sender As Object, ByVal sColumna As String, ByVal sFila As String, ByVal sVars As String)
        Dim cn As m6CrossGrid = CType(sender, m6CrossGrid)
        Dim bData As Boolean = False
        With cn
            ' sVars holds pairs such as "a=1¨b=2", giving a=1 and b=2. Pairs are applied only when
            ' the "¨" separator is present, so a lone pair is not stored. Each item must contain
            ' "=", and only the text between the first and second "=" is taken as the value.
            If sVars.Contains("¨") Then
                Dim lVars As String() = sVars.Split("¨"c)
                For Each sVar In lVars
                    _m6.Conexión.VariableSet(sVar.Split("="c)(0), sVar.Split("="c)(1))
                    ' Or accumulates the results, so any pair that changes a global leads to
                    ' Código_Changed after the actions.
                    bData = bData Or VariableSetGlobal(sVar.Split("="c)(0), sVar.Split("="c)(1), True)
                Next
            End If
            For Each Acción As m6Acción In .AccionesChanged
                Select Case Acción.TipoAcción
                    Case "M6ACC"
                        If "ZGW".IndexOf(Tipus) <> -1 Then
                            _m6.Conexión.M6 = False
                        End If
                        _CnLink = cn
                        _CnLinkS = cn.LinkDB
                        Call Acció(_m6.Conexión.ObtenerOutputSP(Acción.ObjetoAcción))
                        If "ZGW".IndexOf(Tipus) <> -1 Then
                            _m6.Conexión.M6 = True
                        End If
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        Call _m6.Conexión.ActualizarBDD(Acción.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Call Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
        End With
        If bData Then Call Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' Double-click runs the click actions. M6LNK opens immediately, and M6EXE runs here without a
    ''' login check.
    ''' </summary>
    Private Sub m6CrossGrid_DobleClick(ByVal sender As Object, ByVal button As System.Windows.Input.MouseButton)
        Dim cn As m6CrossGrid = CType(sender, m6CrossGrid)
        _CnLink = cn
        _CnLinkS = cn.LinkDB
        With cn
            For Each Acción As m6Acción In .AccionesClick
                Select Case Acción.TipoAcción
                    Case "M6LNK"
                        _CnLink = cn
                        _CnLinkS = .LinkDB
                        Call Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                        _CT = False
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        Call _m6.Conexión.ActualizarBDD(Acción.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    Private Sub m6CrossGrid_RowEdited(ByVal sender As Object, ByVal sID As String)
        Dim cn As m6CrossGrid = CType(sender, m6CrossGrid)
        ' m6MenúId holds the edited row's ID only while the RowEdited actions run and is reset to
        ' "" afterwards.
        _m6.Conexión.VariableSet("m6MenúId", sID)
        With cn
            For Each Acción As m6Acción In .AccionesRowEdited
                Select Case Acción.TipoAcción
                    Case "M6CT"
                        Call ActualitzarControls(Acción.ObjetoAcción, Nothing, False)
                    Case "M6EXE"
                        Call _m6.Conexión.ActualizarBDD(Acción.ObjetoAcción)
                End Select
            Next
        End With
        _m6.Conexión.VariableSet("m6MenúId", "")
    End Sub
    ''' <summary>
    ''' Looks up the form actions for the DataRW's LinkForm and applies only the first one marked
    ''' "M6ACT", scoped to this DataRW. If there is none, Find returns Nothing and nothing happens.
    ''' </summary>
    Private Sub m6DataRW_Activated(ByVal sender As Object)
        Dim cn As m6DataRW = CType(sender, m6DataRW)
        Dim lB As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(cn.LinkForm)
        Dim ac = lB.Find(Function(x) x.Accion = "M6ACT")
        If Not IsNothing(ac) Then
            Call ActualitzarControls(ac.ObjetoDB, cn)
        End If
    End Sub
#End Region
End Class
