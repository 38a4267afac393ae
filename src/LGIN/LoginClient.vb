Imports Dralefen.LGIN
Imports System.CodeDom.Compiler
Imports System.ServiceModel
Imports System.Diagnostics

Namespace LGIN
''' <summary>
''' WCF proxy for ILogin. Each method forwards its arguments unchanged to the channel and returns
''' the service's result as is. Nothing is caught here, so communication and fault exceptions reach
''' the caller. After a fault the client is left faulted and must be aborted and recreated, not
''' reused. DebuggerStepThrough makes the debugger step over these members.
''' </summary>
<DebuggerStepThroughAttribute(),
 GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
Public Class LoginClient
    Inherits ClientBase(Of ILogin)
    Implements ILogin

    ''' <summary>
    ''' Uses the ILogin endpoint from the application's configuration. It throws if the
    ''' configuration has no such endpoint or more than one.
    ''' </summary>
    Public Sub New()
        ' With no arguments, ClientBase reads the endpoint information from the application
        ' configuration when the client is built, so a missing or ambiguous ILogin endpoint
        ' surfaces here rather than on the first operation call.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The name must match an endpoint name in the configuration.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' The address given here replaces the one in the named configuration endpoint.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Same as the string overload above, except the address arrives as an EndpointAddress, which
    ''' can carry identity and headers in addition to the URI.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Builds the client from code alone, without reading the configuration file.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Every operation starts with the same four arguments, token, server, failover and database,
    ''' in that order. The meaning of each Integer result is set by the service.
    ''' </summary>
    Public Function ActivarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer Implements ILogin.ActivarUsuario
        ' Channel is the typed ILogin channel that ClientBase manages. The call is synchronous and
        ' blocks until the service replies or the binding's send timeout elapses, and the Integer
        ' is returned with no translation.
        Return MyBase.Channel.ActivarUsuario(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    ''' <summary>
    ''' Same five-argument shape as ActivarUsuario, with the user id last. Every parameter is a
    ''' String, so swapping sIDUser with one of the four leading arguments still compiles and goes
    ''' unnoticed until the service handles the call.
    ''' </summary>
    Public Function BorrarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer Implements ILogin.BorrarUsuario
        Return MyBase.Channel.BorrarUsuario(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    ''' <summary>
    ''' Unlike its neighbours, the fifth argument is an Integer, nIdioma, and no user id is passed.
    ''' </summary>
    Public Function Crear2FA(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nIdioma As Integer) As Integer Implements ILogin.Crear2FA
        Return MyBase.Channel.Crear2FA(sToken, sServer, sFailover, sBDD, nIdioma)
    End Function

    ''' <summary>
    ''' Six arguments: the user id, then the password, both forwarded untouched. Reversing those two
    ''' still compiles because both are String.
    ''' </summary>
    Public Function CrearPassword(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sPassword As String) As Integer Implements ILogin.CrearPassword
        Return MyBase.Channel.CrearPassword(sToken, sServer, sFailover, sBDD, sIDUser, sPassword)
    End Function

    ''' <summary>
    ''' Returns a String rather than the Integer that most operations here return, so its result
    ''' must be handled separately from the Integer results.
    ''' </summary>
    Public Function CrearUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sMail As String) As String Implements ILogin.CrearUsuario
        Return MyBase.Channel.CrearUsuario(sToken, sServer, sFailover, sBDD, sIDUser, sMail)
    End Function

    ''' <summary>
    ''' Two token strings travel in this call: sToken in the first position, as in every operation,
    ''' and sTokenD in the fifth. The proxy forwards both without comparing them.
    ''' </summary>
    Public Function DelToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sTokenD As String) As Integer Implements ILogin.DelToken
        Return MyBase.Channel.DelToken(sToken, sServer, sFailover, sBDD, sTokenD)
    End Function

    ''' <summary>
    ''' sHostLike is forwarded as is. Any matching it implies happens at the service, not in this
    ''' proxy.
    ''' </summary>
    Public Function DelTokens(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sHostLike As String) As Integer Implements ILogin.DelTokens
        Return MyBase.Channel.DelTokens(sToken, sServer, sFailover, sBDD, sIDUser, sHostLike)
    End Function

    Public Function DesactivarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer Implements ILogin.DesactivarUsuario
        Return MyBase.Channel.DesactivarUsuario(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    Public Function EstadoLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer Implements ILogin.EstadoLogin
        Return MyBase.Channel.EstadoLogin(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    ''' <summary>
    ''' Takes only the four common arguments and returns a String.
    ''' </summary>
    Public Function GetBDDLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String Implements ILogin.GetBDDLogin
        Return MyBase.Channel.GetBDDLogin(sToken, sServer, sFailover, sBDD)
    End Function

    ''' <summary>
    ''' The result type is String, not Boolean, so callers must interpret the text the service
    ''' returns.
    ''' </summary>
    Public Function GetIsActivoUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As String Implements ILogin.GetIsActivoUsuario
        Return MyBase.Channel.GetIsActivoUsuario(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    Public Function GetMailUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As String Implements ILogin.GetMailUsuario
        Return MyBase.Channel.GetMailUsuario(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    ''' <summary>
    ''' Host and IP go last, after the user id.
    ''' </summary>
    Public Function GetToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sHost As String, ByVal sIP As String) As String Implements ILogin.GetToken
        ' GetToken has seven arguments, more than any other operation here. sToken still comes
        ' first, so even this call needs a value in the leading token position.
        Return MyBase.Channel.GetToken(sToken, sServer, sFailover, sBDD, sIDUser, sHost, sIP)
    End Function

    ''' <summary>
    ''' GetUsuariosIn and GetUsuariosInBDD take only the four common arguments. Their 2-suffixed
    ''' variants add one user string in the fifth position, and all four return Integer.
    ''' </summary>
    Public Function GetUsuariosIn(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements ILogin.GetUsuariosIn
        Return MyBase.Channel.GetUsuariosIn(sToken, sServer, sFailover, sBDD)
    End Function

    Public Function GetUsuariosIn2(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String) As Integer Implements ILogin.GetUsuariosIn2
        Return MyBase.Channel.GetUsuariosIn2(sToken, sServer, sFailover, sBDD, sUser)
    End Function

    Public Function GetUsuariosInBDD(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements ILogin.GetUsuariosInBDD
        Return MyBase.Channel.GetUsuariosInBDD(sToken, sServer, sFailover, sBDD)
    End Function

    ''' <summary>
    ''' The fifth parameter is named sUsuer here and sUser in GetUsuariosIn2. The proxy's own
    ''' parameter names are not what the channel sends; the ILogin contract defines the message.
    ''' </summary>
    Public Function GetUsuariosInBDD2(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuer As String) As Integer Implements ILogin.GetUsuariosInBDD2
        Return MyBase.Channel.GetUsuariosInBDD2(sToken, sServer, sFailover, sBDD, sUsuer)
    End Function

    ''' <summary>
    ''' ResetLogin targets one user id, while ResetLogins below takes only the four common
    ''' arguments.
    ''' </summary>
    Public Function ResetLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer Implements ILogin.ResetLogin
        Return MyBase.Channel.ResetLogin(sToken, sServer, sFailover, sBDD, sIDUser)
    End Function

    Public Function ResetLogins(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements ILogin.ResetLogins
        Return MyBase.Channel.ResetLogins(sToken, sServer, sFailover, sBDD)
    End Function

    ''' <summary>
    ''' sMail is the sixth argument, after the user id, in the same order as CrearUsuario.
    ''' </summary>
    Public Function SetMailUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sMail As String) As Integer Implements ILogin.SetMailUsuario
        Return MyBase.Channel.SetMailUsuario(sToken, sServer, sFailover, sBDD, sIDUser, sMail)
    End Function

    ''' <summary>
    ''' sCode goes fifth and no user id is passed, as with Crear2FA.
    ''' </summary>
    Public Function Validar2FA(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sCode As String) As Integer Implements ILogin.Validar2FA
        Return MyBase.Channel.Validar2FA(sToken, sServer, sFailover, sBDD, sCode)
    End Function

    ''' <summary>
    ''' Same argument order as CrearPassword: the user id, then the password.
    ''' </summary>
    Public Function ValidarLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sPassword As String) As Integer Implements ILogin.ValidarLogin
        Return MyBase.Channel.ValidarLogin(sToken, sServer, sFailover, sBDD, sIDUser, sPassword)
    End Function

    ''' <summary>
    ''' Takes only the four common arguments; the Integer result is returned unchanged.
    ''' </summary>
    Public Function ValidarToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements ILogin.ValidarToken
        Return MyBase.Channel.ValidarToken(sToken, sServer, sFailover, sBDD)
    End Function
End Class
End Namespace
