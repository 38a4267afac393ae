' Holds one user session against the m6 database: server, database, profile, language and login
' tokens, plus a name/value variable store, a link-variable store and a named image store. The
' constructor must run first: it reads the profile, obtains the tokens, publishes the session
' values as variables and finally fetches _m6BDDLogin, which most later calls pass along with the
' token. Nearly every other method follows one pattern: raise Esperar(True), call the WCF twin
' when Rutinas.Cloud is set or the Datos.Datos twin otherwise, close the WCF channel, then raise
' Esperar(False). VarsToWCF and VarsToDatos merge both variable stores into the parameter list
' that EjecutarLogIn sends with the "m6LogIn" procedure.
Imports System.Globalization

Friend Class m6Global
    ''' <summary>
    ''' Raised with True before and False after each server round trip; if the call throws in
    ''' between, the False notification is not raised.
    ''' </summary>
    Friend Event Esperar(l As Boolean)

    ''' <summary>
    ''' Keys parsed from the sClaves argument of the constructor; they are filled only in the branch
    ''' where no profile was found.
    ''' </summary>
    Private ReadOnly _Claves As New List(Of Datos.Datos.Clave)
    Private ReadOnly _DatosPerfil As Datos.Datos.PerfilDatos
    Private ReadOnly _Images As New List(Of m6Images)
    Private ReadOnly _Implementador As Boolean
    ''' <summary>
    ''' EjecutarLogIn passes this flag to DeSPaTable and appends the returned log to _LogDBText when
    ''' it is set.
    ''' </summary>
    Private _LogDB As Boolean = False
    Private _LogDBText As String = ""
    Private _m6BDD As String
    Private ReadOnly _m6BDDLogin As String
    Private ReadOnly _m6CarpetaElvitor As String
    Private ReadOnly _m6Externo As String
    Private ReadOnly _m6Log As Boolean
    Private ReadOnly _m6Sat As Boolean
    Private ReadOnly _m6Failover As String
    Private _m6Idioma As Integer
    Private ReadOnly _m6Modelo As String
    Private _m6Perfil As String
    Private ReadOnly _m6Server As String
    Private ReadOnly _m6ServerSQL As String
    Private _m6Standard As String
    Private _m6TPV As String
    Private _m6User As String
    Private _m6UserPerfil As String
    Private _m6UserPortal As String
    ''' <summary>
    ''' Session token, sent with most write and query calls; in the no-profile branch of the
    ''' constructor it equals _m6TokenLogin.
    ''' </summary>
    Private _m6Token As String
    ''' <summary>
    ''' Login token; GetBDDLogin, Logout and Appout use it to authorise their calls to the login
    ''' service.
    ''' </summary>
    Private _m6TokenLogin As String
    ''' <summary>
    ''' Plain session variables: names are unique and values are trimmed and never empty when set
    ''' through VariableSet.
    ''' </summary>
    Private ReadOnly _Variables As New List(Of m6Variables)
    ''' <summary>
    ''' Link variables, each tagged with an optional form handle; reading one through a link-aware
    ''' VariableGet removes it from this list.
    ''' </summary>
    Private ReadOnly _VariablesLink As New List(Of m6Variables)

    Friend ReadOnly Property Claves As List(Of Datos.Datos.Clave)
        Get
            Return _Claves
        End Get
    End Property
    Friend ReadOnly Property DatosPerfil As Datos.Datos.PerfilDatos
        Get
            Return _DatosPerfil
        End Get
    End Property
    ''' <summary>
    ''' Returns "" rather than Nothing when there is no profile or the profile has no description.
    ''' </summary>
    Public ReadOnly Property DescripcionPerfil As String
        Get
            If IsNothing(_DatosPerfil) Then
                Return ""
            Else
                If IsNothing(_DatosPerfil.Descripcion) Then
                    Return ""
                Else
                    Return _DatosPerfil.Descripcion
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds a new MemoryStream over the profile's image bytes on each read; Nothing when there is
    ''' no profile or no image.
    ''' </summary>
    Public ReadOnly Property ImagenPerfil() As IO.MemoryStream
        Get
            If IsNothing(_DatosPerfil) Then
                Return Nothing
            Else
                If IsNothing(_DatosPerfil.Imagen) Then
                    Return Nothing
                Else
                    Dim ImagenArray As Byte() = _DatosPerfil.Imagen
                    Return New IO.MemoryStream(ImagenArray)
                End If
            End If
        End Get
    End Property
    Friend ReadOnly Property Images As List(Of m6Images)
        Get
            Return _Images
        End Get
    End Property
    Friend ReadOnly Property Implementador As Boolean
        Get
            Return _Implementador
        End Get
    End Property
    Friend Property LogDB As Boolean
        Get
            Return _LogDB
        End Get
        Set
            ' Switching logging off also discards the text gathered so far.
            _LogDB = Value
            If Not _LogDB Then
                _LogDBText = ""
            End If
        End Set
    End Property
    Friend Property LogDBText As String
        Get
            Return _LogDBText
        End Get
        Set
            _LogDBText = Value
        End Set
    End Property
    Friend ReadOnly Property m6BDD As String
        Get
            Return _m6BDD
        End Get
    End Property
    Friend ReadOnly Property m6BDDLogin As String
        Get
            Return _m6BDDLogin
        End Get
    End Property
    Friend ReadOnly Property m6CarpetaElvitor As String
        Get
            Return _m6CarpetaElvitor
        End Get
    End Property
    Friend ReadOnly Property m6Externo As String
        Get
            Return _m6Externo
        End Get
    End Property
    Friend ReadOnly Property m6Log As Boolean
        Get
            Return _m6Log
        End Get
    End Property
    Friend ReadOnly Property m6Sat As Boolean
        Get
            Return _m6Sat
        End Get
    End Property
    ''' <summary>
    ''' Derives the engine database name: a name ending in "_Standard" loses that text, any other
    ''' gains "_m6"; for example "ABC_Standard" gives "ABC" and "ABC" gives "ABC_m6". Replace
    ''' removes every "_Standard" in the name, not only the trailing one.
    ''' </summary>
    Friend ReadOnly Property m6BDDMotor As String
        Get
            Return IIf(_m6BDD.EndsWith("_Standard"), _m6BDD.Replace("_Standard", ""), _m6BDD & "_m6")
        End Get
    End Property
    Friend ReadOnly Property m6Failover As String
        Get
            Return _m6Failover
        End Get
    End Property
    Friend ReadOnly Property m6Idioma As Integer
        Get
            Return _m6Idioma
        End Get
    End Property
    Friend ReadOnly Property m6Modelo As String
        Get
            Return _m6Modelo
        End Get
    End Property
    Friend ReadOnly Property m6Perfil As String
        Get
            Return _m6Perfil
        End Get
    End Property
    Friend ReadOnly Property m6Server As String
        Get
            Return _m6Server
        End Get
    End Property
    Friend ReadOnly Property m6ServerSQL As String
        Get
            Return _m6ServerSQL
        End Get
    End Property
    Friend ReadOnly Property m6Standard As String
        Get
            Return _m6Standard
        End Get
    End Property
    Friend ReadOnly Property m6TPV As String
        Get
            Return _m6TPV
        End Get
    End Property
    Friend ReadOnly Property m6User As String
        Get
            Return _m6User
        End Get
    End Property
    Friend ReadOnly Property m6UserPerfil As String
        Get
            Return _m6UserPerfil
        End Get
    End Property
    Friend ReadOnly Property m6UserPortal As String
        Get
            Return _m6UserPortal
        End Get
    End Property
    Friend Property m6Token As String
        Get
            Return _m6Token
        End Get
        Set
            _m6Token = Value
        End Set
    End Property
    Friend Property m6TokenLogin As String
        Get
            Return _m6TokenLogin
        End Get
        Set
            _m6TokenLogin = Value
        End Set
    End Property
    Friend ReadOnly Property Variables As List(Of m6Variables)
        Get
            Return _Variables
        End Get
    End Property
    Friend ReadOnly Property VariablesLink As List(Of m6Variables)
        Get
            Return _VariablesLink
        End Get
    End Property
    ''' <summary>
    ''' Not cached: each read makes a server round trip through LeerVersión and raises Esperar
    ''' twice.
    ''' </summary>
    Friend ReadOnly Property Versión As String
        Get
            Return LeerVersión()
        End Get
    End Property

    ''' <summary>
    ''' With a profile, server, database and access flags come from it and a session token is
    ''' requested with the given login token; without one, the arguments are used, sClaves is parsed
    ''' into Claves, and the login token is either sTokenADFS or a newly requested one. Both paths
    ''' then publish the session values as variables and fetch _m6BDDLogin, which comes last because
    ''' it needs the login token.
    ''' </summary>
    Friend Sub New(sUsuario As String, sServer As String, sBDD As String, sStandard As String, sPerfil As String, nIdioma As Integer, sTPV As String, sModelo As String, sCarpetaElvitor As String, sServerSQL As String, sFailover As String, sClaves As String,
        sUsuarioLogin As String, sTokenLogin As String, sTokenADFS As String)

        ' The host name is used only by GetToken in the profile branch, where it is also resolved
        ' to an IP address.
        Dim m6Host As String = Rutinas.GetHost()

        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            ' _Variables is still empty at this point, so VariableGet("Empresa") yields "" in both
            ' branches; the WCF profile is converted to the Datos type by ToDatosPerfil.
            _DatosPerfil = ToDatosPerfil(Rutinas.WCF.LeerPerfil3(sServerSQL, sFailover, sBDD, sPerfil, sUsuario, "", nIdioma, sModelo, VariableGet("Empresa"), sUsuarioLogin))
            Rutinas.WCF.Close()
        Else
            _DatosPerfil = Datos.Datos.LeerPerfil3(sServerSQL, sFailover, sBDD, sPerfil, sUsuario, "", nIdioma, sModelo, VariableGet("Empresa"), sUsuarioLogin)
        End If

        ' A Nothing profile selects the fallback branch, where the caller's server and database
        ' arguments are used instead of the profile's.
        If Not IsNothing(_DatosPerfil) Then
            With _DatosPerfil
                _m6Server = .Server
                _m6BDD = .BDD
                _m6Standard = sStandard.Trim
                _m6User = sUsuarioLogin
                _m6UserPerfil = sUsuario.Trim
                _m6Idioma = nIdioma
                _m6TPV = sTPV
                _m6Perfil = sPerfil.Trim
                _m6Log = .AccesoLog
                _m6Sat = .AccesoSat
                _Implementador = .m6
                _m6Externo = .Externo
                _m6UserPortal = ""
                _m6Modelo = sModelo
                _m6CarpetaElvitor = sCarpetaElvitor
                _m6ServerSQL = sServerSQL
                _m6Failover = sFailover
                _m6TokenLogin = sTokenLogin
            End With

            Rutinas.LOGOpen()
            ' Exchanges the caller's login token for a session token bound to this database, user,
            ' host and host IP.
            _m6Token = Rutinas.LOG.GetToken(_m6TokenLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User, m6Host, Rutinas.GetIP(m6Host))
            Rutinas.LOG.Close()
        Else
            ' _m6Sat is not assigned in this branch and keeps its default False.
            _m6Server = sServer
            _m6BDD = sBDD.Trim
            _m6Standard = sStandard.Trim
            _m6User = sUsuarioLogin
            _m6UserPerfil = sUsuario.Trim
            _m6Idioma = nIdioma
            _m6TPV = sTPV
            _m6Perfil = sPerfil.Trim
            _m6Log = False
            _Implementador = False
            _m6Externo = ""
            _m6UserPortal = ""
            _m6Modelo = sModelo
            _m6CarpetaElvitor = sCarpetaElvitor
            _m6ServerSQL = sServerSQL
            _m6Failover = sFailover

            Dim sCad As Char()
            ' Keys are parsed only when the string contains at least one "·", so a single key
            ' without a separator is ignored. Each segment is "ID:Clave=Valor" or "ID:Clave"; for
            ' example "1:A=x·2:B" yields (1, A, x) and (2, B, "").
            If sClaves.Contains("·") Then
                For Each Clave As String In sClaves.Split("·")
                    Dim oClave As New Datos.Datos.Clave
                    With oClave
                        ' Only the text between the first and second "=" becomes Valor, and a
                        ' segment without ":" (such as the empty one left by a trailing separator)
                        ' makes the index 1 lookup throw.
                        If Clave.Contains("=") Then
                            .ID = Clave.Split(":")(0)
                            .Clave = Clave.Split("=")(0).Split(":")(1)
                            .Valor = Clave.Split("=")(1)
                        Else
                            .ID = Clave.Split(":")(0)
                            .Clave = Clave.Split(":")(1)
                            .Valor = ""
                        End If
                        ' Each parsed key starts with an empty Key and new empty lists, so the
                        ' lists exist for later additions.
                        .Key = ""
                        .ObjetosDB = New List(Of String)
                        .Opciones = New List(Of Integer)
                        .Controls = New List(Of Datos.Datos.ControlK)
                    End With
                    _Claves.Add(oClave)
                Next
            End If
            ' Eight characters are built from application settings values; the string made from
            ' them is the first argument of GetToken when no ADFS token is given.
            sCad = {ChrW(My.Settings.s0), ChrW(My.Settings.s1), ChrW(My.Settings.s2 + 10), ChrW(My.Settings.s3), ChrW(My.Settings.s3 + 1), ChrW(My.Settings.s2 + 10 + 2), ChrW(My.Settings.s1 + 3), ChrW(My.Settings.s0 + 4)}
            Rutinas.LOG.Close()

            ' An ADFS token is used as the login token as it is. Without one, a login token is
            ' requested for "Elvitor" with host and IP "*".
            If String.IsNullOrEmpty(sTokenADFS) Then
                Rutinas.LOGOpen()
                _m6TokenLogin = Rutinas.LOG.GetToken(New String(sCad), sServerSQL, sFailover, sBDD, "Elvitor", "*", "*")
                Rutinas.LOG.Close()
            Else
                _m6TokenLogin = sTokenADFS
            End If
            ' In this branch the session token and the login token are the same value.
            _m6Token = _m6TokenLogin
        End If

        ' Publishes the session values so VariableGet callers and the lists built by VarsToWCF and
        ' VarsToDatos see them; VariableSet drops empty values, so an empty field leaves no
        ' variable, and m6Idioma is stored in its string form.
        VariableSet("m6BDD", _m6BDD)
        VariableSet("m6Standard", _m6Standard)
        VariableSet("m6User", _m6User)
        VariableSet("m6UserPerfil", _m6UserPerfil)
        VariableSet("m6Idioma", _m6Idioma)
        VariableSet("m6TPV", _m6TPV)
        VariableSet("m6Perfil", _m6Perfil)
        VariableSet("m6Externo", _m6Externo)
        VariableSet("m6Modelo", sModelo)
        VariableSet("m6Server", _m6Server)
        VariableSet("m6ServerIIS", Rutinas.ServerLic)
        VariableSet("m6ServerSQL", _m6ServerSQL)
        VariableSet("m6ServerElvitor", _m6CarpetaElvitor)
        VariableSet("m6Dralefen", "1")
        VariableSet("m6Token", _m6Token)

        Rutinas.LOGOpen()
        ' Fetched last in both branches, once the login token exists; later data calls pass this
        ' value together with the token.
        _m6BDDLogin = Rutinas.LOG.GetBDDLogin(_m6TokenLogin, sServerSQL, sFailover, sBDD)
        Rutinas.LOG.Close()
    End Sub
    Friend Sub Dispose()
        Finalize()
    End Sub

    ''' <summary>
    ''' Copies database, user, profile, portal user, language and TPV from another session and
    ''' republishes them, except the portal user, as variables; server, tokens and _m6BDDLogin are
    ''' not copied, so later calls still use this instance's connection.
    ''' </summary>
    Friend Sub ActVars(oGlobal As m6Global)
        With oGlobal
            _m6BDD = .m6BDD
            _m6Standard = .m6Standard
            _m6User = .m6User
            _m6UserPerfil = .m6UserPerfil
            _m6UserPortal = .m6UserPortal
            _m6Idioma = .m6Idioma
            _m6TPV = .m6TPV
            _m6Perfil = .m6Perfil
        End With

        VariableSet("m6BDD", _m6BDD)
        VariableSet("m6Standard", _m6Standard)
        VariableSet("m6User", _m6User)
        VariableSet("m6UserPerfil", _m6UserPerfil)
        VariableSet("m6Idioma", _m6Idioma)
        VariableSet("m6TPV", _m6TPV)
        VariableSet("m6Perfil", _m6Perfil)
    End Sub
    ''' <summary>
    ''' Sends one update per entry whose Edit flag is set, against m6BDDMotor and the form named by
    ''' the current "m6Form" variable; unedited entries are skipped, and an empty list makes no call
    ''' but still raises Esperar twice.
    ''' </summary>
    Friend Sub ActNoVisible(l As List(Of Datos.Datos.FormControlsCheck))
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            For Each [oF] In l.Where(Function(F) F.Edit)
                Rutinas.WCF.ActFormControlsNoVisible(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), [oF].Control, [oF].Check)
            Next
            Rutinas.WCF.Close()
        Else
            For Each [oF] In l.Where(Function(F) F.Edit)
                Datos.Datos.ActFormControlsNoVisible(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), [oF].Control, [oF].Check)
            Next
        End If
        RaiseEvent Esperar(False)
    End Sub
    ''' <summary>
    ''' Same flow as ActNoVisible, writing the required-control flags instead of the hidden-control
    ''' ones.
    ''' </summary>
    Friend Sub ActObligatorio(l As List(Of Datos.Datos.FormControlsCheck))
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            For Each [oF] In l.Where(Function(F) F.Edit)
                Rutinas.WCF.ActFormControlsObligatorios(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), [oF].Control, [oF].Check)
            Next
            Rutinas.WCF.Close()
        Else
            For Each [oF] In l.Where(Function(F) F.Edit)
                Datos.Datos.ActFormControlsObligatorios(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), [oF].Control, [oF].Check)
            Next
        End If
        RaiseEvent Esperar(False)
    End Sub
    ''' <summary>
    ''' Reads the ADFS server setting of the configured database; this call needs no token.
    ''' </summary>
    Friend Function ADFSServer() As String
        Dim sADFS As String

        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            sADFS = Rutinas.WCF.ADFSServer(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            sADFS = Datos.Datos.ADFSServer(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
        Return sADFS
    End Function
    ''' <summary>
    ''' Deletes the session token, then the login token, each only if it is set, authorising both
    ''' deletions with the login token. A field is cleared only when DelToken returns 0, so after a
    ''' failed deletion the token stays and a later Appout tries again.
    ''' </summary>
    Friend Sub Appout()
        If Not String.IsNullOrEmpty(_m6Token) Then
            Rutinas.LOGOpen()
            If Rutinas.LOG.DelToken(_m6TokenLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6Token) = 0 Then
                _m6Token = ""
            End If
            Rutinas.LOG.Close()
        End If

        If Not String.IsNullOrEmpty(_m6TokenLogin) Then
            Rutinas.LOGOpen()
            If Rutinas.LOG.DelToken(_m6TokenLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6TokenLogin) = 0 Then
                _m6TokenLogin = ""
            End If
            Rutinas.LOG.Close()
        End If
    End Sub
    ''' <summary>
    ''' Deletes the saved environment named sNombre for this form, profile and user; the Boolean
    ''' comes straight from the server call.
    ''' </summary>
    Friend Function BorrarPerfilOpcionesUsuario(nForm As Integer, sNombre As String) As Boolean
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            BorrarPerfilOpcionesUsuario = Rutinas.WCF.BorrarPerfilEntornoUsuario(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, nForm, _m6Perfil, _m6User, sNombre)
            Rutinas.WCF.Close()
        Else
            BorrarPerfilOpcionesUsuario = Datos.Datos.BorrarPerfilEntornoUsuario(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, nForm, _m6Perfil, _m6User, sNombre)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Runs the "m6LogIn" procedure with all current variables and turns the first row of its first
    ''' table into variables, one per column. A DBNull column removes that variable, since
    ''' VariableSet treats Nothing as empty, and a "m6UserPortal" column also updates _m6UserPortal.
    ''' A server error message is shown in a message box, but the returned table is still processed.
    ''' </summary>
    Friend Sub EjecutarLogIn()
        Dim oDS As DataSet
        If Rutinas.Cloud Then
            RaiseEvent Esperar(True)
            Rutinas.WCFOpen()
            Dim Dato As WCF.DatosTable = Rutinas.WCF.DeSPaTable(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, "m6LogIn", VarsToWCF, New ObjectModel.ObservableCollection(Of WCF.VariableImage), _LogDB)
            Rutinas.WCF.Close()
            oDS = Dato.Table
            If _LogDB Then _LogDBText &= Dato.Log
            If Not String.IsNullOrEmpty(Dato.MsgError) Then MsgBox(Dato.MsgError, MsgBoxStyle.Information)
        Else
            RaiseEvent Esperar(True)
            ' The direct Datos call takes no session token, unlike its WCF twin above.
            Dim Dato As Datos.Datos.DatosTable = Datos.Datos.DeSPaTable(_m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, "m6LogIn", VarsToDatos, New List(Of Datos.Datos.VariableImage), _LogDB)
            oDS = Dato.Table
            If _LogDB Then _LogDBText &= Dato.Log
            If Not String.IsNullOrEmpty(Dato.MsgError) Then MsgBox(Dato.MsgError, MsgBoxStyle.Information)
        End If

        ' With no dataset, no table or no rows, no variable changes.
        If Not IsNothing(oDS) Then
            With oDS
                If .Tables.Count > 0 Then
                    With .Tables(0)
                        If .Rows.Count > 0 Then
                            For ncol As Integer = 0 To .Columns.Count - 1
                                Dim columnName As String = .Columns(ncol).ColumnName
                                If IsDBNull(.Rows(0)(ncol)) Then
                                    VariableSet(columnName, Nothing)
                                Else
                                    VariableSet(columnName, .Rows(0)(ncol))
                                    If columnName = "m6UserPortal" Then _m6UserPortal = .Rows(0)(ncol)
                                End If
                            Next
                        End If
                    End With
                End If
            End With
        End If
        RaiseEvent Esperar(False)
    End Sub
    ''' <summary>
    ''' Returns the integer read by GetFormLogks from the configured database; FormMensajes and
    ''' FormSAT follow the same shape with their own server calls.
    ''' </summary>
    Friend Function FormLog() As Integer
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            FormLog = Rutinas.WCF.GetFormLogks(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            FormLog = Datos.Datos.GetFormLogks(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
    End Function
    Friend Function FormMensajes() As Integer
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            FormMensajes = Rutinas.WCF.GetFormMessages(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            FormMensajes = Datos.Datos.GetFormMessages(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Unlike the other form lookups, this one also depends on the current profile.
    ''' </summary>
    Friend Function FormPrincipal() As Integer
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            FormPrincipal = Rutinas.WCF.GetFormPrincipal(_m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil)
            Rutinas.WCF.Close()
        Else
            FormPrincipal = Datos.Datos.GetFormPrincipal(_m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil)
        End If
        RaiseEvent Esperar(False)
    End Function
    Friend Function FormSAT() As Integer
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            FormSAT = Rutinas.WCF.GetFormSAT(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            FormSAT = Datos.Datos.GetFormSAT(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Saves sFiltro under sNombre for this form, profile and user, the same key that
    ''' BorrarPerfilOpcionesUsuario deletes.
    ''' </summary>
    Friend Function GrabarPerfilOpcionesUsuario(nForm As Integer, sNombre As String, sFiltro As String) As Boolean
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            GrabarPerfilOpcionesUsuario = Rutinas.WCF.GrabarPerfilEntornoUsuario(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, nForm, _m6Perfil, _m6User, sNombre, sFiltro)
            Rutinas.WCF.Close()
        Else
            GrabarPerfilOpcionesUsuario = Datos.Datos.GrabarPerfilEntornoUsuario(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, nForm, _m6Perfil, _m6User, sNombre, sFiltro)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Runs without Esperar notifications and sends the "m6LoginMail" variable, which is "" when
    ''' unset.
    ''' </summary>
    Friend Sub GrabarPrintExport(nForm As Integer, sObjetoDB As String, nRegs As Integer, sVars As String, sFilter As String, sNav As String)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            Rutinas.WCF.LogPrintExport(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User, VariableGet("m6LoginMail"), nForm, sObjetoDB, nRegs, sVars, sFilter, sNav)
            Rutinas.WCF.Close()
        Else
            Datos.Datos.LogPrintExport(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User, VariableGet("m6LoginMail"), nForm, sObjetoDB, nRegs, sVars, sFilter, sNav)
        End If
    End Sub
    ''' <summary>
    ''' Returns the stream of the first image with that name, or Nothing when none matches.
    ''' </summary>
    Friend Function ImageGet(sVariable As String) As IO.MemoryStream
        ImageGet = Nothing
        For Each Img In _Images
            If Img.Variable = sVariable Then
                ImageGet = Img.Valor
                Exit Function
            End If
        Next
    End Function
    ''' <summary>
    ''' Replaces the stream of an existing name or appends a new entry, so names stay unique; a
    ''' Nothing stream is stored as it is.
    ''' </summary>
    Friend Sub ImageSet(sVariable As String, oValor As IO.MemoryStream)
        Dim lEncontrado As Boolean = False
        For Each V In _Images
            If V.Variable = sVariable Then
                lEncontrado = True
                V.Valor = oValor
                Exit For
            End If
        Next
        If Not lEncontrado Then _Images.Add(New m6Images(sVariable, oValor))
    End Sub
    ''' <summary>
    ''' Rebuilds the store through ImageSet, so repeated names in the list keep only the last
    ''' stream.
    ''' </summary>
    Friend Sub ImagesReset(aImgs As List(Of m6Images))
        _Images.Clear()
        For Each Img In aImgs
            ImageSet(Img.Variable, Img.Valor)
        Next
    End Sub
    ''' <summary>
    ''' Nothing is saved when the code is empty or the profile is "LOGIN".
    ''' </summary>
    Friend Sub LastTopGravar(nForm As Integer, sCódigo As String)
        If Not String.IsNullOrEmpty(sCódigo) And _m6Perfil <> "LOGIN" Then
            RaiseEvent Esperar(True)
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                Rutinas.WCF.GrabarLastTop(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil, _m6User, nForm, sCódigo)
                Rutinas.WCF.Close()
            Else
                Datos.Datos.GrabarLastTop(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil, _m6User, nForm, sCódigo)
            End If
            RaiseEvent Esperar(False)
        End If
    End Sub
    ''' <summary>
    ''' Only "L" and "T" are accepted selectors; any other value returns "" without a server call.
    ''' </summary>
    Friend Function LastTopLeer(sLT As String, nForm As Integer) As String
        LastTopLeer = ""
        If sLT = "L" Or sLT = "T" Then
            RaiseEvent Esperar(True)
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                LastTopLeer = Rutinas.WCF.LeerLastTop(_m6ServerSQL, _m6Failover, _m6BDD, sLT, _m6Perfil, _m6User, nForm)
                Rutinas.WCF.Close()
            Else
                LastTopLeer = Datos.Datos.LeerLastTop(_m6ServerSQL, _m6Failover, _m6BDD, sLT, _m6Perfil, _m6User, nForm)
            End If
            RaiseEvent Esperar(False)
        End If
    End Function
    ''' <summary>
    ''' The WCF form is converted to the Datos type by ToDatosForm; the session language selects the
    ''' texts.
    ''' </summary>
    Friend Function LeerForm(nForm As Integer) As Datos.Datos.Form
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            LeerForm = ToDatosForm(Rutinas.WCF.LeerDatosForm(_m6ServerSQL, _m6Failover, _m6BDD, nForm, m6Idioma))
            Rutinas.WCF.Close()
        Else
            LeerForm = Datos.Datos.LeerDatosForm(_m6ServerSQL, _m6Failover, _m6BDD, nForm, m6Idioma)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Returns only the Texto of the message, read in the session language.
    ''' </summary>
    Friend Function LeerMensaje(sMensaje As String) As String
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            LeerMensaje = Rutinas.WCF.LeerMensaje(_m6ServerSQL, _m6Failover, _m6BDD, "", sMensaje, _m6Idioma).Texto
            Rutinas.WCF.Close()
        Else
            LeerMensaje = Datos.Datos.LeerMensaje(_m6ServerSQL, _m6Failover, _m6BDD, "", sMensaje, _m6Idioma).Texto
        End If
        RaiseEvent Esperar(False)
    End Function
    Private Function LeerVersión() As String
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            LeerVersión = Rutinas.WCF.LeerVersion(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            LeerVersión = Datos.Datos.LeerVersion(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Locks or unlocks, per lLock, the record identified by sClave and sCódigo for this user and
    ''' returns the server's answer text.
    ''' </summary>
    Friend Function LockM6Form(lLock As Boolean, sClave As String, sCódigo As String) As String
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            LockM6Form = Rutinas.WCF.LockM6Form(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, lLock, sClave, sCódigo, _m6User)
            Rutinas.WCF.Close()
        Else
            LockM6Form = Datos.Datos.LockM6Form(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, lLock, sClave, sCódigo, _m6User)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' No entry is written when old and new values are equal. Values longer than 128 characters are
    ''' cut to 125 plus "...", so a 200-character value is logged as 128 characters.
    ''' </summary>
    Friend Sub LogM6Gravar(nForm As Integer, sLinkDB As String, sValorA As String, sValorP As String, sVarSets As String, sNavList As String, sCodi As String, sAcció As String)
        If sValorA = sValorP Then Exit Sub
        If sValorA.Length > 128 Then sValorA = Left(sValorA, 125) & "..."
        If sValorP.Length > 128 Then sValorP = Left(sValorP, 125) & "..."
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            Rutinas.WCF.LogM6(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User, sLinkDB, nForm, sValorA, sValorP, sVarSets, sNavList, sCodi, sAcció)
            Rutinas.WCF.Close()
        Else
            Datos.Datos.LogM6(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User, sLinkDB, nForm, sValorA, sValorP, sVarSets, sNavList, sCodi, sAcció)
        End If
        RaiseEvent Esperar(False)
    End Sub
    ''' <summary>
    ''' Deletes only the session token and leaves the login token; _m6Token is cleared only when
    ''' DelToken returns 0, and unlike Appout the call is made even when the token is empty.
    ''' </summary>
    Friend Sub Logout()
        Rutinas.LOGOpen()
        If Rutinas.LOG.DelToken(_m6TokenLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6Token) = 0 Then
            _m6Token = ""
        End If
        Rutinas.LOG.Close()
    End Sub
    ''' <summary>
    ''' Returns the first table of the user's messages; a result with no tables makes the index
    ''' lookup throw.
    ''' </summary>
    Friend Function MensajeM6Leer() As DataTable
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            MensajeM6Leer = Rutinas.WCF.LeerMensajeM6(_m6ServerSQL, _m6Failover, _m6BDD, _m6User).Table.Tables(0)
            Rutinas.WCF.Close()
        Else
            MensajeM6Leer = Datos.Datos.LeerMensajeM6(_m6ServerSQL, _m6Failover, _m6BDD, _m6User).Table.Tables(0)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Runs without Esperar notifications and without the session token, passing only the login
    ''' database value.
    ''' </summary>
    Friend Sub MensajeM6Tarea()
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            Rutinas.WCF.MensajeM6Tarea(_m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User)
            Rutinas.WCF.Close()
        Else
            Datos.Datos.MensajeM6Tarea(_m6BDDLogin, _m6ServerSQL, _m6Failover, _m6BDD, _m6User)
        End If
    End Sub
    ''' <summary>
    ''' Reads the hidden-control settings for the form named by "m6Form" in m6BDDMotor, filtered by
    ''' language, profile and model; ActNoVisible writes edited entries back.
    ''' </summary>
    Friend Function NoVisible() As List(Of Datos.Datos.FormControlsCheck)
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            NoVisible = ToDatosFormControlsCheck(Rutinas.WCF.GetFormControlsNoVisible(_m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), m6Idioma, m6Perfil, m6Modelo))
            Rutinas.WCF.Close()
        Else
            NoVisible = Datos.Datos.GetFormControlsNoVisible(_m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), m6Idioma, m6Perfil, m6Modelo)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Required-control counterpart of NoVisible; ActObligatorio writes edited entries back.
    ''' </summary>
    Friend Function Obligatorios() As List(Of Datos.Datos.FormControlsCheck)
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            Obligatorios = ToDatosFormControlsCheck(Rutinas.WCF.GetFormControlsObligatorios(_m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), m6Idioma, m6Perfil, m6Modelo))
            Rutinas.WCF.Close()
        Else
            Obligatorios = Datos.Datos.GetFormControlsObligatorios(_m6ServerSQL, _m6Failover, m6BDDMotor, VariableGet("m6Form"), m6Idioma, m6Perfil, m6Modelo)
        End If
        RaiseEvent Esperar(False)
    End Function
    Friend Function TítuloPrincipal() As Integer
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            TítuloPrincipal = Rutinas.WCF.GetTituloPrincipal(_m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil)
            Rutinas.WCF.Close()
        Else
            TítuloPrincipal = Datos.Datos.GetTituloPrincipal(_m6ServerSQL, _m6Failover, _m6BDD, _m6Perfil)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Converts a WCF type to its Datos counterpart by a JSON round trip: properties are matched by
    ''' name, and any the target lacks are dropped; the two converters below work the same way.
    ''' </summary>
    Private Function ToDatosForm(A As WCF.Form) As Datos.Datos.Form
        Dim strJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(A)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Datos.Datos.Form)(strJson)
    End Function
    Private Function ToDatosFormControlsCheck(A As ObjectModel.ObservableCollection(Of WCF.FormControlsCheck)) As List(Of Datos.Datos.FormControlsCheck)
        Dim strJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(A)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Datos.Datos.FormControlsCheck))(strJson)
    End Function
    Private Function ToDatosPerfil(A As WCF.PerfilDatos) As Datos.Datos.PerfilDatos
        Dim strJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(A)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Datos.Datos.PerfilDatos)(strJson)
    End Function
    ''' <summary>
    ''' Lists users with active sessions in the current database: tokens with Expirado=0 whose IP is
    ''' not '(na)', joined to m6LoginUsers for the e-mail, with the count as Sesiones. The query
    ''' runs on m6BDDMotor with empty variable and image collections.
    ''' </summary>
    Friend Function UsuariosBDD() As DataTable
        Dim sSQL As String = "SELECT UserID, eMail, count(*) as 'Sesiones' FROM m6LoginTokens LEFT JOIN m6LoginUsers ON m6LoginTokens.UserID=m6LoginUsers.ID" &
                             " WHERE m6LoginTokens.BDD='" & _m6BDD & "' AND Expirado=0 AND isnull(IP,'')<>'(na)' GROUP BY UserID, eMail"

        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            UsuariosBDD = Rutinas.WCF.DeSQLaTable(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, sSQL, New ObjectModel.ObservableCollection(Of WCF.Variable), New ObjectModel.ObservableCollection(Of WCF.VariableImage), False).Table.Tables(0)
            Rutinas.WCF.Close()
        Else
            UsuariosBDD = Datos.Datos.DeSQLaTable(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, sSQL, New List(Of Datos.Datos.Variable), New List(Of Datos.Datos.VariableImage), False).Table.Tables(0)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Same session count as UsuariosBDD but across every database and without the e-mail.
    ''' </summary>
    Friend Function UsuariosSVR() As DataTable
        Dim sSQL As String = "SELECT UserID, count(*) as 'Sesiones' FROM m6LoginTokens WHERE Expirado=0 AND isnull(IP,'')<>'(na)' GROUP BY UserID"

        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            UsuariosSVR = Rutinas.WCF.DeSQLaTable(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, sSQL, New ObjectModel.ObservableCollection(Of WCF.Variable), New ObjectModel.ObservableCollection(Of WCF.VariableImage), False).Table.Tables(0)
            Rutinas.WCF.Close()
        Else
            UsuariosSVR = Datos.Datos.DeSQLaTable(_m6Token, _m6BDDLogin, _m6ServerSQL, _m6Failover, m6BDDMotor, sSQL, New List(Of Datos.Datos.Variable), New List(Of Datos.Datos.VariableImage), False).Table.Tables(0)
        End If
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Returns "" when the name is not found. With lLink the value comes from the link store and
    ''' the entry is removed, so a second read returns ""; the loop exits right after the removal,
    ''' so iteration does not go on over the changed list.
    ''' </summary>
    Friend Function VariableGet(sVariable As String, Optional lLink As Boolean = False) As String
        VariableGet = ""
        If lLink Then
            For Each V In _VariablesLink
                If V.Variable = sVariable Then
                    VariableGet = V.Valor
                    _VariablesLink.Remove(V)
                    Exit Function
                End If
            Next
        Else
            For Each V In _Variables
                If V.Variable = sVariable Then
                    VariableGet = V.Valor
                    Exit Function
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Reads and removes the first link variable with that name whose form handle is Nothing or
    ''' differs from sFormHandle, so entries tagged with the caller's own handle are passed over;
    ''' returns "" if none qualifies.
    ''' </summary>
    Friend Function VariableGet(sVariable As String, sFormHandle As String) As String
        VariableGet = ""
        For Each V In _VariablesLink
            If IsNothing(V.FormHandle) Then
                If V.Variable = sVariable Then
                    VariableGet = V.Valor
                    _VariablesLink.Remove(V)
                    Exit Function
                End If
            Else
                If V.Variable = sVariable And Not V.FormHandle.Equals(sFormHandle) Then
                    VariableGet = V.Valor
                    _VariablesLink.Remove(V)
                    Exit Function
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Values are trimmed; an empty or Nothing value removes an existing variable and never adds
    ''' one. Example: setting "X" to " 5 " stores "5", and setting "X" to "" afterwards removes it.
    ''' </summary>
    Friend Sub VariableSet(sVariable As String, sValor As String)
        Dim lEncontrado As Boolean = False

        If IsNothing(sValor) Then
            sValor = ""
        Else
            sValor = sValor.Trim
        End If

        For Each V In _Variables
            If V.Variable = sVariable Then
                If String.IsNullOrEmpty(sValor) Then
                    _Variables.Remove(V)
                Else
                    V.Valor = sValor
                End If
                lEncontrado = True
                Exit For
            End If
        Next
        If Not lEncontrado And Not String.IsNullOrEmpty(sValor) Then _Variables.Add(New m6Variables(sVariable, sValor))
    End Sub
    ''' <summary>
    ''' Unlike the plain overload, empty values are stored. An existing name is updated in place and
    ''' keeps its original form handle; only a new entry takes sFormHandle.
    ''' </summary>
    Friend Sub VariableSet(sVariable As String, sValor As String, sFormHandle As String)
        Dim lEncontrado As Boolean = False

        If IsNothing(sValor) Then
            sValor = ""
        Else
            sValor = sValor.Trim
        End If

        For Each V In _VariablesLink
            If V.Variable = sVariable Then
                V.Valor = sValor
                lEncontrado = True
                Exit For
            End If
        Next
        If Not lEncontrado Then _VariablesLink.Add(New m6Variables(sVariable, sValor, sFormHandle))
    End Sub
    ''' <summary>
    ''' Clears and refills through VariableSet, so empty values are dropped and repeated names keep
    ''' the last value.
    ''' </summary>
    Friend Sub VariablesReset(aVars As List(Of m6Variables))
        _Variables.Clear()
        For Each V In aVars
            VariableSet(V.Variable, V.Valor)
        Next
    End Sub
    ''' <summary>
    ''' The variable named sLinkDB is skipped and a Nothing list leaves the link store empty;
    ''' repeated names keep the first handle and the last value.
    ''' </summary>
    Friend Sub VariablesLinkReset(aVars As List(Of m6Variables), sLinkDB As String)
        _VariablesLink.Clear()
        If Not IsNothing(aVars) Then
            For Each V In aVars
                If V.Variable = sLinkDB Then Continue For
                VariableSet(V.Variable, V.Valor, V.FormHandle)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Plain variables go in first; a link variable then fills a same-named entry only when its
    ''' value is empty, or is appended otherwise. Numbers have the current culture's decimal
    ''' separator replaced by ",", so "3.5" under a "." culture becomes "3,5". Date-like values of
    ''' at least 10 characters are rewritten as dd/MM/yyyy, and any text after the first space is
    ''' kept as the time part.
    ''' </summary>
    Private Function VarsToWCF() As ObjectModel.ObservableCollection(Of WCF.Variable)
        Dim aVars As New List(Of WCF.Variable)
        For Each V In _Variables
            Dim oV As New WCF.Variable With {
                .Nombre = V.Variable
            }
            If IsNumeric(V.Valor) Then
                oV.Valor = V.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
            ElseIf IsDate(V.Valor) And V.Valor.Length >= 10 Then
                If V.Valor.Contains(" ") Then
                    oV.Valor = Format(CDate(V.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & V.Valor.Split(" ")(1)
                Else
                    oV.Valor = Format(CDate(V.Valor), "dd/MM/yyyy")
                End If
            Else
                oV.Valor = V.Valor
            End If
            aVars.Add(oV)
        Next
        For Each Link In _VariablesLink
            If aVars.Exists(Function(z) z.Nombre = Link.Variable) Then
                Dim oV As WCF.Variable = aVars.Find(Function(z) z.Nombre = Link.Variable)
                If String.IsNullOrEmpty(oV.Valor) Then
                    If IsNumeric(Link.Valor) Then
                        oV.Valor = Link.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                    ElseIf IsDate(Link.Valor) And Link.Valor.Length >= 10 Then
                        If Link.Valor.Contains(" ") Then
                            oV.Valor = Format(CDate(Link.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & Link.Valor.Split(" ")(1)
                        Else
                            oV.Valor = Format(CDate(Link.Valor), "dd/MM/yyyy")
                        End If
                    Else
                        oV.Valor = Link.Valor
                    End If
                End If
            Else
                Dim oV As New WCF.Variable With {
                    .Nombre = Link.Variable
                }
                If IsNumeric(Link.Valor) Then
                    oV.Valor = Link.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                ElseIf IsDate(Link.Valor) And Link.Valor.Length >= 10 Then
                    If Link.Valor.Contains(" ") Then
                        oV.Valor = Format(CDate(Link.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & Link.Valor.Split(" ")(1)
                    Else
                        oV.Valor = Format(CDate(Link.Valor), "dd/MM/yyyy")
                    End If
                Else
                    oV.Valor = Link.Valor
                End If
                aVars.Add(oV)
            End If
        Next
        Return New ObjectModel.ObservableCollection(Of WCF.Variable)(aVars)
    End Function
    ''' <summary>
    ''' Same merge as VarsToWCF for Datos types, except that a plain variable counts as a date only
    ''' if it also starts with two digits, "/", two digits, "/"; link values use the looser test.
    ''' </summary>
    Private Function VarsToDatos() As List(Of Datos.Datos.Variable)
        Dim aVars As New List(Of Datos.Datos.Variable)
        For Each V In _Variables
            Dim oV As New Datos.Datos.Variable With {
                .Nombre = V.Variable
            }
            If IsNumeric(V.Valor) Then
                oV.Valor = V.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
            ElseIf IsDate(V.Valor) And V.Valor.Trim.Length >= 10 And V.Valor Like "##/##/*" Then
                If V.Valor.Contains(" ") Then
                    oV.Valor = Format(CDate(V.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & V.Valor.Split(" ")(1)
                Else
                    oV.Valor = Format(CDate(V.Valor), "dd/MM/yyyy")
                End If
            Else
                oV.Valor = V.Valor
            End If
            aVars.Add(oV)
        Next
        For Each Link In _VariablesLink
            If aVars.Exists(Function(z) z.Nombre = Link.Variable) Then
                Dim oV As Datos.Datos.Variable = aVars.Find(Function(z) z.Nombre = Link.Variable)
                If String.IsNullOrEmpty(oV.Valor) Then
                    If IsNumeric(Link.Valor) Then
                        oV.Valor = Link.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                    ElseIf IsDate(Link.Valor) And Link.Valor.Length >= 10 Then
                        If Link.Valor.Contains(" ") Then
                            oV.Valor = Format(CDate(Link.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & Link.Valor.Split(" ")(1)
                        Else
                            oV.Valor = Format(CDate(Link.Valor), "dd/MM/yyyy")
                        End If
                    Else
                        oV.Valor = Link.Valor
                    End If
                End If
            Else
                Dim oV As New Datos.Datos.Variable With {
                    .Nombre = Link.Variable
                }
                If IsNumeric(Link.Valor) Then
                    oV.Valor = Link.Valor.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                ElseIf IsDate(Link.Valor) And Link.Valor.Length >= 10 Then
                    If Link.Valor.Contains(" ") Then
                        oV.Valor = Format(CDate(Link.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & Link.Valor.Split(" ")(1)
                    Else
                        oV.Valor = Format(CDate(Link.Valor), "dd/MM/yyyy")
                    End If
                Else
                    oV.Valor = Link.Valor
                End If
                aVars.Add(oV)
            End If
        Next
        Return aVars
    End Function
    ''' <summary>
    ''' Returns the standard version string of the configured database; like Versión, each call goes
    ''' to the server.
    ''' </summary>
    Friend Function VersiónStd() As String
        RaiseEvent Esperar(True)
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            VersiónStd = Rutinas.WCF.VersionStd(_m6ServerSQL, _m6Failover, _m6BDD)
            Rutinas.WCF.Close()
        Else
            VersiónStd = Datos.Datos.VersionStd(_m6ServerSQL, _m6Failover, _m6BDD)
        End If
        RaiseEvent Esperar(False)
    End Function
End Class
