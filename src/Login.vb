''' <summary>
''' LogC and Login are two plain data holders. LogC takes seven strings once through its constructor
''' and exposes them only through read-only properties, so an instance never changes after it is
''' created. Login is a mutable record of an integer action code and four strings. Its constructor
''' seeds those fields, and its properties allow them to be reassigned later. Neither class checks
''' or converts its input, so Nothing or empty strings are stored and returned exactly as passed.
''' </summary>
Public Class LogC

    Private ReadOnly _LinkDB As String
    Private ReadOnly _Valor As String
    Private ReadOnly _ValorA As String
    Private ReadOnly _Acción As String
    Private ReadOnly _VarSet As String
    Private ReadOnly _NavList As String
    Private ReadOnly _Codi As String
    Public ReadOnly Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
    End Property
    Public ReadOnly Property Valor() As String
        Get
            Return _Valor
        End Get
    End Property
    Public ReadOnly Property ValorA() As String
        Get
            Return _ValorA
        End Get
    End Property
    Public ReadOnly Property Acción() As String
        Get
            Return _Acción
        End Get
    End Property
    Public ReadOnly Property VarSet() As String
        Get
            Return _VarSet
        End Get
    End Property
    Public ReadOnly Property NavList() As String
        Get
            Return _NavList
        End Get
    End Property
    Public ReadOnly Property Codi() As String
        Get
            Return _Codi
        End Get
    End Property

    ''' <summary>
    ''' The arguments are positional and do not follow field declaration order. VarSet comes third,
    ''' after the two Valor strings, then NavList and Codi, with Acción last. All seven are strings,
    ''' so passing them in field order would swap values without any error.
    ''' </summary>
    Public Sub New(ByVal sLinkDB As String,
                   ByVal sValor As String,
                   ByVal sValorA As String,
                   ByVal sVarset As String,
                   ByVal sNavList As String,
                   ByVal sCodi As String,
                   ByVal sAcción As String)
        _LinkDB = sLinkDB
        _Valor = sValor
        _ValorA = sValorA
        _VarSet = sVarset
        _NavList = sNavList
        _Codi = sCodi
        _Acción = sAcción
    End Sub
End Class

Public Class Login

    ''' <summary>
    ''' Acción is an Integer here but a String in LogC, so the value cannot be copied between the
    ''' two classes without a conversion.
    ''' </summary>
    Private _Acción As Integer
    Public Property Acción() As Integer
        Get
            Return _Acción
        End Get
        Set(ByVal value As Integer)
            _Acción = value
        End Set
    End Property

    Private _UserID As String
    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Private _Mail As String
    Public Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(ByVal value As String)
            _Mail = value
        End Set
    End Property

    ''' <summary>
    ''' Activo is held as a string rather than a Boolean, and whatever text the caller supplies is
    ''' kept unchanged.
    ''' </summary>
    Private _Activo As String
    Public Property Activo() As String
        Get
            Return _Activo
        End Get
        Set(ByVal value As String)
            _Activo = value
        End Set
    End Property


    ''' <summary>
    ''' The parameter order is action, user id, password, mail, active. The body assigns Password
    ''' before UserID, which has no effect because each statement writes a separate field.
    ''' </summary>
    Public Sub New(ByVal Acción_value As Integer,
                   ByVal UserID_value As String,
                   ByVal Password_value As String,
                   ByVal Mail_value As String,
                   ByVal Activo_value As String)
        _Acción = Acción_value
        _Password = Password_value
        _UserID = UserID_value
        _Mail = Mail_value
        _Activo = Activo_value
    End Sub

End Class
