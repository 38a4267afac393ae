' Code-behind for a WPF panel that lists link, local and global variables, switches the active
' child's database log on or off, shows that log with a text search, and copies either a path or
' all listed variables to the clipboard. The host window assigns Mdi before anything else, because
' the Log setter and every button handler reach the active child or btnVars through _Mdi. The
' path, copy and close handlers all end by calling _Mdi.btnVars.PerformClick(True).
Imports System.Windows
Imports System.Windows.Controls

Public Class frmVars
    ''' <summary>
    ''' Kept equal to the child's LogDB flag: both the Log setter and the btnLog handler write the
    ''' two together.
    ''' </summary>
    Private _Log As Boolean
    Private _Mdi As MainWindow
    Private _Ruta As List(Of String)
    Friend WriteOnly Property Fecha As String
        Set(value As String)
            tb.Text += value
        End Set
    End Property
    Friend WriteOnly Property Globales As List(Of m6Variables)
        Set(value As List(Of m6Variables))
            ' Sorts the caller's own list in place with SortVars before binding; a Nothing list
            ' throws here.
            value.Sort(AddressOf SortVars)

            lstGlobales.ItemsSource = value
        End Set
    End Property

    Friend WriteOnly Property Links As List(Of m6Variables)
        Set(value As List(Of m6Variables))
            value.Sort(AddressOf SortVars)

            lstLinks.ItemsSource = value
        End Set
    End Property

    Friend WriteOnly Property Locales As List(Of m6Variables)
        Set(value As List(Of m6Variables))
            value.Sort(AddressOf SortVars)

            lstLocales.ItemsSource = value
        End Set
    End Property
    Friend WriteOnly Property Log As Boolean
        Set(value As Boolean)
            _Log = value
            ' Needs Mdi set and an active child, or this dereference fails.
            If _Log Then
                btnLogVer.IsEnabled = True
                btnLog.Texto = "Detener Log DB"
                _Mdi.ActiveMdiChild.Connexió.M6Global.LogDB = True
            Else
                btnLogVer.IsEnabled = False
                btnLog.Texto = "Activar Log DB"
                _Mdi.ActiveMdiChild.Connexió.M6Global.LogDB = False
            End If
        End Set
    End Property
    Friend Property Mdi As MainWindow
        Get
            Return _Mdi
        End Get
        Set(value As MainWindow)
            _Mdi = value
        End Set
    End Property

    Friend WriteOnly Property Ruta As List(Of String)
        Set(value As List(Of String))
            _Ruta = value
        End Set
    End Property

    Private Sub btnBuscar_Button2_Click(sender As Object) Handles btnBuscar.Button2_Click
        Dim vPos As Integer
        ' The search starts one character past the current selection, or at the caret when nothing
        ' is selected, so repeated clicks move on to the next match.
        Dim vInicio As Integer = txtLog.SelectionStart + If(txtLog.SelectionLength > 0, 1, 0)

        ' Guards IndexOf, which throws when the start index is past the text length. An empty
        ' search string matches at vInicio, leaving a zero-length selection at the caret. Example:
        ' text "abcabc", search "bc", selection at 1 with length 2 gives vInicio 2 and a match at
        ' 4.
        If vInicio > txtLog.Text.Length Then
            vPos = -1
        Else
            vPos = txtLog.Text.IndexOf(txtBuscar.Text, vInicio)
        End If
        txtLog.Focus()
        ' Clearing the selection to position 0 makes the next click search again from the top.
        If vPos = -1 Then
            txtLog.SelectionStart = 0
            txtLog.SelectionLength = 0
            Beep()
        Else
            txtLog.SelectionStart = vPos
            txtLog.SelectionLength = txtBuscar.Text.Length
        End If
    End Sub

    Private Sub btnClose_Button1_Click(sender As Object) Handles btnClose.Button1_Click
        _Mdi.btnVars.PerformClick(True)
    End Sub

    Private Sub btnLog_Button2_Click(sender As Object) Handles btnLog.Button2_Click
        ' Unlike the Log setter, this changes neither button text nor btnLogVer; only btnVars.Tipo
        ' shows the new state.
        _Log = Not _Log
        _Mdi.ActiveMdiChild.Connexió.M6Global.LogDB = _Log
        _Mdi.btnVars.PerformClick(True)
        If _Log Then
            _Mdi.btnVars.Tipo = "VarsOn"
        Else
            _Mdi.btnVars.Tipo = "VarsBlack"
        End If
    End Sub

    Private Sub btnLogVer_Button2_Click(sender As Object) Handles btnLogVer.Button2_Click
        ' The button's caption is the toggle state, so these strings must match the ones set below
        ' exactly.
        If btnLogVer.Texto = "Ver log DB" Then
            btnLogVer.Texto = "Ocultar log DB"

            panGlobales.Visibility = Visibility.Collapsed
            panLog.Visibility = Visibility.Visible
            panBuscar.Visibility = Visibility.Visible

            ' A snapshot taken when the panel opens; later log entries appear only after hiding
            ' and showing again.
            txtLog.Text = _Mdi.ActiveMdiChild.Connexió.M6Global.LogDBText
        Else
            btnLogVer.Texto = "Ver log DB"

            panGlobales.Visibility = Visibility.Visible
            panLog.Visibility = Visibility.Collapsed
            ' Hidden keeps the search bar's layout space, while panLog collapses.
            panBuscar.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub btnRuta_Button2_Click(sender As Object) Handles btnRuta.Button2_Click
        Dim v As String = ""
        Dim vString As String
        Dim vPos As Integer

        Try
            For Each vString In _Ruta
                ' Drops everything from the first " (" and joins the parts with backslashes, so
                ' ["A (1)", "B"] becomes "A\B". A Nothing _Ruta throws and ends in the message
                ' box.
                vPos = vString.IndexOf(" (")
                If vPos <> -1 Then vString = vString.Substring(0, vPos)
                If Not String.IsNullOrEmpty(v) Then v += "\"
                v += vString
            Next
            Clipboard.SetText(v)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        Finally
            _Mdi.btnVars.PerformClick(True)
        End Try
    End Sub

    Private Sub btnVars_Button2_Click(sender As Object) Handles btnVars.Button2_Click
        ' Items are appended in the order links, locals, globals, each as "@" name "ý" value "þ";
        ' one link A with value 1 yields "##M6V##@Aý1þ".
        Dim vStr As String = "##M6V##"
        Dim vLista As ListBox = Nothing
        Dim v As m6Variables
        Dim vN As Integer

        Try
            For vN = 0 To 2
                Select Case vN
                    Case 0
                        vLista = lstLinks
                    Case 1
                        vLista = lstLocales
                    Case 2
                        vLista = lstGlobales
                End Select
                For vInt As Integer = 0 To vLista.Items.Count - 1
                    ' Every list item must be an m6Variables, or the cast throws and the message
                    ' box reports it.
                    v = CType(vLista.Items(vInt), m6Variables)
                    vStr += "@" + v.Variable + "ý" + v.Valor + "þ"
                Next
            Next
            Clipboard.SetText(vStr)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        Finally
            _Mdi.btnVars.PerformClick(True)
        End Try
    End Sub

    Private Function SortVars(x As m6Variables, y As m6Variables) As Integer

        ' Nothing sorts before any entry; two entries compare by their ToString text.
        If IsNothing(x) Then
            If IsNothing(y) Then
                Return 0
            Else
                Return -1
            End If
        Else
            If IsNothing(y) Then
                Return 1
            Else
                Return x.ToString.CompareTo(y.ToString)
            End If
        End If
    End Function
End Class
