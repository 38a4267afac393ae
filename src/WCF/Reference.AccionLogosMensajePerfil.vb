' Defines five WCF data contracts that a service and this client exchange: a control action, a set
' of four logo images, a message, a profile, and an environment entry. Every class uses the same
' pattern. Private backing fields sit behind public DataMember properties, and each setter stores
' a new value and raises PropertyChanged only when the value differs. An ExtensionData slot keeps
' wire members that the contract does not declare. PerfilDatos links the types by holding
' observable collections of Entorno and Opcion objects, so a bound view sees each list replaced
' through one property notification. Instances share no state and need no particular call order.
Option Strict On
Option Explicit On


Namespace WCF
    
    ''' <summary>
    ''' ControlAccion carries three strings and one integer. Because the class has both DataContract
    ''' and Serializable, DataContractSerializer uses the data contract, meaning the DataMember
    ''' properties under the wire name ControlAccion. Binary formatters write the private fields
    ''' instead. DebuggerStepThrough makes the debugger step over these trivial members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ControlAccion", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class ControlAccion
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized stops binary serialization from writing the extension bag. Unknown members
        ''' received over WCF therefore survive a DataContractSerializer round trip, but they are
        ''' lost if the object is binary-serialized and read back.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field and
        ''' leave it at its default instead of failing. Every backing field below carries the same
        ''' attribute for the same reason.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ControlField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObjetoDBField As String
        
        ''' <summary>
        ''' DataContractSerializer stores any incoming XML elements that this contract does not
        ''' declare here, and writes them back out on reserialization, so extra members from a newer
        ''' peer are returned unchanged. Browsable(false) hides the bag from property grids, and its
        ''' setter raises no notification.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The setter compares by reference. Assigning the instance already held does nothing,
        ''' while a different String instance with the same text still replaces the field and raises
        ''' PropertyChanged("Accion"). Nothing is accepted and stored like any other value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Accion() As String
            Get
                Return Me.AccionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AccionField, value) <> true) Then
                    Me.AccionField = value
                    Me.RaisePropertyChanged("Accion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Integers compare with Equals, so only a real change notifies. If Control is 5, setting 5
        ''' raises nothing, and setting 6 stores 6 and raises PropertyChanged("Control"). An element
        ''' missing from the incoming message leaves 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Control() As Integer
            Get
                Return Me.ControlField
            End Get
            Set
                If (Me.ControlField.Equals(value) <> true) Then
                    Me.ControlField = value
                    Me.RaisePropertyChanged("Control")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Evento() As String
            Get
                Return Me.EventoField
            End Get
            Set
                ' Same reference rule as Accion. Setting Evento from Nothing to any string
                ' notifies, and setting Nothing twice in a row notifies only the first time.
                If (Object.ReferenceEquals(Me.EventoField, value) <> true) Then
                    Me.EventoField = value
                    Me.RaisePropertyChanged("Evento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ObjetoDB() As String
            Get
                Return Me.ObjetoDBField
            End Get
            Set
                ' Passing the literal "ObjetoDB" ties the notification to this property's name. A
                ' rename without updating the string leaves bindings waiting for a name that is
                ' never raised.
                If (Object.ReferenceEquals(Me.ObjetoDBField, value) <> true) Then
                    Me.ObjetoDBField = value
                    Me.RaisePropertyChanged("ObjetoDB")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each class declares its own event, so a handler attached to one object hears only that
        ''' object's changes. For example, a PerfilDatos handler is not told when an Entorno inside
        ''' Entornos changes.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters run fine before anything
        ''' subscribes. This includes deserialization, where DataContractSerializer assigns
        ''' DataMember properties through these setters. Protected access lets a derived class raise
        ''' notifications for members it adds.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Logos holds four independent byte arrays. DataContractSerializer writes them as base64 text,
    ''' and any that are absent come back as Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Logos", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class Logos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Logo1Field() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Logo2Field() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Logo3Field() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Logo4Field() As Byte
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Comparison is by reference, so writing into the current array in place, as in Logo1(0) =
        ''' 255, raises nothing and bound views keep showing the old content. Assign a new array to
        ''' get PropertyChanged("Logo1").
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logo1() As Byte()
            Get
                Return Me.Logo1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Logo1Field, value) <> true) Then
                    Me.Logo1Field = value
                    Me.RaisePropertyChanged("Logo1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logo2() As Byte()
            Get
                Return Me.Logo2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Logo2Field, value) <> true) Then
                    Me.Logo2Field = value
                    ' Logo2 follows the same rule as Logo1. Giving Logo2 the same array instance
                    ' as Logo1 stores a shared reference, and an in-place edit through either
                    ' property then shows in both.
                    Me.RaisePropertyChanged("Logo2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logo3() As Byte()
            Get
                Return Me.Logo3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Logo3Field, value) <> true) Then
                    Me.Logo3Field = value
                    ' Logo3 follows the Logo1 notification rule, and Nothing is a valid value.
                    Me.RaisePropertyChanged("Logo3")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logo4() As Byte()
            Get
                Return Me.Logo4Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Logo4Field, value) <> true) Then
                    Me.Logo4Field = value
                    ' Logo4 follows the Logo1 notification rule. The event name is "Logo4",
                    ' matching the property name.
                    Me.RaisePropertyChanged("Logo4")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Mensaje carries three strings. On the wire, the property MensajeMember appears as an element
    ''' named Mensaje, the same name as the contract.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Mensaje", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class Mensaje
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MensajeMemberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TextoField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Name:="Mensaje" maps the XML element Mensaje to this property. The notification,
        ''' however, uses the CLR name "MensajeMember", which is the name bindings on this class
        ''' listen for. Renaming the wire element requires changing only the attribute.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="Mensaje")>  _
        Public Property MensajeMember() As String
            Get
                Return Me.MensajeMemberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MensajeMemberField, value) <> true) Then
                    Me.MensajeMemberField = value
                    Me.RaisePropertyChanged("MensajeMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                ' Same reference rule as the other strings. Assigning a freshly built string with
                ' equal text still raises PropertyChanged("Name").
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Texto() As String
            Get
                Return Me.TextoField
            End Get
            Set
                ' Texto follows the reference rule of the other string setters. When the incoming
                ' message omits the element, the field stays Nothing.
                If (Object.ReferenceEquals(Me.TextoField, value) <> true) Then
                    Me.TextoField = value
                    Me.RaisePropertyChanged("Texto")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same helper as in the other classes. The string passed in must match the property name
        ''' for bindings to refresh.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' PerfilDatos is a profile record. It holds three Boolean flags, four strings, an image as
    ''' bytes, and three observable collections: Entornos of Entorno, plus Opciones and Titulos of
    ''' Opcion.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PerfilDatos", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class PerfilDatos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccesoLogField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccesoSatField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BDDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        ''' <summary>
        ''' The collections start as Nothing and stay Nothing unless the message contains the
        ''' element or code assigns one. Code that enumerates them must allow for that.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntornosField As System.Collections.ObjectModel.ObservableCollection(Of Entorno)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExternoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImagenField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OpcionesField As System.Collections.ObjectModel.ObservableCollection(Of Opcion)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ServerField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TitulosField As System.Collections.ObjectModel.ObservableCollection(Of Opcion)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private m6Field As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean flags compare with Equals and default to False when the element is absent.
        ''' Setting True over False raises PropertyChanged("AccesoLog"), and setting True again
        ''' raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AccesoLog() As Boolean
            Get
                Return Me.AccesoLogField
            End Get
            Set
                If (Me.AccesoLogField.Equals(value) <> true) Then
                    Me.AccesoLogField = value
                    Me.RaisePropertyChanged("AccesoLog")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AccesoSat() As Boolean
            Get
                Return Me.AccesoSatField
            End Get
            Set
                ' Same Boolean rule as AccesoLog. Only a change between True and False raises
                ' PropertyChanged("AccesoSat").
                If (Me.AccesoSatField.Equals(value) <> true) Then
                    Me.AccesoSatField = value
                    Me.RaisePropertyChanged("AccesoSat")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BDD() As String
            Get
                Return Me.BDDField
            End Get
            Set
                ' BDD follows the string reference rule. Each distinct instance assigned raises
                ' one notification, even if its text matches the current value.
                If (Object.ReferenceEquals(Me.BDDField, value) <> true) Then
                    Me.BDDField = value
                    Me.RaisePropertyChanged("BDD")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> true) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Only replacing the whole collection raises PropertyChanged("Entornos"). Adding or
        ''' removing items is reported by the collection's own CollectionChanged event, not by this
        ''' class, so a view must watch both to see every change.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Entornos() As System.Collections.ObjectModel.ObservableCollection(Of Entorno)
            Get
                Return Me.EntornosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EntornosField, value) <> true) Then
                    Me.EntornosField = value
                    Me.RaisePropertyChanged("Entornos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Externo() As String
            Get
                Return Me.ExternoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ExternoField, value) <> true) Then
                    Me.ExternoField = value
                    Me.RaisePropertyChanged("Externo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Same reference rule as the Logos arrays. Replace Imagen with a new array rather than
        ''' editing it in place if bound views should refresh.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Imagen() As Byte()
            Get
                Return Me.ImagenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ImagenField, value) <> true) Then
                    Me.ImagenField = value
                    Me.RaisePropertyChanged("Imagen")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Opciones() As System.Collections.ObjectModel.ObservableCollection(Of Opcion)
            Get
                Return Me.OpcionesField
            End Get
            Set
                ' Opciones and Titulos hold the same element type but are separate fields.
                ' Assigning one collection instance to both is stored without complaint, after
                ' which an item added through either property appears in both.
                If (Object.ReferenceEquals(Me.OpcionesField, value) <> true) Then
                    Me.OpcionesField = value
                    Me.RaisePropertyChanged("Opciones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Server() As String
            Get
                Return Me.ServerField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ServerField, value) <> true) Then
                    Me.ServerField = value
                    Me.RaisePropertyChanged("Server")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Titulos() As System.Collections.ObjectModel.ObservableCollection(Of Opcion)
            Get
                Return Me.TitulosField
            End Get
            Set
                ' Replacing Titulos raises PropertyChanged("Titulos") only when the new collection
                ' is a different instance, whatever its contents.
                If (Object.ReferenceEquals(Me.TitulosField, value) <> true) Then
                    Me.TitulosField = value
                    Me.RaisePropertyChanged("Titulos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property m6() As Boolean
            Get
                Return Me.m6Field
            End Get
            Set
                ' Same Boolean rule as the other flags. Only an actual change of value raises
                ' PropertyChanged("m6").
                If (Me.m6Field.Equals(value) <> true) Then
                    Me.m6Field = value
                    Me.RaisePropertyChanged("m6")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Entorno holds a string, an integer and a name string, and PerfilDatos collects instances of
    ''' it in Entornos. It follows the same contract, extension-data and notification pattern as the
    ''' other classes.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Entorno", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class Entorno
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FiltroField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FormField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Filtro() As String
            Get
                Return Me.FiltroField
            End Get
            Set
                ' Filtro follows the string reference rule. Nothing and an empty string are
                ' different values here, so switching between them raises a notification.
                If (Object.ReferenceEquals(Me.FiltroField, value) <> true) Then
                    Me.FiltroField = value
                    Me.RaisePropertyChanged("Filtro")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Form() As Integer
            Get
                Return Me.FormField
            End Get
            Set
                ' Form is an integer compared with Equals and defaults to 0 when absent. Changing
                ' it from 0 to 3 raises PropertyChanged("Form"), and setting 3 again raises
                ' nothing.
                If (Me.FormField.Equals(value) <> true) Then
                    Me.FormField = value
                    Me.RaisePropertyChanged("Form")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set
                ' The notification name "Nombre" must stay in step with the property name for
                ' bindings to refresh.
                If (Object.ReferenceEquals(Me.NombreField, value) <> true) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The event arguments carry only the property name, so a handler has to read the property
        ''' back to get the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
