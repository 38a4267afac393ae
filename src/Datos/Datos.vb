Imports System.Data.SqlClient
Imports System.Globalization

Namespace Datos
    ''' <summary>
    ''' The local mode of m6ConexiónDB: each function is the WCF.IWCF operation of the same name, run
    ''' here on SQL Server through SqlClient, with lists instead of ObservableCollection. Connections
    ''' come from the CN setting (see CadenaConexion). Procedures and SQL text run with the variables
    ''' as parameters and report failures in DatosBDD/DatosTable; the other functions read and write
    ''' the m6 tables of m6Schema.sql, and a server error reaches the caller as an exception, as a
    ''' fault does in the Cloud mode. sToken is part of the contract's signatures only: locally the
    ''' connection carries the rights, from sBDDLogin where a call passes it.
    ''' </summary>
    Partial Public Module Datos
        ''' <summary>
        ''' eLoginReturn.Error_SQL of m6ConexiónDB: the ReturnValue of a call that failed without a
        ''' return value of its own.
        ''' </summary>
        Private Const kErrorSQL As Integer = 9
        ''' <summary>
        ''' Rows that leave Perfil or Modelo empty hold for every profile or model.
        ''' </summary>
        Private Const kPerfilModelo As String = " AND (Perfil=@Perfil OR Perfil='') AND (Modelo=@Modelo OR Modelo='')"

