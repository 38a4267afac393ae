''' <summary>
''' A text of the interface named by FieldName. It shows Valor, or the FieldName itself when no
''' Valor is given.
''' </summary>
Public Class Language
    Inherits TextBlock

    Private _FieldName As String = ""
    Private _Valor As String = ""

    Public Property FieldName As String
        Get
            Return _FieldName
        End Get
        Set(value As String)
            _FieldName = value
            Text = If(String.IsNullOrEmpty(_Valor), _FieldName, _Valor)
        End Set
    End Property

    Public Property Valor As String
        Get
            Return _Valor
        End Get
        Set(value As String)
            _Valor = value
            Text = If(String.IsNullOrEmpty(_Valor), _FieldName, _Valor)
        End Set
    End Property

    Public Sub New()
        ' Texts follow one another in a line, so each keeps a blank after it.
        Margin = New Thickness(0, 0, 4, 0)
        VerticalAlignment = VerticalAlignment.Center
    End Sub

End Class
