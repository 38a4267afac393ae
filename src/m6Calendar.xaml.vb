' A WPF calendar control that shows one month as a grid of 42 day labels in six Monday-first rows.
' It also has a page of twelve cells that lists month names, years, hours or minutes for picking.
' Every change of date goes through SetDate, which redraws the grid only when the month changes,
' moves the selection border, stores the date and raises m6Calendar_Changed. When the control is
' editable and a current CalendarD is set, clicks on days, weekday headers or week numbers paint
' background or text colours onto day labels, keep a CalendarD_FT in each label's Tag and raise
' m6Calendar_DayChanged once per day. Colours can also be loaded from a DataTable through
' ValoresDías, and options come from a "·"-separated Params string read through the default
' indexer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' The code finds the day cells, rings, week numbers, weekday headers and picker cells by name with
''' FindName (lbl1..lbl42, ell1.., lblSem1..6, lblDiaSem1..7, txtAM1..12), so those names must stay
''' in step with the loops that build them.
''' </summary>
Public Class m6Calendar
#Region "Locales"
    ''' <summary>
    ''' Selects which page is showing. Dia shows the day grid (pan). Mes, Año, Hora and Minuto reuse
    ''' the twelve cells of panAM for month names, years, hours and minutes.
    ''' </summary>
    Public Enum eVista
        Dia
        Mes
        Año
        Hora
        Minuto
    End Enum
    Private _Vista As eVista = eVista.Dia
    ''' <summary>
    ''' Monday-based weekday (1..7) of the first day of the shown month, and also the grid offset:
    ''' day d sits in label d + _DiaSem1 - 1. For a month starting on Wednesday the value is 3, so
    ''' day 1 is in lbl3.
    ''' </summary>
    Private _DiaSem1 As Integer = 0
    ''' <summary>
    ''' Index of the label holding the selected day, set as a side effect of GetDía; a day click
    ''' measures its distance from this index.
    ''' </summary>
    Private _DiaMes As Integer
    ''' <summary>
    ''' Starts True so day clicks are ignored until the first SetDate has drawn the grid; SetDate
    ''' also raises it while it redraws.
    ''' </summary>
    Private _InProcess As Boolean = True
    ''' <summary>
    ''' Records that SetDate has run at least once, so Load does not replace a date already given
    ''' through Fecha.
    ''' </summary>
    Private _Set As Boolean = False
    Private _Log As Boolean = False
    Private _Código As Boolean = False
    Private _VarSet As Boolean = False
    ''' <summary>
    ''' Starts ten years ahead of today, so the first SetDate to any date in another month sees a
    ''' month difference and draws the grid.
    ''' </summary>
    Private _Fecha As Date = DateAdd(DateInterval.Year, 10, Today)
    ''' <summary>
    ''' Holds Nothing until Params is assigned; the default indexer reads it directly.
    ''' </summary>
    Private _AParams As String()
    Private _Params As String = ""
    Private _LinkDB As String = ""
    Private _Defecto As String = ""
    Private _DataModificado As Boolean = False
    ''' <summary>
    ''' True when the last date change came from clicking a day cell or the today label, and False
    ''' after arrow, page or picker clicks.
    ''' </summary>
    Private _ClickDay As Boolean = False
    ''' <summary>
    ''' Rows are read by Mostrar through the columns Fecha, Key, Color, ToolTip and, if present,
    ''' FondoTexto.
    ''' </summary>
    Private _ValoresDías As DataTable
    ''' <summary>
    ''' Defaults to read-only, so painting clicks do nothing until Editable is set to True.
    ''' </summary>
    Private _SóloLectura As Boolean = True
    ''' <summary>
    ''' The brush that clicks apply. While it is Nothing, a day click only selects that day.
    ''' </summary>
    Private _CalendarDCurso As CalendarD = Nothing
#End Region
#Region "Gestión acciones"
    Public Event m6Calendar_Changed(ByVal sender As Object)
    ''' <summary>
    ''' The event carries the day, the CalendarD Id, the colour as an ARGB integer and the
    ''' background/text flag. An erase sends "" and 0 instead of the Id and colour.
    ''' </summary>
    Public Event m6Calendar_DayChanged(ByVal sender As Object, ByVal dFecha As Date, ByVal sKey As String, ByVal nColor As Integer, ByVal nFondoTexto As Integer)
    Public AccionesChanged As New Collection
    Public AccionesValidating As New Collection
#End Region
#Region "Propiedades"
#Region "Públicas"
    Public Property Log As Boolean
        Get
            Return _Log
        End Get
        Set(ByVal value As Boolean)
            _Log = value
        End Set
    End Property
#Region "Sistema SET"
    ''' <summary>
    ''' Setting Código to True also forces VarSet on. Setting it to False leaves VarSet as it was.
    ''' </summary>
    Public Property Código As Boolean
        Get
            Return _Código
        End Get
        Set(ByVal value As Boolean)
            _Código = value
            If _Código Then
                _VarSet = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' VarSet cannot be cleared while Código is True, because a False value is replaced by the
    ''' current Código.
    ''' </summary>
    Public Property VarSet As Boolean
        Get
            Return _VarSet
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _VarSet = True
            Else
                _VarSet = _Código
            End If
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Assigning the date goes through SetDate, so the grid, the texts and the Changed event follow
    ''' a programmatic change the same way they follow a click.
    ''' </summary>
    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            SetDate(value)
        End Set
    End Property
#Region "Tratamiento params"
    ''' <summary>
    ''' Returns the trimmed part at the enum position, or "" when the split produced fewer parts.
    ''' For Params "x·S", OcultarHora (1) gives "S" and LinkDBSel (2) gives "". Params must be
    ''' assigned before any read, Load included, because _AParams starts as Nothing.
    ''' </summary>
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Each member's position is the index of its part inside Params.
    ''' </summary>
    Public Enum eParámetros
        Control
        OcultarHora
        LinkDBSel
        LinkDBUpd
        FondoCirculo
    End Enum
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            ' An empty Params splits into a single empty part, so every index after Control reads
            ' "".
            _AParams = value.Split("·"c)
        End Set
    End Property
