' Declares a WCF service contract that a client channel implements at runtime, so calling any
' method sends one SOAP request and waits for the matching reply. None of the operations is marked
' one-way, and each reply is a plain Integer or String whose meaning the contract does not fix, so
' callers interpret the codes themselves. The interface holds no state, so everything the service
' receives travels in the arguments of each individual call.
Imports System.ServiceModel

Namespace LGIN
    
    ''' <summary>
    ''' Every operation sends sToken, sServer, sFailover and sBDD first, in that order, so each call
    ''' names its own server and database. The client endpoint's contract setting must match
    ''' ConfigurationName "LGIN.ILogin". That name does not follow the VB namespace Dralefen.LGIN,
    ''' so renaming the namespace leaves configuration alone, but changing the string does not.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="LGIN.ILogin")>  _
    Public Interface ILogin
        
        ''' <summary>
        ''' Action and ReplyAction pin the SOAP headers explicitly, but the operation name still
        ''' defaults to the method name, and each parameter name becomes an element name in the
        ''' request, so renaming ActivarUsuario or sIDUser breaks compatibility with the service
        ''' even though the headers stay the same.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/ActivarUsuario", ReplyAction:="http://tempuri.org/ILogin/ActivarUsuarioResponse")>  _
        Function ActivarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer
        
        ''' <summary>
        ''' BorrarUsuario, ActivarUsuario and DesactivarUsuario share one shape: the target is named
        ''' only by sIDUser after the four leading arguments, and an Integer comes back.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/BorrarUsuario", ReplyAction:="http://tempuri.org/ILogin/BorrarUsuarioResponse")>  _
        Function BorrarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer
        
        ''' <summary>
        ''' Crear2FA is the only operation here whose fifth argument is an Integer (nIdioma); no
        ''' argument names a user, so only the leading arguments go with the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/Crear2FA", ReplyAction:="http://tempuri.org/ILogin/Crear2FAResponse")>  _
        Function Crear2FA(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nIdioma As Integer) As Integer
        
        ''' <summary>
        ''' CrearPassword and ValidarLogin carry sPassword as a plain String argument, so how it is
        ''' protected on the wire is set by the endpoint binding's security settings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/CrearPassword", ReplyAction:="http://tempuri.org/ILogin/CrearPasswordResponse")>  _
        Function CrearPassword(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sPassword As String) As Integer
        
        ''' <summary>
        ''' CrearUsuario returns a String, while ActivarUsuario, BorrarUsuario and SetMailUsuario
        ''' return Integer; changing a return type changes the reply schema, and the two ends stop
        ''' agreeing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/CrearUsuario", ReplyAction:="http://tempuri.org/ILogin/CrearUsuarioResponse")>  _
        Function CrearUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sMail As String) As String
        
        ''' <summary>
        ''' sTokenD is a separate argument from the leading sToken, so the contract allows the token
        ''' being removed to differ from the one sent with the call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/DelToken", ReplyAction:="http://tempuri.org/ILogin/DelTokenResponse")>  _
        Function DelToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sTokenD As String) As Integer
        
        ''' <summary>
        ''' DelTokens narrows by sIDUser plus sHostLike, both sent as free strings; its Integer
        ''' result carries whatever the service reports.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/DelTokens", ReplyAction:="http://tempuri.org/ILogin/DelTokensResponse")>  _
        Function DelTokens(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sHostLike As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/DesactivarUsuario", ReplyAction:="http://tempuri.org/ILogin/DesactivarUsuarioResponse")>  _
        Function DesactivarUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/EstadoLogin", ReplyAction:="http://tempuri.org/ILogin/EstadoLoginResponse")>  _
        Function EstadoLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer
        
        ''' <summary>
        ''' GetBDDLogin, GetUsuariosIn, GetUsuariosInBDD and ResetLogins take nothing beyond the
        ''' four leading arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetBDDLogin", ReplyAction:="http://tempuri.org/ILogin/GetBDDLoginResponse")>  _
        Function GetBDDLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        
        ''' <summary>
        ''' GetIsActivoUsuario answers with a String, not a Boolean, so callers parse the text;
        ''' switching it to Boolean would change the XML type of the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetIsActivoUsuario", ReplyAction:="http://tempuri.org/ILogin/GetIsActivoUsuarioResponse")>  _
        Function GetIsActivoUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetMailUsuario", ReplyAction:="http://tempuri.org/ILogin/GetMailUsuarioResponse")>  _
        Function GetMailUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As String
        
        ''' <summary>
        ''' GetToken is the only operation taking sHost and sIP; the contract sends both as strings
        ''' and enforces no format on them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetToken", ReplyAction:="http://tempuri.org/ILogin/GetTokenResponse")>  _
        Function GetToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sHost As String, ByVal sIP As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetUsuariosIn", ReplyAction:="http://tempuri.org/ILogin/GetUsuariosInResponse")>  _
        Function GetUsuariosIn(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        ''' <summary>
        ''' GetUsuariosIn2 is a separate operation with its own action, so its extra sUser leaves
        ''' the message shape of GetUsuariosIn unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetUsuariosIn2", ReplyAction:="http://tempuri.org/ILogin/GetUsuariosIn2Response")>  _
        Function GetUsuariosIn2(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetUsuariosInBDD", ReplyAction:="http://tempuri.org/ILogin/GetUsuariosInBDDResponse")>  _
        Function GetUsuariosInBDD(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        ''' <summary>
        ''' The spelling sUsuer becomes an element name in the request; keep it unless the service
        ''' changes too, since it differs from the sUser sent by GetUsuariosIn2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/GetUsuariosInBDD2", ReplyAction:="http://tempuri.org/ILogin/GetUsuariosInBDD2Response")>  _
        Function GetUsuariosInBDD2(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuer As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/ResetLogin", ReplyAction:="http://tempuri.org/ILogin/ResetLoginResponse")>  _
        Function ResetLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/ResetLogins", ReplyAction:="http://tempuri.org/ILogin/ResetLoginsResponse")>  _
        Function ResetLogins(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/SetMailUsuario", ReplyAction:="http://tempuri.org/ILogin/SetMailUsuarioResponse")>  _
        Function SetMailUsuario(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sMail As String) As Integer
        
        ''' <summary>
        ''' Validar2FA sends sCode with no sIDUser, so the code travels only with what the leading
        ''' arguments supply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/Validar2FA", ReplyAction:="http://tempuri.org/ILogin/Validar2FAResponse")>  _
        Function Validar2FA(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sCode As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/ValidarLogin", ReplyAction:="http://tempuri.org/ILogin/ValidarLoginResponse")>  _
        Function ValidarLogin(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sIDUser As String, ByVal sPassword As String) As Integer
        
        ''' <summary>
        ''' ValidarToken carries nothing beyond the leading arguments, so the token it sends is the
        ''' same sToken that accompanies every other call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogin/ValidarToken", ReplyAction:="http://tempuri.org/ILogin/ValidarTokenResponse")>  _
        Function ValidarToken(ByVal sToken As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
    End Interface
    
End Namespace
