Imports System.Collections.ObjectModel
Imports System.Reflection
Imports D = Dralefen.Datos.Datos

''' <summary>
''' m6ConexiónDB turns the Cloud results into the Datos classes, and the profile keys back, by a
''' JSON round trip that matches by name: the Datos names must be the WCF wire names.
''' </summary>
<TestFixture>
Public Class DatosConversionTests
    ''' <summary>
    ''' Reaches a non-public instance method of m6ConexiónDB by its exact name through reflection. A
    ''' misspelt name makes GetMethod return Nothing, and the call then fails with
    ''' NullReferenceException; an exception inside the conversion arrives wrapped in
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Function Convertir(sFunción As String, oValor As Object) As Object
        Dim oConexión As New m6ConexiónDB(Nothing, False)
        Return GetType(m6ConexiónDB).GetMethod(sFunción, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oConexión, {oValor})
    End Function

    <Test>
    Public Sub CloudFormArrivesInTheDatosForm()
        ' The proxy side names several members with a Member suffix (FormMember, AccionMember,
        ' PanelMember) where the Datos side has Form, Accion and Panel. The asserts check that
        ' FormMember 12 arrives as Form.Form 12, and that nested lists such as a control's
        ' AccionesControl come through too.
        Dim oWCF As New WCF.DatosForm With {
            .Form = New WCF.Form With {.FormMember = 12, .Tipo = "M"c, .AutoPanels = True},
            .Acciones = New ObservableCollection(Of WCF.Accion) From {New WCF.Accion With {.AccionMember = "M6LEC", .ObjetoDB = "usLeer", .m6LoginAcción = 2}},
            .Controles = New ObservableCollection(Of WCF.Control) From {New WCF.Control With {.ID = 5, .Tipo = "m6Text", .AccionesControl = New ObservableCollection(Of WCF.ControlAccion) From {New WCF.ControlAccion With {.Accion = "M6UPD", .Control = 5}}}},
            .Panels = New ObservableCollection(Of WCF.Panel) From {New WCF.Panel With {.PanelMember = 3, .Rows0 = 40}}
        }

        ' The Object result is narrowed to D.DatosForm on assignment, so a conversion that
        ' returned another type would throw InvalidCastException here.
        Dim oDatos As D.DatosForm = Convertir("ToDatosForm", oWCF)

        Assert.That(oDatos.Form.Form, [Is].EqualTo(12))
        Assert.That(oDatos.Form.Tipo, [Is].EqualTo("M"c))
        Assert.That(oDatos.Form.AutoPanels, [Is].True)
        Assert.That(oDatos.Acciones.Single().Accion, [Is].EqualTo("M6LEC"))
        Assert.That(oDatos.Acciones.Single().ObjetoDB, [Is].EqualTo("usLeer"))
        Assert.That(oDatos.Acciones.Single().m6LoginAcción, [Is].EqualTo(2))
        Assert.That(oDatos.Controles.Single().AccionesControl.Single().Accion, [Is].EqualTo("M6UPD"))
        Assert.That(oDatos.Panels.Single().Panel, [Is].EqualTo(3))
        Assert.That(oDatos.Panels.Single().Rows0, [Is].EqualTo(40))
    End Sub

    <Test>
    Public Sub ProfileKeysReachTheServiceByTheirWireNames()
        ' One key carries each kind of member the reverse conversion must carry: plain values, a
        ' string list, an integer list and a nested list of ControlK.
        Dim aClaves As New List(Of D.Clave) From {
            New D.Clave With {.ID = 1, .Clave = "A", .Valor = "x", .ObjetosDB = New List(Of String) From {"usBorrar"}, .Opciones = New List(Of Integer) From {7},
                              .Controls = New List(Of D.ControlK) From {New D.ControlK With {.ID = 5, .Visible = 2}}}
        }

        Dim aWCF As ObservableCollection(Of WCF.Clave) = Convertir("ToWCFClaves", aClaves)

        Assert.That(aWCF.Single().ID, [Is].EqualTo(1))
        ' The key's Clave property lands in the proxy's ClaveMember.
        Assert.That(aWCF.Single().ClaveMember, [Is].EqualTo("A"))
        Assert.That(aWCF.Single().Valor, [Is].EqualTo("x"))
        Assert.That(aWCF.Single().ObjetosDB.Single(), [Is].EqualTo("usBorrar"))
        Assert.That(aWCF.Single().Opciones.Single(), [Is].EqualTo(7))
        Assert.That(aWCF.Single().Controls.Single().Visible, [Is].EqualTo(2))
    End Sub
End Class
