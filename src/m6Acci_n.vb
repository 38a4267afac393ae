''' <summary>
''' Holds an immutable pair of strings, TipoAcción and ObjetoAcción, that the constructor fixes. It
''' exposes them only through read-only properties and is visible only inside its own assembly.
''' </summary>
Friend Class m6Acción
    Private ReadOnly sTipoAcción As String
    Private ReadOnly sObjetoAcción As String
    Public ReadOnly Property TipoAcción As String
        Get
            Return sTipoAcción
        End Get
    End Property
    Public ReadOnly Property ObjetoAcción As String
        Get
            Return sObjetoAcción
        End Get
    End Property

    Public Sub New(ByVal sTipo As String, ByVal sObjeto As String)
        sTipoAcción = sTipo
        sObjetoAcción = sObjeto
    End Sub
End Class
