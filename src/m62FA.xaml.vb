' A control that carries its settings in a Params string split on the · separator and raises
' m62FA_Changed with an integer result whenever LanzarEvento is called. The default indexer
' returns trimmed fields by eParámetros position, so with the default string Control yields the
' type name.
Partial Public Class m62FA
    Public Enum eParámetros
        Control = 0
        TeclatAleatori = 1
    End Enum
    Public Event m62FA_Changed(ByVal sender As Object, ByVal nResult As Integer)
    Public AccionesChanged As Collection = New Collection

    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            ' An index past the last field returns an empty string instead of failing, so shorter
            ' parameter strings are tolerated.
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Private _AParams() As String
    Private _Params As String
    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            _AParams = value.Split("·")

        End Set
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    Public Sub New()
        ' Llamada necesaria por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Params = "m62FA····················"
    End Sub
    Public Sub LanzarEvento(ByVal nResultado As Integer)
        RaiseEvent m62FA_Changed(Me, nResultado)
    End Sub
End Class
