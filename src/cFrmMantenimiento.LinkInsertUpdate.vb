' Runs the steps of a maintenance form that follow a link to another form, save a record, and come
' back to the form. AcciónEnlace decides from a '·'-separated action string whether to stop,
' close, or open the target form through Mdi.Opció. Before opening, it stores the toolbar in
' _CnLink and "m6ToolBar" in _CnLinkS. ActivarFrm later reads that shared state to decide what to
' refresh and focus, and finishes any pending reselect or close flagged by _LeerDEnlace and
' _LeerEnlazar. AcciónM6INS and AcciónM6UPD share one save sequence around the m6Acción variable,
' with optional hooks before and after the save.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Map
Imports Dralefen.Datos.M6Global

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Propiedades Locales"

#End Region


#Region "Funciones Internas"

    ''' <summary>
    ''' Applies a link action described by s; the 3rd, 4th and 5th '·' fields (as read by TreuVar)
    ''' give the action code, the target form number and a stored procedure name.
    ''' </summary>
    Private Sub AcciónEnlace(s As String)
        _LeerEnlazar = TreuVar(s, 3, "·"c)
        If _LeerEnlazar = "3" Then
            Try
                ' Code "3" means the action is decided at run time: the output of the procedure
                ' named in field 5 replaces the code and is then handled like any other code.
                _LeerEnlazar = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5, "·"c))
            Catch ex As Exception
                ' A failing procedure is treated as code "0", so the form is just unlocked and
                ' nothing is opened.
                _LeerEnlazar = "0"
            End Try
        End If

        ' "0" unlocks and stops, "1" unlocks and closes this form, "2" and "4" go on to open the
        ' target, and any other value leaves without unlocking.
        Select Case _LeerEnlazar
            Case "0"
                _m6.Lock(False)
                Exit Sub
            Case "1"
                _m6.Lock(False)
                Acció("Cerrar")
                Exit Sub
            Case "2", "4"
            Case Else
                Exit Sub
        End Select

        ' CInt needs a numeric 4th field, otherwise it throws; a value of zero or less means there
        ' is no form to open.
        Dim iK As Integer = CInt(TreuVar(s, 4, "·"c))
        ' Set before opening so that ActivarFrm can run the pending reselect when this form is
        ' activated again after the linked form.
        _LeerDEnlace = True
        If iK > 0 Then
            Dim c As Char = _m6.LeerTipoForm(iK)
            ' Remembering the toolbar as the link source makes ActivarFrm skip every
            ' control-specific branch, and the "m6ToolBar" name is what it later clears and
            ' resets.
            _CnLink = Mdi.tbh
            _CnLinkS = "m6ToolBar"
            Mdi.Opció(c, iK, True, "", 0, "", 0, "", False)
            ' For form type "B" the reselect happens here. The inner check matters because Opció
            ' may already have reactivated this form, and ActivarFrm would then have consumed the
            ' flag.
            If c = "B"c Then
                If _LeerDEnlace Then
                    _LeerDEnlace = False
                    _m6.Lock(False)
                    Acció("M6SEL")
                End If
            End If
        Else
            ' With no target form, the reselect is done at once and ActivarFrm has nothing
            ' pending.
            _LeerDEnlace = False
            _m6.Lock(False)
            Acció("M6SEL")
        End If
    End Sub

    ''' <summary>
    ''' Inserts the current record and returns True when the save call returns zero or more. It also
    ''' returns True if the save succeeded but the login check then forced a logout.
    ''' </summary>
    Private Function AcciónM6INS() As Boolean
        Dim bOk As Boolean = True
        ' The optional "M6CTI" object acts as a pre-insert hook; an empty name skips both the
        ' confirmation and the post-insert call.
        Dim sSP As String = _m6.Conexión.ObjetoDB("M6CTI")
        Dim iRtn As Integer = -1
        ' m6Acción tells the hook which phase it runs in: "OK" before the save, "DONE" after it,
        ' "INSERT" when the form must stay in insert mode.
        _m6.Conexión.VariableSet("m6Acción", "OK", False)
        If Not String.IsNullOrEmpty(sSP) Then
            ' _m6Box is cleared first so that only a dialog the hook actually shows can veto the
            ' insert; any answer other than Yes cancels it.
            _m6Box = System.Windows.Forms.DialogResult.None
            Me.ActualitzarControls(sSP, Nothing, False)
            If _m6Box <> System.Windows.Forms.DialogResult.None Then
                bOk = (_m6Box = MsgBoxResult.Yes)
            End If
        End If

        If bOk Then
            bOk = ComprovarCamps()
            If bOk Then
                If AccióLogin() Then
                    ' The save returns -1 by default. For example, 57 becomes the new code through
                    ' Mdi.Codi and IgualarCodi, while 0 is a success that keeps the current code.
                    iRtn = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6INS"))
                    ' The login result is checked before the save result, so a rejected session
                    ' logs out even when the insert itself succeeded.
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Acció("LogOutToken")
                    ElseIf iRtn >= 0 Then
                        GravarLog()
                        _m6.Conexión.VariableSet("m6Acción", "", False)
                        _m6.Lock(False)
                        If iRtn > 0 Then
                            Mdi.Codi = CStr(iRtn)
                            IgualarCodi()
                        End If
                        ' _Acció is cleared before reselecting so that the record is reloaded in
                        ' browse mode rather than as a pending insert.
                        _Acció = ""
                        UpdateDocs()
                        Acció("M6SEL")

                        ' The hook runs a second time only after the reselect, so it sees the
                        ' saved row.
                        If Not String.IsNullOrEmpty(sSP) Then
                            _m6.Conexión.VariableSet("m6Acción", "DONE", False)
                            Me.ActualitzarControls(sSP, Nothing, False)
                            _m6.Conexión.VariableSet("m6Acción", "", False)
                        End If
                    Else
                        ' A negative result keeps insert mode so the user can correct the data and
                        ' retry.
                        _m6.Conexión.VariableSet("m6Acción", "INSERT", False)
                    End If
                End If
            Else
                ' Failed field validation also keeps insert mode. A No answer in the hook dialog
                ' leaves m6Acción at "OK" instead.
                _m6.Conexión.VariableSet("m6Acción", "INSERT", False)
            End If
        End If
        Return (iRtn >= 0)
    End Function

    ''' <summary>
    ''' Same sequence as AcciónM6INS, but with the "M6CTU" hook and the "M6UPD" save, and the record
    ''' code is never changed.
    ''' </summary>
    Private Function AcciónM6UPD() As Boolean
        Dim bOk As Boolean = True
        Dim sSP As String = _m6.Conexión.ObjetoDB("M6CTU")
        Dim iRtn As Integer = -1
        _m6.Conexión.VariableSet("m6Acción", "OK", False)
        If Not String.IsNullOrEmpty(sSP) Then
            _m6Box = System.Windows.Forms.DialogResult.None
            Me.ActualitzarControls(sSP, Nothing, False)
            If _m6Box <> System.Windows.Forms.DialogResult.None Then
                bOk = (_m6Box = MsgBoxResult.Yes)
            End If
        End If

        If bOk Then
            bOk = ComprovarCamps()
            If bOk Then
                If AccióLogin() Then
                    iRtn = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6UPD"))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Acció("LogOutToken")
                    Else
                        ' Only -1 keeps update mode; any other return value takes the success
                        ' path.
                        If iRtn = -1 Then
                            _m6.Conexión.VariableSet("m6Acción", "UPDATE", False)
                        Else
                            GravarLog()
                            _m6.Conexión.VariableSet("m6Acción", "", False)
                            _m6.Lock(False)
                            _Acció = ""
                            UpdateDocs()
                            Acció("M6SEL")

                            If Not String.IsNullOrEmpty(sSP) Then
                                _m6.Conexión.VariableSet("m6Acción", "DONE", False)
                                Me.ActualitzarControls(sSP, Nothing, False)
                                _m6.Conexión.VariableSet("m6Acción", "", False)
                            End If
                        End If
                    End If
                End If
            Else
                _m6.Conexión.VariableSet("m6Acción", "UPDATE", False)
            End If
        End If
        ' A result below -1 ran the success steps above, yet it makes this function return False.
        Return (iRtn >= 0)
    End Function

