''' <summary>
''' Displays one grid cell in a text box whose look and editability follow the owning grid's
''' Editable flag. With no mask the text is kept as typed; with a mask it is shown as a formatted
''' number, and Texto converts between the culture's separators and a '.'-decimal string. Focus gain
''' highlights the cell and focus loss restores its base colour. Any text change made in between
''' marks the cell edited, so a masked cell is reformatted and Cell_ColEdited is raised. Read-only
''' cells raise Cell_Click on double-click instead of entering edit mode. FreeGrid must be assigned
''' before the text box raises events, since every handler reads it.
''' </summary>
Public Class m6FreeGridCell
    Public Delegate Sub Cell_ClickEventHandler(sender As Object)
    Public Event Cell_Click As Cell_ClickEventHandler
    Public Delegate Sub Cell_ColEditedEventHandler(sender As Object)
    Public Event Cell_ColEdited As Cell_ColEditedEventHandler
    Public WriteOnly Property FreeGrid As m6FreeGrid
        Set(value As m6FreeGrid)
            _FreeGrid = value
        End Set
    End Property
    Public WriteOnly Property SóloLectura As Boolean
        Set(value As Boolean)
            _SóloLectura = value
            If _SóloLectura Then tb.Cursor = Cursors.Arrow
        End Set
    End Property
    Public Property ColorFondo As String
        Get
            Return _ColorFondo
        End Get
        Set(value As String)
            ' Assigning the current value again resets the theme colours and makes the box
            ' read-only, then the code below repaints the stored background; the handlers use this
            ' to restore the cell's base look.
            If value = _ColorFondo Then
                tb.Background = New SolidColorBrush(Application.Current.Resources("Back4"))
                tb.Foreground = New SolidColorBrush(Application.Current.Resources("Fore1"))
                tb.IsReadOnly = True
            Else
                _ColorFondo = value
            End If
            Try
                If Not String.IsNullOrEmpty(_ColorFondo) Then
                    If IsNumeric(_ColorFondo) Then
                        tb.Background = New SolidColorBrush(ColorFromARGB(CInt(_ColorFondo)))
                    Else
                        ' Otherwise the value is read as "a;b;c", three integers passed to
                        ' ColorFromARGB; too few parts or a non-integer part throws and falls into
                        ' the catch.
                        tb.Background = New SolidColorBrush(ColorFromARGB(CInt(_ColorFondo.Split(";"c)(0)), CInt(_ColorFondo.Split(";"c)(1)), CInt(_ColorFondo.Split(";"c)(2))))
                    End If
                End If
            Catch ex As Exception
                tb.Background = New SolidColorBrush(Application.Current.Resources("Back4"))
                tb.Foreground = New SolidColorBrush(Application.Current.Resources("Fore1"))
            End Try
        End Set
    End Property
    Public WriteOnly Property Máscara As String
        Set(value As String)
            _Máscara = value
            If String.IsNullOrEmpty(_Máscara) Then
                tb.TextAlignment = TextAlignment.Left
            Else
                tb.TextAlignment = TextAlignment.Right
            End If
        End Set
    End Property
    Public Property Texto As String
        Get
            ' With a mask, returns a culture-neutral number, e.g. "1.234,50" under a "." group / "," decimal
            ' culture gives "1234.50".
            If String.IsNullOrEmpty(_Máscara) Then Return tb.Text.Trim()
            Return (tb.Text.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ".")).Trim()
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(_Máscara) Then
                tb.Text = value
            Else
                ' Example: under a culture with a "," decimal separator, "1234.5" becomes
                ' "1234,5", parses as 1234.5 and is shown through the mask; non-numeric input
                ' clears the cell.
                value = value.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                If IsNumeric(value) Then
                    tb.Text = Format(CDec(value), _Máscara)
                Else
                    tb.Text = ""
                End If
            End If
        End Set
    End Property
    Dim _Edit As Boolean = False
    Dim _FreeGrid As m6FreeGrid = Nothing
    Dim _SóloLectura As Boolean = True
    Dim _ColorFondo As String = ""
    Dim _Máscara As String = ""
    Private Sub tb_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles tb.MouseDoubleClick
        If _FreeGrid.Editable Then
            If _SóloLectura Then
                RaiseEvent Cell_Click(Me)
            Else
                ' Restoring the colour sets IsReadOnly to True, so it must come before editing is
                ' enabled on the next line.
                ColorFondo = _ColorFondo
                tb.IsReadOnly = False
                tb.Foreground = New SolidColorBrush(Application.Current.Resources("Fore1"))
                tb.SelectAll()
            End If
        End If
    End Sub
    Private Sub tb_PreviewGotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles tb.PreviewGotKeyboardFocus
        If _FreeGrid.Editable Then
            tb.Background = New SolidColorBrush(Application.Current.Resources("Back1"))
            tb.Foreground = New SolidColorBrush(Application.Current.Resources("Back4"))
            tb.IsReadOnly = _SóloLectura
            ' Cleared so that only text changes made during this focus count as an edit.
            _Edit = False
        End If
    End Sub
    Private Sub tb_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles tb.PreviewLostKeyboardFocus
        If _FreeGrid.Editable Then
            ColorFondo = _ColorFondo
            tb.Foreground = New SolidColorBrush(Application.Current.Resources("Fore1"))
            tb.IsReadOnly = True
            ' Only masked cells are reformatted and reported; edits to unmasked cells raise no
            ' event.
            If _Edit And Not String.IsNullOrEmpty(_Máscara) Then
                Dim s = tb.Text.Replace(System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                If IsNumeric(s) Then
                    tb.Text = Format(CDec(s), _Máscara)
                Else
                    tb.Text = ""
                End If
                RaiseEvent Cell_ColEdited(Me)
            End If
            ' Reset after the reformat, because the reformat's own text change sets the flag
            ' again.
            _Edit = False
        End If
    End Sub
    Private Sub tb_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tb.TextChanged
        If _FreeGrid.Editable Then _Edit = True
    End Sub
End Class
