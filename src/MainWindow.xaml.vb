Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' The main window: it hosts the screens (cFrm), their toolbars and menus, and the session.
''' </summary>
Class MainWindow

    Friend _Box As frmBox = Nothing
    Friend _CYV As String = ""
    Friend _Login As Boolean = False
    ''' <summary>
    ''' Handle of the next screen. ShowFrm moves it on once a new screen is added.
    ''' </summary>
    Friend _MdiHandle As Integer = 1
    Friend BtnMotor As Object = Nothing
    Friend Codi As String = ""
    Friend GridPrinter As m6Grid = Nothing
    Friend M6LNK As Boolean = False
    Friend m6BoxResult As String = ""
    Friend TextDesc As String = ""
    Friend VarsLogin As Login = Nothing

    Private WithEvents _M6Global As m6Global
    Private _GlobalInicial As m6Global = Nothing
    Private _ActiveMdiChild As cFrm = Nothing
    Private ReadOnly _Forms As New List(Of cFrm)

    Friend Property M6Global As m6Global
        Get
            Return _M6Global
        End Get
        Set(value As m6Global)
            _M6Global = value
            If IsNothing(_GlobalInicial) Then _GlobalInicial = value
        End Set
    End Property

    ''' <summary>
    ''' The screen on show. Setting it puts its view in the window and fills the option, form and
    ''' path menus for it.
    ''' </summary>
    Friend Property ActiveMdiChild As cFrm
        Get
            Return _ActiveMdiChild
        End Get
        Set(value As cFrm)
            If Not IsNothing(_ActiveMdiChild) AndAlso _ActiveMdiChild IsNot value Then _ActiveMdiChild.DesactivarFrm()
            _ActiveMdiChild = value
            If IsNothing(value) Then Exit Property

            ' A multiform child sits in its multiform's view, which is the one the window shows.
            If value.Tipus <> "B"c Then panForm.Child = If(IsNothing(value.Multiform), value.frm, value.Multiform.frm)

            mnOpciones.ClearItems()
            mnOpciones.AddItem("«", "Cerrar", Nothing, True)
            If Not IsNothing(value.Connexió.DatosForm.Opciones) Then
                For Each oOpción As Datos.Datos.Opcion In value.Connexió.DatosForm.Opciones
                    If oOpción.Form > 0 Then
                        mnOpciones.AddItem(oOpción.Descripcion, oOpción.TipoForm & oOpción.Form.ToString, If(IsNothing(oOpción.Imagen), Nothing, New IO.MemoryStream(oOpción.Imagen)), oOpción.Defecto)
                    End If
                Next
            End If
            mnOpciones.Visible(0, value.CanClose)
            btnLeft.IsEnabled = value.CanClose
            btnClose.IsEnabled = value.CanClose
            Formularis()
        End Set
    End Property

    Friend ReadOnly Property ADFSServer As String
        Get
            Return _M6Global.ADFSServer()
        End Get
    End Property

    Friend ReadOnly Property MenuShow As Boolean
        Get
            Return bdMenu.IsVisible
        End Get
    End Property

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        mnOpciones.Button = IIf(Rutinas.HV = "H"c, btnOpciónH1, btnOpciónV1)
        mnForms.Button = btnForm2
        mnRuta.Button = btnForm1
        mnOpciones.MakePanel()
        mnForms.MakePanel()
        mnRuta.MakePanel()

        Colores()
        Logos()
        IsWindow(False)

        Dim nTítulo As Integer = _M6Global.TítuloPrincipal()
        Dim nForm As Integer = _M6Global.FormPrincipal()
        Opció(_M6Global.LeerForm(nForm).Tipo, nForm, True, "", 0, "", nTítulo)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not Rutinas.LogOutToken Then
            For Each f As cFrm In _Forms
                If Not f.CanCloseFrm() Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If
        ' The session token and then the login token are released.
        _M6Global.Appout()
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Application.Current.Shutdown()
    End Sub

    Private Sub _M6Global_Esperar(l As Boolean) Handles _M6Global.Esperar
        Esperar(l)
    End Sub

