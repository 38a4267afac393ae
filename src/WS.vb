Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

''' <summary>
''' The binding namespace, and each method's SOAP action and request and response namespaces, must
''' stay identical to the server's contract, or calls fail.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="WebServiceSoap", [Namespace]:="http://sollarex.com/elvitor_ws/")>
Public Class WS
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' Builds the service URL from a server name. Only the scheme depends on the name, and the path
    ''' is the same for every server.
    ''' </summary>
    Public Sub New(sServer As String)
        ' The base constructor runs first and Url is set after it, so every Invoke below goes to
        ' the address chosen here. No Try surrounds the constructor, so a server name that does
        ' not form a valid URI makes New itself throw, through the Uri parse in
        ' IsLocalFileSystemWebService.
        MyBase.New()
        If sServer Like "*.*.*" Then
            ' sServer is concatenated without any checks, so it must be a bare host, optionally
            ' with a port. A port written into it, such as "srv.example.com:8443", is kept in the
            ' URL unchanged.
            Me.Url = "https://" & sServer & "/Elvitor/ElvitorS_WS/ElvitorS_WS.asmx"
        Else
            Me.Url = "http://" & sServer & "/Elvitor/ElvitorS_WS/ElvitorS_WS.asmx"
        End If
        ' Default credentials are set only for localhost on port 1024 or above. Otherwise
        ' credentials stay unset.
        If (Me.IsLocalFileSystemWebService(Me.Url) = True) Then
            ' Worked case: sServer "localhost:8080" gives an http URL on port 8080, which is at
            ' least 1024 with host localhost, so default credentials are used. Plain "localhost"
            ' resolves to port 80, and they stay unset.
            Me.UseDefaultCredentials = True
        End If
    End Sub

    ''' <summary>
    ''' Document/literal with the Wrapped style sends the parameters as child elements of one
    ''' wrapper element named after the operation, in the request namespace. The first string is the
    ''' SOAPAction header. Invoke finds this attribute through the method name it is given, so the
    ''' string passed to Invoke must match this method's name.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/BDDList", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function BDDList() As String
        ' Every proxy method follows this pattern. Any failure returns the exception text in place
        ' of the server's answer, so the string is either a result or an error message.
        Try
            ' New Object(-1) {} is an empty argument array, because the operation takes no
            ' parameters.
            Dim results() As Object = Me.Invoke("BDDList", New Object(-1) {})
            ' Invoke returns the response values with the return value at index 0. CType to String
            ' throws if the answer is not a string, and the Catch below then turns that into a
            ' message as well.
            Return CType(results(0), String)
        Catch ex As Exception
            ' Transport errors, SOAP faults, timeouts and the cast all arrive here. The text goes
            ' back as if it were the result, so callers cannot tell these apart by type.
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Registrar", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Registrar(ByVal sCarpetaElvitor As String, ByVal sSQL As String, ByVal sFailover As String, ByVal sInstancia As String, ByVal sBDD As String, ByVal sStandard As String, ByVal sKey As String, ByVal sLicencias As String, ByVal sKeyL As String) As String
        ' Nine strings are sent in one request. A failure anywhere returns the exception text, not
        ' a partial result.
        Try
            ' Invoke maps array items to the method's parameters by position, so this order must
            ' match the parameter list exactly.
            Dim results() As Object = Me.Invoke("Registrar", New Object() {sCarpetaElvitor, sSQL, sFailover, sInstancia, sBDD, sStandard, sKey, sLicencias, sKeyL})
            ' Only results(0) is read; the response carries a single return value.
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/RegistrarL", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function RegistrarL(sLicencias As String, sKey As String, lCloud As Boolean) As String
        Try
            ' lCloud is sent as a boolean, not text.
            Dim results() As Object = Me.Invoke("RegistrarL", New Object() {sLicencias, sKey, lCloud})
            ' The answer is cast to String, as in the other text operations.
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/ServerKey", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function ServerKey(ByVal sKey As String, ByVal sIV As String) As String
        Try
            ' ServerKey and ServerUnKey send the same two strings, sKey then sIV, and differ only
            ' in the operation name and SOAP action.
            Dim results() As Object = Me.Invoke("ServerKey", New Object() {sKey, sIV})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/ServerUnKey", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function ServerUnKey(ByVal sKey As String, ByVal sIV As String) As String
        Try
            Dim results() As Object = Me.Invoke("ServerUnKey", New Object() {sKey, sIV})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Standard", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Standard(ByVal sBDD As String) As String
        Try
            ' Standard, Instancia, Key, CarpetaElvitor, SQL, Failover and ClaveList each send just
            ' sBDD and return the server's string, or the exception text on failure.
            Dim results() As Object = Me.Invoke("Standard", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Instancia", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Instancia(ByVal sBDD As String) As String
        Try
            Dim results() As Object = Me.Invoke("Instancia", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Key", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Key(ByVal sBDD As String) As String
        Try
            Dim results() As Object = Me.Invoke("Key", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Cloud", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Cloud() As Boolean
        Try
            Dim results() As Object = Me.Invoke("Cloud", New Object(-1) {})
            ' The answer is cast to Boolean rather than String. An answer that cannot be converted
            ' throws, and the Catch handles it like a network failure.
            Return CType(results(0), Boolean)
        Catch ex As Exception
            ' Any failure returns False, the same value as a server answering False, so this
            ' result cannot tell an unreachable server from a negative answer.
            Return False
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/KeyL", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function KeyL() As String
        Try
            ' KeyL sends no arguments, while KeyLBDD below sends sBDD. Their failure results also
            ' differ: the exception text here, an empty string there.
            Dim results() As Object = Me.Invoke("KeyL", New Object(-1) {})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/KeyLBDD", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function KeyLBDD(ByVal sBDD As String) As String
        Try
            Dim results() As Object = Me.Invoke("KeyLBDD", New Object() {sBDD})
            ' A server answer of "" and a failed call look identical to the caller.
            Return CType(results(0), String)
        Catch ex As Exception
            ' Failure here gives an empty string, not the exception text.
            Return ""
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Licencias", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Licencias() As String
        Try
            ' Licencias sends no arguments and returns the exception text on failure, unlike
            ' LicenciasBDD below.
            Dim results() As Object = Me.Invoke("Licencias", New Object(-1) {})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/LicenciasBDD", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function LicenciasBDD(ByVal sBDD As String) As String
        Try
            Dim results() As Object = Me.Invoke("LicenciasBDD", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            ' Failure here gives "0", not the exception text, so callers receive the same value as
            ' a server answering "0".
            Return "0"
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/CarpetaElvitor", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function CarpetaElvitor(ByVal sBDD As String) As String
        Try
            ' Sends only sBDD; the reply string is returned as is.
            Dim results() As Object = Me.Invoke("CarpetaElvitor", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/SQL", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function SQL(ByVal sBDD As String) As String
        Try
            ' Same single-argument pattern, keyed by sBDD.
            Dim results() As Object = Me.Invoke("SQL", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Failover", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Failover(ByVal sBDD As String) As String
        Try
            ' Same single-argument pattern, keyed by sBDD.
            Dim results() As Object = Me.Invoke("Failover", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/Clave", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Clave(ByVal sBDD As String, ByVal sClave As String, ByVal nID As Integer) As String
        Try
            ' nID is sent as an integer, in the third position.
            Dim results() As Object = Me.Invoke("Clave", New Object() {sBDD, sClave, nID})
            ' The order sent is sBDD, sClave, nID, matching the parameter list.
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/KeyC", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function KeyC(ByVal sBDD As String, ByVal nID As Integer) As String
        Try
            ' KeyC sends sBDD first, then nID as an integer, without the sClave argument that
            ' Clave sends.
            Dim results() As Object = Me.Invoke("KeyC", New Object() {sBDD, nID})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/RegistrarC", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function RegistrarC(ByVal sBDD As String, ByVal nID As Integer, ByVal sClave As String, ByVal sValor As String, ByVal sKey As String) As String
        Try
            ' Argument order is database, nID, sClave, sValor, sKey, matching the parameter list.
            Dim results() As Object = Me.Invoke("RegistrarC", New Object() {sBDD, nID, sClave, sValor, sKey})
            ' As in the other operations, only the first response value is read.
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sollarex.com/elvitor_ws/ClaveList", RequestNamespace:="http://sollarex.com/elvitor_ws/", ResponseNamespace:="http://sollarex.com/elvitor_ws/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function ClaveList(ByVal sBDD As String) As String
        Try
            ' Sends only sBDD. A list comes back as a single string, or as the exception text on
            ' failure.
            Dim results() As Object = Me.Invoke("ClaveList", New Object() {sBDD})
            Return CType(results(0), String)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns False for Nothing or empty input. Otherwise the URL must parse, or the Uri
    ''' constructor throws.
    ''' </summary>
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Within this class the method is called only from the constructor, with a URL built by
        ' concatenation, so these early returns do not trigger from that path.
        If ((url Is Nothing) _
                    OrElse (url Is String.Empty)) Then
            Return False
        End If
        ' System.Uri fills in the scheme's default port when the URL names none, 80 for http and
        ' 443 for https, so such URLs fail the port test below.
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024) _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return True
        End If
        ' Every host other than localhost, and localhost on ports below 1024, ends here.
        Return False

    End Function


End Class
