' Defines the message types exchanged with a WCF service: seven classes (Variable, VariableImage,
' DatosBDD, DatosTable, FormControlsCheck, Idioma and Panel) that the DataContractSerializer reads
' and writes under a fixed contract name and namespace, which must match the service's contract or
' the members will not bind. Each class follows the same pattern: private backing fields, a public
' DataMember property per field, an ExtensionData slot for unknown incoming members, and a
' PropertyChanged event. Every setter stores a value only when it differs from the current one and
' then calls RaisePropertyChanged, so bound UI refreshes only on a real change. Reference-typed
' members are compared by identity and value-typed members by Equals. No class holds shared or
' static state, and no call order is required beyond setting properties before the object is sent.
Option Strict On
Option Explicit On


Namespace WCF
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Variable", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class Variable
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML elements the serializer found in an incoming message but could not map to a
        ''' member, so they are written back out when the object is sent again. NonSerialized keeps
        ''' this slot out of the field-based serialization that SerializableAttribute turns on for
        ''' the class.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets field-based deserialization accept a payload that lacks this field.
        ''' The field is then left as Nothing, not treated as an error.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As String
        
        ''' <summary>
        ''' Browsable(False) hides this plumbing from property grids and designers. The getter and
        ''' setter do no comparison and raise no event, because the serializer alone reads and
        ''' writes this value.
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
        ''' Being a DataMember with no Order, this value is written in alphabetical member order, so
        ''' Nombre goes out before Valor. A message without the element leaves the property Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set
                ' The test is on identity, not on content. Setting Nothing over Nothing does
                ' nothing. Setting a string "x" built at run time over another "x" instance stores
                ' it and raises the event, even though the text is equal.
                If (Object.ReferenceEquals(Me.NombreField, value) <> true) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' VB keeps the subscriber list in a hidden field named PropertyChangedEvent, which
        ''' RaisePropertyChanged reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter in this class funnels through here with the literal property name. A
        ''' listener that filters on the name sees "Nombre" or "Valor" exactly, so renaming a
        ''' property also means changing the string passed here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate first means a handler removed on another thread between the
            ' check and the call cannot leave a null delegate to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' Without subscribers, a change is stored quietly and nothing is raised.
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="VariableImage", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class VariableImage
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Carries unknown elements across a receive-and-resend round trip, just as in Variable,
        ''' and likewise stays out of field-based serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        ''' <summary>
        ''' Unlike Variable, the value here is a MemoryStream rather than text. The object holds the
        ''' stream reference, and whatever position and contents the stream has are those the caller
        ''' left.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As System.IO.MemoryStream
        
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
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreField, value) <> true) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Writing into or resetting the stream already held changes its contents but not the
        ''' reference, so no PropertyChanged is raised. Assigning a different stream object is the
        ''' only way to notify listeners.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As System.IO.MemoryStream
            Get
                Return Me.ValorField
            End Get
            Set
                ' A stream that is Nothing replaced by Nothing raises nothing. Any non-Nothing
                ' stream differing in identity from the current one always raises "Valor".
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same snapshot-then-invoke logic as in Variable. The event is raised on the thread that
        ''' ran the setter.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DatosBDD", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class DatosBDD
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Preserves unrecognised response elements through a resend and is excluded from field
        ''' serialization like the others.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Raw bytes as a reference-typed array. Left as Nothing when the message carries no Image
        ''' element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImageField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MsgErrorField As String
        
        ''' <summary>
        ''' Because this is an Integer, a message lacking ReturnValue cannot be told apart from one
        ''' that sends 0, since both leave the field at 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReturnValueField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VariableField As String
        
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
        ''' The array is handed out and taken in by reference. A caller that edits bytes in place
        ''' changes this object's data without raising any event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Image() As Byte()
            Get
                Return Me.ImageField
            End Get
            Set
                ' Identity test on the array: two separate arrays with identical bytes still count
                ' as different and raise "Image".
                If (Object.ReferenceEquals(Me.ImageField, value) <> true) Then
                    Me.ImageField = value
                    Me.RaisePropertyChanged("Image")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Text member compared by reference, as with the other string properties in this class.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Log() As String
            Get
                Return Me.LogField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogField, value) <> true) Then
                    Me.LogField = value
                    Me.RaisePropertyChanged("Log")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MsgError() As String
            Get
                Return Me.MsgErrorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MsgErrorField, value) <> true) Then
                    Me.MsgErrorField = value
                    Me.RaisePropertyChanged("MsgError")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Sits alongside MsgError and Log in the same message. Any mapping from the integer to
        ''' success or failure is not set in this class.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReturnValue() As Integer
            Get
                Return Me.ReturnValueField
            End Get
            Set
                ' Value-typed members use Equals instead of identity. With the field at 0, setting
                ' 0 is a no-op, while setting 5 stores 5 and raises "ReturnValue" once. Setting 5
                ' again raises nothing.
                If (Me.ReturnValueField.Equals(value) <> true) Then
                    Me.ReturnValueField = value
                    Me.RaisePropertyChanged("ReturnValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized under the element name Variable. This is only a string member and has no link
        ''' to the Variable class defined above.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Variable() As String
            Get
                Return Me.VariableField
            End Get
            Set
                If (Object.ReferenceEquals(Me.VariableField, value) <> true) Then
                    Me.VariableField = value
                    Me.RaisePropertyChanged("Variable")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners get the property names Image, Log, MsgError, ReturnValue, Valor or Variable.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared by all six setters of this class. The local copy guards against an unsubscribe
        ''' that happens between the null check and the call.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DatosTable", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class DatosTable
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Unknown members from a newer contract survive here until the object is serialized again.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MsgErrorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReturnValueField As Integer
        
        ''' <summary>
        ''' A whole DataSet is carried as one member, so its tables, rows and schema travel inside
        ''' this message.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TableField As System.Data.DataSet
        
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
        ''' The alphabetical member order puts Log, then MsgError, then ReturnValue, then Table on
        ''' the wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Log() As String
            Get
                Return Me.LogField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogField, value) <> true) Then
                    Me.LogField = value
                    Me.RaisePropertyChanged("Log")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MsgError() As String
            Get
                Return Me.MsgErrorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MsgErrorField, value) <> true) Then
                    Me.MsgErrorField = value
                    Me.RaisePropertyChanged("MsgError")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' As in DatosBDD, a missing element and an explicit 0 both read back as 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReturnValue() As Integer
            Get
                Return Me.ReturnValueField
            End Get
            Set
                If (Me.ReturnValueField.Equals(value) <> true) Then
                    Me.ReturnValueField = value
                    Me.RaisePropertyChanged("ReturnValue")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners are told only when a different DataSet object is assigned. Adding, editing or
        ''' deleting rows in the current DataSet raises nothing here, so UI tied to this event will
        ''' not see such edits.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Table() As System.Data.DataSet
            Get
                Return Me.TableField
            End Get
            Set
                ' Assigning the same DataSet again after changing its rows is a no-op for
                ' notification purposes.
                If (Object.ReferenceEquals(Me.TableField, value) <> true) Then
                    Me.TableField = value
                    Me.RaisePropertyChanged("Table")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises the event for this class's four data members under their exact property names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FormControlsCheck", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class FormControlsCheck
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Carries unknown elements through a round trip. Excluded from field serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Defaults to False, both when the object is created and when the element is missing from
        ''' a message.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckField As Boolean
        
        ''' <summary>
        ''' An Integer rather than a control reference, so only the number crosses the wire. What
        ''' the number identifies is not defined in this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ControlField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EditField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TituloField As String
        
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
        ''' A Boolean is compared with Equals. Flipping False to True raises "Check", while setting
        ''' True again raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Check() As Boolean
            Get
                Return Me.CheckField
            End Get
            Set
                If (Me.CheckField.Equals(value) <> true) Then
                    Me.CheckField = value
                    Me.RaisePropertyChanged("Check")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Setting the same number twice raises the event only the first time.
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
        
        ''' <summary>
        ''' Kept separate from Check, so the two flags can be set and notified independently of each
        ''' other.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Edit() As Boolean
            Get
                Return Me.EditField
            End Get
            Set
                If (Me.EditField.Equals(value) <> true) Then
                    Me.EditField = value
                    Me.RaisePropertyChanged("Edit")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Text members of this class use the identity test, so equal text in a different string
        ''' instance still raises "Tipo".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As String
            Get
                Return Me.TipoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoField, value) <> true) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Written last in alphabetical order, after Check, Control, Edit and Tipo.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Titulo() As String
            Get
                Return Me.TituloField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TituloField, value) <> true) Then
                    Me.TituloField = value
                    Me.RaisePropertyChanged("Titulo")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same delegate snapshot pattern, raised with the exact names Check, Control, Edit, Tipo
        ''' or Titulo.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Idioma", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class Idioma
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds unrecognised elements from the service for a resend, outside field serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        ''' <summary>
        ''' A numeric ID that reads 0 when not supplied. Code that uses 0 as a real ID cannot tell
        ''' it from a missing one.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ISOField As String
        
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
        ''' Compared with Equals, so setting the same ID again raises no event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ID() As Integer
            Get
                Return Me.IDField
            End Get
            Set
                ' Example: from 0, setting 3 stores 3 and raises "ID". Setting 3 a second time
                ' leaves the field alone and raises nothing.
                If (Me.IDField.Equals(value) <> true) Then
                    Me.IDField = value
                    Me.RaisePropertyChanged("ID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Stored as received. The setter does no check on length or format, so any string,
        ''' including Nothing, is accepted.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ISO() As String
            Get
                Return Me.ISOField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ISOField, value) <> true) Then
                    Me.ISOField = value
                    Me.RaisePropertyChanged("ISO")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Notifies listeners using the names Descripcion, ID or ISO.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Panel", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
     System.SerializableAttribute()>  _
    Partial Public Class Panel
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Same round-trip slot for unknown elements, kept out of field-based serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Every layout member here is a plain Integer or Boolean, so each one defaults to 0 or
        ''' False when the message omits it, and no range is enforced on any of them.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ColField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ColumnsField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Integer
        
        ''' <summary>
        ''' A Boolean flag serialized under its own name IsHeigh0, spelled exactly as the contract
        ''' spells it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsHeigh0Field As Boolean
        
        ''' <summary>
        ''' Backing field for the member that travels on the wire as "Panel".
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PanelMemberField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RowField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RowsField As Integer
        
        ''' <summary>
        ''' Kept separate from Rows with its own element name, so each is set and notified on its
        ''' own.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Rows0Field As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VisibleField As Boolean
        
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
        Public Property Col() As Integer
            Get
                Return Me.ColField
            End Get
            Set
                If (Me.ColField.Equals(value) <> true) Then
                    Me.ColField = value
                    Me.RaisePropertyChanged("Col")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Columns() As Integer
            Get
                Return Me.ColumnsField
            End Get
            Set
                If (Me.ColumnsField.Equals(value) <> true) Then
                    Me.ColumnsField = value
                    Me.RaisePropertyChanged("Columns")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Integer
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsHeigh0() As Boolean
            Get
                Return Me.IsHeigh0Field
            End Get
            Set
                If (Me.IsHeigh0Field.Equals(value) <> true) Then
                    Me.IsHeigh0Field = value
                    Me.RaisePropertyChanged("IsHeigh0")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Name:="Panel" keeps the wire element named Panel while the VB property is called
        ''' PanelMember, which avoids a member sharing its class's name. Because order is
        ''' alphabetical by data member name, it is written between IsHeigh0 and Row. Renaming the
        ''' property is harmless, but changing this Name breaks the contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="Panel")>  _
        Public Property PanelMember() As Integer
            Get
                Return Me.PanelMemberField
            End Get
            Set
                If (Me.PanelMemberField.Equals(value) <> true) Then
                    Me.PanelMemberField = value
                    ' The event carries the VB property name "PanelMember", not the wire name
                    ' "Panel", so listeners and bindings must filter on PanelMember.
                    Me.RaisePropertyChanged("PanelMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Row() As Integer
            Get
                Return Me.RowField
            End Get
            Set
                If (Me.RowField.Equals(value) <> true) Then
                    Me.RowField = value
                    Me.RaisePropertyChanged("Row")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Rows() As Integer
            Get
                Return Me.RowsField
            End Get
            Set
                If (Me.RowsField.Equals(value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Rows0() As Integer
            Get
                Return Me.Rows0Field
            End Get
            Set
                If (Me.Rows0Field.Equals(value) <> true) Then
                    Me.Rows0Field = value
                    Me.RaisePropertyChanged("Rows0")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Last in alphabetical order. Defaults to False, so a panel whose message omits this
        ''' element reads as not visible.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Visible() As Boolean
            Get
                Return Me.VisibleField
            End Get
            Set
                If (Me.VisibleField.Equals(value) <> true) Then
                    Me.VisibleField = value
                    Me.RaisePropertyChanged("Visible")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only for an actual change to any one of the nine Panel data members.
        ''' ExtensionData never raises it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same null-safe snapshot invocation as the other classes. Handlers run synchronously
        ''' inside the setter, so a handler that throws stops the setter after the new value has
        ''' already been stored.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
