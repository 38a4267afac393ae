' Wraps a web browser control with forward, back, refresh, close and help buttons, and reports
' user actions to the owner through the Click and Navigated events. In help mode, navigations and
' the back button are not handled at once. Instead, the browser is disabled and a 100 ms timer is
' started. On its tick, the timer re-enables the browser and raises either Navigated with the
' shown address or Click with the pending button name. _Botón carries that name from the click to
' the tick.
Imports System.Windows.Navigation
Public Class frmBrowser
    Event Click(sender As Object, sButon As String)
    Event Navigated(sender As Object, sUrl As String)
    ''' <summary>
    ''' Created in Loaded, so it exists only once the form has loaded.
    ''' </summary>
    Private WithEvents tm As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Pending button name for the next tick; empty means the tick reports a navigation instead.
    ''' </summary>
    Private _Botón As String = ""
    Private _IsHelp As Boolean = False

    Friend WriteOnly Property IsHelp() As Boolean
        Set(ByVal value As Boolean)
            _IsHelp = value
        End Set
    End Property

    Private Sub frmBrowser_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        tm = New System.Windows.Threading.DispatcherTimer
        With tm
            ' One-shot delay of 100 ms: each tick stops the timer again.
            .Interval = New TimeSpan(0, 0, 0, 0, 100)
            .Stop()
        End With
    End Sub

    Private Sub btnAdelante_Click(sender As Object) Handles btnAdelante.Button1_Click
        If wb.CanGoForward = True Then wb.GoForward()
    End Sub
    Private Sub btnAtras_Click(sender As Object) Handles btnAtras.Button1_Click
        ' In help mode, back does not navigate; the owner receives Click "Atras" after the delay
        ' and decides what to do.
        If _IsHelp = True Then
            _Botón = "Atras"
            wb.IsEnabled = False
            tm.Start()
        Else
            If wb.CanGoBack = True Then wb.GoBack()
        End If
    End Sub
    Private Sub btnClose_Button1_Click(sender As Object) Handles btnClose.Button1_Click
        RaiseEvent Click(Me, "Close")
    End Sub
    Private Sub btnHelp_Click(sender As Object) Handles btnHelp.Button1_Click
        ' Clears any pending button so a later tick reports a navigation, not an old click.
        _Botón = ""
        RaiseEvent Click(Me, "Help")
    End Sub
    Private Sub btnR_Click(sender As Object) Handles btnR.Button1_Click
        wb.Refresh()
    End Sub
    Private Sub tm_Tick(sender As Object, e As System.EventArgs) Handles tm.Tick
        wb.IsEnabled = True
        tm.Stop()

        ' For example, after a help page loads, _Botón is empty and Navigated carries its
        ' AbsoluteUri 100 ms later.
        If String.IsNullOrEmpty(_Botón) Then
            RaiseEvent Navigated(Me, txt.Text)
        Else
            RaiseEvent Click(Me, _Botón)
        End If
        _Botón = ""
        ' Shows the browser again after help navigation hid it.
        wb.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub wb_Navigated(sender As System.Object, e As NavigationEventArgs) Handles wb.Navigated
#Disable Warning BC42016 ' Conversión de tipo 'NavigationEventArgs' a tipo 'RoutedEventArgs'
        ' In help mode, a navigation with a URI hides and disables the browser until the tick; a
        ' navigation with no URI only clears the address box.
        If _IsHelp = True Then
            If IsNothing(e.Uri) Then
                txt.Text = ""
            Else
                wb.Visibility = System.Windows.Visibility.Hidden 'ESTA ES LA LINEA A DESCOMENTAR SI ME CARGA BRIEVEMENTE CONTENIDO QUE ME DAÑE EL DISEÑO
                txt.Text = e.Uri.AbsoluteUri
                wb.IsEnabled = False
                tm.Start()
            End If
        Else
            ' Outside help mode, the history buttons follow the browser's ability to go back or
            ' forward.
            btnAdelante.IsEnabled = wb.CanGoForward
            btnAtras.IsEnabled = wb.CanGoBack
            If IsNothing(e.Uri) Then
                txt.Text = ""
            Else
                txt.Text = e.Uri.AbsoluteUri
            End If
        End If
#Enable Warning BC42016 ' Conversión de tipo 'NavigationEventArgs' a tipo 'RoutedEventArgs'
    End Sub

End Class
