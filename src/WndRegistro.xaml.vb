' Collects a server, a database and related session values, prefilling them from shared values
' when loaded. LlenarServer runs when the server text loses focus and once on load. It re-reads
' the cloud flag only when the trimmed server text differs from _Server. In cloud mode the
' database is typed into a text box; otherwise a dropdown is filled by LlenarBDD. Once server and
' database are set, LlenarIdioma loads the language list, and the accept button is enabled only
' when that list has entries.
Imports System.Windows
#If TRIAL = 0 Then
Imports Dralefen.Datos
#End If

Partial Public Class WndRegistro
    Private _Server As String = ""
    ''' <summary>
    ''' Stays True until a server is first queried, so an empty server text on load keeps cloud
    ''' mode.
    ''' </summary>
    Private _Cloud As Boolean = True
    Private _Inicial As Boolean = False

    Public ReadOnly Property Cloud As Boolean
        Get
            Return _Cloud
        End Get
    End Property

    WriteOnly Property Inicial As Boolean
        Set(value As Boolean)
            _Inicial = value
        End Set
    End Property

    Private Sub wnd_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The shared Server value wins over the designer text. Known server values are then
        ' replaced by a fixed host name, and any other value passes through unchanged.
        Dim sIIS As String = IIf(String.IsNullOrEmpty(Server), tbIIS.Text, Server)
        Select Case Server
            Case "10.40.65.20"
                sIIS = "NODE-A.EXAMPLE"
            Case "203.0.113.1"
                sIIS = "NODE-B.EXAMPLE"
            Case "203.0.113.2"
                sIIS = "NODE-C.EXAMPLE"
            Case "203.0.113.3"
                sIIS = "NODE-D.EXAMPLE"
            Case "203.0.113.4"
                sIIS = "NODE-E.EXAMPLE"
            Case "203.0.113.5"
                sIIS = "NODE-F.EXAMPLE"
            Case "203.0.113.6"
                sIIS = "NODE-G.EXAMPLE"
            Case "203.0.113.7"
                sIIS = "NODE-H.EXAMPLE"
            Case "203.0.113.8"
                sIIS = "NODE-I.EXAMPLE"
        End Select

        tbIIS.Text = sIIS.Trim
        tbBDD.Text = BDD.Trim
        tbMod.Text = Modelo.Trim
        tbUser.Text = User.Trim
        tbTPV.Text = TPV.Trim

        ' _Server starts as "", so the first call queries the server unless the server text is
        ' blank.
        LlenarServer()

        ' Setting DialogResult while loading closes the window at once, so an initial run with a
        ' known database skips user input.
        If _Inicial And Not String.IsNullOrEmpty(tbBDD.Text) Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub btn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn.Click
        Me.DialogResult = True
    End Sub

    Private Sub btnFin_Click(sender As Object, e As RoutedEventArgs) Handles btnFin.Click
        End
    End Sub

    Private Sub cbBDD_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cbBDD.SelectionChanged
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        With cbBDD
            ' Acts only in non-cloud mode. Clearing the items in LlenarBDD also raises this event,
            ' which empties tbBDD.
            If .Visibility = Visibility.Visible Then
                If .SelectedIndex = -1 Then
                    tbBDD.Text = ""
                Else
                    tbBDD.Text = .SelectedItem
                End If
                LlenarIdioma()
            End If
        End With

        System.Windows.Input.Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub tbBDD_LostFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles tbBDD.LostKeyboardFocus
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        LlenarIdioma()

        System.Windows.Input.Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub tbBDD_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbBDD.TextChanged
        ' Editing the database invalidates the chosen language. Accepting stays disabled until
        ' LlenarIdioma reloads the list and enables the button. This also fires when the dropdown
        ' writes tbBDD.
        If cbIdioma.SelectedIndex <> -1 Then
            cbIdioma.SelectedIndex = -1
            btn.IsEnabled = False
        End If
    End Sub

    Private Sub tbIIS_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles tbIIS.LostKeyboardFocus
        LlenarServer()
    End Sub

    Private Sub LlenarBDD()
        Dim sBDD As String = ""

        ' A service failure is reported and leaves the list empty. Splitting an empty string
        ' still yields one blank entry.
        Using _wcf As New WS(_Server)
            Try
                sBDD = _wcf.BDDList
            Catch ex As Exception
                cbBDD.Items.Clear()
                MessageBox.Show(ex.Message)
                Exit Sub
            End Try
        End Using

        With cbBDD.Items
            .Clear()

            ' Names are separated by "·". A name equal to the current text is preselected, which
            ' keeps the previous choice.
            For Each s As String In sBDD.Split("·")
                .Add(s)
                If s = tbBDD.Text Then cbBDD.SelectedItem = s
            Next
            ' Opens the list automatically only when there are names and none matched.
            cbBDD.IsDropDownOpen = .Count > 0 And cbBDD.SelectedIndex = -1
        End With
    End Sub

    Private Sub LlenarIdioma()
        If Not String.IsNullOrEmpty(tbIIS.Text.Trim) And Not String.IsNullOrEmpty(tbBDD.Text.Trim) Then
            Dim wd As New List(Of Dada)
            ' InstanciaSQL receives the textbox values. The lookups that follow read ServerSQL,
            ' Failover and BDD instead.
            InstanciaSQL(tbIIS.Text, tbBDD.Text)