#End Region

    ''' <summary>
    ''' Runs when the form becomes active again. It clears the published link control, restores
    ''' focus, and reloads whichever control started the link, as recorded in _CnLink or _CnLinkS.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()
        VariableSetGlobal("m6ControlLink", "", False)
        Mdi.IsWindow(False)
        If Not IsNothing(Multiform) Then
            _frm.bt.Tipo = "Pin"
        End If

        ' cnDefTPV, when present, takes focus ahead of the text being edited.
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(TextEnCurs) Then TextEnCurs.Focus()
        Else
            cnDefTPV.Focus()
        End If

        ' Every branch clears _CnLink before doing anything else, so a second activation does not
        ' repeat the reload, and publishes the control's LinkDB as m6ControlLink.
        If TypeOf _CnLink Is m6Text Then
            Dim ctl = CType(_CnLink, m6Text) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    m6DataRW_Activated(.DataRW)
                End If
                ' Mdi.M6LNK marks that the linked form returned a value. It is reset before the
                ' value is read from the control's LinkDB variable, so the value is applied once.
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                    .SelectAll()
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Picture Then
            Dim ctl = CType(_CnLink, m6Picture) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    m6DataRW_Activated(.DataRW)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Doc Then
            Dim ctl = CType(_CnLink, m6Doc) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    .DataRW.Data.Focus()
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Draw Then
            Dim ctl = CType(_CnLink, m6Draw) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
        ElseIf TypeOf _CnLink Is m6CheckList Then
            Dim ctl = CType(_CnLink, m6CheckList) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            With ctl
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    ' The checklist items are reloaded from its LinkDBSel procedure before its
                    ' value is set, so the returned value can match a reloaded item.
                    .Elementos = _m6.Conexión.DeSPaTable(.AParams(m6CheckList.eParámetros.LinkDBSel), False)
                    .Value = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                    ' A failed login check logs out and leaves at once, skipping the toolbar,
                    ' workflow and reselect steps at the end.
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                End If
                .Focus()
            End With
        ElseIf TypeOf _CnLink Is m6Grid2 Then
            Dim ctl = CType(_CnLink, m6Grid2) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6Grid2Card Then
            Dim ctl = CType(_CnLink, m6Grid2Card) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6TGrid Then
            Dim ctl = CType(_CnLink, m6TGrid) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6CrossGrid Then
            Dim ctl = CType(_CnLink, m6CrossGrid) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6EditGrid Then
            Dim ctl = CType(_CnLink, m6EditGrid) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6DataRW Then
            Dim ctl = CType(_CnLink, m6DataRW) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            ctl.Focus()
        ElseIf TypeOf _CnLink Is m6Check Then
            Dim ctl = CType(_CnLink, m6Check) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    m6DataRW_Activated(.DataRW)
                End If
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    .Check = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Link Then
            Dim ctl = CType(_CnLink, m6Link) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    ActualitzarSubLinks(.SubLinks, .DataRW)
                End If
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    m6DataRW_Activated(.DataRW)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Button Then
            Dim ctl = CType(_CnLink, m6Button) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    ActualitzarSubLinks(.SubLinks, .DataRW)
                End If
                If IsNothing(.DataRW) Then
                    ActualitzarGridsDatas()
                Else
                    m6DataRW_Activated(.DataRW)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Calendar Then
            Dim ctl = CType(_CnLink, m6Calendar) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            ActualitzarGridsDatas()
            With ctl
                If Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    .Fecha = _m6.Conexión.M6Global.VariableGet(ctl.LinkDB, True)
                End If
                .Focus()
            End With
        ElseIf TypeOf _CnLink Is m6Gantt Then
            Dim ctl = CType(_CnLink, m6Gantt) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                If Mdi.M6LNK Then
                    Mdi.M6LNK = False
                    .Table = _m6.Conexión.DeSPaTable(ctl.aParams(m6Gantt.eParámetros.LinkDBSel), False)
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Schedulle Then
            Dim ctl = CType(_CnLink, m6Schedulle) : _CnLink = Nothing
            VariableSetGlobal("m6ControlLink", ctl.LinkDB, False)
            With ctl
                ' Unlike the other controls, the schedule reloads its table on every activation,
                ' whether or not M6LNK is set.
                .Table = _m6.Conexión.DeSPaTable(.aParams(m6Schedulle.eParámetros.LinkDBSel), False)
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                    Acció("LogOutToken")
                    Exit Sub
                End If
            End With
        ElseIf _CnLinkS = "picCodi" Then
            _CnLink = Nothing
            Mdi.M6LNK = False
            VariableSetGlobal("m6ControlLink", "picCodi", False)
            Acció("Codi")
        End If

        ' Nothing below runs while the form is closing.
        If Not Tancant Then
            Mdi.bdToolBarV.IsEnabled = True
            If WorkFlow Then EstatWF(True)
            ' The caller's link variable is cleared, except for "picCodi", which the "Codi" action
            ' has just used.
            If Not String.IsNullOrEmpty(_CnLinkS) And _CnLinkS <> "picCodi" Then VariableSetGlobal(_CnLinkS, "", True)
            ' VariablesLinkReset runs before _CnLinkS is cleared, because it receives that name.
            _m6.Conexión.M6Global.VariablesLinkReset(VariablesLink, _CnLinkS)
            _CnLinkS = ""
            If Not IsNothing(cnDefTPV) Then
                _CnFocus = cnDefTPV
                _CnFocus.Focus()
            End If
            ' Pending only when AcciónEnlace opened a form of a type other than "B". Reselecting
            ' here refreshes the record after the linked form, and focus then returns to cnDefTPV
            ' or the last focused control.
            If _LeerDEnlace Then
                _m6.Lock(False)
                Acció("M6SEL")
                _LeerDEnlace = False
                If Not IsNothing(cnDefTPV) Then _CnFocus = cnDefTPV
                If Not IsNothing(_CnFocus) Then _CnFocus.Focus()
                ' Action code "4" means close this form once the linked form has returned and the
                ' record has been reselected.
                If _LeerEnlazar = "4" Then
                    Acció("Cerrar")
                End If
            End If
            ' The form's scroll view goes back to the top after every non-closing activation.
            If Not IsNothing(_frm) Then
                _frm.scroll.ScrollToHome()
            End If
        End If
    End Sub

End Class
