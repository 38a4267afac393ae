Namespace WCF
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="Dashboard", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
Public Class Dashboard
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ColumnaField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ColumnasField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FilaField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FilasField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LabelField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private PanelField As Integer
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Columna() As Integer
        Get
            Return Me.ColumnaField
        End Get
        Set
            If (Me.ColumnaField.Equals(value) <> true) Then
                Me.ColumnaField = value
                Me.RaisePropertyChanged("Columna")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Columnas() As Integer
        Get
            Return Me.ColumnasField
        End Get
        Set
            If (Me.ColumnasField.Equals(value) <> true) Then
                Me.ColumnasField = value
                Me.RaisePropertyChanged("Columnas")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Fila() As Integer
        Get
            Return Me.FilaField
        End Get
        Set
            If (Me.FilaField.Equals(value) <> true) Then
                Me.FilaField = value
                Me.RaisePropertyChanged("Fila")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Filas() As Integer
        Get
            Return Me.FilasField
        End Get
        Set
            If (Me.FilasField.Equals(value) <> true) Then
                Me.FilasField = value
                Me.RaisePropertyChanged("Filas")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Label() As String
        Get
            Return Me.LabelField
        End Get
        Set
            If (Object.ReferenceEquals(Me.LabelField, value) <> true) Then
                Me.LabelField = value
                Me.RaisePropertyChanged("Label")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Panel() As Integer
        Get
            Return Me.PanelField
        End Get
        Set
            If (Me.PanelField.Equals(value) <> true) Then
                Me.PanelField = value
                Me.RaisePropertyChanged("Panel")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

'''<summary>
'''There are no comments for MultiForm in the schema.
'''</summary>
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="MultiForm", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
Public Class MultiForm
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ColumnaField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ColumnasField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FilaField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FilasField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FormField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private HSplitField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LabelField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TipoFormField As Char
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private VSplitField As Boolean
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Columna() As Integer
        Get
            Return Me.ColumnaField
        End Get
        Set
            If (Me.ColumnaField.Equals(value) <> true) Then
                Me.ColumnaField = value
                Me.RaisePropertyChanged("Columna")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Columnas() As Integer
        Get
            Return Me.ColumnasField
        End Get
        Set
            If (Me.ColumnasField.Equals(value) <> true) Then
                Me.ColumnasField = value
                Me.RaisePropertyChanged("Columnas")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Fila() As Integer
        Get
            Return Me.FilaField
        End Get
        Set
            If (Me.FilaField.Equals(value) <> true) Then
                Me.FilaField = value
                Me.RaisePropertyChanged("Fila")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Filas() As Integer
        Get
            Return Me.FilasField
        End Get
        Set
            If (Me.FilasField.Equals(value) <> true) Then
                Me.FilasField = value
                Me.RaisePropertyChanged("Filas")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Form() As Integer
        Get
            Return Me.FormField
        End Get
        Set
            If (Me.FormField.Equals(value) <> true) Then
                Me.FormField = value
                Me.RaisePropertyChanged("Form")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property HSplit() As Boolean
        Get
            Return Me.HSplitField
        End Get
        Set
            If (Me.HSplitField.Equals(value) <> true) Then
                Me.HSplitField = value
                Me.RaisePropertyChanged("HSplit")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Label() As String
        Get
            Return Me.LabelField
        End Get
        Set
            If (Object.ReferenceEquals(Me.LabelField, value) <> true) Then
                Me.LabelField = value
                Me.RaisePropertyChanged("Label")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property TipoForm() As Char
        Get
            Return Me.TipoFormField
        End Get
        Set
            If (Me.TipoFormField.Equals(value) <> true) Then
                Me.TipoFormField = value
                Me.RaisePropertyChanged("TipoForm")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property VSplit() As Boolean
        Get
            Return Me.VSplitField
        End Get
        Set
            If (Me.VSplitField.Equals(value) <> true) Then
                Me.VSplitField = value
                Me.RaisePropertyChanged("VSplit")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

'''<summary>
'''There are no comments for Opcion in the schema.
'''</summary>
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="Opcion", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
Public Class Opcion
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefectoField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DescripcionField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FormField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private IDField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ImagenField() As Byte
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Imagen2Field() As Byte
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ProcesoWFField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TipoFormField As Char
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private VarVisibleField As String
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Defecto() As Boolean
        Get
            Return Me.DefectoField
        End Get
        Set
            If (Me.DefectoField.Equals(value) <> true) Then
                Me.DefectoField = value
                Me.RaisePropertyChanged("Defecto")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Form() As Integer
        Get
            Return Me.FormField
        End Get
        Set
            If (Me.FormField.Equals(value) <> true) Then
                Me.FormField = value
                Me.RaisePropertyChanged("Form")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ID() As Integer
        Get
            Return Me.IDField
        End Get
        Set
            If (Me.IDField.Equals(value) <> true) Then
                Me.IDField = value
                Me.RaisePropertyChanged("ID")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Imagen2() As Byte()
        Get
            Return Me.Imagen2Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Imagen2Field, value) <> true) Then
                Me.Imagen2Field = value
                Me.RaisePropertyChanged("Imagen2")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ProcesoWF() As Integer
        Get
            Return Me.ProcesoWFField
        End Get
        Set
            If (Me.ProcesoWFField.Equals(value) <> true) Then
                Me.ProcesoWFField = value
                Me.RaisePropertyChanged("ProcesoWF")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property TipoForm() As Char
        Get
            Return Me.TipoFormField
        End Get
        Set
            If (Me.TipoFormField.Equals(value) <> true) Then
                Me.TipoFormField = value
                Me.RaisePropertyChanged("TipoForm")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property VarVisible() As String
        Get
            Return Me.VarVisibleField
        End Get
        Set
            If (Object.ReferenceEquals(Me.VarVisibleField, value) <> true) Then
                Me.VarVisibleField = value
                Me.RaisePropertyChanged("VarVisible")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

