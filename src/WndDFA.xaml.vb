' Runs a keypad dialog that overwrites the starting text of txtDígitos one character at a time. On
' load the starting text is kept in _Codi as a template, and the cursor _Posició starts at 0.
' Digit buttons write at the cursor and move it forward, btnBack and btnC put template characters
' back, and OK is enabled only once every position is filled. After the dialog closes, Code reads
' back the edited text.
#Region " Imports "

Imports System.Windows.Controls

Imports DevExpress.Xpf.Core

#End Region

Public Class WndDFA

#Region " Campos "

    ' Campos
#Region " Campos "

    ''' <summary>
    ''' Starting text captured on load. Its length is the number of digits to enter, and its first
    ''' character is written back as the blank filler when digits are erased.
    ''' </summary>
    Private _Codi As String

    Private _Posició As Integer

    Private _Aleatorio As Boolean

#End Region

#End Region

#Region " Propiedades "

    Public WriteOnly Property Aleatorio() As Boolean
        Set(value As Boolean)
            _Aleatorio = value
        End Set
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return txtDígitos.Text
        End Get
    End Property

#End Region

#Region " Eventos del Formulario "

    Private Sub WndDFA_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        _Codi = txtDígitos.Text

        _Posició = 0

        ' Aleatorio is read only here, so it must be set before the window is shown.
        If _Aleatorio Then
            Call Teclat()
        End If

    End Sub

    Private Sub bt_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim Bt As Button
        Dim Digitos As String

        ' Obtención de datos
        Bt = DirectCast(sender, Button)
        Digitos = txtDígitos.Text

        ' Control del Botón OK
        If _Posició < _Codi.Length Then

            ' Asignación de dígitos del código
            If _Posició = 0 Then
                ' Example: with template "----" and cursor 0, pressing 5 gives "5---" and the
                ' cursor moves to 1. After four presses the cursor equals the length and OK is
                ' enabled.
                txtDígitos.Text = Bt.Content.ToString & Digitos.Substring(_Posició + 1)
            Else
                txtDígitos.Text = Digitos.Substring(0, _Posició) & Bt.Content.ToString & Digitos.Substring(_Posició + 1)
            End If

            ' Cursor
            _Posició += 1

            ' Longitud de Posición en el Codigo para habilitar el botón OK
            If _Posició = _Codi.Length Then btnOK.IsEnabled = True

        End If

    End Sub

    Private Sub btnBack_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBack.Click

        If _Posició > 0 Then

            ' With the cursor past the last character, Substring(_Posició + 1) would start beyond
            ' the end of the text, so the current slot is blanked only while the cursor is inside
            ' it. Example: template "----", text "57--", cursor 2 gives "5---" with cursor 1.
            If _Posició < _Codi.Length Then
                ' Formació de Dígitos
                txtDígitos.Text = txtDígitos.Text.Substring(0, _Posició) & _Codi.Substring(0, 1) & txtDígitos.Text.Substring(_Posició + 1)
            End If

            ' Cursor
            _Posició -= 1

            ' Formació de Dígitos
            txtDígitos.Text = txtDígitos.Text.Substring(0, _Posició) & _Codi.Substring(0, 1) & txtDígitos.Text.Substring(_Posició + 1)
            ' Any erase leaves a position unfilled, so OK is disabled again.
            btnOK.IsEnabled = False

        End If

    End Sub

    Private Sub btnC_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnC.Click

        _Posició = 0
        txtDígitos.Text = _Codi
        btnOK.IsEnabled = False

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        ' Restoring the template makes Code return the starting text after a cancel.
        txtDígitos.Text = _Codi

        Me.DialogResult = False

    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Me.DialogResult = True

    End Sub

#End Region

#Region " Métodos "

    Private Sub Teclat()

        Dim Dígitos As String
        Dim R As Random

        ' Declaración de variables
        Dígitos = "0123456789"
        R = New Random()

        ' Inici random
        Randomize(Today.Ticks)

        ' Teclat aleatori
        Do While Not String.IsNullOrEmpty(Dígitos)

            ' Each button whose content is numeric gets a digit drawn at random from the remaining
            ' pool, and that digit is removed from the pool. With ten numeric buttons, each digit
            ' 0-9 ends up on exactly one button.
            For Each Bt As Button In panTeclat.Children
                If IsNumeric(CStr(Bt.Content)) Then
                    Dim i As Integer = R.Next(0, Dígitos.Length)
                    Dim d As String = Dígitos.Substring(i, 1)
                    Dígitos = Dígitos.Replace(d, "")
                    Bt.Content = d
                End If
            Next

        Loop

    End Sub

#End Region

End Class