#Region "Conexión"
        ''' <summary>
        ''' The CN setting with its SERVER and BDD placeholders replaced by sServer and sBDD, sFailover
        ''' as the failover partner when given, and the login of sBDDLogin (User ID and Password
        ''' keywords of a connection string) instead of integrated security when given.
        ''' </summary>
        Friend Function CadenaConexion(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String) As String
            Dim oCN As New SqlConnectionStringBuilder(MySettings.Default.CN) With {.DataSource = sServer, .InitialCatalog = sBDD}
            If Not String.IsNullOrEmpty(sFailover) Then oCN.FailoverPartner = sFailover
            If Not String.IsNullOrEmpty(sBDDLogin) Then
                Dim oLogin As New SqlConnectionStringBuilder(sBDDLogin)
                oCN.IntegratedSecurity = False
                oCN.UserID = oLogin.UserID
                oCN.Password = oLogin.Password
            End If
            Return oCN.ConnectionString
        End Function
        ''' <summary>
        ''' Gives each parameter that the procedure declares (as DeriveParameters reads them) the
        ''' variable of the same name, case aside; binary parameters take the image of that name. An
        ''' input parameter without a variable is dropped, so the procedure's default applies.
        ''' </summary>
        Friend Sub AsignarParametros(oCmd As SqlCommand, aVars As List(Of Variable), aVarsImage As List(Of VariableImage))
            For Each oP As SqlParameter In oCmd.Parameters.Cast(Of SqlParameter).ToList()
                If oP.Direction = ParameterDirection.ReturnValue Then Continue For
                Dim sNombre As String = oP.ParameterName.TrimStart("@"c)
                Dim lEncontrado As Boolean
                If oP.SqlDbType = SqlDbType.Image Or oP.SqlDbType = SqlDbType.VarBinary Or oP.SqlDbType = SqlDbType.Binary Then
                    Dim oI As VariableImage = aVarsImage.Find(Function(x) String.Equals(x.Nombre, sNombre, StringComparison.OrdinalIgnoreCase))
                    lEncontrado = Not IsNothing(oI)
                    If lEncontrado Then oP.Value = If(IsNothing(oI.Valor), DBNull.Value, CObj(oI.Valor.ToArray()))
                Else
                    Dim oV As Variable = aVars.Find(Function(x) String.Equals(x.Nombre, sNombre, StringComparison.OrdinalIgnoreCase))
                    lEncontrado = Not IsNothing(oV)
                    If lEncontrado Then oP.Value = ValorParametro(oP.SqlDbType, oV.Valor)
                End If
                If Not lEncontrado Then
                    If oP.Direction = ParameterDirection.Input Then oCmd.Parameters.Remove(oP) Else oP.Value = DBNull.Value
                End If
            Next
        End Sub
        ''' <summary>
        ''' SQL text gets, as NVarChar parameters, the variables it names with "@", and as VarBinary
        ''' parameters the images it names.
        ''' </summary>
        Friend Sub AsignarParametrosSQL(oCmd As SqlCommand, aVars As List(Of Variable), aVarsImage As List(Of VariableImage))
            For Each oV In aVars
                If oCmd.CommandText.IndexOf("@" & oV.Nombre, StringComparison.OrdinalIgnoreCase) >= 0 And Not oCmd.Parameters.Contains("@" & oV.Nombre) Then
                    oCmd.Parameters.Add("@" & oV.Nombre, SqlDbType.NVarChar, -1).Value = If(IsNothing(oV.Valor), DBNull.Value, CObj(oV.Valor))
                End If
            Next
            For Each oI In aVarsImage
                If oCmd.CommandText.IndexOf("@" & oI.Nombre, StringComparison.OrdinalIgnoreCase) >= 0 And Not oCmd.Parameters.Contains("@" & oI.Nombre) Then
                    oCmd.Parameters.Add("@" & oI.Nombre, SqlDbType.VarBinary, -1).Value = If(IsNothing(oI.Valor), DBNull.Value, CObj(oI.Valor.ToArray()))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Variables travel as text: numbers in the current culture and dates as dd/MM/yyyy with an
        ''' optional time (see m6ConexiónDB.VarsToDatos). An empty or blank value is NULL except for
        ''' text.
        ''' </summary>
        Private Function ValorParametro(nTipo As SqlDbType, sValor As String) As Object
            Select Case nTipo
                Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.VarChar, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.NText, SqlDbType.Xml
                    Return If(IsNothing(sValor), DBNull.Value, CObj(sValor))
            End Select
            If String.IsNullOrWhiteSpace(sValor) Then Return DBNull.Value
            Select Case nTipo
                Case SqlDbType.BigInt, SqlDbType.Int, SqlDbType.SmallInt, SqlDbType.TinyInt, SqlDbType.Decimal, SqlDbType.Float, SqlDbType.Real, SqlDbType.Money, SqlDbType.SmallMoney
                    Return Decimal.Parse(sValor, NumberStyles.Any, CultureInfo.CurrentCulture)
                Case SqlDbType.Bit
                    Return CBool(sValor)
                Case SqlDbType.Date, SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime
                    Dim dValor As Date
                    If Date.TryParseExact(sValor.Trim, {"dd/MM/yyyy", "dd/MM/yyyy H:mm:ss", "dd/MM/yyyy H:mm"}, CultureInfo.CurrentCulture, DateTimeStyles.None, dValor) Then Return dValor
                    Return CDate(sValor)
                Case SqlDbType.UniqueIdentifier
                    Return New Guid(sValor)
                Case Else
                    Return sValor
            End Select
        End Function
        ''' <summary>
        ''' One line per call: when, what and with which values.
        ''' </summary>
        Private Function TextoLog(oCmd As SqlCommand) As String
            Dim sLog As String = Format(Now, "dd/MM/yyyy HH:mm:ss") & " " & oCmd.CommandText
            For Each oP As SqlParameter In oCmd.Parameters
                If oP.Direction = ParameterDirection.ReturnValue Then Continue For
                If IsNothing(oP.Value) OrElse IsDBNull(oP.Value) Then
                    sLog &= " " & oP.ParameterName & "=NULL"
                ElseIf TypeOf oP.Value Is Byte() Then
                    sLog &= " " & oP.ParameterName & "=(" & CType(oP.Value, Byte()).Length & " bytes)"
                Else
                    sLog &= " " & oP.ParameterName & "='" & CStr(oP.Value) & "'"
                End If
            Next
            Return sLog & vbCrLf
        End Function
        ''' <summary>
        ''' Runs a procedure (lProcedure) or SQL text with the variables as parameters; with oDs the
        ''' result sets are filled into it. An error is caught: its text goes to MsgError and
        ''' ReturnValue keeps the procedure's own value when it set one, otherwise Error_SQL.
        ''' </summary>
        Private Function Ejecutar(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sTexto As String, lProcedure As Boolean, aVars As List(Of Variable), aVarsImage As List(Of VariableImage), lLog As Boolean, oDs As DataSet) As DatosBDD
            Dim Result As New DatosBDD
            Using oCmd As New SqlCommand(sTexto)
                Try
                    Using oCn As New SqlConnection(CadenaConexion(sBDDLogin, sServer, sFailover, sBDD))
                        oCmd.Connection = oCn
                        oCn.Open()
                        If lProcedure Then
                            oCmd.CommandType = CommandType.StoredProcedure
                            SqlCommandBuilder.DeriveParameters(oCmd)
                            AsignarParametros(oCmd, aVars, aVarsImage)
                        Else
                            AsignarParametrosSQL(oCmd, aVars, aVarsImage)
                        End If
                        If lLog Then Result.Log = TextoLog(oCmd)
                        If IsNothing(oDs) Then
                            oCmd.ExecuteNonQuery()
                        Else
                            Using oDa As New SqlDataAdapter(oCmd)
                                oDa.Fill(oDs)
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    Result.MsgError = ex.Message
                    If lLog Then Result.Log &= ex.Message & vbCrLf
                End Try
                Dim oRetorno As SqlParameter = oCmd.Parameters.Cast(Of SqlParameter).FirstOrDefault(Function(x) x.Direction = ParameterDirection.ReturnValue)
                If Not IsNothing(oRetorno) AndAlso Not IsNothing(oRetorno.Value) AndAlso Not IsDBNull(oRetorno.Value) Then
                    Result.ReturnValue = CInt(oRetorno.Value)
                ElseIf Not String.IsNullOrEmpty(Result.MsgError) Then
                    Result.ReturnValue = kErrorSQL
                End If
                Dim oSalida As SqlParameter = oCmd.Parameters.Cast(Of SqlParameter).FirstOrDefault(Function(x) x.Direction = ParameterDirection.InputOutput Or x.Direction = ParameterDirection.Output)
                If Not IsNothing(oSalida) Then
                    Result.Variable = oSalida.ParameterName.TrimStart("@"c)
                    If TypeOf oSalida.Value Is Byte() Then
                        Result.Image = oSalida.Value
                    ElseIf Not IsNothing(oSalida.Value) AndAlso Not IsDBNull(oSalida.Value) Then
                        Result.Valor = CStr(oSalida.Value)
                    End If
                End If
            End Using
            Return Result
        End Function
        Private Function ATabla(Result As DatosBDD, oDs As DataSet) As DatosTable
            Return New DatosTable With {.Log = Result.Log, .MsgError = Result.MsgError, .ReturnValue = Result.ReturnValue, .Table = oDs}
        End Function
        Private Function P(sNombre As String, oValor As Object) As SqlParameter
            Return New SqlParameter("@" & sNombre, If(oValor, DBNull.Value))
        End Function
        ''' <summary>
        ''' Reads rows into new T, each column into the property of the same name. Columns without a
        ''' property (the keys of the m6 tables) and NULLs are skipped.
        ''' </summary>
        Private Function Leer(Of T As New)(sServer As String, sFailover As String, sBDD As String, sSQL As String, ParamArray aParams() As SqlParameter) As List(Of T)
            Dim aLista As New List(Of T)
            Using oCn As New SqlConnection(CadenaConexion("", sServer, sFailover, sBDD)), oCmd As New SqlCommand(sSQL, oCn)
                oCmd.Parameters.AddRange(aParams)
                oCn.Open()
                Using oDr As SqlDataReader = oCmd.ExecuteReader()
                    While oDr.Read()
                        Dim o As New T
                        For i As Integer = 0 To oDr.FieldCount - 1
                            Dim oPropiedad = GetType(T).GetProperty(oDr.GetName(i))
                            If Not IsNothing(oPropiedad) And Not oDr.IsDBNull(i) Then
                                Dim oValor As Object = oDr.GetValue(i)
                                If Not oPropiedad.PropertyType.IsInstanceOfType(oValor) Then oValor = Convert.ChangeType(oValor, oPropiedad.PropertyType)
                                oPropiedad.SetValue(o, oValor)
                            End If
                        Next
                        aLista.Add(o)
                    End While
                End Using
            End Using
            Return aLista
        End Function
        ''' <summary>
        ''' The first column of every row.
        ''' </summary>
        Private Function LeerValores(sServer As String, sFailover As String, sBDD As String, sSQL As String, ParamArray aParams() As SqlParameter) As List(Of Object)
            Dim aValores As New List(Of Object)
            Using oCn As New SqlConnection(CadenaConexion("", sServer, sFailover, sBDD)), oCmd As New SqlCommand(sSQL, oCn)
                oCmd.Parameters.AddRange(aParams)
                oCn.Open()
                Using oDr As SqlDataReader = oCmd.ExecuteReader()
                    While oDr.Read()
                        aValores.Add(oDr.GetValue(0))
                    End While
                End Using
            End Using
            Return aValores
        End Function
        Private Function Escalar(sServer As String, sFailover As String, sBDD As String, sSQL As String, ParamArray aParams() As SqlParameter) As Object
            Using oCn As New SqlConnection(CadenaConexion("", sServer, sFailover, sBDD)), oCmd As New SqlCommand(sSQL, oCn)
                oCmd.Parameters.AddRange(aParams)
                oCn.Open()
                Dim oValor As Object = oCmd.ExecuteScalar()
                Return If(IsDBNull(oValor), Nothing, oValor)
            End Using
        End Function
        Private Function Grabar(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sSQL As String, ParamArray aParams() As SqlParameter) As Integer
            Using oCn As New SqlConnection(CadenaConexion(sBDDLogin, sServer, sFailover, sBDD)), oCmd As New SqlCommand(sSQL, oCn)
                oCmd.Parameters.AddRange(aParams)
                oCn.Open()
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function
        ''' <summary>
        ''' A value of m6Config, "" when missing.
        ''' </summary>
        Private Function Config(sServer As String, sFailover As String, sBDD As String, sNombre As String) As String
            Return If(CStr(Escalar(sServer, sFailover, sBDD, "SELECT Valor FROM m6Config WHERE Nombre=@Nombre", P("Nombre", sNombre))), "")
        End Function
#End Region

#Region "Procedimientos"
        Public Function ActualizarBDD(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), aVarsImage As List(Of VariableImage), lLog As Boolean) As DatosBDD
            Return Ejecutar(sBDDLogin, sServer, sFailover, sBDD, sProcedure, True, aVars, aVarsImage, lLog, Nothing)
        End Function
        Public Function DeSPaTable(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), aVarsImage As List(Of VariableImage), lLog As Boolean) As DatosTable
            Dim oDs As New DataSet
            Return ATabla(Ejecutar(sBDDLogin, sServer, sFailover, sBDD, sProcedure, True, aVars, aVarsImage, lLog, oDs), oDs)
        End Function
        Public Function DeSQLaTable(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sSQL As String, aVars As List(Of Variable), aVarsImage As List(Of VariableImage), lLog As Boolean) As DatosTable
            Dim oDs As New DataSet
            Return ATabla(Ejecutar(sBDDLogin, sServer, sFailover, sBDD, sSQL, False, aVars, aVarsImage, lLog, oDs), oDs)
        End Function
        ''' <summary>
        ''' The output value comes back in Valor.
        ''' </summary>
        Public Function ObtenerOutputSP(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), lLog As Boolean) As DatosBDD
            Return Ejecutar(sBDDLogin, sServer, sFailover, sBDD, sProcedure, True, aVars, New List(Of VariableImage), lLog, Nothing)
        End Function
        ''' <summary>
        ''' The output image comes back in Image.
        ''' </summary>
        Public Function ObtenerOutputImageSP(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), lLog As Boolean) As DatosBDD
            Return Ejecutar(sBDDLogin, sServer, sFailover, sBDD, sProcedure, True, aVars, New List(Of VariableImage), lLog, Nothing)
        End Function
#End Region

#Region "Servidor"
        ''' <summary>
        ''' The first of sServer and sFailover that accepts a connection, or "" when neither does.
        ''' </summary>
        Public Function HelpServer(sServer As String, sFailover As String, sBDD As String) As String
            For Each sServidor As String In {sServer, sFailover}
                If String.IsNullOrEmpty(sServidor) Then Continue For
                Try
                    Using oCn As New SqlConnection(CadenaConexion("", sServidor, "", sBDD))
                        oCn.Open()
                    End Using
                    Return sServidor
                Catch ex As Exception
                End Try
            Next
            Return ""
        End Function
        Public Function ADFSServer(sServer As String, sFailover As String, sBDD As String) As String
            Return Config(sServer, sFailover, sBDD, "ADFSServer")
        End Function
        Public Function LeerVersion(sServer As String, sFailover As String, sBDD As String) As String
            Return Config(sServer, sFailover, sBDD, "Version")
        End Function
        Public Function VersionStd(sServer As String, sFailover As String, sBDD As String) As String
            Return Config(sServer, sFailover, sBDD, "VersionStd")
        End Function
        Public Function GetFormLogks(sServer As String, sFailover As String, sBDD As String) As Integer
            Return Val(Config(sServer, sFailover, sBDD, "FormLogks"))
        End Function
        Public Function GetFormMessages(sServer As String, sFailover As String, sBDD As String) As Integer
            Return Val(Config(sServer, sFailover, sBDD, "FormMessages"))
        End Function
        Public Function GetFormSAT(sServer As String, sFailover As String, sBDD As String) As Integer
            Return Val(Config(sServer, sFailover, sBDD, "FormSAT"))
        End Function
        Public Function GetIdiomas(sServer As String, sFailover As String, sBDD As String) As List(Of Idioma)
            Return Leer(Of Idioma)(sServer, sFailover, sBDD, "SELECT * FROM m6Idioma ORDER BY ID")
        End Function
        ''' <summary>
        ''' The message in the language, or one whose Texto is sMensaje itself when none is stored.
        ''' </summary>
        Public Function LeerMensaje(sServer As String, sFailover As String, sBDD As String, sName As String, sMensaje As String, nIdioma As Integer) As Mensaje
            Dim aMensajes As List(Of Mensaje) = Leer(Of Mensaje)(sServer, sFailover, sBDD, "SELECT * FROM m6Mensaje WHERE Name=@Name AND Mensaje=@Mensaje AND Idioma=@Idioma", P("Name", sName), P("Mensaje", sMensaje), P("Idioma", nIdioma))
            If aMensajes.Count > 0 Then Return aMensajes(0)
            Return New Mensaje With {.Name = sName, .Mensaje = sMensaje, .Texto = sMensaje}
        End Function
#End Region

#Region "Aspecto"
        ''' <summary>
        ''' The colours of the application: one row of m6Colores a colour (Back1..Back4, Fore1); a
        ''' colour without a row stays Nothing.
        ''' </summary>
        Public Function LeerColores(sServer As String, sFailover As String, sBDD As String, sAplicacion As String) As ColoresM
            Dim oColores As New ColoresM
            Using oCn As New SqlConnection(CadenaConexion("", sServer, sFailover, sBDD)), oCmd As New SqlCommand("SELECT Color, R, G, B FROM m6Colores WHERE Aplicacion=@Aplicacion", oCn)
                oCmd.Parameters.Add(P("Aplicacion", sAplicacion))
                oCn.Open()
                Using oDr As SqlDataReader = oCmd.ExecuteReader()
                    While oDr.Read()
                        Dim oPropiedad = GetType(ColoresM).GetProperty(oDr.GetString(0))
                        If Not IsNothing(oPropiedad) Then oPropiedad.SetValue(oColores, New ColorM With {.R = oDr.GetByte(1), .G = oDr.GetByte(2), .B = oDr.GetByte(3)})
                    End While
                End Using
            End Using
            Return oColores
        End Function
        ''' <summary>
        ''' The logos of the application, Nothing when it has none.
        ''' </summary>
        Public Function LeerLogos(sServer As String, sFailover As String, sBDD As String, sAplicacion As String) As Logos
            Return Leer(Of Logos)(sServer, sFailover, sBDD, "SELECT Logo1, Logo2 FROM m6Logos WHERE Aplicacion=@Aplicacion", P("Aplicacion", sAplicacion)).FirstOrDefault()
        End Function
