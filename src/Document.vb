''' <summary>
''' Pairs a name with a MemoryStream, which is exposed through nz. The constructor stores both
''' references as given and the setters replace them, with no copying, disposal or null checks here.
''' </summary>
Public Class Document
    Private _Name As String
    Private _Document As System.IO.MemoryStream
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    Public Property nz As System.IO.MemoryStream
        Get
            Return _Document
        End Get
        Set(ByVal value As System.IO.MemoryStream)
            _Document = value
        End Set
    End Property

    Public Sub New(ByVal name_value As String, ByVal document_value As System.IO.MemoryStream)
        _Name = name_value
        _Document = document_value
    End Sub
End Class