#If TRIAL = 0 Then
            ' In TRIAL builds this test and the Else branch compile away, so only the WCF path
            ' remains.
            If _Cloud Then
#End If
                WCFOpen()
                Dim lst As System.Collections.ObjectModel.ObservableCollection(Of WCF.Idioma) = Rutinas.WCF.GetIdiomas(ServerSQL, Failover, BDD)
                Rutinas.WCF.Close()

                If IsNothing(lst) Then
                    btn.IsEnabled = False
                Else
                    If lst.Count = 0 Then
                        btn.IsEnabled = False
                    Else
                        btn.IsEnabled = True

                        For Each k As WCF.Idioma In lst
                            ' Entries whose description starts with "(" are excluded from the
                            ' choices, in both branches.
                            If Not k.Descripcion.StartsWith("(") Then
                                wd.Add(New Dada(k.ID, k.Descripcion))
                            End If
                        Next
                    End If
                End If
#If TRIAL = 0 Then
            Else
                Dim lst As List(Of Datos.Idioma) = Datos.GetIdiomas(ServerSQL, Failover, BDD)

                If IsNothing(lst) Then
                    btn.IsEnabled = False
                Else
                    If lst.Count = 0 Then
                        btn.IsEnabled = False
                    Else
                        btn.IsEnabled = True

                        For Each k As Datos.Idioma In lst
                            If Not k.Descripcion.StartsWith("(") Then
                                wd.Add(New Dada(k.ID, k.Descripcion))
                            End If
                        Next
                    End If
                End If
            End If
#End If

            With cbIdioma
                .DisplayMemberPath = "Descripcion"
                .SelectedValuePath = "ID"

                .ItemsSource = wd

                If .Items.Count > 0 Then
                    ' Idioma is a 1-based preferred position. Idioma 3 with 5 items selects index
                    ' 2, while Idioma 7 with 5 items falls back to index 0.
                    If .Items.Count >= Idioma Then
                        .SelectedIndex = Idioma - 1
                    Else
                        .SelectedIndex = 0
                    End If
                Else
                    .SelectedIndex = -1
                End If
            End With
        End If
    End Sub

    Private Sub LlenarServer()
        If _Server <> tbIIS.Text.Trim Then
            _Server = tbIIS.Text.Trim

            Using _wcf As New WS(_Server)
                ' The cloud flag comes from the object built for the new server and decides which
                ' database control is shown.
                _Cloud = _wcf.Cloud
            End Using

#If TRIAL = 0 Then
            If _Cloud Then
#End If
            tbBDD.Visibility = Visibility.Visible
            cbBDD.Visibility = Visibility.Collapsed

            If Not String.IsNullOrEmpty(tbBDD.Text) Then
                LlenarIdioma()
            End If
#If TRIAL = 0 Then
            Else
                tbBDD.Visibility = Visibility.Collapsed
                cbBDD.Visibility = Visibility.Visible

                ' Loading the list can preselect an item, which raises SelectionChanged and from
                ' there LlenarIdioma.
                LlenarBDD()
            End If
#End If
        End If
    End Sub
End Class
