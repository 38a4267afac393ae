' Defines five data-contract classes for exchanging records with a service. ColoresM groups five
' ColorM references, and ColorM holds three Byte values. Form carries flags, integers, a Char and
' strings, and Clave carries scalar values plus observable collections of ControlK, String and
' Integer items. Every class has the same shape: a private backing field per member, a public
' property the data contract serializer reads and writes, a setter that stores a value only when
' it differs and then raises PropertyChanged, and an ExtensionData slot. The classes share no
' state. Nesting is by reference only, so a parent raises PropertyChanged when a child reference
' is replaced, not when the child's own members change.
Option Strict On
Option Explicit On

Namespace WCF
    
    ''' <summary>
    ''' Name and Namespace together are the contract identity the serializer matches against the
    ''' service's messages. The VB class can be renamed freely, but changing either attribute value
    ''' breaks that matching. Serializable additionally allows field-based serialization, which
    ''' ignores the data contract attributes and works on the private fields instead, which is why
    ''' the fields carry their own attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ColoresM", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class ColoresM
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from field-based serialization, so unknown members captured here survive only a
        ''' data contract round trip, not a binary one.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a field-based stream that lacks this member still deserialize,
        ''' leaving the reference as Nothing. Each of the five slots holds its own reference, but
        ''' nothing prevents two slots from pointing at the same ColorM. In that case, editing that
        ''' object's bytes shows through both slots.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Back1Field As ColorM
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Back2Field As ColorM
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Back3Field As ColorM
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Back4Field As ColorM
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Fore1Field As ColorM
        
        ''' <summary>
        ''' On read, the serializer stores members that match no DataMember here and writes them
        ''' back out on the next write, so a message passed back to the service keeps fields this
        ''' contract does not know. Setting this raises no PropertyChanged, and Browsable(false)
        ''' keeps it out of designer property grids.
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
        ''' Deserialization goes through these setters, so they run while a message is read. A
        ''' freshly created instance normally has no subscribers yet, so no events reach anyone at
        ''' that point.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Back1() As ColorM
            Get
                Return Me.Back1Field
            End Get
            Set
                ' The test is by reference, and ColorM does not override Equals. Assigning a new
                ' ColorM with the same three bytes as the current one still counts as a change and
                ' raises "Back1", while assigning the same instance again raises nothing.
                ' Assigning Nothing over Nothing is also silent.
                If (Object.ReferenceEquals(Me.Back1Field, value) <> true) Then
                    Me.Back1Field = value
                    ' The string must match the property name exactly, or bindings listening for
                    ' Back1 will miss the update without any error.
                    Me.RaisePropertyChanged("Back1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Back2() As ColorM
            Get
                Return Me.Back2Field
            End Get
            Set
                ' Same reference rule as Back1. Changing the R, G or B of the ColorM already held
                ' here does not pass through this setter, so ColoresM raises nothing for it.
                If (Object.ReferenceEquals(Me.Back2Field, value) <> true) Then
                    Me.Back2Field = value
                    Me.RaisePropertyChanged("Back2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Back3() As ColorM
            Get
                Return Me.Back3Field
            End Get
            Set
                ' Only a different ColorM instance, or Nothing replacing an instance, gets past
                ' this check.
                If (Object.ReferenceEquals(Me.Back3Field, value) <> true) Then
                    Me.Back3Field = value
                    Me.RaisePropertyChanged("Back3")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Back4() As ColorM
            Get
                Return Me.Back4Field
            End Get
            Set
                ' Replacing the object is the only change ColoresM reports for this slot.
                ' Listeners that need byte-level changes must subscribe to the ColorM itself.
                If (Object.ReferenceEquals(Me.Back4Field, value) <> true) Then
                    Me.Back4Field = value
                    Me.RaisePropertyChanged("Back4")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fore1() As ColorM
            Get
                Return Me.Fore1Field
            End Get
            Set
                ' Same reference comparison as the four Back slots. A shared ColorM assigned here
                ' and to a Back slot still raises "Fore1" once, on the first assignment to this
                ' slot only.
                If (Object.ReferenceEquals(Me.Fore1Field, value) <> true) Then
                    Me.Fore1Field = value
                    Me.RaisePropertyChanged("Fore1")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' VB declares a hidden PropertyChangedEvent field for this event, and RaisePropertyChanged
        ''' reads that field directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called by every setter only after the backing field has been updated, so a handler that
        ''' reads the property back sees the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate to a local before the null test means a handler removed on
            ' another thread between the test and the call cannot produce a null reference.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run synchronously on the setter's thread. If one throws, the exception
                ' leaves the setter after the field has already changed, so the new value stays in
                ' place.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries three Byte members, each limited to 0 through 255 by its type. No range check is
    ''' needed beyond what the Byte type itself enforces.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ColorM", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class ColorM
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' A Byte missing from the message or the stream is left at 0. A real 0 and an absent value
        ''' cannot be told apart afterwards.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BField As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GField As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RField As Byte
        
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
        ''' Under Option Strict On, assigning an Integer here needs an explicit CByte. CByte(300)
        ''' throws OverflowException before the setter runs, while CByte(255) succeeds.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property B() As Byte
            Get
                Return Me.BField
            End Get
            Set
                ' Byte.Equals compares by value. With B at 200, setting 200 raises nothing, and
                ' setting 201 stores it and raises one "B" event.
                If (Me.BField.Equals(value) <> true) Then
                    Me.BField = value
                    Me.RaisePropertyChanged("B")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property G() As Byte
            Get
                Return Me.GField
            End Get
            Set
                ' Same value comparison as B. Repeated writes of an unchanged value cost nothing
                ' and notify nobody.
                If (Me.GField.Equals(value) <> true) Then
                    Me.GField = value
                    Me.RaisePropertyChanged("G")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property R() As Byte
            Get
                Return Me.RField
            End Get
            Set
                ' Same value comparison as B. Each distinct value raises exactly one "R" event.
                If (Me.RField.Equals(value) <> true) Then
                    Me.RField = value
                    Me.RaisePropertyChanged("R")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Identical pattern to ColoresM.RaisePropertyChanged. The classes share no base type, so
        ''' each carries its own copy of this method.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Mixes value members (Boolean, Integer, Char) with String members. The two kinds follow
    ''' different change tests in their setters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Form", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class Form
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AutoPanelsField As Boolean
        
        ''' <summary>
        ''' Absent from the message, this stays 0, just as an explicit 0 would.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FormMemberField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FormsLNKField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OpcionDefectoField As Boolean
        
        ''' <summary>
        ''' A Char not supplied stays at Chr(0), which differs from every printable character.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As Char
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TituloField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TituloPerfilField As Integer
        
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
        Public Property AutoPanels() As Boolean
            Get
                Return Me.AutoPanelsField
            End Get
            Set
                If (Me.AutoPanelsField.Equals(value) <> true) Then
                    Me.AutoPanelsField = value
                    Me.RaisePropertyChanged("AutoPanels")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' On the wire this member is named "Form", while in code it is FormMember. The event below
        ''' reports "FormMember", so bindings must use the property name, not the wire name.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="Form")>  _
        Public Property FormMember() As Integer
            Get
                Return Me.FormMemberField
            End Get
            Set
                ' Integer.Equals compares by value. Going from 5 to 5 raises nothing, and going
                ' from 5 to 6 raises one event.
                If (Me.FormMemberField.Equals(value) <> true) Then
                    Me.FormMemberField = value
                    Me.RaisePropertyChanged("FormMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FormsLNK() As String
            Get
                Return Me.FormsLNKField
            End Get
            Set
                ' Strings are compared by reference here, not by content. Assigning a different
                ' String instance holding the same text still raises "FormsLNK". Nothing replaced
                ' by Nothing is silent, while an empty string replacing Nothing raises.
                If (Object.ReferenceEquals(Me.FormsLNKField, value) <> true) Then
                    Me.FormsLNKField = value
                    Me.RaisePropertyChanged("FormsLNK")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OpcionDefecto() As Boolean
            Get
                Return Me.OpcionDefectoField
            End Get
            Set
                ' Boolean value comparison: only a real flip from False to True or back raises the
                ' event.
                If (Me.OpcionDefectoField.Equals(value) <> true) Then
                    Me.OpcionDefectoField = value
                    Me.RaisePropertyChanged("OpcionDefecto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As Char
            Get
                Return Me.TipoField
            End Get
            Set
                ' Char.Equals is an exact, case-sensitive comparison. With Tipo holding "a"c,
                ' setting "A"c counts as a change.
                If (Me.TipoField.Equals(value) <> true) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Titulo() As String
            Get
                Return Me.TituloField
            End Get
            Set
                ' Same reference test as FormsLNK. Text read from another source with identical
                ' content can still raise "Titulo".
                If (Object.ReferenceEquals(Me.TituloField, value) <> true) Then
                    Me.TituloField = value
                    Me.RaisePropertyChanged("Titulo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TituloPerfil() As Integer
            Get
                Return Me.TituloPerfilField
            End Get
            Set
                ' Value comparison. A missing member and an explicit 0 leave the same state and
                ' raise nothing.
                If (Me.TituloPerfilField.Equals(value) <> true) Then
                    Me.TituloPerfilField = value
                    Me.RaisePropertyChanged("TituloPerfil")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds scalar values and three ObservableCollection members. Each collection is Nothing until
    ''' assigned or delivered in a message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Clave", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class Clave
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClaveMemberField As String
        
        ''' <summary>
        ''' Callers must check for Nothing before calling Add. Nothing here checks the items either,
        ''' so the collection may hold duplicate IDs or Nothing entries.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ControlsField As System.Collections.ObjectModel.ObservableCollection(Of ControlK)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObjetosDBField As System.Collections.ObjectModel.ObservableCollection(Of String)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OpcionesField As System.Collections.ObjectModel.ObservableCollection(Of Integer)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorKField As Boolean
        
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
        ''' Sent on the wire as "Clave" but named ClaveMember in code. PropertyChanged reports
        ''' "ClaveMember".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="Clave")>  _
        Public Property ClaveMember() As String
            Get
                Return Me.ClaveMemberField
            End Get
            Set
                ' Reference comparison, as with the other String members of these classes.
                If (Object.ReferenceEquals(Me.ClaveMemberField, value) <> true) Then
                    Me.ClaveMemberField = value
                    Me.RaisePropertyChanged("ClaveMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Controls() As System.Collections.ObjectModel.ObservableCollection(Of ControlK)
            Get
                Return Me.ControlsField
            End Get
            Set
                ' Only replacing the whole collection raises "Controls". Adding or removing items
                ' in the current collection raises that collection's own CollectionChanged event
                ' and nothing on Clave.
                If (Object.ReferenceEquals(Me.ControlsField, value) <> true) Then
                    Me.ControlsField = value
                    Me.RaisePropertyChanged("Controls")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ID() As Integer
            Get
                Return Me.IDField
            End Get
            Set
                ' Value comparison. Clave's ID and each ControlK's ID are independent members with
                ' no link between them in this class.
                If (Me.IDField.Equals(value) <> true) Then
                    Me.IDField = value
                    Me.RaisePropertyChanged("ID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Key() As String
            Get
                Return Me.KeyField
            End Get
            Set
                ' Reference comparison. Equal text held in a different String instance still
                ' raises "Key".
                If (Object.ReferenceEquals(Me.KeyField, value) <> true) Then
                    Me.KeyField = value
                    Me.RaisePropertyChanged("Key")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ObjetosDB() As System.Collections.ObjectModel.ObservableCollection(Of String)
            Get
                Return Me.ObjetosDBField
            End Get
            Set
                ' Replacing the list raises "ObjetosDB", while edits inside the list are reported
                ' by the collection itself.
                If (Object.ReferenceEquals(Me.ObjetosDBField, value) <> true) Then
                    Me.ObjetosDBField = value
                    Me.RaisePropertyChanged("ObjetosDB")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Opciones() As System.Collections.ObjectModel.ObservableCollection(Of Integer)
            Get
                Return Me.OpcionesField
            End Get
            Set
                ' Same rule as Controls. Listeners to Clave see a new Opciones list only when the
                ' reference changes.
                If (Object.ReferenceEquals(Me.OpcionesField, value) <> true) Then
                    Me.OpcionesField = value
                    Me.RaisePropertyChanged("Opciones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                ' Reference comparison, so Nothing and an empty string count as different values
                ' here.
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorK() As Boolean
            Get
                Return Me.ValorKField
            End Get
            Set
                ' Boolean value comparison. Only a real change of state raises "ValorK".
                If (Me.ValorKField.Equals(value) <> true) Then
                    Me.ValorKField = value
                    Me.RaisePropertyChanged("ValorK")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Every member except ExtensionData is an Integer. Values not supplied stay at 0, the same as
    ''' an explicit 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ControlK", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Public Class ControlK
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClickField As Integer
        
        ''' <summary>
        ''' Under Option Strict On, a Boolean must be converted explicitly before it is stored here.
        ''' CInt(True) gives -1, not 1, so code that compares this to 1 would not match a converted
        ''' True.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EnabledField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogChangeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObligatorioField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VisibleField As Integer
        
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
        Public Property Click() As Integer
            Get
                Return Me.ClickField
            End Get
            Set
                ' Integer value comparison: an unchanged value raises nothing.
                If (Me.ClickField.Equals(value) <> true) Then
                    Me.ClickField = value
                    Me.RaisePropertyChanged("Click")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Enabled() As Integer
            Get
                Return Me.EnabledField
            End Get
            Set
                If (Me.EnabledField.Equals(value) <> true) Then
                    Me.EnabledField = value
                    Me.RaisePropertyChanged("Enabled")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ID() As Integer
            Get
                Return Me.IDField
            End Get
            Set
                ' Value comparison. Nothing in this class ties this ID to any other object or
                ' keeps it unique.
                If (Me.IDField.Equals(value) <> true) Then
                    Me.IDField = value
                    Me.RaisePropertyChanged("ID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogChange() As Integer
            Get
                Return Me.LogChangeField
            End Get
            Set
                ' Same Integer value comparison as the other ControlK members.
                If (Me.LogChangeField.Equals(value) <> true) Then
                    Me.LogChangeField = value
                    Me.RaisePropertyChanged("LogChange")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Obligatorio() As Integer
            Get
                Return Me.ObligatorioField
            End Get
            Set
                ' Same value check. The number stored is passed through unchanged, with no range
                ' enforced.
                If (Me.ObligatorioField.Equals(value) <> true) Then
                    Me.ObligatorioField = value
                    Me.RaisePropertyChanged("Obligatorio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Visible() As Integer
            Get
                Return Me.VisibleField
            End Get
            Set
                ' Integer value comparison. Writing the current value again is silent.
                If (Me.VisibleField.Equals(value) <> true) Then
                    Me.VisibleField = value
                    Me.RaisePropertyChanged("Visible")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same local-copy pattern as the other classes, so a handler removed concurrently cannot
        ''' cause a null reference here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
