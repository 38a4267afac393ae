' Declares a second WCF service contract whose operations follow two calling conventions. Those
' that take sToken lead with sToken, sBDDLogin, sServer, sFailover and sBDD in that order, while
' the rest start directly with sServer, sFailover and sBDD; MensajeM6Tarea alone starts with
' sBDDLogin and has no token. No operation is marked one-way, so the Subs still wait for an empty
' reply and report service faults as exceptions. The System.Collections.ObjectModel import is
' needed because ObservableCollection appears unqualified in the signatures, both as arguments and
' as return types.
Imports System.Collections.ObjectModel
Imports System.ServiceModel

Namespace WCF
    
    ''' <summary>
    ''' A client endpoint's contract setting must name WCF.IWCF exactly; this string is independent
    ''' of the VB namespace, so editing it rather than the namespace is what breaks endpoint lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="WCF.IWCF")>  _
    Public Interface IWCF
        
        ''' <summary>
        ''' ActFormControlsObligatorios and ActFormControlsNoVisible have identical signatures and
        ''' differ only in operation name and action; both send nForm, nControl and the Boolean
        ''' lCheck and return a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ActFormControlsObligatorios", ReplyAction:="http://tempuri.org/IWCF/ActFormControlsObligatoriosResponse")>  _
        Function ActFormControlsObligatorios(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ActFormControlsNoVisible", ReplyAction:="http://tempuri.org/IWCF/ActFormControlsNoVisibleResponse")>  _
        Function ActFormControlsNoVisible(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean
        
        ''' <summary>
        ''' ActualizarBDD, DeSPaTable and DeSQLaTable each send aVars, aVarsImage and lLog;
        ''' ActualizarBDD and DeSPaTable both take sProcedure but return DatosBDD and DatosTable
        ''' respectively.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ActualizarBDD", ReplyAction:="http://tempuri.org/IWCF/ActualizarBDDResponse")>  _
        Function ActualizarBDD(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As ObservableCollection(Of Variable), ByVal aVarsImage As ObservableCollection(Of VariableImage), ByVal lLog As Boolean) As DatosBDD
        
        ''' <summary>
        ''' ADFSServer and HelpServer need no token: they take only the three connection arguments
        ''' and return a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ADFSServer", ReplyAction:="http://tempuri.org/IWCF/ADFSServerResponse")>  _
        Function ADFSServer(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        
        ''' <summary>
        ''' BorrarPanelsForm takes only nForm beyond the common prefix, while GrabarPanelsForm sends
        ''' the same form number together with a Panel collection.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/BorrarPanelsForm", ReplyAction:="http://tempuri.org/IWCF/BorrarPanelsFormResponse")>  _
        Function BorrarPanelsForm(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer) As Boolean
        
        ''' <summary>
        ''' The arguments match GrabarPerfilEntornoUsuario minus its trailing sFiltro, keeping
        ''' nForm, sPerfil, sUser and sNombre in the same order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/BorrarPerfilEntornoUsuario", ReplyAction:="http://tempuri.org/IWCF/BorrarPerfilEntornoUsuarioResponse")>  _
        Function BorrarPerfilEntornoUsuario(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sNombre As String) As Boolean
        
        ''' <summary>
        ''' CrearTareaM6 is a Sub but request-reply, so the caller blocks until the service answers;
        ''' dStart travels as an XML date-time value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/CrearTareaM6", ReplyAction:="http://tempuri.org/IWCF/CrearTareaM6Response")>  _
        Sub CrearTareaM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sTexto As String, ByVal dStart As Date, ByVal nAlarma As Integer)
        
        ''' <summary>
        ''' DeSPaTable sends a name in sProcedure, whereas DeSQLaTable sends text in sSQL; both
        ''' return DatosTable.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/DeSPaTable", ReplyAction:="http://tempuri.org/IWCF/DeSPaTableResponse")>  _
        Function DeSPaTable(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As ObservableCollection(Of Variable), ByVal aVarsImage As ObservableCollection(Of VariableImage), ByVal lLog As Boolean) As DatosTable
        
        ''' <summary>
        ''' sSQL crosses the wire as a plain string, and together with the two collections beside
        ''' it, it counts against the binding's message size quotas.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/DeSQLaTable", ReplyAction:="http://tempuri.org/IWCF/DeSQLaTableResponse")>  _
        Function DeSQLaTable(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sSQL As String, ByVal aVars As ObservableCollection(Of Variable), ByVal aVarsImage As ObservableCollection(Of VariableImage), ByVal lLog As Boolean) As DatosTable
        
        ''' <summary>
        ''' EnviarMensajeM6 takes two user strings, sUsuario then sUser; they are matched by element
        ''' name on the wire, so renaming or swapping the parameter names moves values to different
        ''' elements.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/EnviarMensajeM6", ReplyAction:="http://tempuri.org/IWCF/EnviarMensajeM6Response")>  _
        Sub EnviarMensajeM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sUser As String, ByVal sTexto As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/HelpServer", ReplyAction:="http://tempuri.org/IWCF/HelpServerResponse")>  _
        Function HelpServer(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        
        ''' <summary>
        ''' GetFormInicial, GetFormLogks, GetFormMessages and GetFormSAT share one shape: three
        ''' connection arguments in, one Integer out.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormInicial", ReplyAction:="http://tempuri.org/IWCF/GetFormInicialResponse")>  _
        Function GetFormInicial(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        ''' <summary>
        ''' GetFormControlsObligatorios and GetFormControlsNoVisible take the same seven arguments,
        ''' with sModelo after sPerfil, and both return a FormControlsCheck collection.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormControlsObligatorios", ReplyAction:="http://tempuri.org/IWCF/GetFormControlsObligatoriosResponse")>  _
        Function GetFormControlsObligatorios(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As ObservableCollection(Of FormControlsCheck)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormControlsNoVisible", ReplyAction:="http://tempuri.org/IWCF/GetFormControlsNoVisibleResponse")>  _
        Function GetFormControlsNoVisible(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As ObservableCollection(Of FormControlsCheck)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormLogks", ReplyAction:="http://tempuri.org/IWCF/GetFormLogksResponse")>  _
        Function GetFormLogks(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormMessages", ReplyAction:="http://tempuri.org/IWCF/GetFormMessagesResponse")>  _
        Function GetFormMessages(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        ''' <summary>
        ''' GetFormPrincipal and GetTituloPrincipal both add sPerfil to the three connection
        ''' arguments and return an Integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormPrincipal", ReplyAction:="http://tempuri.org/IWCF/GetFormPrincipalResponse")>  _
        Function GetFormPrincipal(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetFormSAT", ReplyAction:="http://tempuri.org/IWCF/GetFormSATResponse")>  _
        Function GetFormSAT(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetIdiomas", ReplyAction:="http://tempuri.org/IWCF/GetIdiomasResponse")>  _
        Function GetIdiomas(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As ObservableCollection(Of Idioma)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GetTituloPrincipal", ReplyAction:="http://tempuri.org/IWCF/GetTituloPrincipalResponse")>  _
        Function GetTituloPrincipal(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String) As Integer
        
        ''' <summary>
        ''' GrabarLastTop sends sPerfil, sUser, nForm and sCodigo under a token; LeerLastTop takes
        ''' sLT and then the same sPerfil, sUser and nForm in that order, without a token, and
        ''' returns a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GrabarLastTop", ReplyAction:="http://tempuri.org/IWCF/GrabarLastTopResponse")>  _
        Sub GrabarLastTop(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUser As String, ByVal nForm As Integer, ByVal sCodigo As String)
        
        ''' <summary>
        ''' The whole Panel collection is serialized into a single request, so a large panels list
        ''' can exceed the binding's message size limit.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GrabarPanelsForm", ReplyAction:="http://tempuri.org/IWCF/GrabarPanelsFormResponse")>  _
        Function GrabarPanelsForm(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal panels As ObservableCollection(Of Panel)) As Boolean
        
        ''' <summary>
        ''' sFiltro is the only argument GrabarPerfilEntornoUsuario has beyond
        ''' BorrarPerfilEntornoUsuario, and it comes last.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/GrabarPerfilEntornoUsuario", ReplyAction:="http://tempuri.org/IWCF/GrabarPerfilEntornoUsuarioResponse")>  _
        Function GrabarPerfilEntornoUsuario(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sNombre As String, ByVal sFiltro As String) As Boolean
        
        ''' <summary>
        ''' LeerColores and LeerLogos share a signature keyed by sAplicacion and return ColoresM and
        ''' Logos respectively.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerColores", ReplyAction:="http://tempuri.org/IWCF/LeerColoresResponse")>  _
        Function LeerColores(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sAplicacion As String) As ColoresM
        
        ''' <summary>
        ''' LeerDatosForm takes just nForm and nIdioma and returns Form, whereas LeerForm also needs
        ''' sPerfil, sUser, sModelo, sDescripcionPerfil and aClaves and returns DatosForm.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerDatosForm", ReplyAction:="http://tempuri.org/IWCF/LeerDatosFormResponse")>  _
        Function LeerDatosForm(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer) As Form
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerForm", ReplyAction:="http://tempuri.org/IWCF/LeerFormResponse")>  _
        Function LeerForm(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sModelo As String, ByVal sDescripcionPerfil As String, ByVal aClaves As ObservableCollection(Of Clave)) As DatosForm
        
        ''' <summary>
        ''' LeerForm2 places sEmpresa before aClaves and is a separate operation with its own
        ''' action, so the message shape of LeerForm stays as it is.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerForm2", ReplyAction:="http://tempuri.org/IWCF/LeerForm2Response")>  _
        Function LeerForm2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sModelo As String, ByVal sDescripcionPerfil As String, ByVal sEmpresa As String, ByVal aClaves As ObservableCollection(Of Clave)) As DatosForm
        
        ''' <summary>
        ''' LeerFormAcciones, LeerFormControles and LeerFormOpciones take identical arguments and
        ''' return collections of Accion, Control and Opcion respectively.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerFormAcciones", ReplyAction:="http://tempuri.org/IWCF/LeerFormAccionesResponse")>  _
        Function LeerFormAcciones(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As ObservableCollection(Of Accion)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerFormControles", ReplyAction:="http://tempuri.org/IWCF/LeerFormControlesResponse")>  _
        Function LeerFormControles(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As ObservableCollection(Of Control)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerFormOpciones", ReplyAction:="http://tempuri.org/IWCF/LeerFormOpcionesResponse")>  _
        Function LeerFormOpciones(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As ObservableCollection(Of Opcion)
        
        ''' <summary>
        ''' LeerFormOpciones2 appends sUsuario and sEmpresa to the LeerFormOpciones arguments and
        ''' returns the same Opcion collection.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerFormOpciones2", ReplyAction:="http://tempuri.org/IWCF/LeerFormOpciones2Response")>  _
        Function LeerFormOpciones2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String, ByVal sUsuario As String, ByVal sEmpresa As String) As ObservableCollection(Of Opcion)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerLastTop", ReplyAction:="http://tempuri.org/IWCF/LeerLastTopResponse")>  _
        Function LeerLastTop(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sLT As String, ByVal sPerfil As String, ByVal sUser As String, ByVal nForm As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerLogos", ReplyAction:="http://tempuri.org/IWCF/LeerLogosResponse")>  _
        Function LeerLogos(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sAplicacion As String) As Logos
        
        ''' <summary>
        ''' LeerMensaje takes two strings, sName and sMensaje, plus nIdioma, and returns a single
        ''' Mensaje object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerMensaje", ReplyAction:="http://tempuri.org/IWCF/LeerMensajeResponse")>  _
        Function LeerMensaje(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sName As String, ByVal sMensaje As String, ByVal nIdioma As Integer) As Mensaje
        
        ''' <summary>
        ''' LeerMensajeM6 returns DatosTable like DeSPaTable and DeSQLaTable, but takes no token and
        ''' only sUser beyond the connection arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerMensajeM6", ReplyAction:="http://tempuri.org/IWCF/LeerMensajeM6Response")>  _
        Function LeerMensajeM6(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String) As DatosTable
        
        ''' <summary>
        ''' LeerPerfil2 appends sEmpresa and LeerPerfil3 then appends m6User; all three send
        ''' sPassword without a token and return PerfilDatos.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerPerfil", ReplyAction:="http://tempuri.org/IWCF/LeerPerfilResponse")>  _
        Function LeerPerfil(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String) As PerfilDatos
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerPerfil2", ReplyAction:="http://tempuri.org/IWCF/LeerPerfil2Response")>  _
        Function LeerPerfil2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String, ByVal sEmpresa As String) As PerfilDatos
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerPerfil3", ReplyAction:="http://tempuri.org/IWCF/LeerPerfil3Response")>  _
        Function LeerPerfil3(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String, ByVal sEmpresa As String, ByVal m6User As String) As PerfilDatos
        
        ''' <summary>
        ''' LeerVersion and VersionStd share the same three-argument shape and both return a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LeerVersion", ReplyAction:="http://tempuri.org/IWCF/LeerVersionResponse")>  _
        Function LeerVersion(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        
        ''' <summary>
        ''' The parameter name sCódigo contains an accented character, and since parameter names
        ''' become element names, the service must expect that exact spelling, unlike the sCodigo
        ''' sent by GrabarLastTop and LogM6.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LockM6Form", ReplyAction:="http://tempuri.org/IWCF/LockM6FormResponse")>  _
        Function LockM6Form(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal lLock As Boolean, ByVal sClave As String, ByVal sCódigo As String, ByVal sUser As String) As String
        
        ''' <summary>
        ''' LogM6 has the longest argument list; all nine arguments after the prefix are Strings
        ''' except nForm, so passing them in the wrong order still compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LogM6", ReplyAction:="http://tempuri.org/IWCF/LogM6Response")>  _
        Sub LogM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String, ByVal sLinkDB As String, ByVal nForm As Integer, ByVal sValorA As String, ByVal sValorP As String, ByVal sVarSets As String, ByVal sNavList As String, ByVal sCodigo As String, ByVal sAccion As String)
        
        ''' <summary>
        ''' LogPrintExport places two Integers, nForm and nRegs, among its Strings; like LogM6 it is
        ''' a request-reply Sub, so logging calls still wait for the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/LogPrintExport", ReplyAction:="http://tempuri.org/IWCF/LogPrintExportResponse")>  _
        Sub LogPrintExport(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String, ByVal sMail As String, ByVal nForm As Integer, ByVal sObjetoDB As String, ByVal nRegs As Integer, ByVal sVars As String, ByVal sFilter As String, ByVal sNav As String)
        
        ''' <summary>
        ''' MensajeM6Tarea is the one operation that sends sBDDLogin with no sToken ahead of it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/MensajeM6Tarea", ReplyAction:="http://tempuri.org/IWCF/MensajeM6TareaResponse")>  _
        Sub MensajeM6Tarea(ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String)
        
        ''' <summary>
        ''' ObtenerOutputImageSP and ObtenerOutputSP have identical signatures and return DatosBDD;
        ''' unlike ActualizarBDD, they send no aVarsImage collection.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ObtenerOutputImageSP", ReplyAction:="http://tempuri.org/IWCF/ObtenerOutputImageSPResponse")>  _
        Function ObtenerOutputImageSP(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As ObservableCollection(Of Variable), ByVal lLog As Boolean) As DatosBDD
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ObtenerOutputSP", ReplyAction:="http://tempuri.org/IWCF/ObtenerOutputSPResponse")>  _
        Function ObtenerOutputSP(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As ObservableCollection(Of Variable), ByVal lLog As Boolean) As DatosBDD
        
        ''' <summary>
        ''' ValorK needs no token: it returns a Boolean given sClave and sValor.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/ValorK", ReplyAction:="http://tempuri.org/IWCF/ValorKResponse")>  _
        Function ValorK(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sClave As String, ByVal sValor As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCF/VersionStd", ReplyAction:="http://tempuri.org/IWCF/VersionStdResponse")>  _
        Function VersionStd(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        
    End Interface
    
End Namespace
