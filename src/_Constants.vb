''' <summary>
''' Two plain data classes: ControlK, six integers fixed at construction and exposed read-only, and
''' Dada, a mutable entry with a description keyed either by a number or by a text. Neither class
''' validates or converts what it is given.
''' </summary>
Friend Class ControlK
    Private ReadOnly _ID As Integer
    Private ReadOnly _Obligatorio As Integer
    Private ReadOnly _Visible As Integer
    Private ReadOnly _Enabled As Integer
    Private ReadOnly _LogChange As Integer
    Private ReadOnly _Click As Integer

    ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property
    ReadOnly Property Obligatorio As Integer
        Get
            Return _Obligatorio
        End Get
    End Property
    ReadOnly Property Visible As Integer
        Get
            Return _Visible
        End Get
    End Property
    ReadOnly Property Enabled As Integer
        Get
            Return _Enabled
        End Get
    End Property
    ReadOnly Property LogChange As Integer
        Get
            Return _LogChange
        End Get
    End Property
    ReadOnly Property Click As Integer
        Get
            Return _Click
        End Get
    End Property

    ''' <summary>
    ''' Arguments are stored unchanged, in the same order as the properties.
    ''' </summary>
    Sub New(nID As Integer, lObligatorio As Integer, lVisible As Integer, lEnabed As Integer, lLogChange As Integer, lClick As Integer)
        _ID = nID
        _Obligatorio = lObligatorio
        _Visible = lVisible
        _Enabled = lEnabed
        _LogChange = lLogChange
        _Click = lClick
    End Sub
End Class
Public Class Dada
    Private _ID As Integer
    Private _Clave As String
    Private _Descripcion As String

    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Property Clave As String
        Get
            Return _Clave
        End Get
        Set(value As String)
            _Clave = value
        End Set
    End Property
    Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric form: Clave starts as an empty string rather than Nothing.
    ''' </summary>
    Sub New(ID_value As Integer, Descripcion_value As String)
        _ID = ID_value
        _Clave = ""
        _Descripcion = Descripcion_value
    End Sub
    ''' <summary>
    ''' Text form: ID is set to -1, so -1 marks an entry created with a Clave; a real ID of -1 would
    ''' look the same.
    ''' </summary>
    Sub New(Clave_value As String, Descripcion_value As String)
        _ID = -1
        _Clave = Clave_value
        _Descripcion = Descripcion_value
    End Sub
End Class
