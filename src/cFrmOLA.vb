' Drives an OLAP pivot-grid window. Load wires the form's list and print events, builds the pivot
' from a cube description returned by a stored procedure (Mostrar), then loads the user's saved
' layouts and applies any marked as default. A saved layout is the pivot grid's own layout turned
' into text by DataToText and restored in m6List_Click; it is kept per form through the M6Global
' profile calls, with the default stored under its name plus " *". Toolbar and link commands
' arrive in Acció as '·'-separated strings that can start processes, run database updates, apply
' control commands, open linked forms, or drive the per-value loop in ScrollField. Menu panel
' states captured at Load are replayed in Close, which also unhooks the handlers attached at Load.
#Region "Imports"
Imports DevExpress.Mvvm.Native
Imports DevExpress.Xpf.PivotGrid
Imports Dralefen.Datos
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows
#End Region
Friend Class cFrmOLA
    Inherits cFrm
    ''' <summary>
    ''' Typed view of the base Frm, set in Load and set to Nothing in Close. All grid, list and
    ''' label access goes through it, so no method here can run usefully after Close.
    ''' </summary>
    Private WithEvents _frm As frmOLA
    ''' <summary>
    ''' Built over Connexió in Load. Its Conexión supplies the stored-procedure reads, updates,
    ''' variables and the per-user profile store.
    ''' </summary>
    Private _m6 As Consulta
    ''' <summary>
    ''' Set in Mostrar to the object name of the cube most recently shown.
    ''' </summary>
    Private _Olap As String = ""
    ''' <summary>
    ''' List element currently marked as default. m6List_Default reads it to know which " *" profile
    ''' to delete when another element becomes the default, and LlegirPerfilUsuari resets it.
    ''' </summary>
    Private _nodDef As m6ListElement = Nothing
    ''' <summary>
    ''' Open states of the three menu panels, captured at Load before anything else runs, and
    ''' replayed by Close.
    ''' </summary>
    Private _MenuAbierto As Boolean = False
    Private _FormsAbierto As Boolean = False
    Private _RutaAbierta As Boolean = False
    ''' <summary>
    ''' Saves the current pivot layout as a named profile. An empty layout text saves nothing.
    ''' </summary>
    Private Sub m6List_Add(sender As Object, sNombre As String)
        Dim sDta As String
        sDta = DataToText()
        If Not String.IsNullOrEmpty(sDta) Then
            _frm.txt.Text = sNombre
            _frm.txt.Visibility = Windows.Visibility.Visible
            ' The list entry is added only when the store accepts the save, so the list mirrors
            ' the stored profiles. The title label changes even if the save fails.
            If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, sNombre, sDta) Then
                _frm.AddList(sNombre, sDta)
            End If
        End If
        ' Runs after every outcome, including an empty layout or a failed save.
        _frm.gl.btnList.PerformClick(True)
    End Sub
    ''' <summary>
    ''' Applies a saved layout. The _CYV element carries no layout, so it only rebuilds the pivot
    ''' and hides the title label.
    ''' </summary>
    Private Sub m6List_Click(sender As Object, node As m6ListElement)
        _frm.gl.btnList.PerformClick(True)
        If node.Text = Mdi._CYV Then
            _frm.txt.Text = ""
            _frm.txt.Visibility = Windows.Visibility.Collapsed
        Else
            _frm.txt.Text = node.Text
            _frm.txt.Visibility = Windows.Visibility.Visible
        End If
        ' The cube is rebuilt before the restore, so the saved layout is applied over freshly
        ' retrieved fields rather than over the previous layout.
        Acció("M6OLA")
        If node.Text <> Mdi._CYV Then
            ' StreamWriter buffers its text. Flush pushes it into the memory stream and Position =
            ' 0 rewinds it; without either step RestoreLayoutFromStream would read an empty
            ' stream.
            Using oStreamToRead As New MemoryStream
                Using oWtr As New StreamWriter(oStreamToRead)
                    oWtr.Write(node.Key)
                    oWtr.Flush()
                    oStreamToRead.Position = 0
                    _frm.pg.RestoreLayoutFromStream(oStreamToRead)
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Toggles which saved layout is the default, renaming profiles in the store. Each step runs
    ''' only if the previous store call succeeded, so a failure leaves the later renames undone.
    ''' </summary>
    Private Sub m6List_Default(sender As Object, nod As m6ListElement)
        If Not IsNothing(nod) Then
            If nod.Text <> Mdi._CYV Then
                ' The node is already the default. Example: "Ventas *" is deleted and saved back
                ' as "Ventas" with the same layout, and DefList updates the node in the list.
                If nod.Checked.GetValueOrDefault Then
                    If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text + " *") Then
                        If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text, nod.Key) Then
                            _frm.DefList(nod.Text)
                        End If
                    End If
                Else
                    ' No default yet. "Ventas" is deleted and saved again as "Ventas *", and the
                    ' element DefList returns becomes _nodDef.
                    If IsNothing(_nodDef) Then
                        If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text) Then
                            If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text + " *", nod.Key) Then
                                _nodDef = _frm.DefList(nod.Text)
                            End If
                        End If
                    Else
                        ' Another node is the default. Example: with "Compras" as default and
                        ' "Ventas" clicked, "Compras *" is deleted, "Ventas" is deleted, "Ventas
                        ' *" is saved, "Compras" loses its check mark and "Ventas" becomes
                        ' _nodDef.
                        If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, _nodDef.Text + " *") Then
                            If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, nod.Text) Then
                                If _m6.Conexión.M6Global.GrabarPerfilOpcionesUsuario(Form, nod.Text + " *", nod.Key) Then
                                    _nodDef.Checked = False
                                    _nodDef = _frm.DefList(nod.Text)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        _frm.gl.btnList.PerformClick(True)
    End Sub
    ''' <summary>
    ''' Deletes a saved layout from the store, then from the list, only if the store delete
    ''' succeeds. The _CYV element can never be deleted.
    ''' </summary>
    Private Sub m6List_Del(sender As Object, node As m6ListElement)
        If node.Text <> Mdi._CYV Then
            If _m6.Conexión.M6Global.BorrarPerfilOpcionesUsuario(Form, node.Text) Then
                _frm.DelList(node.Text)
            End If
        End If
        _frm.gl.btnList.PerformClick(True)
    End Sub
    ''' <summary>
    ''' Central command dispatcher. The fixed names "Cerrar", "" and "M6OLA" act directly. Any other
    ''' string is a '·'-separated command whose first piece, as read by TreuVar, picks the action.
    ''' </summary>
    Friend Overrides Sub Acció(s As String)
        Select Case s
            Case "Cerrar"
                Mdi.TancarForm()
            Case ""
            Case "M6OLA"
                ' ObjetoDB maps the "M6OLA" key to the stored procedure that describes the cube,
                ' and Mostrar builds the grid from it.
                Mostrar(_m6.Conexión.ObjetoDB(s))
            Case Else
                ' Every other command, including the "M6EXE·…" strings built in ScrollField, runs
                ' only when the toolbar reports a button with exactly that string as enabled.
                If Mdi.tbh.IsButtonEnabled(s) Then
                    Dim sAcció As String
                    sAcció = TreuVar(s, 1, "·"c)
                    Select Case sAcció
                        ' Pieces 2 and 3 are the file and arguments started through the shell. Any
                        ' start failure is shown in a message box instead of being raised.
                        Case "Execute"
                            Dim Pi As New ProcessStartInfo
                            Try
                                Pi.FileName = TreuVar(s, 2, "·"c)
                                Pi.UseShellExecute = True
                                Pi.Arguments = TreuVar(s, 3, "·"c)
                                Pi.WindowStyle = ProcessWindowStyle.Normal
                                Pi.ErrorDialog = True
                                Process.Start(Pi)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        ' Switches the application, stores it in the global variable m6Aplicación,
                        ' and refreshes logos and colours.
                        Case "Aplicación"
                            Rutinas.Aplicación = TreuVar(s, 2, "·"c)
                            _m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación)
                            Mdi.Logos()
                            Mdi.Colores()
                            Exit Sub
                        Case "M6EXE"
                            Dim sAccióSQL As String = ""
                            sAccióSQL = TreuVar(s, 2, "·"c)
                            ' A SQL piece starting with "(" skips the database update and goes
                            ' straight to the follow-up. Otherwise a result of -1 from
                            ' ActualizarBDD stops the command before any follow-up.
                            If sAccióSQL.StartsWith("(") Then
                                AcciónEnlace(s)
                            Else
                                If _m6.Conexión.ActualizarBDD(sAccióSQL) = -1 Then
                                    Exit Sub
                                End If
                                AcciónEnlace(s)
                            End If
                        ' The case label includes a trailing space. With a third piece of "M6CLS",
                        ' piece 2 runs as an update; otherwise piece 2 names a procedure whose
                        ' rows are applied by ActualitzarControls.
                        Case "M6CT "
                            Dim os As String
                            os = TreuVar(s, 2, "·"c)
                            If TreuVar(s, 3, "·"c) = "M6CLS" Then
                                _m6.Conexión.ActualizarBDD(os)
                            Else
                                ActualitzarControls(TreuVar(s, 2, "·"c))
                            End If
                        ' Piece 2 is a '^'-terminated chain of form numbers. Example: "12^34^"
                        ' opens form 12 and passes it "M6LNK·34^" so that form carries the chain
                        ' on; "34" with no '^' opens nothing.
                        Case "M6LNK"
                            Dim Codi As String
                            Dim n As Integer
                            Dim sCodi As Char = " "c
                            Codi = TreuVar(s, 2, "·"c)
                            n = Codi.IndexOf("^"c)
                            ' The current form is closed before the linked one opens, but only
                            ' when Mdi.BtnMotor is set.
                            If Not IsNothing(Mdi.BtnMotor) Then
                                Mdi.TancarForm()
                            End If
                            ' Exit Do at the end means each call opens at most one form, however
                            ' long the chain.
                            Do While n <> -1
                                Dim iFrm As Integer
                                iFrm = CInt(Codi.Substring(0, n))
                                sCodi = _m6.LeerTipoForm(iFrm)
                                Codi = Codi.Substring(n + 1)
                                n = Codi.IndexOf("^"c)
                                ' When link variables are pending, copies are taken of the local
                                ' variables (those of Multiform if it exists), the global ones and
                                ' the global link ones. The pending set is installed while Opció
                                ' opens the form, and the copies are put back afterwards.
                                If _VariablesM6LNK.Count > 0 Then
                                    Dim Vars2 As New List(Of m6Variables)
                                    Dim GlobVars2 As New List(Of m6Variables)
                                    Dim GlobVarslnk2 As New List(Of m6Variables)
                                    If IsNothing(Multiform) Then
                                        For Each oV As m6Variables In Variables
                                            Vars2.Add(New m6Variables(oV.Variable, oV.Valor))
                                        Next
                                    Else
                                        For Each oV As m6Variables In Multiform.Variables
                                            Vars2.Add(New m6Variables(oV.Variable, oV.Valor))
                                        Next
                                    End If
                                    For Each oV As m6Variables In _m6.Conexión.M6Global.Variables
                                        GlobVars2.Add(New m6Variables(oV.Variable, oV.Valor))
                                    Next
                                    For Each oV As m6Variables In _m6.Conexión.M6Global.VariablesLink
                                        GlobVarslnk2.Add(New m6Variables(oV.Variable, oV.Valor))
                                    Next
                                    VariablesReset(_VariablesM6LNK)
                                    ' An empty remainder passes "", so the opened form receives no
                                    ' further link.
                                    Mdi.Opció(sCodi, iFrm, True, IIf(String.IsNullOrEmpty(Codi), "", "M6LNK·" + Codi), 0, "", 0, "", False)
                                    VariablesReset(Vars2, GlobVarslnk2)
                                    _m6.Conexión.M6Global.VariablesReset(GlobVars2)
                                Else
                                    Mdi.Opció(sCodi, iFrm, True, IIf(String.IsNullOrEmpty(Codi), "", "M6LNK·" + Codi), 0, "", 0, "", False)
                                End If
                                Exit Do
                            Loop
                    End Select
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Follow-up after an M6EXE command, chosen by piece 3: "0" does nothing, "1" closes the form,
    ''' "2" opens the form numbered in piece 4, and "3" asks the stored procedure in piece 5 for one
    ''' of those codes.
    ''' </summary>
    Private Sub AcciónEnlace(s As String)
        Dim sResultat As String
        sResultat = TreuVar(s, 3, "·"c)
        If sResultat = "3" Then
            Try
                sResultat = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5, "·"c))
            Catch ex As Exception
                ' A failing output call falls back to "0", so the follow-up is skipped rather than
                ' raised.
                sResultat = "0"
            End Try
        End If
        Select Case sResultat
            Case "0"
            Case "1"
                Acció("Cerrar")
            Case "2"
                Dim iFrm As Integer
                iFrm = CInt(TreuVar(s, 4, "·"c))
                ' A form number of zero or less sends "M6LEC" through Acció instead of opening a
                ' form.
                If iFrm > 0 Then
                    Mdi.Opció(_m6.LeerTipoForm(iFrm), iFrm, True, "", 0, "", 0, "", False)
                Else
                    Acció("M6LEC")
                End If
        End Select
    End Sub
    ''' <summary>
    ''' On activation, clears the global m6ControlLink variable, flags the window, and clicks the
    ''' button of each menu panel reported open. The orientation in Rutinas.HV picks which options
    ''' button is used.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()
        VariableSetGlobal("m6ControlLink", "", False)
        Mdi.IsWindow(True)
        If Mdi.mnOpciones.Abierto Then
            If Rutinas.HV = "H"c Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If
        If Mdi.mnForms.Abierto Then Mdi.btnForm2.PerformClick(False)
        If Mdi.mnRuta.Abierto Then Mdi.btnForm1.PerformClick(False)
    End Sub
    ''' <summary>
    ''' Applies command rows returned by a procedure. Each non-null cell reads as
    ''' obj.property=value. Example: "m6Olap.Scroll=[Tiempo].[Año]" gives obj "m6Olap", scp "Scroll"
    ''' and sVal "[Tiempo].[Año]", since the value is everything after the first '='.
    ''' </summary>
    Private Sub ActualitzarControls(sProcedure As String)
        Dim DT As DataTable
        DT = _m6.Conexión.DeSPaTable(sProcedure, False)
        For Each R As DataRow In DT.Rows
            For Each C As DataColumn In DT.Columns
                If Not IsDBNull(R.Item(C)) Then
                    Dim Err As Boolean
                    Dim s As String
                    Dim obj As String
                    Dim scp As String
                    Dim sVal As String
                    Dim p As Integer
                    s = CStr(R.Item(C))
                    obj = TreuVar(s, 1, "."c)
                    p = s.IndexOf("="c)
                    Err = False
                    If p = -1 Then
                        scp = TreuVar(s, 2, "."c)
                        sVal = ""
                    Else
                        scp = TreuVar(TreuVar(s, 2, "."c), 1, "="c)
                        sVal = s.Remove(0, p + 1)
                    End If
                    If obj = "m6Olap" Then
                        If scp = "Scroll" Then
                            ScrollField(sVal)
                            Err = True
                        End If
                    End If
                    ' Err marks a handled command here. Any other non-empty cell text is shown in
                    ' a message box titled with the procedure name.
                    If Not Err And Not String.IsNullOrEmpty(s) Then
                        MsgBox(s, MsgBoxStyle.Question, sProcedure)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Closing is never refused by this form.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Undoes Load: removes the same handlers, runs the closing update _AccióCLS if one is set, and
    ''' clicks each panel button whose panel was open at Load. It then drops the form references and
    ''' returns True.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        RemoveHandler _frm.Print, AddressOf Print
        With _frm.gl
            RemoveHandler .m6List_Add, AddressOf m6List_Add
            RemoveHandler .m6List_Del, AddressOf m6List_Del
            RemoveHandler .m6List_Click, AddressOf m6List_Click
            RemoveHandler .m6List_Default, AddressOf m6List_Default
        End With
        Mdi.IsWindow(False)
        'Si s'ha de tancar amb M6CLS
        If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)
        If _MenuAbierto Then
            If Rutinas.HV = "H"c Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If
        If _FormsAbierto Then Mdi.btnForm2.PerformClick(False)
        If _RutaAbierta Then Mdi.btnForm1.PerformClick(False)
        ' Suppresses finalization of the three pivot controls and forces a collection before the
        ' references are released.
        GC.SuppressFinalize(_frm.pg)
        GC.SuppressFinalize(_frm.pgc)
        GC.SuppressFinalize(_frm.pgf)
        GC.Collect()
        Me.Frm = Nothing
        _frm = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Serializes the pivot layout to text. Used both for saving profiles and for the m6Olap
    ''' variable in ScrollField.
    ''' </summary>
    Private Function DataToText() As String
        Dim s As String = ""
        Using oStreamToRead As New MemoryStream
            _frm.pg.SaveLayoutToStream(oStreamToRead)
            Using oRdr As New System.IO.StreamReader(oStreamToRead)
                ' SaveLayoutToStream leaves the position at the end. Without rewinding, ReadToEnd
                ' would return an empty string and m6List_Add would save nothing.
                oStreamToRead.Position = 0
                s = oRdr.ReadToEnd
            End Using
        End Using
        Return s
    End Function
    ''' <summary>
    ''' Deactivation, access state and rule toggling do nothing for this form.
    ''' </summary>
    Friend Overrides Sub DesactivarFrm()
    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' The order matters. Panel states are read before any click can change them, handlers are
    ''' attached before the lists fill, and the cube is built before LlegirPerfilUsuari applies a
    ''' default layout over it.
    ''' </summary>
    Protected Overrides Sub Load()
        _frm = CType(Frm, frmOLA)
        _m6 = New Consulta(Connexió)
        _MenuAbierto = Mdi.mnOpciones.Abierto
        _FormsAbierto = Mdi.mnForms.Abierto
        _RutaAbierta = Mdi.mnRuta.Abierto
        AddHandler _frm.Print, AddressOf Print
        With _frm.gl
            AddHandler .m6List_Add, AddressOf m6List_Add
            AddHandler .m6List_Del, AddressOf m6List_Del
            AddHandler .m6List_Click, AddressOf m6List_Click
            AddHandler .m6List_Default, AddressOf m6List_Default
        End With
        Acció("M6OLA")
        LlegirPerfilUsuari()
        Activar()
    End Sub
    ''' <summary>
    ''' Refills the layout list. _CYV always comes first with an empty layout, followed by each
    ''' stored option of this form.
    ''' </summary>
    Private Sub LlegirPerfilUsuari()
        _nodDef = Nothing
        _frm.AddList(Mdi._CYV, "")
        For Each opcionUsuario As Datos.Datos.OpcionUsuario In _m6.Conexión.DatosForm.OpcionesUsuario
            Dim sNom As String = opcionUsuario.Nombre
            Dim sDta As String = opcionUsuario.Filtro
            ' Options whose names start with "Menú:" belong to something else and are kept out of
            ' the list.
            If Not sNom.StartsWith("Menú:") Then
                Dim node As m6ListElement
                node = _frm.AddList(sNom, sDta)
                ' Each checked node becomes the default and is applied at once, so if several are
                ' checked the last one wins, both on screen and in _nodDef.
                If node.Checked.GetValueOrDefault Then
                    _nodDef = node
                    m6List_Click(_frm.gl, _nodDef)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads the cube description from the first row of the procedure's result and connects the
    ''' pivot grid. Optional columns then place fields: Filter, Column, Row, Data, Excluded,
    ''' Included and Fix. No rows means no change besides disposing the table.
    ''' </summary>
    Private Sub Mostrar(sObjetoDb As String)
        Dim DT As DataTable
        DT = _m6.Conexión.DeSPaTable(sObjetoDb, False)
        Dim DataSource As String
        Dim Provider As String
        Dim Server As String
        Dim Error1 As Boolean = True
        If DT.Rows.Count > 0 Then
            Dim sCon As String = ""
            Dim R As DataRow
            R = DT.Rows(0)
            Server = _m6.Conexión.M6Global.m6ServerSQL
            DataSource = R.Item("DataSource")
            Mdi.Esperar(True)
            _Olap = sObjetoDb
            If DT.Columns.Contains("Server") Then
                Server = CStr(DT.Rows(0).Item("Server"))
            End If
            ' A server starting with "http" uses the OLAP connection template, whose text after
            ' ";Password=" is decrypted with the Elvitor10 string before use. Other servers use
            ' the OLAP2 template with no decryption.
            If Server.StartsWith("http") Then
                sCon = ConfigurationManager.ConnectionStrings("OLAP").ConnectionString
                Dim sElvitor As String
                Dim sPassword As String
                Dim sKey As String
                sElvitor = ConfigurationManager.ConnectionStrings("Elvitor10").ConnectionString
                ' ";Password=" is 10 characters long, so sKey is everything after that marker in
                ' the template.
                sKey = sCon.Substring(sCon.IndexOf(";Password=") + 10)
                sPassword = Decrypt(sKey, sElvitor)
                ' When the row holds its own credentials, the template is cut just after the ';'
                ' before "User ID", and the row's user and password replace the rest.
                If DT.Columns.Contains("UserId") And DT.Columns.Contains("Password") Then
                    sCon = sCon.Substring(0, sCon.IndexOf(";User ID") + 1) + "User ID=" + CStr(R.Item("UserId")) + ";Password=" + CStr(R.Item("Password"))
                End If
                ' #SERVER#, #BDD# and #CUBE# become the server, the M6Global database name and the
                ' DataSource column.
                sCon = sCon.Replace("#SERVER#", Server).Replace("#BDD#", _m6.Conexión.M6Global.m6BDD).Replace("#CUBE#", DataSource).Replace(sKey, sPassword)
            Else
                sCon = ConfigurationManager.ConnectionStrings("OLAP2").ConnectionString
                sCon = sCon.Replace("#SERVER#", Server).Replace("#BDD#", _m6.Conexión.M6Global.m6BDD).Replace("#CUBE#", DataSource)
                ' Credentials from the row are appended only if their columns exist.
                If DT.Columns.Contains("UserId") Then sCon = sCon + ";User ID=" + CType(R.Item("UserId"), String)
                If DT.Columns.Contains("Password") Then sCon = sCon + ";Password=" + CType(R.Item("Password"), String)
            End If
            Try
                With _frm.pg
                    .BeginUpdate()
                    If DT.Columns.Contains("Provider") Then
                        Provider = CStr(R.Item("Provider"))
                        ' Unknown or missing provider names fall back to the Default provider.
                        Select Case Provider
                            Case "OleDb"
                                .OlapDataProvider = OlapDataProvider.OleDb
                            Case "Xmla"
                                .OlapDataProvider = OlapDataProvider.Xmla
                            Case "Adomd"
                                .OlapDataProvider = OlapDataProvider.Adomd
                            Case Else
                                .OlapDataProvider = OlapDataProvider.Default
                        End Select
                    Else
                        .OlapDataProvider = OlapDataProvider.Default
                    End If
                    .OlapConnectionString = sCon
                    ' Creates the cube's fields in the column area with visibility set to false.
                    ' Only fields named by the layout columns below are made visible.
                    .RetrieveFields(FieldArea.ColumnArea, False)
                End With
            Catch ex As Exception
                ' A failed connection or retrieval closes the update batch, shows the error, and
                ' skips field placement through Error1.
                _frm.pg.EndUpdate()
                Error1 = False
                MsgBox(ex.Message)
            End Try
            If Error1 Then
                Codi = DataSource
                Try
                    With _frm.pg
                        ' Each list is '·'-separated. A name without '[' is wrapped in brackets
                        ' before the substring match, so "Fecha" finds a field whose name contains
                        ' "[Fecha]", while "[Tiempo].[Año]" is matched as written.
                        If DT.Columns.Contains("Filter") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Filter")).Split("·"c)
                                For i As Integer = 0 To FLDs.Length - 1
                                    Dim s As String
                                    s = FLDs(i)
                                    Dim PGF As PivotGridField
                                    ' First throws when no field matches. The empty Catch then
                                    ' ends only this list, keeping the fields already placed.
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(CStr(IIf(s.Contains("["), "", "[")) + s + CStr(IIf(s.Contains("["), "", "]"))))
                                    PGF.Area = FieldArea.FilterArea
                                    PGF.Visible = True
                                    ' Filter-area fields get the Excluded filter type.
                                    PGF.FilterType = FieldFilterType.Excluded
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                        If DT.Columns.Contains("Column") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Column")).Split("·"c)
                                For i As Integer = 0 To FLDs.Length - 1
                                    Dim s As String
                                    s = FLDs(i)
                                    Dim PGF As PivotGridField
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(CStr(IIf(s.Contains("["), "", "[")) + s + CStr(IIf(s.Contains("["), "", "]"))))
                                    PGF.Area = FieldArea.ColumnArea
                                    PGF.Visible = True
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                        If DT.Columns.Contains("Row") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Row")).Split("·"c)
                                For i As Integer = 0 To FLDs.Length - 1
                                    Dim s As String
                                    s = FLDs(i)
                                    Dim PGF As PivotGridField
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(CStr(IIf(s.Contains("["), "", "[")) + s + CStr(IIf(s.Contains("["), "", "]"))))
                                    PGF.Area = FieldArea.RowArea
                                    PGF.Visible = True
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        If DT.Columns.Contains("Data") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Data")).Split("·"c)
                                For i As Integer = 0 To FLDs.Length - 1
                                    Dim s As String
                                    s = FLDs(i)
                                    Dim PGF As PivotGridField
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(CStr(IIf(s.Contains("["), "", "[")) + s + CStr(IIf(s.Contains("["), "", "]"))))
                                    PGF.Area = FieldArea.DataArea
                                    PGF.Visible = True
                                    ' Data fields take their cell format from the form's tbFormat
                                    ' text.
                                    PGF.CellFormat = _frm.tbFormat.Text
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        ' Entries read as Field=value,value. Example: "Activo=True·Zona=Norte,Sur"
                        ' excludes the Boolean True from [Activo] and the strings "Norte" and
                        ' "Sur" from [Zona]. Only the literal texts "True" and "False" become
                        ' Booleans.
                        If DT.Columns.Contains("Excluded") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Excluded")).Split("·"c)
                                For Each s As String In FLDs
                                    Dim sCamp As String
                                    Dim PGF As PivotGridField
                                    sCamp = s.Split("="c)(0)
                                    Dim FLts() As String
                                    FLts = s.Split("="c)(1).Split(","c)
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains("[" + sCamp + "]"))
                                    PGF.FilterValues.Clear()
                                    For Each sFlt As String In FLts
                                        Select Case sFlt
                                            Case "True"
                                                PGF.FilterValues.Add(True)
                                            Case "False"
                                                PGF.FilterValues.Add(False)
                                            Case Else
                                                PGF.FilterValues.Add(sFlt)
                                        End Select
                                    Next
                                    PGF.FilterValues.FilterType = FieldFilterType.Excluded
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        If DT.Columns.Contains("Included") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Included")).Split("·"c)
                                For Each s As String In FLDs
                                    Dim sCamp As String
                                    Dim PGF As PivotGridField
                                    sCamp = s.Split("="c)(0)
                                    Dim FLts() As String
                                    FLts = s.Split("="c)(1).Split(","c)
                                    ' Unlike Excluded, the name is matched as given, with no
                                    ' brackets added.
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(sCamp))
                                    PGF.FilterValues.Clear()
                                    For Each sFlt As String In FLts
                                        Select Case sFlt
                                            Case "True"
                                                PGF.FilterValues.Add(True)
                                            Case "False"
                                                PGF.FilterValues.Add(False)
                                            Case Else
                                                PGF.FilterValues.Add(sFlt)
                                        End Select
                                    Next
                                    PGF.FilterValues.FilterType = FieldFilterType.Included
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        ' Listed fields keep their place but can no longer be filtered by the
                        ' user.
                        If DT.Columns.Contains("Fix") Then
                            Try
                                Dim FLDs() As String
                                FLDs = CStr(R.Item("Fix")).Split("·"c)
                                For i As Integer = 0 To FLDs.Length - 1
                                    Dim s As String
                                    s = FLDs(i)
                                    Dim PGF As PivotGridField
                                    PGF = Enumerable.First(.Fields, Function(x) x.FieldName.Contains(CStr(IIf(s.Contains("["), "", "[")) + s + CStr(IIf(s.Contains("["), "", "]"))))
                                    PGF.AllowFilter = False
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                        ' EndUpdate applies the whole batch at once, and BestFit then sizes the
                        ' columns to the placed fields.
                        .ShowColumnGrandTotals = True
                        .ShowRowGrandTotals = True
                        .EndUpdate()
                        .BestFit()
                    End With
                Catch ex As Exception

                End Try
            End If
            ' Ends the wait state set after the row was read, whether or not the connection
            ' succeeded.
            Mdi.Esperar(False)
        End If
        DT.Dispose()
    End Sub
    ''' <summary>
    ''' Runs the scroll action once per available value of a field. It does nothing unless _AccióSCR
    ''' is set.
    ''' </summary>
    Private Sub ScrollField(sCampo As String)
        If Not String.IsNullOrEmpty(_AccióSCR) Then
            Dim iRegs As Integer = 0
            Dim s As String
            s = DataToText()
            Mdi.Esperar(True)
            ' The action first runs with the current layout text in m6Olap and an empty m6Field.
            ' It then runs once for each value, with m6Field holding the field name and
            ' m6FieldValue the value.
            _m6.Conexión.VariableSet("m6Olap", s, False)
            _m6.Conexión.VariableSet("m6Field", "", False)
            Acció("M6EXE·" + _AccióSCR)
            _m6.Conexión.VariableSet("m6Field", sCampo, False)
            Try
                ' The field is found with the same bracket rule as in Mostrar. A missing field
                ' throws, and the error goes to a message box.
                For Each oo As Object In Enumerable.First(_frm.pg.Fields, Function(x) x.FieldName.Contains(CStr(IIf(sCampo.Contains("["), "", "[")) + sCampo + CStr(IIf(sCampo.Contains("["), "", "]")))).GetAvailableValues
                    Dim sVal As String
                    sVal = CStr(oo)
                    _m6.Conexión.VariableSet("m6FieldValue", sVal, False)
                    Acció("M6EXE·" + _AccióSCR)
                    iRegs = iRegs + 1
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
                ' Runs even after an error, reporting how many values were processed. Example:
                ' 1234 formats as "1,234" under a culture that groups with commas.
                MsgBox(Format(iRegs, "#,##0") + " " + _m6.Conexión.M6Global.LeerMensaje("Regs"), MsgBoxStyle.Information)
            End Try
            Mdi.Esperar(False)
        End If
    End Sub
    ''' <summary>
    ''' "Cube" previews the pgc control. Any other type previews the main grid. Both use the title
    ''' label's text.
    ''' </summary>
    Private Sub Print(sTipo As String)
        If sTipo = "Cube" Then
            _frm.pgc.ShowPrintPreview(Me.Mdi, _frm.txt.Text, "Preview")
        Else
            _frm.pg.ShowPrintPreview(Me.Mdi, _frm.txt.Text, "Preview")
        End If
    End Sub
    Friend Overrides Sub Rule(lOn As Boolean)
    End Sub
End Class
