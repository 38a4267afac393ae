' Runs a server procedure for the form and applies each non-null cell of the returned table, row
' by row and column by column, as a statement shaped like control.property=value. Control names
' starting with m6 drive form-wide commands: toolbar buttons, message boxes, beeps, the option,
' link and close flags, queued actions, notes and the multiform. Other statements go first to a
' control named with the given m6DataRW's Name plus an underscore, then to a form control with the
' bare name, dispatched by control type. A statement nothing consumes is shown in a message box.
' Static depth and focus state let calls nest, and the outermost call settles focus.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports Dralefen.Datos
Imports System.Threading
Imports System.Windows.Threading

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Propietats"
    ''' <summary>
    ''' sProcedure names the procedure whose result table holds the statements. m6DataRW, when
    ''' given, lets statements reach that DataRW's own controls before the form's. lEditGridReCT
    ''' makes m6EditGrid skip focus, reload, filter, navigation and value statements while still
    ''' consuming them. A non-zero m6LoginResult after a checked query calls Acció("LogOutToken")
    ''' and returns at once. That skips the remaining statements and the focus step, but the Finally
    ''' block still runs, so the depth counter stays balanced.
    ''' </summary>
    Private Sub ActualitzarControls(ByVal sProcedure As String, Optional ByVal m6DataRW As m6DataRW = Nothing, Optional ByVal lEditGridReCT As Boolean = False)
        ' Focus fallback kept for the whole outermost call. It is set only on entry at depth zero,
        ' from TextEnCurs, for procedures whose name starts with usM6CTI_, usM6CTU_ or usM6CTD_.
        ' At the end it is used only when no statement picked a focus target. Being Static, it
        ' lives per form instance between calls and is reset to Nothing whenever the outermost
        ' call finishes.
        Static CnFocus As IInputElement = Nothing
        ' Nesting depth of this method on this form instance. It is 0 outside any call, 1 during
        ' the outermost call, and higher when the method is entered again before an earlier call
        ' has finished. The work reserved for the outermost call tests it against 0 before the
        ' increment on entry and after the decrement in Finally.
        Static nRecursiu As Integer = 0
        ' Counts the m6ACC statements met so far in this call only. Because it is a plain local, a
        ' nested call starts its own count at 0, and its first action is not delayed.
        Dim nAcc As Integer = 0
        ' Cleared on every entry, nested or not, so _CnFocus holds only a control that this call
        ' assigns, or the fallback chosen in Finally.
        _CnFocus = Nothing
        ' Only the outermost call resets the pending focus choice in _CnFocusCT. A Focus statement
        ' from an outer call therefore survives nested calls unless one of them records its own
        ' target.
        If nRecursiu = 0 Then
            _CnFocusCT = Nothing
            ' Example: a procedure named usM6CTU_Cliente stores the current TextEnCurs, so the
            ' field being edited regains focus when no statement chooses another. Any other
            ' procedure name leaves CnFocus untouched, and it is Nothing again after the previous
            ' outermost call ended.
            If sProcedure.StartsWith("usM6CTI_") Or sProcedure.StartsWith("usM6CTU_") Or sProcedure.StartsWith("usM6CTD_") Then CnFocus = TextEnCurs
        End If
        ' _CT stays True while any call is in progress. Finally sets it to nRecursiu > 0, so a
        ' nested call that drops the depth back to 1 leaves it True, and only the outermost exit
        ' turns it False.
        _CT = True
        ' The increment happens before Try, and the matching decrement sits in Finally. Every exit
        ' path therefore lowers the depth again, including the LogOutToken returns and exceptions
        ' from conversions or server calls.
        nRecursiu += 1
        Try
        ' For form types Z, G and W, the main procedure runs with M6 turned off. M6 is turned back
        ' on right after the main procedure call, before the session check.
        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
        ' The result set of sProcedure is the only source of statements for this call, with
        ' _HasDraw passed as the second argument. Everything below reads this table plus whatever
        ' later statements reload into individual controls.
        Dim dt As DataTable = _m6.Conexión.DeSPaTable(sProcedure, _HasDraw)
        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
        ' The login result global is read right after the query. Any value other than "0" runs the
        ' LogOutToken action and abandons the table before a single statement is applied. The
        ' Return still passes through Finally, so depth, _CT and the deferred focus are handled as
        ' on a normal exit.
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
            Acció("LogOutToken")
            Return
        End If
        Dim dataColumn As DataColumn
        Dim dataRow As DataRow

        ' Statements run in table order: rows from top to bottom and, within a row, columns from
        ' left to right. Order matters because later statements read state left by earlier ones.
        ' Examples are _SHA1 and _SHA2 from hashing, _Firma from a signature check, _FileTxt from
        ' CreateText and the m6Box variable from a question box.
        For Each dataRow In dt.Rows
            For Each dataColumn In dt.Columns
                ' A NULL cell is not a statement; it is skipped without any message and never
                ' reaches the unhandled-statement report.
                If IsDBNull(dataRow(dataColumn)) Then Continue For
                Dim stmt As String = CStr(dataRow(dataColumn))
                ' The statement is cut into three parts. sControl is the first field TreuVar gives
                ' for the '.' separator. Propietat is the second such field, up to its '='. Valor
                ' is everything after the first '=' of the whole statement, so a value may itself
                ' contain '='. For "Cliente.Texto=a=b", Valor is "a=b".
                Dim sControl As String = TreuVar(stmt, 1, "."c)
                Dim Propietat As String
                Dim Valor As String
                ' Index of the first '=' anywhere in the statement, including one inside the
                ' control part such as "m6Opción=3". A result of -1 means the statement carries no
                ' value.
                Dim i As Integer = stmt.IndexOf("="c)
                ' Moda marks the statement as consumed. Each branch that recognises the control
                ' and property sets it. If it is still False after all dispatch stages, the
                ' statement is reported to the user as unhandled.
                Dim Moda As Boolean = False
                ' Without '=', the property is the whole second field and Valor is empty, as in a
                ' bare action like "Lineas.Scroll".
                If i = -1 Then
                    Propietat = TreuVar(stmt, 2, "."c)
                    Valor = ""
                Else
                    Propietat = TreuVar(TreuVar(stmt, 2, "."c), 1, "="c)
                    Valor = stmt.Remove(0, i + 1)
                End If
                ' Names starting with m6 are first checked against the form-wide commands below.
                ' An m6 name that none of them recognises leaves Moda False and still falls
                ' through to the control lookups further down.
                If sControl.StartsWith("m6") Then
                    Dim sParamètre As String
                    sParamètre = ""
                    ' Toolbar statements carry the action name in parentheses. The replacements
                    ' remove the prefix, protect a doubled closing parenthesis as '^', drop the
                    ' remaining ')' and then restore the protected one. "m6ToolBar(Nuevo)" yields
                    ' "Nuevo". "m6ToolBar(F(2))" becomes "F(2))", then "F(2^", then "F(2)".
                    If sControl.StartsWith("m6ToolBar(") Then
                        sParamètre = sControl.Replace("m6ToolBar(", "").Replace("))", "^").Replace(")", "").Replace("^", ")")
                        sControl = "m6ToolBar"
                    End If
                    ' For a beep, the message travels inside the parentheses and is moved into
                    ' Propietat: "m6Beep(Falta dato)" gives the message "Falta dato". Every ')' in
                    ' the text is removed. "m6Beep()" beeps and shows no box.
                    If sControl.StartsWith("m6Beep(") Then
                        Propietat = sControl.Replace("m6Beep(", "").Replace(")", "")
                        sControl = "m6Beep"
                    End If
                    ' m6Opción, m6LNK and m6CanClose take their value from the control part
                    ' itself, as the piece after its first '='. "m6Opción=3" gives Valor "3". Only
                    ' the second split piece is kept, so a further '=' would end the value there.
                    If sControl.StartsWith("m6Opción=") Then
                        Valor = sControl.Split("="c)(1)
                        sControl = "m6Opción"
                    End If
                    If sControl.StartsWith("m6LNK=") Then
                        Valor = sControl.Split("="c)(1)
                        sControl = "m6LNK"
                    End If
                    If sControl.StartsWith("m6CanClose=") Then
                        Valor = sControl.Split("="c)(1)
                        sControl = "m6CanClose"
                    End If
                    ' m6ACC and m6Nota take their value from the whole statement instead, as the
                    ' piece between its first and second '='. "m6ACC=Grabar" gives "Grabar". Each
                    ' m6ACC also advances nAcc, which later spaces out consecutive actions.
                    If sControl.StartsWith("m6ACC=") Then
                        Valor = stmt.Split("="c)(1)
                        sControl = "m6ACC"
                        nAcc += 1
                    End If
                    ' The m6Nota value holds two fields separated by the middle dot character;
                    ' they are split apart when the note is posted below.
                    If sControl.StartsWith("m6Nota=") Then
                        Valor = stmt.Split("="c)(1)
                        sControl = "m6Nota"
                    End If
                    ' Form-wide commands. Each recognised combination sets Moda, even where a
                    ' guard makes it do nothing, so such statements are never reported. An
                    ' unrecognised property of a known command, for example a toolbar property
                    ' other than Enabled or Visible, stays unconsumed.
                    Select Case sControl
                        Case "m6ToolBar"
                            Select Case Propietat
                                Case "Enabled"
                                    ' Enabled and Visible act on tbh and tbv only for actions this
                                    ' form has. The statement counts as consumed even when the
                                    ' action is absent, so unknown buttons are ignored without a
                                    ' message.
                                    If HiHaAcció(sParamètre) Then
                                        Mdi.tbh.ButtonEnabled(sParamètre, CBool(Valor))
                                        Mdi.tbv.ButtonEnabled(sParamètre, CBool(Valor))
                                    End If
                                    Moda = True
                                Case "Visible"
                                    ' Visible mirrors Enabled on both toolbars. CBool accepts
                                    ' "True" or "False" and numeric text, so "1" shows the button
                                    ' and "0" hides it. Text such as "si" raises a conversion
                                    ' error, which leaves the method through Finally.
                                    If HiHaAcció(sParamètre) Then
                                        Mdi.tbh.ButtonVisible(sParamètre, CBool(Valor), Nothing)
                                        Mdi.tbv.ButtonVisible(sParamètre, CBool(Valor), Nothing)
                                    End If
                                    Moda = True
                            End Select
                        Case "m6Box"
                            Select Case Propietat
                                ' ShowInfo always records Yes in _m6Box, even when Valor is empty
                                ' and no box appears. _m6Box therefore reads Yes afterwards
                                ' whether or not a message was actually shown.
                                Case "ShowInfo"
                                    _m6Box = MsgBoxResult.Yes
                                    If Not String.IsNullOrEmpty(Valor) Then MsgBox(Valor, MsgBoxStyle.Information)
                                    Moda = True
                                ' ShowQuery and ShowQueryYes ask a Yes/No question with Yes as the
                                ' default button. The answer is kept in _m6Box and published as
                                ' the connection variable m6Box: "1" for Yes and "0" for No. With
                                ' an empty Valor nothing is asked, and both _m6Box and the
                                ' variable keep their previous values.
                                Case "ShowQuery", "ShowQueryYes"
                                    If Not String.IsNullOrEmpty(Valor) Then
                                        _m6Box = MsgBox(Valor, MsgBoxStyle.Question Or MsgBoxStyle.YesNo)
                                        _m6.Conexión.VariableSet("m6Box", CStr(IIf(_m6Box = MsgBoxResult.Yes, 1, 0)), False)
                                    End If
                                    Moda = True
                                ' This is the same question with the second button, No, as the
                                ' default. Pressing Enter answers No, and the variable becomes
                                ' "0".
                                Case "ShowQueryNo"
                                    If Not String.IsNullOrEmpty(Valor) Then
                                        _m6Box = MsgBox(Valor, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2)
                                        _m6.Conexión.VariableSet("m6Box", CStr(IIf(_m6Box = MsgBoxResult.Yes, 1, 0)), False)
                                    End If
                                    Moda = True
                            End Select
                        ' The beep always sounds. The exclamation box appears only when the
                        ' parenthesised text was non-empty.
                        Case "m6Beep"
                            Beep()
                            If Not String.IsNullOrEmpty(Propietat) Then MsgBox(Propietat, MsgBoxStyle.Exclamation)
                            Moda = True
                        ' A numeric option is stored in _m6Opción and applied to the form through
                        ' OpcióSet. Non-numeric text changes nothing but still counts as handled.
                        Case "m6Opción"
                            If IsNumeric(Valor) Then
                                _m6Opción = CInt(Valor)
                                OpcióSet(Me, CInt(Valor))
                            End If
                            Moda = True
                        Case "m6LNK"
                            ' The value is upper-cased first, so "si", "Si" and "SI" all set M6LNK
                            ' to True. Any text outside the list, such as "NO", "0" or "YES", sets
                            ' it to False rather than leaving it unchanged.
                            Select Case Valor.ToUpper
                                Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                    Mdi.M6LNK = True
                                Case Else
                                    Mdi.M6LNK = False
                            End Select
                            Moda = True
                        Case "m6CanClose"
                            ' This uses the same truth list as m6LNK. "x" or "checked" sets
                            ' CanClose to True, and anything else sets it to False.
                            Select Case Valor.ToUpper
                                Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                    CanClose = True
                                Case Else
                                    CanClose = False
                            End Select
                            Moda = True
                        Case "m6ACC"
                            ' Successive actions within one call are spaced by one second. With
                            ' three m6ACC statements, the first runs at once, and the second and
                            ' third each wait 1000 ms before Acció is called.
                            If nAcc > 1 Then System.Threading.Thread.Sleep(1000)
                            Acció(Valor)
                            Moda = True
                        Case "m6Nota"
                            ' The value is split on the middle dot, ChrW(183), and the first and
                            ' second fields become the two arguments of Mdi.Nota. "Aviso·Revisar"
                            ' passes "Aviso" and "Revisar".
                            Mdi.Nota(TreuVar(Valor, 1, ChrW(183)), TreuVar(Valor, 2, ChrW(183)))
                            Moda = True
                        ' Multiform commands act only when the form has a Multiform; without one
                        ' they are consumed silently. Numeric arguments go through CInt, so
                        ' non-numeric text raises a conversion error that leaves the method
                        ' through Finally.
                        Case "m6Multiform"
                            Select Case Propietat
                                Case "Actualizar"
                                    If Not IsNothing(Multiform) Then
                                        ' An empty value refreshes without an argument. Otherwise
                                        ' the value is converted and passed, so "3" calls
                                        ' Actualizar(3).
                                        If String.IsNullOrEmpty(Valor) Then
                                            Multiform.Actualizar()
                                        Else
                                            Multiform.Actualizar(CInt(Valor))
                                        End If
                                    End If
                                    Moda = True
                                Case "ExpandCols"
                                    If Not IsNothing(Multiform) Then
                                        ' ExpandCols and ExpandRows take two integers separated by
                                        ' the middle dot: "2·5" calls ExpandCols(2, 5).
                                        Multiform.ExpandCols(CInt(TreuVar(Valor, 1, ChrW(183))), CInt(TreuVar(Valor, 2, ChrW(183))))
                                    End If
                                    Moda = True
                                Case "ExpandRows"
                                    If Not IsNothing(Multiform) Then
                                        Multiform.ExpandRows(CInt(TreuVar(Valor, 1, ChrW(183))), CInt(TreuVar(Valor, 2, ChrW(183))))
                                    End If
                                    Moda = True
                            End Select
                    End Select
                End If

                ' Second stage. A statement not consumed as a form-wide command is offered to
                ' controls: first inside m6DataRW when one was passed, then among the form's own
                ' controls.
                If Not Moda Then
                    If Not IsNothing(m6DataRW) Then
                        Dim control As Windows.Controls.UserControl
                        ' Controls inside a DataRW are named with the DataRW's Name, an underscore
                        ' and the statement's control name. For a DataRW named "Lineas" and the
                        ' statement control "Precio", the lookup name is "Lineas_Precio".
                        Dim sNom As String = String.Concat(m6DataRW.Name, "_", sControl)
                        ' Exists and First each scan _m6cns with the same name test. When several
                        ' controls share the name, the earliest in the list is used.
                        If m6DataRW._m6cns.Exists(Function(ctl) ctl.Name = sNom) Then
                            control = m6DataRW._m6cns.First(Function(ctl) ctl.Name = sNom)
                            ' Type tests run in the order written, so a control is handled by the
                            ' first branch whose type it matches. A property that branch does not
                            ' list leaves Moda False. The statement then gets a second chance in
                            ' the form-level lookup by its bare name.
                            If TypeOf control Is m6Text Then
                                Dim tx As m6Text = CType(control, m6Text)
                                Select Case Propietat
                                    ' SHA1 and SHA2 hash the current text into the form fields
                                    ' _SHA1 and _SHA2. GetSHA1 and GetSHA2 copy those fields into
                                    ' a text box. A pair like "Clave.SHA2" followed by
                                    ' "Huella.GetSHA2" moves a hash between controls, and it works
                                    ' only in that order.
                                    Case "SHA1"
                                        _SHA1 = SHA1(tx.Texto)
                                        Moda = True
                                    Case "SHA2"
                                        _SHA2 = SHA2(tx.Texto)
                                        Moda = True
                                    Case "GetSHA1"
                                        tx.Texto = _SHA1
                                        Moda = True
                                    Case "GetSHA2"
                                        tx.Texto = _SHA2
                                        Moda = True
                                    ' Focus inside a DataRW applies only to a tab stop. It records
                                    ' the control as the pending focus target and also makes it
                                    ' the DataRW's Primer, which the form-level text-box Focus
                                    ' does not do. Either way the statement counts as handled.
                                    Case "Focus"
                                        If tx.IsTabStop Then
                                            _CnFocusCT = tx
                                            tx.DataRW.Primer = tx
                                        End If
                                        Moda = True
                                    ' M6Enabled, not IsEnabled, is set on text boxes. CBool needs
                                    ' "True" or "False" or numeric text, so "1" enables and "0"
                                    ' disables.
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        ' A true value gives Visible and anything else Collapsed,
                                        ' so a hidden control also gives up its layout space. The
                                        ' chosen value passes through CByte before being assigned
                                        ' back to Visibility.
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Máscara"
                                        tx.Máscara = Valor
                                        Moda = True
                                    Case "Texto"
                                        tx.Texto = Valor
                                        Moda = True
                                    Case "ShowText"
                                        m6Text_ShowText(tx)
                                        Moda = True
                                    ' Copy puts the current text on the Windows clipboard, and
                                    ' Paste replaces the text with the clipboard's text.
                                    ' "Origen.Copy" followed by "Destino.Paste" therefore copies a
                                    ' value between two controls within one table.
                                    Case "Copy"
                                        Windows.Clipboard.SetText(tx.Texto)
                                        Moda = True
                                    Case "Paste"
                                        tx.Texto = Windows.Clipboard.GetText
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Gauge Then
                                Dim tg As m6Gauge = CType(control, m6Gauge)
                                Select Case Propietat
                                    ' Gauge values are assigned from the raw text. Value, VVerde
                                    ' and VRojo are set independently, so their statements may
                                    ' come in any order.
                                    Case "Value"
                                        tg.Value = Valor
                                        Moda = True
                                    Case "VVerde"
                                        tg.VVerde = Valor
                                        Moda = True
                                    Case "VRojo"
                                        tg.VRojo = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Check Then
                                Dim cb As m6Check = CType(control, m6Check)
                                Select Case Propietat
                                    ' A check box inside a DataRW takes focus only if Focusable.
                                    ' Like the DataRW text box, it then also becomes the DataRW's
                                    ' Primer.
                                    Case "Focus"
                                        If cb.Focusable Then
                                            _CnFocusCT = cb
                                            cb.DataRW.Primer = cb
                                        End If
                                        Moda = True
                                    Case "Enabled"
                                        cb.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        cb.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Check"
                                        cb.Check = CBool(Valor)
                                        Moda = True
                                    ' GetFirma copies _Firma, the result of the last m6Doc Firma
                                    ' statement, into the check box. The Firma statement must
                                    ' therefore run earlier, in this call or a previous one on the
                                    ' same form.
                                    Case "GetFirma"
                                        cb.Check = _Firma
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Doc Then
                                Dim tx As m6Doc = CType(control, m6Doc)
                                Select Case Propietat
                                    ' CreateFile expects up to three middle-dot fields: the
                                    ' variable value, the document name and the save path.
                                    ' Appending two middle dots guarantees that indexes 0 to 2
                                    ' exist. "7·acta.pdf" becomes "7·acta.pdf··", giving "7",
                                    ' "acta.pdf" and an empty path. "7·acta.pdf·copia.pdf" also
                                    ' yields "copia.pdf" as the path.
                                    Case "CreateFile"
                                        Valor = Valor & "··"
                                        tx.Documento = Valor.Split(ChrW(183))(1)
                                        ' The LinkDB variable is set before the image is
                                        ' requested, so the LinkDBSel procedure runs after the
                                        ' connection already holds the new value.
                                        _m6.Conexión.VariableSet(tx.LinkDB, Valor.Split(ChrW(183))(0), False)
                                        ' The image is fetched only when a document name is
                                        ' present, and saving happens only when an image is held
                                        ' afterwards.
                                        If Not String.IsNullOrEmpty(tx.Documento) Then
                                            Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                            ' The If operator evaluates only the chosen branch, so
                                            ' a null result from the server clears Imagen instead
                                            ' of reaching the MemoryStream constructor.
                                            tx.Imagen = If(IsNothing(img), Nothing, New MemoryStream(img))
                                        End If
                                        If Not IsNothing(tx.Imagen) Then tx.Save(Valor.Split(ChrW(183))(2))
                                        Moda = True
                                    ' Update stores each attached document. When LinkDB is set,
                                    ' the document name goes into the variable LinkDB followed by
                                    ' "$", LinkDB itself is set to "(Image)", and the bytes are
                                    ' attached with ImageSet. With no documents in the list,
                                    ' nothing is written.
                                    Case "Update"
                                        For Each document As Document In tx.Documents
                                            If Not String.IsNullOrEmpty(tx.LinkDB) Then
                                                _m6.Conexión.VariableSet(tx.LinkDB & "$", document.Name, False)
                                                _m6.Conexión.VariableSet(tx.LinkDB, "(Image)", False)
                                                _m6.Conexión.ImageSet(tx.LinkDB, document.nz)
                                            End If
                                            ' The LinkDBUpd procedure runs once per document,
                                            ' whether or not LinkDB is set, so two attached
                                            ' documents cause two update calls.
                                            _m6.Conexión.ActualizarBDD(tx(m6Doc.eParámetros.LinkDBUpd))
                                        Next
                                        ' In multi-document mode ("S"), the list and the current
                                        ' name are cleared after saving, so the next Update does
                                        ' not write the same documents again.
                                        If tx(m6Doc.eParámetros.Multi) = "S" Then
                                            tx.Documents.Clear()
                                            tx.Documento = ""
                                        End If
                                        Moda = True
                                    Case "SaveFile"
                                        tx.SaveFile(Valor)
                                        Moda = True
                                    ' SaveEMail saves to the path MensajeM6LeerOutlook returns for
                                    ' the global session object.
                                    Case "SaveEMail"
                                        tx.SaveFile(MensajeM6LeerOutlook(_m6.Conexión.M6Global))
                                        Moda = True
                                    ' The image is loaded lazily, only when none is held yet and a
                                    ' document name exists. Abrir then opens it only if loading
                                    ' produced one, so a document with no stored image is consumed
                                    ' without any effect.
                                    Case "Abrir"
                                        If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                            Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                            tx.Imagen = If(IsNothing(img), Nothing, New MemoryStream(img))
                                        End If
                                        If Not IsNothing(tx.Imagen) Then tx.Abrir(False)
                                        Moda = True
                                    ' Any failure while loading or hashing leaves _SHA1 as an
                                    ' empty string. This includes a null image from the server,
                                    ' which makes the MemoryStream constructor throw. A later
                                    ' GetSHA1 then copies that empty text.
                                    Case "SHA1"
                                        Try
                                            If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                                Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                                tx.Imagen = New MemoryStream(img)
                                            End If
                                            _SHA1 = SHA1(tx.Imagen)
                                        Catch ex As Exception
                                            _SHA1 = ""
                                        End Try
                                        Moda = True
                                    ' Firma passes the document image and Valor to Firma and keeps
                                    ' the Boolean result in _Firma. Any exception gives False,
                                    ' which a later GetFirma turns into an unchecked box.
                                    Case "Firma"
                                        Try
                                            If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                                Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                                tx.Imagen = New MemoryStream(img)
                                            End If
                                            _Firma = Firma(tx.Imagen, Valor)
                                        Catch ex As Exception
                                            _Firma = False
                                        End Try
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Link Then
                                Dim tx As m6Link = CType(control, m6Link)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    ' Click calls GenerarClick, Estado passes Valor through CInt,
                                    ' and Texto is written to Descripción. Any other property
                                    ' stays unconsumed for the form-level lookup.
                                    Case "Click"
                                        tx.GenerarClick()
                                        Moda = True
                                    Case "Estado"
                                        tx.Estado(CInt(Valor))
                                        Moda = True
                                    Case "Texto"
                                        tx.Descripción = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Button Then
                                ' Buttons accept only Enabled, Visible and Click. Any other
                                ' property leaves the statement for the form-level lookup.
                                Dim tx As m6Button = CType(control, m6Button)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Click"
                                        tx.GenerarClick()
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Picture Then
                                Dim tx As m6Picture = CType(control, m6Picture)
                                Select Case Propietat
                                    Case "Enabled"
                                        ' Pictures use the plain WPF IsEnabled, not M6Enabled.
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6MensajeM6 Then
                                ' A message control collects its settings one statement at a time.
                                ' Nothing is sent until Send or AddTask, which read whatever the
                                ' fields hold at that moment. A typical sequence sets User,
                                ' Message, Body and Attachment and ends with Send.
                                Dim tx As m6MensajeM6 = CType(control, m6MensajeM6)
                                Select Case Propietat
                                    Case "ReadRequested"
                                        tx.ReadRequested = CBool(Valor)
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "User"
                                        tx.User = Valor
                                        Moda = True
                                    Case "Message"
                                        tx.Message = Valor
                                        Moda = True
                                    Case "Body"
                                        tx.Body = Valor
                                        Moda = True
                                    Case "Firma"
                                        tx.Firma = Valor
                                        Moda = True
                                    Case "Start"
                                        ' Start, Duration and Aviso change only for valid input: a
                                        ' date for Start and numbers for the others, with Aviso
                                        ' stored into Alarm as a Long. Invalid text keeps the
                                        ' previous value and is still consumed.
                                        If IsDate(Valor) Then tx.Start = CDate(Valor)
                                        Moda = True
                                    Case "Duration"
                                        If IsNumeric(Valor) Then tx.Duration = CInt(Valor)
                                        Moda = True
                                    Case "Aviso"
                                        If IsNumeric(Valor) Then tx.Alarm = CLng(Valor)
                                        Moda = True
                                    Case "UserSMTP"
                                        tx.UserSMTP = Valor
                                        Moda = True
                                    Case "PasswordSMTP"
                                        tx.PasswordSMTP = Valor
                                        Moda = True
                                    Case "Port"
                                        tx.Port = Valor
                                        Moda = True
                                    ' Send hands the collected fields to MensajeM6Enviar and then
                                    ' clears only Attachment. The other fields stay set for a
                                    ' following message in the same or a later call.
                                    Case "Send"
                                        MensajeM6Enviar(_m6.Conexión.M6Global, tx.User, tx.Message, tx.Outlook, tx.Body, tx.Attachment, tx.ReadRequested, tx.SMTP, tx.From, tx.Server, tx.CCO, tx.UserSMTP, tx.PasswordSMTP, tx.Port, tx.Firma, tx.HTMLBody, tx.SMTP_Secure)
                                        tx.Attachment = ""
                                        Moda = True
                                    Case "AddTask"
                                        TareaM6Crear(_m6.Conexión.M6Global, tx.User, tx.Message, tx.Outlook, tx.Body, tx.Start, tx.Duration, tx.Alarm)
                                        Moda = True
                                    Case "From"
                                        tx.From = Valor
                                        Moda = True
                                    Case "Server"
                                        tx.Server = Valor
                                        Moda = True
                                    Case "CCO"
                                        tx.CCO = Valor
                                        Moda = True
                                    ' Attachments accumulate, joined by ';': "a.pdf" then "b.pdf"
                                    ' give "a.pdf;b.pdf". Within this method, the list is emptied
                                    ' only by Send.
                                    Case "Attachment"
                                        If String.IsNullOrEmpty(tx.Attachment) Then
                                            tx.Attachment = Valor
                                        Else
                                            tx.Attachment &= ";" & Valor
                                        End If
                                        Moda = True
                                    Case "HTMLBody"
                                        tx.HTMLBody = Valor
                                        Moda = True
                                    Case "SMTP_Secure"
                                        tx.SMTP_Secure = CBool(Valor)
                                        Moda = True
                                End Select
                            End If
                        End If
                    End If

                    ' Third stage. A statement still unconsumed is matched by its bare control
                    ' name among the form's own controls. This also runs when a DataRW control was
                    ' found but did not know the property, so a form control with the same bare
                    ' name can still take it.
                    If Not Moda Then
                        If _m6cns.Exists(Function(ctl) ctl.Name = sControl) Then
                            Dim control As Windows.Controls.UserControl = _m6cns.First(Function(ctl) ctl.Name = sControl)
                            If TypeOf control Is m6Text Then
                                Dim tx As m6Text = CType(control, m6Text)
                                Select Case Propietat
                                    ' ADFS copies the form field _ADFS into the text box.
                                    Case "ADFS"
                                        tx.Texto = _ADFS
                                        Moda = True
                                    Case "SHA1"
                                        _SHA1 = SHA1(tx.Texto)
                                        Moda = True
                                    Case "SHA2"
                                        _SHA2 = SHA2(tx.Texto)
                                        Moda = True
                                    Case "GetSHA1"
                                        tx.Texto = _SHA1
                                        Moda = True
                                    Case "GetSHA2"
                                        tx.Texto = _SHA2
                                        Moda = True
                                    ' At form level, a text box that is a tab stop becomes the
                                    ' pending focus target without touching any DataRW's Primer.
                                    Case "Focus"
                                        If tx.IsTabStop Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Máscara"
                                        tx.Máscara = Valor
                                        Moda = True
                                    Case "Texto"
                                        tx.Texto = Valor
                                        Moda = True
                                    Case "ShowText"
                                        m6Text_ShowText(tx)
                                        Moda = True
                                    Case "Copy"
                                        Windows.Clipboard.SetText(tx.Texto)
                                        Moda = True
                                    Case "Paste"
                                        tx.Texto = Windows.Clipboard.GetText
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m62FA Then
                                Dim tx As m62FA = CType(control, m62FA)
                                Select Case Propietat
                                    ' Moda is set before the check, so the statement is consumed
                                    ' even when the check fails. Only a result of 0 from _m6.DFA()
                                    ' passes the control to Mdi.DFA. Any other result shows an
                                    ' error box instead.
                                    Case "Show"
                                        Moda = True
                                        If _m6.DFA() = 0 Then
                                            Mdi.DFA(tx)
                                        Else
                                            MsgBox("Error servicio 2FA", MsgBoxStyle.Exclamation, "Error")
                                        End If
                                End Select
                            ElseIf TypeOf control Is m6Html Then
                                Dim tx As m6Html = CType(control, m6Html)
                                Select Case Propietat
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Texto"
                                        tx.Texto = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Block Then
                                ' A block forwards Máscara, Texto and Color to its inner m6Text,
                                ' while Enabled and Visible apply to the block itself.
                                Dim tx As m6Block = CType(control, m6Block)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Máscara"
                                        tx.m6Text.Máscara = Valor
                                        Moda = True
                                    Case "Texto"
                                        tx.m6Text.Texto = Valor
                                        Moda = True
                                    Case "Color"
                                        tx.m6Text.SetColor(Valor)
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Gauge Then
                                Dim tg As m6Gauge = CType(control, m6Gauge)
                                Select Case Propietat
                                    Case "Value"
                                        tg.Value = Valor
                                        Moda = True
                                    Case "VVerde"
                                        tg.VVerde = Valor
                                        Moda = True
                                    Case "VRojo"
                                        tg.VRojo = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Doc Then
                                Dim tx As m6Doc = CType(control, m6Doc)
                                Select Case Propietat
                                    ' This is the same document handling as for document controls
                                    ' inside a DataRW. Both copies need the same change to keep
                                    ' the two lookups consistent.
                                    Case "CreateFile"
                                        Valor = Valor & "··"
                                        tx.Documento = Valor.Split(ChrW(183))(1)
                                        _m6.Conexión.VariableSet(tx.LinkDB, Valor.Split(ChrW(183))(0), False)
                                        If Not String.IsNullOrEmpty(tx.Documento) Then
                                            Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                            tx.Imagen = If(IsNothing(img), Nothing, New MemoryStream(img))
                                        End If
                                        If Not IsNothing(tx.Imagen) Then tx.Save(Valor.Split(ChrW(183))(2))
                                        Moda = True
                                    ' Unlike the DataRW copy, Moda is set before the
                                    ' multi-document clear. The outcome is the same.
                                    Case "Update"
                                        For Each document As Document In tx.Documents
                                            If Not String.IsNullOrEmpty(tx.LinkDB) Then
                                                _m6.Conexión.VariableSet(tx.LinkDB & "$", document.Name, False)
                                                _m6.Conexión.VariableSet(tx.LinkDB, "(Image)", False)
                                                _m6.Conexión.ImageSet(tx.LinkDB, document.nz)
                                            End If
                                            _m6.Conexión.ActualizarBDD(tx(m6Doc.eParámetros.LinkDBUpd))
                                        Next
                                        Moda = True
                                        If tx(m6Doc.eParámetros.Multi) = "S" Then
                                            tx.Documents.Clear()
                                            tx.Documento = ""
                                        End If
                                    Case "SaveFile"
                                        tx.SaveFile(Valor)
                                        Moda = True
                                    Case "SaveEMail"
                                        tx.SaveFile(MensajeM6LeerOutlook(_m6.Conexión.M6Global))
                                        Moda = True
                                    Case "Abrir"
                                        If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                            Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                            tx.Imagen = If(IsNothing(img), Nothing, New MemoryStream(img))
                                        End If
                                        If Not IsNothing(tx.Imagen) Then tx.Abrir(False)
                                        Moda = True
                                    Case "SHA1"
                                        Try
                                            If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                                Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                                tx.Imagen = New MemoryStream(img)
                                            End If
                                            _SHA1 = SHA1(tx.Imagen)
                                        Catch ex As Exception
                                            _SHA1 = ""
                                        End Try
                                        Moda = True
                                    Case "Firma"
                                        Try
                                            If IsNothing(tx.Imagen) And Not String.IsNullOrEmpty(tx.Documento) Then
                                                Dim img As Byte() = _m6.Conexión.ObtenerOutputImageSP(tx(m6Doc.eParámetros.LinkDBSel))
                                                tx.Imagen = New MemoryStream(img)
                                            End If
                                            _Firma = Firma(tx.Imagen, Valor)
                                        Catch ex As Exception
                                            _Firma = False
                                        End Try
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6GPS Then
                                Dim tx As m6GPS = CType(control, m6GPS)
                                Select Case Propietat
                                    ' GPS controls know only Actualizar. Every other property is
                                    ' left unconsumed.
                                    Case "Actualizar"
                                        tx.Actualizar()
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Graph Then
                                Dim tx As m6Graph = CType(control, m6Graph)
                                Select Case Propietat
                                    Case "Actualizar"
                                        ' The chart data comes from the procedure named by
                                        ' LinkDBLec. A failed session check returns before Moda is
                                        ' set, and the rest of the table is abandoned.
                                        tx.Table = _m6.Conexión.DeSPaTable(tx(m6Graph.eParámetros.LinkDBLec), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Grid2 Then
                                Dim tx As m6Grid2 = CType(control, m6Grid2)
                                Select Case Propietat
                                    Case "Focus"
                                        ' Focus activates this form first when it is not the
                                        ' active MDI child. It then records the grid as the
                                        ' pending target without any Focusable check.
                                        If Not Me Is Mdi.ActiveMdiChild Then Activar()
                                        _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Actualizar"
                                        ' Refresh applies only to a grid that already has a Table.
                                        ' The key to return to is Valor, or the current CódigoDtg
                                        ' when Valor is empty. The reload procedure is the
                                        ' ObjetoDB of the M6LEC action of the grid's LinkForm.
                                        ' Without such an action, the data is not reloaded but the
                                        ' grid is still repositioned.
                                        If Not IsNothing(tx.Table) Then
                                            Dim Clau As String = CStr(IIf(String.IsNullOrEmpty(Valor), tx.CódigoDtg, Valor))
                                            Dim oAccion As Datos.Datos.Accion = _m6.Conexión.LeerFormAcciones(tx.LinkForm).Find(Function(x) x.Accion = "M6LEC")
                                            If Not IsNothing(oAccion) Then
                                                Dim sObjetoDB As String = oAccion.ObjetoDB
                                                ' Master-detail grids reload a whole DataSet, and
                                                ' other grids reload a single table.
                                                If tx.IsMasterDetail Then
                                                    tx.DS = _m6.Conexión.DeSPaDataset(sObjetoDB)
                                                Else
                                                    tx.Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)
                                                End If
                                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                                    Acció("LogOutToken")
                                                    Return
                                                End If
                                            End If
                                            ' Example: "Lineas.Actualizar" with CódigoDtg "15"
                                            ' reloads and returns to "15". "Lineas.Actualizar=20"
                                            ' moves to "20" instead.
                                            tx.PosicionarGrid(Clau)
                                        End If
                                        Moda = True
                                    Case "Filtro"
                                        tx.Filtrar(Valor)
                                        Moda = True
                                    Case "Scroll"
                                        tx.Scroll()
                                        Moda = True
                                    Case "Print"
                                    Case "PrintCabecera"
                                    Case "PrintEnd"
                                    ' CreateText creates the grid's text file and records its path
                                    ' in _FileTxt and in the global m6File. Later AppendText,
                                    ' DeleteText and RenameText statements, even on another grid,
                                    ' then work on that same file.
                                    Case "CreateText"
                                        tx.CreateText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "AppendText"
                                        ' AppendText points the grid at _FileTxt before writing.
                                        ' Lines therefore go to the file last created, appended
                                        ' to, opened or renamed by any grid of this form, and the
                                        ' resulting path is published again.
                                        tx.FileTxt = _FileTxt
                                        tx.AppendText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "DeleteText"
                                        ' Delete and rename act only when the file in _FileTxt
                                        ' exists, and a missing file is consumed silently. A
                                        ' failed delete shows a fixed message, while a failed move
                                        ' shows the exception text. A successful rename makes
                                        ' Valor the current file.
                                        If My.Computer.FileSystem.FileExists(_FileTxt) Then
                                            Try
                                                My.Computer.FileSystem.DeleteFile(_FileTxt)
                                            Catch ex As Exception
                                                MsgBox("DeleteText", MsgBoxStyle.Exclamation, "Error")
                                            End Try
                                        End If
                                        Moda = True
                                    Case "RenameText"
                                        If My.Computer.FileSystem.FileExists(_FileTxt) Then
                                            Try
                                                My.Computer.FileSystem.MoveFile(_FileTxt, Valor)
                                                _FileTxt = Valor
                                            Catch ex As Exception
                                                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "RenameText Error")
                                            End Try
                                        End If
                                        Moda = True
                                    Case "DocumentXML"
                                        tx.DocumentXML = Valor
                                        Moda = True
                                    ' WriteXML and ReadXML publish the grid's FileTxt in m6File
                                    ' but leave _FileTxt unchanged. A later AppendText still
                                    ' targets the previous text file.
                                    Case "WriteXML"
                                        tx.XML_Write(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "ReadXML"
                                        tx.XML_Read(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "Arriba"
                                        tx.Arriba()
                                        Moda = True
                                    Case "Abajo"
                                        tx.Abajo()
                                        Moda = True
                                    Case "OpenText"
                                        ' OpenText needs a pattern containing a dot. Empty text or
                                        ' a name without one falls back to "*.*", so "datos"
                                        ' becomes "*.*" while "datos.csv" is passed as is. The
                                        ' chosen file then becomes current in both m6File and
                                        ' _FileTxt.
                                        If String.IsNullOrEmpty(Valor) Or Not Valor.Contains(".") Then
                                            tx.OpenText("*.*")
                                        Else
                                            tx.OpenText(Valor)
                                        End If
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        _FileTxt = tx.FileTxt
                                        Moda = True
                                    Case "Encode"
                                        ' Encode accepts only numeric text. Anything else keeps
                                        ' the grid's current Encode value but is still consumed.
                                        If IsNumeric(Valor) Then
                                            tx.Encode = CInt(Valor)
                                        End If
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Grid2Card Then
                                ' The card grid takes the same commands as m6Grid2, with two
                                ' differences: refresh always loads a single table, and Encode is
                                ' not handled.
                                Dim tx As m6Grid2Card = CType(control, m6Grid2Card)
                                Select Case Propietat
                                    Case "Focus"
                                        If Not Me Is Mdi.ActiveMdiChild Then Activar()
                                        _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Actualizar"
                                        If Not IsNothing(tx.Table) Then
                                            Dim Clau As String = CStr(IIf(String.IsNullOrEmpty(Valor), tx.CódigoDtg, Valor))
                                            Dim oAccion As Datos.Datos.Accion = _m6.Conexión.LeerFormAcciones(tx.LinkForm).Find(Function(x) x.Accion = "M6LEC")
                                            If Not IsNothing(oAccion) Then
                                                Dim sObjetoDB As String = oAccion.ObjetoDB
                                                tx.Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)
                                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                                    Acció("LogOutToken")
                                                    Return
                                                End If
                                            End If
                                            tx.PosicionarGrid(Clau)
                                        End If
                                        Moda = True
                                    Case "Filtro"
                                        tx.Filtrar(Valor)
                                        Moda = True
                                    Case "Scroll"
                                        tx.Scroll()
                                        Moda = True
                                    Case "Print"
                                    Case "PrintCabecera"
                                    Case "PrintEnd"
                                    Case "CreateText"
                                        tx.CreateText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "AppendText"
                                        tx.FileTxt = _FileTxt
                                        tx.AppendText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "DeleteText"
                                        If My.Computer.FileSystem.FileExists(_FileTxt) Then
                                            Try
                                                My.Computer.FileSystem.DeleteFile(_FileTxt)
                                            Catch ex As Exception
                                                MsgBox("DeleteText", MsgBoxStyle.Exclamation, "Error")
                                            End Try
                                        End If
                                        Moda = True
                                    Case "RenameText"
                                        If My.Computer.FileSystem.FileExists(_FileTxt) Then
                                            Try
                                                My.Computer.FileSystem.MoveFile(_FileTxt, Valor)
                                                _FileTxt = Valor
                                            Catch ex As Exception
                                                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "RenameText Error")
                                            End Try
                                        End If
                                        Moda = True
                                    Case "DocumentXML"
                                        tx.DocumentXML = Valor
                                        Moda = True
                                    Case "WriteXML"
                                        tx.XML_Write(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "ReadXML"
                                        tx.XML_Read(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "Arriba"
                                        tx.Arriba()
                                        Moda = True
                                    Case "Abajo"
                                        tx.Abajo()
                                        Moda = True
                                    Case "OpenText"
                                        If String.IsNullOrEmpty(Valor) Or Not Valor.Contains(".") Then
                                            tx.OpenText("*.*")
                                        Else
                                            tx.OpenText(Valor)
                                        End If
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        _FileTxt = tx.FileTxt
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6TGrid Then
                                ' The tree grid differs from m6Grid2 in three ways. Focus requires
                                ' Focusable. Refresh also stores the procedure name in
                                ' Descripción. DeleteText, RenameText and Encode are not handled
                                ' here, so those statements stay unconsumed.
                                Dim tx As m6TGrid = CType(control, m6TGrid)
                                Select Case Propietat
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Actualizar"
                                        If Not IsNothing(tx.Table) Then
                                            Dim Clau As String = CStr(IIf(String.IsNullOrEmpty(Valor), tx.CódigoDtg, Valor))
                                            Dim oAccion As Datos.Datos.Accion = _m6.Conexión.LeerFormAcciones(tx.LinkForm).Find(Function(x) x.Accion = "M6LEC")
                                            If Not IsNothing(oAccion) Then
                                                Dim sObjetoDB As String = oAccion.ObjetoDB
                                                tx.Descripción = sObjetoDB
                                                tx.Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)
                                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                                    Acció("LogOutToken")
                                                    Return
                                                End If
                                            End If
                                            tx.PosicionarGrid(Clau)
                                        End If
                                        Moda = True
                                    Case "Filtro"
                                        tx.Filtrar(Valor)
                                        Moda = True
                                    Case "Scroll"
                                        tx.Scroll()
                                        Moda = True
                                    Case "Print"
                                    Case "PrintCabecera"
                                    Case "PrintEnd"
                                    Case "CreateText"
                                        tx.CreateText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "AppendText"
                                        tx.FileTxt = _FileTxt
                                        tx.AppendText(Valor)
                                        _FileTxt = tx.FileTxt
                                        VariableSetGlobal("m6File", _FileTxt, False)
                                        Moda = True
                                    Case "DocumentXML"
                                        tx.DocumentXML = Valor
                                        Moda = True
                                    Case "WriteXML"
                                        tx.XML_Write(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "ReadXML"
                                        tx.XML_Read(Valor)
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        Moda = True
                                    Case "Arriba"
                                        tx.Arriba()
                                        Moda = True
                                    Case "Abajo"
                                        tx.Abajo()
                                        Moda = True
                                    Case "OpenText"
                                        If String.IsNullOrEmpty(Valor) Or Not Valor.Contains(".") Then
                                            tx.OpenText("*.*")
                                        Else
                                            tx.OpenText(Valor)
                                        End If
                                        VariableSetGlobal("m6File", tx.FileTxt, False)
                                        _FileTxt = tx.FileTxt
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6FreeGrid Then
                                Dim tx As m6FreeGrid = CType(control, m6FreeGrid)
                                Select Case Propietat
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        ' For a free grid, Enabled switches editing through
                                        ' Editable instead of disabling the control.
                                        tx.Editable = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    ' Columns rebuilds the column set from definitions separated
                                    ' by middle dots: "A·B·C" clears the grid's columns and
                                    ' creates three new ones in that order.
                                    Case "Columns"
                                        tx.ClearColumns()
                                        For Each propie As String In Valor.Split(ChrW(183))
                                            tx.NewColumn(propie)
                                        Next
                                        Moda = True
                                    Case "Rows"
                                        ' Rows always clears first. An empty value just leaves the
                                        ' grid without rows, and "r1·r2" adds two rows.
                                        tx.ClearRows()
                                        If Not String.IsNullOrEmpty(Valor) Then
                                            For Each propie As String In Valor.Split(ChrW(183))
                                                tx.NewRow(propie)
                                            Next
                                        End If
                                        Moda = True
                                    ' Cells updates many cells in one statement. Items are
                                    ' separated by middle dots, and fields within an item by '^'.
                                    ' Items with fewer than seven fields are skipped, and the
                                    ' third field becomes True only when it is exactly "S".
                                    ' "a^b^S^c^d^e^f" passes "a", "b", True and the last four
                                    ' fields in order. Suspender(True) and Suspender(False)
                                    ' bracket the batch.
                                    Case "Cells"
                                        Dim Prpis As String() = Valor.Split(ChrW(183))
                                        tx.Suspender(True)
                                        For Each p As String In Prpis
                                            Dim params As String() = p.Split("^"c)
                                            If params.Length >= 7 Then
                                                tx.EstablecerCell(params(0), params(1), params(2) = "S", params(3), params(4), params(5), params(6))
                                            End If
                                        Next
                                        tx.Suspender(False)
                                        Moda = True
                                    Case "Texto"
                                        ' Texto writes the value into the free grid's LinkDB
                                        ' connection variable and also shows it as TopLeft.
                                        _m6.Conexión.VariableSet(tx.LinkDB, Valor, False)
                                        tx.TopLeft = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6CrossGrid Then
                                Dim tx As m6CrossGrid = CType(control, m6CrossGrid)
                                Select Case Propietat
                                    ' Cross-grid refresh loads columns, rows and elements from
                                    ' three procedures, in that order. The session is checked only
                                    ' after the column query.
                                    Case "Actualizar"
                                        tx.Cols = _m6.Conexión.DeSPaTable(tx(m6CrossGrid.eParámetros.TableCols), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        tx.Rows = _m6.Conexión.DeSPaTable(tx(m6CrossGrid.eParámetros.TableRows), False)
                                        tx.Elements = _m6.Conexión.DeSPaTable(tx(m6CrossGrid.eParámetros.TableElements), False)
                                        Moda = True
                                    ' Appearance properties are forwarded to tx.Actualizar with
                                    ' the property name and the raw value.
                                    Case "A1Text", "A2Text", "B1Text", "B2Text", "B3Text"
                                        tx.Actualizar(Propietat, Valor)
                                        Moda = True
                                    Case "A1ColorLetra", "A2ColorLetra"
                                        tx.Actualizar(Propietat, Valor)
                                        Moda = True
                                    Case "A1ColorFondo", "A2ColorFondo"
                                        tx.Actualizar(Propietat, Valor)
                                        Moda = True
                                    Case "B1Color", "B2Color", "B3Color"
                                        tx.Actualizar(Propietat, Valor)
                                        Moda = True
                                    Case "ToolTip"
                                        tx.Actualizar(Propietat, Valor)
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6EditGrid Then
                                Dim tx As m6EditGrid = CType(control, m6EditGrid)
                                Select Case Propietat
                                    Case "Focus"
                                        ' lEditGridReCT suppresses focus, reload, filter,
                                        ' navigation and value writes for edit grids, while
                                        ' Enabled and Visible still apply. Suppressed statements
                                        ' are still consumed. A control part with parentheses
                                        ' addresses a column: "Lineas(Cantidad)" yields "Cantidad"
                                        ' after splitting on '(' and then on ')'.
                                        If Not lEditGridReCT Then
                                            If sControl.Contains("(") And sControl.Contains(")") Then
                                                tx.SetFocus(sControl.Split("("c)(1).Split(")"c)(0))
                                            Else
                                                If tx.Focusable Then _CnFocusCT = tx
                                            End If
                                        End If
                                        Moda = True
                                    Case "Enabled"
                                        ' Enabled with a column in parentheses sets that column
                                        ' through SetEnabled. Without one, it enables or disables
                                        ' the whole grid.
                                        If sControl.Contains("(") And sControl.Contains(")") Then
                                            tx.SetEnabled(sControl.Split("("c)(1).Split(")"c)(0), CBool(Valor))
                                        Else
                                            tx.IsEnabled = CBool(Valor)
                                        End If
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Actualizar"
                                        ' The reload reads the procedure from the grid's own M6LEC
                                        ' parameter, not from the form's action list. Afterwards
                                        ' the grid returns to Valor, or to CódigoDtg when Valor is
                                        ' empty.
                                        If Not lEditGridReCT AndAlso Not IsNothing(tx.Table) Then
                                            Dim Clau As String = CStr(IIf(String.IsNullOrEmpty(Valor), tx.CódigoDtg, Valor))
                                            tx.Table = _m6.Conexión.DeSPaTable(tx.AParams(m6EditGrid.eParámetros.M6LEC), False)
                                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                                Acció("LogOutToken")
                                                Return
                                            End If
                                            tx.PosicionarGrid(Clau)
                                        End If
                                        Moda = True
                                    Case "Filtro"
                                        If Not lEditGridReCT Then tx.Filtrar(Valor)
                                        Moda = True
                                    Case "Arriba"
                                        If Not lEditGridReCT Then tx.Arriba()
                                        Moda = True
                                    Case "Abajo"
                                        If Not lEditGridReCT Then tx.Abajo()
                                        Moda = True
                                    ' Value needs a column in parentheses. Outside lEditGridReCT,
                                    ' a Value statement without one stays unconsumed and is
                                    ' reported.
                                    Case "Value"
                                        If Not lEditGridReCT Then
                                            If sControl.Contains("(") And sControl.Contains(")") Then
                                                tx.SetValor(sControl.Split("("c)(1).Split(")"c)(0), Valor)
                                                Moda = True
                                            End If
                                        Else
                                            Moda = True
                                        End If
                                End Select
                            ElseIf TypeOf control Is m6DataRW Then
                                Dim tx As m6DataRW = CType(control, m6DataRW)
                                Select Case Propietat
                                    Case "Focus"
                                        ' Focusing a DataRW activates the form if needed and
                                        ' always records the DataRW as the target, with no
                                        ' Focusable check.
                                        If Not Me Is Mdi.ActiveMdiChild Then Activar()
                                        _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Actualizar"
                                        ' Refresh walks every action of the DataRW's LinkForm.
                                        ' M6LEC reloads the table and names the procedure in
                                        ' Descripción, M6INS and M6DEL switch ValidInsert and
                                        ' ValidDelete on, and M6UPD changes nothing. This method
                                        ' only ever sets those flags to True.
                                        If Not IsNothing(tx.Table) Then
                                            Dim Clau As String = CStr(IIf(String.IsNullOrEmpty(Valor), tx.CódigoDtr, Valor))
                                            Dim m6Accions As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(tx.LinkForm)
                                            For Each oAccion As Datos.Datos.Accion In m6Accions
                                                Select Case oAccion.Accion
                                                    Case "M6LEC"
                                                        Dim sObjetoDB As String = oAccion.ObjetoDB
                                                        tx.Descripción = sObjetoDB
                                                        tx.Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)
                                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                                            Acció("LogOutToken")
                                                            Return
                                                        End If
                                                    Case "M6INS"
                                                        tx.ValidInsert = True
                                                    Case "M6DEL"
                                                        tx.ValidDelete = True
                                                    Case "M6UPD"
                                                End Select
                                            Next
                                            ' Repositioning happens only when the key holds
                                            ' something besides middle dots and spaces. A blank
                                            ' composite key like "· ·" is skipped, while "12·A"
                                            ' moves to that record.
                                            If Not String.IsNullOrEmpty(Clau.Replace("·", "").Trim) Then
                                                tx.PosicionarDataRW(Clau)
                                            End If
                                        End If
                                        Moda = True
                                    Case "Scroll"
                                        tx.Scroll()
                                        Moda = True
                                    ' OKEnabled, DelEnabled and ButtonsEnabled pass the CBool of
                                    ' Valor to the DataRW methods of the same names.
                                    Case "OKEnabled"
                                        tx.OKEnabled(CBool(Valor))
                                        Moda = True
                                    Case "DelEnabled"
                                        tx.DelEnabled(CBool(Valor))
                                        Moda = True
                                    Case "ButtonsEnabled"
                                        tx.ButtonsEnabled(CBool(Valor))
                                        Moda = True
                                    ' On a DataRW, Arriba and Abajo map to Anterior and Posterior
                                    ' instead of the grid methods of the same name.
                                    Case "Arriba"
                                        tx.Anterior()
                                        Moda = True
                                    Case "Abajo"
                                        tx.Posterior()
                                        Moda = True
                                    Case Else
                                        ' Aggregate properties carry a column in parentheses.
                                        ' "Sum(Importe)" passes "Sum" and the second '(' field
                                        ' from TreuVar, with every ')' removed, to Funció. Min,
                                        ' Max, Avg and Count work the same way, and any other
                                        ' unknown property stays unconsumed.
                                        If Propietat.StartsWith("Sum(") Then
                                            tx.Funció("Sum", TreuVar(Propietat, 2, "("c).Replace(")", ""), True)
                                            Moda = True
                                        ElseIf Propietat.StartsWith("Min(") Then
                                            tx.Funció("Min", TreuVar(Propietat, 2, "("c).Replace(")", ""), True)
                                            Moda = True
                                        ElseIf Propietat.StartsWith("Max(") Then
                                            tx.Funció("Max", TreuVar(Propietat, 2, "("c).Replace(")", ""), True)
                                            Moda = True
                                        ElseIf Propietat.StartsWith("Avg(") Then
                                            tx.Funció("Avg", TreuVar(Propietat, 2, "("c).Replace(")", ""), True)
                                            Moda = True
                                        ElseIf Propietat.StartsWith("Count(") Then
                                            tx.Funció("Count", TreuVar(Propietat, 2, "("c).Replace(")", ""), True)
                                            Moda = True
                                        End If

                                End Select
                            ElseIf TypeOf control Is m6Check Then
                                ' Form-level check boxes take Focus only if Focusable and, unlike
                                ' those inside a DataRW, do not become any DataRW's Primer.
                                Dim tx As m6Check = CType(control, m6Check)
                                Select Case Propietat
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Check"
                                        tx.Check = CBool(Valor)
                                        Moda = True
                                    Case "GetFirma"
                                        tx.Check = _Firma
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6CheckList Then
                                Dim tx As m6CheckList = CType(control, m6CheckList)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    ' Refresh loads the list items from the LinkDBSel procedure.
                                    ' After a passed session check, it applies the default through
                                    ' _m6.ValorDefecto when Defecto is set.
                                    Case "Actualizar"
                                        tx.Elementos = _m6.Conexión.DeSPaTable(tx(m6CheckList.eParámetros.LinkDBSel), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        If Not String.IsNullOrEmpty(tx.Defecto) Then
                                            tx.Value = _m6.ValorDefecto(tx.Defecto)
                                        End If
                                        Moda = True
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Value"
                                        tx.Value = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is Panel Then
                                Dim tx As Panel = CType(control, Panel)
                                Select Case Propietat
                                    Case "Enabled"
                                        ' Panel Enabled has two special values: "-2" and "-1" set
                                        ' the WPF IsEnabled to False or True directly. Any other
                                        ' value goes through CBool into M6Enabled, so "1" and "0"
                                        ' take the M6Enabled path.
                                        Select Case Valor
                                            Case "-2"
                                                tx.IsEnabled = False
                                            Case "-1"
                                                tx.IsEnabled = True
                                            Case Else
                                                tx.M6Enabled = CBool(Valor)
                                        End Select
                                        Moda = True
                                    Case "Visible"
                                        ' Panels use their own Visible property instead of the WPF
                                        ' Visibility used by the other controls.
                                        tx.Visible = CBool(Valor)
                                        Moda = True
                                    Case "Expandir"
                                        tx.Expandir()
                                        Moda = True
                                    Case "Contraer"
                                        tx.Contraer()
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Link Then
                                Dim tx As m6Link = CType(control, m6Link)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Click"
                                        tx.GenerarClick()
                                        Moda = True
                                    Case "Estado"
                                        tx.Estado(CInt(Valor))
                                        Moda = True
                                    Case "Texto"
                                        tx.Descripción = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Button Then
                                Dim tx As m6Button = CType(control, m6Button)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Click"
                                        tx.GenerarClick()
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Picture Then
                                Dim tx As m6Picture = CType(control, m6Picture)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Draw Then
                                ' Drawing controls accept only Enabled and Visible here, both on
                                ' plain WPF properties.
                                Dim tx As m6Draw = CType(control, m6Draw)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6MensajeM6 Then
                                Dim tx As m6MensajeM6 = CType(control, m6MensajeM6)
                                Select Case Propietat
                                    Case "ReadRequested"
                                        tx.ReadRequested = CBool(Valor)
                                        Moda = True
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "User"
                                        tx.User = Valor
                                        Moda = True
                                    Case "Message"
                                        tx.Message = Valor
                                        Moda = True
                                    Case "Body"
                                        tx.Body = Valor
                                        Moda = True
                                    Case "Firma"
                                        tx.Firma = Valor
                                        Moda = True
                                    Case "Start"
                                        If IsDate(Valor) Then tx.Start = CDate(Valor)
                                        Moda = True
                                    Case "Duration"
                                        If IsNumeric(Valor) Then tx.Duration = CInt(Valor)
                                        Moda = True
                                    Case "Aviso"
                                        If IsNumeric(Valor) Then tx.Alarm = CLng(Valor)
                                        Moda = True
                                    Case "UserSMTP"
                                        tx.UserSMTP = Valor
                                        Moda = True
                                    Case "PasswordSMTP"
                                        tx.PasswordSMTP = Valor
                                        Moda = True
                                    Case "Port"
                                        tx.Port = Valor
                                        Moda = True
                                    Case "Send"
                                        MensajeM6Enviar(_m6.Conexión.M6Global, tx.User, tx.Message, tx.Outlook, tx.Body, tx.Attachment, tx.ReadRequested, tx.SMTP, tx.From, tx.Server, tx.CCO, tx.UserSMTP, tx.PasswordSMTP, tx.Port, tx.Firma, tx.HTMLBody, tx.SMTP_Secure)
                                        tx.Attachment = ""
                                        Moda = True
                                    Case "AddTask"
                                        TareaM6Crear(_m6.Conexión.M6Global, tx.User, tx.Message, tx.Outlook, tx.Body, tx.Start, tx.Duration, tx.Alarm)
                                        Moda = True
                                    Case "From"
                                        tx.From = Valor
                                        Moda = True
                                    Case "Server"
                                        tx.Server = Valor
                                        Moda = True
                                    Case "CCO"
                                        tx.CCO = Valor
                                        Moda = True
                                    Case "Attachment"
                                        If String.IsNullOrEmpty(tx.Attachment) Then
                                            tx.Attachment = Valor
                                        Else
                                            tx.Attachment &= ";" & Valor
                                        End If
                                        Moda = True
                                    Case "HTMLBody"
                                        tx.HTMLBody = Valor
                                        Moda = True
                                    Case "SMTP_Secure"
                                        tx.SMTP_Secure = CBool(Valor)
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6PortCom Then
                                Dim tx As m6PortCom = CType(control, m6PortCom)
                                Select Case Propietat
                                    ' Llamar, SendMsg and SendCmd pass Valor to the port control,
                                    ' and Colgar takes no argument. PortName and Texto are plain
                                    ' assignments.
                                    Case "Llamar"
                                        tx.Llamar(Valor)
                                        Moda = True
                                    Case "Colgar"
                                        tx.Colgar()
                                        Moda = True
                                    Case "PortName"
                                        tx.PortName = Valor
                                        Moda = True
                                    Case "SendMsg"
                                        tx.SendMsg(Valor)
                                        Moda = True
                                    Case "SendCmd"
                                        tx.SendCmd(Valor)
                                        Moda = True
                                    Case "Texto"
                                        tx.Texto = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Timer Then
                                Dim tx As m6Timer = CType(control, m6Timer)
                                Select Case Propietat
                                    ' Activo goes through CBool and Interval through CInt, so
                                    ' non-numeric text raises a conversion error that leaves the
                                    ' method.
                                    Case "Activo"
                                        tx.Activo = CBool(Valor)
                                        Moda = True
                                    Case "Interval"
                                        tx.Interval = CInt(Valor)
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6WebRequest Then
                                Dim tx As m6WebRequest = CType(control, m6WebRequest)
                                ' Web request settings are plain assignments. Send is the only
                                ' property that calls tx.Send(), so User, Password, URL and
                                ' Command statements are expected before it.
                                Select Case Propietat
                                    Case "User"
                                        tx.User = Valor
                                        Moda = True
                                    Case "Password"
                                        tx.Password = Valor
                                        Moda = True
                                    Case "Command"
                                        tx.Command = Valor
                                        Moda = True
                                    Case "Response"
                                        tx.Response = Valor
                                        Moda = True
                                    Case "Send"
                                        tx.Send()
                                        Moda = True
                                    Case "URL"
                                        tx.URL = Valor
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Calendar Then
                                Dim tx As m6Calendar = CType(control, m6Calendar)
                                Select Case Propietat
                                    Case "Actualizar"
                                        ' Calendar refresh loads the day values from LinkDBSel,
                                        ' and no session check follows it.
                                        tx.ValoresDías = _m6.Conexión.DeSPaTable(tx(m6Calendar.eParámetros.LinkDBSel), False)
                                        Moda = True
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        ' A calendar without a LinkDBSel procedure enables or
                                        ' disables the whole control. One bound to a procedure
                                        ' switches only Editable.
                                        If String.IsNullOrEmpty(tx(m6Calendar.eParámetros.LinkDBSel)) Then
                                            tx.IsEnabled = CBool(Valor)
                                        Else
                                            tx.Editable = CBool(Valor)
                                        End If
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Fecha"
                                        If IsDate(Valor) Then tx.Fecha = CDate(Valor)
                                        Moda = True
                                    Case "Color"
                                        tx.ColorearMes(Valor)
                                        Moda = True
                                    Case "KeyColor"
                                        ' KeyColor builds the current CalendarD from middle-dot
                                        ' fields, with the second field required to be numeric.
                                        ' "V·42" gives CalendarD(42, "V", "", Fondo), "V·42·1"
                                        ' gives Texto, and "V·42·0" gives Fondo. A single field,
                                        ' four or more fields, or "V·rojo" leave it unchanged but
                                        ' are still consumed.
                                        Select Case Valor.Split(ChrW(183)).Length
                                            Case 2
                                                If IsNumeric(Valor.Split(ChrW(183))(1)) Then
                                                    tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Fondo)
                                                End If
                                            Case 3
                                                If IsNumeric(Valor.Split(ChrW(183))(1)) Then
                                                    If Valor.Split(ChrW(183))(2) = "1" Then
                                                        tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Texto)
                                                    Else
                                                        tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Fondo)
                                                    End If
                                                End If
                                        End Select
                                        Moda = True
                                    Case "ToolTip"
                                        ' ToolTip is consumed only when a current CalendarD
                                        ' exists, so a ToolTip before any KeyColor is reported as
                                        ' unhandled. FondoTexto, by contrast, is always consumed.
                                        If Not IsNothing(tx.CalendarDCurso) Then
                                            tx.CalendarDCurso.ToolTip = Valor
                                            Moda = True
                                        End If
                                    Case "FondoTexto"
                                        If Not IsNothing(tx.CalendarDCurso) Then
                                            ' "1" selects Texto; any other value selects Fondo.
                                            If Valor = "1" Then
                                                tx.CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Texto
                                            Else
                                                tx.CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo
                                            End If
                                        End If
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6CalendarA Then
                                Dim tx As m6CalendarA = CType(control, m6CalendarA)
                                Select Case Propietat
                                    Case "Focus"
                                        If tx.Focusable Then _CnFocusCT = tx
                                        Moda = True
                                    Case "Enabled"
                                        tx.Editable = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Año"
                                        ' Año receives the raw text without any check.
                                        tx.Año = Valor
                                        Moda = True
                                    Case "KeyColor"
                                        Select Case Valor.Split(ChrW(183)).Length
                                            Case 2
                                                If IsNumeric(Valor.Split(ChrW(183))(1)) Then
                                                    tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Fondo)
                                                End If
                                            Case 3
                                                If IsNumeric(Valor.Split(ChrW(183))(1)) Then
                                                    If Valor.Split(ChrW(183))(2) = "1" Then
                                                        tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Texto)
                                                    Else
                                                        tx.CalendarDCurso = New CalendarD(CInt(Valor.Split(ChrW(183))(1)), Valor.Split(ChrW(183))(0), "", CalendarD.eFondoTexto.Fondo)
                                                    End If
                                                End If
                                        End Select
                                        Moda = True
                                    Case "ToolTip"
                                        If Not IsNothing(tx.CalendarDCurso) Then
                                            tx.CalendarDCurso.ToolTip = Valor
                                            Moda = True
                                        End If
                                    Case "FondoTexto"
                                        If Not IsNothing(tx.CalendarDCurso) Then
                                            If Valor = "1" Then
                                                tx.CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Texto
                                            Else
                                                tx.CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo
                                            End If
                                        End If
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Mapa Then
                                Dim tx As m6Mapa = CType(control, m6Mapa)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.IsEnabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Editable"
                                        tx.Editable = CBool(Valor)
                                        Moda = True
                                    Case "Actualizar"
                                        ' Map refresh calls tx.Actualizar, loads the table from
                                        ' LinkDBLec and checks the session. Only then does it call
                                        ' Cargar, so Cargar never runs after a failed login check.
                                        tx.Actualizar()
                                        tx.Table = _m6.Conexión.DeSPaTable(tx(m6Mapa.eParámetros.LinkDBLec), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        tx.Cargar()
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Gantt Then
                                Dim tx As m6Gantt = CType(control, m6Gantt)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Inicio"
                                        If IsDate(Valor) Then tx.FechaInicio = CDate(Valor)
                                        Moda = True
                                    Case "Fin"
                                        If IsDate(Valor) Then tx.FechaFin = CDate(Valor)
                                        Moda = True
                                    Case "Escala"
                                        ' The scale is accepted only when Valor occurs inside the
                                        ' text "47826". A single digit 4, 7, 8, 2 or 6 passes,
                                        ' while "3" is ignored but still consumed.
                                        If "47826".IndexOf(Valor) <> -1 Then tx.Escala = CInt(Valor)
                                        Moda = True
                                    Case "Actualizar"
                                        tx.Table = _m6.Conexión.DeSPaTable(tx(m6Gantt.eParámetros.LinkDBSel), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        Moda = True
                                    Case "TimeID"
                                        tx.Time_Key = Valor
                                        Moda = True
                                    Case "TimeColor"
                                        ' TimeColor accepts a numeric ARGB value converted with
                                        ' ColorFromARGB, and non-numeric text keeps the previous
                                        ' colour. TimeTime stores minutes and uses 0 for
                                        ' non-numeric text.
                                        If IsNumeric(Valor) Then tx.Time_Color = ColorFromARGB(CInt(Valor))
                                        Moda = True
                                    Case "TimeTexto"
                                        tx.Time_Text = Valor
                                        Moda = True
                                    Case "TimeTime"
                                        If IsNumeric(Valor) Then
                                            tx.Time_Minutes = CInt(Valor)
                                        Else
                                            tx.Time_Minutes = 0
                                        End If
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6DropPanel Then
                                Dim tx As m6DropPanel = CType(control, m6DropPanel)
                                Select Case Propietat
                                    Case "Actualizar"
                                        ' The drop panel reloads its column table from
                                        ' LinkDBColumns, and LlegirColumnsDropPanel runs only
                                        ' after the session check passes.
                                        tx.Table = _m6.Conexión.DeSPaTable(tx(m6DropPanel.eParámetros.LinkDBColumns), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        LlegirColumnsDropPanel(tx)
                                        Moda = True
                                End Select
                            ElseIf TypeOf control Is m6Schedulle Then
                                Dim tx As m6Schedulle = CType(control, m6Schedulle)
                                Select Case Propietat
                                    Case "Enabled"
                                        tx.M6Enabled = CBool(Valor)
                                        Moda = True
                                    Case "Visible"
                                        tx.Visibility = CByte(IIf(CBool(Valor), Windows.Visibility.Visible, Windows.Visibility.Collapsed))
                                        Moda = True
                                    Case "Fecha"
                                        If IsDate(Valor) Then tx.Inicio = CDate(Valor)
                                        Moda = True
                                    Case "HLI"
                                        ' HLI and HLF are checked with IsDate but assigned as the
                                        ' original text, while Fecha is converted to a Date for
                                        ' Inicio. Escala uses CInt without a check.
                                        If IsDate(Valor) Then tx.HoraInicial = Valor
                                        Moda = True
                                    Case "HLF"
                                        If IsDate(Valor) Then tx.HoraFinal = Valor
                                        Moda = True
                                    Case "Escala"
                                        tx.Escala = CInt(Valor)
                                        Moda = True
                                    Case "Actualizar"
                                        ' Refresh loads types, states, resources and finally the
                                        ' main table, checking the session after each query. A
                                        ' failure at any step returns with the later tables not
                                        ' loaded.
                                        tx.TableTipos = _m6.Conexión.DeSPaTable(tx(m6Schedulle.eParámetros.LinkBDTypes), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        tx.TableEstados = _m6.Conexión.DeSPaTable(tx(m6Schedulle.eParámetros.LinkBDStatus), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        tx.TableRecursos = _m6.Conexión.DeSPaTable(tx(m6Schedulle.eParámetros.LinkBDResources), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        tx.Table = _m6.Conexión.DeSPaTable(tx(m6Schedulle.eParámetros.LinkDBSel), False)
                                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                            Acció("LogOutToken")
                                            Return
                                        End If
                                        Moda = True
                                End Select
                            End If
                        End If
                    End If
                End If
                ' A non-empty statement that nothing consumed is shown with a question icon and
                ' the procedure name as title. Processing then continues with the next cell.
                If Not Moda And Not String.IsNullOrEmpty(stmt) Then MsgBox(stmt, MsgBoxStyle.Question, sProcedure)
            Next
        Next
        ' After the whole table, a focus target chosen by a Focus statement is applied. If this
        ' form is the active MDI child, it is focused directly; otherwise Activar brings the form
        ' forward first. _CnFocus keeps the target for the deferred focus in Finally.
        If Me Is Mdi.ActiveMdiChild Then
            If Not IsNothing(_CnFocusCT) Then
                _CnFocus = _CnFocusCT
                _CnFocus.Focus()
            End If
        Else
            If Not IsNothing(_CnFocusCT) Then
                Activar()
                _CnFocus = _CnFocusCT
                _CnFocus.Focus()
            End If
        End If

        Finally
        ' Finally runs on every exit. The depth drops, _CT follows it, and a negative depth is
        ' clamped to 0.
        nRecursiu -= 1
        _CT = nRecursiu > 0
        If nRecursiu < 0 Then nRecursiu = 0
        ' Only the outermost exit settles focus. With no target chosen, the TextEnCurs remembered
        ' on entry is used. If frm exists and this form is the active child, FocusCN is queued on
        ' frm's dispatcher at Normal priority, so it runs after the current work completes rather
        ' than immediately.
        If nRecursiu = 0 Then
            If IsNothing(_CnFocus) Then _CnFocus = CnFocus
            If Not IsNothing(frm) And Me Is Mdi.ActiveMdiChild Then
                frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
            End If
            ' Both focus holders are cleared so the next outermost call starts with no pending
            ' target and no remembered fallback.
            _CnFocusCT = Nothing
            CnFocus = Nothing
        End If
        End Try
    End Sub
#End Region
End Class
