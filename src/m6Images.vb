Imports System.IO
''' <summary>
''' Estructura de la Lista para guardar las imágenes auxiliares de la creación i 
''' configuración de documentos asociados a las entidades del catalogo
''' </summary>
''' <remarks></remarks>
Friend Class m6Images

    Private ReadOnly _Variable As String
    Private _Valor As MemoryStream

    Friend ReadOnly Property Variable() As String
        Get
            Return _Variable
        End Get
    End Property

    Friend Property Valor() As MemoryStream
        Get
            Return _Valor
        End Get
        Set(ByVal value As MemoryStream)
            _Valor = value
        End Set
    End Property

    ''' <summary>
    ''' The name is fixed at construction; only the stream can be swapped later through Valor.
    ''' </summary>
    Friend Sub New(ByVal sVariable_Value As String, ByVal oValor_Value As MemoryStream)
        _Variable = sVariable_Value
        _Valor = oValor_Value
    End Sub

    ''' <summary>
    ''' Returning the name makes lists show each image by its variable name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Variable
    End Function

End Class