#End Region
    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property
    Public ReadOnly Property Ancho As Double
        Get
            Return Width
        End Get
    End Property
    Public Property Defecto As String
        Get
            Return _Defecto
        End Get
        Set(ByVal value As String)
            _Defecto = value
        End Set
    End Property
    Public Property DataModificado As Boolean
        Get
            Return _DataModificado
        End Get
        Set(ByVal value As Boolean)
            _DataModificado = value
        End Set
    End Property
    Public ReadOnly Property ClickDay As Boolean
        Get
            Return _ClickDay
        End Get
    End Property
    ''' <summary>
    ''' Assigning a table paints it at once through Mostrar into the month currently shown.
    ''' </summary>
    Public Property ValoresDías As DataTable
        Get
            Return _ValoresDías
        End Get
        Set(ByVal value As DataTable)
            _ValoresDías = value
            Mostrar()
        End Set
    End Property
    ''' <summary>
    ''' Flips read-only and sets a hand cursor on lblHoy and on every TextBlock and Ellipse in the
    ''' day grid when editable, or an arrow otherwise.
    ''' </summary>
    Public Property Editable As Boolean
        Get
            Return Not _SóloLectura
        End Get
        Set(ByVal value As Boolean)
            _SóloLectura = Not value
            lblHoy.Cursor = IIf(value, Cursors.Hand, Cursors.Arrow)
            For Each uie As UIElement In pan.Children
                If TypeOf uie Is TextBlock Then
                    CType(uie, TextBlock).Cursor = IIf(value, Cursors.Hand, Cursors.Arrow)
                ElseIf TypeOf uie Is Shapes.Ellipse Then
                    CType(uie, Shapes.Ellipse).Cursor = IIf(value, Cursors.Hand, Cursors.Arrow)
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' A hand cursor appears only when a brush is set and the control is editable, and for text
    ''' blocks only when they show a day number. Empty cells and all cells in read-only mode get the
    ''' arrow.
    ''' </summary>
    Public Property CalendarDCurso As CalendarD
        Get
            Return _CalendarDCurso
        End Get
        Set(ByVal value As CalendarD)
            _CalendarDCurso = value
            For Each uie As UIElement In pan.Children
                If TypeOf uie Is TextBlock Then
                    With CType(uie, TextBlock)
                        .Cursor = IIf(IsNothing(value) Or String.IsNullOrEmpty(.Text) Or _SóloLectura, Cursors.Arrow, Cursors.Hand)
                    End With
                ElseIf TypeOf uie Is Shapes.Ellipse Then
                    CType(uie, Shapes.Ellipse).Cursor = IIf(IsNothing(value) Or _SóloLectura, Cursors.Arrow, Cursors.Hand)
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the tip only while btnTT is visible. The setter ignores null or empty
    ''' text, so this property can show the button but never hide it again.
    ''' </summary>
    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                btnTT.ToolTip = Value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property
#End Region
#End Region
#Region "Inicialitza"
    ''' <summary>
    ''' On load, the weekday headers receive abbreviated names in Monday-first order, hour and
    ''' minute are hidden when OcultarHora is "S", and today is shown unless a date was already set.
    ''' </summary>
    Private Sub m6Calendar_Load(sender As Object, e As System.EventArgs) Handles Me.Loaded
        _ClickDay = False
        _Vista = eVista.Dia
        For n As Integer = 1 To 7
            LblN(n, "lblDiaSem").Text = WeekdayName(n, True, FirstDayOfWeek.Monday)
        Next
        If Me(eParámetros.OcultarHora) = "S" Then
            tbH.Visibility = Visibility.Collapsed
            tbM.Visibility = Visibility.Collapsed
        End If
        If Not _Set Then
            SetDate(Today)
        End If
    End Sub
