Imports System.Data

<TestFixture>
Public Class FormsTests
    ' An m6Divisor's parameters as cFrmMantenimiento.LlegirControlsGrid builds them: the type,
    ' the control's Parametros and the padding of twenty "·".
    <Test>
    Public Sub DivisorParamsGiveTheRelationFields()
        Dim md As New MasterDetail("m6Divisor" & "·" & "1·IDCab·IDLin" & "····················")
        Assert.That(md.TableMaster, [Is].EqualTo(1))
        Assert.That(md.MasterColumn, [Is].EqualTo("IDCab"))
        Assert.That(md.DetailColumn, [Is].EqualTo("IDLin"))
    End Sub

    ' cFrmConsulta passes the bare type when the control has no Parametros: the detail then hangs
    ' from table 0 and reading it does not fail.
    <Test>
    Public Sub DivisorWithoutParamsHangsFromTheFirstTable()
        Dim md As New MasterDetail("m6Divisor")
        Assert.That(md.TableMaster, [Is].EqualTo(0))
        Assert.That(md.MasterColumn, [Is].EqualTo(""))
        Assert.That(md.DetailColumn, [Is].EqualTo(""))
    End Sub

    ' The row states go into the grid's Int16 column m6DataRWEstado. The forms refuse to close while
    ' a row is pending ("m6DataRWEstado IN (4,16,8)"), and cFrmTabla saves a row by its
    ' DataRowState value. A row marked modified, added or deleted must count as pending and map to
    ' its save action; a row the grid reports as Actiu (no state) must not.
    <Test>
    Public Sub RowStatesMatchTheSaveAndCloseChecks()
        Dim t As New DataTable
        t.Columns.Add("m6DataRWEstado", GetType(Short))
        For Each n As Integer In {Rutinas.eEstatData.Escriure, Rutinas.eEstatData.Afegir, Rutinas.eEstatData.Borrar, Rutinas.eEstatData.Actiu}
            t.Rows.Add(CShort(n))
        Next
        t.Rows.Add(DBNull.Value)

        Assert.That(t.Select("m6DataRWEstado IN (4,16,8)").Length, [Is].EqualTo(3))
        Assert.That(CInt(Rutinas.eEstatData.Afegir), [Is].EqualTo(CInt(DataRowState.Added)))
        Assert.That(CInt(Rutinas.eEstatData.Borrar), [Is].EqualTo(CInt(DataRowState.Deleted)))
        Assert.That(CInt(Rutinas.eEstatData.Escriure), [Is].EqualTo(CInt(DataRowState.Modified)))
        Assert.That(CInt(Rutinas.eEstatData.Actiu), [Is].EqualTo(CInt(DataRowState.Unchanged)))
    End Sub

    ' cFrmPatro computes its formula fields through Patrón.Evaluar. A "-" right after another
    ' operator negates the operand that follows, also inside brackets; a stray ")" gives the
    ' error mark "!" instead of throwing.
    <Test>
    Public Sub FormulaNegatesAnOperandAfterAnOperator()
        Dim m6 As New Patrón(Nothing)
        Assert.That(m6.Evaluar("2*-3"), [Is].EqualTo("-6"))
        Assert.That(m6.Evaluar("2*(-3)"), [Is].EqualTo("-6"))
        Assert.That(m6.Evaluar("10-2"), [Is].EqualTo("8"))
        Assert.That(m6.Evaluar("2)-3"), [Is].EqualTo("!"))
    End Sub

    ' A field's default "FN ULTIMO_DIA_AÑO" is the 31st of December whatever the culture.
    <Test>
    Public Sub LastDayOfTheYearDoesNotDependOnTheCulture()
        Dim ci = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim sDía As String = New Mantenimiento(Nothing).ValorDefecto("FN ULTIMO_DIA_AÑO")
            Assert.That(CDate(sDía), [Is].EqualTo(New Date(Year(Now), 12, 31)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
    End Sub

    ' An edit grid's column reads its decimals from the mask: the digit after the type letter,
    ' before any currency symbol.
    <Test>
    Public Sub MaskGivesItsDecimals()
        For Each sMáscara As String In {"N2", "M2€"}
            Dim oc As New Dralefen.Datos.Datos.Control With {.Parametros = "Standard·" & sMáscara & "·0·0···"}
            Assert.That(New m6DataColumn(oc).DecimalesMáscara, [Is].EqualTo(2), sMáscara)
        Next
    End Sub
End Class