'''<summary>
'''There are no comments for OpcionUsuario in the schema.
'''</summary>
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="OpcionUsuario", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
Public Class OpcionUsuario
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FiltroField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private NombreField As String
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Filtro() As String
        Get
            Return Me.FiltroField
        End Get
        Set
            If (Object.ReferenceEquals(Me.FiltroField, value) <> true) Then
                Me.FiltroField = value
                Me.RaisePropertyChanged("Filtro")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

'''<summary>
'''There are no comments for WorkFlow in the schema.
'''</summary>
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="WorkFlow", [Namespace]:="http://schemas.datacontract.org/2004/07/Dralefen.WCF"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
Public Class WorkFlow
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DDireccionField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DDireccionDField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DDireccionEField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DEstadoField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DEstadoCField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DEstadoRField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DProcesoField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DireccionField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DireccionDField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DireccionEField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoCField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoRField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ObjetoDBField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ProcesoField As Integer
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DDireccion() As String
        Get
            Return Me.DDireccionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DDireccionField, value) <> true) Then
                Me.DDireccionField = value
                Me.RaisePropertyChanged("DDireccion")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DDireccionD() As String
        Get
            Return Me.DDireccionDField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DDireccionDField, value) <> true) Then
                Me.DDireccionDField = value
                Me.RaisePropertyChanged("DDireccionD")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DDireccionE() As String
        Get
            Return Me.DDireccionEField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DDireccionEField, value) <> true) Then
                Me.DDireccionEField = value
                Me.RaisePropertyChanged("DDireccionE")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DEstado() As String
        Get
            Return Me.DEstadoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DEstadoField, value) <> true) Then
                Me.DEstadoField = value
                Me.RaisePropertyChanged("DEstado")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DEstadoC() As String
        Get
            Return Me.DEstadoCField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DEstadoCField, value) <> true) Then
                Me.DEstadoCField = value
                Me.RaisePropertyChanged("DEstadoC")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DEstadoR() As String
        Get
            Return Me.DEstadoRField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DEstadoRField, value) <> true) Then
                Me.DEstadoRField = value
                Me.RaisePropertyChanged("DEstadoR")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DProceso() As String
        Get
            Return Me.DProcesoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DProcesoField, value) <> true) Then
                Me.DProcesoField = value
                Me.RaisePropertyChanged("DProceso")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Direccion() As Integer
        Get
            Return Me.DireccionField
        End Get
        Set
            If (Me.DireccionField.Equals(value) <> true) Then
                Me.DireccionField = value
                Me.RaisePropertyChanged("Direccion")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DireccionD() As Integer
        Get
            Return Me.DireccionDField
        End Get
        Set
            If (Me.DireccionDField.Equals(value) <> true) Then
                Me.DireccionDField = value
                Me.RaisePropertyChanged("DireccionD")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DireccionE() As Integer
        Get
            Return Me.DireccionEField
        End Get
        Set
            If (Me.DireccionEField.Equals(value) <> true) Then
                Me.DireccionEField = value
                Me.RaisePropertyChanged("DireccionE")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoC() As Integer
        Get
            Return Me.EstadoCField
        End Get
        Set
            If (Me.EstadoCField.Equals(value) <> true) Then
                Me.EstadoCField = value
                Me.RaisePropertyChanged("EstadoC")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoR() As Integer
        Get
            Return Me.EstadoRField
        End Get
        Set
            If (Me.EstadoRField.Equals(value) <> true) Then
                Me.EstadoRField = value
                Me.RaisePropertyChanged("EstadoR")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ObjetoDB() As String
        Get
            Return Me.ObjetoDBField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ObjetoDBField, value) <> true) Then
                Me.ObjetoDBField = value
                Me.RaisePropertyChanged("ObjetoDB")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Proceso() As Integer
        Get
            Return Me.ProcesoField
        End Get
        Set
            If (Me.ProcesoField.Equals(value) <> true) Then
                Me.ProcesoField = value
                Me.RaisePropertyChanged("Proceso")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
