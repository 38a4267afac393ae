''' <summary>
''' Shows a grid header caption, padded by a space on each side when set and trimmed when read, with
''' settable alignment.
''' </summary>
Public Class m6FreeGridHeader
    Public Property Texto As String
        Get
            Return tb.Text.Trim
        End Get
        Set(value As String)
            tb.Text = " " & value & " "
        End Set
    End Property
    Public WriteOnly Property Align As TextAlignment
        Set(value As TextAlignment)
            tb.TextAlignment = value
        End Set
    End Property
End Class
