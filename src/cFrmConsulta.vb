' Runs a query/list form. Load builds grid columns from the form's control definitions, wires the
' grid's events, rebuilds the current code from variables, fills the grid from the "M6LEC"
' database object, positions it on that code and then loads the user's saved layouts. Grid events
' flow back through the handlers here: a code change publishes the row's values as variables, a
' double click opens a detail form or the default option, and layout events save, delete or mark
' profile options. Acció dispatches action strings whose fields are separated by "·". Close
' detaches the same handlers that Load attaches.
Imports System
Imports System.Diagnostics.Process
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Dralefen.Datos.Datos
Imports Dralefen.m6ListElement

Class cFrmConsulta
    Inherits cFrm
    ''' <summary>
    ''' Assigned in Load by casting frm; WithEvents is what lets ofrm_GotFocus receive the form's
    ''' GotFocus.
    ''' </summary>
    Private WithEvents _frm As frmConsulta
    Private _m6 As Consulta
    Private ReadOnly _CódigoLCK As String = ""
    ''' <summary>
    ''' Expression that joins the code columns' LinkDB names with "+'·'+", built in LlegirControls
    ''' and used for the Last10/Top10 filters. For example, code columns "Serie" and "Num" give
    ''' "Serie+'·'+Num".
    ''' </summary>
    Private _CódigoLastTop As String = ""
    ''' <summary>
    ''' Set when AcciónEnlace opens another form, so that ActivarFrm rereads and repositions the
    ''' list when this form is active again.
    ''' </summary>
    Private _LeerDEnlace As Boolean = False
    ''' <summary>
    ''' Layout node currently marked as default, whose profile entry is stored under its text plus "
    ''' *".
    ''' </summary>
    Private _nodDef As m6ListElement = Nothing
    ''' <summary>
    ''' Orden of the last control read by LlegirControls, used as the upper tab index in
    ''' IgualarCodi.
    ''' </summary>
    Private _UltimOrdre As Integer = 0

    Private Sub ofrm_GotFocus(sender As Object, e As RoutedEventArgs) Handles _frm.GotFocus
        ' Activation is reported to Multiform only when there is one and it is not in its reread
        ' phase.
        If Not IsNothing(Multiform) Then
            If Not Multiform._InReleer Then
                Multiform.Frm_Activado(Me)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Publishes the current row's column values as variables. lVarChanged is ORed with each
    ''' VariableSetGlobal(..., False) result, and Código_Changed fires only if at least one reported
    ''' a change.
    ''' </summary>
    Private Sub m6Grid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)
        Dim lVarChanged As Boolean = False
        With _frm.m6Grid
            For Each o In .Columns
                If TypeOf (o) Is UserControl Then
                    If TypeOf o Is m6Check Then
                        Dim chk As m6Check = CType(o, m6Check)
                        Dim Valor As String = .Texto(chk.LinkDB)
                        ' The cell text is compared case-insensitively with "true": that gives 1,
                        ' and any other text, including empty, gives 0.
                        If chk.VarSet Then lVarChanged = lVarChanged Or VariableSetGlobal(chk.LinkDB, IIf(Valor.ToLower = "true", 1, 0), False)
                    ElseIf TypeOf (o) Is m6Picture Then
                        Dim pic As m6Picture = CType(o, m6Picture)
                        If pic.VarSet Then
                            ' Pictures whose Color parameter is "S" publish a colour value. Others
                            ' publish the "(Image)" marker and store the image through ImageSet,
                            ' and this branch never sets lVarChanged.
                            If pic(m6Picture.eParámetros.Color) = "S" Then
                                lVarChanged = lVarChanged Or VariableSetGlobal(pic.LinkDB, pic.ColorImagen, False)
                            Else
                                VariableSetGlobal(pic.LinkDB, "(Image)", False)
                                _m6.Conexión.M6Global.ImageSet(pic.LinkDB, pic.Imagen)
                            End If
                        End If
                    ElseIf TypeOf (o) Is m6Text Then
                        Dim mtxt As m6Text = CType(o, m6Text)
                        Dim Valor As String = .Texto(mtxt.LinkDB)
                        ' Code columns write the connection variable, then the global variable
                        ' with the True flag, then with False. Only the last call's result counts
                        ' as a change.
                        If mtxt.Código Then
                            _m6.Conexión.VariableSet(mtxt.LinkDB, Valor, False)
                            VariableSetGlobal(mtxt.LinkDB, Valor, True)
                            lVarChanged = lVarChanged Or VariableSetGlobal(mtxt.LinkDB, Valor, False)
                        ElseIf mtxt.VarSet Then
                            ' Non-code VarSet texts touch the connection variable only when the
                            ' form runs inside a Multiform.
                            If Not IsNothing(Multiform) Then _m6.Conexión.VariableSet(mtxt.LinkDB, Valor, False)
                            lVarChanged = lVarChanged Or VariableSetGlobal(mtxt.LinkDB, Valor, False)
                        End If
                    End If
                End If
            Next
        End With
        Codi = sCódigo
        Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo & " " & Codi
        ' An empty code leaves the form NoDefinit; any other code puts it in Llegir.
        EstatForm = IIf(String.IsNullOrEmpty(sCódigo), eEstatForm.NoDefinit, eEstatForm.Llegir)
        If lVarChanged Then Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' Toggles the default layout. nod.Key holds "field1^layout^group^sum". Appending "^0" and
    ''' "^0^0" makes a missing group or sum field read as "0". For example, key "X^L" gives lGroup
    ''' from "X^L^0", field 3 = "0", and lsum from "X^L^0^0", field 4 = "0".
    ''' </summary>
    Private Sub m6Grid_DefaultLayout(sender As Object, nod As m6ListElement)
        Dim sNombre As String = TreuVar(nod.Key, 1, "^"c).Replace("''", "'")
        Dim sLayout As String = TreuVar(nod.Key, 2, "^"c)
        Dim lGroup As Boolean = (TreuVar(nod.Key & "^0", 3, "^"c) = "1")
        Dim lsum As Boolean = (TreuVar(nod.Key & "^0^0", 4, "^"c) = "1")
        Dim Sum As String = sNombre & "^" & sLayout & "^" & IIf(lGroup, "1", "0") & "^" & IIf(lsum, "1", "0")
        ' An already checked node is saved again under its plain name after its starred entry is
        ' deleted, and DefList is told the name.
        If nod.Checked Then
            If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text & " *") Then
                If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text, Sum) Then _frm.DefList(nod.Text)
            End If
        Else
            ' With no current default, the plain entry is replaced by a starred one and the node
            ' becomes _nodDef.
            If IsNothing(_nodDef) Then
                If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text) Then
                    If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text & " *", Sum) Then _nodDef = _frm.DefList(nod.Text)
                End If
            Else
                ' AndAlso runs each profile step only when the previous one returned True. The old
                ' default is unchecked and replaced only if all three succeed.
                If _
                    _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, _nodDef.Text & " *") AndAlso
                    _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text) AndAlso _
                    _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text & " *", Sum) Then
                    _nodDef.Checked = False
                    _nodDef = _frm.DefList(nod.Text)
                End If
            End If
        End If
    End Sub
    Private Sub m6Grid_DeleteLayout(sender As Object, sNombre As String)
        If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, sNombre) Then _frm.DelList(sNombre)
    End Sub
    ''' <summary>
    ''' A right-button double click closes the form. Any other button records the code and then
    ''' navigates.
    ''' </summary>
    Private Sub m6Grid_DobleClick(sender As Object, button As MouseButton)
        If button = MouseButton.Right Then
            Mdi.TancarForm()
        Else
            ' Records Codi for this form; LeerLasTop reads these records back as the "L" and "T"
            ' lists in LlegirPerfilUsuari.
            _m6.GravarLasTop(Form, Codi)
            With CType(sender, m6Grid2)
                Dim oTag As Object
                ' In master-detail mode the target form comes from the MasterDetail stored in the
                ' grid's GC Tag, and form 0 opens nothing. A missing or different Tag, or a plain
                ' grid, falls back to OpcióDefecte.
                If .IsMasterDetail Then
                    oTag = CType(.GC, Windows.FrameworkElement).Tag
                    If Not IsNothing(oTag) Then
                        If TypeOf oTag Is MasterDetail Then
                            Dim intform As Integer = CType(oTag, MasterDetail).Form
                            If intform <> 0 Then
                                Dim tipoform As Char = _m6.LeerTipoForm(intform)
                                Mdi.Opció(tipoform, intform, True, "", 0, "", 0, "", False)
                            End If
                        Else
                            Mdi.OpcióDefecte()
                        End If
                    Else
                        Mdi.OpcióDefecte()
                    End If
                Else
                    Mdi.OpcióDefecte()
                End If
            End With
        End If
    End Sub
    Private Sub m6Grid_KeyDown(sender As Object, key As Key)
        ' Return behaves like a left double click, Escape is passed on as PageUp, Tab is swallowed
        ' and every other key goes to KeyData.
        Select Case key
            Case Key.Return : m6Grid_DobleClick(sender, MouseButton.Left)
            Case Key.Escape : KeyData(sender, Key.PageUp)
            Case Key.Tab
            Case Else : KeyData(sender, key)
        End Select
    End Sub
    Private Sub m6Grid_PrintExport(sender As Object, sFilter As String, nRegs As Integer, sObjetoDB As String)
        GravarLogPrintExport(sObjetoDB, sFilter, nRegs)
    End Sub
    Private Sub m6Grid_Refresh(sender As Object)
        ' Clears and reloads without repositioning, unlike the "M6LEC" action, which rebuilds the
        ' code and positions the grid on it.
        _frm.m6Grid.Netejar()
        Mostrar(_m6.Conexión.ObjetoDB("M6LEC"))
    End Sub
    Private Sub m6Grid_SaveLayout(sender As Object, sNombre As String, sLayout As String, sFiltro As String, lGroup As Boolean, lsum As Boolean)
        ' Builds the "filter^layout^group^sum" format that m6Grid_DefaultLayout parses. For
        ' example, filter "A=1", layout "L", grouped, no sums gives "A=1^L^1^0".
        Dim Sum As String = sFiltro & "^" & sLayout & "^" & IIf(lGroup, "1", "0") & "^" & IIf(lsum, "1", "0")
        If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, sNombre, Sum) Then _frm.AddList(sNombre, Sum)
    End Sub
    Private Sub m6Grid_ShowText(sender As Object, m6Text As m6Text)
        Mdi.Help(m6Text)
    End Sub
    Friend Overrides Sub Acció(s As String)
        ' These plain commands run before, and without, the toolbar button check. "M6LEC" and
        ' "M6LNK" rebuild the code, reload and reposition.
        Select Case s
            Case "Cerrar" : Mdi.TancarForm() : Return
            Case "" : Return
            Case "M6LEC", "M6LNK"
                Dim strCódigo As String = IgualarCodi()
                Mostrar(_m6.Conexión.ObjetoDB("M6LEC"))
                _frm.m6Grid.PosicionarGrid(strCódigo)
                Return
        End Select
        ' Every other action must match an enabled toolbar button. Field 1 of the "·" split
        ' selects the kind.
        If Not Mdi.tbh.IsButtonEnabled(s) Then Return
        Dim sTipo As String = TreuVar(s, 1, "·"c)
        Select Case sTipo
            ' Field 2 becomes the current application, is stored as the global "m6Aplicación", and
            ' logos and colours are refreshed.
            Case "Aplicación" : Rutinas.Aplicación = TreuVar(s, 2, "·"c) : _m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación) : Mdi.Logos() : Mdi.Colores() : Return
            ' Field 2 is the file and field 3 its arguments, run through the shell. A failure is
            ' shown in a message box instead of propagating.
            Case "Execute" : Dim siTarea As ProcessStartInfo = New ProcessStartInfo : Try : siTarea.FileName = TreuVar(s, 2, "·"c) : siTarea.UseShellExecute = True : siTarea.Arguments = TreuVar(s, 3, "·"c) : siTarea.WindowStyle = ProcessWindowStyle.Normal : siTarea.ErrorDialog = True : Start(siTarea) : Catch ex As Exception : MsgBox(ex.Message) : End Try
            Case "M6EXE"
                Dim str As String = TreuVar(s, 2, "·"c)
                ' A field 2 starting with "(" skips the database call. Otherwise AcciónEnlace runs
                ' unless ActualizarBDD returns -1.
                If str.StartsWith("(") Then
                    AcciónEnlace(s)
                Else
                    If _m6.Conexión.ActualizarBDD(str) <> -1 Then AcciónEnlace(s)
                End If
            Case "M6LNK"
                ' Field 2 is "form^rest". The number before the first "^" is opened with "M6LNK·"
                ' plus the rest as its action. For example, "25^X=1" opens form 25 with
                ' "M6LNK·X=1". Without a "^" the loop is never entered, and Exit While limits it
                ' to one pass.
                Dim sFiltroOld As String = TreuVar(s, 2, "·"c)
                Dim x As Integer = sFiltroOld.IndexOf("^"c)
                Dim sTipo2 As Char = " "c
                ' When a BtnMotor exists, this form is closed before the target opens.
                If Not IsNothing(Mdi.BtnMotor) Then
                    Mdi.TancarForm()
                End If
                While x <> -1
                    Dim nForm As Integer = CType(sFiltroOld.Substring(0, x), Integer)
                    sTipo2 = _m6.LeerTipoForm(nForm)
                    sFiltroOld = sFiltroOld.Substring(x + 1)
                    x = sFiltroOld.IndexOf("^"c)
                    ' Snapshots the current variables (the Multiform's or this form's), the global
                    ' variables and the link variables into new m6Variables objects. It then
                    ' applies _VariablesM6LNK only while the target opens and restores the
                    ' snapshots afterwards.
                    If _VariablesM6LNK.Count > 0 Then
                        Dim _VariablesM6LNKMulti As List(Of m6Variables) = New List(Of m6Variables)
                        Dim _VariablesM6LNKGlobal As List(Of m6Variables) = New List(Of m6Variables)
                        Dim _VariablesM6LNKLink As List(Of m6Variables) = New List(Of m6Variables)
                        If IsNothing(Multiform) Then
                            For Each Item As m6Variables In Variables
                                _VariablesM6LNKMulti.Add(New m6Variables(Item.Variable, Item.Valor))
                            Next
                        Else
                            For Each Item As m6Variables In Multiform.Variables
                                _VariablesM6LNKMulti.Add(New m6Variables(Item.Variable, Item.Valor))
                            Next
                        End If
                        For Each Item As m6Variables In _m6.Conexión.M6Global.Variables
                            _VariablesM6LNKGlobal.Add(New m6Variables(Item.Variable, Item.Valor))
                        Next
                        For Each Item As m6Variables In _m6.Conexión.M6Global.VariablesLink
                            _VariablesM6LNKLink.Add(New m6Variables(Item.Variable, Item.Valor))
                        Next
                        VariablesReset(_VariablesM6LNK)
                        Mdi.Opció(sTipo2, nForm, True, IIf(String.IsNullOrEmpty(sFiltroOld), "", "M6LNK·" & sFiltroOld), 0, "", 0, "", False)
                        VariablesReset(_VariablesM6LNKMulti, _VariablesM6LNKLink)
                        _m6.Conexión.M6Global.VariablesReset(_VariablesM6LNKGlobal)
                    Else
                        Mdi.Opció(sTipo2, nForm, True, IIf(String.IsNullOrEmpty(sFiltroOld), "", "M6LNK·" & sFiltroOld), 0, "", 0, "", False)
                    End If
                    Exit While
                End While
        End Select
    End Sub
    ''' <summary>
    ''' Field 3 picks the follow-up. "3" reads it from the output of the stored procedure named in
    ''' field 5, and any exception there means "0". "0" does nothing, "1" closes, and "2" opens the
    ''' form in field 4. Other values do nothing.
    ''' </summary>
    Private Sub AcciónEnlace(s As String)
        Dim strError As String = TreuVar(s, 3, "·"c)

        If strError = "3" Then
            Try
                strError = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5, "·"c))
            Catch excepció As Exception
                strError = "0"
            End Try
        End If
        Select Case strError
            Case "0"
            Case "1" : Acció("Cerrar") : Return
            Case "2"
                Dim numForm As Integer = CType(TreuVar(s, 4, "·"c), Integer)
                ' Set before opening the target so the reread happens on return. A form number of
                ' 0 or less clears it and rereads here immediately.
                _LeerDEnlace = True
                If numForm > 0 Then
                    Dim tipoform As Char = _m6.LeerTipoForm(numForm)
                    Mdi.Opció(tipoform, numForm, True, "", 0, "", 0, "", False)
                Else
                    _LeerDEnlace = False
                    Acció("M6LEC")
                End If
        End Select
    End Sub
    Protected Overrides Sub ActivarFrm()
        ' Clears the global "m6ControlLink" each time the form becomes active.
        VariableSetGlobal("m6ControlLink", "", False)
        Mdi.IsWindow(False)
        If Not IsNothing(Multiform) Then _frm.bt.Tipo = "Pin"
        _frm.m6Grid.Visualizar()
        If _LeerDEnlace Then
            Acció("M6LEC")
            ' Positions on Codi, the code last reported by m6Grid_CódigoChanged, not on a code
            ' rebuilt from variables.
            _frm.m6Grid.PosicionarGrid(Codi)
            _LeerDEnlace = False
        End If
    End Sub
    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Detaches the nine handlers added in Load, runs the _AccióCLS statement when one is set, then
    ''' drops the form references. It always returns True.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        With _frm.m6Grid
            RemoveHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
            RemoveHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
            RemoveHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
            RemoveHandler .m6Grid_ShowText, AddressOf m6Grid_ShowText
            RemoveHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
            RemoveHandler .m6Grid_SaveLayout, AddressOf m6Grid_SaveLayout
            RemoveHandler .m6Grid_DeleteLayout, AddressOf m6Grid_DeleteLayout
            RemoveHandler .m6Grid_DefaultLayout, AddressOf m6Grid_DefaultLayout
            RemoveHandler .m6Grid_PrintExport, AddressOf m6Grid_PrintExport
        End With
        If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)
        GC.SuppressFinalize(_frm.m6Grid)
        GC.Collect()
        frm = Nothing
        _frm = Nothing
        Return True
    End Function
    Friend Overrides Sub DesactivarFrm()
        If Not IsNothing(Multiform) Then _frm.bt.Tipo = "PinOff"
    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' Rebuilds the code from code text columns in tab order from 0 to _UltimOrdre. Each value is
    ''' read from the variable keyed by the window handle, falling back to the global one, and is
    ''' also written to the connection.
    ''' </summary>
    Private Function IgualarCodi() As String
        Dim sValor, sCódigo As String
        sCódigo = ""
        For j = 0 To _UltimOrdre
            For Each o In _frm.m6Grid.Columns
                If TypeOf (o) Is UserControl Then
                    Dim control As UserControl = CType(o, UserControl)
                    If control.TabIndex = j Then
                        If TypeOf o Is m6Text Then
                            Dim mtxt As m6Text = CType(o, m6Text)

                            If mtxt.Código And Not String.IsNullOrEmpty(mtxt.LinkDB) Then
                                sValor = _m6.Conexión.M6Global.VariableGet(mtxt.LinkDB, Handle.ToString)
                                If String.IsNullOrEmpty(sValor) Then sValor = _m6.Conexión.M6Global.VariableGet(mtxt.LinkDB, False)
                                _m6.Conexión.VariableSet(mtxt.LinkDB, sValor, False)
                                ' The separator is added only after a non-empty prefix, so leading
                                ' empty values add nothing.
                                If Not String.IsNullOrEmpty(sCódigo) Then sCódigo = sCódigo & "·"
                                sCódigo = sCódigo & sValor
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Collapses separators left by empty middle values. For example, "A", "", "B" gives
        ' "A··B", which becomes "A·B".
        Do While sCódigo.Contains("··")
            sCódigo = sCódigo.Replace("··", "·")
        Loop
        Return sCódigo
    End Function
    ''' <summary>
    ''' The order matters: LlegirControls must run before IgualarCodi, which needs the columns and
    ''' _UltimOrdre. Data must be shown before LlegirPerfilUsuari clicks a default layout.
    ''' </summary>
    Protected Overrides Sub Load()
        Dim sCódigo As String = ""
        _frm = CType(frm, frmConsulta)
        _m6 = New Consulta(Connexió)
        If Not IsNothing(Multiform) Then
            _frm.Multiform = Multiform
            _frm.panTitle.Visibility = Visibility.Visible
            _frm.lbl.Content = Connexió.DatosForm.Form.Titulo
        End If
        With _frm.m6Grid
            .Conexión = _m6.Conexión
            AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
            AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
            AddHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
            AddHandler .m6Grid_ShowText, AddressOf m6Grid_ShowText
            AddHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
            AddHandler .m6Grid_SaveLayout, AddressOf m6Grid_SaveLayout
            AddHandler .m6Grid_DeleteLayout, AddressOf m6Grid_DeleteLayout
            AddHandler .m6Grid_DefaultLayout, AddressOf m6Grid_DefaultLayout
            AddHandler .m6Grid_PrintExport, AddressOf m6Grid_PrintExport
        End With
        LlegirControls()
        Activar()
        sCódigo = IgualarCodi()
        Mostrar(_m6.Conexión.ObjetoDB("M6LEC"))
        _frm.m6Grid.PosicionarGrid(sCódigo)
        LlegirPerfilUsuari()
    End Sub
    ''' <summary>
    ''' Adds one grid column per control definition. i counts only the columns that get a tab index,
    ''' so tab indexes run 0, 1, 2… in list order, and dividers take none.
    ''' </summary>
    Private Sub LlegirControls()
        Dim sParámetros As String
        Dim sParámetros2 As String
        Dim i As Integer = -1
        _CódigoLastTop = ""
        For Each con In _m6.Conexión.DatosForm.Controles
            Dim sLabel As String = ""
            Dim sSoloAlta As String = ""
            ' Keeps the last control's Orden, not the largest.
            _UltimOrdre = con.Orden
            sParámetros = con.Tipo
            ' Params is the type alone, or the type plus "·" and the definition's parameters.
            If String.IsNullOrEmpty(con.Parametros) Then
                sParámetros2 = sParámetros
            Else
                sParámetros2 = sParámetros & "·" & con.Parametros
            End If
            Select Case sParámetros
                Case "m6Block"
                    Dim blk As m6Block = New m6Block With {.LinkDB = con.LinkDB, .Name = "_" & CType(con.ID, String)}
                    Dim mtxt As m6Text = blk.m6Text
                    ' " *" marks a required field, and " #" marks a code field, replacing " *".
                    ' SoloAlta adds a "# " prefix.
                    If con.Obligatorio Then sLabel = " *"
                    If con.Codigo Then sLabel = " #"
                    If con.SoloAlta Then sSoloAlta = "# "
                    blk.Params = sParámetros2
                    mtxt.Descripción = sSoloAlta & con.Label & sLabel
                    ' The block's text takes index 6 of the "m6Block·…" split, which is the sixth
                    ' field of con.Parametros. Fewer fields there give an empty one.
                    mtxt.Params = "m6Text·" & sParámetros2.Split("·"c).ElementAtOrDefault(6)
                    mtxt.LinkDB = con.LinkDB
                    mtxt.Tamaño = con.Tamano
                    mtxt.Visibility = CType(IIf(con.Visible, Visibility.Visible, Visibility.Collapsed), Visibility)
                    mtxt.M6Enabled = con.Enabled
                    mtxt.Código = con.Codigo
                    mtxt.VarSet = con.VarSet
                    ' Code columns with a LinkDB extend _CódigoLastTop in column order.
                    If mtxt.Código And Not String.IsNullOrEmpty(mtxt.LinkDB) Then
                        If String.IsNullOrEmpty(_CódigoLastTop) Then
                            _CódigoLastTop = mtxt.LinkDB
                        Else
                            _CódigoLastTop &= "+'·'+" & mtxt.LinkDB
                        End If
                    End If
                    i += 1
                    mtxt.TabIndex = i
                    _frm.m6Grid.Columns.Add(blk)
                    ' The second "=" is a comparison: HasCodi becomes True for a visible code
                    ' column and then stays True.
                    If Not HasCodi Then HasCodi = sLabel = " #" And con.Visible
                Case "m6Text"
                    Dim mtxt As m6Text = New m6Text
                    With mtxt
                        If con.Obligatorio Then sLabel = " *"
                        If con.Codigo Then sLabel = " #"
                        If con.SoloAlta Then sSoloAlta = "# "
                        .Name = "_" & CType(con.ID, String)
                        .Descripción = sSoloAlta & con.Label & sLabel
                        .Params = sParámetros2
                        .LinkDB = con.LinkDB
                        .Tamaño = con.Tamano
                        .Visibility = CType(IIf(con.Visible, Visibility.Visible, Visibility.Collapsed), Visibility)
                        .M6Enabled = con.Enabled
                        .Código = con.Codigo
                        .VarSet = con.VarSet
                        If .Código And Not String.IsNullOrEmpty(.LinkDB) Then
                            If String.IsNullOrEmpty(_CódigoLastTop) Then
                                _CódigoLastTop = .LinkDB
                            Else
                                _CódigoLastTop &= "+'·'+" & .LinkDB
                            End If
                        End If
                        i += 1
                        .TabIndex = i
                        _frm.m6Grid.Columns.Add(mtxt)
                        If Not HasCodi Then HasCodi = sLabel = " #" And con.Visible
                    End With
                ' Checks and pictures never get the " *" or " #" markers, because sLabel stays
                ' empty for them.
                Case "m6Check"
                    Dim mchk As m6Check = New m6Check
                    With mchk
                        If con.SoloAlta Then sSoloAlta = "# "
                        .Name = "_" & CType(con.ID, String)
                        .Descripción = sSoloAlta & con.Label & sLabel
                        .Params = sParámetros2
                        .LinkDB = con.LinkDB
                        .Visibility = CType(IIf(con.Visible, Visibility.Visible, Visibility.Collapsed), Visibility)
                        .M6Enabled = con.Enabled
                        .VarSet = con.VarSet
                        i += 1
                        .TabIndex = i
                        _frm.m6Grid.Columns.Add(mchk)
                    End With
                Case "m6Picture"
                    Dim mpic As m6Picture = New m6Picture
                    With mpic
                        If con.SoloAlta Then sSoloAlta = "# "
                        .Name = "_" & CType(con.ID, String)
                        .Descripción = sSoloAlta & con.Label & sLabel
                        .Params = sParámetros2
                        .LinkDB = con.LinkDB
                        .Visibility = CType(IIf(con.Visible, Visibility.Visible, Visibility.Collapsed), Visibility)
                        .M6Enabled = con.Enabled
                        .Tamaño = con.Tamano
                        .VarSet = con.VarSet
                        i += 1
                        .TabIndex = i
                        _frm.m6Grid.Columns.Add(mpic)
                    End With
                Case "m6Link"
                    ' Links get neither the prefix nor the markers.
                    Dim blk As m6Link = New m6Link
                    With blk
                        .Name = "_" & CType(con.ID, String)
                        .Descripción = sSoloAlta & con.Label & sLabel
                        .Params = sParámetros2
                        .LinkDB = con.LinkDB
                        .Visibility = CType(IIf(con.Visible, Visibility.Visible, Visibility.Collapsed), Visibility)
                        .M6Enabled = con.Enabled
                        i += 1
                        blk.TabIndex = i
                        _frm.m6Grid.Columns.Add(blk)
                    End With
                Case "m6Divisor"
                    ' Only visible, enabled dividers are added. Adding one switches the grid to
                    ' master-detail, so Mostrar loads a DataSet and a double click follows the GC
                    ' Tag.
                    If con.Visible And con.Enabled Then
                        Dim blk As MasterDetail = New MasterDetail(sParámetros2) With {.Nombre = con.Label, .Form = con.FormD}
                        _frm.m6Grid.Columns.Add(blk)
                        _frm.m6Grid.IsMasterDetail = True
                    End If
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Fills the layout list: first the Mdi._CYV entry with an empty filter, then Last10/Top10,
    ''' then saved options. Each checked option becomes _nodDef and is clicked, so when there are
    ''' several, the last one wins.
    ''' </summary>
    Private Sub LlegirPerfilUsuari()
        Dim strLastTop As String = ""
        With _frm
            .m6Grid.CYV = Mdi._CYV
            .AddList(Mdi._CYV, "")
            strLastTop = _m6.LeerLasTop("L", Form)
            ' For example, code expression "Serie+'·'+Num" and a list "'A·1','B·2'" give the
            ' filter "Serie+'·'+Num IN ('A·1','B·2')".
            If Not String.IsNullOrEmpty(strLastTop) Then .AddList("Last10", _CódigoLastTop & " IN (" & strLastTop & ")")
            strLastTop = _m6.LeerLasTop("T", Form)
            If Not String.IsNullOrEmpty(strLastTop) Then .AddList("Top10", _CódigoLastTop & " IN (" & strLastTop & ")")
            _nodDef = Nothing
            For Each item In _m6.Conexión.DatosForm.OpcionesUsuario
                Dim sNombre As String = item.Nombre
                Dim sFiltre As String = item.Filtro
                ' Options named with the "Menú:" prefix are not layouts and are skipped.
                If Not sNombre.StartsWith("Menú:") Then
                    Dim node As m6ListElement = .AddList(sNombre, sFiltre)
                    If node.Checked Then
                        _nodDef = node
                        .PerfornClickList(node)
                    End If
                End If
            Next
        End With
    End Sub
    Private Sub Mostrar(sObjetoDb As String)
        ' A master-detail grid loads a DataSet and a plain grid loads a DataTable; each is
        ' disposed right after being handed to the grid.
        If _frm.m6Grid.IsMasterDetail Then
            Dim ds As DataSet = _m6.Conexión.DeSPaDataset(sObjetoDb)
            _frm.m6Grid.DS = ds
            ds.Dispose()
        Else
            Dim dt As DataTable = _m6.Conexión.DeSPaTable(sObjetoDb, False)
            _frm.m6Grid.Table = dt
            dt.Dispose()
        End If
        ' Reapplies the MDI's current description filter after every load.
        If Not String.IsNullOrEmpty(Mdi.TextDesc) Then _frm.m6Grid.Filtrar(Mdi.TextDesc)
        _frm.panPanel.Visibility = Visibility.Visible
    End Sub
    Friend Overrides Sub Rule(lOn As Boolean)
    End Sub
End Class
