' Shows one month as a grid of day cells and lets the user paint days with a current "brush"
' (`CalendarD`) as a background or text colour. Setting `Año` and `Mes` rebuilds the grid through
' `CambiarAñoMes`, which fills the cells named `lbl1`..`lbl42` inside `pan`. Clicks on cells, on
' whole weeks or on the month header `lblHoy` change colours and raise `m6CalendarM_Changed`. Each
' cell keeps its painted state in its `Tag` as a `CalendarD_FT`. Host code repaints stored days
' with `PintaDía` without raising the event, and paints every instance of a weekday with
' `PintaDiaSemana`.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class m6CalendarM
    Enum eParámetros
        Control
    End Enum
    ''' <summary>
    ''' Raised once per changed cell. On a paint, `sKey` is the brush `Id` and `nColor` its colour
    ''' through `ToARGB`. On a clear, they are "" and 0. `nFondoTexto` tells which layer changed,
    ''' and the cell's text is passed as `nDía`.
    ''' </summary>
    Event m6CalendarM_Changed(ByVal sender As Object, ByVal nDía As Integer, ByVal sKey As String, ByVal nColor As Integer, ByVal nFondoTexto As Integer)

    ''' <summary>
    ''' `_SóloLectura` starts as True, so clicks do nothing until the host sets `Editable` to True.
    ''' `_CalendarDCurso` is the brush applied by clicks; while it is Nothing, no click changes
    ''' anything.
    ''' </summary>
    Dim _Año As Integer, _Mes As Integer, _CalendarDCurso As CalendarD = Nothing, _SóloLectura As Boolean = True

    Public Property Año() As Integer
        Get
            Return _Año
        End Get
        Set(ByVal value As Integer)
            ' Only years 1901 to 2099 are kept. Anything else becomes 0, and `CambiarAñoMes` then
            ' leaves the grid empty.
            If value > 1900 And value < 2100 Then
                _Año = value
            Else
                _Año = 0
            End If

            ' Runs even when the year is unchanged, so assigning `Año` always clears every painted
            ' day.
            CambiarAñoMes()
        End Set
    End Property
    Public Property Mes() As Integer
        Get
            Return _Mes
        End Get
        Set(ByVal value As Integer)
            ' Unlike `Año`, setting the same month again is ignored and keeps the current
            ' painting.
            If value <> _Mes Then
                If value >= 1 And value <= 12 Then
                    _Mes = value
                    lblHoy.Text = MonthName(_Mes, False)
                Else
                    _Mes = 0
                    lblHoy.Text = ""
                End If
                CambiarAñoMes()
            End If
        End Set
    End Property
    Public Property CalendarDCurso() As CalendarD
        Get
            Return _CalendarDCurso
        End Get
        Set(ByVal value As CalendarD)
            _CalendarDCurso = value
            ' A cell shows the hand cursor only when it holds a day, a brush is set and the
            ' control is editable; the same rule is used in `Editable` and `CambiarAñoMes`.
            For Each lbl As TextBlock In pan.Children
                lbl.Cursor = IIf(IsNothing(value) Or String.IsNullOrEmpty(lbl.Text) Or _SóloLectura, Cursors.Arrow, Cursors.Hand)
            Next
        End Set
    End Property
    Public Property Editable() As Boolean
        Get
            Return Not _SóloLectura
        End Get
        Set(ByVal value As Boolean)
            _SóloLectura = Not value
            ' The header gets the hand cursor whenever the control is editable, even with no
            ' brush, although its clicks still need a brush.
            lblHoy.Cursor = IIf(value, Cursors.Hand, Cursors.Arrow)
            For Each lbl As TextBlock In pan.Children
                lbl.Cursor = IIf(IsNothing(_CalendarDCurso) Or String.IsNullOrEmpty(lbl.Text) Or _SóloLectura, Cursors.Arrow, Cursors.Hand)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Handlers are attached once the control is loaded, so every child of `pan` must be a
    ''' `TextBlock`; the `For Each` casts each one.
    ''' </summary>
    Private Sub m6CalendarM_Load(sender As Object, e As EventArgs) Handles Me.Loaded
        For Each lbl As TextBlock In pan.Children
            AddHandler lbl.MouseLeftButtonDown, AddressOf lbl_Click
            AddHandler lbl.MouseRightButtonDown, AddressOf lbl_Click
            AddHandler lbl.MouseDown, AddressOf lbl_MouseDownMedio
        Next
    End Sub
    Private Sub lbl_MouseDownMedio(sender As Object, e As MouseButtonEventArgs)
        ' Left and right presses also arrive through `MouseDown`, but they already reach
        ' `lbl_Click` through their own events, so only the middle button is forwarded here to
        ' avoid handling a click twice.
        If e.ChangedButton = MouseButton.Middle Then
            lbl_Click(sender, e)
        End If
    End Sub
    Private Sub lbl_Click(sender As Object, e As MouseButtonEventArgs)
        ' Guards every cell click: the button is pressed, the control is editable and a brush is
        ' selected. Blank cells outside the month are then skipped.
        If e.ButtonState = MouseButtonState.Pressed And Not _SóloLectura And Not IsNothing(_CalendarDCurso) Then
            Dim lbl As TextBlock = sender
            If Not String.IsNullOrEmpty(lbl.Text) Then
                Dim oCalendarD_FT As CalendarD_FT
                ' The `Tag` holds the cell's `CalendarD_FT` with separate background
                ' (`CalendarD_F`) and text (`CalendarD_T`) entries, so painting one layer keeps
                ' the other.
                If IsNothing(lbl.Tag) Then
                    oCalendarD_FT = New CalendarD_FT
                Else
                    oCalendarD_FT = lbl.Tag
                End If
                If e.ChangedButton = MouseButton.Left Then
                    If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                        lbl.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                        ' A new `CalendarD` is stored rather than the brush itself, so later
                        ' changes to `CalendarDCurso` do not alter days that are already painted.
                        oCalendarD_FT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                    Else
                        lbl.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                        oCalendarD_FT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                    End If
                    lbl.Tag = oCalendarD_FT
                    ' The tooltip is taken from the `CalendarD_FT` after the update, so it
                    ' reflects both layers.
                    lbl.ToolTip = oCalendarD_FT.ToolTip

                    RaiseEvent m6CalendarM_Changed(Me, lbl.Text, _CalendarDCurso.Id, ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                ElseIf e.ChangedButton = MouseButton.Right Then
                    If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                        ' Clearing the background removes the brush, while clearing the text
                        ' resets it to black, the same default that `Limpia` uses.
                        lbl.Background = Nothing
                        oCalendarD_FT.CalendarD_F = Nothing
                    Else
                        lbl.Foreground = New SolidColorBrush(Colors.Black)
                        oCalendarD_FT.CalendarD_T = Nothing
                    End If
                    lbl.Tag = oCalendarD_FT
                    lbl.ToolTip = oCalendarD_FT.ToolTip

                    RaiseEvent m6CalendarM_Changed(Me, lbl.Text, "", 0, _CalendarDCurso.FondoTexto)
                ElseIf e.ChangedButton = MouseButton.Middle Then
                    ' Middle click paints the whole week: every non-blank cell in the same grid
                    ' row as the clicked one, raising one event per cell.
                    For Each lblD As TextBlock In pan.Children
                        If Grid.GetRow(lblD) = Grid.GetRow(lbl) AndAlso Not String.IsNullOrEmpty(lblD.Text) Then
                            Dim oCalendarD_FTD As CalendarD_FT
                            If IsNothing(lblD.Tag) Then
                                oCalendarD_FTD = New CalendarD_FT
                            Else
                                oCalendarD_FTD = lblD.Tag
                            End If
                            If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                lblD.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                oCalendarD_FTD.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                            Else
                                lblD.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                oCalendarD_FTD.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                            End If
                            lblD.Tag = oCalendarD_FTD
                            lblD.ToolTip = oCalendarD_FTD.ToolTip

                            RaiseEvent m6CalendarM_Changed(Me, lblD.Text, _CalendarDCurso.Id, ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only the left and right buttons are wired to the header, so it paints (left) or clears
    ''' (right) every day of the month with the current brush, one event per day.
    ''' </summary>
    Private Sub lblHoy_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lblHoy.MouseLeftButtonDown, lblHoy.MouseRightButtonDown
        If e.ButtonState = MouseButtonState.Pressed And Not _SóloLectura And Not IsNothing(_CalendarDCurso) Then
            For Each lbl As TextBlock In pan.Children
                If Not String.IsNullOrEmpty(lbl.Text) Then
                    Dim oCalendarD_FT As CalendarD_FT
                    If IsNothing(lbl.Tag) Then
                        oCalendarD_FT = New CalendarD_FT
                    Else
                        oCalendarD_FT = lbl.Tag
                    End If
                    Dim lCambiado As Boolean
                    If e.ChangedButton = MouseButton.Left Then
                        If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                            lCambiado = True
                            lbl.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                            oCalendarD_FT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                        Else
                            lCambiado = True
                            lbl.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                            oCalendarD_FT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                        End If
                        If lCambiado Then
                            lbl.Tag = oCalendarD_FT
                            lbl.ToolTip = oCalendarD_FT.ToolTip
                            RaiseEvent m6CalendarM_Changed(Me, lbl.Text, _CalendarDCurso.Id, ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                        End If
                    ElseIf e.ChangedButton = MouseButton.Right Then
                        If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                            lCambiado = True
                            lbl.Background = Nothing
                            oCalendarD_FT.CalendarD_F = Nothing
                        Else
                            lCambiado = True
                            lbl.Foreground = New SolidColorBrush(Colors.Black)
                            oCalendarD_FT.CalendarD_T = Nothing
                        End If
                        If lCambiado Then
                            lbl.Tag = oCalendarD_FT
                            lbl.ToolTip = oCalendarD_FT.ToolTip
                            RaiseEvent m6CalendarM_Changed(Me, lbl.Text, "", 0, _CalendarDCurso.FondoTexto)
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    Private Sub CambiarAñoMes()
        ' Clearing with `True` blanks every cell first, so days of a previous month never remain
        ' when the new month is shorter.
        Limpia(True)
        If _Año <> 0 And _Mes <> 0 Then
            ' The date is built from its parts, so it does not depend on the culture's date
            ' order. PintaDiaSemana builds its dates the same way.
            Dim dFecha As Date = New Date(_Año, _Mes, 1)
            ' Weekday of day 1 with Monday = 1 through Sunday = 7, which is also the number of the
            ' cell where day 1 goes.
            Dim nDíaSemana% = DatePart(DateInterval.Weekday, dFecha, FirstDayOfWeek.Monday)
            '-- para la primera semana (la que cae en un mes anterior), restamos los días del anterior
            '-- y si los días son posteriores sumamos al original
            For n% = 1 To 42
                Dim lbl As TextBlock = LblN(n)
                ' Offset from day 1 is `n - nDíaSemana`. For a month starting on Wednesday (3),
                ' cells 1 and 2 get offsets -2 and -1 and stay blank, cell 3 shows 1, and cells
                ' after the month's last day are blank too.
                Dim dFechaX As Date = DateAdd(DateInterval.Day, n - nDíaSemana, dFecha)
                If Month(dFechaX) = _Mes Then
                    lbl.Text = DatePart(DateInterval.Day, dFechaX, FirstDayOfWeek.Sunday).ToString
                    If _SóloLectura Or IsNothing(_CalendarDCurso) Then
                        lbl.Cursor = Cursors.Arrow
                    Else
                        lbl.Cursor = Cursors.Hand
                    End If
                Else
                    lbl.Text = ""
                    lbl.Cursor = Cursors.Arrow
                End If
            Next
        End If
    End Sub
    Private Function LblN(ByVal n As Integer) As TextBlock
        ' Cells are found by XAML name, so the grid must define `lbl1` through `lbl42` in week
        ' rows of seven.
        Return FindName("lbl" & n.ToString)
    End Function
    ''' <summary>
    ''' With `lText` False, only colours, tags and tooltips are reset and the day numbers remain.
    ''' </summary>
    Public Sub Limpia(ByVal lText As Boolean)
        For Each lbl As TextBlock In pan.Children
            If lText Then
                lbl.Text = ""
                lbl.Cursor = Cursors.Arrow
            End If
            lbl.Foreground = New SolidColorBrush(Colors.Black)
            lbl.Background = Nothing
            lbl.Tag = Nothing
            lbl.ToolTip = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Paints a single day from stored data, matching the cell by its text. It does not check
    ''' `Editable` and raises no event, so loading saved days does not echo back to the host. A day
    ''' not shown in the month is ignored.
    ''' </summary>
    Public Sub PintaDía(ByVal nDía%, ByVal sKey$, ByVal nColor%, ByVal sToolTip$, Optional ByVal nFondoTexto As Integer = CalendarD.eFondoTexto.Fondo)
        For Each lbl As TextBlock In pan.Children
            If lbl.Text = CStr(nDía) Then
                Dim oColor As Color = ColorFromARGB(nColor)
                Dim oCalendarD_FT As CalendarD_FT
                If IsNothing(lbl.Tag) Then
                    oCalendarD_FT = New CalendarD_FT
                Else
                    oCalendarD_FT = lbl.Tag
                End If
                If nFondoTexto = CalendarD.eFondoTexto.Fondo Then
                    lbl.Background = New SolidColorBrush(oColor)
                    oCalendarD_FT.CalendarD_F = New CalendarD(oColor, sKey, sToolTip, CalendarD.eFondoTexto.Fondo)
                Else
                    lbl.Foreground = New SolidColorBrush(oColor)
                    oCalendarD_FT.CalendarD_T = New CalendarD(oColor, sKey, sToolTip, CalendarD.eFondoTexto.Fondo)
                End If
                lbl.Tag = oCalendarD_FT
                lbl.ToolTip = oCalendarD_FT.ToolTip
                ' Day numbers are unique within a month, so the search stops at the first match.
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' `nDiaSem` uses Monday = 1 through Sunday = 7. For example, 1 with the left button paints
    ''' every Monday of the month. Any button other than left or right changes nothing. It does not
    ''' check `Editable`.
    ''' </summary>
    Public Sub PintaDiaSemana(ByVal oButton As MouseButton, ByVal nDiaSem%)
        If Not IsNothing(_CalendarDCurso) Then
            For Each lbl As TextBlock In pan.Children
                ' The date is rebuilt from `_Año`, `_Mes` and the cell text; `AndAlso` makes sure
                ' blank cells never reach `CInt`.
                If Not String.IsNullOrEmpty(lbl.Text) AndAlso DatePart(DateInterval.Weekday, New Date(_Año, _Mes, CInt(lbl.Text)), FirstDayOfWeek.Monday) = nDiaSem Then
                    Dim oCalendarD_FT As CalendarD_FT
                    If IsNothing(lbl.Tag) Then
                        oCalendarD_FT = New CalendarD_FT
                    Else
                        oCalendarD_FT = lbl.Tag
                    End If

                    If oButton = MouseButton.Left Then
                        If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                            lbl.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                            oCalendarD_FT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                        Else
                            lbl.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                            oCalendarD_FT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                        End If
                        lbl.Tag = oCalendarD_FT
                        lbl.ToolTip = oCalendarD_FT.ToolTip
                        RaiseEvent m6CalendarM_Changed(Me, lbl.Text, _CalendarDCurso.Id, ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                    ElseIf oButton = MouseButton.Right Then
                        If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                            lbl.Background = Nothing
                            oCalendarD_FT.CalendarD_F = Nothing
                        Else
                            lbl.Foreground = New SolidColorBrush(Colors.Black)
                            oCalendarD_FT.CalendarD_T = Nothing
                        End If
                        lbl.Tag = oCalendarD_FT
                        lbl.ToolTip = oCalendarD_FT.ToolTip
                        RaiseEvent m6CalendarM_Changed(Me, lbl.Text, "", 0, _CalendarDCurso.FondoTexto)
                    End If
                End If
            Next
        End If
    End Sub

End Class
