' Typed client for the IWCF contract. It inherits ClientBase, which builds the channel from the
' endpoint chosen by the constructor, and each operation passes its arguments in the same order to
' MyBase.Channel and returns whatever the service sends back. Nothing is cached, checked or caught
' here, so communication, timeout and service faults reach the caller as exceptions, and a faulted
' ClientBase cannot be reused. Every Act, Borrar, Grabar, Log, DeS and Obtener call, plus
' CrearTareaM6, EnviarMensajeM6 and LockM6Form, leads with sToken and sBDDLogin before sServer,
' sFailover and sBDD. Every Get and Leer call, as well as ValorK, VersionStd, ADFSServer and
' HelpServer, starts at sServer. MensajeM6Tarea alone takes sBDDLogin without sToken.
Imports System.ServiceModel




Namespace WCF
  ''' <summary>
  ''' DebuggerStepThrough makes the debugger step over these wrappers, so to inspect a call, break
  ''' in the caller instead.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")> _
  Public Class WCFClient
    Inherits System.ServiceModel.ClientBase(Of Dralefen.WCF.IWCF)
    Implements Dralefen.WCF.IWCF


    ''' <summary>
    ''' Takes the endpoint for IWCF from the application configuration; ClientBase throws if the
    ''' configuration holds none, or more than one, for this contract.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub


    ''' <summary>
    ''' Selects a named endpoint element, so one configuration can hold several endpoints for IWCF
    ''' and the caller picks among them.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
      MyBase.New(endpointConfigurationName)
    End Sub


    ''' <summary>
    ''' Keeps the named endpoint's binding and behaviours but replaces its address with the given
    ''' string.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
      MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub


    ''' <summary>
    ''' Same as the overload above, but the replacement address arrives already built as an
    ''' EndpointAddress.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
      MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub


    ''' <summary>
    ''' Needs no configuration entry at all, because both binding and address are supplied in code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
      MyBase.New(binding, remoteAddress)
    End Sub


    ''' <summary>
    ''' Passes nForm, nControl and lCheck through unchanged; the Boolean comes from the service, not
    ''' from any local check.
    ''' </summary>
    Public Function ActFormControlsObligatorios(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean Implements Dralefen.WCF.IWCF.ActFormControlsObligatorios
      Return MyBase.Channel.ActFormControlsObligatorios(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm, nControl, lCheck)
    End Function


    ''' <summary>
    ''' Has exactly the same signature as ActFormControlsObligatorios, so swapping the two calls
    ''' still compiles; only the operation name tells them apart.
    ''' </summary>
    Public Function ActFormControlsNoVisible(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean Implements Dralefen.WCF.IWCF.ActFormControlsNoVisible
      Return MyBase.Channel.ActFormControlsNoVisible(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm, nControl, lCheck)
    End Function


    ''' <summary>
    ''' Sends both aVars and aVarsImage along with lLog and returns DatosBDD, whereas the
    ''' ObtenerOutput calls send no image collection.
    ''' </summary>
    Public Function ActualizarBDD(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Variable), ByVal aVarsImage As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage), ByVal lLog As Boolean) As Dralefen.WCF.DatosBDD Implements Dralefen.WCF.IWCF.ActualizarBDD
      Return MyBase.Channel.ActualizarBDD(sToken, sBDDLogin, sServer, sFailover, sBDD, sProcedure, aVars, aVarsImage, lLog)
    End Function


    ''' <summary>
    ''' Can be called without sToken or sBDDLogin, because it needs only the server triple and
    ''' returns a string.
    ''' </summary>
    Public Function ADFSServer(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String Implements Dralefen.WCF.IWCF.ADFSServer
      Return MyBase.Channel.ADFSServer(sServer, sFailover, sBDD)
    End Function


    Public Function BorrarPanelsForm(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer) As Boolean Implements Dralefen.WCF.IWCF.BorrarPanelsForm
      Return MyBase.Channel.BorrarPanelsForm(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm)
    End Function


    ''' <summary>
    ''' sPerfil, sUser and sNombre follow nForm in this order; GrabarPerfilEntornoUsuario takes the
    ''' same list plus sFiltro at the end.
    ''' </summary>
    Public Function BorrarPerfilEntornoUsuario(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sNombre As String) As Boolean Implements Dralefen.WCF.IWCF.BorrarPerfilEntornoUsuario
      Return MyBase.Channel.BorrarPerfilEntornoUsuario(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm, sPerfil, sUser, sNombre)
    End Function


    ''' <summary>
    ''' dStart and nAlarma are forwarded as given; as a Sub, it hands no value back to the caller.
    ''' </summary>
    Public Sub CrearTareaM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sTexto As String, ByVal dStart As Date, ByVal nAlarma As Integer) Implements Dralefen.WCF.IWCF.CrearTareaM6
      MyBase.Channel.CrearTareaM6(sToken, sBDDLogin, sServer, sFailover, sBDD, sUsuario, sTexto, dStart, nAlarma)
    End Sub


    ''' <summary>
    ''' DeSPaTable and DeSQLaTable share the same shape except for the sixth argument, which is
    ''' sProcedure here and sSQL there; both return DatosTable.
    ''' </summary>
    Public Function DeSPaTable(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Variable), ByVal aVarsImage As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage), ByVal lLog As Boolean) As Dralefen.WCF.DatosTable Implements Dralefen.WCF.IWCF.DeSPaTable
      Return MyBase.Channel.DeSPaTable(sToken, sBDDLogin, sServer, sFailover, sBDD, sProcedure, aVars, aVarsImage, lLog)
    End Function


    Public Function DeSQLaTable(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sSQL As String, ByVal aVars As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Variable), ByVal aVarsImage As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.VariableImage), ByVal lLog As Boolean) As Dralefen.WCF.DatosTable Implements Dralefen.WCF.IWCF.DeSQLaTable
      Return MyBase.Channel.DeSQLaTable(sToken, sBDDLogin, sServer, sFailover, sBDD, sSQL, aVars, aVarsImage, lLog)
    End Function


    ''' <summary>
    ''' Takes sUsuario and then sUser ahead of sTexto; swapping them still compiles, since all three
    ''' are strings.
    ''' </summary>
    Public Sub EnviarMensajeM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sUser As String, ByVal sTexto As String) Implements Dralefen.WCF.IWCF.EnviarMensajeM6
      MyBase.Channel.EnviarMensajeM6(sToken, sBDDLogin, sServer, sFailover, sBDD, sUsuario, sUser, sTexto)
    End Sub


    ''' <summary>
    ''' Returns the service's string unchanged, just as ADFSServer does for its own value.
    ''' </summary>
    Public Function HelpServer(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String Implements Dralefen.WCF.IWCF.HelpServer
      Return MyBase.Channel.HelpServer(sServer, sFailover, sBDD)
    End Function


    ''' <summary>
    ''' GetFormInicial, GetFormLogks, GetFormMessages and GetFormSAT share this three-argument shape
    ''' and all return an Integer.
    ''' </summary>
    Public Function GetFormInicial(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements Dralefen.WCF.IWCF.GetFormInicial
      Return MyBase.Channel.GetFormInicial(sServer, sFailover, sBDD)
    End Function


    ''' <summary>
    ''' Returns a collection of FormControlsCheck without needing a token, unlike
    ''' ActFormControlsObligatorios, which takes one.
    ''' </summary>
    Public Function GetFormControlsObligatorios(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.FormControlsCheck) Implements Dralefen.WCF.IWCF.GetFormControlsObligatorios
      Return MyBase.Channel.GetFormControlsObligatorios(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo)
    End Function


    Public Function GetFormControlsNoVisible(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.FormControlsCheck) Implements Dralefen.WCF.IWCF.GetFormControlsNoVisible
      Return MyBase.Channel.GetFormControlsNoVisible(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo)
    End Function


    Public Function GetFormLogks(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements Dralefen.WCF.IWCF.GetFormLogks
      Return MyBase.Channel.GetFormLogks(sServer, sFailover, sBDD)
    End Function


    Public Function GetFormMessages(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements Dralefen.WCF.IWCF.GetFormMessages
      Return MyBase.Channel.GetFormMessages(sServer, sFailover, sBDD)
    End Function


    ''' <summary>
    ''' Adds sPerfil to the server triple, the same shape GetTituloPrincipal uses; both return an
    ''' Integer.
    ''' </summary>
    Public Function GetFormPrincipal(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String) As Integer Implements Dralefen.WCF.IWCF.GetFormPrincipal
      Return MyBase.Channel.GetFormPrincipal(sServer, sFailover, sBDD, sPerfil)
    End Function


    Public Function GetFormSAT(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As Integer Implements Dralefen.WCF.IWCF.GetFormSAT
      Return MyBase.Channel.GetFormSAT(sServer, sFailover, sBDD)
    End Function


    Public Function GetIdiomas(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Idioma) Implements Dralefen.WCF.IWCF.GetIdiomas
      Return MyBase.Channel.GetIdiomas(sServer, sFailover, sBDD)
    End Function


    Public Function GetTituloPrincipal(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String) As Integer Implements Dralefen.WCF.IWCF.GetTituloPrincipal
      Return MyBase.Channel.GetTituloPrincipal(sServer, sFailover, sBDD, sPerfil)
    End Function


    ''' <summary>
    ''' The argument order differs from LeerLastTop: here sPerfil, sUser, nForm and sCodigo follow
    ''' the token pair, while there sLT, sPerfil, sUser and nForm follow the triple.
    ''' </summary>
    Public Sub GrabarLastTop(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUser As String, ByVal nForm As Integer, ByVal sCodigo As String) Implements Dralefen.WCF.IWCF.GrabarLastTop
      MyBase.Channel.GrabarLastTop(sToken, sBDDLogin, sServer, sFailover, sBDD, sPerfil, sUser, nForm, sCodigo)
    End Sub


    ''' <summary>
    ''' panels is sent as an ObservableCollection of Panel, and the Boolean result is whatever the
    ''' service reports.
    ''' </summary>
    Public Function GrabarPanelsForm(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal panels As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Panel)) As Boolean Implements Dralefen.WCF.IWCF.GrabarPanelsForm
      Return MyBase.Channel.GrabarPanelsForm(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm, panels)
    End Function


    Public Function GrabarPerfilEntornoUsuario(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sNombre As String, ByVal sFiltro As String) As Boolean Implements Dralefen.WCF.IWCF.GrabarPerfilEntornoUsuario
      Return MyBase.Channel.GrabarPerfilEntornoUsuario(sToken, sBDDLogin, sServer, sFailover, sBDD, nForm, sPerfil, sUser, sNombre, sFiltro)
    End Function


    ''' <summary>
    ''' LeerColores and LeerLogos take the same sAplicacion argument and differ only in result type,
    ''' ColoresM versus Logos.
    ''' </summary>
    Public Function LeerColores(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sAplicacion As String) As Dralefen.WCF.ColoresM Implements Dralefen.WCF.IWCF.LeerColores
      Return MyBase.Channel.LeerColores(sServer, sFailover, sBDD, sAplicacion)
    End Function


    ''' <summary>
    ''' Takes only nForm and nIdioma and returns Form. LeerForm instead adds sPerfil, sUser,
    ''' sModelo, sDescripcionPerfil and aClaves, and returns DatosForm.
    ''' </summary>
    Public Function LeerDatosForm(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer) As Dralefen.WCF.Form Implements Dralefen.WCF.IWCF.LeerDatosForm
      Return MyBase.Channel.LeerDatosForm(sServer, sFailover, sBDD, nForm, nIdioma)
    End Function


    Public Function LeerForm(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sModelo As String, ByVal sDescripcionPerfil As String, ByVal aClaves As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Clave)) As Dralefen.WCF.DatosForm Implements Dralefen.WCF.IWCF.LeerForm
      Return MyBase.Channel.LeerForm(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sUser, sModelo, sDescripcionPerfil, aClaves)
    End Function


    ''' <summary>
    ''' Identical to LeerForm except that sEmpresa sits between sDescripcionPerfil and aClaves, so a
    ''' positional call copied from LeerForm must be adjusted.
    ''' </summary>
    Public Function LeerForm2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sModelo As String, ByVal sDescripcionPerfil As String, ByVal sEmpresa As String, ByVal aClaves As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Clave)) As Dralefen.WCF.DatosForm Implements Dralefen.WCF.IWCF.LeerForm2
      Return MyBase.Channel.LeerForm2(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sUser, sModelo, sDescripcionPerfil, sEmpresa, aClaves)
    End Function


    ''' <summary>
    ''' LeerFormAcciones, LeerFormControles and LeerFormOpciones take the same seven arguments and
    ''' differ only in the element type of the returned collection.
    ''' </summary>
    Public Function LeerFormAcciones(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Accion) Implements Dralefen.WCF.IWCF.LeerFormAcciones
      Return MyBase.Channel.LeerFormAcciones(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo)
    End Function


    Public Function LeerFormControles(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Control) Implements Dralefen.WCF.IWCF.LeerFormControles
      Return MyBase.Channel.LeerFormControles(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo)
    End Function


    Public Function LeerFormOpciones(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Opcion) Implements Dralefen.WCF.IWCF.LeerFormOpciones
      Return MyBase.Channel.LeerFormOpciones(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo)
    End Function


    ''' <summary>
    ''' Extends LeerFormOpciones with sUsuario and then sEmpresa at the end.
    ''' </summary>
    Public Function LeerFormOpciones2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String, ByVal sUsuario As String, ByVal sEmpresa As String) As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Opcion) Implements Dralefen.WCF.IWCF.LeerFormOpciones2
      Return MyBase.Channel.LeerFormOpciones2(sServer, sFailover, sBDD, nForm, nIdioma, sPerfil, sModelo, sUsuario, sEmpresa)
    End Function


    Public Function LeerLastTop(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sLT As String, ByVal sPerfil As String, ByVal sUser As String, ByVal nForm As Integer) As String Implements Dralefen.WCF.IWCF.LeerLastTop
      Return MyBase.Channel.LeerLastTop(sServer, sFailover, sBDD, sLT, sPerfil, sUser, nForm)
    End Function


    Public Function LeerLogos(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sAplicacion As String) As Dralefen.WCF.Logos Implements Dralefen.WCF.IWCF.LeerLogos
      Return MyBase.Channel.LeerLogos(sServer, sFailover, sBDD, sAplicacion)
    End Function


    ''' <summary>
    ''' sName and sMensaje are both strings placed before nIdioma, so only their position
    ''' distinguishes them.
    ''' </summary>
    Public Function LeerMensaje(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sName As String, ByVal sMensaje As String, ByVal nIdioma As Integer) As Dralefen.WCF.Mensaje Implements Dralefen.WCF.IWCF.LeerMensaje
      Return MyBase.Channel.LeerMensaje(sServer, sFailover, sBDD, sName, sMensaje, nIdioma)
    End Function


    ''' <summary>
    ''' Returns DatosTable, the same result type as DeSPaTable and DeSQLaTable, but needs no token.
    ''' </summary>
    Public Function LeerMensajeM6(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String) As Dralefen.WCF.DatosTable Implements Dralefen.WCF.IWCF.LeerMensajeM6
      Return MyBase.Channel.LeerMensajeM6(sServer, sFailover, sBDD, sUser)
    End Function


    ''' <summary>
    ''' sPassword is passed as a plain string argument; how it travels depends on the binding chosen
    ''' when the client was constructed.
    ''' </summary>
    Public Function LeerPerfil(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String) As Dralefen.WCF.PerfilDatos Implements Dralefen.WCF.IWCF.LeerPerfil
      Return MyBase.Channel.LeerPerfil(sServer, sFailover, sBDD, sPerfil, sUsuario, sPassword, nIdioma, sModelo)
    End Function


    ''' <summary>
    ''' LeerPerfil2 appends sEmpresa to LeerPerfil's eight arguments, and LeerPerfil3 appends
    ''' sEmpresa and then m6User.
    ''' </summary>
    Public Function LeerPerfil2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String, ByVal sEmpresa As String) As Dralefen.WCF.PerfilDatos Implements Dralefen.WCF.IWCF.LeerPerfil2
      Return MyBase.Channel.LeerPerfil2(sServer, sFailover, sBDD, sPerfil, sUsuario, sPassword, nIdioma, sModelo, sEmpresa)
    End Function


    Public Function LeerPerfil3(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sPerfil As String, ByVal sUsuario As String, ByVal sPassword As String, ByVal nIdioma As Integer, ByVal sModelo As String, ByVal sEmpresa As String, ByVal m6User As String) As Dralefen.WCF.PerfilDatos Implements Dralefen.WCF.IWCF.LeerPerfil3
      Return MyBase.Channel.LeerPerfil3(sServer, sFailover, sBDD, sPerfil, sUsuario, sPassword, nIdioma, sModelo, sEmpresa, m6User)
    End Function


    ''' <summary>
    ''' LeerVersion and VersionStd share the triple-only shape and both return a string.
    ''' </summary>
    Public Function LeerVersion(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String Implements Dralefen.WCF.IWCF.LeerVersion
      Return MyBase.Channel.LeerVersion(sServer, sFailover, sBDD)
    End Function


    ''' <summary>
    ''' Returns a String rather than a Boolean, with lLock placed before sClave, sCódigo and sUser.
    ''' </summary>
    Public Function LockM6Form(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal lLock As Boolean, ByVal sClave As String, ByVal sCódigo As String, ByVal sUser As String) As String Implements Dralefen.WCF.IWCF.LockM6Form
      Return MyBase.Channel.LockM6Form(sToken, sBDDLogin, sServer, sFailover, sBDD, lLock, sClave, sCódigo, sUser)
    End Function


    ''' <summary>
    ''' Takes fourteen positional arguments, mostly strings; sValorA, sValorP, sVarSets, sNavList,
    ''' sCodigo and sAccion must stay in this order, because the compiler will not catch a swap.
    ''' </summary>
    Public Sub LogM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String, ByVal sLinkDB As String, ByVal nForm As Integer, ByVal sValorA As String, ByVal sValorP As String, ByVal sVarSets As String, ByVal sNavList As String, ByVal sCodigo As String, ByVal sAccion As String) Implements Dralefen.WCF.IWCF.LogM6
      MyBase.Channel.LogM6(sToken, sBDDLogin, sServer, sFailover, sBDD, sUser, sLinkDB, nForm, sValorA, sValorP, sVarSets, sNavList, sCodigo, sAccion)
    End Sub


    ''' <summary>
    ''' nRegs is the only Integer after nForm, and sVars, sFilter and sNav close the argument list.
    ''' </summary>
    Public Sub LogPrintExport(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String, ByVal sMail As String, ByVal nForm As Integer, ByVal sObjetoDB As String, ByVal nRegs As Integer, ByVal sVars As String, ByVal sFilter As String, ByVal sNav As String) Implements Dralefen.WCF.IWCF.LogPrintExport
      MyBase.Channel.LogPrintExport(sToken, sBDDLogin, sServer, sFailover, sBDD, sUser, sMail, nForm, sObjetoDB, nRegs, sVars, sFilter, sNav)
    End Sub


    Public Sub MensajeM6Tarea(ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUser As String) Implements Dralefen.WCF.IWCF.MensajeM6Tarea
      MyBase.Channel.MensajeM6Tarea(sBDDLogin, sServer, sFailover, sBDD, sUser)
    End Sub


    ''' <summary>
    ''' ObtenerOutputImageSP and ObtenerOutputSP send aVars but no image collection, and return
    ''' DatosBDD like ActualizarBDD does.
    ''' </summary>
    Public Function ObtenerOutputImageSP(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Variable), ByVal lLog As Boolean) As Dralefen.WCF.DatosBDD Implements Dralefen.WCF.IWCF.ObtenerOutputImageSP
      Return MyBase.Channel.ObtenerOutputImageSP(sToken, sBDDLogin, sServer, sFailover, sBDD, sProcedure, aVars, lLog)
    End Function


    Public Function ObtenerOutputSP(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As System.Collections.ObjectModel.ObservableCollection(Of Dralefen.WCF.Variable), ByVal lLog As Boolean) As Dralefen.WCF.DatosBDD Implements Dralefen.WCF.IWCF.ObtenerOutputSP
      Return MyBase.Channel.ObtenerOutputSP(sToken, sBDDLogin, sServer, sFailover, sBDD, sProcedure, aVars, lLog)
    End Function


    ''' <summary>
    ''' Returns the service's Boolean for the sClave and sValor pair; no comparison happens on the
    ''' client.
    ''' </summary>
    Public Function ValorK(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sClave As String, ByVal sValor As String) As Boolean Implements Dralefen.WCF.IWCF.ValorK
      Return MyBase.Channel.ValorK(sServer, sFailover, sBDD, sClave, sValor)
    End Function


    Public Function VersionStd(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String Implements Dralefen.WCF.IWCF.VersionStd
      Return MyBase.Channel.VersionStd(sServer, sFailover, sBDD)
    End Function

  End Class

End Namespace
