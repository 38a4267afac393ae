' Defines three serializable data contracts exchanged with a WCF service: DatosForm, which groups
' collections of related items plus a single Form, and the Accion and Control records it holds,
' where a Control in turn carries a collection of ControlAccion. Each class keeps its values in
' private backing fields and exposes them through DataMember properties, so DataContractSerializer
' reads and writes through the properties while field-based [Serializable] formatting works on the
' fields. Each data setter compares the incoming value with the stored one and only on a
' difference assigns it and calls the class's own RaisePropertyChanged. ExtensionData holds
' incoming elements the class does not recognize so they can travel back on a later send.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace WCF
''' <summary>
''' The contract Name and Namespace, not the class name, are what the serializer matches on the
''' wire, so changing either breaks exchange with a service that still uses the old values. Renaming
''' the VB class alone leaves the message format unchanged.
''' </summary>
<Serializable(),
 DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"),
 DataContract(Name:="DatosForm", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF")>
Public Class DatosForm
    Implements IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' ExtensionDataObject is not marked serializable, so this field must be excluded from
    ''' [Serializable] formatting; as a result, unknown elements kept here survive a WCF round trip
    ''' but are dropped by a binary round trip.
    ''' </summary>
    <NonSerialized()>
    Private extensionDataField As ExtensionDataObject

    ''' <summary>
    ''' OptionalField lets a serialized stream that lacks this field still deserialize, leaving it
    ''' Nothing. No constructor creates any of these collections, so code that calls Add on one must
    ''' first check for Nothing or assign a new collection.
    ''' </summary>
    <OptionalField()>
    Private AccionesField As ObservableCollection(Of Accion)

    <OptionalField()>
    Private ControlesField As ObservableCollection(Of Control)

    <OptionalField()>
    Private DashboardsField As ObservableCollection(Of Dashboard)

    ''' <summary>
    ''' Holds a single form alongside the Forms list; the two are stored independently and nothing
    ''' here keeps this one in that list.
    ''' </summary>
    <OptionalField()>
    Private FormField As Global.Dralefen.WCF.Form

    <OptionalField()>
    Private FormsField As ObservableCollection(Of Global.Dralefen.WCF.Form)

    <OptionalField()>
    Private MultiFormsField As ObservableCollection(Of MultiForm)

    <OptionalField()>
    Private OpcionesField As ObservableCollection(Of Opcion)

    <OptionalField()>
    Private OpcionesUsuarioField As ObservableCollection(Of OpcionUsuario)

    <OptionalField()>
    Private PanelsField As ObservableCollection(Of Panel)

    <OptionalField()>
    Private WorkFlowsField As ObservableCollection(Of WorkFlow)

    ''' <summary>
    ''' Has no DataMember attribute, so it is not itself a message element; the serializer fills and
    ''' reads it to carry unrecognized data. Its setter neither compares nor raises PropertyChanged.
    ''' </summary>
    Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' No DataMember sets an Order, so the serializer writes these members alphabetically by data
    ''' member name; in this class that happens to match the declaration order.
    ''' </summary>
    <DataMember()>
    Public Property Acciones() As ObservableCollection(Of Accion)
        Get
            Return Me.AccionesField
        End Get
        Set(ByVal value As ObservableCollection(Of Accion))
            ' Comparison is by reference: assigning the same collection again does nothing, while
            ' assigning a different collection with identical items still raises. Adding or
            ' removing items never passes through this setter; the ObservableCollection raises its
            ' own CollectionChanged for that.
            If Not Object.ReferenceEquals(Me.AccionesField, value) Then
                Me.AccionesField = value
                ' The string must match the property name exactly, or bound listeners will not
                ' refresh this property.
                Me.RaisePropertyChanged("Acciones")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Controles() As ObservableCollection(Of Control)
        Get
            Return Me.ControlesField
        End Get
        Set(ByVal value As ObservableCollection(Of Control))
            If Not Object.ReferenceEquals(Me.ControlesField, value) Then
                Me.ControlesField = value
                Me.RaisePropertyChanged("Controles")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Dashboards() As ObservableCollection(Of Dashboard)
        Get
            Return Me.DashboardsField
        End Get
        Set(ByVal value As ObservableCollection(Of Dashboard))
            If Not Object.ReferenceEquals(Me.DashboardsField, value) Then
                Me.DashboardsField = value
                Me.RaisePropertyChanged("Dashboards")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The type is written with a Global-rooted name because inside this class the bare name Form
    ''' would resolve to this property rather than to the Form type.
    ''' </summary>
    <DataMember()>
    Public Property Form() As Global.Dralefen.WCF.Form
        Get
            Return Me.FormField
        End Get
        Set(ByVal value As Global.Dralefen.WCF.Form)
            ' A newly assigned Form instance raises even if its contents equal the old one;
            ' changes made inside the same instance raise nothing here.
            If Not Object.ReferenceEquals(Me.FormField, value) Then
                Me.FormField = value
                Me.RaisePropertyChanged("Form")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Forms() As ObservableCollection(Of Global.Dralefen.WCF.Form)
        Get
            Return Me.FormsField
        End Get
        Set(ByVal value As ObservableCollection(Of Global.Dralefen.WCF.Form))
            ' Replacing the whole list raises "Forms"; changes to the Form property above are
            ' notified separately and do not touch this list.
            If Not Object.ReferenceEquals(Me.FormsField, value) Then
                Me.FormsField = value
                Me.RaisePropertyChanged("Forms")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property MultiForms() As ObservableCollection(Of MultiForm)
        Get
            Return Me.MultiFormsField
        End Get
        Set(ByVal value As ObservableCollection(Of MultiForm))
            ' Setting Nothing when the field already holds Nothing raises nothing; setting Nothing
            ' over an existing collection raises once.
            If Not Object.ReferenceEquals(Me.MultiFormsField, value) Then
                Me.MultiFormsField = value
                Me.RaisePropertyChanged("MultiForms")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Opciones() As ObservableCollection(Of Opcion)
        Get
            Return Me.OpcionesField
        End Get
        Set(ByVal value As ObservableCollection(Of Opcion))
            ' Opciones and OpcionesUsuario are separate collections with separate notifications;
            ' filling one does not affect the other.
            If Not Object.ReferenceEquals(Me.OpcionesField, value) Then
                Me.OpcionesField = value
                Me.RaisePropertyChanged("Opciones")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property OpcionesUsuario() As ObservableCollection(Of OpcionUsuario)
        Get
            Return Me.OpcionesUsuarioField
        End Get
        Set(ByVal value As ObservableCollection(Of OpcionUsuario))
            If Not Object.ReferenceEquals(Me.OpcionesUsuarioField, value) Then
                Me.OpcionesUsuarioField = value
                Me.RaisePropertyChanged("OpcionesUsuario")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Panels() As ObservableCollection(Of Panel)
        Get
            Return Me.PanelsField
        End Get
        Set(ByVal value As ObservableCollection(Of Panel))
            ' Because the serializer writes through this setter while reading a message, handlers
            ' attached only after deserialization receive no event for the values it set.
            If Not Object.ReferenceEquals(Me.PanelsField, value) Then
                Me.PanelsField = value
                Me.RaisePropertyChanged("Panels")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property WorkFlows() As ObservableCollection(Of WorkFlow)
        Get
            Return Me.WorkFlowsField
        End Get
        Set(ByVal value As ObservableCollection(Of WorkFlow))
            ' Same rule as the other collection setters: only a different reference counts as a
            ' change.
            If Not Object.ReferenceEquals(Me.WorkFlowsField, value) Then
                Me.WorkFlowsField = value
                Me.RaisePropertyChanged("WorkFlows")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One event serves every property; handlers tell changes apart by PropertyName and receive
    ''' this instance as sender.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected so a derived class can report its own changes. VB's RaiseEvent does nothing when
    ''' no handler is attached, and attached handlers run synchronously on the thread that called
    ''' the setter, before the setter returns.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' Each action record is sent under the contract name "Accion"; its member names on the wire follow
