Imports D = Dralefen.Datos.Datos

''' <summary>
''' The local mode reaches SQL Server through the module; a server that does not answer comes back
''' as the contract's error result, not as an exception.
''' </summary>
<TestFixture>
Public Class DatosServerTests
    <Test>
    Public Sub UnreachableServerGivesErrorSqlWithTheServerText()
        Dim oResult As D.DatosBDD = D.ActualizarBDD("", "localhost,1", "", "EMPRESA", "usGrabar", New List(Of D.Variable), New List(Of D.VariableImage), True)
        Assert.That(oResult.ReturnValue, [Is].EqualTo(9))
        Assert.That(oResult.MsgError, [Is].Not.Empty)
        Assert.That(oResult.Log, [Does].Contain(oResult.MsgError))
    End Sub
End Class