#End Region
#Region "Botones Adelante/atrás calendario"
    ''' <summary>
    ''' Steps back one page. In Dia it moves back one month; in Año, Hora and Minuto it refills the
    ''' twelve cells with the twelve values before the first one shown. In Mes it does nothing,
    ''' because the arrows are disabled there.
    ''' </summary>
    Private Sub btnMA_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMA.Click
        _ClickDay = False
        Select Case _Vista
            Case eVista.Dia
                SetDate(DateAdd(DateInterval.Month, -1, _Fecha))
            Case eVista.Año
                ' txtAM1 holds the first year shown. For a page of 2019..2030, n is 2006 and the
                ' cells become 2007..2018.
                Dim n As Integer = CInt(txtAM1.Text) - 13
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    lbl.Text = Format(n + y, "0000")
                    lbl.Visibility = Visibility.Visible
                    ' The highlight border is shown only if the current year falls on the new
                    ' page; otherwise it stays hidden.
                    If CInt(lbl.Text) = Year(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    End If
                Next y
            Case eVista.Hora
                ' A hidden first cell means the page already starts below hour 0, so there is
                ' nothing earlier to show.
                If txtAM1.Visibility <> Visibility.Visible Then
                    Exit Select
                End If
                ' For a page of 06..17, n is -7 and the cells become -6..05. The cells below 0 are
                ' hidden by the range check below.
                Dim n As Integer = CInt(txtAM1.Text) - 13
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    lbl.Text = Format(n + y, "00")
                    lbl.Visibility = Visibility.Visible
                    If CInt(lbl.Text) = Hour(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 23 Then
                        lbl.Visibility = Visibility.Hidden
                    End If
                Next y
            Case eVista.Mes
            Case eVista.Minuto
                ' Same paging as for hours, over 0..59. Cells outside that range are hidden, and
                ' paging stops once the first cell is hidden.
                If txtAM1.Visibility = Visibility.Visible Then
                    Dim n As Integer = CInt(txtAM1.Text) - 13
                    borAM.Visibility = Visibility.Hidden
                    For y As Integer = 1 To 12
                        Dim lbl As TextBlock = LblAM(y)
                        lbl.Text = Format(n + y, "00")
                        lbl.Visibility = Visibility.Visible
                        If CInt(lbl.Text) = Minute(_Fecha) Then
                            borAM.Visibility = Visibility.Visible
                            Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                            Grid.SetRow(borAM, Grid.GetRow(lbl))
                        ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 59 Then
                            lbl.Visibility = Visibility.Hidden
                        End If
                    Next y
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Steps forward one page, the mirror image of btnMA: the cells continue from the value in the
    ''' last cell.
    ''' </summary>
    Private Sub btnMP_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMP.Click
        _ClickDay = False
        Select Case _Vista
            Case eVista.Dia
                SetDate(DateAdd(DateInterval.Month, 1, _Fecha))
            Case eVista.Año
                ' For a page of 2019..2030, txtAM12 gives 2030 and the cells become 2031..2042.
                Dim n As Integer = CInt(txtAM12.Text)
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    lbl.Text = Format(n + y, "0000")
                    lbl.Visibility = Visibility.Visible
                    If CInt(lbl.Text) = Year(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    End If
                Next y
            Case eVista.Hora
                ' For an hour page of 18..29, the hidden last cell (29) stops further paging
                ' forward.
                If txtAM12.Visibility <> Visibility.Visible Then
                    Exit Select
                End If
                Dim n As Integer = CInt(txtAM12.Text)
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    lbl.Text = Format(n + y, "00")
                    lbl.Visibility = Visibility.Visible
                    If CInt(lbl.Text) = Hour(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 23 Then
                        lbl.Visibility = Visibility.Hidden
                    End If
                Next y
            Case eVista.Mes
            Case eVista.Minuto
                If txtAM12.Visibility = Visibility.Visible Then
                    Dim n As Integer = CInt(txtAM12.Text)
                    borAM.Visibility = Visibility.Hidden
                    For y As Integer = 1 To 12
                        Dim lbl As TextBlock = LblAM(y)
                        lbl.Text = Format(n + y, "00")
                        lbl.Visibility = Visibility.Visible
                        If CInt(lbl.Text) = Minute(_Fecha) Then
                            borAM.Visibility = Visibility.Visible
                            Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                            Grid.SetRow(borAM, Grid.GetRow(lbl))
                        ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 59 Then
                            lbl.Visibility = Visibility.Hidden
                        End If
                    Next y
                End If
        End Select
    End Sub
#End Region
#Region "Click en un lbl"
    ''' <summary>
    ''' A left, right or middle click on a day cell takes one of three paths: plain selection when
    ''' LinkDBUpd is empty, selection by day number when no brush is set, or painting when editable
    ''' with a brush.
    ''' </summary>
    Private Sub lbl_mousedown(sender As Object, e As MouseButtonEventArgs) Handles lbl42.MouseDown, lbl41.MouseDown, lbl40.MouseDown, lbl39.MouseDown, lbl38.MouseDown, lbl37.MouseDown, lbl36.MouseDown, lbl35.MouseDown, lbl34.MouseDown, lbl33.MouseDown, lbl32.MouseDown, lbl31.MouseDown, lbl30.MouseDown, lbl29.MouseDown, lbl28.MouseDown, lbl27.MouseDown, lbl26.MouseDown, lbl25.MouseDown, lbl24.MouseDown, lbl23.MouseDown, lbl22.MouseDown, lbl21.MouseDown, lbl20.MouseDown, lbl19.MouseDown, lbl18.MouseDown, lbl17.MouseDown, lbl16.MouseDown, lbl15.MouseDown, lbl14.MouseDown, lbl13.MouseDown, lbl12.MouseDown, lbl11.MouseDown, lbl10.MouseDown, lbl9.MouseDown, lbl8.MouseDown, lbl7.MouseDown, lbl6.MouseDown, lbl5.MouseDown, lbl4.MouseDown, lbl3.MouseDown, lbl2.MouseDown, lbl1.MouseDown
        'Clic en un lbl de día
        If _InProcess Then
            Exit Sub
        End If
        Dim lbl As TextBlock = sender
        If String.IsNullOrEmpty(Me(eParámetros.LinkDBUpd)) Then
            ' The cell index difference moves the date, so clicking a blank cell before or after
            ' the month reaches the neighbouring month. If the selected day is in lbl10 and lbl3
            ' is clicked, n is 7 and the date moves 7 days back.
            Dim n As Integer = _DiaMes - CInt(lbl.Name.Replace("lbl", ""))
            _ClickDay = True
            SetDate(DateAdd(DateInterval.Day, -n, _Fecha))
            Exit Sub
        End If
        ' With LinkDBUpd set, an empty cell does nothing, and a cell with a number selects that
        ' day of the current month when there is no brush.
        If IsNothing(_CalendarDCurso) And Not String.IsNullOrEmpty(lbl.Text) Then
            Dim dDate As Date = DateSerial(Year(_Fecha), Month(_Fecha), CInt(lbl.Text))
            _ClickDay = True
            SetDate(dDate)
            Exit Sub
        End If
        ' Painting requires a pressed button, an editable control, a current brush and a cell that
        ' shows a day.
        If (e.ButtonState = MouseButtonState.Pressed) And Not _SóloLectura And Not IsNothing(_CalendarDCurso) And Not String.IsNullOrEmpty(lbl.Text) Then
            ' A cell and its ring share a numeric suffix, so lbl12 pairs with ell12.
            Dim ell As Shapes.Ellipse = Me.FindName("ell" & lbl.Name.Replace("lbl", ""))
            If Not String.IsNullOrEmpty(lbl.Text) Then
                Dim CalFT As CalendarD_FT
                ' The Tag keeps background (CalendarD_F) and text (CalendarD_T) entries apart, so
                ' painting one kind keeps the other.
                If IsNothing(lbl.Tag) Then
                    CalFT = New CalendarD_FT
                Else
                    CalFT = CType(lbl.Tag, CalendarD_FT)
                End If
                If e.ChangedButton = MouseButton.Left Then
                    Dim dFecha As Date = DateSerial(Year(_Fecha), Month(_Fecha), CInt(lbl.Text))
                    ' A background brush draws the ring's stroke when FondoCirculo is "S", and
                    ' otherwise fills the label background. Any other kind colours the text.
                    If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                        If Me(eParámetros.FondoCirculo) = "S" Then
                            ell.Stroke = New SolidColorBrush(_CalendarDCurso.ColorDía)
                        Else
                            lbl.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                        End If
                        CalFT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                    Else
                        lbl.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                        CalFT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                    End If
                    lbl.Tag = CalFT
                    lbl.ToolTip = CalFT.ToolTip
                    ' After painting with the left button the painted day also becomes the
                    ' selected date. Right and middle clicks leave the selection unchanged.
                    RaiseEvent m6Calendar_DayChanged(Me, dFecha, _CalendarDCurso.Id, Rutinas.ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                    SetDate(dFecha)
                ElseIf e.ChangedButton = MouseButton.Right Then
                    If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                        If Me(eParámetros.FondoCirculo) = "S" Then
                            ell.Stroke = Nothing
                        Else
                            lbl.Background = Nothing
                        End If
                        CalFT.CalendarD_F = Nothing
                    Else
                        ' Erasing a text colour always sets black, whatever colour MostrarMes had
                        ' given the day.
                        lbl.Foreground = New SolidColorBrush(Colors.Black)
                        CalFT.CalendarD_T = Nothing
                    End If
                    lbl.Tag = CalFT
                    lbl.ToolTip = CalFT.ToolTip
                    RaiseEvent m6Calendar_DayChanged(Me, DateSerial(Year(_Fecha), Month(_Fecha), CInt(lbl.Text)), "", 0, _CalendarDCurso.FondoTexto)
                ElseIf e.ChangedButton = MouseButton.Middle Then
                    ' The middle button paints every numbered day cell in the same grid row as the
                    ' clicked one and raises DayChanged for each. Headers and week numbers are
                    ' skipped by their "Sem" names; there is no erase for a row.
                    For Each uie As UIElement In pan.Children
                        If TypeOf uie Is TextBlock Then
                            Dim tbSem As TextBlock = CType(uie, TextBlock)
                            If Grid.GetRow(tbSem) = Grid.GetRow(lbl) And Not tbSem.Name.Contains("Sem") Then
                                Dim ell_2 As Shapes.Ellipse = Me.FindName("ell" & tbSem.Name.Replace("lbl", ""))
                                If Not String.IsNullOrEmpty(tbSem.Text) Then
                                    Dim CalFT_2 As CalendarD_FT
                                    If IsNothing(tbSem.Tag) Then
                                        CalFT_2 = New CalendarD_FT
                                    Else
                                        CalFT_2 = CType(tbSem.Tag, CalendarD_FT)
                                    End If
                                    If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                        If Me(eParámetros.FondoCirculo) = "S" Then
                                            ell_2.Stroke = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                        Else
                                            tbSem.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                        End If
                                        CalFT_2.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                    Else
                                        tbSem.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                        CalFT_2.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                    End If
                                    tbSem.Tag = CalFT_2
                                    tbSem.ToolTip = CalFT_2.ToolTip
                                    RaiseEvent m6Calendar_DayChanged(Me, DateSerial(Year(_Fecha), Month(_Fecha), CInt(tbSem.Text)), _CalendarDCurso.Id, Rutinas.ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The header's Tag must hold the Monday-based weekday number that PintaDiaSemana compares.
    ''' Read-only mode is checked here and not inside PintaDiaSemana.
    ''' </summary>
    Private Sub lblDiaSem_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblDiaSem1.MouseDown, lblDiaSem2.MouseDown, lblDiaSem3.MouseDown, lblDiaSem4.MouseDown, lblDiaSem5.MouseDown, lblDiaSem6.MouseDown, lblDiaSem7.MouseDown
        If _SóloLectura Then
            Exit Sub
        End If
        Dim lblDiaSem As TextBlock = sender
        PintaDiaSemana(e.ChangedButton, CInt(lblDiaSem.Tag))
    End Sub
    ''' <summary>
    ''' Clicking the title moves between pages: Dia to Mes, Mes to Año, Año or Minuto back to Dia,
    ''' and Hora to Minuto. Arrows are disabled only on the month page.
    ''' </summary>
    Private Sub lblHoy_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHoy.MouseLeftButtonDown
        _ClickDay = False
        Select Case _Vista
            Case eVista.Dia
                borAM.Visibility = Visibility.Visible
                For x As Integer = 1 To 12
                    Dim txt As TextBlock = LblAM(x)
                    ' Month names come from Format "MMM", so they follow the current culture.
                    txt.Text = Format(New Date(Year(_Fecha), x, 1), "MMM")
                    txt.Visibility = Visibility.Visible
                    If x = Month(_Fecha) Then
                        Grid.SetColumn(borAM, Grid.GetColumn(txt))
                        Grid.SetRow(borAM, Grid.GetRow(txt))
                    End If
                Next
                _Vista = eVista.Mes
                pan.Visibility = Visibility.Hidden
                panAM.Visibility = Visibility.Visible
                btnMA.IsEnabled = False
                btnMP.IsEnabled = False
            Case eVista.Mes
                Dim n As Integer = Year(_Fecha)
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    ' Years are centred on the current one: for 2024 the cells run from 2019 to
                    ' 2030, with 2024 in the sixth cell.
                    lbl.Text = Format(n - 6 + y, "0000")
                    lbl.Visibility = Visibility.Visible
                    If CInt(lbl.Text) = Year(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    End If
                Next y
                _Vista = eVista.Año
                pan.Visibility = Visibility.Hidden
                panAM.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
            Case eVista.Año, eVista.Minuto
                _Vista = eVista.Dia
                panAM.Visibility = Visibility.Hidden
                pan.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
                ' The title is reset to month and year, because the hour page had replaced it with
                ' "HH:mm".
                lblHoy.Text = Format(_Fecha, "MMM yyyy")
            Case eVista.Hora
                ' Fills the same minute page as tbM, centred on the current minute.
                Dim n As Integer = Minute(_Fecha)
                borAM.Visibility = Visibility.Hidden
                For y As Integer = 1 To 12
                    Dim lbl As TextBlock = LblAM(y)
                    lbl.Text = Format(n - 6 + y, "00")
                    lbl.Visibility = Visibility.Visible
                    If CInt(lbl.Text) = Minute(_Fecha) Then
                        borAM.Visibility = Visibility.Visible
                        Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                        Grid.SetRow(borAM, Grid.GetRow(lbl))
                    ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 59 Then
                        lbl.Visibility = Visibility.Hidden
                    End If
                Next y
                _Vista = eVista.Minuto
                pan.Visibility = Visibility.Hidden
                panAM.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
        End Select
    End Sub
    ''' <summary>
    ''' Jumps to the current moment, time of day included, and counts as a day click.
    ''' </summary>
    Private Sub lblHoyHoy_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHoyHoy.MouseLeftButtonDown
        _ClickDay = True
        SetDate(Now)
    End Sub
    Private Sub lblSem_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblSem6.MouseDown, lblSem5.MouseDown, lblSem4.MouseDown, lblSem3.MouseDown, lblSem2.MouseDown, lblSem1.MouseDown
        If _SóloLectura Then
            Exit Sub
        End If
        Dim lblSem As TextBlock = sender
        ' The week number is read from the label's own text and matched by PintaSemana against
        ' each day's week of year.
        PintaSemana(e.ChangedButton, CInt(lblSem.Text))
    End Sub
#End Region
#Region "Tratamiento hora y minuto"
    ''' <summary>
    ''' Opens the hour page centred on the current hour, with cells h-5..h+6. For 02h the cells are
    ''' -3..08, and the three negative ones are hidden. The title then shows "HH:mm", so a title
    ''' click from here goes on to the minute page.
    ''' </summary>
    Private Sub tbH_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbH.MouseLeftButtonDown
        Dim n As Integer = Hour(_Fecha)
        _ClickDay = False
        borAM.Visibility = Visibility.Hidden
        For y As Integer = 1 To 12
            Dim lbl As TextBlock = LblAM(y)
            lbl.Text = Format(n - 6 + y, "00")
            lbl.Visibility = Visibility.Visible
            If CInt(lbl.Text) = Hour(_Fecha) Then
                borAM.Visibility = Visibility.Visible
                Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                Grid.SetRow(borAM, Grid.GetRow(lbl))
            ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 23 Then
                lbl.Visibility = Visibility.Hidden
            End If
        Next y
        _Vista = eVista.Hora
        pan.Visibility = Visibility.Hidden
        panAM.Visibility = Visibility.Visible
        btnMA.IsEnabled = True
        btnMP.IsEnabled = True
        lblHoy.Text = Format(_Fecha, "HH:mm")
    End Sub
    ''' <summary>
    ''' Opens the minute page centred on the current minute, with cells m-5..m+6. Cells outside
    ''' 0..59 are hidden. The title text is left as it was.
    ''' </summary>
    Private Sub tbM_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbM.MouseLeftButtonDown
        Dim n As Integer = Minute(_Fecha)
        _ClickDay = False
        borAM.Visibility = Visibility.Hidden
        For y As Integer = 1 To 12
            Dim lbl As TextBlock = LblAM(y)
            lbl.Text = Format(n - 6 + y, "00")
            lbl.Visibility = Visibility.Visible
            If CInt(lbl.Text) = Minute(_Fecha) Then
                borAM.Visibility = Visibility.Visible
                Grid.SetColumn(borAM, Grid.GetColumn(lbl))
                Grid.SetRow(borAM, Grid.GetRow(lbl))
            ElseIf CInt(lbl.Text) < 0 Or CInt(lbl.Text) > 59 Then
                lbl.Visibility = Visibility.Hidden
            End If
        Next y
        _Vista = eVista.Minuto
        pan.Visibility = Visibility.Hidden
        panAM.Visibility = Visibility.Visible
        btnMA.IsEnabled = True
        btnMP.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Picking a cell builds the new date for the active page and returns to the day grid. Seconds
    ''' are always dropped, because neither the built strings nor the New Date calls carry them.
    ''' </summary>
    Private Sub txtAM_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txtAM1.MouseLeftButtonDown, txtAM2.MouseLeftButtonDown, txtAM3.MouseLeftButtonDown, txtAM4.MouseLeftButtonDown, txtAM5.MouseLeftButtonDown, txtAM6.MouseLeftButtonDown, txtAM7.MouseLeftButtonDown, txtAM8.MouseLeftButtonDown, txtAM9.MouseLeftButtonDown, txtAM10.MouseLeftButtonDown, txtAM11.MouseLeftButtonDown, txtAM12.MouseLeftButtonDown
        Dim txt As TextBlock = sender
        _ClickDay = False
        Select Case _Vista
            Case eVista.Mes
                ' The Tag holds the month number. The text is built as day/month/year hour:minute
                ' and parsed with IsDate and CDate, so it depends on a culture that reads day
                ' first. A day missing from the chosen month falls back to the 1st: for 31
                ' January, picking April gives 1 April.
                If IsDate(Format(Day(_Fecha), "00") & "/" & txt.Tag & "/" & Format(Year(_Fecha), "0000") & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")) Then
                    SetDate(CDate(Format(Day(_Fecha), "00") & "/" & txt.Tag & "/" & Format(Year(_Fecha), "0000") & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")))
                Else
                    SetDate(CDate(Format(1, "00") & "/" & txt.Tag & "/" & Format(Year(_Fecha), "0000") & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")))
                End If
                _Vista = eVista.Dia
                panAM.Visibility = Visibility.Hidden
                pan.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
            Case eVista.Año
                ' txt.Text is the four-digit year from the year page. A day that does not exist in
                ' that year falls back to the 1st, as on the month page.
                If IsDate(Format(Day(_Fecha), "00") & "/" & Format(Month(_Fecha), "00") & "/" & txt.Text & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")) Then
                    SetDate(CDate(Format(Day(_Fecha), "00") & "/" & Format(Month(_Fecha), "00") & "/" & txt.Text & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")))
                Else
                    SetDate(CDate(Format(1, "00") & "/" & Format(Month(_Fecha), "00") & "/" & txt.Text & " " & Format(Hour(_Fecha), "00") & ":" & Format(Minute(_Fecha), "00")))
                End If
                _Vista = eVista.Dia
                panAM.Visibility = Visibility.Hidden
                pan.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
            Case eVista.Hora
                ' Changes only the hour, keeping the day and minute. The cell text must parse as
                ' an integer in 0..23, which holds for the visible cells.
                SetDate(New Date(Year(_Fecha), Month(_Fecha), Day(_Fecha), CInt(txt.Text), Minute(_Fecha), 0))
                _Vista = eVista.Dia
                panAM.Visibility = Visibility.Hidden
                pan.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
            Case eVista.Minuto
                SetDate(New Date(Year(_Fecha), Month(_Fecha), Day(_Fecha), Hour(_Fecha), CInt(txt.Text), 0))
                _Vista = eVista.Dia
                panAM.Visibility = Visibility.Hidden
                pan.Visibility = Visibility.Visible
                btnMA.IsEnabled = True
                btnMP.IsEnabled = True
        End Select
    End Sub
#End Region
#Region "Funciones"
    ''' <summary>
    ''' Año and Mes return the year and month of _Fecha as text.
    ''' </summary>
    Private Function Año() As String
        ' Relies on implicit conversion of the integer to String; callers convert back with CInt.
        Return Year(_Fecha)
    End Function
    ''' <summary>
    ''' Colours each day of the month of _Fecha from one character per day, where sColores(d-1) is
    ''' for day d. "N", "R", "A" and "V" give black, red, blue and green; any other character, or a
    ''' string too short, gives light gray through the catch.
    ''' </summary>
    Public Sub ColorearMes(ByVal sColores As String)
        'sColores paso N-Negro, R-Rojo, A-Azul, V-Verde, P-Gris
        Dim nAño As Integer = DatePart(DateInterval.Year, _Fecha, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim nMes = DatePart(DateInterval.Month, _Fecha, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim Fecha As Date = New Date(nAño, nMes, 1)
        ' Recomputes the grid offset from _Fecha, so it matches the grid only while that month is
        ' the one displayed.
        _DiaSem1 = DatePart(DateInterval.Weekday, Fecha, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        For n As Integer = 1 To 42
            ' The same cell-to-date mapping as MostrarMes, so each in-month cell n maps to the
            ' label that shows that day.
            Dim f As Date = DateAdd(DateInterval.Day, n - _DiaSem1, Fecha)
            If Month(f) = nMes Then
                Dim lbl As TextBlock = LblN(n, "lbl")
                Try
                    ' With "NRA" and day 5, the index 4 is past the end; the exception is caught
                    ' below and the day turns light gray.
                    Select Case sColores.ToCharArray()(CInt(lbl.Text) - 1)
                        Case "N"
                            lbl.Foreground = New SolidColorBrush(Colors.Black)
                        Case "R"
                            lbl.Foreground = New SolidColorBrush(Colors.Red)
                        Case "A"
                            lbl.Foreground = New SolidColorBrush(Colors.Blue)
                        Case "V"
                            lbl.Foreground = New SolidColorBrush(Colors.Green)
                        Case Else
                            lbl.Foreground = New SolidColorBrush(Colors.LightGray)
                    End Select
                Catch ex As Exception
                    lbl.Foreground = New SolidColorBrush(Colors.LightGray)
                End Try
            ElseIf nAño = Year(f) And Month(f) > nMes Then
                Exit For
            ElseIf nAño < Year(f) Then
                Exit For
            End If
        Next n
    End Sub
    Private Function GetDía(ByVal nDía As Integer) As TextBlock
        ' For a month starting Wednesday (_DiaSem1 3), day 15 gives label 17. The value is stored
        ' in _DiaMes for later day clicks.
        _DiaMes = nDía + _DiaSem1 - 1
        Return LblN(_DiaMes, "lbl")
    End Function
    Private Function LblAM(ByVal n As Integer) As TextBlock
        ' FindName returns Nothing for a missing name, and SetDate checks for that before moving
        ' the border.
        Return CType(Me.FindName("txtAM" & n.ToString), TextBlock)
    End Function
    Private Function LblN(ByVal n As Integer, ByVal sName As String) As TextBlock
        Return CType(Me.FindName(sName & n.ToString), TextBlock)
    End Function
    ''' <summary>
    ''' Resets all 42 cells to black text with no background, Tag, tooltip or ring stroke. With
    ''' lText it also empties the day numbers and sets the arrow cursor, which is what SetDate needs
    ''' before MostrarMes refills the numbers.
    ''' </summary>
    Public Sub Limpia(ByVal lText As Boolean)
        For n As Integer = 1 To 42
            Dim lbl As TextBlock = LblN(n, "lbl")
            Dim ell As Shapes.Ellipse = CType(Me.FindName("ell" & lbl.Name.Replace("lbl", "")), Shapes.Ellipse)
            If lText Then
                lbl.Text = ""
                lbl.Cursor = Cursors.Arrow
            End If
            lbl.Foreground = New SolidColorBrush(Colors.Black)
            lbl.Background = Nothing
            lbl.Tag = Nothing
            lbl.ToolTip = Nothing
            ell.Stroke = Nothing
        Next n
    End Sub
    Private Function Mes() As String
        Return Month(_Fecha)
    End Function
    ''' <summary>
    ''' Paints each row's colour onto the day number of its Fecha, using the grid layout of the
    ''' month being shown. Only the month of Fecha is compared, and only to decide when to clear.
    ''' </summary>
    Public Sub Mostrar()
        Dim n As Integer = 0
        ' The table must have been set, since the loop reads its rows directly.
        For Each dr As DataRow In _ValoresDías.Rows
            Dim d As Date = CDate(dr("Fecha"))
            Dim m As Integer = Month(d)
            ' n starts at 0, so the first row always clears the old colours. Rows for 3 March and
            ' 10 March give one clear and two paints. Clearing keeps the numbers but also turns
            ' weekend red back to black.
            If m <> n Then
                n = m
                Limpia(False)
            End If
            ' Without a FondoTexto column, PintaDía receives its default of 0 for the
            ' background/text choice.
            If _ValoresDías.Columns.Contains("FondoTexto") Then
                PintaDía(Day(d), dr("Key"), CInt(dr("Color")), dr("ToolTip"), dr("FondoTexto"))
            Else
                PintaDía(Day(d), dr("Key"), CInt(dr("Color")), dr("ToolTip"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills the grid for the month of dDate: cell x holds the date first + (x - _DiaSem1) days,
    ''' which puts a Monday in cells 1, 8, 15 and so on. For a month starting Wednesday, cell 1 is
    ''' two days before the 1st.
    ''' </summary>
    Private Sub MostrarMes(ByVal dDate As Date)
        Dim nMes As Integer = DatePart(DateInterval.Month, dDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim Fecha As Date = New Date(Year(dDate), nMes, 1)
        Dim n As Integer = 1
        _DiaSem1 = DatePart(DateInterval.Weekday, Fecha, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        For x As Integer = 1 To 42
            Dim lbl As TextBlock = LblN(x, "lbl")
            Dim f As Date = DateAdd(DateInterval.Day, x - _DiaSem1, Fecha)
            If DatePart(DateInterval.Weekday, f, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) = 1 Then
                ' Each Monday cell writes the week of year (Monday start, first full week) into
                ' the next week label, so the six rows receive six week numbers.
                LblN(n, "lblSem").Text = DatePart(DateInterval.WeekOfYear, f, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFullWeek).ToString
                n += 1
            End If
            ' Cells outside the month get an empty text; that empty text is what the click and
            ' paint routines test to skip them.
            lbl.Text = IIf(f.Month = dDate.Month, DatePart(DateInterval.Day, f, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), "")
            ' Weekday 6 and 7 are Saturday and Sunday. They are red only when LinkDBSel is empty;
            ' otherwise they are black like other days. Out-of-month cells are light gray.
            If DatePart(DateInterval.Weekday, f, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) >= 6 Then
                If String.IsNullOrEmpty(Me(eParámetros.LinkDBSel)) Then
                    lbl.Foreground = New SolidColorBrush(IIf(Month(f) = nMes, Colors.Red, Colors.LightGray))
                Else
                    lbl.Foreground = New SolidColorBrush(IIf(Month(f) = nMes, Colors.Black, Colors.LightGray))
                End If
            Else
                lbl.Foreground = New SolidColorBrush(IIf(Month(f) = nMes, Colors.Black, Colors.LightGray))
            End If
        Next x
    End Sub
    ''' <summary>
    ''' Paints one day of the shown month from stored data. The colour comes from an ARGB integer
    ''' through Rutinas.ColorFromARGB, and the Tag entry is merged as in a click, but no event is
    ''' raised and the selection does not move.
    ''' </summary>
    Private Sub PintaDía(ByVal nDía As Integer, ByVal sKey As String, ByVal nColor As Integer, ByVal sToolTip As String, Optional ByVal nFondoTexto As Integer = 0)
        ' Depends on _DiaSem1 of the month on screen. A day number past the month would reach a
        ' cell beyond its last day.
        Dim lbl As TextBlock = LblN(nDía + _DiaSem1 - 1, "lbl")
        Dim ell As Shapes.Ellipse = Me.FindName("ell" & lbl.Name.Replace("lbl", ""))
        Dim clr As Color = Rutinas.ColorFromARGB(nColor)
        Dim CalFT As CalendarD_FT
        If IsNothing(lbl.Tag) Then
            CalFT = New CalendarD_FT
        Else
            CalFT = CType(lbl.Tag, CalendarD_FT)
        End If
        ' nFondoTexto chooses the background or the text colour, the same choice that clicks make
        ' from the brush's FondoTexto.
        If nFondoTexto = CalendarD.eFondoTexto.Fondo Then
            If Me(eParámetros.FondoCirculo) = "S" Then
                ell.Stroke = New SolidColorBrush(clr)
            Else
                lbl.Background = New SolidColorBrush(clr)
            End If
            CalFT.CalendarD_F = New CalendarD(clr, sKey, sToolTip, CalendarD.eFondoTexto.Fondo)
        Else
            lbl.Foreground = New SolidColorBrush(clr)
            CalFT.CalendarD_T = New CalendarD(clr, sKey, sToolTip, CalendarD.eFondoTexto.Fondo)
        End If
        lbl.Tag = CalFT
        lbl.ToolTip = CalFT.ToolTip
    End Sub
    ''' <summary>
    ''' Applies the current brush to every numbered day of the shown month that falls on weekday
    ''' nDiaSem. Left paints, right erases and any other button does nothing; DayChanged is raised
    ''' for each day touched. It does nothing without a brush, and being public it does not check
    ''' read-only mode itself.
    ''' </summary>
    Public Sub PintaDiaSemana(ByVal oButton As MouseButton, ByVal nDiaSem As Integer)
        'Clic en un lbl de día de la semana
        If Not IsNothing(_CalendarDCurso) Then
            For Each uie As UIElement In pan.Children
                If TypeOf uie Is TextBlock Then
                    Dim tbSem As TextBlock = CType(uie, TextBlock)
                    If Not String.IsNullOrEmpty(tbSem.Text) And Not tbSem.Name.Contains("Sem") Then
                        Dim ell As Shapes.Ellipse = Me.FindName("ell" & tbSem.Name.Replace("lbl", ""))
                        ' The date is rebuilt from _Fecha's year and month and the cell's number,
                        ' so it needs the grid to show the month of _Fecha.
                        Dim dDate As Date = New Date(CInt(Año()), CInt(Mes()), CInt(tbSem.Text))
                        ' Weekday is Monday-based here, matching the Tag values expected on the
                        ' weekday headers.
                        If DatePart(DateInterval.Weekday, dDate, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) = nDiaSem Then
                            Dim CalFT As CalendarD_FT
                            If IsNothing(tbSem.Tag) Then
                                CalFT = New CalendarD_FT
                            Else
                                CalFT = CType(tbSem.Tag, CalendarD_FT)
                            End If
                            If oButton = MouseButton.Left Then
                                If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                    If Me(eParámetros.FondoCirculo) = "S" Then
                                        ell.Stroke = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    Else
                                        tbSem.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    End If
                                    CalFT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                Else
                                    tbSem.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    CalFT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                End If
                                tbSem.Tag = CalFT
                                tbSem.ToolTip = CalFT.ToolTip
                                RaiseEvent m6Calendar_DayChanged(Me, dDate, _CalendarDCurso.Id, Rutinas.ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                            ElseIf oButton = MouseButton.Right Then
                                If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                    If Me(eParámetros.FondoCirculo) = "S" Then
                                        ell.Stroke = Nothing
                                    Else
                                        tbSem.Background = Nothing
                                    End If
                                    CalFT.CalendarD_F = Nothing
                                Else
                                    tbSem.Foreground = New SolidColorBrush(Colors.Black)
                                    CalFT.CalendarD_T = Nothing
                                End If
                                tbSem.Tag = CalFT
                                tbSem.ToolTip = CalFT.ToolTip
                                RaiseEvent m6Calendar_DayChanged(Me, dDate, "", 0, _CalendarDCurso.FondoTexto)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Like PintaDiaSemana, but it selects the days whose week of year equals nSem. It uses the
    ''' same Monday, first-full-week rule that MostrarMes used to write the week labels.
    ''' </summary>
    Public Sub PintaSemana(ByVal oButton As MouseButton, ByVal nSem As Integer)
        'Clic en un lbl de semana
        If Not IsNothing(_CalendarDCurso) Then
            For Each uie As UIElement In pan.Children
                If TypeOf uie Is TextBlock Then
                    Dim lblDía As TextBlock = CType(uie, TextBlock)
                    If Not String.IsNullOrEmpty(lblDía.Text) And Not lblDía.Name.Contains("Sem") Then
                        Dim ell As Shapes.Ellipse = Me.FindName("ell" & lblDía.Name.Replace("lbl", ""))
                        Dim dDate As Date = New Date(CInt(Año()), CInt(Mes()), CInt(lblDía.Text))
                        ' Only days with text are tested, so cells of the neighbouring month in
                        ' the same row are never painted.
                        If DatePart(DateInterval.WeekOfYear, dDate, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFullWeek) = nSem Then
                            Dim CalFT As CalendarD_FT
                            If IsNothing(lblDía.Tag) Then
                                CalFT = New CalendarD_FT
                            Else
                                CalFT = CType(lblDía.Tag, CalendarD_FT)
                            End If
                            If oButton = MouseButton.Left Then
                                If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                    If Me(eParámetros.FondoCirculo) = "S" Then
                                        ell.Stroke = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    Else
                                        lblDía.Background = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    End If
                                    CalFT.CalendarD_F = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                Else
                                    lblDía.Foreground = New SolidColorBrush(_CalendarDCurso.ColorDía)
                                    CalFT.CalendarD_T = New CalendarD(_CalendarDCurso.ColorDía, _CalendarDCurso.Id, _CalendarDCurso.ToolTip, CalendarD.eFondoTexto.Fondo)
                                End If
                                lblDía.Tag = CalFT
                                lblDía.ToolTip = CalFT.ToolTip
                                RaiseEvent m6Calendar_DayChanged(Me, dDate, _CalendarDCurso.Id, Rutinas.ToARGB(_CalendarDCurso.ColorDía), _CalendarDCurso.FondoTexto)
                            ElseIf oButton = MouseButton.Right Then
                                If _CalendarDCurso.FondoTexto = CalendarD.eFondoTexto.Fondo Then
                                    If Me(eParámetros.FondoCirculo) = "S" Then
                                        ell.Stroke = Nothing
                                    Else
                                        lblDía.Background = Nothing
                                    End If
                                    CalFT.CalendarD_F = Nothing
                                Else
                                    lblDía.Foreground = New SolidColorBrush(Colors.Black)
                                    CalFT.CalendarD_T = Nothing
                                End If
                                lblDía.Tag = CalFT
                                lblDía.ToolTip = CalFT.ToolTip
                                RaiseEvent m6Calendar_DayChanged(Me, dDate, "", 0, _CalendarDCurso.FondoTexto)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The single path for changing the date: it redraws when needed, updates the title, today,
    ''' hour and minute texts, moves the selection border and raises Changed. Colours painted in the
    ''' same month survive, because no clear happens then.
    ''' </summary>
    Private Sub SetDate(ByVal dDate As Date)
        Dim nDía As Integer = DatePart(DateInterval.Day, dDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim nDiaSem As Integer = DatePart(DateInterval.Weekday, dDate, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        ' Blocks day clicks while the grid is being rebuilt.
        _InProcess = True
        _Set = True
        ' Any month difference redraws, including a jump of whole years. 31 January to 1 February
        ' gives 1, and 1 January 2024 to 1 January 2025 gives 12.
        If DateDiff(DateInterval.Month, dDate, _Fecha, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) <> 0 Then
            Limpia(True)
            MostrarMes(dDate)
        End If
        lblHoy.Text = Format(dDate, "MMM yyyy")
        ' "d" is the culture's short date pattern.
        lblHoyHoy.Text = Format(Now, "d")
        tbH.Text = Format(DatePart(DateInterval.Hour, dDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), "00") & " h"
        tbM.Text = Format(DatePart(DateInterval.Minute, dDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), "00") & " '"
        ' GetDía also records the selected cell in _DiaMes, which a later day click measures from.
        Dim lbl As TextBlock = GetDía(nDía)
        If Not IsNothing(lbl) Then
            Grid.SetColumn(bor, Grid.GetColumn(lbl))
            Grid.SetRow(bor, Grid.GetRow(lbl))
        End If
        ' _Fecha is updated only after the redraw, but MostrarMes works from dDate, so the grid
        ' already shows the new month.
        _Fecha = dDate
        ' Handlers run while _InProcess is still True and already see the new Fecha.
        RaiseEvent m6Calendar_Changed(Me)
        _InProcess = False
    End Sub
#End Region


End Class
