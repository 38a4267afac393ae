Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports D = Dralefen.Datos.Datos

''' <summary>
''' The local mode's paths that reach no SQL Server: the connection string and the parameters.
''' </summary>
<TestFixture>
Public Class DatosTests
    <Test>
    Public Sub ConnectionStringComesFromCNWithServerFailoverAndLogin()
        ' The first argument is a connection-string fragment holding the login. Because it
        ' supplies User ID and Password, integrated security is switched off, while the second and
        ' third arguments become the data source and the failover partner.
        Dim oCN As New SqlConnectionStringBuilder(D.CadenaConexion("User ID=m6;Password=x1", "SRV1", "SRV2", "EMPRESA"))
        Assert.That(oCN.DataSource, [Is].EqualTo("SRV1"))
        Assert.That(oCN.InitialCatalog, [Is].EqualTo("EMPRESA"))
        Assert.That(oCN.FailoverPartner, [Is].EqualTo("SRV2"))
        Assert.That(oCN.IntegratedSecurity, [Is].False)
        Assert.That(oCN.UserID, [Is].EqualTo("m6"))
        Assert.That(oCN.Password, [Is].EqualTo("x1"))
        ' The rest of the CN setting stays.
        Assert.That(oCN.PacketSize, [Is].EqualTo(4096))
        Assert.That(oCN.Pooling, [Is].False)
    End Sub

    <Test>
    Public Sub WithoutFailoverOrLoginTheConnectionKeepsIntegratedSecurity()
        ' An empty login and an empty failover add nothing. The builder reports keys that were
        ' never set as empty strings, which is what the asserts compare against.
        Dim oCN As New SqlConnectionStringBuilder(D.CadenaConexion("", "SRV1", "", "EMPRESA"))
        Assert.That(oCN.IntegratedSecurity, [Is].True)
        Assert.That(oCN.FailoverPartner, [Is].Empty)
        Assert.That(oCN.UserID, [Is].Empty)
    End Sub

    <Test>
    Public Sub ProcedureParametersTakeTheVariablesOfTheirName()
        Dim oCultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Spanish culture makes the comma the decimal separator and puts the day first in dates,
        ' so "1234,5" parses to 1234.5 and "25/12/2024 10:30:00" to the 25th of December. The
        ' Finally restores the thread's culture so that later tests are not affected.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Try
            Dim oCmd As New SqlCommand("usPrueba")
            ' A ReturnValue parameter has no variable, yet it stays in the collection, as the
            ' assert on @RETURN_VALUE shows.
            oCmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
            ' Matched by the variable M6USER: the lookup ignores the @ and the letter case.
            oCmd.Parameters.Add("@m6User", SqlDbType.NVarChar, 100)
            oCmd.Parameters.Add("@Importe", SqlDbType.Decimal)
            oCmd.Parameters.Add("@Fecha", SqlDbType.DateTime)
            ' Size -1 is varbinary(max). The image variable's MemoryStream holding bytes 1, 2, 3
            ' ends up as the byte array the assert compares.
            oCmd.Parameters.Add("@Foto", SqlDbType.VarBinary, -1)
            oCmd.Parameters.Add("@Baja", SqlDbType.Bit)
            oCmd.Parameters.Add("@SinVariable", SqlDbType.Int)
            oCmd.Parameters.Add("@m6LoginResult", SqlDbType.NVarChar, 10).Direction = ParameterDirection.InputOutput
            Dim aVars As New List(Of D.Variable) From {
                New D.Variable With {.Nombre = "M6USER", .Valor = "ana"},
                New D.Variable With {.Nombre = "Importe", .Valor = "1234,5"},
                New D.Variable With {.Nombre = "Fecha", .Valor = "25/12/2024 10:30:00"},
                New D.Variable With {.Nombre = "Baja", .Valor = " "}
            }
            Dim aImages As New List(Of D.VariableImage) From {
                New D.VariableImage With {.Nombre = "Foto", .Valor = New IO.MemoryStream({1, 2, 3})}
            }

            ' AsignarParametros changes the command in place: it fills in values, removes the
            ' inputs that have no variable and leaves the other parameters.
            D.AsignarParametros(oCmd, aVars, aImages)

            Assert.That(oCmd.Parameters("@m6User").Value, [Is].EqualTo("ana"))
            Assert.That(oCmd.Parameters("@Importe").Value, [Is].EqualTo(1234.5D))
            Assert.That(oCmd.Parameters("@Fecha").Value, [Is].EqualTo(New Date(2024, 12, 25, 10, 30, 0)))
            Assert.That(oCmd.Parameters("@Foto").Value, [Is].EqualTo(New Byte() {1, 2, 3}))
            ' A blank value is NULL for anything but text.
            Assert.That(oCmd.Parameters("@Baja").Value, [Is].EqualTo(DBNull.Value))
            ' An input without a variable is left out so the procedure's default applies; an
            ' output without one is still sent.
            Assert.That(oCmd.Parameters.Contains("@SinVariable"), [Is].False)
            Assert.That(oCmd.Parameters("@m6LoginResult").Value, [Is].EqualTo(DBNull.Value))
            Assert.That(oCmd.Parameters.Contains("@RETURN_VALUE"), [Is].True)
        Finally
            Thread.CurrentThread.CurrentCulture = oCultura
        End Try
    End Sub

    <Test>
    Public Sub SqlTextGetsOnlyTheVariablesItNames()
        ' The text names only @m6User, so of the two variables only that one becomes a parameter.
        ' m6BDD is dropped because the text never mentions it, which the count of 1 checks.
        Dim oCmd As New SqlCommand("SELECT * FROM m6Entorno WHERE Usuario=@m6User")
        Dim aVars As New List(Of D.Variable) From {
            New D.Variable With {.Nombre = "m6User", .Valor = "ana"},
            New D.Variable With {.Nombre = "m6BDD", .Valor = "EMPRESA"}
        }

        D.AsignarParametrosSQL(oCmd, aVars, New List(Of D.VariableImage))

        Assert.That(oCmd.Parameters.Count, [Is].EqualTo(1))
        Assert.That(oCmd.Parameters("@m6User").Value, [Is].EqualTo("ana"))
    End Sub
End Class
