' Shows context help or web pages inside a browser form, in one of two modes picked by IsHelp
' before Load runs. In help mode, Mostrar() downloads HTML fragments for the current form, its
' visible controls and its actions. Espera fills placeholders in each fragment and appends it to
' _Doc, and the joined document is streamed to _frm.wb. Each streamed help page is pushed onto the
' parallel _Docs/_Forms lists that the Atras button walks back through. Following an f_NNN.htm
' link switches Form and rebuilds the help. In web mode, Mostrar(sObjetoDB) navigates to addresses
' read from a table, and Close restores the menu panels that were open at Load.
Imports System.Text
Imports Dralefen.Datos

Friend Class cFrmBrowser
    Inherits cFrm
    Private WithEvents _frm As frmBrowser
    Private _m6 As Consulta
    ''' <summary>
    ''' Help folder built by Mostrar(); the Help button also reads it to find ELVITOR6.htm.
    ''' </summary>
    Private _Ruta As String = ""
    ''' <summary>
    ''' Accumulates every downloaded fragment of the page being built; Mostrar() empties it before
    ''' each rebuild.
    ''' </summary>
    Private _Doc As String = ""
    Private _Hlp As String = ""
    Private ReadOnly _Uri As String = ""
    ''' <summary>
    ''' History of streamed help documents, kept in step with _Forms so that the same index gives
    ''' the page and the form it belongs to.
    ''' </summary>
    Private ReadOnly _Docs As New List(Of String)
    Private ReadOnly _Forms As New List(Of Integer)
    ''' <summary>
    ''' Set while ELVITOR6.htm is showing, which is never added to the history, so the next Atras
    ''' only redisplays the last stored page instead of popping one.
    ''' </summary>
    Private _Elvitor As Boolean = False
    ''' <summary>
    ''' Panel states captured in Load; Close uses these, not the current states.
    ''' </summary>
    Private _MenuAbierto As Boolean = False
    Private _FormsAbierto As Boolean = False
    Private _RutaAbierta As Boolean = False
    Private _Help As Boolean = False
    ''' <summary>
    ''' Alguna variable a nivel de entorno que debemos actualizar.
    ''' Inicialmente la utilizaremos para acciones (OnShow Y OnClose)
    ''' </summary>
    Private _Text As m6Text = Nothing
    ''' <summary>
    ''' Must be set before Load, which copies it to _frm and chooses help or web mode from it.
    ''' </summary>
    Public Property IsHelp() As Boolean
        Get
            Return _Help
        End Get
        Set(ByVal Value As Boolean)
            _Help = Value
        End Set
    End Property
    ''' <summary>
    ''' When set, Mostrar() renders this text instead of the form's help fragments, and Load hides
    ''' bdr.
    ''' </summary>
    Friend WriteOnly Property Text() As m6Text
        Set(ByVal Value As m6Text)
            _Text = Value
        End Set
    End Property
    Private Sub ofrm_Click(ByVal sender As Object, ByVal sButon As String) Handles _frm.Click
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        Select Case sButon
            Case "Close"
                ' Closing is routed through Mdi.btnHelp.PerformClick(True) rather than done here.
                Mdi.btnHelp.PerformClick(True)
            Case "Help"
                _Elvitor = True
                ' Back is enabled whenever any page exists, because from ELVITOR6.htm even a
                ' single stored page is somewhere to return to.
                _frm.btnAtras.IsEnabled = (_Docs.Count > 0)
                _frm.wb.Navigate(New Uri(_Ruta & "ELVITOR6.htm", UriKind.Absolute))
            Case "Atras"
                If _Elvitor Then
                    _Elvitor = False
                Else
                    ' The first page is never popped, so Back always has a document left to show.
                    If _Docs.Count > 1 Then
                        _Docs.RemoveAt(_Docs.Count - 1)
                        _Forms.RemoveAt(_Forms.Count - 1)
                        ' Form follows the page now on top, so the title below reads that form's
                        ' data.
                        Form = _Forms.Item(_Forms.Count - 1)
                    End If
                End If
                ' The top history entry is re-encoded as UTF-16 and streamed again, not downloaded
                ' again.
                Dim utfBytes() As Byte = (New UnicodeEncoding).GetBytes(_Docs.Item(_Docs.Count - 1))
                Dim sStream As New System.IO.MemoryStream(utfBytes)
                _frm.wb.NavigateToStream(sStream)
                _frm.txt.Text = _m6.Conexión.DatosForm.Form.Titulo
                _frm.btnAtras.IsEnabled = (_Docs.Count > 1)
        End Select
    End Sub
    Private Sub ofrm_Navigated(ByVal sender As Object, ByVal sUrl As String) Handles _frm.Navigated
        ' -----------------------------------------------------------------------------------
        ' Descripción: Cuando escribe la URL f_XXXX.htm coloca el paginador en la form XXXXX
        ' -----------------------------------------------------------------------------------
        Dim ss() As String
        Dim s As String
        Dim i As String
        ' Example: a URL ending in f_120.htm gives s = "f_120.htm", then ss = {"120", "htm"} and i
        ' = "120", so Form becomes 120 if it differs.
        s = FileSinPath(sUrl)
        If s.StartsWith("f_") Then
            ss = s.Substring(2).Split("."c)
            i = ss(0)
            If IsNumeric(i) Then
                If CInt(i) <> Form Then
                    Form = CInt(i)
                    Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo
                    ' Rebuilds the help for the new form and pushes it onto the history.
                    Mostrar()
                End If
            Else
                ' A non-numeric f_ name resets Form to 0 unless one of these prefixes matches.
                If Not s.StartsWith("c_") And Not s.StartsWith("fc_") And Not s.StartsWith("l_") And Not s.StartsWith("help_link") Then
                    ' No tocamos más
                    Form = 0
                Else
                    ' Dejamos la form como estaba
                End If
            End If
        End If
    End Sub
    Friend Overrides Sub Acció(ByVal s As String)
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        Select Case s
            Case "Cerrar"
                Mdi.TancarForm()
                Exit Sub
            ' An empty action does nothing.
            Case ""
                Exit Sub
            Case "M6HLP"
                Mostrar()
            Case "M6WEB"
                ' The action name "M6WEB" is passed to ObjetoDB to get the data object holding the
                ' addresses.
                Mostrar(_m6.Conexión.ObjetoDB(s))
        End Select
    End Sub
    Protected Overrides Sub ActivarFrm()
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        VariableSetGlobal("m6ControlLink", "", False)
        ' Skipped only for help opened without a Text; web mode and text help both reset the MDI
        ' panels.
        If Not _Help Or Not IsNothing(_Text) Then
            Mdi.IsWindow(True)
            If Mdi.mnOpciones.Abierto Then
                If HV = "H"c Then
                    Mdi.btnOpciónH1.PerformClick(False)
                Else
                    Mdi.btnOpciónV1.PerformClick(False)
                End If
            End If
            If Mdi.mnForms.Abierto Then
                Mdi.btnForm2.PerformClick(False)
            End If
            If Mdi.mnRuta.Abierto Then
                Mdi.btnForm1.PerformClick(False)
            End If
        End If
    End Sub
    Friend Overrides Function CanCloseFrm() As Boolean
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        Return True
    End Function
    Friend Overrides Function Close() As Boolean
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        If _MenuAbierto Then
            If HV = "H"c Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If
        If _FormsAbierto Then
            Mdi.btnForm2.PerformClick(False)
        End If
        If _RutaAbierta Then
            Mdi.btnForm1.PerformClick(False)
        End If
        ' A non-empty close action inherited from cFrm is sent to ActualizarBDD before the form is
        ' released.
        If Not String.IsNullOrEmpty(_AccióCLS) Then
            _m6.Conexión.ActualizarBDD(_AccióCLS)
        End If
        GC.SuppressFinalize(_frm.wb)
        GC.Collect()
        frm = Nothing
        _frm = Nothing
        Return True
    End Function
    Friend Overrides Sub DesactivarFrm()
    End Sub
    ''' <summary>
    ''' The _Uri parameter hides the field of the same name; every call passes the full fragment
    ''' path.
    ''' </summary>
    Private Sub Espera(ByVal _Uri As String, Optional ByVal sControl As String = "", Optional ByVal sAcción As String = "", Optional ByVal sLink As String = "")
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        Dim Pagina As String = ""
        ' DownloadString serves both local paths and http routes, so Cloud and local help share
        ' this code.
        Using Webcliente As Net.WebClient = New Net.WebClient
            Pagina = Webcliente.DownloadString(_Uri)
        End Using
        ' [CONTROL] and [LABEL] both receive sControl; omitted optional arguments are empty, so
        ' unused placeholders are simply removed.
        _Doc &= Pagina.Replace("[FORM]", _m6.Conexión.DatosForm.Form.Titulo).Replace("[CONTROL]", sControl).Replace("[ACCION]", sAcción).Replace("[LABEL]", sControl).Replace("[LINK]", sLink)
        ' Fragments are joined with a line break, so _Doc holds several complete pages in a row.
        _Doc &= "<br>"
    End Sub
    Friend Overrides Sub EstatWF(Optional ByVal lActAcceso As Boolean = True)
    End Sub
    Protected Overrides Sub Load()
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        _frm = frm
        ' Each load gets its own Consulta on the shared connection.
        _m6 = New Consulta(Connexió)
        _MenuAbierto = Mdi.mnOpciones.Abierto
        _FormsAbierto = Mdi.mnForms.Abierto
        _RutaAbierta = Mdi.mnRuta.Abierto
        _frm.IsHelp = _Help
        ' Activation runs before any content is shown, so the ActivarFrm panel reset happens
        ' first.
        Activar()
        If _Help Then
            _frm.btnClose.Visibility = Windows.Visibility.Visible
            _frm.btnR.Visibility = Windows.Visibility.Collapsed
            _frm.btnAdelante.Visibility = Windows.Visibility.Collapsed
            ' Back starts disabled; Mostrar() enables it once a second page is stored.
            _frm.btnAtras.IsEnabled = False
            If IsNothing(_Text) Then
                _frm.btnHelp.Visibility = Windows.Visibility.Visible
            Else
                _frm.bdr.Visibility = Windows.Visibility.Collapsed
            End If
            Acció("M6HLP")
        Else
            Acció("M6WEB")
        End If
    End Sub
    Private Sub Mostrar()
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        _Doc = ""
        If Cloud Then
            ' Example route: Path() & "/Help/" & m6Standard & "/" & language & "/". Cloud uses
            ' forward slashes, and local mode uses backslashes.
            _Ruta = Path() & "/Help/" & _m6.Conexión.M6Global.m6Standard & "/" & _m6.Conexión.M6Global.m6Idioma.ToString & "/"
        Else
            _Ruta = Path() & "\Help\" & _m6.Conexión.M6Global.m6Standard & "\" & _m6.Conexión.M6Global.m6Idioma.ToString & "\"
        End If

        With _frm.wb
            If IsNothing(_Text) Then
                _Hlp = "f_" & Form.ToString & ".htm"
                ' Existence is checked only for local files; for http routes the download is
                ' always tried, and any error is swallowed so a missing fragment is left out.
                If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                    Try
                        Espera(_Ruta & _Hlp)
                    Catch ex As Exception
                    End Try
                End If

                For Each ctr As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
                    If ctr.Visible Then
                        Dim _Label As String = ctr.Label
                        ' A control with no label falls back to its LinkDB, so it still gets a
                        ' readable name in the fragment.
                        If String.IsNullOrEmpty(_Label) And Not String.IsNullOrEmpty(ctr.LinkDB) Then
                            _Label = ctr.LinkDB
                        End If

                        Select Case ctr.Tipo
                            Case "m6Label"
                                _Hlp = "l_" & ctr.ID & ".htm"
                                If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                                    Try
                                        Espera(_Ruta & _Hlp, _Label)
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' Besides the generic l_<ID>.htm, a form-specific
                                ' fl_<Form>_<ID>.htm is appended when present; for Form 120 and ID
                                ' 7 that is fl_120_7.htm.
                                _Hlp = "fl_" & Form.ToString & "_" & ctr.ID & ".htm"
                                If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                                    Try
                                        Espera(_Ruta & _Hlp, _Label)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case "m6Grid", "m6DataR"
                                _Hlp = "help_link.htm"
                                ' Grids and DataR controls get help_link.htm with [LINK] set to an
                                ' anchor to the help of their target form FormD. Unlike the other
                                ' fragments this call has no Try, so an error here leaves
                                ' Mostrar().
                                Espera(_Ruta & _Hlp, "", "", "<a href=""" & _Ruta & "f_" & ctr.FormD & ".htm"">" & _Label & "</a>")
                            Case Else
                                _Hlp = "c_" & ctr.ID & ".htm"
                                If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                                    Try
                                        If Not IsNothing(ctr.Imagen) Then
                                            ' The control's image is written as PNG to
                                            ' image001.png in the c_<ID>_archivos folder. If
                                            ' decoding or saving throws, the Catch also skips that
                                            ' fragment's Espera.
                                            System.Drawing.Image.FromStream(New System.IO.MemoryStream(ctr.Imagen)).Save(_Ruta & _Hlp.Replace(".htm", "") & "_archivos\image001.png", System.Drawing.Imaging.ImageFormat.Png)
                                        End If
                                        Espera(_Ruta & _Hlp, _Label)
                                    Catch ex As Exception
                                    End Try
                                End If
                                _Hlp = "fc_" & Form.ToString & "_" & ctr.ID & ".htm"
                                If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                                    Try
                                        Espera(_Ruta & _Hlp, _Label)
                                    Catch ex As Exception
                                    End Try
                                End If
                        End Select
                    End If
                Next

                For Each accion As Datos.Datos.Accion In _m6.Conexión.DatosForm.Acciones
                    Dim _Label As String = accion.ToolTip
                    ' Action fragments are keyed by form, action and data object, for example
                    ' fa_120_<Accion>_<ObjetoDB>.htm, and the ToolTip fills [ACCION].
                    _Hlp = "fa_" & Form.ToString & "_" & accion.Accion & "_" & accion.ObjetoDB & ".htm"
                    If System.IO.File.Exists(_Ruta & _Hlp) Or _Ruta.StartsWith("http:") Then
                        Try
                            If Not IsNothing(accion.Imagen) Then
                                System.Drawing.Image.FromStream(New System.IO.MemoryStream(accion.Imagen)).Save(_Ruta & _Hlp.Replace(".htm", "") & "_archivos\image001.png", System.Drawing.Imaging.ImageFormat.Png)
                            End If
                            Espera(_Ruta & _Hlp, , _Label)
                        Catch ex As Exception
                        End Try
                    End If
                Next

                ' Every <head> in the joined fragments gets a base href of _Ruta, so relative
                ' links and images resolve against the help folder.
                _Doc = _Doc.Replace("<head>", "<head><base href=""" & _Ruta & """>")

                ' When no fragment was found, nothing is shown and the history is left unchanged.
                If Not String.IsNullOrEmpty(_Doc) Then
                    Dim utfBytes() As Byte = (New UnicodeEncoding).GetBytes(_Doc)
                    Dim sStream As New System.IO.MemoryStream(utfBytes)
                    _frm.wb.NavigateToStream(sStream)
                    _frm.txt.Text = _m6.Conexión.DatosForm.Form.Titulo
                    _Docs.Add(_Doc)
                    _Forms.Add(Form)
                    ' Back is enabled only from the second stored page on.
                    _frm.btnAtras.IsEnabled = (_Docs.Count > 1)
                End If
            Else
                'Load Data from some valid source. URL, FILE, STRING, ECT
                _Hlp = "help.htm"
                ' Text mode downloads help.htm as a header with no Try, then appends the text with
                ' CRLF turned into <br>. This page is not added to the history.
                Espera(_Ruta & _Hlp)
                _Doc &= "<font face='Verdana'>"
                _Doc &= _Text.Texto.Replace(vbCrLf, "<br>")
                _Doc &= "</font>"
                Dim utfBytes() As Byte = (New UnicodeEncoding).GetBytes(_Doc)
                Dim sStream As New System.IO.MemoryStream(utfBytes)
                _frm.wb.NavigateToStream(sStream)
                _frm.txt.Text = _Text.Descripción
            End If

        End With

    End Sub
    Private Sub Mostrar(ByVal sObjetoDB As String)
        ' -----------------------------------------------------------------------------------
        ' Creación:   10/10/2006
        ' -----------------------------------------------------------------------------------
        Dim db As DataTable = _m6.Conexión.DeSPaTable(sObjetoDB, False)
        EstatForm = eEstatForm.Llegir
        Try
            For Each drD As DataRow In db.Rows
                Dim s As String
                s = CStr(drD(0))
                Codi = (s.ToLower & "/").Replace("http://", "").Replace("https://", "").Split("/"c)(0)
                If s.ToLower.StartsWith("http://") Or s.ToLower.StartsWith("https://") Then
                    _frm.wb.Navigate(New Uri(s, UriKind.Absolute))
                Else
                    ' A value without a scheme is opened as http.
                    _frm.wb.Navigate(New Uri("http://" & s, UriKind.Absolute))
                End If
            Next
        Catch ex As Exception
            Codi = ""
            ' On any error the code is cleared and the state set to NoDefinit; the table is still
            ' disposed below.
            EstatForm = eEstatForm.NoDefinit
        End Try
        db.Dispose()
    End Sub
    Friend Overrides Sub Rule(ByVal lOn As Boolean)
    End Sub
End Class
