''' <summary>
''' Delegates last-top storage and form-type lookup to the connection's global object, adding no
''' logic of its own.
''' </summary>
Friend Class Consulta
    Private ReadOnly _Conexión As m6ConexiónDB
    ReadOnly Property Conexión As m6ConexiónDB
        Get
            Return _Conexión
        End Get
    End Property

    Sub New(oConexiónDB As m6ConexiónDB)
        _Conexión = oConexiónDB
    End Sub

    Sub GravarLasTop(nForm As Integer, sCódigo As String)
        _Conexión.M6Global.LastTopGravar(nForm, sCódigo)
    End Sub
    ''' <summary>
    ''' Argument order is reversed relative to GravarLasTop: text first, form number second.
    ''' </summary>
    Function LeerLasTop(sLT As String, nForm As Integer) As String
        Return _Conexión.M6Global.LastTopLeer(sLT, nForm)
    End Function
    Function LeerTipoForm(nForm As Integer) As Char
        Return _Conexión.M6Global.LeerForm(nForm).Tipo
    End Function
End Class
