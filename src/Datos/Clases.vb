Namespace Datos
    ''' <summary>
    ''' The data classes of the local mode. Each one carries the wire names of the WCF class of the
    ''' same name (the DataMember Name, such as Accion.Accion or Panel.Panel), because m6ConexiónDB
    ''' and m6Global convert between the two by a JSON round trip that matches by name. Collections
    ''' are lists and start empty. The m6 tables of m6Schema.sql have columns with these names.
    ''' </summary>
    Partial Public Module Datos

        ''' <summary>
        ''' LeerMensaje and the other functions of the local mode match a variable to a parameter by
        ''' Nombre without its "@", case aside; Valor is text that ValorParametro converts to the
        ''' parameter's SQL type, for example "3,5" as 3.5 in a culture with a decimal comma.
        ''' </summary>
        Public Class Variable
            Public Property Nombre() As String
            Public Property Valor() As String
        End Class

        Public Class VariableImage
            Public Property Nombre() As String
            ''' <summary>
            ''' Sent as the stream's bytes through ToArray; a Nothing stream goes to the server as
            ''' NULL.
            ''' </summary>
            Public Property Valor() As IO.MemoryStream
        End Class

        ''' <summary>
        ''' Result of running a procedure: ReturnValue is its return value (the eLoginReturn codes
        ''' of m6ConexiónDB), Variable and Valor its first output parameter, Image that parameter's
        ''' bytes when it is binary, MsgError the server's error text and Log what ran.
        ''' </summary>
        Public Class DatosBDD
            ''' <summary>
            ''' Set only when the first output parameter comes back as a Byte array; Valor then
            ''' stays "".
            ''' </summary>
            Public Property Image() As Byte()
            ''' <summary>
            ''' Filled only when the caller asks for a log: one TextoLog line, then the error text
            ''' when the call fails.
            ''' </summary>
            Public Property Log() As String = ""
            Public Property MsgError() As String = ""
            ''' <summary>
            ''' Without a return value of its own, a failed call reports 9 (Error_SQL), while a call
            ''' that ran without one keeps 0.
            ''' </summary>
            Public Property ReturnValue() As Integer
            Public Property Valor() As String = ""
            ''' <summary>
            ''' The output parameter's name without its "@"; it stays "" when the procedure has no
            ''' output parameter.
            ''' </summary>
            Public Property Variable() As String = ""
        End Class

        ''' <summary>
        ''' Same as DatosBDD, with the result sets in Table instead of an output parameter.
        ''' </summary>
        Public Class DatosTable
            Public Property Log() As String = ""
            Public Property MsgError() As String = ""
            Public Property ReturnValue() As Integer
            ''' <summary>
            ''' The DataSet that the caller passed in, filled with every result set, so it can be
            ''' empty but is not Nothing after a failure.
            ''' </summary>
            Public Property Table() As DataSet
        End Class

        Public Class FormControlsCheck
            ''' <summary>
            ''' GetFormControlsNoVisible fills this with 1 minus Visible, so True means hidden;
            ''' GetFormControlsObligatorios fills it with Obligatorio.
            ''' </summary>
            Public Property Check() As Boolean
            Public Property Control() As Integer
            Public Property Edit() As Boolean
            Public Property Tipo() As String
            Public Property Titulo() As String
        End Class

        Public Class Idioma
            Public Property Descripcion() As String
            Public Property ID() As Integer
            Public Property ISO() As String
        End Class

        Public Class ColorM
            ''' <summary>
            ''' Read with GetByte, so the columns of m6Colores must be tinyint or the read fails.
            ''' </summary>
            Public Property R() As Byte
            Public Property G() As Byte
            Public Property B() As Byte
        End Class

        Public Class ColoresM
            ''' <summary>
            ''' LeerColores finds each of these properties by the text of the Color column, so a row
            ''' named otherwise is ignored and a colour without a row stays Nothing.
            ''' </summary>
            Public Property Back1() As ColorM
            Public Property Back2() As ColorM
            Public Property Back3() As ColorM
            Public Property Back4() As ColorM
            Public Property Fore1() As ColorM
        End Class

        Public Class Logos
            Public Property Logo1() As Byte()
            Public Property Logo2() As Byte()
        End Class

        Public Class Mensaje
            Public Property Mensaje() As String
            Public Property Name() As String
            ''' <summary>
            ''' When no row matches, LeerMensaje returns the message itself as Texto, so the caller
            ''' always gets text to show.
            ''' </summary>
            Public Property Texto() As String
        End Class

        Public Class Panel
            ''' <summary>
            ''' LeerForm2 returns the panels ordered by Col and then Row.
            ''' </summary>
            Public Property Col() As Integer
            Public Property Columns() As Integer
            Public Property Estado() As Integer
            Public Property IsHeigh0() As Boolean
            Public Property Panel() As Integer
            Public Property Row() As Integer
            Public Property Rows() As Integer
            Public Property Rows0() As Integer
            Public Property Visible() As Boolean
        End Class

        Public Class Form
            Public Property AutoPanels() As Boolean
            Public Property Form() As Integer
            Public Property FormsLNK() As String
            Public Property OpcionDefecto() As Boolean
            ''' <summary>
            ''' Leer converts a text column with Convert.ChangeType, which succeeds only for a
            ''' one-character value.
            ''' </summary>
            Public Property Tipo() As Char
            Public Property Titulo() As String
            Public Property TituloPerfil() As Integer
        End Class

        ''' <summary>
        ''' A profile key "ID:Clave=Valor". ObjetosDB, Opciones and Controls list the actions,
        ''' options and controls that the key restricts when ValorK holds for Clave and Valor.
        ''' </summary>
        Public Class Clave
            ''' <summary>
            ''' LeerForm2 looks up Clave and Valor in m6Clave; the restrictions apply only when
            ''' ValorK is True there, and a pair that is not stored applies none.
            ''' </summary>
            Public Property Clave() As String
            ''' <summary>
            ''' These lists start empty, so a key that arrives without them can still be walked
            ''' without a check for Nothing.
            ''' </summary>
            Public Property Controls() As New List(Of ControlK)
            Public Property ID() As Integer
            Public Property Key() As String
            Public Property ObjetosDB() As New List(Of String)
            Public Property Opciones() As New List(Of Integer)
            Public Property Valor() As String
            Public Property ValorK() As Boolean
        End Class

        ''' <summary>
        ''' Codes per property: 0 leaves it as loaded, 1 sets it, any other value clears it (for
        ''' Click, clears FormD).
        ''' </summary>
        Public Class ControlK
            ''' <summary>
            ''' Only a value other than 0 and 1 has an effect: it sets the control's FormD to 0. For
            ''' example Click = 2 clears the link, while 1 leaves it as loaded.
            ''' </summary>
            Public Property Click() As Integer
            ''' <summary>
            ''' For example Enabled = 2 makes the control's Enabled False, 1 makes it True and 0
            ''' keeps the loaded value.
            ''' </summary>
            Public Property Enabled() As Integer
            ''' <summary>
            ''' Matched to Control.ID of the form being read; a code whose control the form lacks is
            ''' skipped.
            ''' </summary>
            Public Property ID() As Integer
            Public Property LogChange() As Integer
            Public Property Obligatorio() As Integer
            Public Property Visible() As Integer
        End Class

        Public Class ControlAccion
            Public Property Accion() As String
            ''' <summary>
            ''' LeerFormControles attaches each action to the control whose ID equals this value.
            ''' </summary>
            Public Property Control() As Integer
            Public Property Evento() As String
            Public Property ObjetoDB() As String
        End Class

        Public Class Accion
            Public Property Accion() As String
            Public Property Descripcion() As String
            Public Property EnableIns() As Boolean
            Public Property EnableSel() As Boolean
            Public Property EnableUpd() As Boolean
            Public Property Final() As Integer
            Public Property FormLink() As Integer
            Public Property Imagen() As Byte()
            ''' <summary>
            ''' A profile key that holds removes every action whose ObjetoDB equals one listed for
            ''' the key in m6ClaveObjetoDB.
            ''' </summary>
            Public Property ObjetoDB() As String
            Public Property ObjetoDBFinal() As String
            Public Property ToolTip() As String
            Public Property m6LoginAcción() As Integer
            Public Property m6LoginActivo() As String
            Public Property m6LoginMail() As String
            Public Property m6LoginPassword() As String
            Public Property m6LoginUserID() As String
        End Class

        Public Class Control
            ''' <summary>
            ''' Replaced by LeerFormControles with the event actions of this control, in their
            ''' Orden.
            ''' </summary>
            Public Property AccionesControl() As New List(Of ControlAccion)
            Public Property CSSColumns() As String
            Public Property CSSControl() As String
            Public Property Codigo() As Boolean
            Public Property Columna() As Integer
            Public Property Defecto() As String
            Public Property Enabled() As Boolean
            ''' <summary>
            ''' Cleared to 0 by a ControlK Click code other than 0 and 1.
            ''' </summary>
            Public Property FormD() As Integer
            ''' <summary>
            ''' The key that ControlK codes and ControlAccion rows use to find this control.
            ''' </summary>
            Public Property ID() As Integer
            Public Property Imagen() As Byte()
            Public Property Imagen2() As Byte()
            Public Property Label() As String
            Public Property LinkDB() As String
            Public Property LogChange() As Boolean
            Public Property NewLine() As Boolean
            Public Property Obligatorio() As Boolean
            Public Property Orden() As Integer
            Public Property Parametros() As String
            Public Property SoloAlta() As Boolean
            Public Property Tamano() As Integer
            Public Property Tipo() As String
            Public Property ToolTip() As String
            Public Property VarSet() As Boolean
            ''' <summary>
            ''' Starts as loaded from m6Control and can be overwritten by each key that holds, so
            ''' with two keys the later one in aClaves wins.
            ''' </summary>
            Public Property Visible() As Boolean
        End Class

        Public Class Opcion
            Public Property Defecto() As Boolean
            Public Property Descripcion() As String
            Public Property Form() As Integer
            ''' <summary>
            ''' A profile key that holds removes the option with this ID when m6ClaveOpcion lists
            ''' it.
            ''' </summary>
            Public Property ID() As Integer
            Public Property Imagen() As Byte()
            Public Property Imagen2() As Byte()
            Public Property ProcesoWF() As Integer
            Public Property TipoForm() As Char
            Public Property VarVisible() As String
        End Class

        ''' <summary>
        ''' Filled from m6Entorno for the form, profile and user, ordered by Nombre.
        ''' </summary>
        Public Class OpcionUsuario
            Public Property Filtro() As String
            Public Property Nombre() As String
        End Class

        ''' <summary>
        ''' LeerPerfil3 reads these for the profile and user, ordered by Form and then Nombre.
        ''' </summary>
        Public Class Entorno
            Public Property Filtro() As String
            Public Property Form() As Integer
            Public Property Nombre() As String
        End Class

        ''' <summary>
        ''' LeerForm2 returns these ordered by Fila and then Columna.
        ''' </summary>
        Public Class Dashboard
            Public Property Columna() As Integer
            Public Property Columnas() As Integer
            Public Property Fila() As Integer
            Public Property Filas() As Integer
            Public Property Label() As String
            Public Property Panel() As Integer
        End Class

        ''' <summary>
        ''' Read by FormPadre, so these are the child forms laid out inside the form being read.
        ''' </summary>
        Public Class MultiForm
            Public Property Columna() As Integer
            Public Property Columnas() As Integer
            Public Property Fila() As Integer
            Public Property Filas() As Integer
            Public Property Form() As Integer
            Public Property HSplit() As Boolean
            Public Property Label() As String
            Public Property TipoForm() As Char
            Public Property VSplit() As Boolean
        End Class

        ''' <summary>
        ''' LeerForm2 returns these ordered by Proceso.
        ''' </summary>
        Public Class WorkFlow
            Public Property DDireccion() As String
            Public Property DDireccionD() As String
            Public Property DDireccionE() As String
            Public Property DEstado() As String
            Public Property DEstadoC() As String
            Public Property DEstadoR() As String
            Public Property DProceso() As String
            Public Property Direccion() As Integer
            Public Property DireccionD() As Integer
            Public Property DireccionE() As Integer
            Public Property Estado() As Integer
            Public Property EstadoC() As Integer
            Public Property EstadoR() As Integer
            Public Property ObjetoDB() As String
            Public Property Proceso() As Integer
        End Class

        Public Class PerfilDatos
            Public Property AccesoLog() As Boolean
            Public Property AccesoSat() As Boolean
            Public Property BDD() As String
            Public Property Descripcion() As String
            ''' <summary>
            ''' Replaced by LeerPerfil3 with the environments the user saved; Leer never sets a list
            ''' from a column.
            ''' </summary>
            Public Property Entornos() As New List(Of Entorno)
            Public Property Externo() As String
            Public Property Imagen() As Byte()
            Public Property Opciones() As New List(Of Opcion)
            Public Property Server() As String
            Public Property Titulos() As New List(Of Opcion)
            Public Property m6() As Boolean
        End Class

        ''' <summary>
        ''' The screen definition that LeerForm2 reads in one go.
        ''' </summary>
        Public Class DatosForm
            ''' <summary>
            ''' Each list is filled by LeerForm2 and then trimmed by the profile keys that hold.
            ''' </summary>
            Public Property Acciones() As New List(Of Accion)
            Public Property Controles() As New List(Of Control)
            Public Property Dashboards() As New List(Of Dashboard)
            ''' <summary>
            ''' LeerForm2 replaces this with LeerDatosForm's result, which is Nothing when the form
            ''' has no row in that language, so callers must check it.
            ''' </summary>
            Public Property Form() As New Form
            Public Property Forms() As New List(Of Form)
            Public Property MultiForms() As New List(Of MultiForm)
            Public Property Opciones() As New List(Of Opcion)
            Public Property OpcionesUsuario() As New List(Of OpcionUsuario)
            Public Property Panels() As New List(Of Panel)
            Public Property WorkFlows() As New List(Of WorkFlow)
        End Class

    End Module
End Namespace
