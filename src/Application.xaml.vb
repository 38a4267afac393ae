Imports System.Windows

Class Application

    ''' <summary>
    ''' The user settings go into Rutinas, WndRegistro chooses server, database and language, the
    ''' settings are saved, and the session (m6Global) opens before the main window.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Closed proxies are rebuilt by WCFOpen/LOGOpen on the address of the chosen server.
        Rutinas.WCF.Close()
        Rutinas.LOG.Close()
        With My.Settings
            Rutinas.Server = .Server
            Rutinas.BDD = .BDD
            Rutinas.User = .User
            Rutinas.Idioma = .Idioma
            Rutinas.TPV = .TPV
            Rutinas.Modelo = .Modelo
            Rutinas.ColorF = .Color
            Rutinas.HV = .ToolBar
            Rutinas.TF = .TF
        End With

        ' With Shift held the window stays open, so server, database and language can be chosen again.
        Dim lRegistro As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift
        Dim wnd As New WndRegistro With {.Title = If(lRegistro, Mensajes.M_Reg(Rutinas.Idioma), Mensajes.M_Ini(Rutinas.Idioma)), .Inicial = Not lRegistro}
        If Not wnd.ShowDialog() Then
            Shutdown()
            Exit Sub
        End If
        With wnd
            Rutinas.Server = .tbIIS.Text.Trim
            Rutinas.BDD = .tbBDD.Text.Trim
            Rutinas.Modelo = .tbMod.Text.Trim
            Rutinas.User = .tbUser.Text.Trim
            Rutinas.TPV = .tbTPV.Text.Trim
            ' WndRegistro selects the language by its 1-based position in the list.
            If .cbIdioma.SelectedIndex >= 0 Then Rutinas.Idioma = .cbIdioma.SelectedIndex + 1
            Rutinas.Cloud = .Cloud
        End With

        With My.Settings
            .Server = Rutinas.Server
            .BDD = Rutinas.BDD
            .Modelo = Rutinas.Modelo
            .User = Rutinas.User
            .TPV = Rutinas.TPV
            .Idioma = Rutinas.Idioma
            .Save()
        End With

        Dim sClaves As String = Rutinas.LeerClaves()
        Dim oGlobal As New m6Global(Rutinas.User, Rutinas.Server, Rutinas.BDD, Rutinas.Standard, Rutinas.Perfil, Rutinas.Idioma, Rutinas.TPV, Rutinas.Modelo, Rutinas.CarpetaElvitor, Rutinas.ServerSQL, Rutinas.Failover, sClaves,
                                    Rutinas.UserLogin, "", "")

        Dim wMain As New MainWindow With {.M6Global = oGlobal}
        MainWindow = wMain
        wMain.Show()
    End Sub
End Class