#End Region

#Region "Perfil"
        ''' <summary>
        ''' Nothing when the profile does not exist. Entornos are the environments that m6User saved
        ''' in it.
        ''' </summary>
        Public Function LeerPerfil3(sServer As String, sFailover As String, sBDD As String, sPerfil As String, sUsuario As String, sPassword As String, nIdioma As Integer, sModelo As String, sEmpresa As String, m6User As String) As PerfilDatos
            Dim aPerfiles As List(Of PerfilDatos) = Leer(Of PerfilDatos)(sServer, sFailover, sBDD, "SELECT * FROM m6PerfilDatos WHERE Perfil=@Perfil", P("Perfil", sPerfil))
            If aPerfiles.Count = 0 Then Return Nothing
            Dim oPerfil As PerfilDatos = aPerfiles(0)
            oPerfil.Entornos = Leer(Of Entorno)(sServer, sFailover, sBDD, "SELECT * FROM m6Entorno WHERE Perfil=@Perfil AND Usuario=@Usuario ORDER BY Form, Nombre", P("Perfil", sPerfil), P("Usuario", m6User))
            Return oPerfil
        End Function
        Public Function GetFormPrincipal(sServer As String, sFailover As String, sBDD As String, sPerfil As String) As Integer
            Return CInt(If(Escalar(sServer, sFailover, sBDD, "SELECT FormPrincipal FROM m6PerfilDatos WHERE Perfil=@Perfil", P("Perfil", sPerfil)), 0))
        End Function
        Public Function GetTituloPrincipal(sServer As String, sFailover As String, sBDD As String, sPerfil As String) As Integer
            Return CInt(If(Escalar(sServer, sFailover, sBDD, "SELECT TituloPrincipal FROM m6PerfilDatos WHERE Perfil=@Perfil", P("Perfil", sPerfil)), 0))
        End Function
        ''' <summary>
        ''' Whether the restrictions of the profile key apply for this value: m6Clave.ValorK of the
        ''' pair, False when the pair is not stored.
        ''' </summary>
        Public Function ValorK(sServer As String, sFailover As String, sBDD As String, sClave As String, sValor As String) As Boolean
            Dim oValorK As Object = Escalar(sServer, sFailover, sBDD, "SELECT ValorK FROM m6Clave WHERE Clave=@Clave AND Valor=@Valor", P("Clave", sClave), P("Valor", If(sValor, "")))
            Return Not IsNothing(oValorK) AndAlso CBool(oValorK)
        End Function
        ''' <summary>
        ''' Saves (or replaces) the environment sNombre of the user in the profile for nForm.
        ''' </summary>
        Public Function GrabarPerfilEntornoUsuario(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, nForm As Integer, sPerfil As String, sUser As String, sNombre As String, sFiltro As String) As Boolean
            Try
                Grabar(sBDDLogin, sServer, sFailover, sBDD, "UPDATE m6Entorno SET Filtro=@Filtro WHERE Form=@Form AND Perfil=@Perfil AND Usuario=@Usuario AND Nombre=@Nombre" &
                       " IF @@ROWCOUNT=0 INSERT INTO m6Entorno (Form, Perfil, Usuario, Nombre, Filtro) VALUES (@Form, @Perfil, @Usuario, @Nombre, @Filtro)",
                       P("Form", nForm), P("Perfil", sPerfil), P("Usuario", sUser), P("Nombre", sNombre), P("Filtro", sFiltro))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Function BorrarPerfilEntornoUsuario(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, nForm As Integer, sPerfil As String, sUser As String, sNombre As String) As Boolean
            Try
                Grabar(sBDDLogin, sServer, sFailover, sBDD, "DELETE FROM m6Entorno WHERE Form=@Form AND Perfil=@Perfil AND Usuario=@Usuario AND Nombre=@Nombre",
                       P("Form", nForm), P("Perfil", sPerfil), P("Usuario", sUser), P("Nombre", sNombre))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

#Region "Form"
        ''' <summary>
        ''' The form's definition with its title in nIdioma; Nothing when it does not exist.
        ''' </summary>
        Public Function LeerDatosForm(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer) As Form
            Return Leer(Of Form)(sServer, sFailover, sBDD, "SELECT * FROM m6Form WHERE Form=@Form AND Idioma=@Idioma", P("Form", nForm), P("Idioma", nIdioma)).FirstOrDefault()
        End Function
        Public Function LeerFormAcciones(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of Accion)
            Return Leer(Of Accion)(sServer, sFailover, sBDD, "SELECT * FROM m6Accion WHERE Form=@Form AND Idioma=@Idioma" & kPerfilModelo & " ORDER BY Orden",
                                   P("Form", nForm), P("Idioma", nIdioma), P("Perfil", sPerfil), P("Modelo", sModelo))
        End Function
        ''' <summary>
        ''' The controls in their order, each with the actions of its events.
        ''' </summary>
        Public Function LeerFormControles(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of Control)
            Dim aControles As List(Of Control) = Leer(Of Control)(sServer, sFailover, sBDD, "SELECT * FROM m6Control WHERE Form=@Form AND Idioma=@Idioma" & kPerfilModelo & " ORDER BY Orden",
                                                                  P("Form", nForm), P("Idioma", nIdioma), P("Perfil", sPerfil), P("Modelo", sModelo))
            Dim aAcciones As List(Of ControlAccion) = Leer(Of ControlAccion)(sServer, sFailover, sBDD, "SELECT * FROM m6ControlAccion WHERE Form=@Form ORDER BY Orden", P("Form", nForm))
            For Each oControl In aControles
                oControl.AccionesControl = aAcciones.FindAll(Function(x) x.Control = oControl.ID)
            Next
            Return aControles
        End Function
        ''' <summary>
        ''' The options of menu form nForm; rows with an empty Empresa hold for every company.
        ''' </summary>
        Public Function LeerFormOpciones2(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String, sUsuario As String, sEmpresa As String) As List(Of Opcion)
            Return Leer(Of Opcion)(sServer, sFailover, sBDD, "SELECT * FROM m6Opcion WHERE FormPadre=@Form AND Idioma=@Idioma" & kPerfilModelo & " AND (Empresa=@Empresa OR Empresa='') ORDER BY Orden",
                                   P("Form", nForm), P("Idioma", nIdioma), P("Perfil", sPerfil), P("Modelo", sModelo), P("Empresa", If(sEmpresa, "")))
        End Function
        ''' <summary>
        ''' The whole screen definition. Each profile key of aClaves whose ValorK holds removes the
        ''' actions and options it lists for this form and applies its control codes, as
        ''' m6ConexiónDB.PerfilK does.
        ''' </summary>
        Public Function LeerForm2(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sUser As String, sModelo As String, sDescripcionPerfil As String, sEmpresa As String, aClaves As List(Of Clave)) As DatosForm
            Dim oDatosForm As New DatosForm With {
                .Form = LeerDatosForm(sServer, sFailover, sBDD, nForm, nIdioma),
                .Acciones = LeerFormAcciones(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo),
                .Controles = LeerFormControles(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo),
                .Opciones = LeerFormOpciones2(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo, sUser, sEmpresa),
                .OpcionesUsuario = Leer(Of OpcionUsuario)(sServer, sFailover, sBDD, "SELECT * FROM m6Entorno WHERE Form=@Form AND Perfil=@Perfil AND Usuario=@Usuario ORDER BY Nombre", P("Form", nForm), P("Perfil", sPerfil), P("Usuario", sUser)),
                .Panels = Leer(Of Panel)(sServer, sFailover, sBDD, "SELECT * FROM m6Panel WHERE Form=@Form ORDER BY Col, [Row]", P("Form", nForm)),
                .Dashboards = Leer(Of Dashboard)(sServer, sFailover, sBDD, "SELECT * FROM m6Dashboard WHERE Form=@Form ORDER BY Fila, Columna", P("Form", nForm)),
                .MultiForms = Leer(Of MultiForm)(sServer, sFailover, sBDD, "SELECT * FROM m6MultiForm WHERE FormPadre=@Form ORDER BY Fila, Columna", P("Form", nForm)),
                .WorkFlows = Leer(Of WorkFlow)(sServer, sFailover, sBDD, "SELECT * FROM m6WorkFlow WHERE Form=@Form ORDER BY Proceso", P("Form", nForm))
            }
            If Not IsNothing(aClaves) Then
                For Each c As Clave In aClaves
                    If Not ValorK(sServer, sFailover, sBDD, c.Clave, c.Valor) Then Continue For
                    For Each sObjetoDB As String In LeerValores(sServer, sFailover, sBDD, "SELECT ObjetoDB FROM m6ClaveObjetoDB WHERE Clave=@Clave AND Form=@Form", P("Clave", c.Clave), P("Form", nForm))
                        oDatosForm.Acciones.RemoveAll(Function(x) x.ObjetoDB = sObjetoDB)
                    Next
                    For Each nOpcion As Integer In LeerValores(sServer, sFailover, sBDD, "SELECT Opcion FROM m6ClaveOpcion WHERE Clave=@Clave AND Form=@Form", P("Clave", c.Clave), P("Form", nForm))
                        oDatosForm.Opciones.RemoveAll(Function(x) x.ID = nOpcion)
                    Next
                    For Each oCK As ControlK In Leer(Of ControlK)(sServer, sFailover, sBDD, "SELECT * FROM m6ControlK WHERE Clave=@Clave AND Form=@Form", P("Clave", c.Clave), P("Form", nForm))
                        Dim oControl As Control = oDatosForm.Controles.Find(Function(x) x.ID = oCK.ID)
                        If IsNothing(oControl) Then Continue For
                        If oCK.Visible <> 0 Then oControl.Visible = (oCK.Visible = 1)
                        If oCK.Enabled <> 0 Then oControl.Enabled = (oCK.Enabled = 1)
                        If oCK.Obligatorio <> 0 Then oControl.Obligatorio = (oCK.Obligatorio = 1)
                        If oCK.LogChange <> 0 Then oControl.LogChange = (oCK.LogChange = 1)
                        If oCK.Click <> 0 And oCK.Click <> 1 Then oControl.FormD = 0
                    Next
                Next
            End If
            Return oDatosForm
        End Function
        ''' <summary>
        ''' Every control of the form, checked when it is hidden.
        ''' </summary>
        Public Function GetFormControlsNoVisible(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of FormControlsCheck)
            Return Leer(Of FormControlsCheck)(sServer, sFailover, sBDD, "SELECT ID AS Control, Label AS Titulo, Tipo, CAST(1-Visible AS bit) AS [Check] FROM m6Control WHERE Form=@Form AND Idioma=@Idioma" & kPerfilModelo & " ORDER BY Orden",
                                              P("Form", nForm), P("Idioma", nIdioma), P("Perfil", sPerfil), P("Modelo", sModelo))
        End Function
        ''' <summary>
        ''' Every control of the form, checked when it is required.
        ''' </summary>
        Public Function GetFormControlsObligatorios(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of FormControlsCheck)
            Return Leer(Of FormControlsCheck)(sServer, sFailover, sBDD, "SELECT ID AS Control, Label AS Titulo, Tipo, Obligatorio AS [Check] FROM m6Control WHERE Form=@Form AND Idioma=@Idioma" & kPerfilModelo & " ORDER BY Orden",
                                              P("Form", nForm), P("Idioma", nIdioma), P("Perfil", sPerfil), P("Modelo", sModelo))
        End Function
        ''' <summary>
        ''' lCheck hides the control (in every language, profile and model); False shows it.
        ''' </summary>
        Public Function ActFormControlsNoVisible(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, nForm As Integer, nControl As Integer, lCheck As Boolean) As Boolean
            Return Grabar(sBDDLogin, sServer, sFailover, sBDD, "UPDATE m6Control SET Visible=@Visible WHERE Form=@Form AND ID=@Control", P("Visible", Not lCheck), P("Form", nForm), P("Control", nControl)) > 0
        End Function
        ''' <summary>
        ''' lCheck makes the control required (in every language, profile and model).
        ''' </summary>
        Public Function ActFormControlsObligatorios(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, nForm As Integer, nControl As Integer, lCheck As Boolean) As Boolean
            Return Grabar(sBDDLogin, sServer, sFailover, sBDD, "UPDATE m6Control SET Obligatorio=@Obligatorio WHERE Form=@Form AND ID=@Control", P("Obligatorio", lCheck), P("Form", nForm), P("Control", nControl)) > 0
        End Function
#End Region

#Region "Last/Top, bloqueos y log"
        ''' <summary>
        ''' Counts one more use of the code in the form, now.
        ''' </summary>
        Public Sub GrabarLastTop(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sPerfil As String, sUser As String, nForm As Integer, sCodigo As String)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "UPDATE m6LastTop SET Veces=Veces+1, Fecha=GETDATE() WHERE Perfil=@Perfil AND Usuario=@Usuario AND Form=@Form AND Codigo=@Codigo" &
                   " IF @@ROWCOUNT=0 INSERT INTO m6LastTop (Perfil, Usuario, Form, Codigo, Veces, Fecha) VALUES (@Perfil, @Usuario, @Form, @Codigo, 1, GETDATE())",
                   P("Perfil", sPerfil), P("Usuario", sUser), P("Form", nForm), P("Codigo", sCodigo))
        End Sub
        ''' <summary>
        ''' The user's ten codes of the form as the list of an IN (…): each quoted, its quotes doubled,
        ''' separated by commas; "L" the last used first, "T" the most used first.
        ''' </summary>
        Public Function LeerLastTop(sServer As String, sFailover As String, sBDD As String, sLT As String, sPerfil As String, sUser As String, nForm As Integer) As String
            Dim sSQL As String = "SELECT TOP 10 Codigo FROM m6LastTop WHERE Perfil=@Perfil AND Usuario=@Usuario AND Form=@Form ORDER BY " & If(sLT = "T", "Veces DESC, Fecha DESC", "Fecha DESC")
            Return String.Join(",", LeerValores(sServer, sFailover, sBDD, sSQL, P("Perfil", sPerfil), P("Usuario", sUser), P("Form", nForm)).Select(Function(x) "'" & CStr(x).Replace("'", "''") & "'"))
        End Function
        ''' <summary>
        ''' lLock takes the lock of sClave/sCódigo for sUser and returns "", or returns who holds it
        ''' and since when when another user does. False releases the user's lock and returns "".
        ''' </summary>
        Public Function LockM6Form(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, lLock As Boolean, sClave As String, sCódigo As String, sUser As String) As String
            If Not lLock Then
                Grabar(sBDDLogin, sServer, sFailover, sBDD, "DELETE FROM m6Lock WHERE Clave=@Clave AND Codigo=@Codigo AND Usuario=@Usuario", P("Clave", sClave), P("Codigo", sCódigo), P("Usuario", sUser))
                Return ""
            End If
            Using oCn As New SqlConnection(CadenaConexion(sBDDLogin, sServer, sFailover, sBDD)),
                  oCmd As New SqlCommand("SELECT Usuario, Fecha FROM m6Lock WITH (UPDLOCK, HOLDLOCK) WHERE Clave=@Clave AND Codigo=@Codigo" &
                                         " IF @@ROWCOUNT=0 INSERT INTO m6Lock (Clave, Codigo, Usuario, Fecha) OUTPUT inserted.Usuario, inserted.Fecha VALUES (@Clave, @Codigo, @Usuario, GETDATE())", oCn)
                oCmd.Parameters.AddRange({P("Clave", sClave), P("Codigo", sCódigo), P("Usuario", sUser)})
                oCn.Open()
                Using oTr As SqlTransaction = oCn.BeginTransaction()
                    oCmd.Transaction = oTr
                    Dim sUsuario As String = ""
                    Dim dFecha As Date
                    Using oDr As SqlDataReader = oCmd.ExecuteReader()
                        Do
                            If oDr.Read() Then
                                sUsuario = oDr.GetString(0)
                                dFecha = oDr.GetDateTime(1)
                            End If
                        Loop While oDr.NextResult()
                    End Using
                    oTr.Commit()
                    If sUsuario = sUser Then Return ""
                    Return sUsuario & " · " & Format(dFecha, "dd/MM/yyyy HH:mm")
                End Using
            End Using
        End Function
        Public Sub LogM6(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String, sLinkDB As String, nForm As Integer, sValorA As String, sValorP As String, sVarSets As String, sNavList As String, sCodigo As String, sAccion As String)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "INSERT INTO m6LogM6 (Fecha, Usuario, Form, LinkDB, ValorA, ValorP, VarSets, NavList, Codigo, Accion) VALUES (GETDATE(), @Usuario, @Form, @LinkDB, @ValorA, @ValorP, @VarSets, @NavList, @Codigo, @Accion)",
                   P("Usuario", sUser), P("Form", nForm), P("LinkDB", sLinkDB), P("ValorA", sValorA), P("ValorP", sValorP), P("VarSets", sVarSets), P("NavList", sNavList), P("Codigo", sCodigo), P("Accion", sAccion))
        End Sub
        Public Sub LogPrintExport(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String, sMail As String, nForm As Integer, sObjetoDB As String, nRegs As Integer, sVars As String, sFilter As String, sNav As String)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "INSERT INTO m6LogPrintExport (Fecha, Usuario, Mail, Form, ObjetoDB, Regs, Vars, Filter, Nav) VALUES (GETDATE(), @Usuario, @Mail, @Form, @ObjetoDB, @Regs, @Vars, @Filter, @Nav)",
                   P("Usuario", sUser), P("Mail", sMail), P("Form", nForm), P("ObjetoDB", sObjetoDB), P("Regs", nRegs), P("Vars", sVars), P("Filter", sFilter), P("Nav", sNav))
        End Sub
