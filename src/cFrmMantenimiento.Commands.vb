' Handles every toolbar, menu and script command for a maintenance form in one method, Acció,
' which switches on the command string and often calls itself with internal names such as M6SEL,
' M6DEL, M6INS, M6UPD and LogOutToken to chain steps. The field _Acció ("Afegir", "Editar",
' "Borrar" or empty) records which edit is in progress, so that OK and Cancel know whether to
' insert or update and whether a record lock must be released. The connection variable m6Acción
' and EstatForm are set alongside it. Record edits follow the order lock, run a database object,
' unlock, then reload through M6SEL. Whenever m6LoginResult is not "0" after a database call,
' control goes to LogOutToken instead.
Imports System.Windows.Controls
Imports System.Windows
Imports DevExpress.XtraScheduler.Drawing
Imports Dralefen.cInternet
Imports Dralefen.cFrm

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Accions"

    ''' <summary>
    ''' Commands not matched by name fall to Case Else, where TreuVar splits them into positional
    ''' fields and field 1 selects the action; recursive calls share _Acció, EstatForm and the
    ''' record lock, so their order matters.
    ''' </summary>
    Friend Overrides Sub Acció(s As String)

        ' Commands starting with "M6CT ·" keep the status message and the current focus, and every
        ' other command clears the message and refocuses _CnFocus.
        If Not s.StartsWith("M6CT ·") Then
            Mdi.tbMissage.Text = ""
            If Not IsNothing(_CnFocus) Then _CnFocus.Focus()
        End If

        Select Case s

            Case "Afegir"

                ' Each user command first checks that its toolbar button is enabled, so a call for
                ' a disabled button does nothing.
                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                ' The current code is saved here so that cancelling the insert can restore it.
                _CodiAvansIns = Codi
                ' The button title becomes the form title followed by a space and the now empty
                ' code.
                Codi = "" : Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo + " " + Codi

                _Acció = "Afegir"
                Mostrar("")

                EstatForm = eEstatForm.Afegir
                ' m6Acción stays INSERT until OK or Cancel clears it.
                _m6.Conexión.VariableSet("m6Acción", "INSERT")

                ActualitzarControls(_m6.Conexión.ObjetoDB("M6CTI"))

            Case "Borrar"

                ' Deleting is only allowed while the form is in the read state.
                If Not Mdi.tbh.IsButtonEnabled(s) OrElse EstatForm <> eEstatForm.Llegir Then Exit Sub

                ' Lock returns an empty string when the lock was taken, otherwise a message that
                ' is shown below.
                Dim Missage As String = _m6.Lock()

                If String.IsNullOrEmpty(Missage) Then

                    EstatForm = eEstatForm.Borrar
                    _m6.Conexión.VariableSet("m6Acción", "DELETE")

                    ' Yes applies the M6CTD controls and runs M6DEL, while No releases the lock
                    ' and reloads the record.
                    If MsgBox(_m6.Conexión.M6Global.LeerMensaje("BOR"), vbQuestion + vbYesNo, Mdi.btnForm.Content.ToString()) = MsgBoxResult.Yes Then

                        ActualitzarControls(_m6.Conexión.ObjetoDB("M6CTD"))

                        Acció("M6DEL")

                    Else

                        _m6.Lock(False)
                        Acció("M6SEL")

                    End If

                Else

                    MsgBox(Missage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Lock")

                    ' Inside a Multiform the parent is also told to cancel.
                    If Not IsNothing(Multiform) Then Multiform.Acció("Cancel")

                End If

            Case "Editar"

                If Not Mdi.tbh.IsButtonEnabled(s) OrElse EstatForm <> eEstatForm.Llegir Then Exit Sub

                Dim Missage As String = _m6.Lock()

                If String.IsNullOrEmpty(Missage) Then

                    ' _Acció is set before M6SEL, so the M6SEL branch switches EstatForm to
                    ' Escriure after reloading.
                    _Acció = "Editar" : Acció("M6SEL")

                    _m6.Conexión.VariableSet("m6Acción", "UPDATE")

                    ActualitzarControls(_m6.Conexión.ObjetoDB("M6CTU"))

                Else

                    MsgBox(Missage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Lock")

                    If Not IsNothing(Multiform) Then Multiform.Acció("Cancel")

                End If

            Case "Duplicar"

                If Not Mdi.tbh.IsButtonEnabled(s) OrElse EstatForm <> eEstatForm.Llegir Then Exit Sub

                ' NouCodi receives the M6DUP object, and m6Acción is DUPLIC while it runs.
                _m6.Conexión.VariableSet("m6Acción", "DUPLIC") : Acció("M6DUP")

            Case "OK"

                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                If _frm.panDoc.Visibility = Visibility.Visible Then AbrirDoc()

                ' Forms of type "M" save through M6INS or M6UPD; other forms run the M6OK object
                ' directly.
                If Tipus = "M"c Then

                    ' For example, _Acció "Afegir" gives "M6INS", and "Editar" or an empty _Acció
                    ' gives "M6UPD".
                    Acció(IIf(_Acció = "Afegir", "M6INS", "M6UPD"))

                Else

                    _m6.Conexión.VariableSet("m6Acción", "OK")
                    ' m6Acción is "OK" only while M6OK runs and is cleared right after.
                    _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6OK"))
                    _m6.Conexión.VariableSet("m6Acción", "")

                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then

                        Acció("LogOutToken")

                    Else

                        ' Afegir never takes a lock, so only edits release one before the reload.
                        If _Acció <> "Afegir" Then _m6.Lock(False)
                        _Acció = "" : Acció("M6SEL")

                    End If

                End If

            Case "Cancel"

                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                ' Login stays True for type "M" forms because no database object runs on that
                ' path.
                Dim Login As Boolean = True

                If _frm.panDoc.Visibility = Visibility.Visible Then AbrirDoc()

                _m6.Conexión.VariableSet("m6Acción", "CANCEL")

                If Tipus = "M"c Then

                    If _Acció = "Afegir" Then
                        ' Restores the code saved when Afegir started and resynchronises it.
                        ActualitzarControls(_m6.Conexión.ObjetoDB("M6CTI")) : Mdi.Codi = _CodiAvansIns : IgualarCodi()

                    ElseIf _Acció = "Editar" Then
                        ActualitzarControls(_m6.Conexión.ObjetoDB("M6CTU"))

                    End If
                Else

                    _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6ESC"))
                    ' The login result is read after M6ESC runs, so a failed session logs out
                    ' instead of reloading.
                    Login = _m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0"

                End If

                If Login Then

                    _m6.Conexión.VariableSet("m6Acción", "")
                    ' Release and reload use the same rule as OK: no unlock after an insert, then
                    ' _Acció is cleared before M6SEL.
                    If _Acció <> "Afegir" Then _m6.Lock(False)
                    _Acció = "" : Acció("M6SEL")

                Else

                    Acció("LogOutToken")

                End If

            Case "Codi"

                ' _BorrarChecklist is set before the reload that follows a code change.
                IgualarCodi() : _Acció = "" : _BorrarChecklist = True : Acció("M6SEL")

            Case "DOC"

                _frm.AbrirDoc(Doc)

            Case "NouCodi"

                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                EstablirCodi()
                NouCodi("")

            Case "Expandir"

                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                ' Only the Grid children of pan hold panels; the pop-up calendar is skipped.
                For Each c As Grid In _frm.pan.Children.OfType(Of Grid)()

                    For Each b As UIElement In c.Children

                        If TypeOf b Is Panel Then

                            Dim p As Panel = b

                            ' Only enabled panels that are still collapsed are expanded.
                            If p.M6Enabled And Not p.IsExpanded Then p.Expandir()

                        End If

                    Next
                Next

            Case "Contraer"

                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                For Each c As Grid In _frm.pan.Children.OfType(Of Grid)()

                    For Each b As UIElement In c.Children

                        If TypeOf b Is Panel Then

                            Dim p As Panel = b

                            ' Panels whose Label is -1 are never collapsed.
                            If p.M6Enabled And p.IsExpanded And p.Label <> -1 Then p.Contraer()

                        End If

                    Next

                Next

            Case "ADFS"

                ' The ADFS dialog runs only while _ADFS is empty, so once a user is authenticated
                ' this command does nothing.
                If Not String.IsNullOrEmpty(_ADFS) Then Exit Sub

                Dim ADFSDlg As New frmADFS

                Mdi.WindowState = WindowState.Maximized

                With ADFSDlg
                    .Owner = Mdi
                    .Título = "ADFS"
                    .ADFS = Mdi.ADFSServer
                    ' A successful dialog records login result "0", the mail, DNI and token;
                    ' closing it any other way ends the process with exit code 0.
                    If .ShowDialog Then
                        VariableSetGlobal("m6LoginResult", "0")
                        VariableSetGlobal("m6LoginMail", .EMail)
                        _ADFS = .DNI : _ADFSToken = .Token
                    Else
                        Environment.Exit(0)
                    End If
                End With

            Case "LogIn"

                Dim r As Integer = 0

                ' When Mdi._Login is set, the form variables are restored and r stays 0; otherwise
                ' the password is validated only if no ADFS identity is stored.
                If Mdi._Login Then
                    Mdi.M6Global.VariablesReset(Variables)
                Else
                    If String.IsNullOrEmpty(_ADFS) Then r = _m6.ValidarLogin(_m6.Conexión.VariableGet("UsuarioLogin"), _m6.Conexión.VariableGet("PasswordLogin"))
                    VariableSetGlobal("m6LoginResult", r.ToString())
                    VariableSetGlobal("m6LoginMail", _m6.MailLogin(_m6.Conexión.VariableGet("UsuarioLogin")))
                End If

                ' A failed validation stops here, before LogIn and before the credential variables
                ' are cleared.
                If r <> 0 Then Exit Sub

                If String.IsNullOrEmpty(_ADFS) Then
                    ' A password login passes an empty token, and an ADFS login passes the stored
                    ' token.
                    Mdi.LogIn(_m6.Conexión.VariableGet("UsuarioLogin"), _m6.Conexión.VariableGet("Perfil"), _m6.Conexión.VariableGet("Usuario"), "")
                Else
                    Mdi.LogIn(_m6.Conexión.VariableGet("UsuarioLogin"), _m6.Conexión.VariableGet("Perfil"), _m6.Conexión.VariableGet("Usuario"), _ADFSToken)
                End If

                ' The user name and password variables are emptied once LogIn has used them.
                _m6.Conexión.VariableSet("UsuarioLogin", "") : _m6.Conexión.VariableSet("PasswordLogin", "")

                Connexió.M6Global.VariablesReset(Variables)

            Case "LogOutToken"

                ' The LogOutToken flag makes this close the main window at most once, even when
                ' several failing calls route here.
                If LogOutToken Then Exit Sub
                LogOutToken = True : Mdi.Close()

            Case "LogOut"

                Mdi.LogOut()

            Case "Cerrar"

                Mdi.TancarForm()

            Case "Apagar"

                ' Runs the Windows shutdown command with /p (power off) and /f (force applications
                ' closed).
                Microsoft.VisualBasic.Shell("shutdown /p /f", AppWinStyle.MinimizedFocus)

            Case "BoxOK", "BoxESC"

                ButtonBox(s)

            ' An empty command does nothing beyond the message and focus reset above.
            Case ""

            Case "M6SEL", "M6LNK"

                Mostrar(_m6.Conexión.ObjetoDB("M6SEL")) : EstablirCodi()
                ' If an edit is in progress, the reload returns the form to Afegir or Escriure
                ' instead of leaving it in the read state.
                If Not String.IsNullOrEmpty(_Acció) Then EstatForm = IIf(_Acció = "Afegir", eEstatForm.Afegir, eEstatForm.Escriure)

            Case "M6LEC"

                ' M6LEC reloads from its own database object and does not call EstablirCodi.
                Mostrar(_m6.Conexión.ObjetoDB(s))
                If Not String.IsNullOrEmpty(_Acció) Then EstatForm = IIf(_Acció = "Afegir", eEstatForm.Afegir, eEstatForm.Escriure)

            Case "M6INS"

                If IsNothing(Multiform) Then
                    AcciónM6INS()
                Else
                    ' Inside a Multiform, the Boolean result of the save is handed to the parent
                    ' through _ComprovarCamps.
                    Multiform._ComprovarCamps = AcciónM6INS()
                End If

            Case "M6DUP"

                NouCodi(_m6.Conexión.ObjetoDB(s))

            Case "M6UPD"

                If IsNothing(Multiform) Then
                    AcciónM6UPD()
                Else
                    Multiform._ComprovarCamps = AcciónM6UPD()
                End If

            Case "M6DEL"

                ' The delete runs only if AccióLogin succeeds.
                If Not AccióLogin() Then Exit Sub
                ' ActualizarBDD returning -1 is treated as failure.
                Dim resi As Integer = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB(s))
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                    Acció("LogOutToken")
                ElseIf resi = -1 Then
                    ' On failure, setting _Acció to "Borrar" makes Cancel release the lock,
                    ' because only "Afegir" skips the unlock, and then reload.
                    _Acció = "Borrar" : Acció("Cancel")
                Else
                    _m6.Lock(False)
                    ' A standalone form closes after a delete, while a Multiform reloads its
                    ' record and documents.
                    If IsNothing(Multiform) Then
                        Mdi.TancarForm()
                    Else
                        _Acció = "" : UpdateDocs() : Acció("M6SEL")
                    End If
                End If

            Case Else

                ' Parameterised commands are gated with the full command string as the button key.
                If Not Mdi.tbh.IsButtonEnabled(s) Then Exit Sub

                ' Trim lets "M6CT ·…" match the "M6CT" case.
                Select Case TreuVar(s, 1).Trim()

                    Case "New"

                        ' The result of CrearPassword is stored as the login result for later
                        ' checks.
                        Dim r As Integer = _m6.CrearPassword(TreuVar(s, 2), TreuVar(s, 3))
                        VariableSetGlobal("m6LoginResult", r.ToString())

                    Case "Aplicación"

                        ' Changing the application reapplies the main window's logos and colours.
                        Aplicación = TreuVar(s, 2) : Mdi.Logos() : Mdi.Colores()

                    Case "Execute"

                        ' Field 2 is the file and field 3 the arguments, started through the
                        ' shell, and any exception is shown in a message box.
                        Dim App As New System.Diagnostics.ProcessStartInfo()

                        Try

                            App.FileName = TreuVar(s, 2)
                            App.UseShellExecute = True
                            App.Arguments = TreuVar(s, 3)
                            App.WindowStyle = ProcessWindowStyle.Normal
                            App.ErrorDialog = True

                            System.Diagnostics.Process.Start(App)

                        Catch ex As Exception

                            MsgBox(ex.Message)

                        End Try

                    Case "Cancel"

                        Dim OK As Boolean = False
                        Dim Login As Boolean = True

                        _m6.Conexión.VariableSet("m6Acción", "CANCEL")

                        If Tipus = "M"c Then

                            OK = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6ESC")) >= 0
                            Login = _m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0"
                        Else
                            ' For non-"M" forms, a field 2 starting with "(" skips M6ESC and
                            ' counts as success.
                            If TreuVar(s, 2).StartsWith("(") Then
                                OK = True
                            Else
                                OK = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6ESC")) >= 0
                                Login = _m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0"
                            End If

                        End If

                        If Login Then

                            Acció("M6SEL")

                            _m6.Conexión.VariableSet("m6Acción", "")
                            ' This variant always releases the lock, whatever _Acció holds.
                            _m6.Lock(False)

                            ' After success, AcciónEnlace runs with m6Acción set to INSERT or
                            ' UPDATE according to _Acció, and the variable is cleared again
                            ' afterwards.
                            If OK Then _m6.Conexión.VariableSet("m6Acción", IIf(_Acció = "Afegir", "INSERT", "UPDATE")) : AcciónEnlace(s) : _m6.Conexión.VariableSet("m6Acción", "")

                        Else
                            Acció("LogOutToken")
                        End If

                    Case "OK"

                        Dim OK As Boolean = False
                        Dim Login As Boolean = True

                        If Tipus = "M"c Then

                            If _Acció = "Afegir" Then
                                OK = AcciónM6INS()
                            Else
                                OK = AcciónM6UPD()
                            End If
                        Else
                            _m6.Conexión.VariableSet("m6Acción", "OK")

                            ' If validation fails, OK stays False and Login True, so the lock is
                            ' still released below but no link action runs.
                            If ComprovarCamps() Then

                                If TreuVar(s, 2).StartsWith("(") Then
                                    OK = True
                                ElseIf AccióLogin() Then
                                    ' M6OK is preferred; when it is empty, M6OK2 only applies
                                    ' controls and counts as success; when both are empty, OK
                                    ' stays False.
                                    If Not String.IsNullOrEmpty(_m6.Conexión.ObjetoDB("M6OK")) Then
                                        OK = _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6OK")) >= 0
                                    ElseIf Not String.IsNullOrEmpty(_m6.Conexión.ObjetoDB("M6OK2")) Then
                                        OK = True
                                        ActualitzarControls(_m6.Conexión.ObjetoDB("M6OK2"))
                                    End If
                                    Login = _m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0"
                                End If
                                Acció("M6SEL")
                            End If
                        End If

                        If Login Then

                            _m6.Conexión.VariableSet("m6Acción", "")
                            _m6.Lock(False)

                            If OK Then _m6.Conexión.VariableSet("m6Acción", IIf(_Acció = "Afegir", "INSERT", "UPDATE")) : AcciónEnlace(s) : _m6.Conexión.VariableSet("m6Acción", "")

                        Else
                            Acció("LogOutToken")
                        End If

                    Case "M6EXE"

                        ' Field 2 is the database object text; field 3 equal to "M6CLS" runs it
                        ' without validation or lock.
                        Dim cs As String = TreuVar(s, 2)

                        If TreuVar(s, 3) = "M6CLS" Then
                            _m6.Conexión.ActualizarBDD(cs)

                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                            End If
                        Else
                            If ComprovarCamps() Then

                                Dim Missage As String = _m6.Lock()

                                If String.IsNullOrEmpty(Missage) Then

                                    ' Object text starting with "(" is not run; the link action
                                    ' follows directly.
                                    If cs.StartsWith("(") Then

                                        AcciónEnlace(s)

                                    ElseIf AccióLogin() Then

                                        Dim res As Integer = _m6.Conexión.ActualizarBDD(cs)

                                        ' On success the link action runs and the lock taken above
                                        ' is not released in this branch.
                                        If res <> -1 Then

                                            AcciónEnlace(s)

                                        ElseIf _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then

                                            Acció("LogOutToken")

                                        Else
                                            _m6.Lock(False)
                                        End If
                                    Else
                                        _m6.Lock(False)

                                    End If

                                Else
                                    MsgBox(Missage, MsgBoxStyle.Exclamation, "Lock")
                                End If
                            End If
                        End If

                    Case "M6CT"

                        Dim cs As String = TreuVar(s, 2)
                        ' With "M6CLS" the object runs as a database update; otherwise field 2 is
                        ' applied to the controls after the login check.
                        If TreuVar(s, 3) = "M6CLS" Then

                            _m6.Conexión.ActualizarBDD(cs)

                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                            End If
                        Else
                            If AccióLogin() Then
                                ActualitzarControls(TreuVar(s, 2))
                            End If
                        End If

                    Case "M6LNK"

                        ' Código has the form "form^rest", for example "12^34^": form 12 opens
                        ' with "M6LNK·34^", and an empty rest passes an empty command.
                        Dim Código As String = TreuVar(s, 2)

                        Dim i As Integer = Código.IndexOf("^"c)

                        ' This local Tipus shadows the form's own Tipus within this case.
                        Dim Tipus As Char = " "

                        ' When Mdi.BtnMotor is set, the current form is closed before the linked
                        ' one opens.
                        If Not IsNothing(Mdi.BtnMotor) Then
                            Mdi.TancarForm()
                        End If

                        ' Exit While ends the loop after the first form, and the remaining codes
                        ' are forwarded to the opened form; without any "^" nothing opens.
                        While i <> -1

                            Dim m6Frm As Integer = CInt(Código.Substring(0, i))

                            Tipus = _m6.LeerTipoForm(m6Frm)

                            Código = Código.Substring(i + 1)

                            i = Código.IndexOf("^"c)

                            ' With link variables pending, copies of the form (or Multiform),
                            ' global and link variables are taken, _VariablesM6LNK is installed
                            ' while the form opens, and the copies are restored afterwards.
                            If _VariablesM6LNK.Count > 0 Then

                                Dim vform As New List(Of m6Variables)
                                Dim vglobal As New List(Of m6Variables)
                                Dim vlink As New List(Of m6Variables)

                                If IsNothing(Multiform) Then
                                    For Each m6var As m6Variables In Variables
                                        vform.Add(New m6Variables(m6var.Variable, m6var.Valor))
                                    Next
                                Else
                                    For Each m6var As m6Variables In Multiform.Variables
                                        vform.Add(New m6Variables(m6var.Variable, m6var.Valor))
                                    Next
                                End If

                                For Each m6var As m6Variables In _m6.Conexión.M6Global.Variables
                                    vglobal.Add(New m6Variables(m6var.Variable, m6var.Valor))
                                Next

                                For Each m6var As m6Variables In _m6.Conexión.M6Global.VariablesLink
                                    vlink.Add(New m6Variables(m6var.Variable, m6var.Valor))
                                Next

                                VariablesReset(_VariablesM6LNK)

                                Mdi.Opció(Tipus, m6Frm, True, IIf(String.IsNullOrEmpty(Código), "", "M6LNK·" + Código))

                                VariablesReset(vform, vlink)
                                _m6.Conexión.M6Global.VariablesReset(vglobal)
                            Else
                                Mdi.Opció(Tipus, m6Frm, True, IIf(String.IsNullOrEmpty(Código), "", "M6LNK·" + Código))
                            End If

                            Exit While
                        End While

                    Case "M6LCK"

                        ' Field 2 is a Boolean, field 3 the object, and fields 4 onward are joined
                        ' with "·" up to the first empty field, so "A", "B", "" gives "A·B".
                        Dim wr As Boolean = CBool(TreuVar(s, 2))
                        Dim cs As String = TreuVar(s, 3)
                        Dim m6i As Integer = 4
                        Dim paramActual As String = TreuVar(s, m6i)
                        Dim paramSelect As String = ""

                        While Not String.IsNullOrEmpty(paramActual)
                            paramSelect += IIf(String.IsNullOrEmpty(paramSelect), "", "·") + paramActual
                            m6i += 1 : paramActual = TreuVar(s, m6i)
                        End While

                        Dim Missage As String = _m6.Lock(wr, cs, paramSelect)

                        If Not String.IsNullOrEmpty(Missage) Then
                            MsgBox(Missage, MsgBoxStyle.Exclamation, "Lock")
                        End If

                End Select
        End Select
    End Sub

#End Region


End Class
