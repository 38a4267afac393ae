' Shows license counts and a user grid. Inicial must be set before the window loads, because
' Licencias reads its user tables.
Imports System.Windows

Public Class WndUsers
    Private _Inicial As m6Global

#Region "Propiedades"
    Friend WriteOnly Property Inicial As m6Global
        Set(value As m6Global)
            _Inicial = value
        End Set
    End Property
#End Region

#Region "Eventos"
    Private Sub WndUsers_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Licencias()
    End Sub

    Private Sub btn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn.Click
        Me.DialogResult = True
    End Sub
#End Region

    Private Sub Licencias()
        Dim ib As Integer = 0
        Dim bd As Integer = 0

        Using w As New WS(Server)
            ib = w.Licencias()
            bd = w.LicenciasBDD(BDD)
        End Using

        ' A server count of 0 means per-database licensing. For example, ib=5 and bd=0 shows
        ' server users, while ib=5 and bd=2 shows both lines with database users.
        If ib = 0 Then
            tbLic.Text = bd.ToString & " licencias por base de datos"
            dtg.ItemsSource = _Inicial.UsuariosBDD.DefaultView
        Else
            tbLic.Text = ib.ToString & " licencias por servidor"
            If bd = 0 Then
                dtg.ItemsSource = _Inicial.UsuariosSVR.DefaultView
            Else
                tbLic.Text += vbCrLf
                tbLic.Text += bd.ToString & " licencias por base de datos"
                dtg.ItemsSource = _Inicial.UsuariosBDD.DefaultView
            End If
        End If
    End Sub
End Class