#End Region

#Region "Mensajes y tareas"
        ''' <summary>
        ''' Sends sTexto from sUser to sUsuario.
        ''' </summary>
        Public Sub EnviarMensajeM6(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUsuario As String, sUser As String, sTexto As String)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "INSERT INTO m6MensajeM6 (Usuario, Remitente, Texto, Fecha, Leido) VALUES (@Usuario, @Remitente, @Texto, GETDATE(), 0)",
                   P("Usuario", sUsuario), P("Remitente", sUser), P("Texto", sTexto))
        End Sub
        ''' <summary>
        ''' The user's unread messages, oldest first, in Table.Tables(0).
        ''' </summary>
        Public Function LeerMensajeM6(sServer As String, sFailover As String, sBDD As String, sUser As String) As DatosTable
            Dim oDs As New DataSet
            Using oCn As New SqlConnection(CadenaConexion("", sServer, sFailover, sBDD)),
                  oDa As New SqlDataAdapter("SELECT Remitente, Texto, Fecha FROM m6MensajeM6 WHERE Usuario=@Usuario AND Leido=0 ORDER BY Fecha", oCn)
                oDa.SelectCommand.Parameters.Add(P("Usuario", sUser))
                oDa.Fill(oDs)
            End Using
            Return New DatosTable With {.Table = oDs}
        End Function
        ''' <summary>
        ''' Turns the user's tasks whose alarm time has come into unread messages, which the
        ''' LeerMensajeM6 that follows at login then finds.
        ''' </summary>
        Public Sub MensajeM6Tarea(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "DELETE FROM m6TareaM6 OUTPUT deleted.Usuario, deleted.Texto, GETDATE(), 0 INTO m6MensajeM6 (Usuario, Texto, Fecha, Leido) WHERE Usuario=@Usuario AND Inicio<=DATEADD(minute, Alarma, GETDATE())", P("Usuario", sUser))
        End Sub
        ''' <summary>
        ''' A task for sUsuario starting at dStart, with its alarm nAlarma minutes before.
        ''' </summary>
        Public Sub CrearTareaM6(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUsuario As String, sTexto As String, dStart As Date, nAlarma As Integer)
            Grabar(sBDDLogin, sServer, sFailover, sBDD, "INSERT INTO m6TareaM6 (Usuario, Texto, Inicio, Alarma, Fecha) VALUES (@Usuario, @Texto, @Inicio, @Alarma, GETDATE())",
                   P("Usuario", sUsuario), P("Texto", sTexto), New SqlParameter("@Inicio", SqlDbType.DateTime2) With {.Value = dStart}, P("Alarma", nAlarma))
        End Sub
#End Region

    End Module
End Namespace
