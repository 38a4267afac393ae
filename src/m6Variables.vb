''' <summary>
''' Holds a name and value entry, with an optional FormHandle string. The name is fixed at
''' construction, while the value and FormHandle can change later. The two-argument constructor
''' leaves FormHandle as Nothing. Every member except ToString is Friend, so only its own assembly
''' can build or read entries, and ToString renders the entry as "name : value".
''' </summary>
Public Class m6Variables
    Private ReadOnly _Variable As String
    Private _Valor As String
    Private _FormHandle As String
    'Variable
    Friend ReadOnly Property Variable As String
        Get
            Return _Variable
        End Get
    End Property
    'Valor
    Friend Property Valor As String
        Get
            Return _Valor
        End Get
        Set(value As String)
            _Valor = value
        End Set
    End Property
    'FormHandle
    Friend Property FormHandle As String
        Get
            Return _FormHandle
        End Get
        Set(value As String)
            _FormHandle = value
        End Set
    End Property

    Friend Sub New(sVariable_Value As String, sValor_Value As String)
        _Variable = sVariable_Value
        _Valor = sValor_Value
    End Sub

    Friend Sub New(sVariable_Value As String, sValor_Value As String, sFormHandle_Value As String)
        _Variable = sVariable_Value
        _Valor = sValor_Value
        _FormHandle = sFormHandle_Value
    End Sub

    Public Overrides Function ToString() As String
        Return _Variable & " : " & _Valor
    End Function
End Class
