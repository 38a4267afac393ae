''' <summary>
''' One entry of a graph series: a name, a Single value and its brush. The properties only store
''' values, so Color stays Nothing and Valor stays 0 until assigned, and nothing validates them.
''' </summary>
Public Class m6GraphSerie
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Private _Valor As Single
    Public Property Valor() As Single
        Get
            Return _Valor
        End Get
        Set(ByVal value As Single)
            _Valor = value
        End Set
    End Property

    Private _Color As System.Windows.Media.SolidColorBrush
    Public Property Color() As System.Windows.Media.SolidColorBrush
        Get
            Return _Color
        End Get
        Set(ByVal value As System.Windows.Media.SolidColorBrush)
            _Color = value
        End Set
    End Property
End Class
