' Runs stored procedures, SQL text and form-definition reads against the database, either through
' the Dralefen WCF service client when Rutinas.Cloud is set or directly through Datos.Datos
' otherwise, and gives the caller the same result types on both paths. Before each procedure call,
' the instance's own variables and images are merged with the shared ones held by m6Global and
' converted to the transport format. Results flow back into those variables, into m6Global's log
' text and into the "m6LoginResult" variable. LeerForm fills _DatosForm and can compute its panel
' layout, and PerfilK then prunes that same form by permission keys, so it depends on LeerForm
' having run first. Most remote calls are wrapped in an Esperar(True)/Esperar(False) pair so a
' listener can show a wait state.
Imports Newtonsoft.Json
Imports Dralefen.WCF

Class m6ConexiónDB
    ''' <summary>
    ''' Result codes compared with the ReturnValue the data layer sends back and written into
    ''' "m6LoginResult". Members take implicit values from 0 upward (OK = 0, Error_Token_Expirado =
    ''' 11, Error_Token_Erroneo = 12), so inserting or reordering members changes the numbers being
    ''' matched.
    ''' </summary>
    Private Enum eLoginReturn
        OK
        Reset_Reiniciar
        Reset_Intentos
        Reset_Caducidad
        Error_Login
        Error_Longitud
        Error_Complejidad
        Error_Historial
        Error_Desconocido
        Error_SQL
        Error_Inactivo
        Error_Token_Expirado
        Error_Token_Erroneo
        Error_Sesiones
    End Enum

    ''' <summary>
    ''' Raised with True just before a blocking database or service call and with False after it.
    ''' Callers rely on the two arriving in pairs, which is why some methods below guard or
    ''' duplicate their conditions around it.
    ''' </summary>
    Friend Event Esperar(ByVal l As Boolean)
    ''' <summary>
    ''' Default row height, in the same units as the Tamano-based heights, for an ordinary one-line
    ''' control in the layout estimates.
    ''' </summary>
    Private Const kHeight As Integer = 36
    ''' <summary>
    ''' Per-instance named image streams. ImageSet writes them, and VarsImageToDatos/VarsImageToWCF
    ''' send them, with priority over m6Global.Images entries of the same name.
    ''' </summary>
    Private ReadOnly _Images As List(Of m6Images)
    ''' <summary>
    ''' Per-instance name/value variables, sent with every procedure call ahead of the link and
    ''' global variables. The field is ReadOnly, but the list contents change through VariableSet
    ''' and through the Variables property.
    ''' </summary>
    Private ReadOnly _Variables As List(Of m6Variables)

    ''' <summary>
    ''' Shared context supplying connection data, token, user, profile, keys, global variables and
    ''' the log buffer that every call here appends to.
    ''' </summary>
    Private ReadOnly _M6Global As m6Global
    ''' <summary>
    ''' Starts as an empty DatosForm so Acciones, Controles and Panels can be read before any
    ''' LeerForm. LeerForm replaces it, and LeerFormPanelsAuto and PerfilK change it in place.
    ''' </summary>
    Private _DatosForm As Datos.Datos.DatosForm = New Datos.Datos.DatosForm()
    ''' <summary>
    ''' Chooses the target database for procedure, SQL and key calls: m6BDDMotor when True, m6BDD
    ''' when False. The form-definition reads and ActualServer ignore it and always use m6BDD.
    ''' </summary>
    Private _M6 As Boolean
    ''''''''''''''''''''''''''''''''''''''''''
    ' Rutinas Conexión con BBDD '
    ''''''''''''''''''''''''''''''''''''''''''
    Friend ReadOnly Property Variables As List(Of m6Variables)
        Get
            ' Returns the live list, so additions made through it bypass the empty-value and
            ' removal rules of VariableSet.
            Return _Variables
        End Get
    End Property
    Friend ReadOnly Property M6Global As m6Global
        Get
            Return _M6Global
        End Get
    End Property
    Friend ReadOnly Property DatosForm As Datos.Datos.DatosForm
        Get
            Return _DatosForm
        End Get
    End Property
    ''' <summary>
    ''' Changing this redirects every later procedure call to the other database. Nothing is
    ''' reloaded.
    ''' </summary>
    Friend WriteOnly Property M6 As Boolean
        Set(ByVal value As Boolean)
            _M6 = value
        End Set
    End Property
    ''' <summary>
    ''' Only the two lists are created here. _DatosForm keeps its field initializer until LeerForm
    ''' is called.
    ''' </summary>
    Friend Sub New(ByVal oGlobal_Value As m6Global, ByVal lM6_Value As Boolean)
        _Images = New List(Of m6Images)()
        _Variables = New List(Of m6Variables)()
        _M6Global = oGlobal_Value
        _M6 = lM6_Value

    End Sub

    ''' <summary>
    ''' User maintenance through the Rutinas.LOG channel. nAcción 1 creates the user and stores the
    ''' generated password in the global variable named by sPasswordVar, succeeding when the
    ''' password is non-empty. 2 deletes the user and succeeds when the call returns 0. 3 sets the
    ''' mail and returns True without checking the outcome. 0 or any other value does nothing and
    ''' returns True.
    ''' </summary>
    Friend Function AcciónLogin(ByVal nAcción As Integer, ByVal sUser As String, ByVal sMail As String, ByVal sPasswordVar As String) As Boolean
        Dim lOK As Boolean = True
        ' The LOG channel must be opened before any Rutinas.LOG call. Every branch of the Select
        ' falls through to the single Close below.
        Rutinas.LOGOpen()
        Select Case nAcción
            Case 1
                Dim sPassWord As String = Rutinas.LOG.CrearUsuario(_M6Global.m6TokenLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, sUser, sMail)
                ' Written to m6Global rather than to this instance's list, so the password is
                ' visible to other users of the shared context.
                _M6Global.VariableSet(sPasswordVar, sPassWord)
                lOK = Not String.IsNullOrEmpty(sPassWord)
            Case 2
                lOK = Rutinas.LOG.BorrarUsuario(_M6Global.m6TokenLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, sUser) = 0
            Case 3
                Rutinas.LOG.SetMailUsuario(_M6Global.m6TokenLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, sUser, sMail)
            Case 0

        End Select
        Rutinas.LOG.Close()
        Return lOK

    End Function

    ''' <summary>
    ''' Executes an updating stored procedure and returns its ReturnValue, or -1 after an
    ''' informational message when no procedure name is given. One optional output variable comes
    ''' back and is copied into the local variables.
    ''' </summary>
    Friend Function ActualizarBDD(ByVal sProcedure As String) As Integer
        If String.IsNullOrEmpty(sProcedure) Then
            ' "N/I" is a message key resolved by m6Global.LeerMensaje. The text shown depends on
            ' its message table.
            MsgBox(_M6Global.LeerMensaje("N/I"), vbOKOnly + vbInformation)
            Return -1
        End If
        ' Only the service path sends m6Token. The direct path passes the login database and
        ' connection data instead.
        If Rutinas.Cloud Then
            RaiseEvent Esperar(True)
            Rutinas.WCFOpen()
            ' Variables and images are merged and formatted freshly on each call, so any
            ' VariableSet or ImageSet done earlier is included.
            Dim Result As WCF.DatosBDD = Rutinas.WCF.ActualizarBDD(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToWCF(), VarsImageToWCF(), _M6Global.LogDB)
            Rutinas.WCF.Close()
            RaiseEvent Esperar(False)
            ' lBorrar False means an empty returned value does not delete the variable. An
            ' existing entry becomes a single space, and a missing entry is added with an empty
            ' value.
            If Not String.IsNullOrEmpty(Result.Variable) Then VariableSet(Result.Variable, Result.Valor, False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            ' Reset to "0" on every call so an earlier error code does not outlive a successful
            ' call. The error branch below may overwrite it.
            _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                ' Rutinas.LogOutToken suppresses the message box but not the rest of the error
                ' handling.
                If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                ' When the procedure reported its login result through the output variable, it is
                ' mirrored to the global variable, replacing the "0" written just above. This
                ' happens only when an error message came back.
                If Result.Variable = "m6LoginResult" Then _M6Global.VariableSet(Result.Variable, Result.Valor)
            End If
            Return Result.ReturnValue
        Else
            RaiseEvent Esperar(True)
            ' Same flow as the service branch without opening a service channel. The result type
            ' comes from Datos.Datos instead of WCF.
            Dim Result As Datos.Datos.DatosBDD = Datos.Datos.ActualizarBDD(_M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToDatos, VarsImageToDatos, _M6Global.LogDB)
            RaiseEvent Esperar(False)
            If Not String.IsNullOrEmpty(Result.Variable) Then VariableSet(Result.Variable, Result.Valor, False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                If Result.Variable = "m6LoginResult" Then _M6Global.VariableSet(Result.Variable, Result.Valor)
            End If
            Return Result.ReturnValue
        End If
    End Function
    ''' <summary>
    ''' Returns whatever HelpServer reports for the configured primary/failover pair. It always uses
    ''' m6BDD, sends no token and raises no Esperar events.
    ''' </summary>
    Friend Function ActualServer() As String
        If Rutinas.Cloud Then
            Rutinas.WCFOpen()
            Dim Result As String = Rutinas.WCF.HelpServer(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD)
            Rutinas.WCF.Close()
            Return Result
        Else
            Return Datos.Datos.HelpServer(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD)
        End If
    End Function
    ''' <summary>
    ''' Runs a procedure and returns its whole result set. An empty name, or a result with no Table,
    ''' gives a new empty DataSet rather than Nothing. No images are sent, since an empty image
    ''' collection is passed.
    ''' </summary>
    Friend Function DeSPaDataset(ByVal sProcedure As String) As DataSet
        Dim oDs As New DataSet
        If Not String.IsNullOrEmpty(sProcedure) Then
            If Rutinas.Cloud Then
                RaiseEvent Esperar(True)
                Rutinas.WCFOpen()
                Dim Result As WCF.DatosTable = Rutinas.WCF.DeSPaTable(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToWCF(), New ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage), _M6Global.LogDB)
                Rutinas.WCF.Close()
                RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    ' Only the token codes 11 and 12 are written into "m6LoginResult", using the
                    ' ToString text of ReturnValue. Any other error code leaves the "0" set above.
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    ' The Table member of the result carries a DataSet, which is returned as it
                    ' is, with all its tables.
                    oDs = Result.Table
                End If
            Else
                RaiseEvent Esperar(True)
                Dim Result As Datos.Datos.DatosTable = Datos.Datos.DeSPaTable(_M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToDatos, New List(Of Datos.Datos.VariableImage), _M6Global.LogDB)
                RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    oDs = Result.Table
                End If
            End If
        End If
        Return oDs
    End Function
    ''' <summary>
    ''' Runs a procedure and returns only its first table, renamed to the procedure name. The result
    ''' is never Nothing: an empty name or missing result gives an empty table that still carries
    ''' that name. Images are sent only when lImages is True.
    ''' </summary>
    Friend Function DeSPaTable(ByVal sProcedure As String, Optional ByVal lImages As Boolean = False) As DataTable
        Dim Dt As DataTable = New DataTable()
        If Not String.IsNullOrEmpty(sProcedure) Then
            If Rutinas.Cloud Then
                Dim oIma As ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage)
                If lImages Then oIma = VarsImageToWCF() Else oIma = New ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage)
                ' Procedures containing "_M6CT_" or starting with one of these prefixes run
                ' without the wait event. The matches are case-sensitive ("usm6CheckListSEL_"
                ' differs from "usM6..."), and the same test is repeated after the call so True
                ' and False stay paired.
                If Not sProcedure.Contains("_M6CT_") And Not sProcedure.StartsWith("usM6ACT_") And Not sProcedure.StartsWith("usm6CheckListSEL_") And Not sProcedure.StartsWith("usM6LCK_") And Not sProcedure.StartsWith("usM6CTI_") And Not sProcedure.StartsWith("usM6CTU_") Then RaiseEvent Esperar(True)
                Rutinas.WCFOpen()
                Dim Result As WCF.DatosTable = Rutinas.WCF.DeSPaTable(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToWCF(), oIma, _M6Global.LogDB)
                Rutinas.WCF.Close()
                ' Must stay identical to the test before the call, or a listener receives an
                ' unmatched Esperar.
                If Not sProcedure.Contains("_M6CT_") And Not sProcedure.StartsWith("usM6ACT_") And Not sProcedure.StartsWith("usm6CheckListSEL_") And Not sProcedure.StartsWith("usM6LCK_") And Not sProcedure.StartsWith("usM6CTI_") And Not sProcedure.StartsWith("usM6CTU_") Then RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    ' Extra tables in the result are dropped. Only index 0 is returned.
                    If Result.Table.Tables.Count > 0 Then Dt = Result.Table.Tables(0)
                End If
                If Not IsNothing(Result.Table) Then
                    ' Clearing the collection detaches the chosen table from the result DataSet
                    ' before it is renamed and handed out, and releases the other tables.
                    Result.Table.Tables.Clear()
                    Result.Table = Nothing
                End If
            Else
                Dim oIma As List(Of Datos.Datos.VariableImage)
                If lImages Then oIma = VarsImageToDatos() Else oIma = New List(Of Datos.Datos.VariableImage)
                ' Same skip rule as the service branch. The two tests in this branch must also
                ' match.
                If Not sProcedure.Contains("_M6CT_") And Not sProcedure.StartsWith("usM6ACT_") And Not sProcedure.StartsWith("usm6CheckListSEL_") And Not sProcedure.StartsWith("usM6LCK_") And Not sProcedure.StartsWith("usM6CTI_") And Not sProcedure.StartsWith("usM6CTU_") Then RaiseEvent Esperar(True)
                Dim Result As Datos.Datos.DatosTable = Datos.Datos.DeSPaTable(_M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToDatos(), oIma, _M6Global.LogDB)
                If Not sProcedure.Contains("_M6CT_") And Not sProcedure.StartsWith("usM6ACT_") And Not sProcedure.StartsWith("usm6CheckListSEL_") And Not sProcedure.StartsWith("usM6LCK_") And Not sProcedure.StartsWith("usM6CTI_") And Not sProcedure.StartsWith("usM6CTU_") Then RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    If Result.Table.Tables.Count > 0 Then Dt = Result.Table.Tables(0)
                End If
                If Not IsNothing(Result.Table) Then
                    Result.Table.Tables.Clear()
                    Result.Table = Nothing
                End If
            End If
        End If
        ' Renaming lets callers tell tables apart by procedure name, even when the table is empty.
        Dt.TableName = sProcedure
        Return Dt
    End Function
    ''' <summary>
    ''' Runs SQL text through the data layer. Unlike DeSPaTable, it returns Nothing when sSql is
    ''' empty or no table comes back, and a returned table is named after the SQL text itself. The
    ''' direct path also passes m6Token here.
    ''' </summary>
    Friend Function DeSQLaTable(ByVal sSql As String) As DataTable
        Dim Dt As DataTable = Nothing
        If Not String.IsNullOrEmpty(sSql) Then
            If Rutinas.Cloud Then
                RaiseEvent Esperar(True)
                Rutinas.WCFOpen()
                Dim Result As DatosTable = Rutinas.WCF.DeSQLaTable(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sSql, VarsToWCF(), New ObjectModel.ObservableCollection(Of VariableImage), _M6Global.LogDB)
                Rutinas.WCF.Close()
                RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    ' Only a non-empty result is renamed, and tables are cleared whether or not
                    ' one was taken.
                    If Result.Table.Tables.Count > 0 Then
                        Dt = Result.Table.Tables(0)
                        Dt.TableName = sSql
                    End If
                    Result.Table.Tables.Clear()
                    Result.Table = Nothing
                End If
            Else
                RaiseEvent Esperar(True)
                Dim Result As Datos.Datos.DatosTable = Datos.Datos.DeSQLaTable(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sSql, VarsToDatos, New List(Of Datos.Datos.VariableImage), _M6Global.LogDB)
                RaiseEvent Esperar(False)
                If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
                _M6Global.VariableSet("m6LoginResult", CStr(eLoginReturn.OK))
                If Not String.IsNullOrEmpty(Result.MsgError) Then
                    If Not Rutinas.LogOutToken Then MsgBox(Result.MsgError, vbOKOnly + vbInformation)
                    If Result.ReturnValue = eLoginReturn.Error_Token_Erroneo Or Result.ReturnValue = eLoginReturn.Error_Token_Expirado Then _M6Global.VariableSet("m6LoginResult", Result.ReturnValue.ToString)
                End If
                If Not IsNothing(Result.Table) Then
                    If Result.Table.Tables.Count > 0 Then
                        Dt = Result.Table.Tables(0)
                        Dt.TableName = sSql
                    End If
                    Result.Table.Tables.Clear()
                    Result.Table = Nothing
                End If
            End If
        End If
        Return Dt
    End Function
    ''' <summary>
    ''' Builds a lock code from the first row of a procedure result: the first column, a "·", then
    ''' the other columns joined by "·". For example, a row (17, "A", 5) gives "17·A·5", and a
    ''' single-column row (17) gives "17·" with a trailing separator. No rows, or any conversion
    ''' error, gives an empty string.
    ''' </summary>
    Friend Function CódigoLock(ByVal sObjetoDB As String) As String
        Dim sCódigoLock As String = ""
        Dim sCódigo As String = ""
        Dim sValores As String = ""
        ' This goes through DeSPaTable, so the wait-event skip rule by procedure name applies to
        ' lock procedures too.
        Dim Dt As DataTable = DeSPaTable(sObjetoDB)
        If Dt.Rows.Count > 0 Then
            Try
                Dim R As DataRow = Dt.Rows(0)
                For Each oColumna As DataColumn In Dt.Columns
                    If oColumna.Ordinal = 0 Then
                        sCódigo = R.Item(0)
                    Else
                        ' The separator is added only once sValores already has content, so the
                        ' values are joined without a leading "·".
                        sValores &= CStr(IIf(String.IsNullOrEmpty(sValores), "", "·")) & CStr(R.Item(oColumna.Ordinal))
                    End If
                Next
                sCódigoLock = sCódigo & "·" & sValores
            Catch ex As Exception
            End Try
        End If
        Return sCódigoLock
    End Function
    ''' <summary>
    ''' Estimates the height of the sub-form nForm shown inside an m6DataR control. Visible controls
    ''' are grouped into lines, each line takes the tallest control in it, and 10 is added per line
    ''' after the first. For example, lines of 36 and 50 give Count 1 and 86 + 10 = 96. Each call
    ''' fetches the controls again through LeerFormControls, with its own Esperar pair.
    ''' </summary>
    Private Function DataRLins(ByVal nForm As Integer) As Integer
        Dim nPanel As New PanelLabel
        Dim nHeigh As Integer = 0
        Dim lEnd As Boolean = False
        For Each dC As Datos.Datos.Control In LeerFormControls(nForm)
            If dC.Visible Then
                Select Case dC.Tipo
                    Case "m6Text"
                        nHeigh = Math.Max(nHeigh, kHeight)
                        ' Padding with 20 separators ensures Split yields at least fields 1 and 2
                        ' even when Parametros has fewer fields or is empty.
                        Dim sParams As String = dC.Parametros & "····················"
                        ' An m6Text with a non-empty field 1 and a field 2 of "0" or empty ends
                        ' the current line after itself, like NewLine.
                        If Not String.IsNullOrEmpty(sParams.Split("·")(1)) Then
                            If sParams.Split("·")(2) = "0" Or String.IsNullOrEmpty(sParams.Split("·")(2)) Then lEnd = True
                        End If
                    Case "m6Picture"
                        nHeigh = Math.Max(nHeigh, dC.Tamano)
                    Case "m6Graph"
                        ' Graph height grows 14 per Tamano unit over a base of 28. Tamano 4 gives
                        ' 84.
                        nHeigh = Math.Max(nHeigh, 28 + dC.Tamano * 14)
                    ' These types take no vertical space.
                    Case "m6WebRequest", "m6MensajeM6"
                    Case Else
                        nHeigh = Math.Max(nHeigh, kHeight)
                End Select
            End If
            ' NewLine is honoured even for invisible controls, so hiding a control does not merge
            ' its line with the next one.
            If dC.NewLine Or lEnd Then
                ' Count counts line breaks after the first non-empty line, which is what the
                ' 10-unit gaps are charged for.
                If nPanel.Lines > 0 Then nPanel.Count += 1
                nPanel.Lines += nHeigh
                lEnd = False
                nHeigh = 0
            End If
        Next
        ' Adds the last line, which has no terminating NewLine.
        nPanel.Lines += nHeigh
        If nPanel.Lines > 0 Then nPanel.Lines += 10 * nPanel.Count
        Return nPanel.Lines
    End Function

    ''' <summary>
    ''' Replaces the stream of the first image with this name, or appends a new entry. Names are not
    ''' otherwise deduplicated.
    ''' </summary>
    Friend Sub ImageSet(ByVal sVariable As String, ByVal oValor As IO.MemoryStream)
        Dim lFound As Boolean = False
        For Each mI In _Images
            If mI.Variable = sVariable Then
                lFound = True
                mI.Valor = oValor
                Exit For
            End If
        Next
        If Not lFound Then _Images.Add(New m6Images(sVariable, oValor))
    End Sub
    ''' <summary>
    ''' Loads the definition of form nForm into _DatosForm, passing language, profile, user, model,
    ''' the local "Empresa" variable and the permission keys. Any exception is swallowed, leaving
    ''' _DatosForm as it was: the previous form or the initial empty one. Automatic panel layout
    ''' follows for qualifying forms.
    ''' </summary>
    Friend Sub LeerForm(ByVal nForm As Integer)
        RaiseEvent Esperar(True)
        Try
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                ' The service types are converted into Datos types by JSON round-trip, so the rest
                ' of the class works with one model.
                _DatosForm = ToDatosForm(Rutinas.WCF.LeerForm2(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6User, _M6Global.m6Modelo, _M6Global.DescripcionPerfil, VariableGet("Empresa"), ToWCFClaves(_M6Global.Claves)))
                Rutinas.WCF.Close()
            Else
                _DatosForm = Datos.Datos.LeerForm2(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6User, _M6Global.m6Modelo, _M6Global.DescripcionPerfil, VariableGet("Empresa"), _M6Global.Claves)
            End If
        Catch ex As Exception
        End Try
        Try
            ' Layout runs only when the form asks for AutoPanels and its Tipo occurs in the letter
            ' set "MPINZLGBJ". A layout exception is swallowed separately, so the loaded form is
            ' kept even if panel calculation fails.
            If _DatosForm.Form.AutoPanels And Not "MPINZLGBJ".IndexOf(_DatosForm.Form.Tipo) = -1 Then LeerFormPanelsAuto()
        Catch ex As Exception
        End Try
        RaiseEvent Esperar(False)
    End Sub
    ''' <summary>
    ''' Returns the action list of a form without touching _DatosForm. The Finally keeps the Esperar
    ''' pair intact, but an exception still reaches the caller, unlike LeerForm and
    ''' LeerFormControls.
    ''' </summary>
    Friend Function LeerFormAcciones(ByVal nForm As Integer) As List(Of Datos.Datos.Accion)
        RaiseEvent Esperar(True)
        Try
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                LeerFormAcciones = ToDatosAcciones(Rutinas.WCF.LeerFormAcciones(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo))
                Rutinas.WCF.Close()
            Else
                LeerFormAcciones = Datos.Datos.LeerFormAcciones(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo)
            End If
        Finally
            RaiseEvent Esperar(False)
        End Try
    End Function
    ''' <summary>
    ''' Returns the control list of a form, or Nothing if the read throws, because the result is
    ''' preset to Nothing and the exception is swallowed.
    ''' </summary>
    Friend Function LeerFormControls(ByVal nForm As Integer) As List(Of Datos.Datos.Control)
        LeerFormControls = Nothing
        RaiseEvent Esperar(True)
        Try
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                LeerFormControls = ToDatosControles(Rutinas.WCF.LeerFormControles(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo))
                Rutinas.WCF.Close()
            Else
                LeerFormControls = Datos.Datos.LeerFormControles(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo)
            End If
        Catch ex As Exception
        End Try
        RaiseEvent Esperar(False)
    End Function
    ''' <summary>
    ''' Like LeerFormAcciones, but the options depend also on the user and the local "Empresa"
    ''' variable.
    ''' </summary>
    Friend Function LeerFormOpciones(ByVal nForm As Integer) As List(Of Datos.Datos.Opcion)
        RaiseEvent Esperar(True)
        Try
            If Rutinas.Cloud Then
                Rutinas.WCFOpen()
                LeerFormOpciones = ToDatosOpciones(Rutinas.WCF.LeerFormOpciones2(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo, _M6Global.m6User, VariableGet("Empresa")))
                Rutinas.WCF.Close()
            Else
                LeerFormOpciones = Datos.Datos.LeerFormOpciones2(_M6Global.m6ServerSQL, _M6Global.m6Failover, _M6Global.m6BDD, nForm, _M6Global.m6Idioma, _M6Global.m6Perfil, _M6Global.m6Modelo, _M6Global.m6User, VariableGet("Empresa"))
            End If
        Finally
            RaiseEvent Esperar(False)
        End Try
    End Function

    ''' <summary>
    ''' Computes panel geometry from the order of _DatosForm.Controles. Each m6Label opens a panel
    ''' and each visible, enabled m6Divisor moves to a new column. Small controls contribute row
    ''' heights to Lines, and tall block controls add to Lines0, setting Heigh0 when their size is
    ''' open (Tamano 0). The panels are then stacked per column into _DatosForm.Panels.
    ''' </summary>
    Friend Sub LeerFormPanelsAuto()
        Dim oPanels As New List(Of PanelLabel)
        ' ID 0 means no panel has started yet. -1 marks controls that appear before any label, so
        ' they still form a panel that gets emitted.
        Dim oPanel As New PanelLabel
        Dim nHeigh As Integer = 0
        Dim lEndLine As Boolean = False
        Dim nColumn As Integer = 0
        For Each dC As Datos.Datos.Control In _DatosForm.Controles
            Select Case dC.Tipo
                Case "m6Label"
                    ' A label closes the current panel only if it has an ID, so a leading label
                    ' does not produce an empty panel.
                    If oPanel.ID <> 0 Then
                        oPanel.Lines += nHeigh
                        oPanels.Add(oPanel)
                        If nHeigh > 0 Then oPanel.Count += 1
                        ' The new panel stays in the current column. Only divisors advance
                        ' nColumn.
                        oPanel = New PanelLabel With {.Column = nColumn}
                        nHeigh = 0
                        lEndLine = False
                    End If
                    oPanel.ID = dC.ID
                    ' The panel starts with the label's visibility. Any visible content control
                    ' later forces it visible.
                    oPanel.Visible = dC.Visible
                Case "m6Divisor"
                    ' Hidden or disabled divisors are ignored entirely and do not split columns.
                    If dC.Visible And dC.Enabled Then
                        nColumn += 1
                        oPanel.Lines += nHeigh
                        oPanels.Add(oPanel)
                        If nHeigh > 0 Then oPanel.Count += 1
                        oPanel = New PanelLabel With {.Column = nColumn}
                        nHeigh = 0
                        lEndLine = False
                    End If
                Case Else
                    If oPanel.ID = 0 Then oPanel.ID = -1
                    If dC.Visible Then
                        oPanel.Visible = True
                        Select Case dC.Tipo
                            Case "m6Html"
                                Dim sParams As String = dC.Parametros & "····················"
                                ' The height of an m6Html control is taken from field 1 of its
                                ' parameters. An empty or non-numeric field makes CInt throw,
                                ' which ends the layout and is absorbed by LeerForm.
                                nHeigh = Math.Max(nHeigh, CInt(sParams.Split("·")(1)))
                            Case "m6Text"
                                ' Text controls wider than 75 are treated as two-line boxes of
                                ' height 78. Otherwise they use the default 36.
                                nHeigh = Math.Max(nHeigh, CInt(IIf(dC.Tamano > 75, 78, kHeight)))
                                Dim sParams As String = dC.Parametros & "····················"
                                If Not String.IsNullOrEmpty(sParams.Split("·")(1)) Then
                                    ' Sets NewLine on the control itself, so the change persists
                                    ' in _DatosForm for whatever renders the form afterwards.
                                    If sParams.Split("·")(2) = "0" Or String.IsNullOrEmpty(sParams.Split("·")(2)) Then dC.NewLine = True
                                End If
                            Case "m6CrossGrid"
                                If dC.Tamano = 0 Then
                                    ' Cross-grid height is 24 plus field 1 of Parametros times a
                                    ' per-row height: 4 when Tamano is 0, Tamano otherwise. For
                                    ' example, field 1 = 3 and Tamano 20 give 84. Parametros is
                                    ' not padded here, so it needs at least two fields.
                                    oPanel.Lines0 += 24 + (CInt(dC.Parametros.Split("·")(1)) * 4)
                                    oPanel.Heigh0 = True
                                Else
                                    oPanel.Lines0 += 24 + (CInt(dC.Parametros.Split("·")(1)) * dC.Tamano)
                                End If
                                ' Block controls end the current row so the following controls
                                ' start below them.
                                lEndLine = True
                            Case "m6Grid"
                                If dC.Tamano = 0 Then
                                    oPanel.Lines0 += 146
                                    oPanel.Heigh0 = True
                                Else
                                    ' Fixed grid height: 58 plus 22 per row for Tamano + 1 rows.
                                    ' Tamano 5 gives 58 + 132 = 190.
                                    oPanel.Lines0 += 58 + (22 * (dC.Tamano + 1))
                                End If
                                lEndLine = True
                            Case "m6DataR"
                                If dC.Tamano = 0 Then
                                    ' The data-repeater height adds the sub-form estimate from
                                    ' DataRLins (another server read), 32, and either 112 or 28
                                    ' per row for Tamano + 1 rows. For example, 96 + 32 + 112 =
                                    ' 240 when Tamano is 0.
                                    oPanel.Lines0 += DataRLins(dC.FormD) + 32 + 112
                                    oPanel.Heigh0 = True
                                Else
                                    oPanel.Lines0 += DataRLins(dC.FormD) + 32 + (28 * (dC.Tamano + 1))
                                End If
                                lEndLine = True
                            Case "m6FreeGrid"
                                If dC.Tamano = 0 Then
                                    oPanel.Lines0 += 80
                                    oPanel.Heigh0 = True
                                Else
                                    ' A free grid with a set size takes 20 per row for Tamano + 1
                                    ' rows.
                                    oPanel.Lines0 += 20 * (dC.Tamano + 1)
                                End If
                                lEndLine = True
                            Case "m6Gantt"
                                oPanel.Lines0 += 144
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6Draw"
                                oPanel.Lines0 += 144
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6Mapa"
                                ' The map uses Tamano directly as its height but is still flagged
                                ' as open-height.
                                oPanel.Lines0 += dC.Tamano
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6Pdf"
                                oPanel.Lines0 += 144
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6Schedulle"
                                oPanel.Lines0 += 180
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6DropPanel"
                                oPanel.Lines0 += 144
                                oPanel.Heigh0 = True
                                lEndLine = True
                            Case "m6Calendar"
                                nHeigh = Math.Max(nHeigh, 150)
                            Case "m6CalendarA"
                                nHeigh = Math.Max(nHeigh, 300)
                            Case "m6Picture"
                                nHeigh = Math.Max(nHeigh, dC.Tamano)
                            Case "m6Graph"
                                ' A graph without a size becomes an open-height block. With a
                                ' size, it sits in a normal row at 28 + 14·Tamano.
                                If dC.Tamano = 0 Then
                                    oPanel.Lines0 += 144
                                    oPanel.Heigh0 = True
                                    lEndLine = True
                                Else
                                    nHeigh = Math.Max(nHeigh, 28 + dC.Tamano * 14)
                                End If
                            Case "m6EditGrid"
                                If dC.Tamano = 0 Then
                                    oPanel.Lines0 += 122
                                    oPanel.Heigh0 = True
                                Else
                                    ' Editable grid height is 34 plus 22 per row for Tamano + 1
                                    ' rows. Tamano 3 gives 34 + 88 = 122, the same as the
                                    ' open-size default.
                                    oPanel.Lines0 += 34 + (22 * (dC.Tamano + 1))
                                End If
                                lEndLine = True
                            ' These types take no space and do not end a row.
                            Case "m6WebRequest", "m6MensajeM6", "m6DataColumn"
                            Case Else
                                nHeigh = Math.Max(nHeigh, kHeight)
                        End Select
                    End If
                    ' Closing a row after a block control charges the row height, counts a gap
                    ' only if the row had height, and counts the block in Count0 for its own
                    ' 10-unit spacing.
                    If lEndLine Then
                        If nHeigh > 0 Then oPanel.Count += 1
                        oPanel.Lines += nHeigh
                        lEndLine = False
                        nHeigh = 0
                        oPanel.Count0 += 1
                        lEndLine = False
                    ElseIf dC.NewLine Then
                        If nHeigh > 0 Then oPanel.Count += 1
                        oPanel.Lines += nHeigh
                        lEndLine = False
                        nHeigh = 0
                    End If
            End Select
        Next
        ' Flushes the last open row and adds the final panel if any control or label gave it an
        ' ID.
        oPanel.Lines += nHeigh
        If nHeigh > 0 Then oPanel.Count += 1
        If oPanel.ID <> 0 Then oPanels.Add(oPanel)
        ' Panels from the loaded definition are discarded and rebuilt, even when nothing
        ' qualifies.
        _DatosForm.Panels.Clear()
        If oPanels.Count > 0 Then
            ' Columns are numbered 0..nColumn, and Columns stores the last index rather than the
            ' count. One divisor gives nColumn 1 and two columns.
            For j = 0 To nColumn
                Dim nRow As Integer = 0
                For Each oPanel In oPanels.Where(Function(f) f.Column = j)
                    Dim m6Panel As New Datos.Datos.Panel
                    ' Invisible panels get no 10-unit gap allowance but still carry their measured
                    ' Lines and Lines0.
                    If oPanel.Visible Then
                        m6Panel.Rows = 10 * oPanel.Count
                        m6Panel.Rows0 = 10 * oPanel.Count0
                    End If
                    m6Panel.Panel = oPanel.ID
                    m6Panel.Col = j
                    m6Panel.Columns = nColumn
                    m6Panel.Row = nRow
                    m6Panel.Rows += oPanel.Lines
                    m6Panel.Rows0 += oPanel.Lines0
                    m6Panel.Estado = oPanel.Estado
                    m6Panel.Visible = oPanel.Visible
                    m6Panel.IsHeigh0 = oPanel.Heigh0
                    _DatosForm.Panels.Add(m6Panel)
                    ' Panels in a column are stacked using Rows only, so Row does not include the
                    ' block heights kept in Rows0.
                    nRow += m6Panel.Rows
                Next
            Next
            oPanels.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Returns the database object of the first action of the loaded form whose name matches, or an
    ''' empty string when none does or no form is loaded.
    ''' </summary>
    Friend Function ObjetoDB(ByVal sAcción As String) As String
        ObjetoDB = ""
        For Each dA As Datos.Datos.Accion In _DatosForm.Acciones
            If dA.Accion = sAcción Then
                ObjetoDB = dA.ObjetoDB
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the image bytes produced by a procedure, or Nothing when no name is given. Unlike
    ''' the other procedure calls, it shows errors even when LogOutToken is set, leaves
    ''' "m6LoginResult" untouched and ignores any returned output variable.
    ''' </summary>
    Public Function ObtenerOutputImageSP(ByVal sProcedure As String) As Byte()
        ObtenerOutputImageSP = Nothing
        If String.IsNullOrEmpty(sProcedure) Then
            MsgBox(_M6Global.LeerMensaje("N/I"), vbOKOnly + vbInformation)
            Exit Function
        End If
        If Rutinas.Cloud Then
            RaiseEvent Esperar(True)
            Rutinas.WCFOpen()
            Dim Result As DatosBDD = Rutinas.WCF.ObtenerOutputImageSP(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToWCF(), _M6Global.LogDB)
            Rutinas.WCF.Close()
            RaiseEvent Esperar(False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                MsgBox(Result.MsgError, vbOKOnly + vbInformation)
            End If

            Return Result.Image
        Else
            RaiseEvent Esperar(True)
            Dim Result As Datos.Datos.DatosBDD = Datos.Datos.ObtenerOutputImageSP(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToDatos(), _M6Global.LogDB)
            RaiseEvent Esperar(False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                MsgBox(Result.MsgError, vbOKOnly + vbInformation)
            End If
            Return Result.Image
        End If
    End Function
    ''' <summary>
    ''' Returns the text output of a procedure, or an empty string when no name is given. Error
    ''' handling is the same as ObtenerOutputImageSP: the message is always shown and no
    ''' login-result bookkeeping is done.
    ''' </summary>
    Public Function ObtenerOutputSP(ByVal sProcedure As String) As String
        ObtenerOutputSP = ""
        If String.IsNullOrEmpty(sProcedure) Then
            MsgBox(_M6Global.LeerMensaje("N/I"), vbOKOnly + vbInformation)
            Exit Function
        End If
        If Rutinas.Cloud Then
            RaiseEvent Esperar(True)
            Rutinas.WCFOpen()
            Dim Result As DatosBDD = Rutinas.WCF.ObtenerOutputSP(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToWCF(), _M6Global.LogDB)
            Rutinas.WCF.Close()
            RaiseEvent Esperar(False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                MsgBox(Result.MsgError, vbOKOnly + vbInformation)
            End If
            Return Result.Valor
        Else
            RaiseEvent Esperar(True)
            Dim Result As Datos.Datos.DatosBDD = Datos.Datos.ObtenerOutputSP(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), sProcedure, VarsToDatos(), _M6Global.LogDB)
            RaiseEvent Esperar(False)
            If _M6Global.LogDB Then _M6Global.LogDBText &= Result.Log
            If Not String.IsNullOrEmpty(Result.MsgError) Then
                MsgBox(Result.MsgError, vbOKOnly + vbInformation)
            End If
            Return Result.Valor
        End If
    End Function
    ''' <summary>
    ''' Applies m6Global's permission keys to the loaded form. For each key, the actions, options
    ''' and controls it lists are checked with ValorK, and when that returns True the action or
    ''' option is removed and the control flags are overridden. lSóloAcciones limits the work to
    ''' actions. It operates on _DatosForm, so it must follow LeerForm, and each matched item costs
    ''' its own ValorK round trip.
    ''' </summary>
    Friend Sub PerfilK(Optional ByVal lSóloAcciones As Boolean = False)
        For Each c As Datos.Datos.Clave In _M6Global.Claves
            For Each sObjetoDB As String In c.ObjetosDB
                ' Find takes the first action with that database object, so duplicates further
                ' down are not removed for this entry.
                Dim oAccion As Datos.Datos.Accion = _DatosForm.Acciones.Find(Function(x) x.ObjetoDB = sObjetoDB)
                If Not IsNothing(oAccion) Then
                    If Rutinas.Cloud Then
                        Rutinas.WCFOpen()
                        If Rutinas.WCF.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then _DatosForm.Acciones.Remove(oAccion)
                        Rutinas.WCF.Close()
                    Else
                        If Datos.Datos.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then _DatosForm.Acciones.Remove(oAccion)
                    End If
                End If
            Next
            If Not lSóloAcciones Then
                For Each nOp As Integer In c.Opciones
                    Dim oOpcion As Datos.Datos.Opcion = _DatosForm.Opciones.Find(Function(x) x.ID = nOp)
                    If Not IsNothing(oOpcion) Then
                        If Rutinas.Cloud Then
                            Rutinas.WCFOpen()
                            If Rutinas.WCF.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then _DatosForm.Opciones.Remove(oOpcion)
                            Rutinas.WCF.Close()
                        Else
                            If Datos.Datos.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then _DatosForm.Opciones.Remove(oOpcion)
                        End If
                    End If
                Next
                For Each oCK As Datos.Datos.ControlK In c.Controls
                    Dim oControl As Datos.Datos.Control = _DatosForm.Controles.Find(Function(x) x.ID = oCK.ID)
                    If Not IsNothing(oControl) Then
                        If Rutinas.Cloud Then
                            Rutinas.WCFOpen()
                            If Rutinas.WCF.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then
                                ' Each control override is a three-way code: 0 leaves the flag as
                                ' loaded, 1 forces it True, and any other value forces it False.
                                Select Case oCK.Visible
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Visible = True
                                    Case Else ' N <>
                                        oControl.Visible = False
                                End Select
                                Select Case oCK.Enabled
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Enabled = True
                                    Case Else ' N <>
                                        oControl.Enabled = False
                                End Select
                                Select Case oCK.Obligatorio
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Obligatorio = True
                                    Case Else ' N <>
                                        oControl.Obligatorio = False
                                End Select
                                Select Case oCK.LogChange
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.LogChange = True
                                    Case Else ' N <>
                                        oControl.LogChange = False
                                End Select
                                ' For Click, only the "other" case has an effect: it sets FormD to
                                ' 0, clearing the form the control links to.
                                Select Case oCK.Click
                                    Case 0 ' N =
                                    Case 1 ' S =
                                    Case Else ' N <>
                                        oControl.FormD = 0
                                End Select
                            End If
                            Rutinas.WCF.Close()
                        Else
                            ' Same mapping as the service branch, evaluated through Datos.Datos
                            ' without opening a channel.
                            If Datos.Datos.ValorK(_M6Global.m6ServerSQL, _M6Global.m6Failover, IIf(_M6, _M6Global.m6BDDMotor, _M6Global.m6BDD), c.Clave, c.Valor) Then
                                Select Case oCK.Visible
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Visible = True
                                    Case Else ' N <>
                                        oControl.Visible = False
                                End Select
                                Select Case oCK.Enabled
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Enabled = True
                                    Case Else ' N <>
                                        oControl.Enabled = False
                                End Select
                                Select Case oCK.Obligatorio
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.Obligatorio = True
                                    Case Else ' N <>
                                        oControl.Obligatorio = False
                                End Select
                                Select Case oCK.LogChange
                                    Case 0 ' N =
                                    Case 1 ' S =
                                        oControl.LogChange = True
                                    Case Else ' N <>
                                        oControl.LogChange = False
                                End Select
                                Select Case oCK.Click
                                    Case 0 ' N =
                                    Case 1 ' S =
                                    Case Else ' N <>
                                        oControl.FormD = 0
                                End Select
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts by JSON round-trip, matching properties by name. Properties with no counterpart are
    ''' dropped, and a Nothing input serializes to null and comes back as Nothing.
    ''' </summary>
    Private Function ToDatosAcciones(ByVal A As ObjectModel.ObservableCollection(Of WCF.Accion)) As List(Of Datos.Datos.Accion)
        Return JsonConvert.DeserializeObject(Of List(Of Datos.Datos.Accion))(JsonConvert.SerializeObject(A))
    End Function
    Private Function ToDatosControles(ByVal A As ObjectModel.ObservableCollection(Of WCF.Control)) As List(Of Datos.Datos.Control)
        Return JsonConvert.DeserializeObject(Of List(Of Datos.Datos.Control))(JsonConvert.SerializeObject(A))
    End Function
    Private Function ToDatosForm(ByVal A As WCF.DatosForm) As Datos.Datos.DatosForm
        Return JsonConvert.DeserializeObject(Of Datos.Datos.DatosForm)(JsonConvert.SerializeObject(A))
    End Function
    Private Function ToDatosOpciones(ByVal A As ObjectModel.ObservableCollection(Of WCF.Opcion)) As List(Of Datos.Datos.Opcion)
        Return JsonConvert.DeserializeObject(Of List(Of Datos.Datos.Opcion))(JsonConvert.SerializeObject(A))
    End Function
    ''' <summary>
    ''' Same round-trip in the opposite direction, producing the service's key type for LeerForm2.
    ''' </summary>
    Private Function ToWCFClaves(ByVal A As List(Of Datos.Datos.Clave)) As ObjectModel.ObservableCollection(Of WCF.Clave)
        Return JsonConvert.DeserializeObject(Of ObjectModel.ObservableCollection(Of WCF.Clave))(JsonConvert.SerializeObject(A))
    End Function

    ''' <summary>
    ''' Returns the value of the first variable with this name, or an empty string when it is
    ''' absent, so a missing variable and an empty one look the same.
    ''' </summary>
    Friend Function VariableGet(ByVal sVariable As String) As String
        VariableGet = ""
        For Each mV In _Variables
            If mV.Variable = sVariable Then
                VariableGet = mV.Valor
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Nothing is treated as an empty string. For an existing name, an empty value deletes the
    ''' entry when lBorrar is set and otherwise stores a single space, and any other value
    ''' overwrites. A missing name is added unless the value is empty and lBorrar is set, so a new
    ''' empty variable is stored as "" rather than " ".
    ''' </summary>
    Friend Sub VariableSet(ByVal sVariable As String, ByVal sValor As String, Optional ByVal lBorrar As Boolean = False)
        Dim lFound As Boolean = False
        If IsNothing(sValor) Then sValor = ""
        For Each mV In _Variables
            If mV.Variable = sVariable Then
                If String.IsNullOrEmpty(sValor) Then
                    If lBorrar Then
                        ' Removing inside For Each works only because Exit For follows before the
                        ' enumerator advances.
                        _Variables.Remove(mV)
                    Else
                        ' The single space is not empty to String.IsNullOrEmpty, so the merge in
                        ' VarsToDatos/VarsToWCF will not fall back to a link or global value for a
                        ' cleared variable.
                        mV.Valor = " "
                    End If
                Else
                    mV.Valor = sValor
                End If
                lFound = True
                Exit For
            End If
        Next
        If Not lFound And ((Not String.IsNullOrEmpty(sValor)) Or Not lBorrar) Then _Variables.Add(New m6Variables(sVariable, sValor))
    End Sub
    ''' <summary>
    ''' Builds the image list for the direct path. Local images come first, a global image fills a
    ''' local entry only when its stream is Nothing, and global images without a local entry are
    ''' added by name only, without their stream.
    ''' </summary>
    Private Function VarsImageToDatos() As List(Of Datos.Datos.VariableImage)
        Dim oVariables As New List(Of Datos.Datos.VariableImage)
        For Each mI In _Images
            Dim dI As Datos.Datos.VariableImage = New Datos.Datos.VariableImage With {.Nombre = mI.Variable, .Valor = mI.Valor}
            oVariables.Add(dI)
        Next
        For Each oI In _M6Global.Images
            If oVariables.Exists(Function(z) z.Nombre = oI.Variable) Then
                Dim dI As Datos.Datos.VariableImage = oVariables.Find(Function(z) z.Nombre = oI.Variable)
                If IsNothing(dI.Valor) Then dI.Valor = oI.Valor
            Else
                Dim dI As Datos.Datos.VariableImage = New Datos.Datos.VariableImage With {.Nombre = oI.Variable}
                oVariables.Add(dI)
            End If
        Next
        Return oVariables
    End Function
    ''' <summary>
    ''' Same merge as VarsImageToDatos, producing the service's image type and wrapping it in the
    ''' ObservableCollection the contract uses.
    ''' </summary>
    Private Function VarsImageToWCF() As ObjectModel.ObservableCollection(Of WCF.VariableImage)
        Dim oVariables As New List(Of WCF.VariableImage)
        For Each mI In _Images
            Dim dI As WCF.VariableImage = New WCF.VariableImage With {.Nombre = mI.Variable, .Valor = mI.Valor}
            oVariables.Add(dI)
        Next
        For Each oI In _M6Global.Images
            If oVariables.Exists(Function(z) z.Nombre = oI.Variable) Then
                Dim dI As WCF.VariableImage = oVariables.Find(Function(z) z.Nombre = oI.Variable)
                If IsNothing(dI.Valor) Then dI.Valor = oI.Valor
            Else
                Dim dI As WCF.VariableImage = New WCF.VariableImage With {.Nombre = oI.Variable}
                oVariables.Add(dI)
            End If
        Next
        Return New ObjectModel.ObservableCollection(Of VariableImage)(oVariables)
    End Function
    ''' <summary>
    ''' Builds the variable list for the direct path in priority order: local variables, then
    ''' m6Global.VariablesLink, then m6Global.Variables. A later source only fills names that are
    ''' missing or have an empty value. Numeric values are normalised to the current culture, and
    ''' day/month date text is reformatted.
    ''' </summary>
    Private Function VarsToDatos() As List(Of Datos.Datos.Variable)
        Dim oVariables As New List(Of Datos.Datos.Variable)
        For Each mV In _Variables
            Dim dV As Datos.Datos.Variable = New Datos.Datos.Variable With {.Nombre = mV.Variable}
            If IsNumeric(mV.Valor) Then
                ' Dots become the current decimal separator and group separators are removed.
                ' Under a culture using "." for decimals and "," for groups, "1,234.5" becomes
                ' "1234.5".
                dV.Valor = mV.Valor.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator).Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
            ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                Try
                    If mV.Valor.Contains(" ") Then
                        ' Only the date part before the first space is reparsed. The text after
                        ' that space is appended unchanged and anything after a second space is
                        ' dropped.
                        dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                    Else
                        dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                    End If
                Catch ex As Exception
                    ' A value that IsDate accepted but CDate rejects is passed through unchanged.
                    dV.Valor = mV.Valor
                End Try
            Else
                dV.Valor = mV.Valor
            End If
            oVariables.Add(dV)
        Next
        For Each mV In _M6Global.VariablesLink
            If oVariables.Exists(Function(z) z.Nombre = mV.Variable) Then
                Dim dV As Datos.Datos.Variable = oVariables.Find(Function(z) z.Nombre = mV.Variable)
                ' A link variable replaces a local value only when that value is empty or Nothing.
                ' A single space from VariableSet counts as set.
                If String.IsNullOrEmpty(dV.Valor) Then
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator).Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                End If
            Else
                Dim dV As Datos.Datos.Variable = New Datos.Datos.Variable With {.Nombre = mV.Variable}
                If IsNumeric(mV.Valor) Then
                    dV.Valor = mV.Valor.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator).Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                    Try
                        If mV.Valor.Contains(" ") Then
                            dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                        Else
                            dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                        End If
                    Catch ex As Exception
                        dV.Valor = mV.Valor
                    End Try
                Else
                    dV.Valor = mV.Valor
                End If
                oVariables.Add(dV)
            End If
        Next
        ' Global variables come last, so they fill only the names still missing or empty after the
        ' local and link passes.
        For Each mV In _M6Global.Variables
            If oVariables.Exists(Function(z) z.Nombre = mV.Variable) Then
                Dim dV As Datos.Datos.Variable = oVariables.Find(Function(z) z.Nombre = mV.Variable)
                If String.IsNullOrEmpty(dV.Valor) Then
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator).Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                End If
            Else
                Dim dV As Datos.Datos.Variable = New Datos.Datos.Variable With {.Nombre = mV.Variable}
                ' Only this add path wraps the whole conversion in a Try, passing the raw value
                ' through on any failure.
                Try
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator).Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                Catch ex As Exception
                    dV.Valor = mV.Valor
                End Try
                oVariables.Add(dV)
            End If
        Next
        Return oVariables
    End Function
    ''' <summary>
    ''' Same three-source merge and date rules as VarsToDatos, but numbers are normalised for the
    ''' service: the current decimal separator becomes "," and group separators are kept. Under a
    ''' culture using ".", "1234.5" becomes "1234,5".
    ''' </summary>
    Private Function VarsToWCF() As ObjectModel.ObservableCollection(Of WCF.Variable)
        Dim oVariables As New List(Of WCF.Variable)
        For Each mV In _Variables
            Dim dV As WCF.Variable = New WCF.Variable With {.Nombre = mV.Variable}
            If IsNumeric(mV.Valor) Then
                ' Unlike the direct path, dots are not touched here. A value that uses "." while
                ' the current culture uses "," is sent unchanged.
                dV.Valor = mV.Valor.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
            ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                Try
                    If mV.Valor.Contains(" ") Then
                        dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                    Else
                        dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                    End If
                Catch ex As Exception
                    dV.Valor = mV.Valor
                End Try
            Else
                dV.Valor = mV.Valor
            End If
            oVariables.Add(dV)
        Next
        For Each mV In _M6Global.VariablesLink
            If oVariables.Exists(Function(z) z.Nombre = mV.Variable) Then
                Dim dV As WCF.Variable = oVariables.Find(Function(z) z.Nombre = mV.Variable)
                If String.IsNullOrEmpty(dV.Valor) Then
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                End If
            Else
                Dim dV As WCF.Variable = New WCF.Variable With {.Nombre = mV.Variable}
                If IsNumeric(mV.Valor) Then
                    dV.Valor = mV.Valor.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                    Try
                        If mV.Valor.Contains(" ") Then
                            dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                        Else
                            dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                        End If
                    Catch ex As Exception
                        dV.Valor = mV.Valor
                    End Try
                Else
                    dV.Valor = mV.Valor
                End If
                oVariables.Add(dV)
            End If
        Next
        For Each mV In _M6Global.Variables
            If oVariables.Exists(Function(z) z.Nombre = mV.Variable) Then
                Dim dV As WCF.Variable = oVariables.Find(Function(z) z.Nombre = mV.Variable)
                ' As in the link pass, a global value overrides only an empty or Nothing entry,
                ' never a single space.
                If String.IsNullOrEmpty(dV.Valor) Then
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                End If
            Else
                Dim dV As WCF.Variable = New WCF.Variable With {.Nombre = mV.Variable}
                Try
                    If IsNumeric(mV.Valor) Then
                        dV.Valor = mV.Valor.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ",")
                    ElseIf IsDate(mV.Valor) And mV.Valor.Trim.Length >= 10 And mV.Valor Like "##/##/*" Then
                        Try
                            If mV.Valor.Contains(" ") Then
                                dV.Valor = Format(CDate(mV.Valor.Split(" ")(0)), "dd/MM/yyyy") & " " & mV.Valor.Split(" ")(1)
                            Else
                                dV.Valor = Format(CDate(mV.Valor), "dd/MM/yyyy")
                            End If
                        Catch ex As Exception
                            dV.Valor = mV.Valor
                        End Try
                    Else
                        dV.Valor = mV.Valor
                    End If
                Catch ex As Exception
                    dV.Valor = mV.Valor
                End Try
                oVariables.Add(dV)
            End If
        Next
        ' The list is wrapped in the ObservableCollection type the service contract expects, after
        ' all three passes are done.
        Return New ObjectModel.ObservableCollection(Of Variable)(oVariables)
    End Function
    ''''''''''''''''''''''''''''''''''''''''''
End Class