''' the DataMember names, which differ from the property name in one case below.
''' </summary>
<Serializable(),
 DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"),
 DataContract(Name:="Accion", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF")>
Public Class Accion
    Implements IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' Excluded from [Serializable] formatting for the same reason as in DatosForm.
    ''' </summary>
    <NonSerialized()>
    Private extensionDataField As ExtensionDataObject

    ''' <summary>
    ''' Backs AccionMember, which appears on the wire as "Accion".
    ''' </summary>
    <OptionalField()>
    Private AccionMemberField As String

    <OptionalField()>
    Private DescripcionField As String

    ''' <summary>
    ''' Under OptionalField, a Boolean missing from an older stream deserializes as False and an
    ''' Integer as 0, so absent flags read as off.
    ''' </summary>
    <OptionalField()>
    Private EnableInsField As Boolean

    <OptionalField()>
    Private EnableSelField As Boolean

    <OptionalField()>
    Private EnableUpdField As Boolean

    <OptionalField()>
    Private FinalField As Integer

    <OptionalField()>
    Private FormLinkField As Integer

    ''' <summary>
    ''' Stored as received; no size check or format check is made on these bytes.
    ''' </summary>
    <OptionalField()>
    Private ImagenField() As Byte

    <OptionalField()>
    Private ObjetoDBField As String

    <OptionalField()>
    Private ObjetoDBFinalField As String

    <OptionalField()>
    Private ToolTipField As String

    ''' <summary>
    ''' The name contains an accented character; the property, the notification string and, because
    ''' DataMember gives no Name, the wire element all carry it exactly, so an edit that drops the
    ''' accent changes the contract.
    ''' </summary>
    <OptionalField()>
    Private m6LoginAcciónField As Integer

    <OptionalField()>
    Private m6LoginActivoField As String

    <OptionalField()>
    Private m6LoginMailField As String

    <OptionalField()>
    Private m6LoginPasswordField As String

    <OptionalField()>
    Private m6LoginUserIDField As String

    ''' <summary>
    ''' Stores whatever it is given without comparison, as in DatosForm.
    ''' </summary>
    Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' The wire element is named "Accion" while the property is AccionMember, and PropertyChanged
    ''' reports "AccionMember"; bindings must use the property name, while messages use the data
    ''' member name.
    ''' </summary>
    <DataMember(Name:="Accion")>
    Public Property AccionMember() As String
        Get
            Return Me.AccionMemberField
        End Get
        Set(ByVal value As String)
            ' Strings are compared by reference, not by text: if the field holds "Edit" and a
            ' different String instance also containing "Edit" is assigned, the event still fires;
            ' assigning the very same instance does not.
            If Not Object.ReferenceEquals(Me.AccionMemberField, value) Then
                Me.AccionMemberField = value
                Me.RaisePropertyChanged("AccionMember")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Descripcion() As String
        Get
            Return Me.DescripcionField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.DescripcionField, value) Then
                Me.DescripcionField = value
                Me.RaisePropertyChanged("Descripcion")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EnableIns() As Boolean
        Get
            Return Me.EnableInsField
        End Get
        Set(ByVal value As Boolean)
            ' Value types use Equals: with EnableIns already True, setting True does nothing, and
            ' setting False stores it and raises "EnableIns" once.
            If Not Me.EnableInsField.Equals(value) Then
                Me.EnableInsField = value
                Me.RaisePropertyChanged("EnableIns")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EnableSel() As Boolean
        Get
            Return Me.EnableSelField
        End Get
        Set(ByVal value As Boolean)
            If Not Me.EnableSelField.Equals(value) Then
                Me.EnableSelField = value
                Me.RaisePropertyChanged("EnableSel")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EnableUpd() As Boolean
        Get
            Return Me.EnableUpdField
        End Get
        Set(ByVal value As Boolean)
            If Not Me.EnableUpdField.Equals(value) Then
                Me.EnableUpdField = value
                Me.RaisePropertyChanged("EnableUpd")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Final() As Integer
        Get
            Return Me.FinalField
        End Get
        Set(ByVal value As Integer)
            ' Any Integer, including negative values, is stored; no range is enforced here.
            If Not Me.FinalField.Equals(value) Then
                Me.FinalField = value
                Me.RaisePropertyChanged("Final")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property FormLink() As Integer
        Get
            Return Me.FormLinkField
        End Get
        Set(ByVal value As Integer)
            ' Stores the integer unchanged; nothing in this class checks that it refers to an
            ' existing form.
            If Not Me.FormLinkField.Equals(value) Then
                Me.FormLinkField = value
                Me.RaisePropertyChanged("FormLink")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Imagen() As Byte()
        Get
            Return Me.ImagenField
        End Get
        Set(ByVal value As Byte())
            ' The getter hands back the stored array itself, so a caller who edits its bytes
            ' changes this object with no PropertyChanged; only assigning a different array
            ' raises.
            If Not Object.ReferenceEquals(Me.ImagenField, value) Then
                Me.ImagenField = value
                Me.RaisePropertyChanged("Imagen")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ObjetoDB() As String
        Get
            Return Me.ObjetoDBField
        End Get
        Set(ByVal value As String)
            ' ObjetoDB and ObjetoDBFinal are stored independently; setting one does not change the
            ' other.
            If Not Object.ReferenceEquals(Me.ObjetoDBField, value) Then
                Me.ObjetoDBField = value
                Me.RaisePropertyChanged("ObjetoDB")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ObjetoDBFinal() As String
        Get
            Return Me.ObjetoDBFinalField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.ObjetoDBFinalField, value) Then
                Me.ObjetoDBFinalField = value
                Me.RaisePropertyChanged("ObjetoDBFinal")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ToolTip() As String
        Get
            Return Me.ToolTipField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.ToolTipField, value) Then
                Me.ToolTipField = value
                Me.RaisePropertyChanged("ToolTip")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property m6LoginAcción() As Integer
        Get
            Return Me.m6LoginAcciónField
        End Get
        Set(ByVal value As Integer)
            ' Compared with Equals like the other Integers, so re-setting the same number raises
            ' nothing.
            If Not Me.m6LoginAcciónField.Equals(value) Then
                Me.m6LoginAcciónField = value
                Me.RaisePropertyChanged("m6LoginAcción")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property m6LoginActivo() As String
        Get
            Return Me.m6LoginActivoField
        End Get
        Set(ByVal value As String)
            ' Held as a String rather than a Boolean; any text, including Nothing, is accepted and
            ' compared by reference.
            If Not Object.ReferenceEquals(Me.m6LoginActivoField, value) Then
                Me.m6LoginActivoField = value
                Me.RaisePropertyChanged("m6LoginActivo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property m6LoginMail() As String
        Get
            Return Me.m6LoginMailField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.m6LoginMailField, value) Then
                Me.m6LoginMailField = value
                Me.RaisePropertyChanged("m6LoginMail")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property m6LoginPassword() As String
        Get
            Return Me.m6LoginPasswordField
        End Get
        Set(ByVal value As String)
            ' Uses the same reference comparison as the other string setters; the value is kept
            ' exactly as assigned.
            If Not Object.ReferenceEquals(Me.m6LoginPasswordField, value) Then
                Me.m6LoginPasswordField = value
                Me.RaisePropertyChanged("m6LoginPassword")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property m6LoginUserID() As String
        Get
            Return Me.m6LoginUserIDField
        End Get
        Set(ByVal value As String)
            ' A different String instance with the same text still counts as a change and raises
            ' "m6LoginUserID".
            If Not Object.ReferenceEquals(Me.m6LoginUserIDField, value) Then
                Me.m6LoginUserIDField = value
                Me.RaisePropertyChanged("m6LoginUserID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by all Accion properties; each setter passes its own property name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Identical in behavior to DatosForm's helper, but it belongs to this class, so each class
    ''' raises only its own event.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' Describes one control record under the contract name "Control"; it carries layout values, flags,
''' images and its own nested collection of ControlAccion.
''' </summary>
<Serializable(),
 DebuggerStepThrough(),
 System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"),
 DataContract(Name:="Control", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF")>
Public Class Control
    Implements IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' Excluded from [Serializable] formatting, so unrecognized elements are lost on a binary round
    ''' trip.
    ''' </summary>
    <NonSerialized()>
    Private extensionDataField As ExtensionDataObject

    ''' <summary>
    ''' Starts as Nothing, as do the collections in DatosForm; check for Nothing before adding
    ''' items.
    ''' </summary>
    <OptionalField()>
    Private AccionesControlField As ObservableCollection(Of ControlAccion)

    <OptionalField()>
    Private CSSColumnsField As String

    <OptionalField()>
    Private CSSControlField As String

    ''' <summary>
    ''' Every Boolean flag in this class defaults to False when it is absent from a serialized
    ''' stream, Visible and Enabled included.
    ''' </summary>
    <OptionalField()>
    Private CodigoField As Boolean

    <OptionalField()>
    Private ColumnaField As Integer

    <OptionalField()>
    Private DefectoField As String

    <OptionalField()>
    Private EnabledField As Boolean

    <OptionalField()>
    Private FormDField As Integer

    ''' <summary>
    ''' Both ID and FormD are plain Integers; 0 is what an absent value deserializes to, so it
    ''' cannot be told apart from an explicit 0 here.
    ''' </summary>
    <OptionalField()>
    Private IDField As Integer

    <OptionalField()>
    Private ImagenField() As Byte

    ''' <summary>
    ''' Kept separately from Imagen; each array is compared and notified on its own.
    ''' </summary>
    <OptionalField()>
    Private Imagen2Field() As Byte

    <OptionalField()>
    Private LabelField As String

    <OptionalField()>
    Private LinkDBField As String

    <OptionalField()>
    Private LogChangeField As Boolean

    <OptionalField()>
    Private NewLineField As Boolean

    <OptionalField()>
    Private ObligatorioField As Boolean

    <OptionalField()>
    Private OrdenField As Integer

    <OptionalField()>
    Private ParametrosField As String

    <OptionalField()>
    Private SoloAltaField As Boolean

    <OptionalField()>
    Private TamanoField As Integer

    <OptionalField()>
    Private TipoField As String

    <OptionalField()>
    Private ToolTipField As String

    <OptionalField()>
    Private VarSetField As Boolean

    <OptionalField()>
    Private VisibleField As Boolean

    ''' <summary>
    ''' Not a data member and never raises PropertyChanged; the serializer uses it to keep
    ''' unrecognized elements.
    ''' </summary>
    Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    <DataMember()>
    Public Property AccionesControl() As ObservableCollection(Of ControlAccion)
        Get
            Return Me.AccionesControlField
        End Get
        Set(ByVal value As ObservableCollection(Of ControlAccion))
            ' Replacing the collection raises "AccionesControl"; editing its items raises only the
            ' collection's own CollectionChanged.
            If Not Object.ReferenceEquals(Me.AccionesControlField, value) Then
                Me.AccionesControlField = value
                Me.RaisePropertyChanged("AccionesControl")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CSSColumns() As String
        Get
            Return Me.CSSColumnsField
        End Get
        Set(ByVal value As String)
            ' CSS strings are stored as given; no parsing or validation happens in this class.
            If Not Object.ReferenceEquals(Me.CSSColumnsField, value) Then
                Me.CSSColumnsField = value
                Me.RaisePropertyChanged("CSSColumns")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property CSSControl() As String
        Get
            Return Me.CSSControlField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.CSSControlField, value) Then
                Me.CSSControlField = value
                Me.RaisePropertyChanged("CSSControl")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Codigo() As Boolean
        Get
            Return Me.CodigoField
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change of the flag raises "Codigo"; reassigning the current value is
            ' silent.
            If Not Me.CodigoField.Equals(value) Then
                Me.CodigoField = value
                Me.RaisePropertyChanged("Codigo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Columna() As Integer
        Get
            Return Me.ColumnaField
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is accepted, including negative values; no layout limits are checked
            ' here.
            If Not Me.ColumnaField.Equals(value) Then
                Me.ColumnaField = value
                Me.RaisePropertyChanged("Columna")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Defecto() As String
        Get
            Return Me.DefectoField
        End Get
        Set(ByVal value As String)
            ' Defecto is compared by reference like every other string setter, so equal text in a
            ' new instance still notifies.
            If Not Object.ReferenceEquals(Me.DefectoField, value) Then
                Me.DefectoField = value
                Me.RaisePropertyChanged("Defecto")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Enabled() As Boolean
        Get
            Return Me.EnabledField
        End Get
        Set(ByVal value As Boolean)
            ' Serialized as its own member; setting Enabled does not touch Visible or any other
            ' flag.
            If Not Me.EnabledField.Equals(value) Then
                Me.EnabledField = value
                Me.RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property FormD() As Integer
        Get
            Return Me.FormDField
        End Get
        Set(ByVal value As Integer)
            If Not Me.FormDField.Equals(value) Then
                Me.FormDField = value
                Me.RaisePropertyChanged("FormD")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ID() As Integer
        Get
            Return Me.IDField
        End Get
        Set(ByVal value As Integer)
            If Not Me.IDField.Equals(value) Then
                Me.IDField = value
                Me.RaisePropertyChanged("ID")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Imagen() As Byte()
        Get
            Return Me.ImagenField
        End Get
        Set(ByVal value As Byte())
            ' The returned array is the stored one; modifying its contents bypasses notification.
            If Not Object.ReferenceEquals(Me.ImagenField, value) Then
                Me.ImagenField = value
                Me.RaisePropertyChanged("Imagen")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Imagen2() As Byte()
        Get
            Return Me.Imagen2Field
        End Get
        Set(ByVal value As Byte())
            If Not Object.ReferenceEquals(Me.Imagen2Field, value) Then
                Me.Imagen2Field = value
                Me.RaisePropertyChanged("Imagen2")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Label() As String
        Get
            Return Me.LabelField
        End Get
        Set(ByVal value As String)
            ' Label and ToolTip are stored and notified independently.
            If Not Object.ReferenceEquals(Me.LabelField, value) Then
                Me.LabelField = value
                Me.RaisePropertyChanged("Label")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property LinkDB() As String
        Get
            Return Me.LinkDBField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.LinkDBField, value) Then
                Me.LinkDBField = value
                Me.RaisePropertyChanged("LinkDB")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property LogChange() As Boolean
        Get
            Return Me.LogChangeField
        End Get
        Set(ByVal value As Boolean)
            ' Compared with Equals: with LogChange already False, assigning False raises nothing.
            If Not Me.LogChangeField.Equals(value) Then
                Me.LogChangeField = value
                Me.RaisePropertyChanged("LogChange")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property NewLine() As Boolean
        Get
            Return Me.NewLineField
        End Get
        Set(ByVal value As Boolean)
            If Not Me.NewLineField.Equals(value) Then
                Me.NewLineField = value
                Me.RaisePropertyChanged("NewLine")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Obligatorio() As Boolean
        Get
            Return Me.ObligatorioField
        End Get
        Set(ByVal value As Boolean)
            If Not Me.ObligatorioField.Equals(value) Then
                Me.ObligatorioField = value
                Me.RaisePropertyChanged("Obligatorio")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Orden() As Integer
        Get
            Return Me.OrdenField
        End Get
        Set(ByVal value As Integer)
            ' Stored without checking for duplicates; two controls may carry the same Orden.
            If Not Me.OrdenField.Equals(value) Then
                Me.OrdenField = value
                Me.RaisePropertyChanged("Orden")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Parametros() As String
        Get
            Return Me.ParametrosField
        End Get
        Set(ByVal value As String)
            ' Parametros is kept as a single opaque string; nothing here splits or interprets it.
            If Not Object.ReferenceEquals(Me.ParametrosField, value) Then
                Me.ParametrosField = value
                Me.RaisePropertyChanged("Parametros")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property SoloAlta() As Boolean
        Get
            Return Me.SoloAltaField
        End Get
        Set(ByVal value As Boolean)
            ' Stored and serialized as given; nothing in this class enforces the flag.
            If Not Me.SoloAltaField.Equals(value) Then
                Me.SoloAltaField = value
                Me.RaisePropertyChanged("SoloAlta")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Tamano() As Integer
        Get
            Return Me.TamanoField
        End Get
        Set(ByVal value As Integer)
            ' Like Columna and Orden, no range check: 0 and negative values are stored as
            ' assigned.
            If Not Me.TamanoField.Equals(value) Then
                Me.TamanoField = value
                Me.RaisePropertyChanged("Tamano")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Tipo() As String
        Get
            Return Me.TipoField
        End Get
        Set(ByVal value As String)
            ' Tipo is free text; no list of allowed values is enforced here.
            If Not Object.ReferenceEquals(Me.TipoField, value) Then
                Me.TipoField = value
                Me.RaisePropertyChanged("Tipo")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property ToolTip() As String
        Get
            Return Me.ToolTipField
        End Get
        Set(ByVal value As String)
            If Not Object.ReferenceEquals(Me.ToolTipField, value) Then
                Me.ToolTipField = value
                Me.RaisePropertyChanged("ToolTip")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property VarSet() As Boolean
        Get
            Return Me.VarSetField
        End Get
        Set(ByVal value As Boolean)
            ' Only a change in value raises "VarSet".
            If Not Me.VarSetField.Equals(value) Then
                Me.VarSetField = value
                Me.RaisePropertyChanged("VarSet")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property Visible() As Boolean
        Get
            Return Me.VisibleField
        End Get
        Set(ByVal value As Boolean)
            ' Assigning True when Visible is already True raises nothing; switching from False to
            ' True raises "Visible" once.
            If Not Me.VisibleField.Equals(value) Then
                Me.VisibleField = value
                Me.RaisePropertyChanged("Visible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handlers get this Control as sender and the changed property's name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' With no handler attached, RaiseEvent does nothing; otherwise handlers run synchronously
    ''' before the setter returns.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

End Namespace
