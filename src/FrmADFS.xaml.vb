' Hosts a web sign-in in a dialog: on load the web view opens the address given through ADFS,
' which must be set beforehand, and each finished navigation on that address's scheme and host has
' its HTML searched for a JSON object starting with a DNI key. Its DNI, Token and Email values
' fill the read-only properties, and the dialog result is true only when DNI and Token are both
' non-empty.
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Toolkit.Win32.UI.Controls.Interop.WinRT
Imports Newtonsoft.Json

Public Class frmADFS
    Private _ADFS As String = ""
    Private _DNI As String
    Private _Token As String
    Private _EMail As String

    Public Property Título As String
        Get
            Return tb.Text
        End Get
        Set(ByVal value As String)
            tb.Text = value
        End Set
    End Property
    Public WriteOnly Property ADFS As String
        Set(value As String)
            _ADFS = value
        End Set
    End Property

    Public ReadOnly Property DNI As String
        Get
            Return _DNI
        End Get
    End Property
    Public ReadOnly Property Token As String
        Get
            Return _Token
        End Get
    End Property
    Public ReadOnly Property EMail As String
        Get
            Return _EMail
        End Get
    End Property

    Private Sub frmADFS_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Results are cleared on every load, so a sign-in that never completes leaves empty
        ' strings rather than values from an earlier run.
        _DNI = ""
        _Token = ""
        _EMail = ""
        Show()
        If Not String.IsNullOrEmpty(_ADFS) Then
            wv.Navigate(New Uri(_ADFS))
        End If
    End Sub

    Private Sub btnClose_Button1_Click(sender As Object) Handles btnClose.Button1_Click
        DialogResult = False
    End Sub

    Private Sub wv_NavigationCompleted(sender As Object, e As WebViewControlNavigationCompletedEventArgs) Handles wv.NavigationCompleted
        ' Any failure, such as a missing key, an unterminated object or invalid JSON, is swallowed
        ' and the window stays open.
        Try
            If Not EsOrigenADFS(e.Uri) Then Exit Sub
            Dim html As String = wv.InvokeScript("eval", "document.documentElement.outerHTML")
            If html.Contains("{""DNI""") Then
                'JSON example: {"DNI":"99999999H","Token":"SGFsbG87IDIwMTktMDUtMDMgMTc6MDA6NDU=","Email":"correo@servidor.com"}
                Dim IndIni As Integer = html.IndexOf("{""DNI""")
                Dim IndFin As Integer = html.IndexOf("""}", IndIni)
                ' Adding 2 keeps the closing quote and brace: an object starting at 10 whose first
                ' quote-brace pair sits at 50 yields 42 characters.
                Dim json As String = html.Substring(IndIni, IndFin - IndIni + 2)
                Dim jsonDic As New Dictionary(Of String, String)
                jsonDic = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(json)

                _DNI = NStr(jsonDic("DNI"))
                _Token = NStr(jsonDic("Token"))
                _EMail = NStr(jsonDic("Email"))
                ' Assigning either value closes a modal dialog, so a DNI found without a token
                ' ends the dialog with false.
                DialogResult = Not String.IsNullOrEmpty(_DNI) And Not String.IsNullOrEmpty(_Token)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Function EsOrigenADFS(ByVal destino As Uri) As Boolean
        If IsNothing(destino) OrElse String.IsNullOrEmpty(_ADFS) Then Return False
        Dim origen As New Uri(_ADFS)
        Return Uri.Compare(destino, origen, UriComponents.SchemeAndServer, UriFormat.SafeUnescaped, StringComparison.OrdinalIgnoreCase) = 0
    End Function
    Private Function NStr(ByVal obj As Object) As String
        NStr = ""
        If Not IsNothing(obj) Then NStr = obj
    End Function
End Class
