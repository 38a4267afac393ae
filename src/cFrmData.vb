' Runs a data-maintenance form whose grid columns are built at load from control definitions held
' by the connection, with each column's events tied to stored procedures. Load wires the grid
' events, LlegirControls creates the columns and Mostrar fills the table. On OK, EstablirVars
' copies each pending row into connection variables before that row's insert, delete or update
' procedure runs. ActualitzarControls runs a procedure whose result cells are commands for
' controls, toolbar, message boxes or further actions. Acció interprets toolbar strings, including
' links to other forms. The variable m6AcciónData is shared state: the grid handlers set it and
' the change handlers read it.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Dralefen.Datos

Partial Friend Class cFrmData
    Inherits cFrm

    ''' <summary>
    ''' Assigned from the inherited frm in Load and set to Nothing in Close. DesactivarFrm checks it
    ''' for Nothing before using it.
    ''' </summary>
    Private WithEvents _frm As frmData
    ''' <summary>
    ''' Document control clicked last. m6Doc_Open works on this field rather than on its sender, so
    ''' m6Doc_Click has to set it before the document opens.
    ''' </summary>
    Private WithEvents _DocEnCurs As m6Doc = Nothing
    ''' <summary>
    ''' Maintenance helper built in Load from Connexió. The handlers reach the database, the
    ''' variables and the document locks through its Conexión.
    ''' </summary>
    Private _m6 As Mantenimiento
    ''' <summary>
    ''' Control that FocusCN focuses once the outermost ActualitzarControls call has finished. Each
    ''' call to ActualitzarControls clears it at the start.
    ''' </summary>
    Private _CnFocus As IInputElement = Nothing
    ''' <summary>
    ''' Focus target requested by a Focus command during ActualitzarControls. Only the outermost
    ''' call resets it, so nested calls keep a request made earlier in the same run.
    ''' </summary>
    Private _CnFocusCT As IInputElement = Nothing
    ''' <summary>
    ''' Control whose click opened another form. ActivarFrm reads it when this form is active again,
    ''' copies values back into it, and then clears it.
    ''' </summary>
    Private _CnLink As UserControl = Nothing
    ''' <summary>
    ''' LinkDB of the control in _CnLink, or "m6ToolBar" when a toolbar follow-up opened the other
    ''' form.
    ''' </summary>
    Private _CnLinkS As String = ""
    ''' <summary>
    ''' Set by LlegirControls when any m6Doc column exists. The OK save updates documents only when
    ''' this is True.
    ''' </summary>
    Private _Docs As Boolean = False
    ''' <summary>
    ''' Result of the last Firma command, which a GetFirma command can copy into a check. It is
    ''' False when the signature check throws.
    ''' </summary>
    Private _Firma As Boolean = False
    ''' <summary>
    ''' Set by AcciónEnlace before it opens a linked form. When this form becomes active again,
    ''' ActivarFrm sees the flag and positions the grid on Codi.
    ''' </summary>
    Private _LeerDEnlace As Boolean = False
    ''' <summary>
    ''' Hash produced by the last SHA1 command, which GetSHA1 writes into a text. It stays empty
    ''' when hashing a document fails.
    ''' </summary>
    Private _SHA1 As String = ""
    ''' <summary>
    ''' Orden of the last control definition read in LlegirControls. IgualarCodi scans TabIndex
    ''' values from 0 up to this number.
    ''' </summary>
    Private _UltimOrdre As Integer = 0
    ''' <summary>
    ''' Last numeric value received by an m6Opción command.
    ''' </summary>
    Private _m6Opción As Integer = 0
    ''' <summary>
    ''' Answer to the last m6Box message. ShowInfo always records Yes.
    ''' </summary>
    Private _m6Box As MsgBoxResult = Nothing
    ''' <summary>
    ''' Result of the last close check. ActivarFrm skips its refocusing and repositioning steps
    ''' while it is True.
    ''' </summary>
    Private _Tancant As Boolean = False

    ''' <summary>
    ''' Exposes the result of the most recent CanCloseFrm or Close check.
    ''' </summary>
    Friend ReadOnly Property Tancant As Boolean
        Get
            Tancant = _Tancant
        End Get
    End Property
    ''' <summary>
    ''' Reports the activation to Multiform when the form is hosted in one.
    ''' </summary>
    Private Sub ofrm_GotFocus(sender As Object, e As RoutedEventArgs) Handles _frm.GotFocus
        If Not IsNothing(Multiform) Then
            Multiform.Frm_Activado(Me)
        End If
    End Sub
    ''' <summary>
    ''' Runs a button's click actions in their listed order. M6ACC asks a procedure for an action
    ''' string and hands it to Acció, M6CT refreshes controls, and M6EXE executes a procedure. An
    ''' M6LNK action is only remembered, and the button's LinkForm opens after the loop, so the
    ''' other actions run first whatever their order.
    ''' </summary>
    Private Sub m6Button_Click(sender As Object)
        Dim ob As m6Button = sender
        ' Focus moves to the TPV default control when there is one, otherwise to the button
        ' itself, before any action runs.
        If IsNothing(cnDefTPV) Then ob.Focus() Else cnDefTPV.Focus()
        With ob
            Dim oAF As m6Acción = Nothing
            For Each oa As m6Acción In .AccionesClick
                Select Case oa.TipoAcción
                    Case "M6LNK"
                        oAF = oa
                    Case "M6ACC"
                        ' When Tipus occurs within "ZGW", the connection's M6 switch is turned off
                        ' for this single call and turned back on right after it.
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                        ' _CnLink is set before Acció runs, so a form opened by the returned
                        ' action has an origin for ActivarFrm to copy values back into.
                        _CnLink = ob
                        _CnLinkS = ob.LinkDB
                        Acció(_m6.Conexión.ObtenerOutputSP(oa.ObjetoAcción))
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                    Case "M6CT"
                        ActualitzarControls(oa.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(oa.ObjetoAcción)
                End Select
            Next
            If Not IsNothing(oAF) Then
                _CnFocusCT = Nothing
                _CnLink = ob
                _CnLinkS = ob.LinkDB
                ' LeerTipoForm supplies the form type for the number in LinkForm. _CT is left
                ' False once the link has been launched.
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                _CT = False
            End If
        End With
    End Sub
    ''' <summary>
    ''' Copies the check state into the variable named by LinkDB, as 1 or 0, and then runs the
    ''' check's M6CT actions. Unless m6AcciónData holds OK or CANCEL, the change marks the row as
    ''' Escriure. Those two values are set while the grid saves or cancels, so values reloaded at
    ''' that time do not flag rows as edited. While the grid is showing a row (Mostrant), the row is
    ''' not marked.
    ''' </summary>
    Private Sub m6Check_Changed(sender As Object)
        Dim oc As m6Check = sender
        Dim lGW As Boolean = False
        With oc
            Dim sW As String = _m6.Conexión.VariableGet("m6AcciónData")
            If sW <> "OK" And sW <> "CANCEL" Then
                If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                ' The log entry is written before the variable changes, and it carries the current
                ' m6AcciónData value.
                If .Log Then GravarLog(.LinkDB, IIf(.Check, 1, 0), sW)
                _m6.Conexión.VariableSet(.LinkDB, IIf(.Check, 1, 0))
                ' The Boolean returned by VariableSetGlobal decides whether Código_Changed runs
                ' after all the actions.
                If .VarSet Then lGW = VariableSetGlobal(.LinkDB, IIf(.Check, 1, 0))

                For Each oa As m6Acción In .AccionesChanged
                    Select Case oa.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                    End Select
                Next
            End If
        End With
        ' Código_Changed runs last, so it sees the variables and controls already updated by the
        ' actions above.
        If lGW Then Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' An M6LNK action pushes the check state to the global variable as "1" or "0" and opens the
    ''' LinkForm at once, inside the loop. An M6RV action replaces the check state with a
    ''' procedure's output.
    ''' </summary>
    Private Sub m6Check_Click(sender As Object)
        Dim oc As m6Check = sender
        If IsNothing(cnDefTPV) Then oc.Focus() Else cnDefTPV.Focus()
        With oc
            For Each oa As m6Acción In .AccionesClick
                Select Case oa.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, IIf(.Check, "1", "0"), True)
                        _CnLink = oc
                        _CnLinkS = oc.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                        _CT = False
                    Case "M6RV"
                        .Check = _m6.Conexión.ObtenerOutputSP(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Records the check as the current input, which later key handling and ActivarFrm use to
    ''' restore focus.
    ''' </summary>
    Private Sub m6Check_GotFocus(sender As Object)
        TextEnCurs = sender
    End Sub
    ''' <summary>
    ''' When this check is the last entry of _m6cns, focus goes to the first entry; otherwise focus
    ''' goes to the check's own entry. The key is then passed to KeyData.
    ''' </summary>
    Private Sub m6Check_KeyDown(sender As UserControl, key As Key)
        Dim oc As m6Check = sender
        Dim nM6 As Integer = oc.DataRW._m6cns.IndexOf(oc)
        If nM6 = oc.DataRW._m6cns.Count - 1 Then oc.DataRW._m6cns(0).Focus() Else oc.DataRW._m6cns(nM6).Focus()
        KeyData(sender, key)
    End Sub
    ''' <summary>
    ''' Runs the form's M6ACT procedure, when one is defined, to refresh controls. The grid calls
    ''' this on activation, and the OK save calls it again after saving.
    ''' </summary>
    Private Sub m6DataRW_Activated(sender As Object)
        Dim sGetConnexió As String = _m6.Conexión.ObjetoDB("M6ACT")
        If Not String.IsNullOrEmpty(sGetConnexió) Then ActualitzarControls(sGetConnexió)
    End Sub
    ''' <summary>
    ''' Handles the grid's own buttons by name. Afegir and Borrar set m6AcciónData and run the M6CTI
    ''' or M6CTD control refresh. OK validates the fields, saves every pending row and reloads the
    ''' table, while Cancel reloads it without saving. Whatever the button, the grid's M6CT click
    ''' actions run last, after any save or reload.
    ''' </summary>
    Private Sub m6DataRW_ButtonClick(sender As Object, sAcción As String)
        Dim m6 As m6DataRW = sender
        Dim ot As DataTable = m6.Table
        Dim sTabla As String = ot.TableName
        ' The message line is cleared first, so an old validation error does not remain after a
        ' different button is pressed.
        Mdi.tbMissage.Text = ""
        Select Case sAcción
            Case "Afegir"
                Dim sCCO As String = _m6.Conexión.ObjetoDB("M6CTI")
                _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                If Not String.IsNullOrEmpty(sCCO) Then
                    m6.Data.Focus()
                    ActualitzarControls(sCCO)
                    ' Set again after the refresh, so the variable reads INSERT whatever the
                    ' commands in the refresh left in it.
                    _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                End If
            Case "Borrar"
                Dim sCCO As String = _m6.Conexión.ObjetoDB("M6CTD")
                _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                If Not String.IsNullOrEmpty(sCCO) Then
                    m6.Data.Focus()
                    ActualitzarControls(sCCO)
                    ' Restored to DELETE after the refresh, for the same reason as the INSERT
                    ' case.
                    _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                End If
            Case "OK"
                ' ComprovarCamps returns an empty string when every field passes. Any other text
                ' is the error, which is shown in the message line and stops the save.
                Dim sCheck As String = m6.ComprovarCamps()
                Mdi.tbMissage.Text = sCheck
                If String.IsNullOrEmpty(sCheck) Then
                    GravarLog()
                    ' Setting OK here stops the change handlers from marking rows as edited while
                    ' values are copied and the table is reloaded.
                    _m6.Conexión.VariableSet("m6AcciónData", "OK")
                    ' The grid stays disabled while rows are written, so it cannot be edited in
                    ' the middle of the save.
                    m6.Grid.IsEnabled = False
                    For Each oDR As DataRow In ot.Rows
                        ' A null state is read as 2, and rows in state 2 are skipped. For example,
                        ' a row whose m6DataRWEstado is DBNull runs no procedure.
                        Dim nEstat As Integer = 2
                        If Not IsDBNull(oDR("m6DataRWEstado")) Then nEstat = oDR("m6DataRWEstado")
                        If nEstat <> 2 Then
                            ' nCodi stays -1 when the form defines no procedure for the row's
                            ' state; otherwise it holds what ActualizarBDD returned.
                            Dim nCodi As Integer = -1
                            ' Copies the row's values into the connection variables that the
                            ' chosen procedure reads.
                            EstablirVars(oDR, nEstat)
                            Select Case nEstat
                                Case eEstatData.Afegir
                                    Dim sCCO As String = _m6.Conexión.ObjetoDB("M6INS")
                                    If Not String.IsNullOrEmpty(sCCO) Then nCodi = _m6.Conexión.ActualizarBDD(sCCO)
                                Case eEstatData.Borrar
                                    Dim sCCO As String = _m6.Conexión.ObjetoDB("M6DEL")
                                    If Not String.IsNullOrEmpty(sCCO) Then nCodi = _m6.Conexión.ActualizarBDD(sCCO)
                                Case eEstatData.Escriure
                                    Dim sCCO As String = _m6.Conexión.ObjetoDB("M6UPD")
                                    If Not String.IsNullOrEmpty(sCCO) Then nCodi = _m6.Conexión.ActualizarBDD(sCCO)
                            End Select
                            ' Documents are stored only after a write that is not a deletion and
                            ' that returned 0 or more. For example, an insert procedure returning
                            ' 57 first pushes "57" into the code variables through IgualarCodi,
                            ' then runs each document column's update procedure. A return of 0
                            ' updates the documents without touching the code variables.
                            If nEstat <> eEstatData.Borrar And nCodi >= 0 And _Docs Then
                                For Each oc As Control In m6.Columns
                                    If TypeOf oc Is m6Doc Then
                                        Dim doc As m6Doc = oc
                                        ' The Integer is converted to text, so this call goes to
                                        ' the IgualarCodi overload that splits a key string among
                                        ' the code texts.
                                        If nCodi > 0 Then IgualarCodi(nCodi)
                                        _m6.Conexión.ActualizarBDD(doc(m6Doc.eParámetros.LinkDBUpd))
                                    End If
                                Next
                            End If
                        End If
                    Next
                    m6.Grid.IsEnabled = True
                    ' DONE marks the save as finished before the activation refresh and the reload
                    ' below.
                    _m6.Conexión.VariableSet("m6AcciónData", "DONE")
                    m6DataRW_Activated(m6)
                    ' The table is reread from the procedure named by the old table's name, so the
                    ' grid shows what the database now holds.
                    m6.Table = _m6.Conexión.DeSPaTable(sTabla)
                    m6.CancelarData()
                    If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
                Else
                    ' Validation failed, and the error text is already in the message line.
                    Beep()
                End If
            Case "Cancel"
                _m6.Conexión.VariableSet("m6AcciónData", "CANCEL")
                ' Cancel discards the grid edits by reloading the table. CANCEL is set first, so
                ' the reload does not mark rows.
                m6.Table = _m6.Conexión.DeSPaTable(sTabla)
                m6.CancelarData()
                If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
            Case Else
                If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
        End Select
        For Each oa As m6Acción In m6.AccionesClick
            Select Case oa.TipoAcción
                Case "M6CT"
                    ActualitzarControls(oa.ObjetoAcción)
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Runs the grid's M6CT Changed actions when the current code changes. The code and state
    ''' arguments are not read here.
    ''' </summary>
    Private Sub m6DataRW_CódigoChanged(sender As Object, sCódigo As String, nEstatData As Integer)
        With CType(sender, m6DataRW)
            For Each oa As m6Acción In .AccionesChanged
                Select Case oa.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' A right double click closes the form; a double click with any other button runs the default
    ''' option.
    ''' </summary>
    Private Sub m6DataRW_DobleClick(sender As Object, button As MouseButton)
        If button = MouseButton.Right Then Mdi.TancarForm() Else Mdi.OpcióDefecte()
    End Sub
    ''' <summary>
    ''' Mirrors the grid's edit state into m6AcciónData as DELETE, INSERT, UPDATE or empty, where
    ''' procedures and the change handlers can read it. Nothing is done while _m6 is still Nothing,
    ''' which is the case until Load creates it.
    ''' </summary>
    Private Sub m6DataRW_EstatData(sender As Object, nEstatData As Integer)
        If Not IsNothing(_m6) Then
            Select Case nEstatData
                Case eEstatData.Borrar
                    _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                Case eEstatData.Afegir
                    _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                Case eEstatData.Escriure
                    _m6.Conexión.VariableSet("m6AcciónData", "UPDATE")
                Case Else
                    _m6.Conexión.VariableSet("m6AcciónData", "")
            End Select
        End If
    End Sub
    ''' <summary>
    ''' While the grid has focus, DataRW and the printer grid point at it. When the grid loses
    ''' focus, DataRW becomes Nothing but the printer grid keeps its last value.
    ''' </summary>
    Private Sub m6DataRW_Focused(sender As Object, lFocus As Boolean)
        If lFocus Then
            DataRW = sender
            Mdi.GridPrinter = DataRW.Grid
        Else
            DataRW = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Publishes the finished function's name, field and value as m6Función variables before the
    ''' M6CT actions run, so their procedures can read them.
    ''' </summary>
    Private Sub m6DataRW_FunciónEnd(sender As Object, sFunción As String, sLinkDB As String, nValor As Double)
        With CType(sender, m6DataRW)
            _m6.Conexión.VariableSet("m6Función", sFunción)
            _m6.Conexión.VariableSet("m6Función_LinkDB", sLinkDB)
            _m6.Conexión.VariableSet("m6Función_Valor", nValor)
            For Each oa As m6Acción In .AccionesFunctionEnd
                Select Case oa.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' KeyData's result tells whether the key was consumed; marking it handled stops the key event
    ''' from being routed further.
    ''' </summary>
    Private Sub m6DataRW_KeyDown(sender As Object, e As KeyEventArgs)
        e.Handled = KeyData(sender, e.Key)
    End Sub
    ''' <summary>
    ''' On Scroll, sets m6AcciónData from the row's state and runs the M6EXE Scroll actions. M6CT
    ''' actions belong to the separate Scrolled event handled below.
    ''' </summary>
    Private Sub m6DataRW_Scroll(sender As Object, sCódigo As String, nEstatData As Integer)
        With CType(sender, m6DataRW)
            Select Case nEstatData
                Case eEstatData.Afegir
                    _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                Case eEstatData.Escriure
                    _m6.Conexión.VariableSet("m6AcciónData", "UPDATE")
                Case eEstatData.Borrar
                    _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                Case Else
                    _m6.Conexión.VariableSet("m6AcciónData", "")
            End Select
            For Each oa As m6Acción In .AccionesScroll
                Select Case oa.TipoAcción
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    Private Sub m6DataRW_Scrolled(sender As Object)
        With CType(sender, m6DataRW)
            For Each oa As m6Acción In .AccionesScrolled
                Select Case oa.TipoAcción
                    Case "M6CT"
                        ActualitzarControls(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Stores a changed document as three values: the document name in the variable named LinkDB
    ''' followed by "$", the marker "(Image)" in LinkDB itself, and the content through ImageSet.
    ''' The row is marked Escriure under the same OK/CANCEL rule as in the other change handlers.
    ''' </summary>
    Private Sub m6Doc_Changed(sender As Object)
        With CType(sender, m6Doc)
            Dim sW As String = _m6.Conexión.VariableGet("m6AcciónData")
            If sW <> "OK" And sW <> "CANCEL" Then
                If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB & "$", .Documento)
                _m6.Conexión.VariableSet(.LinkDB, "(Image)")
                _m6.Conexión.ImageSet(.LinkDB, .Imagen)
                For Each oa As m6Acción In .AccionesChanged
                    Select Case oa.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                    End Select
                Next
                ' Mirrors the document name into the text column created for the "$" field.
                ' LlegirControls turns "$" into "ç" in names, so a document with LinkDB "Foto"
                ' pairs with a text named "Fotoç" that was defined from "Foto$".
                If .DataRW._m6cns.Exists(Function(f) f.Name = .LinkDB & "ç") Then CType(.DataRW._m6cns.First(Function(f) f.Name = .LinkDB & "ç"), m6Text).Texto = .Documento
            End If
        End With
    End Sub
    ''' <summary>
    ''' Loads the document content on demand and opens it. The content is fetched through the
    ''' document's select procedure only when no image is held but a document name exists. A right
    ''' click or a read-only type opens the document read-only. Otherwise a lock on the document
    ''' name is taken first; a non-empty reply from Lock is shown as a warning and the document
    ''' stays closed.
    ''' </summary>
    Private Sub m6Doc_Click(sender As Object, button As MouseButton)
        ' Remembered for m6Doc_Open, which works on this field instead of on its sender.
        _DocEnCurs = sender
        With _DocEnCurs
            If IsNothing(.Imagen) And Not String.IsNullOrEmpty(.Documento) Then
                Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(.aParams(m6Doc.eParámetros.LinkDBSel))
                If IsNothing(b) Then
                    .Imagen = Nothing
                Else
                    .Imagen = New MemoryStream(b)
                End If
            End If
            If Not IsNothing(.Imagen) Then
                If button = MouseButton.Right Or .TipoDocRO Then
                    .Abrir(True)
                Else
                    Dim s As String = _m6.Lock(True, "m6Doc", .Documento)
                    If String.IsNullOrEmpty(s) Then
                        .Abrir()
                    Else
                        MsgBox(s, vbExclamation, _m6.Conexión.M6Global.LeerMensaje("IsOpen"))
                    End If
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Releases the lock that m6Doc_Click took for the same document name.
    ''' </summary>
    Private Sub m6Doc_Close(sender As Object)
        With CType(sender, m6Doc)
            _m6.Lock(False, "m6Doc", .Documento)
        End With
    End Sub
    ''' <summary>
    ''' Once the user closes the message box, the document is saved through Grabar, the grid runs
    ''' IgualarData, and the form is reactivated.
    ''' </summary>
    Private Sub m6Doc_Open(sender As Object)
        MsgBox(Mensajes.M_Doc(Idioma), vbOKOnly, _DocEnCurs.Documento)
        _DocEnCurs.Grabar()
        _DocEnCurs.DataRW.IgualarData()
        ActivarFrm()
    End Sub
    ''' <summary>
    ''' Stores the gauge value in its LinkDB variable and runs its M6CT actions. The row is marked
    ''' Escriure under the same OK/CANCEL rule as the other change handlers.
    ''' </summary>
    Private Sub m6Gauge_Changed(sender As Object)
        With CType(sender, m6Gauge)
            Dim sW As String = _m6.Conexión.VariableGet("m6AcciónData")
            If sW <> "OK" And sW <> "CANCEL" Then
                If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, .Value)
                For Each oa As m6Acción In .AccionesChanged
                    Select Case oa.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                    End Select
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Works like m6Button_Click, but only for enabled links. While the actions run, it publishes
    ''' the variable m6Link, holding the LinkDB when set and otherwise the link's description. The
    ''' variable is cleared once the actions finish, before any pending M6LNK opens the LinkForm.
    ''' </summary>
    Private Sub m6Link_Click(sender As Object)
        Dim ol As m6Link = sender
        If ol.M6Enabled Then
            If IsNothing(cnDefTPV) Then ol.Focus() Else cnDefTPV.Focus()
            With ol
                Dim oAF As m6Acción = Nothing
                _m6.Conexión.VariableSet("m6Link", IIf(String.IsNullOrEmpty(.LinkDB), .Descripción, .LinkDB))
                For Each oa As m6Acción In .AccionesClick
                    Select Case oa.TipoAcción
                        Case "M6LNK"
                            oAF = oa
                        Case "M6ACC"
                            If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                            _CnLink = ol
                            _CnLinkS = ol.LinkDB
                            Acció(_m6.Conexión.ObtenerOutputSP(oa.ObjetoAcción))
                            If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oa.ObjetoAcción)
                    End Select
                Next
                _m6.Conexión.VariableSet("m6Link", "", True)
                If Not IsNothing(oAF) Then
                    ' A pending focus request from an earlier refresh is dropped before leaving
                    ' for the linked form.
                    _CnFocusCT = Nothing
                    _CnLink = ol
                    _CnLinkS = ol.LinkDB
                    Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                    _CT = False
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' When the Color parameter is "S", the picture is stored as a colour value; otherwise it is
    ''' stored as the "(Image)" marker plus its content. With VarSet, the same values also go to the
    ''' global variables. The row state is set to Llegir under the same OK/CANCEL rule as in the
    ''' other handlers.
    ''' </summary>
    Private Sub m6Picture_Changed(sender As Object)
        Dim oi As m6Picture = sender
        Dim lGW As Boolean = False
        With oi
            Dim sW As String = _m6.Conexión.VariableGet("m6AcciónData")
            If sW <> "OK" And sW <> "CANCEL" Then
                If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Llegir
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                    _m6.Conexión.VariableSet(.LinkDB, .ColorImagen)
                    ' Only the colour path assigns lGW, so Código_Changed runs after a colour
                    ' change but not after an image change.
                    If .VarSet Then lGW = VariableSetGlobal(.LinkDB, .ColorImagen)
                Else
                    _m6.Conexión.VariableSet(.LinkDB, "(Image)")
                    _m6.Conexión.ImageSet(.LinkDB, .Imagen)
                    If .VarSet Then
                        VariableSetGlobal(.LinkDB, "(Image)")
                        _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                    End If
                End If
                For Each oa As m6Acción In .AccionesChanged
                    Select Case oa.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                    End Select
                Next
            End If
        End With
        If lGW Then Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' Wired to the picture's Click event. Each M6RV action asks a procedure for a string and, when
    ''' the string is not empty, starts a drag with it and the current image.
    ''' </summary>
    Private Sub m6Picture_Drag(sender As Object)
        Dim oi As m6Picture = sender
        If IsNothing(cnDefTPV) Then oi.Focus() Else cnDefTPV.Focus()
        With oi
            For Each oa As m6Acción In .AccionesClick
                Select Case oa.TipoAcción
                    Case "M6RV"
                        Dim sImg As String = _m6.Conexión.ObtenerOutputSP(oa.ObjetoAcción)
                        If Not String.IsNullOrEmpty(sImg) Then .DoDrag(sImg, .Imagen)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Propagates a text change: it marks the row, writes the variable, refreshes the description,
    ''' runs the M6CT actions and finally runs the grid function. The row is also left unmarked
    ''' while m6AcciónData is INSERT. lFunció is read from DataModificado before anything changes,
    ''' and the function runs last so it sees the updated variables and description.
    ''' </summary>
    Private Sub m6Text_Changed(sender As Object)
        Dim ot As m6Text = sender
        Dim sLDBD As String = ot.AParams(m6Text.eParámetros.LinkDBDesc)
        Dim sFunció As String = ot.AParams(m6Text.eParámetros.Función)
        Dim lGW As Boolean = False
        Dim lFunció As Boolean = False
        With ot
            Dim sW As String = _m6.Conexión.VariableGet("m6AcciónData")
            If sW <> "OK" And sW <> "CANCEL" And sW <> "INSERT" Then
                If Not .DataRW.Mostrant Then .DataRW.EstatData = eEstatData.Escriure
            End If
            ' The function runs only for edits: while the grid is showing a row, lFunció stays
            ' False.
            If Not IsNothing(.DataRW) And Not String.IsNullOrEmpty(sFunció) Then
                If Not .DataRW.Mostrant Then lFunció = .DataModificado
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                If .Log Then GravarLog(.LinkDB, .Texto, sW)
                _m6.Conexión.VariableSet(.LinkDB, .Texto)
                If .VarSet Then lGW = VariableSetGlobal(.LinkDB, .Texto)
                If Not IsNothing(.DataRW) Then
                    ' For code fields, the global write with True replaces any earlier lGW result.
                    If .Código Then lGW = VariableSetGlobal(.LinkDB, .Texto, True)
                End If
                ' An empty text or a collapsed control clears the description without calling the
                ' procedure; otherwise LinkDesc becomes the procedure's output.
                If Not String.IsNullOrEmpty(sLDBD) Then
                    If String.IsNullOrEmpty(.Texto) Or ot.Visibility = Visibility.Collapsed Then
                        .LinkDesc = ""
                    Else
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                        .LinkDesc = _m6.Conexión.ObtenerOutputSP(sLDBD)
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                    End If
                End If
                For Each oa As m6Acción In .AccionesChanged
                    Select Case oa.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(oa.ObjetoAcción)
                    End Select
                Next
                If lFunció Then .DataRW.Funció(sFunció, .LinkDB, True)
            End If
        End With
        If lGW Then Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' An M6LNK action writes the text into the global variable and opens the LinkForm at once. An
    ''' M6RV action replaces the text with a procedure's output.
    ''' </summary>
    Private Sub m6Text_Click(sender As Object)
        Dim ot As m6Text = sender
        If IsNothing(cnDefTPV) Then ot.Focus() Else cnDefTPV.Focus()
        With ot
            For Each oa As m6Acción In .AccionesClick
                Select Case oa.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, .Texto, True)
                        _CnLink = ot
                        _CnLinkS = ot.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False)
                        _CT = False
                    Case "M6RV"
                        .Texto = _m6.Conexión.ObtenerOutputSP(oa.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Records this text as the current input, which ActivarFrm and m6Text_KeyDown use to restore
    ''' focus.
    ''' </summary>
    Private Sub m6Text_GotFocus(sender As Object)
        Dim ot As m6Text = sender
        TextEnCurs = ot
    End Sub
    ''' <summary>
    ''' For every key except F1, focus returns to the current text before KeyData handles the key.
    ''' </summary>
    Private Sub m6Text_KeyDown(sender As UserControl, key As Key)
        If key <> Key.F1 Then TextEnCurs.Focus()
        KeyData(sender, key)
    End Sub
    ''' <summary>
    ''' Showing the text's help is handed to Mdi. The ShowText command in ActualitzarControls also
    ''' reaches this handler.
    ''' </summary>
    Private Sub m6Text_ShowText(sender As Object)
        Mdi.Help(CType(sender, m6Text))
    End Sub
    ''' <summary>
    ''' Interprets an action string. Whole-string cases are checked first: Cerrar closes the form,
    ''' an empty string does nothing, and M6LEC or M6LNK reread the table and return to the same
    ''' row. Any other string is a list of "·"-separated fields. It runs only when the horizontal
    ''' toolbar reports a button enabled for the full string, and its trimmed first field picks the
    ''' case.
    ''' </summary>
    Friend Overrides Sub Acció(s As String)
        Select Case s
            Case "Cerrar"
                Mdi.TancarForm()
            Case ""
            Case "M6LEC", "M6LNK"   '## Força la lectura.
                ' The current key is captured before Mostrar replaces the table, and is then used
                ' to find the same row again.
                Dim s0 As String = IgualarCodi()
                Mostrar(_m6.Conexión.ObjetoDB("M6LEC"))
                _frm.m6DataRW.PosicionarDataRW(s0)
            Case Else
                If Mdi.tbh.IsButtonEnabled(s) Then
                    Select Case TreuVar(s, 1, "·").Trim
                        ' Switches to the application named in field 2, stores it globally, and
                        ' then redraws logos and colours.
                        Case "Aplicación"
                            Aplicación = TreuVar(s, 2, "·")
                            _m6.Conexión.M6Global.VariableSet("m6Aplicación", Aplicación)
                            Mdi.Logos()
                            Mdi.Colores()
                        Case "Execute"
                            ' For "Execute·tool.exe·data.txt", the shell starts tool.exe with
                            ' data.txt as its argument. A start failure is shown in a message box
                            ' instead of propagating.
                            Dim Info As New ProcessStartInfo()
                            Try
                                Info.FileName = TreuVar(s, 2, "·")
                                Info.UseShellExecute = True
                                Info.Arguments = TreuVar(s, 3, "·")
                                Info.WindowStyle = ProcessWindowStyle.Normal
                                Info.ErrorDialog = True
                                Process.Start(Info)
                            Catch ex As Exception
                                MsgBox(ex.Message, vbOKOnly)
                            End Try
                        Case "Cancel"
                            ' Cancel rereads the table through the M6LEC branch, which drops the
                            ' edits.
                            _m6.Conexión.VariableSet("m6Acción", "CANCEL")
                            Acció("M6LEC")
                        Case "OK"
                            _m6.Conexión.VariableSet("m6Acción", "OK")
                            ' Pending rows are saved first. AcciónEnlace then reads field 3 to
                            ' decide whether to close the form or open another one.
                            ActualitzarCanvis()
                            AcciónEnlace(s)
                        Case "M6EXE"
                            ' A procedure name starting with "(" is not executed here and goes
                            ' straight to AcciónEnlace. Any other name is executed, and
                            ' AcciónEnlace runs only when ActualizarBDD does not return -1.
                            Dim sProcedure As String = TreuVar(s, 2, "·")
                            If sProcedure.StartsWith("(") Then   '## Pot ser que el nom del procediment estigui en una variable.
                                AcciónEnlace(s)
                            Else
                                If _m6.Conexión.ActualizarBDD(sProcedure) <> -1 Then
                                    AcciónEnlace(s)
                                End If
                            End If
                        Case "M6CT"
                            '## Actualitza els controls amb les dades que retorna.
                            Dim sProcedure As String = TreuVar(s, 2, "·")
                            Dim sNRS As String = TreuVar(s, 3, "·")
                            ' When field 3 equals M6CLS, the procedure is executed without reading
                            ' any control commands from it.
                            If sNRS = "M6CLS" Then
                                _m6.Conexión.ActualizarBDD(sProcedure)
                            Else
                                ActualitzarControls(TreuVar(s, 2, "·"))
                            End If
                        Case "M6LNK"   '## Selecciona Form destí.
                            ' Field 2 has the shape form^rest. For "12^abc", the form number is
                            ' 12, its type comes from LeerTipoForm, and the form opens with the
                            ' initial action "M6LNK·abc"; "12^" opens it with no initial action.
                            ' Without "^" no form opens, although Mdi.TancarForm has already run
                            ' if Mdi.BtnMotor is set.
                            Dim s0 As String = TreuVar(s, 2, "·")
                            Dim i As Integer = s0.IndexOf("^")
                            Dim c As Char = " "
                            If Not IsNothing(Mdi.BtnMotor) Then Mdi.TancarForm()
                            If i <> -1 Then
                                Dim nFrm As Integer = s0.Substring(0, i)
                                c = _m6.LeerTipoForm(nFrm)
                                s0 = s0.Substring(i + 1)
                                i = s0.IndexOf("^")
                                ' When link variables are defined, the form, global and
                                ' global-link variables are copied into snapshots first.
                                ' _VariablesM6LNK is then applied while the target form opens, and
                                ' afterwards the snapshots are restored, so the link's values do
                                ' not remain in this form's context.
                                If _VariablesM6LNK.Count > 0 Then
                                    Dim oVarMF As New List(Of m6Variables)
                                    Dim oVarMd As New List(Of m6Variables)
                                    Dim oVarL As New List(Of m6Variables)
                                    ' The form variables come from Multiform when the form is
                                    ' hosted in one, and from this form otherwise.
                                    If IsNothing(Multiform) Then
                                        For Each ov As m6Variables In Variables
                                            oVarMF.Add(New m6Variables(ov.Variable, ov.Valor))
                                        Next
                                    Else
                                        For Each ov As m6Variables In Multiform.Variables
                                            oVarMF.Add(New m6Variables(ov.Variable, ov.Valor))
                                        Next
                                    End If
                                    For Each ov As m6Variables In _m6.Conexión.M6Global.Variables
                                        oVarMd.Add(New m6Variables(ov.Variable, ov.Valor))
                                    Next
                                    For Each ov As m6Variables In _m6.Conexión.M6Global.VariablesLink
                                        oVarL.Add(New m6Variables(ov.Variable, ov.Valor))
                                    Next
                                    VariablesReset(_VariablesM6LNK)
                                    Mdi.Opció(c, nFrm, , IIf(String.IsNullOrEmpty(s0), "", "M6LNK·" & s0))
                                    VariablesReset(oVarMF, oVarL)
                                    _m6.Conexión.M6Global.VariablesReset(oVarMd)
                                Else
                                    Mdi.Opció(c, nFrm, , IIf(String.IsNullOrEmpty(s0), "", "M6LNK·" & s0))
                                End If
                            End If
                    End Select
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Reads the follow-up code in field 3. Code 3 asks the procedure in field 5 for the code, and
    ''' any error counts as 0. Code 1 closes the form. Code 2 opens the form numbered in field 4
    ''' when that number is above 0, with _LeerDEnlace set so the grid is repositioned on return.
    ''' Other codes do nothing. For example, "OK·x·2·15" opens form 15.
    ''' </summary>
    Private Sub AcciónEnlace(s As String)
        Dim sAcción As String = TreuVar(s, 3, "·")
        If sAcción = "3" Then   '## Comprova les dades inserides i retorna l'acció a aplicar.
            Try
                sAcción = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5, "·"))
            Catch ex As Exception
                sAcción = "0"
            End Try
        End If
        Select Case sAcción
            Case "1"
                Acció("Cerrar")
            Case "2"
                Dim nFrm As Integer = TreuVar(s, 4, "·")
                _LeerDEnlace = True
                If nFrm > 0 Then
                    Dim c As Char = _m6.LeerTipoForm(nFrm)
                    ' The toolbar is recorded as the link origin, so on return ActivarFrm matches
                    ' none of its control types and copies nothing back.
                    _CnLink = Mdi.tbh
                    _CnLinkS = "m6ToolBar"
                    Mdi.Opció(c, nFrm)
                Else
                    _LeerDEnlace = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Runs when the form becomes active. It publishes the originating control's LinkDB as
    ''' m6ControlLink. When Mdi.M6LNK is set, it copies the value returned through the global
    ''' variables back into that control. Focus goes to the TPV default control when there is one,
    ''' and to the current text otherwise.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()
        VariableSetGlobal("m6ControlLink", "")
        Mdi.IsWindow(False)
        If Not IsNothing(Multiform) Then _frm.bt.Tipo = "Pin"
        ' In TPV mode, the grid's touch setting follows NoTáctil.
        If TPV <> "" Then _frm.m6DataRW.Grid.Táctil = Not NoTáctil
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(TextEnCurs) Then TextEnCurs.Focus()
        Else
            cnDefTPV.Focus()
        End If
        If TypeOf _CnLink Is m6Text Then
            With CType(_CnLink, m6Text)
                VariableSetGlobal("m6ControlLink", .LinkDB)
                ' Only editable, enabled texts take the returned value, which is then selected so
                ' typing replaces it.
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                    .SelectAll()
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Picture Then
            With CType(_CnLink, m6Picture)
                VariableSetGlobal("m6ControlLink", .LinkDB)
            End With
        ElseIf TypeOf _CnLink Is m6Check Then
            With CType(_CnLink, m6Check)
                VariableSetGlobal("m6ControlLink", .LinkDB)
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    .Check = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Link Then
            With CType(_CnLink, m6Link)
                VariableSetGlobal("m6ControlLink", .LinkDB)
                ' Links and buttons copy back the values listed in their SubLinks instead of a
                ' single value.
                If Mdi.M6LNK Then ActualitzarSubLinks(.SubLinks, .DataRW)
            End With
        ElseIf TypeOf _CnLink Is m6Button Then
            With CType(_CnLink, m6Button)
                VariableSetGlobal("m6ControlLink", .LinkDB)
                If Mdi.M6LNK Then ActualitzarSubLinks(.SubLinks, .DataRW)
            End With
        End If
        ' The flag and the origin are consumed here, so a later activation that did not come from
        ' a link copies nothing back.
        Mdi.M6LNK = False
        _CnLink = Nothing
        ' Skipped while the form is closing.
        If Not Tancant Then
            Mdi.bdToolBarV.IsEnabled = True   '## En els formularis sense ToolBar no vol passar per columns.
            If Not IsNothing(cnDefTPV) Then
                _CnFocus = cnDefTPV
                _CnFocus.Focus()
            End If
            If _LeerDEnlace Then
                _LeerDEnlace = False
                _frm.m6DataRW.PosicionarDataRW(Codi)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The toolbar's counterpart of the grid's OK path. After ComprovarCamps passes, each row whose
    ''' state is not 2 has its values copied by EstablirVars and is then passed to Acció as M6INS,
    ''' M6DEL or M6UPD. The table is not reloaded here.
    ''' </summary>
    Private Sub ActualitzarCanvis()
        Dim ot As DataTable = _frm.m6DataRW.Table
        Dim sCheck As String = _frm.m6DataRW.ComprovarCamps()
        Mdi.tbMissage.Text = sCheck
        If String.IsNullOrEmpty(sCheck) Then
            _m6.Conexión.VariableSet("m6AcciónData", "OK")
            For Each oDR As DataRow In ot.Rows
                Dim nEstat As Integer = 2
                If Not IsDBNull(oDR("m6DataRWEstado")) Then nEstat = oDR("m6DataRWEstado")
                If nEstat <> 2 Then
                    EstablirVars(oDR, nEstat)
                    Select Case nEstat
                        Case eEstatData.Afegir
                            Acció("M6INS")
                        Case eEstatData.Borrar
                            Acció("M6DEL")
                        Case eEstatData.Escriure
                            Acció("M6UPD")
                    End Select
                End If
            Next
        Else
            Beep()
        End If
    End Sub
    ''' <summary>
    ''' Runs a procedure and treats every non-null cell of its result as a command of the form
    ''' control.column=data. For "Nom.Texto=Ana", the control is Nom, the column Texto and the data
    ''' Ana; a cell without "=" has empty data. Names starting with m6 can be form-level commands,
    ''' and other names are looked up among the grid's controls. Calls can nest through actions, and
    ''' nContador counts the depth so that focus is settled only when the outermost call ends.
    ''' </summary>
    Private Sub ActualitzarControls(sProcedure As String)
        ' Fallback focus target, used when the outermost call ends with no other focus target set.
        Static oCnDefecte As IInputElement = Nothing
        Static nContador As Integer = 0
        Dim nCodi As Integer = 0
        _CnFocus = Nothing
        If nContador = 0 Then _CnFocusCT = Nothing
        ' _CT stays True while any call is running, and the Finally block recomputes it from the
        ' depth.
        _CT = True
        nContador += 1
        Try
        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
        Dim ot As DataTable = _m6.Conexión.DeSPaTable(sProcedure)
        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
        For Each oDR As DataRow In ot.Rows
            For Each oDC As DataColumn In ot.Columns
                If Not IsDBNull(oDR.Item(oDC)) Then
                    Dim sW As String = oDR.Item(oDC)
                    Dim sCtl As String = TreuVar(sW, 1, ".")
                    Dim nI As Integer = sW.IndexOf("=")
                    Dim lFocus As Boolean = False
                    Dim sCol As String
                    Dim sData As String
                    If nI = -1 Then
                        sCol = TreuVar(sW, 2, ".")
                        sData = ""
                    Else
                        ' For "A.B=x=y", the column is B and the data is everything after the
                        ' first "=", here x=y.
                        sCol = TreuVar(TreuVar(sW, 2, "."), 1, "=")
                        sData = sW.Remove(0, nI + 1)
                    End If
                    If sCtl.StartsWith("m6") Then
                        Dim sLink As String = ""
                        If sCtl.StartsWith("m6ToolBar(") Then
                            ' Parentheses inside the button name survive. "m6ToolBar(A(1))" gives
                            ' the link A(1), because "))" is held as a placeholder while single
                            ' ")" characters are removed.
                            sLink = sCtl.Replace("m6ToolBar(", "").Replace("))", "^").Replace(")", "").Replace("^", ")")
                            sCtl = "m6ToolBar"
                        End If
                        If sCtl.StartsWith("m6Beep(") Then
                            sCol = sCtl.Replace("m6Beep(", "").Replace(")", "")
                            sCtl = "m6Beep"
                        End If
                        ' m6Opción, m6LNK and m6CanClose take their data from the control part
                        ' itself, while m6ACC and m6Nota take it from the whole cell. In both
                        ' cases the text is split at "=" and only the second piece is kept.
                        If sCtl.StartsWith("m6Opción=") Then
                            sData = sCtl.Split("=")(1)
                            sCtl = "m6Opción"
                        End If
                        If sCtl.StartsWith("m6LNK=") Then
                            sData = sCtl.Split("=")(1)
                            sCtl = "m6LNK"
                        End If
                        If sCtl.StartsWith("m6CanClose=") Then
                            sData = sCtl.Split("=")(1)
                            sCtl = "m6CanClose"
                        End If
                        If sCtl.StartsWith("m6ACC=") Then
                            sData = sW.Split("=")(1)
                            sCtl = "m6ACC"
                            ' nCodi counts the m6ACC commands seen in this call.
                            nCodi += 1
                        End If
                        If sCtl.StartsWith("m6Nota=") Then
                            sData = sW.Split("=")(1)
                            sCtl = "m6Nota"
                        End If
                        Select Case sCtl
                            Case "m6ToolBar"
                                Select Case sCol
                                    Case "Enabled"
                                        ' Buttons change on both toolbars only when HiHaAcció
                                        ' knows the link. lFocus is set either way, so an unknown
                                        ' button is not reported as an unhandled command.
                                        If HiHaAcció(sLink) Then
                                            Mdi.tbh.ButtonEnabled(sLink, CBool(sData))
                                            Mdi.tbv.ButtonEnabled(sLink, CBool(sData))
                                        End If
                                        lFocus = True
                                    Case "Visible"
                                        If HiHaAcció(sLink) Then
                                            Mdi.tbh.ButtonVisible(sLink, CBool(sData))
                                            Mdi.tbv.ButtonVisible(sLink, CBool(sData))
                                        End If
                                        lFocus = True
                                End Select
                            Case "m6Box"
                                Select Case sCol
                                    Case "ShowInfo"
                                        _m6Box = MsgBoxResult.Yes
                                        If Not String.IsNullOrEmpty(sData) Then
                                            MsgBox(sData, vbInformation)
                                        End If
                                        lFocus = True
                                    ' ShowQueryNo differs only in making No the default button.
                                    ' Both store the answer as m6Box, 1 or 0, for procedures to
                                    ' read.
                                    Case "ShowQuery", "ShowQueryYes"
                                        If Not String.IsNullOrEmpty(sData) Then
                                            _m6Box = MsgBox(sData, vbYesNo + vbQuestion)
                                            _m6.Conexión.VariableSet("m6Box", IIf(_m6Box = MsgBoxResult.Yes, 1, 0))
                                        End If
                                        lFocus = True
                                    Case "ShowQueryNo"
                                        If Not String.IsNullOrEmpty(sData) Then
                                            _m6Box = MsgBox(sData, vbYesNo + vbQuestion + vbDefaultButton2)
                                            _m6.Conexión.VariableSet("m6Box", IIf(_m6Box = MsgBoxResult.Yes, 1, 0))
                                        End If
                                        lFocus = True
                                End Select
                            Case "m6Beep"
                                Beep()
                                If Not String.IsNullOrEmpty(sCol) Then
                                    MsgBox(sCol, vbExclamation)
                                End If
                                lFocus = True
                            Case "m6Opción"
                                ' Non-numeric data is ignored, but the command still counts as
                                ' handled.
                                If IsNumeric(sData) Then
                                    _m6Opción = sData
                                    OpcióSet(Me, sData)
                                End If
                                lFocus = True
                            Case "m6LNK"
                                Select Case sData.ToUpper
                                    ' The accepted true words are compared after ToUpper, so "si"
                                    ' and "Checked" also count. Anything else, including empty
                                    ' data, sets False.
                                    Case "1", "S", "TRUE", "SI", "CHECK", "V", "CHECKED", "X", "VERDADERO"
                                        Mdi.M6LNK = True
                                    Case Else
                                        Mdi.M6LNK = False
                                End Select
                                lFocus = True
                            Case "m6CanClose"
                                Select Case sData.ToUpper
                                    Case "1", "S", "TRUE", "SI", "CHECK", "V", "CHECKED", "X", "VERDADERO"
                                        CanClose = True
                                    Case Else
                                        CanClose = False
                                End Select
                                lFocus = True
                            Case "m6ACC"
                                ' From the second m6ACC in the same call onwards, each command
                                ' waits one second before running, so three commands start at
                                ' about 0, 1 and 2 seconds plus their own run times.
                                If nCodi > 1 Then System.Threading.Thread.Sleep(1000)
                                Acció(sData)
                                lFocus = True
                            Case "m6Nota"
                                Mdi.Nota(TreuVar(sData, 1, "·"), TreuVar(sData, 2, "·"))
                                lFocus = True
                            Case "m6Multiform"
                                If sCol = "Actualizar" Then
                                    If Not IsNothing(Multiform) Then Multiform.Actualizar()
                                    lFocus = True
                                End If
                        End Select
                    End If
                    ' Cells not handled as form-level commands are matched to a grid control by
                    ' name.
                    If Not lFocus Then
                        If _frm.m6DataRW._m6cns.Exists(Function(f) f.Name = sCtl) Then
                            Dim oc As UserControl = _frm.m6DataRW._m6cns.First(Function(f) f.Name = sCtl)
                            If TypeOf oc Is m6Text Then
                                With CType(oc, m6Text)
                                    Select Case sCol
                                        Case "Focus"
                                            ' A focus request is recorded only for tab stops, and
                                            ' it also makes the control the DataRW's first
                                            ' control.
                                            If .IsTabStop Then
                                                _CnFocusCT = oc
                                                .DataRW.Primer = oc
                                            End If
                                            lFocus = True
                                        Case "Enabled"
                                            .M6Enabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            ' The data is converted to Boolean. False collapses
                                            ' the control, so it gives up its space in the layout.
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                        Case "Máscara"
                                            .Máscara = sData
                                            lFocus = True
                                        Case "Texto"
                                            .Texto = sData
                                            lFocus = True
                                        Case "ShowText"
                                            m6Text_ShowText(oc)
                                            lFocus = True
                                        Case "SHA1"
                                            ' Hashes the text into _SHA1, which a later GetSHA1
                                            ' command can write into another text.
                                            _SHA1 = SHA1(.Texto)
                                            lFocus = True
                                        Case "GetSHA1"
                                            .Texto = _SHA1
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Gauge Then
                                With CType(oc, m6Gauge)
                                    Select Case sCol
                                        Case "Value"
                                            .Value = sData
                                            lFocus = True
                                        Case "VVerde"
                                            .VVerde = sData
                                            lFocus = True
                                        Case "VRojo"
                                            .VRojo = sData
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Check Then
                                With CType(oc, m6Check)
                                    Select Case sCol
                                        Case "Focus"
                                            If .Focusable Then
                                                _CnFocusCT = oc
                                                .DataRW.Primer = oc
                                            End If
                                            lFocus = True
                                        Case "Enabled"
                                            .M6Enabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                        Case "Check"
                                            .Check = sData
                                            lFocus = True
                                        Case "GetFirma"
                                            .Check = _Firma
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Doc Then
                                With CType(oc, m6Doc)
                                    Select Case sCol
                                        Case "CreateFile"
                                            ' CreateFile data has the form variable·document·path,
                                            ' and appending "··" guarantees at least three pieces.
                                            ' For "5·a.pdf·out.pdf", the variable gets 5, the
                                            ' document name becomes a.pdf, and the fetched content
                                            ' is saved to out.pdf.
                                            sData &= "··"
                                            .Documento = sData.Split("·")(1)
                                            _m6.Conexión.VariableSet(.LinkDB, sData.Split("·")(0))
                                            If Not String.IsNullOrEmpty(.Documento) Then
                                                Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(.aParams(m6Doc.eParámetros.LinkDBSel))
                                                .Imagen = If(IsNothing(b), Nothing, New MemoryStream(b))
                                            End If
                                            If Not IsNothing(.Imagen) Then .Save(sData.Split("·")(2))
                                            lFocus = True
                                        Case "Update"
                                            _m6.Conexión.ActualizarBDD(.aParams(m6Doc.eParámetros.LinkDBUpd))
                                            lFocus = True
                                        Case "SaveFile"
                                            .SaveFile(sData)
                                            lFocus = True
                                        Case "SaveEMail"
                                            ' The file content comes from MensajeM6LeerOutlook on
                                            ' the global connection.
                                            .SaveFile(MensajeM6LeerOutlook(_m6.Conexión.M6Global))
                                            lFocus = True
                                        Case "Abrir"
                                            If IsNothing(.Imagen) And Not String.IsNullOrEmpty(.Documento) Then
                                                Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(.aParams(m6Doc.eParámetros.LinkDBSel))
                                                .Imagen = If(IsNothing(b), Nothing, New MemoryStream(b))
                                            End If
                                            If Not IsNothing(.Imagen) Then .Abrir()
                                            lFocus = True
                                        Case "SHA1"
                                            ' Any failure here, including the procedure returning
                                            ' no bytes, is caught and leaves _SHA1 empty.
                                            Try
                                                If IsNothing(.Imagen) And Not String.IsNullOrEmpty(.Documento) Then
                                                    Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(.aParams(m6Doc.eParámetros.LinkDBSel))
                                                    .Imagen = New MemoryStream(b)
                                                End If
                                                _SHA1 = SHA1(.Imagen)
                                            Catch ex As Exception
                                                _SHA1 = ""
                                            End Try
                                            lFocus = True
                                        Case "Firma"
                                            ' Firma checks the document content against the data.
                                            ' Any error gives False, which GetFirma can later copy
                                            ' into a check.
                                            Try
                                                If IsNothing(.Imagen) And Not String.IsNullOrEmpty(.Documento) Then
                                                    Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(.aParams(m6Doc.eParámetros.LinkDBSel))
                                                    .Imagen = New MemoryStream(b)
                                                End If
                                                _Firma = Firma(.Imagen, sData)
                                            Catch ex As Exception
                                                _Firma = False
                                            End Try
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Link Then
                                With CType(oc, m6Link)
                                    Select Case sCol
                                        Case "Enabled"
                                            .M6Enabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                        Case "Click"
                                            .GenerarClick()
                                            lFocus = True
                                        Case "Estado"
                                            .Estado(sData)
                                            lFocus = True
                                        Case "Texto"
                                            .Descripción = sData
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Button Then
                                With CType(oc, m6Button)
                                    Select Case sCol
                                        Case "Enabled"
                                            .M6Enabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                        Case "Click"
                                            .GenerarClick()
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6Picture Then
                                With CType(oc, m6Picture)
                                    Select Case sCol
                                        Case "Enabled"
                                            .IsEnabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                    End Select
                                End With
                            ElseIf TypeOf oc Is m6MensajeM6 Then
                                With CType(oc, m6MensajeM6)
                                    Select Case sCol
                                        Case "ReadRequested"
                                            .ReadRequested = sData
                                            lFocus = True
                                        Case "Enabled"
                                            .IsEnabled = sData
                                            lFocus = True
                                        Case "Visible"
                                            .Visibility = IIf(sData, Visibility.Visible, Visibility.Collapsed)
                                            lFocus = True
                                        Case "User"
                                            .User = sData
                                            lFocus = True
                                        Case "Message"
                                            .Message = sData
                                            lFocus = True
                                        Case "Body"
                                            .Body = sData
                                            lFocus = True
                                        Case "Firma"
                                            .Firma = sData
                                            lFocus = True
                                        Case "Start"
                                            ' Start, Duration and Aviso ignore data that is not a
                                            ' date or a number, but the command still counts as
                                            ' handled.
                                            If IsDate(sData) Then .Start = sData
                                            lFocus = True
                                        Case "Duration"
                                            If IsNumeric(sData) Then .Duration = sData
                                            lFocus = True
                                        Case "Aviso"
                                            If IsNumeric(sData) Then .Alarm = sData
                                            lFocus = True
                                        Case "UserSMTP"
                                            .UserSMTP = sData
                                            lFocus = True
                                        Case "PasswordSMTP"
                                            .PasswordSMTP = sData
                                            lFocus = True
                                        Case "Port"
                                            .Port = sData
                                            lFocus = True
                                        Case "Send"
                                            ' Send and AddTask use the values set by earlier
                                            ' commands, in this run or in previous ones, so those
                                            ' fields have to be set before these commands arrive.
                                            MensajeM6Enviar(_m6.Conexión.M6Global, .User, .Message, .Outlook, .Body, .Attachment, .ReadRequested, .SMTP, .From, .Server, .CCO, .UserSMTP, .PasswordSMTP, .Port, .Firma, .HTMLBody, .SMTP_Secure)
                                            lFocus = True
                                        Case "AddTask"
                                            TareaM6Crear(_m6.Conexión.M6Global, .User, .Message, .Outlook, .Body, .Start, .Duration, .Alarm)
                                            lFocus = True
                                        Case "From"
                                            .From = sData
                                            lFocus = True
                                        Case "Server"
                                            .Server = sData
                                            lFocus = True
                                        Case "CCO"
                                            .CCO = sData
                                            lFocus = True
                                        Case "Attachment"
                                            ' Attachments accumulate: each command appends a path
                                            ' after a ";", so sending a and then b gives "a;b".
                                            If String.IsNullOrEmpty(.Attachment) Then
                                                .Attachment = sData
                                            Else
                                                .Attachment &= ";" & sData
                                            End If
                                            lFocus = True
                                        Case "HTMLBody"
                                            .HTMLBody = sData
                                            lFocus = True
                                        Case "SMTP_Secure"
                                            .SMTP_Secure = sData
                                            lFocus = True
                                    End Select
                                End With
                            End If
                        End If
                    End If
                    ' Any non-empty cell that no case handled is shown in a question box titled
                    ' with the procedure name.
                    If Not lFocus And Not String.IsNullOrEmpty(sW) Then MsgBox(sW, MsgBoxStyle.Question, sProcedure)
                End If
            Next
        Next
        ' When the form is not the active MDI child, it is activated first, but only if a focus
        ' target was requested.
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
        ' The Finally block runs even when a command throws, so the depth and _CT stay consistent.
        ' The depth is also kept from going below 0.
        nContador -= 1
        _CT = nContador > 0
        If nContador < 0 Then nContador = 0
        If nContador = 0 Then
            If IsNothing(_CnFocus) Then _CnFocus = oCnDefecte
            ' Focus is posted through the dispatcher at Normal priority, so it is applied after
            ' the current event handling has finished.
            If Not IsNothing(frm) And Me Is Mdi.ActiveMdiChild Then frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
            _CnFocusCT = Nothing
            oCnDefecte = Nothing
        End If
        End Try
    End Sub
    ''' <summary>
    ''' sLinks is a "·"-separated list of variable names. The first pass copies each global value
    ''' into the local variable of the same name. The second pass looks for grid controls with those
    ''' names and, for each editable, enabled text or check, focuses it and loads it from the local
    ''' variable of its LinkDB. Blank names are skipped, so the "·" appended at the start adds
    ''' nothing.
    ''' </summary>
    Private Sub ActualitzarSubLinks(sLinks As String, m6DataRW As m6DataRW)
        sLinks &= "·"
        Dim aSL As String() = sLinks.Split("·")
        For i As Integer = 0 To aSL.Length - 1
            Dim sL As String = aSL(i)
            If Not String.IsNullOrEmpty(sL.Trim) Then _
                _m6.Conexión.VariableSet(sL, _m6.Conexión.M6Global.VariableGet(sL, True))
        Next
        For Each sL As String In sLinks.Split("·")
            If Not String.IsNullOrEmpty(sL.Trim) Then
                If _frm.m6DataRW._m6cns.Exists(Function(f) f.Name = sL) Then
                    Dim oc As UserControl = _frm.m6DataRW._m6cns.First(Function(f) f.Name = sL)
                    If TypeOf oc Is m6Text Then
                        With CType(oc, m6Text)
                            If .Editable And .M6Enabled Then
                                .Focus()
                                .Texto = _m6.Conexión.VariableGet(.LinkDB)
                            End If
                        End With
                    ElseIf TypeOf oc Is m6Check Then
                        With CType(oc, m6Check)
                            If .Editable And .M6Enabled Then
                                .Focus()
                                .Check = _m6.Conexión.VariableGet(.LinkDB)
                            End If
                        End With
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The form may close only when ComprovarDataR finds no pending rows. Otherwise the form is
    ''' brought forward and the NotClose message is shown.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean
        _Tancant = ComprovarDataR()

        If Not _Tancant Then
            Beep()
            Activar()
            MsgBox(_m6.Conexión.M6Global.LeerMensaje("NotClose"), MsgBoxStyle.Information, _m6.Conexión.M6Global.LeerMensaje("END"))
        End If
        CanCloseFrm = _Tancant
    End Function
    ''' <summary>
    ''' Uses the same check as CanCloseFrm. When the check passes, it runs the closing procedure
    ''' _AccióCLS and clears m6BoxResult both on Mdi and globally. It then detaches the ten grid
    ''' handlers that Load attached, clears the grid and drops the form references. Any handler
    ''' added in Load needs a matching RemoveHandler here.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        _Tancant = ComprovarDataR()
        If _Tancant Then
            If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)
            Mdi.m6BoxResult = ""
            VariableSetGlobal("m6BoxResult", "")
            With _frm.m6DataRW
                RemoveHandler .m6DataRW_Activated, AddressOf m6DataRW_Activated
                RemoveHandler .m6DataRW_ButtonClick, AddressOf m6DataRW_ButtonClick
                RemoveHandler .m6DataRW_CódigoChanged, AddressOf m6DataRW_CódigoChanged
                RemoveHandler .m6DataRW_DoubleClick, AddressOf m6DataRW_DobleClick
                RemoveHandler .m6DataRW_Estatdata, AddressOf m6DataRW_EstatData
                RemoveHandler .m6DataRW_Focused, AddressOf m6DataRW_Focused
                RemoveHandler .m6DataRW_FunciónEnd, AddressOf m6DataRW_FunciónEnd
                RemoveHandler .m6DataRW_KeyDown, AddressOf m6DataRW_KeyDown
                RemoveHandler .m6DataRW_Scroll, AddressOf m6DataRW_Scroll
                RemoveHandler .m6DataRW_Scrolled, AddressOf m6DataRW_Scrolled
            End With
            _frm.m6DataRW.Grid.Netejar()
            GC.SuppressFinalize(_frm.m6DataRW)
            GC.Collect()
            frm = Nothing
            _frm = Nothing
        Else
            Beep()
            Activar()
            MsgBox(_m6.Conexión.M6Global.LeerMensaje("NotClose"), MsgBoxStyle.Information, _m6.Conexión.M6Global.LeerMensaje("END"))
        End If
        Close = _Tancant
    End Function
    ''' <summary>
    ''' Returns False when the table holds any row whose m6DataRWEstado is 4, 16 or 8. A form
    ''' without a table can always close.
    ''' </summary>
    Private Function ComprovarDataR() As Boolean
        Dim lResultat As Boolean = True
        If Not IsNothing(_frm.m6DataRW.Table) Then If _frm.m6DataRW.Table.Select("m6DataRWEstado IN (4,16,8)").Length > 0 Then lResultat = False
        ComprovarDataR = lResultat
    End Function
    Friend Overrides Sub DesactivarFrm()
        ' Applies only inside a multiform. _frm is checked because Close sets it to Nothing.
        If Not IsNothing(Multiform) And Not IsNothing(_frm) Then _frm.bt.Tipo = "PinOff"
    End Sub
    ''' <summary>
    ''' Copies a row's values into the connection variables named by each control definition's
    ''' LinkDB, where the insert, delete or update procedures read them. For a deletion the Original
    ''' version is read, because a deleted DataRow has no Current version. An error for one control,
    ''' such as a LinkDB with no matching column, is swallowed and the loop goes on.
    ''' </summary>
    Private Sub EstablirVars(dr As DataRow, nState As Integer)
        For Each oc As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
            Dim sConnex As String = oc.LinkDB
            Try
                Dim sTipo As String = oc.Tipo
                Select Case sTipo
                    Case "m6Picture"
                        ' An Int32 picture column holds a colour value and is passed as a number,
                        ' with DBNull as 0. Any other column holds bytes, passed as "(Image)" plus
                        ' a stream, or Nothing for DBNull.
                        If dr.Table.Columns(sConnex).DataType.Equals(System.Type.GetType("System.Int32")) Then
                            Dim n As Integer
                            If nState = eEstatData.Borrar Then
                                If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then n = 0 Else n = dr(sConnex, DataRowVersion.Original)
                            Else
                                If IsDBNull(dr(sConnex)) Then n = 0 Else n = dr(sConnex)
                            End If
                            _m6.Conexión.VariableSet(sConnex, n)
                        Else
                            Dim mst As System.IO.MemoryStream
                            If nState = eEstatData.Borrar Then
                                If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then
                                    mst = Nothing
                                Else
                                    Dim b As Byte() = dr(sConnex, DataRowVersion.Original)
                                    mst = New System.IO.MemoryStream(b)
                                End If
                            Else
                                If IsDBNull(dr(sConnex)) Then
                                    mst = Nothing
                                Else
                                    Dim b As Byte() = dr(sConnex)
                                    mst = New System.IO.MemoryStream(b)
                                End If
                            End If
                            _m6.Conexión.VariableSet(sConnex, "(Image)")
                            _m6.Conexión.ImageSet(sConnex, mst)
                        End If
                    Case "m6Doc"
                        Dim mst As System.IO.MemoryStream = Nothing
                        Select Case nState
                            Case eEstatData.Borrar
                                mst = Nothing
                            Case eEstatData.Afegir
                                If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then
                                    mst = Nothing
                                Else
                                    Dim b As Byte() = dr(sConnex, DataRowVersion.Original)
                                    mst = New System.IO.MemoryStream(b)
                                End If
                            Case eEstatData.Escriure
                                If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then
                                    If IsDBNull(dr(sConnex & "$", DataRowVersion.Original)) Then
                                        mst = Nothing
                                    Else
                                        ' When the stored bytes are null but a document name
                                        ' exists, the content is fetched through the select
                                        ' procedure of the document control named after the field.
                                        ' The name is built as in LlegirControls, with "$" turned
                                        ' into "ç" and spaces removed.
                                        Dim doc As m6Doc = CType(_frm.m6DataRW._m6cns.First(Function(f) f.Name = sConnex.Replace("$", "ç").Replace(" ", "")), m6Doc)
                                        Dim b As Byte() = _m6.Conexión.ObtenerOutputImageSP(doc.aParams(m6Doc.eParámetros.LinkDBSel))
                                        mst = If(IsNothing(b), Nothing, New System.IO.MemoryStream(b))
                                    End If
                                Else
                                    If IsDBNull(dr(sConnex & "$", DataRowVersion.Original)) Then
                                        mst = Nothing
                                    Else
                                        Dim b As Byte() = dr(sConnex, DataRowVersion.Original)
                                        mst = New System.IO.MemoryStream(b)
                                    End If
                                End If
                        End Select
                        _m6.Conexión.VariableSet(sConnex, "(Image)")
                        _m6.Conexión.ImageSet(sConnex, mst)
                    Case "m6Check"
                        ' Any non-zero byte becomes "1", so 0 gives "0" and 2 gives "1".
                        Dim ni As Byte
                        If nState = eEstatData.Borrar Then
                            If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then ni = 0 Else ni = dr(sConnex, DataRowVersion.Original)
                        Else
                            If IsDBNull(dr(sConnex)) Then ni = 0 Else ni = dr(sConnex)
                        End If
                        _m6.Conexión.VariableSet(sConnex, IIf(ni = 0, "0", "1"))
                    Case Else
                        Dim sW As String
                        If nState = eEstatData.Borrar Then
                            If IsDBNull(dr(sConnex, DataRowVersion.Original)) Then sW = "" Else sW = dr(sConnex, DataRowVersion.Original)
                        Else
                            ' All other types are passed as text, with DBNull as an empty string.
                            If IsDBNull(dr(sConnex)) Then sW = "" Else sW = dr(sConnex)
                        End If
                        _m6.Conexión.VariableSet(sConnex, sW)
                End Select
            Catch ex As Exception
            End Try
        Next
    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' Applies the focus chosen by ActualitzarControls. A TPV default control always takes
    ''' precedence. Otherwise grids and DataRW controls get MakeFocus, and any other element gets a
    ''' plain Focus.
    ''' </summary>
    Private Sub FocusCN()
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(_CnFocus) Then
                If TypeOf _CnFocus Is m6Grid Then
                    CType(_CnFocus, m6Grid).MakeFocus()
                ElseIf TypeOf _CnFocus Is m6DataRW Then
                    CType(_CnFocus, m6DataRW).MakeFocus()
                Else
                    _CnFocus.Focus()
                End If
            End If
        Else
            If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Parameterless delegate used to post FocusCN to the dispatcher.
    ''' </summary>
    Public Delegate Sub FocusDelegate()
    ''' <summary>
    ''' Builds the current key from the code texts, ordered by TabIndex from 0 to _UltimOrdre. Each
    ''' code value is read from the global variables, first with Handle.ToString as the second
    ''' argument and then without it. The value is copied to the local variable and joined to the
    ''' key with "·", and an empty value becomes "*". For two code fields holding 7 and nothing, the
    ''' key is "7·*". With no code fields, the result falls back to Mdi.Codi.
    ''' </summary>
    Private Function IgualarCodi() As String
        Dim sResultat As String = ""
        For i As Integer = 0 To _UltimOrdre
            For Each oc As Control In _frm.m6DataRW.Grid.Columns
                If oc.TabIndex = i AndAlso TypeOf oc Is m6Text Then
                    With CType(oc, m6Text)
                        If .Código And Not String.IsNullOrEmpty(.LinkDB) Then
                            Dim sCodi As String = _m6.Conexión.M6Global.VariableGet(.LinkDB, Handle.ToString)
                            If String.IsNullOrEmpty(sCodi) Then sCodi = _m6.Conexión.M6Global.VariableGet(.LinkDB)
                            _m6.Conexión.VariableSet(.LinkDB, sCodi)
                            If Not String.IsNullOrEmpty(sResultat) Then sResultat &= "·"
                            If String.IsNullOrEmpty(sCodi) Then
                                sResultat &= "*"
                            Else
                                sResultat &= sCodi
                            End If
                        End If
                    End With
                End If
            Next
        Next
        Do While sResultat.Contains("··")
            sResultat = sResultat.Replace("··", "·")
        Loop
        IgualarCodi = IIf(String.IsNullOrEmpty(sResultat), Mdi.Codi, sResultat)
    End Function
    ''' <summary>
    ''' Hands a "·"-separated key back to the code texts in control order, so the nth code text gets
    ''' piece n. For "12·A", the first code text gets 12 and the second gets A.
    ''' </summary>
    Private Sub IgualarCodi(sCodi As String)
        Dim nCodi As Integer = 0
        For i As Integer = 0 To _frm.m6DataRW._m6cns.Count - 1
            Dim oc As Control = _frm.m6DataRW._m6cns(i)
            If TypeOf oc Is m6Text Then
                With CType(oc, m6Text)
                    If .Código Then
                        nCodi += 1
                        _m6.Conexión.VariableSet(.LinkDB, TreuVar(sCodi, nCodi, "·"), True)
                    End If
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates one grid column per control definition, in definition order, and Generate builds the
    ''' grid from them at the end. Each column is named from its LinkDB, or from "_" plus the ID
    ''' when LinkDB is empty, with "$" turned into "ç" and spaces removed; LinkDB "Preu $" gives
    ''' "Preuç". Event names from the definitions are matched without regard to case and fill the
    ''' click, changed or validating action lists.
    ''' </summary>
    Private Sub LlegirControls()
        Dim sTipus, sCtrlTipus As String
        Dim nTamanyCol As Integer = -1
        Dim sDesc As String = ""
        For Each oc As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
            Dim sLabel As String = ""
            Dim sTAdd As String = ""
            ' Overwritten on each pass, so it ends up holding the last definition's Orden.
            _UltimOrdre = oc.Orden
            sDesc = IIf(String.IsNullOrEmpty(oc.LinkDB), "_" & oc.ID, oc.LinkDB)
            sDesc = sDesc.Replace("$", "ç").Replace(" ", "")
            sTipus = oc.Tipo
            If String.IsNullOrEmpty(oc.Parametros) Then
                sCtrlTipus = sTipus
            Else
                ' Params carries the type, followed by "·" and the parameters when there are any.
                sCtrlTipus = sTipus & "·" & oc.Parametros
            End If
            Select Case sTipus
                Case "m6Text"
                    Dim ot As New m6Text()
                    _frm.m6DataRW.Columns.Add(ot)
                    With ot
                        AddHandler .m6Text_Click, AddressOf m6Text_Click
                        AddHandler .m6Text_Changed, AddressOf m6Text_Changed
                        AddHandler .m6Text_GotFocus, AddressOf m6Text_GotFocus
                        AddHandler .m6Text_ShowText, AddressOf m6Text_ShowText
                        AddHandler .m6Text_KeyDown, AddressOf m6Text_KeyDown
                        If oc.Obligatorio Then sLabel = " *"
                        ' The code marker replaces the mandatory marker because it is assigned
                        ' second. SoloAlta adds a "# " prefix in front of the label.
                        If oc.Codigo Then sLabel = " #"
                        If oc.SoloAlta Then sTAdd = "# "
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        .InFormat = True   '## Sinó, en el desciptor del Grid no sortiria correctament per problemes amb el control sense DataContext definit (Texto en teixte fix).
                        .InMantenimiento = True
                        .Descripción = sTAdd & oc.Label & sLabel
                        .Params = sCtrlTipus
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .LinkDB = oc.LinkDB
                        .Tamaño = oc.Tamano
                        If String.IsNullOrEmpty(.AParams(m6Text.eParámetros.LinkDBDesc)) Then
                            ' Tag is Columna·NewLine. CInt(True) is -1 in Visual Basic, so column
                            ' 3 on a new line gives "3·-1".
                            .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        Else
                            If .AParams(m6Text.eParámetros.TamañoDesc) = "0" Or String.IsNullOrEmpty(.AParams(m6Text.eParámetros.TamañoDesc)) Then
                                .Tag = oc.Columna.ToString & "·" & (-1).ToString   '## m6Link amb descripció i amplada desc. 0.
                            Else
                                .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString   '## M6Stiping
                            End If
                        End If
                        .Código = oc.Codigo
                        .VarSet = oc.VarSet
                        .Defecto = oc.Defecto
                        .InFormat = False
                        ' TabIndex follows creation order, starting at 0, for every column type.
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = True
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                    .HabilitarClick()
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                        .LinkForm = oc.FormD
                    End With
                Case "m6Picture"
                    Dim oi As New m6Picture()
                    _frm.m6DataRW.Columns.Add(oi)
                    With oi
                        AddHandler .m6Picture_Changed, AddressOf m6Picture_Changed
                        AddHandler .m6Picture_Click, AddressOf m6Picture_Drag
                        If oc.SoloAlta Then sTAdd = "# "
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        .Descripción = sTAdd & oc.Label
                        .Params = sCtrlTipus
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .LinkDB = oc.LinkDB
                        .Tamaño = oc.Tamano
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        .VarSet = oc.VarSet
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = False   '## Si és True, tenint focus, no es llegeix el control
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                    End With
                Case "m6Doc"
                    Dim od As New m6Doc()
                    _frm.m6DataRW.Columns.Add(od)
                    With od
                        .m6 = _m6
                        AddHandler .m6Doc_Changed, AddressOf m6Doc_Changed
                        AddHandler .m6Doc_Open, AddressOf m6Doc_Open
                        AddHandler .m6Doc_Close, AddressOf m6Doc_Close
                        AddHandler .m6Doc_Click, AddressOf m6Doc_Click
                        If oc.SoloAlta Then sTAdd = "# "
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        .Descripción = sTAdd & oc.Label
                        .Params = sCtrlTipus
                        .LinkDB = oc.LinkDB
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = False   '## Si és True, tenint focus, no es llegeix el control
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                    End With
                    ' Recorded so that the OK save knows there are documents to update.
                    _Docs = True
                Case "m6Gauge"
                    Dim oi As New m6Gauge()
                    _frm.m6DataRW.Columns.Add(oi)
                    With oi
                        AddHandler .m6Gauge_Changed, AddressOf m6Gauge_Changed
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        .Descripción = oc.Label
                        .Params = sCtrlTipus
                        .Tamaño = oc.Tamano
                        .LinkDB = oc.LinkDB
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = False
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                    End With
                Case "m6Check"
                    Dim oc2 As New m6Check()
                    _frm.m6DataRW.Columns.Add(oc2)
                    With oc2
                        AddHandler .m6Check_Click, AddressOf m6Check_Click
                        AddHandler .m6Check_Changed, AddressOf m6Check_Changed
                        AddHandler .m6Check_GotFocus, AddressOf m6Check_GotFocus
                        AddHandler .m6Check_KeyDown, AddressOf m6Check_KeyDown
                        If oc.SoloAlta Then sTAdd = "# "
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        ' sLabel and sTAdd are reset on each pass, and only the text branch sets
                        ' sLabel, so sLabel is empty here.
                        .Descripción = sTAdd & oc.Label & sLabel
                        .Params = sCtrlTipus
                        .LinkDB = oc.LinkDB
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        .VarSet = oc.VarSet
                        .Defecto = oc.Defecto
                        .InFormat = False
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = True
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                        .LinkForm = oc.FormD
                    End With
                Case "m6MensajeM6"
                    Dim om As New m6MensajeM6()
                    _frm.m6DataRW.Columns.Add(om)
                    With om
                        .Name = sDesc
                        .Params = sCtrlTipus
                        .LinkDB = oc.LinkDB
                        ' The message control keeps its place in the layout but is never shown.
                        .Visibility = Visibility.Hidden
                        .IsEnabled = oc.Enabled
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = False
                        .IsTabStop = False
                    End With
                Case "m6Link"
                    Dim ol As New m6Link()
                    _frm.m6DataRW.Columns.Add(ol)
                    With ol
                        AddHandler .m6Link_Click, AddressOf m6Link_Click
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        ' Neither a prefix nor a suffix is set for links and buttons, so the
                        ' description is the label alone.
                        .Descripción = sTAdd & oc.Label & sLabel
                        .Params = sCtrlTipus
                        .LinkDB = oc.LinkDB
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        .SubLinks = oc.Defecto
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = False   '## Si és True, s'ha de fer tancar el formulari en dos passos.
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                                    .HabilitarClick()
                            End Select
                        Next
                        .LinkForm = oc.FormD
                        .HabilitarClick()
                    End With
                Case "m6Button"
                    Dim og As New m6Button()
                    _frm.m6DataRW.Columns.Add(og)
                    With og
                        AddHandler .m6Button_Click, AddressOf m6Button_Click
                        .Name = sDesc
                        .DataRW = _frm.m6DataRW
                        .Descripción = sTAdd & oc.Label & sLabel
                        .Params = sCtrlTipus
                        .LinkDB = oc.LinkDB
                        .Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = oc.Enabled
                        .Tag = oc.Columna.ToString & "·" & CInt(oc.NewLine).ToString
                        .SubLinks = oc.Defecto
                        If IsNothing(oc.Imagen) Then
                            .Imagen = Nothing
                        Else
                            Dim b As Byte() = oc.Imagen
                            .Imagen = New MemoryStream(b)
                        End If
                        nTamanyCol += 1
                        .TabIndex = nTamanyCol
                        .Focusable = True
                        .IsTabStop = False   '## Si és True, s'ha de fer tancar el formulari en dos passos.
                        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
                            Select Case oa.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
                            End Select
                        Next
                        .LinkForm = oc.FormD
                        .HabilitarClick()
                    End With
            End Select
        Next
        _frm.m6DataRW.Generate()
    End Sub
    ''' <summary>
    ''' The order matters. _m6 has to exist before the grid receives it, the handlers and columns
    ''' are set up before any data arrives, and IgualarCodi takes the key before Mostrar loads the
    ''' table so the grid can be positioned on that row.
    ''' </summary>
    Protected Overloads Overrides Sub Load()
        Dim sKey As String = ""
        _frm = frm
        _m6 = New Mantenimiento(Connexió)
        If Not IsNothing(Multiform) Then
            _frm.Multiform = Multiform
            _frm.panTitle.Visibility = Visibility.Visible
            _frm.lbl.Content = Connexió.DatosForm.Form.Titulo
        End If
        With _frm.m6DataRW
            ' Touch mode is off outside TPV; inside TPV it follows NoTáctil.
            If TPV = "" Then
                .Táctil = False
            Else
                .Táctil = Not NoTáctil
            End If
            .m6 = _m6
            AddHandler .m6DataRW_Activated, AddressOf m6DataRW_Activated
            AddHandler .m6DataRW_ButtonClick, AddressOf m6DataRW_ButtonClick
            AddHandler .m6DataRW_CódigoChanged, AddressOf m6DataRW_CódigoChanged
            AddHandler .m6DataRW_DoubleClick, AddressOf m6DataRW_DobleClick
            AddHandler .m6DataRW_Estatdata, AddressOf m6DataRW_EstatData
            AddHandler .m6DataRW_Focused, AddressOf m6DataRW_Focused
            AddHandler .m6DataRW_FunciónEnd, AddressOf m6DataRW_FunciónEnd
            AddHandler .m6DataRW_KeyDown, AddressOf m6DataRW_KeyDown
            AddHandler .m6DataRW_Scroll, AddressOf m6DataRW_Scroll
            AddHandler .m6DataRW_Scrolled, AddressOf m6DataRW_Scrolled
        End With
        LlegirControls()
        Activar()
        sKey = IgualarCodi()
        Mostrar(_m6.Conexión.ObjetoDB("M6LEC"))
        _frm.m6DataRW.PosicionarDataRW(sKey)
    End Sub
    ''' <summary>
    ''' Loads the table from the given procedure into the grid. Insert and delete are enabled only
    ''' when the form defines M6INS or M6DEL actions, while M6UPD changes nothing here. The grid
    ''' takes focus last.
    ''' </summary>
    Private Sub Mostrar(Optional sObjetoDB As String = "")
        Dim ot As DataTable = _m6.Conexión.DeSPaTable(sObjetoDB)
        _frm.m6DataRW.Table = ot
        For Each oa As Datos.Datos.Accion In _m6.Conexión.DatosForm.Acciones
            Select Case oa.Accion
                Case "M6INS"
                    _frm.m6DataRW.ValidInsert = True
                Case "M6DEL"
                    _frm.m6DataRW.ValidDelete = True
                Case "M6UPD"
            End Select
        Next
        ot.Dispose()
        _frm.panPanel.Visibility = Visibility.Visible   '## Perquè els botons quedin al final del tabulador.
        _frm.m6DataRW.Focus()
    End Sub
    Friend Overrides Sub Rule(lOn As Boolean)
    End Sub
End Class
