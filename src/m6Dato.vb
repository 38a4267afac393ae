''' <summary>
''' Holds a mutable pair of a code and a description. The parameterless constructor starts both as
''' empty strings rather than Nothing. ToString returns only the description, so anything that lists
''' these objects by their string form shows Descripción, while Código stays available on the item.
''' </summary>
Public Class m6Dato
    Private _Código As String
    Private _Descripción As String

    Public Property Código As String
        Get
            Return _Código
        End Get
        Set(value As String)
            _Código = value
        End Set
    End Property
    Public Property Descripción As String
        Get
            Return _Descripción
        End Get
        Set(value As String)
            _Descripción = value
        End Set
    End Property

    Public Sub New()
        _Código = ""
        _Descripción = ""
    End Sub

    Public Sub New(ByVal sCódigo As String, ByVal sDescripción As String)
        _Código = sCódigo
        _Descripción = sDescripción
    End Sub

    Public Overrides Function ToString() As String
        Return _Descripción
    End Function
End Class