#Region "Pantallas"
    ''' <summary>
    ''' Opens form nForm as a screen of kind cTipus, the way cFrmMantenimiento.NouCodi opens its
    ''' code screen. A non-empty sLink is then run as an action of the new screen.
    ''' </summary>
    Friend Sub Opció(ByVal cTipus As Char, ByVal nForm As Integer, Optional ByVal lActivar As Boolean = True, Optional ByVal sLink As String = "", Optional ByVal nProcesoWF As Integer = 0, Optional ByVal sTítulo As String = "", Optional ByVal nTítuloPerfil As Integer = 0, Optional ByVal sCaption As String = "", Optional ByVal lX As Boolean = False)
        Dim f As cFrm = NouFrm(cTipus)

        With f
            .Connexió = New m6ConexiónDB(_M6Global, False)
            .Tipus = cTipus
            ' Handle and Mdi go before Form, which reads the form at once for kind "?".
            .Handle = _MdiHandle
            .Mdi = Me
            .Form = nForm
            .MenúTítulo = sTítulo
            .MenúTítuloPerfil = nTítuloPerfil
            If Not IsNothing(_ActiveMdiChild) Then .HandleOrigen = _ActiveMdiChild.Handle
            ' The session store holds the variables of the screen on show, including link
            ' variables its caller has just applied.
            .VariablesReset(_M6Global.Variables)
        End With
        If TypeOf f Is cFrmKPIs Then CType(f, cFrmKPIs).CaptionOrigen = sCaption
        ShowFrm(f, True)
        ' A menu screen opened with a group of the profile opens that group.
        If cTipus = " "c AndAlso nTítuloPerfil > 0 Then CType(f, cFrmMenú).Mostrar(nTítuloPerfil)
        If Not String.IsNullOrEmpty(sLink) Then f.Acció(sLink)
    End Sub

    ''' <summary>
    ''' The screen class for each kind letter, as the Tipus setter of cFrm picks its view.
    ''' </summary>
    Friend Function NouFrm(ByVal cTipus As Char) As cFrm
        Select Case cTipus
            Case " "c
                Return New cFrmMenú
            Case "A"c
                Return New cFrmArbol
            Case "C"c
                Return New cFrmConsulta
            Case "D"c
                Return New cFrmData
            Case "F"c
                Return New cFrmMultiform
            Case "H"c
                Return New cFrmDashboard
            Case "K"c
                Return New cFrmKPIs
            Case "N"c
                Return New cFrmPatro
            Case "O"c
                Return New cFrmOLA
            Case "R"c
                If Rutinas.Cloud Then Return New cFrmReportCloud Else Return New cFrmReport
            Case "T"c
                Return New cFrmTabla
            Case "?"c, "X"c
                Return New cFrmBrowser
            Case "Y"c
                Return New cFrmCodi
            Case Else
                Return New cFrmMantenimiento
        End Select
    End Function

    ''' <summary>
    ''' Shows a screen, lNew for a screen just built. Box screens ("B") show in a frmBox over the
    ''' window until they close.
    ''' </summary>
    Friend Sub ShowFrm(ByVal f As cFrm, ByVal lNew As Boolean)
        If lNew Then
            _Forms.Add(f)
            _MdiHandle += 1
        End If
        If f.Tipus = "B"c And lNew Then
            m6BoxResult = ""
            _Box = New frmBox With {.Owner = Me}
            _Box.pan.Child = f.frm
            f.Show(lNew)
            _Box.Título = f.Título
            _Box.ShowDialog()
        Else
            f.Show(lNew)
        End If
    End Sub

    ''' <summary>
    ''' Closes the screen on show and returns to the one that opened it, or to the last one open.
    ''' With no screen left the window closes.
    ''' </summary>
    Friend Sub TancarForm()
        Dim f As cFrm = _ActiveMdiChild

        If IsNothing(f) Then Exit Sub
        ' Closing a multiform child closes the multiform screen with all its children.
        If Not IsNothing(f.Multiform) Then f = f.Multiform
        If Not f.Close() Then Exit Sub

        _Forms.Remove(f)
        _ActiveMdiChild = Nothing
        GridPrinter = Nothing
        If f.Tipus = "B"c Then
            If Not IsNothing(_Box) Then _Box.Close()
            _Box = Nothing
        Else
            panForm.Child = Nothing
        End If

        Dim fOrigen As cFrm = GetForm(f.HandleOrigen)
        If IsNothing(fOrigen) AndAlso _Forms.Count > 0 Then fOrigen = _Forms(_Forms.Count - 1)
        If IsNothing(fOrigen) Then
            Close()
        Else
            fOrigen.Show(False)
        End If
        Formularis()
    End Sub

    ''' <summary>
    ''' The open screen of handle nHandle, a child of an open multiform included.
    ''' </summary>
    Friend Function GetForm(ByVal nHandle As Integer) As cFrm
        For Each f As cFrm In _Forms
            If f.Handle = nHandle Then Return f
            If TypeOf f Is cFrmMultiform Then
                Dim fFill As cFrm = CType(f, cFrmMultiform)._Frms.Find(Function(x) x.Handle = nHandle)
                If Not IsNothing(fFill) Then Return fFill
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The open screens go into the form menu and the path from the first screen to the one on
    ''' show into the path menu.
    ''' </summary>
    Private Sub Formularis()
        mnForms.ClearItems()
        For Each f As cFrm In _Forms
            mnForms.AddItem(f.Título, f.Handle.ToString, Nothing, f Is _ActiveMdiChild)
        Next
        mnRuta.ClearItems()
        For Each f As cFrm In NavList()
            mnRuta.AddItem(f.Título, f.Handle.ToString, Nothing, f Is _ActiveMdiChild)
        Next
    End Sub

    Private Function NavList() As List(Of cFrm)
        Dim lst As New List(Of cFrm)
        Dim f As cFrm = _ActiveMdiChild
        While Not IsNothing(f) AndAlso Not lst.Contains(f)
            lst.Insert(0, f)
            f = GetForm(f.HandleOrigen)
        End While
        Return lst
    End Function

    Private Function NavListRuta() As List(Of String)
        Return NavList().Select(Function(f) f.Título & " (" & f.Form.ToString & ")").ToList
    End Function

    Friend Function NavListPath() As String
        Return String.Join("\", NavList().Select(Function(f) f.Título))
    End Function

    Friend Function NavListToText() As String
        Return String.Join("·", NavListRuta())
    End Function

    Private Sub mnForms_Click(sender As Object, sKey As String, nSubKey As Integer, sTítulo As String, nTítulo As Integer) Handles mnForms.Click, mnRuta.Click
        CType(sender, Menú).Cerrar()
        Dim f As cFrm = GetForm(CInt(sKey))
        If Not IsNothing(f) AndAlso f IsNot _ActiveMdiChild Then f.Show(False)
    End Sub

    Private Sub mnOpciones_Click(sender As Object, sKey As String, nSubKey As Integer, sTítulo As String, nTítulo As Integer) Handles mnOpciones.Click
        mnOpciones.Cerrar()
        If sKey = "Cerrar" Then
            _ActiveMdiChild.Acció("Cerrar")
        Else
            Opció(sKey.Chars(0), CInt(sKey.Substring(1)))
        End If
    End Sub

    ''' <summary>
    ''' Runs the default option of the screen on show.
    ''' </summary>
    Friend Sub OpcióDefecte()
        mnOpciones.PerformClick()
    End Sub

    ''' <summary>
    ''' lWindow True for screens shown as a plain window (browser, reports): the toolbars are hidden.
    ''' </summary>
    Friend Sub IsWindow(ByVal lWindow As Boolean)
        tbh.Visibility = IIf(Not lWindow And Rutinas.HV = "H"c, Visibility.Visible, Visibility.Collapsed)
        bdToolBarV.Visibility = IIf(Not lWindow And Rutinas.HV <> "H"c, Visibility.Visible, Visibility.Collapsed)
        btnOpciónH.Visibility = IIf(Rutinas.HV = "H"c, Visibility.Visible, Visibility.Collapsed)
        btnOpciónH1.Visibility = btnOpciónH.Visibility
    End Sub
#End Region

#Region "Sesión"
    ''' <summary>
    ''' Opens the user's session, closes the login screens and opens the main form or menu of the
    ''' profile, then the user's tasks and messages.
    ''' </summary>
    Friend Sub LogIn(ByVal sUserLogin As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sADFSToken As String)
        Dim oGlobal As New m6Global(sUsuario, Rutinas.Server, Rutinas.BDD, Rutinas.Standard, sPerfil, Rutinas.Idioma, Rutinas.TPV, Rutinas.Modelo, Rutinas.CarpetaElvitor, Rutinas.ServerSQL, Rutinas.Failover, Rutinas.LeerClaves(),
                                    sUserLogin, _GlobalInicial.m6TokenLogin, sADFSToken)

        Rutinas.UserLogin = sUserLogin
        Rutinas.Perfil = sPerfil
        TancarForms()
        If _Login Then _M6Global.Logout()
        M6Global = oGlobal
        _Login = True

        _M6Global.EjecutarLogIn()
        btnFavorito.IsEnabled = Not IsNothing(_M6Global.DatosPerfil) AndAlso _M6Global.DatosPerfil.Entornos.Where(Function(y) y.Nombre.StartsWith("Menú:")).Count > 0
        btnVars.Visibility = IIf(_M6Global.Implementador, Visibility.Visible, Visibility.Collapsed)
        btnUsers.Visibility = btnVars.Visibility
        btnNoVisible.Visibility = btnVars.Visibility
        btnLog.Visibility = IIf(_M6Global.m6Log, Visibility.Visible, Visibility.Collapsed)
        btnSat.Visibility = IIf(_M6Global.m6Sat, Visibility.Visible, Visibility.Collapsed)

        Dim nTítulo As Integer = _M6Global.TítuloPrincipal()
        Dim nForm As Integer = _M6Global.FormPrincipal()
        Opció(_M6Global.LeerForm(nForm).Tipo, nForm, True, "", 0, "", nTítulo)

        _M6Global.MensajeM6Tarea()
        If _M6Global.MensajeM6Leer().Rows.Count > 0 Then
            nForm = _M6Global.FormMensajes()
            If nForm > 0 Then Opció(_M6Global.LeerForm(nForm).Tipo, nForm)
        End If
    End Sub

    ''' <summary>
    ''' Releases the user's session token and goes back to the first session and its main form.
    ''' </summary>
    Friend Sub LogOut()
        TancarForms()
        _M6Global.Logout()
        M6Global = _GlobalInicial
        _Login = False
        btnFavorito.IsEnabled = False
        btnVars.Visibility = Visibility.Collapsed
        btnUsers.Visibility = Visibility.Collapsed
        btnNoVisible.Visibility = Visibility.Collapsed
        btnLog.Visibility = Visibility.Collapsed
        btnSat.Visibility = Visibility.Collapsed

        Dim nTítulo As Integer = _M6Global.TítuloPrincipal()
        Dim nForm As Integer = _M6Global.FormPrincipal()
        Opció(_M6Global.LeerForm(nForm).Tipo, nForm, True, "", 0, "", nTítulo)
    End Sub

    Private Sub TancarForms()
        For Each f As cFrm In _Forms.ToList
            f.Close()
        Next
        _Forms.Clear()
        _ActiveMdiChild = Nothing
        GridPrinter = Nothing
        panForm.Child = Nothing
    End Sub

    ''' <summary>
    ''' The two-factor code is asked in WndDFA and checked by the login service; the result goes
    ''' back to the control.
    ''' </summary>
    Friend Sub DFA(ByVal tx As m62FA)
        Dim wnd As New WndDFA With {.Owner = Me, .Aleatorio = (tx(m62FA.eParámetros.TeclatAleatori) = "S")}
        If wnd.ShowDialog() Then
            Dim nResultado As Integer
            Rutinas.LOGOpen()
            nResultado = Rutinas.LOG.Validar2FA(_M6Global.m6Token, _M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, wnd.Code)
            Rutinas.LOG.Close()
            tx.LanzarEvento(nResultado)
        End If
    End Sub
#End Region

#Region "Aspecto"
    ''' <summary>
    ''' Reads the colours of the application and applies them through Rutinas.Colorear.
    ''' </summary>
    Friend Sub Colores()
        Dim oColores As Object
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            oColores = Rutinas.WCF.LeerColores(Rutinas.ServerSQL, Rutinas.Failover, Rutinas.BDD, Rutinas.Aplicación)
            Rutinas.WCF.Close()
        Else
            oColores = Datos.Datos.LeerColores(Rutinas.ServerSQL, Rutinas.Failover, Rutinas.BDD, Rutinas.Aplicación)
        End If
        ' A colour with no row in m6Colores comes back as Nothing and keeps its current value.
        If Not IsNothing(oColores) Then
            If Not IsNothing(oColores.Back1) Then Rutinas.ColorB1 = Color.FromRgb(oColores.Back1.R, oColores.Back1.G, oColores.Back1.B)
            If Not IsNothing(oColores.Back2) Then Rutinas.ColorB2 = Color.FromRgb(oColores.Back2.R, oColores.Back2.G, oColores.Back2.B)
            If Not IsNothing(oColores.Back3) Then Rutinas.ColorB3 = Color.FromRgb(oColores.Back3.R, oColores.Back3.G, oColores.Back3.B)
            If Not IsNothing(oColores.Back4) Then Rutinas.ColorB4 = Color.FromRgb(oColores.Back4.R, oColores.Back4.G, oColores.Back4.B)
            If Not IsNothing(oColores.Fore1) Then Rutinas.ColorF1 = Color.FromRgb(oColores.Fore1.R, oColores.Fore1.G, oColores.Fore1.B)
        End If
        Colorear()
    End Sub

    ''' <summary>
    ''' Applies the colours through Rutinas.Colorear; the menus copy them into their brushes.
    ''' </summary>
    Private Sub Colorear()
        Rutinas.Colorear()
        mnOpciones.MakePanel()
        mnForms.MakePanel()
        mnRuta.MakePanel()
    End Sub

    Friend Sub Logos()
        Dim oLogos As Object
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            oLogos = Rutinas.WCF.LeerLogos(Rutinas.ServerSQL, Rutinas.Failover, Rutinas.BDD, Rutinas.Aplicación)
            Rutinas.WCF.Close()
        Else
            oLogos = Datos.Datos.LeerLogos(Rutinas.ServerSQL, Rutinas.Failover, Rutinas.BDD, Rutinas.Aplicación)
        End If
        If Not IsNothing(oLogos) Then
            imgLogo1.Source = If(IsNothing(oLogos.Logo1), Nothing, Rutinas.byteArrayToImage(oLogos.Logo1))
            imgLogo2.Source = If(IsNothing(oLogos.Logo2), Nothing, Rutinas.byteArrayToImage(oLogos.Logo2))
        End If
    End Sub

    Friend Sub Esperar(ByVal l As Boolean)
        Mouse.OverrideCursor = IIf(l, Cursors.Wait, Nothing)
    End Sub

    Friend Sub DoEvents()
        Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                      End Sub))
    End Sub
#End Region

#Region "Notas y ayuda"
    Friend Sub Nota(ByVal sTítulo As String, ByVal sTexto As String)
        Dim wnd As New WndNota With {.Owner = Me, .Title = sTítulo, .Texto = sTexto}
        wnd.Show()
    End Sub

    ''' <summary>
    ''' Pastes the note into the field in use of the screen on show; lAñadir appends.
    ''' </summary>
    Friend Sub Nota(ByVal wnd As WndNota, ByVal lAñadir As Boolean)
        If Not IsNothing(_ActiveMdiChild) Then _ActiveMdiChild.PegarNota(wnd.Texto, lAñadir)
    End Sub

    ''' <summary>
    ''' Opens the help of the screen on show, or of the text of tx when given, in a cFrmBrowser in
    ''' help mode.
    ''' </summary>
    Friend Sub Help(ByVal tx As m6Text)
        Dim fOrigen As cFrm = _ActiveMdiChild
        Dim f As New cFrmBrowser With {.IsHelp = True, .Text = tx}

        With f
            .Connexió = New m6ConexiónDB(_M6Global, False)
            .Tipus = "?"c
            .Handle = _MdiHandle
            .Mdi = Me
            If IsNothing(fOrigen) Then
                .Form = 0
            Else
                .Form = fOrigen.Form
                .HandleOrigen = fOrigen.Handle
            End If
            .VariablesReset(_M6Global.Variables)
        End With
        ShowFrm(f, True)
    End Sub
#End Region

#Region "Botones"
    Private Sub tbh_Click(sender As Object, sButton As String, Login As Login) Handles tbh.Click, tbv.Click
        If IsNothing(_ActiveMdiChild) Then Exit Sub
        VarsLogin = Login
        _ActiveMdiChild.Acció(sButton)
    End Sub

    Private Sub btnClose_Click(sender As Object) Handles btnClose.Button1_Click
        TancarForm()
    End Sub

    Private Sub btnLeft_Click(sender As Object) Handles btnLeft.Button1_Click
        ' A multiform child counts as its multiform, the screen in _Forms.
        Dim n As Integer = _Forms.IndexOf(If(_ActiveMdiChild?.Multiform, _ActiveMdiChild))
        If n > 0 Then _Forms(n - 1).Show(False)
    End Sub

    Private Sub btnRight_Click(sender As Object) Handles btnRight.Button1_Click
        Dim n As Integer = _Forms.IndexOf(If(_ActiveMdiChild?.Multiform, _ActiveMdiChild))
        If n <> -1 And n < _Forms.Count - 1 Then _Forms(n + 1).Show(False)
    End Sub

    Private Sub btnOpción_Click(sender As Object) Handles btnOpciónH.Button1_Click, btnOpciónV.Button1_Click
        OpcióDefecte()
    End Sub

    Private Sub btnForm_Click(sender As Object, e As RoutedEventArgs) Handles btnForm.Click
        btnForm2.PerformClick(False)
    End Sub

    Private Sub btnHelp_Click(sender As Object) Handles btnHelp.Button1_Click
        If TypeOf _ActiveMdiChild Is cFrmBrowser AndAlso CType(_ActiveMdiChild, cFrmBrowser).IsHelp Then
            TancarForm()
        Else
            Help(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The favourites of the profile in a menu screen.
    ''' </summary>
    Private Sub btnFavorito_Click(sender As Object) Handles btnFavorito.Button1_Click
        Dim f As New cFrmMenú With {.Favoritos = True}
        Dim nForm As Integer = _M6Global.FormPrincipal()

        With f
            .Connexió = New m6ConexiónDB(_M6Global, False)
            .Tipus = " "c
            .Form = nForm
            .Handle = _MdiHandle
            .Mdi = Me
            If Not IsNothing(_ActiveMdiChild) Then .HandleOrigen = _ActiveMdiChild.Handle
            .VariablesReset(_M6Global.Variables)
        End With
        ShowFrm(f, True)
    End Sub

    ''' <summary>
    ''' The variables and the database log of the screen on show, in a panel over it. A second click
    ''' closes it.
    ''' </summary>
    Private Sub btnVars_Click(sender As Object) Handles btnVars.Button1_Click
        If TypeOf panTool.Child Is frmVars Then
            CerrarPanTool()
        ElseIf Not IsNothing(_ActiveMdiChild) Then
            Dim f As New frmVars With {.Mdi = Me}
            With f
                .Fecha = Now.ToString
                .Globales = _M6Global.Variables.ToList
                .Locales = _ActiveMdiChild.Connexió.Variables.ToList
                .Links = _ActiveMdiChild.VariablesLink.ToList
                .Ruta = NavListRuta()
                .Log = _ActiveMdiChild.Connexió.M6Global.LogDB
            End With
            panTool.Child = f
            panTool.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Prints the grid that last had the focus through frmPDS. A second click closes it.
    ''' </summary>
    Private Sub btnPrinter_Click(sender As Object) Handles btnPrinter.Button1_Click
        If TypeOf panTool.Child Is frmPDS Then
            CerrarPanTool()
        ElseIf Not IsNothing(GridPrinter) Then
            Dim f As New frmPDS With {.Mdi = Me}
            With f
                .Connexió = My.Settings.CN.Replace("SERVER", Rutinas.ServerSQL).Replace("BDD", Rutinas.BDD)
                .Titulo = btnForm.Content
                .Sort = GridPrinter.ColSort
                .AscDesc = GridPrinter.SortAscDesc
                .Filtro = GridPrinter.Filtro
                .Columns = GridPrinter.Columns
                .Tabla = GridPrinter.Table
            End With
            panTool.Child = f
            panTool.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub CerrarPanTool()
        panTool.Child = Nothing
        panTool.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Colours, toolbar side and text size; they are kept in the user settings.
    ''' </summary>
    Private Sub btnColores_Click(sender As Object) Handles btnColores.Button1_Click
        Dim wnd As New WndColores With {.Owner = Me}
        If wnd.ShowDialog() Then
            With My.Settings
                .Color = Rutinas.ColorF
                .ToolBar = Rutinas.HV
                .TF = Rutinas.TF
                .Save()
            End With
            Colorear()
            mnOpciones.Button = IIf(Rutinas.HV = "H"c, btnOpciónH1, btnOpciónV1)
            IsWindow(False)
        End If
    End Sub

    ''' <summary>
    ''' The log and support forms of the profile (AccesoLog, AccesoSat).
    ''' </summary>
    Private Sub btnLog_Click(sender As Object) Handles btnLog.Button1_Click
        Dim nForm As Integer = _M6Global.FormLog()
        If nForm > 0 Then Opció(_M6Global.LeerForm(nForm).Tipo, nForm)
    End Sub

    Private Sub btnSat_Click(sender As Object) Handles btnSat.Button1_Click
        Dim nForm As Integer = _M6Global.FormSAT()
        If nForm > 0 Then Opció(_M6Global.LeerForm(nForm).Tipo, nForm)
    End Sub

    Private Sub btnUsers_Click(sender As Object) Handles btnUsers.Button1_Click
        Dim wnd As New WndUsers With {.Owner = Me, .Inicial = _M6Global}
        wnd.ShowDialog()
    End Sub

    Private Sub btnNoVisible_Click(sender As Object) Handles btnNoVisible.Button1_Click
        Dim wnd As New WndObligatorioNoVisible With {.Owner = Me, .Inicial = _M6Global, .EsMantenimiento = TypeOf _ActiveMdiChild Is cFrmMantenimiento}
        wnd.ShowDialog()
    End Sub
#End Region

End Class
