' Draws an interactive Gantt chart in WPF: rows of elements with colored time spans sit on the pan
' canvas against a date ruler, and the row labels sit on panE. Data comes in through Table. Cargar
' rebuilds Elementos from it, then Dibujar, PanERefresh and PanRefresh redraw everything from
' scratch. Scale and zoom settings only change _DX, the pixels-per-minute factor that GetPosX and
' GetDate share. The mouse and drag handlers share hover and drag state (_ECurs, _TCurs, _Curso,
' _MouseButtons, _Inicial): MouseMove sets it and MouseDown and MouseUp consume it. Edits are
' reported through m6Gantt_Actualizar as INSERT, UPDATE or DELETE, and double clicks through
' m6Gantt_Click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class m6Gantt
    ''' <summary>
    ''' Pending mouse operation on the span under the pointer. pan_MouseMove chooses it from where
    ''' the pointer sits, and MouseMove and MouseUp apply it.
    ''' </summary>
    Private Enum eOperación
        Operación_Nula
        Operación_Mover
        Operación_Mover_Inicio
        Operación_Mover_Fin
        Operación_Cambiar
    End Enum
    ''' <summary>
    ''' Field positions in Params after splitting on "·": Control is index 0 and CambiarFechas is
    ''' index 5. The code here reads only MostrarFechas and CambiarFechas, where "S" switches the
    ''' feature on.
    ''' </summary>
    Public Enum eParámetros
        Control
        LinkDBSel
        LinkDBUpd
        MostrarFechas
        ResumenActivado
        CambiarFechas
    End Enum
    ''' <summary>
    ''' Reports an edit. sAcción is INSERT, UPDATE or DELETE, sElementoID is the row key, sID is the
    ''' span key, and cColor is the color as an integer from ToARGB. When a span is also added or
    ''' removed locally, the event is raised first.
    ''' </summary>
    Public Event m6Gantt_Actualizar(ByVal sender As Object, ByVal sAcción As String, ByVal sElementoID As String, ByVal sID As String, ByVal dInicio As Date, ByVal dFin As Date, ByVal sTexto As String, ByVal cColor As Integer)
    Public Event m6Gantt_Click(ByVal sender As Object, ByVal sElementoID As String, ByVal sID As String)
    ''' <summary>
    ''' Keyed collection of m6Acción items. LinkForm adds or removes the item keyed M6LNK.
    ''' </summary>
    Public AccionesClick As New Collection

    Private _M6Enabled As Boolean = True
    ''' <summary>
    ''' Setting this also switches dropping on pan. It asks btnEncuadrar to click itself when the
    ''' fit state is not the wanted one: a disabled chart wants fitting on, an enabled chart wants
    ''' it off. While False, MouseDown and MouseUp do nothing, but MouseMove still shows span
    ''' tooltips.
    ''' </summary>
    Public Property M6Enabled As Boolean
        Set(value As Boolean)
            _M6Enabled = value
            pan.AllowDrop = value
            If value = True Then
                If Encuadrar = True Then
                    btnEncuadrar.PerformClick(True)
                End If
            Else
                If Encuadrar = False Then
                    btnEncuadrar.PerformClick(True)
                End If
            End If
        End Set
        Get
            Return _M6Enabled
        End Get
    End Property
    ''' <summary>
    ''' Template for new spans. Time_Key is the key sent with INSERT; an empty key stops MouseDown
    ''' from starting a drawn span, and "0" makes a drawn or moved span take the target row's color.
    ''' Time_Minutes is the length of a span created by drag and drop.
    ''' </summary>
    Public Property Time_Key As String = ""
    Public Property Time_Color As Color = Colors.Black
    Public Property Time_Text As String = ""
    Public Property Time_Minutes As Integer = 0
    ''' <summary>
    ''' Rows in display order. PanRefresh stores each row's hit strip in Area, which the mouse
    ''' handlers test.
    ''' </summary>
    Public ReadOnly Property Elementos As New List(Of m6GanttElement)
    ''' <summary>
    ''' Maps the chosen unit to _EscalaV (tick unit), _EscalaVS (header unit) and _Zoom (minutes per
    ''' ruler sample). At factor 1, pixels per minute are 1/_Zoom. So Hour gives 12 px per hour, Day
    ''' gives 24 px per day, and Month gives about 30 px per 30-day month. Minute keeps hourly ticks
    ''' but samples every minute, at 1 px per minute.
    ''' </summary>
    Public Property Escala As DateInterval
        Set(value As DateInterval)
            Dim Dif As Long
            ' Assigning the combo can raise SelectionChanged, which re-enters this setter with the
            ' same value. That inner pass makes no further selection change.
            cmb.SelectedItem = value
            Select Case value
                Case DateInterval.Day
                    _EscalaV = DateInterval.Day
                    _EscalaVS = DateInterval.Month
                    _Zoom = 60
                Case DateInterval.Hour
                    _EscalaV = DateInterval.Hour
                    _EscalaVS = DateInterval.Day
                    _Zoom = 5
                Case DateInterval.Minute
                    _EscalaV = DateInterval.Hour
                    _EscalaVS = DateInterval.Day
                    _Zoom = 1
                Case DateInterval.Month
                    _EscalaV = DateInterval.Month
                    _EscalaVS = DateInterval.Year
                    _Zoom = 24 * 60
                Case DateInterval.Weekday
                    _EscalaV = DateInterval.Weekday
                    _EscalaVS = DateInterval.Month
                    _Zoom = 60
            End Select
            ' The fitted span runs from one tick unit before FechaInicio to one tick unit after
            ' FechaFin. Fitting is enabled only if the resulting factor would not round below 0.1.
            Dif = DateDiff(DateInterval.Minute, DateAdd(_EscalaV, -1, FechaInicio), DateAdd(_EscalaV, +1, FechaFin))
            btnEncuadrar.IsEnabled = Math.Round(_Zoom * ((svH.ActualWidth - 24) / Dif), 1) >= 0.1
            ' Any scale change turns fitting off and resets the factor to 1, which redraws the
            ' chart.
            Me.Encuadrar = False
            Me.Zoom = 1
        End Set
        Get
            Return cmb.SelectedItem
        End Get
    End Property
    ''' <summary>
    ''' Resumen and Encuadrar only store the flag and switch the button icon; the callers redraw.
    ''' </summary>
    Public Property Resumen As Boolean
        Get
            Return _Resumen
        End Get
        Set(value As Boolean)
            _Resumen = value
            If _Resumen Then
                btnResumen.Tipo = "VerOn"
            Else
                btnResumen.Tipo = "VerOff"
            End If
        End Set
    End Property
    Public Property Encuadrar As Boolean
        Get
            Return _Encuadrar
        End Get
        Set(value As Boolean)
            _Encuadrar = value
            If _Encuadrar Then
                btnEncuadrar.Tipo = "EncuadrarOn"
            Else
                btnEncuadrar.Tipo = "EncuadrarOff"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Multiplier on pixels per minute (_DX = _ZoomF / _Zoom). Every assignment redraws the chart.
    ''' </summary>
    Public Property Zoom As Single
        Get
            Return _ZoomF
        End Get
        Set(value As Single)
            _ZoomF = value
            Call PanRefresh()
        End Set
    End Property
    ''' <summary>
    ''' Dates round-trip through the Texto text of the dp1 and dp2 pickers, so whatever is there
    ''' must convert back to a Date.
    ''' </summary>
    Public Property FechaInicio As Date
        Get
            Return Me.dp1.Texto
        End Get
        Set(value As Date)
            Me.dp1.Texto = value.ToString
        End Set
    End Property
    Public Property FechaFin As Date
        Get
            Return Me.dp2.Texto
        End Get
        Set(value As Date)
            Me.dp2.Texto = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' PanRefresh uses only its brush, for the minor ruler lines.
    ''' </summary>
    Private ReadOnly _Gray As New Pen(New SolidColorBrush(Colors.Gainsboro), 1)
    ''' <summary>
    ''' Dibujar sets this only when FechaInicio is not after FechaFin. While False, PanRefresh draws
    ''' nothing and PanERefresh draws no labels.
    ''' </summary>
    Private _Dibujar As Boolean = False
    Private _EscalaV As DateInterval = DateInterval.Hour
    Private _EscalaVS As DateInterval = DateInterval.Day
    Private ReadOnly _PrimerEscala As Integer = -1
    ''' <summary>
    ''' Stays at -1, which makes the second clause of the header test in PanRefresh always false.
    ''' </summary>
    Private ReadOnly _Primer_EscalaV As Integer = -1
    ''' <summary>
    ''' Press point of a drag. _Null, the default Point (0,0), means no drag has started, so a press
    ''' exactly at (0,0) counts as none.
    ''' </summary>
    Private _Inicial As Point
    Private _Null As Point
    ''' <summary>
    ''' Hover targets: _ECurs is the row whose empty part is under the pointer, and _TCurs is the
    ''' span under it. After a hit test at most one of them is set.
    ''' </summary>
    Private _ECurs As m6GanttElement = Nothing
    Private _TCurs As m6GanttTime = Nothing
    ''' <summary>
    ''' Pixels per minute. It is recomputed at the start of each PanRefresh and shared by GetPosX
    ''' and GetDate.
    ''' </summary>
    Private _DX As Double
    Private _Curso As eOperación = eOperación.Operación_Nula
    Private _Zoom As Integer = 1
    ''' <summary>
    ''' XButton1 means no button is held. While it is set, MouseMove reruns the hit test and picks
    ''' the operation; otherwise it applies the drag.
    ''' </summary>
    Private _MouseButtons As MouseButton = MouseButton.XButton1
    Private _AParams() As String
    Private _Params As String = ""
    ''' <summary>
    ''' Returns the trimmed field at that index, or an empty string when Params has fewer fields.
    ''' </summary>
    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            End If
            Return ""
        End Get
    End Property
    Public Property Params As String
        Set(value As String)
            _Params = value
            _AParams = value.Split("·")
            ' The constructor's value ("m6Gantt" plus empty fields) leaves the pickers unchanged.
            ' For example, fields m6Gantt, x, y, S, N, N show the pickers but keep them read-only.
            If value <> "m6Gantt····················" Then
                Me.dp1.Visibility = IIf(Me.aParams(eParámetros.MostrarFechas) = "S", Visibility.Visible, Visibility.Collapsed)
                Me.dp2.Visibility = Me.dp1.Visibility
                Me.dp1.IsEnabled = Me.aParams(eParámetros.CambiarFechas) = "S"
                Me.dp2.IsEnabled = Me.aParams(eParámetros.CambiarFechas) = "S"
            End If
        End Set
        Get
            Return _Params
        End Get
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB As String
        Set(value As String)
            _LinkDB = value
        End Set
        Get
            Return _LinkDB
        End Get
    End Property
    Private _LinkForm As Integer = 0
    Public Property LinkForm As Integer
        Set(value As Integer)
            ' Zero removes the M6LNK click action. A new non-zero value adds it once, under key
            ' M6LNK, so Contains can find it.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                If value <> _LinkForm Then
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                    End If
                End If
            End If
        End Set
        Get
            Return _LinkForm
        End Get
    End Property
    Private _Descripción As String = ""
    Public Property Descripción As String
        Set(value As String)
            _Descripción = value
        End Set
        Get
            Return _Descripción
        End Get
    End Property
    Private _Table As DataTable = Nothing
    Public Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            ' Nothing is ignored and keeps the previous table. Any other table replaces Elementos
            ' and redraws the chart.
            If Not IsNothing(value) Then
                _Table = value
                Call Cargar()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the tooltip only while btnTT is shown. An empty value is ignored, so this setter
    ''' never hides the button.
    ''' </summary>
    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        ' Default Params with every field empty, which the setter recognizes and skips.
        Params = "m6Gantt····················"
    End Sub
    Private Sub m6Gantt_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _Gray.DashStyle = DashStyles.Dash
        ' Fills the scale combo. Selecting Minute raises SelectionChanged, which sets Escala.
        cmb.Items.Clear()
        cmb.Items.Add(DateInterval.Minute)
        cmb.Items.Add(DateInterval.Hour)
        cmb.Items.Add(DateInterval.Day)
        cmb.Items.Add(DateInterval.Weekday)
        cmb.Items.Add(DateInterval.Month)
        cmb.SelectedItem = DateInterval.Minute
    End Sub
    Private Sub btnR_Click(sender As Object) Handles btnR.Button1_Click
        ' Reapplying Escala recomputes the scale and turns fitting off; the click then turns
        ' fitting back on when it is possible.
        Me.Escala = Me.Escala
        Call PanRefresh()
        If btnEncuadrar.IsEnabled Then
            btnEncuadrar.PerformClick(True)
        End If
    End Sub
    Private Sub btnZoomMas_Click(sender As Object) Handles btnZoomMas.Button1_Click
        ' _Z is minutes per pixel, rounded to 0.1. Zooming in lowers it by 0.1 and stops at 0.1.
        ' Example: on Hour (_Zoom 5) at factor 1, _Z is 5 and the new factor is 5/4.9, about 1.02.
        Dim _Z As Double = Math.Round(_Zoom / Me._ZoomF, 1)
        Encuadrar = False
        If _Z - 0.1 >= 0.1 Then
            Me.Zoom = _Zoom / (_Z - 0.1)
        End If
    End Sub
    Private Sub bt_ZoomMenos_Click(sender As Object) Handles btnZoomMenos.Button1_Click
        ' Zooming out raises minutes per pixel by 0.1, with no upper limit.
        Dim _Z As Double = Math.Round(_Zoom / Me._ZoomF, 1)
        Encuadrar = False
        Me.Zoom = _Zoom / (_Z + 0.1)
    End Sub
    Private Sub btnResumen_Click(sender As Object) Handles btnResumen.Button1_Click
        Me.Resumen = Not Me.Resumen
        ' PanERefresh resizes both canvases for the summary band before it redraws.
        Call PanERefresh()
    End Sub

    Private Sub btnEncuadrar_Click(sender As Object) Handles btnEncuadrar.Button1_Click
        Dim Dif As Long
        ' Toggles fitting. Turning it off restores factor 1.
        Me.Encuadrar = Not Me.Encuadrar
        If Me.Encuadrar = False Then
            Me.Zoom = 1
            Exit Sub
        End If
        Dif = DateDiff(DateInterval.Minute, DateAdd(_EscalaV, -1, Me.FechaInicio), DateAdd(_EscalaV, +1, Me.FechaFin))
        ' Factor that makes the span fill the visible width minus 24 px. Example on Hour: 08:00 to
        ' 16:00 becomes 07:00 to 17:00, which is 600 minutes. At width 624 the factor is
        ' 5*(600/600) = 5, so _DX is 1 px per minute.
        Me.Zoom = Math.Round(_Zoom * ((svH.ActualWidth - 24) / Dif), 1)
    End Sub
    Private Sub cmb1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb.SelectionChanged
        Me.Escala = cmb.SelectedItem
    End Sub
    Private Sub pan_DragDrop(sender As Object, e As DragEventArgs) Handles pan.Drop
        ' Drop of an m6Picture onto the row that DragOver stored in _ECurs. It creates a span
        ' Time_Minutes long starting at the drop date, reports it as INSERT and adds it locally.
        ' Example: a drop at 09:30 with Time_Minutes 45 gives 09:30 to 10:15.
        Dim Mov As New m6Picture
        Dim P As Point = e.GetPosition(pan)
        Dim Dini As Date = Me.GetDate(P.X)
        Dim Dfin As Date = DateAdd(DateInterval.Minute, Me._Time_Minutes, Dini)
        Mov = e.Data.GetData(Mov.GetType)
        Dim O As String = CType(Mov.Tag, String)
        RaiseEvent m6Gantt_Actualizar(Me, "INSERT", _ECurs.Key, _Time_Key, Dini, Dfin, _Time_Text, ToARGB(_Time_Color))
        _ECurs.Times.Add(New m6GanttTime(_ECurs, Dini, Dfin, _Time_Key, _Time_Color, _Time_Text))
        _ECurs = Nothing
        pan.Cursor = Cursors.Arrow
        Call PanRefresh()
    End Sub
    Private cd As Point
    Private Sub pan_DragOver(sender As Object, e As DragEventArgs) Handles pan.DragOver
        Dim P As Point = e.GetPosition(pan)
        ' Skips repeated events at the same point; cd keeps the last point.
        If P.Equals(cd) Then Exit Sub
        Dim Mov As New m6Picture
        Dim R As Rect
        cd = P
        ' Hit test: the first row whose Area holds the point becomes _ECurs, unless one of its
        ' spans covers the point, in which case that span becomes _TCurs. Copy is offered only
        ' over a row's empty part, with the pointer's date shown in the tooltip.
        If e.Data.GetDataPresent(Mov.GetType) And _M6Enabled Then
            _ECurs = Nothing
            _TCurs = Nothing
            For Each Elem As m6GanttElement In _Elementos
                R = Elem.Area
                If R.Contains(cd) Then
                    _ECurs = Elem
                    For Each T As m6GanttTime In Elem.Times
                        If New Rect(Me.GetPosX(T.Inicio), Elem.Area.Y, Me.GetPosX(T.Fin) - Me.GetPosX(T.Inicio), Elem.Area.Height).Contains(cd) Then
                            _ECurs = Nothing
                            _TCurs = T
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
            If Not IsNothing(_ECurs) And IsNothing(_TCurs) Then
                e.Effects = DragDropEffects.Copy
                txtToolTip.Text = Format(GetDate(cd.X), FormatoToolTip())
                puToolTip.IsOpen = True
            Else
                e.Effects = DragDropEffects.None
                txtToolTip.Text = ""
                puToolTip.IsOpen = False
            End If
        Else
            e.Effects = DragDropEffects.None
            txtToolTip.Text = ""
            puToolTip.IsOpen = False
        End If
    End Sub
    Private Sub pan_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles pan.MouseDown
        If _M6Enabled = False Then Exit Sub
        ' Remembers the button so MouseMove applies the drag instead of hit testing, until MouseUp
        ' or MouseLeave resets it.
        _MouseButtons = e.ChangedButton
        ' A right double click on a span deletes it, reporting the delete first. A left double
        ' click raises m6Gantt_Click and clears the hover state.
        If e.ClickCount = 2 Then
            If _MouseButtons = MouseButton.Right Then
                If Not IsNothing(_TCurs) Then
                    RaiseEvent m6Gantt_Actualizar(Me, "DELETE", _TCurs.Parent.Key, _TCurs.Id, _TCurs.Inicio, _TCurs.Fin, _TCurs.ToolTip, ToARGB(_TCurs.Color))
                    _TCurs.Parent.Times.Remove(_TCurs)
                    _TCurs = Nothing
                    pan.Cursor = Cursors.Arrow
                    Call PanRefresh()
                    Dim D = Me.GetDate(e.GetPosition(pan).X)
                End If
            Else
                If Not IsNothing(_TCurs) Then
                    puToolTip.IsOpen = False
                    RaiseEvent m6Gantt_Click(Me, _TCurs.Parent.Key, _TCurs.Id)
                    _ECurs = Nothing
                    _TCurs = Nothing
                    _MouseButtons = MouseButton.XButton1
                    pan.Cursor = Cursors.Arrow
                End If
            End If
        Else
            ' On a single press over a span, this records the start of a move or resize; a right
            ' press in the middle zone switches to a row change. Over a row's empty part, it
            ' starts drawing a new span only if Time_Key is set.
            _Inicial = _Null
            If IsNothing(_ECurs) Then
                If Not IsNothing(_TCurs) Then
                    _Inicial = e.GetPosition(pan)
                    If e.ChangedButton = MouseButton.Right And _Curso = eOperación.Operación_Mover Then
                        _Curso = eOperación.Operación_Cambiar
                        pan.Cursor = Cursors.SizeNS
                    End If
                End If
            Else
                If Not String.IsNullOrEmpty(_Time_Key) Then
                    _Inicial = e.GetPosition(pan)
                    pan.Cursor = Cursors.ScrollE
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Leaving the canvas clears all drag and hover state, so a release afterwards raises no event.
    ''' </summary>
    Private Sub pan_MouseLeave(sender As Object, e As MouseEventArgs) Handles pan.MouseLeave
        _MouseButtons = MouseButton.XButton1
        pan.Cursor = Cursors.Arrow
        txtToolTip.Text = ""
        puToolTip.IsOpen = False
        _ECurs = Nothing
        _TCurs = Nothing
    End Sub
    Private ce As Point
    Private Sub pan_MouseMove(sender As Object, e As MouseEventArgs) Handles pan.MouseMove
        Dim R As Rect
        ' Ignores events without movement; ce keeps the last point.
        If e.GetPosition(pan).Equals(ce) Then Exit Sub
        ce = e.GetPosition(pan)
        ' Same hit test as DragOver. It runs only while no button is held, so the span being
        ' dragged stays selected.
        If _MouseButtons = MouseButton.XButton1 Then
            pan.Cursor = Cursors.Arrow
            txtToolTip.Text = ""
            puToolTip.IsOpen = False
            _ECurs = Nothing
            _TCurs = Nothing
            For Each Elem As m6GanttElement In _Elementos
                R = Elem.Area
                If R.Contains(ce) Then
                    _ECurs = Elem
                    For Each T As m6GanttTime In Elem.Times
                        If New Rect(Me.GetPosX(T.Inicio), Elem.Area.Y, Me.GetPosX(T.Fin) - Me.GetPosX(T.Inicio), Elem.Area.Height).Contains(ce) Then
                            _ECurs = Nothing
                            _TCurs = T
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        End If
        If IsNothing(_ECurs) Then
            If Not IsNothing(_TCurs) Then
                If _MouseButtons <> MouseButton.XButton1 And _M6Enabled Then
                    Dim Dif As Long
                    ' Each move shifts the span by the whole Escala units crossed since the last
                    ' move, then _Inicial advances to the pointer. Example on Hour: moving from
                    ' 10:55 to 11:02 crosses one boundary and shifts the span 1 hour, while 10:05
                    ' to 10:50 shifts nothing. Operación_Cambiar only keeps the cursor; the row
                    ' change happens in MouseUp.
                    Select Case _Curso
                        Case eOperación.Operación_Mover
                            Dif = DateDiff(EscalaMov(), Me.GetDate(_Inicial.X), Me.GetDate(ce.X))
                            _TCurs.Inicio = DateAdd(Me.Escala, Dif, _TCurs.Inicio)
                            _TCurs.Fin = DateAdd(Me.Escala, Dif, _TCurs.Fin)
                        Case eOperación.Operación_Mover_Fin
                            Dim D As Date = _TCurs.Fin
                            Dif = DateDiff(EscalaMov(), Me.GetDate(_Inicial.X), Me.GetDate(ce.X))
                            _TCurs.Fin = DateAdd(Me.Escala, Dif, _TCurs.Fin)
                        Case eOperación.Operación_Mover_Inicio
                            Dif = DateDiff(EscalaMov(), Me.GetDate(_Inicial.X), Me.GetDate(ce.X))
                            _TCurs.Inicio = DateAdd(Me.Escala, Dif, _TCurs.Inicio)
                        Case eOperación.Operación_Cambiar

                    End Select
                    _Inicial = ce
                End If
                ' The tooltip shows the span's text, if it has any, followed by its start and end.
                txtToolTip.Text = IIf(String.IsNullOrEmpty(_TCurs.ToolTip), Nothing, _TCurs.ToolTip & vbNewLine) & Format(_TCurs.Inicio, FormatoToolTip()) & vbNewLine & Format(_TCurs.Fin, FormatoToolTip())
                puToolTip.IsOpen = True
                If _M6Enabled Then
                    ' With no button held, the pointer position picks the operation: within 10 px
                    ' of the start moves the start, within 10 px of the end moves the end, and
                    ' anywhere else moves the whole span. On a 15 px span the two zones overlap
                    ' and the start zone wins.
                    If _MouseButtons = MouseButton.XButton1 Then
                        pan.Cursor = Cursors.ScrollW
                        If ce.X < GetPosX(_TCurs.Inicio) + 10 Then
                            pan.Cursor = Cursors.ScrollW
                            _Curso = eOperación.Operación_Mover_Inicio
                        ElseIf ce.X > GetPosX(_TCurs.Fin) - 10 Then
                            pan.Cursor = Cursors.ScrollE
                            _Curso = eOperación.Operación_Mover_Fin
                        Else
                            pan.Cursor = Cursors.SizeWE
                            _Curso = eOperación.Operación_Mover
                        End If
                    Else
                        ' While the right button is held, only the middle zone turns the drag into
                        ' a row change.
                        If _MouseButtons = MouseButton.Right Then
                            If ce.X >= GetPosX(_TCurs.Inicio) + 10 And ce.X <= GetPosX(_TCurs.Fin) - 10 Then
                                pan.Cursor = Cursors.SizeNS
                                _Curso = eOperación.Operación_Cambiar
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Over a row's empty part this shows a date tooltip, and the ScrollE cursor while a
            ' new span is being drawn.
            If _M6Enabled Then
                txtToolTip.Text = Format(GetDate(e.GetPosition(pan).X), FormatoToolTip())
                puToolTip.IsOpen = True
                If _MouseButtons = MouseButton.XButton1 Then
                    pan.Cursor = Cursors.UpArrow
                Else
                    If Not _Inicial.Equals(_Null) Then
                        pan.Cursor = Cursors.ScrollE
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub pan_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles pan.MouseUp
        Dim Clr As Color
        If _M6Enabled = False Then Exit Sub
        ' Releasing the button ends the drag; _MouseButtons goes back to the no-button marker.
        _MouseButtons = MouseButton.XButton1
        If IsNothing(_ECurs) Then
            If Not IsNothing(_TCurs) Then
                ' Resizing past the other end leaves Fin before Inicio, so the two are swapped
                ' before anything is reported.
                If _TCurs.Fin < _TCurs.Inicio Then
                    Dim D1 As Date = _TCurs.Inicio
                    _TCurs.Inicio = _TCurs.Fin
                    _TCurs.Fin = D1
                End If
                ' Row change: only a release inside another row's Area moves the span. It is
                ' reported as DELETE from the old row, then INSERT into the new row with the same
                ' key. A release anywhere else reports nothing.
                If _Curso = eOperación.Operación_Cambiar Then
                    For Each Elem As m6GanttElement In _Elementos
                        If Not Elem Is _TCurs.Parent Then
                            If Elem.Area.Contains(e.GetPosition(pan)) Then
                                Clr = _TCurs.Color
                                ' With Time_Key "0", the span takes the target row's color.
                                If _Time_Key = "0" Then
                                    Clr = Elem.Color
                                End If
                                RaiseEvent m6Gantt_Actualizar(Me, "DELETE", _TCurs.Parent.Key, _TCurs.Id, _TCurs.Inicio, _TCurs.Fin, _TCurs.ToolTip, ToARGB(_TCurs.Color))
                                _TCurs.Parent.Times.Remove(_TCurs)
                                RaiseEvent m6Gantt_Actualizar(Me, "INSERT", Elem.Key, _TCurs.Id, _TCurs.Inicio, _TCurs.Fin, _TCurs.ToolTip, ToARGB(Clr))
                                Elem.Times.Add(New m6GanttTime(Elem, _TCurs.Inicio, _TCurs.Fin, _TCurs.Id, Clr, _TCurs.ToolTip))
                                _TCurs = Nothing
                                pan.Cursor = Cursors.Arrow
                                _Curso = eOperación.Operación_Nula
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' Any other release over a span reports its current dates as UPDATE, even if
                    ' it did not move.
                    RaiseEvent m6Gantt_Actualizar(Me, "UPDATE", _TCurs.Parent.Key, _TCurs.Id, _TCurs.Inicio, _TCurs.Fin, _TCurs.ToolTip, ToARGB(_TCurs.Color))
                End If
                Me.PanRefresh()
            End If
        Else
            ' Drawing a new span: a release at a different x reports INSERT from the press date to
            ' the release date, in that order, even when dragged leftwards. No span is added to
            ' Times here.
            If Not _Inicial.Equals(_Null) Then
                If _Inicial.X <> e.GetPosition(pan).X Then
                    Dim Dini As Date = GetDate(_Inicial.X)
                    Dim Dfin As Date = GetDate(e.GetPosition(pan).X)
                    If _Time_Key = "0" Then
                        _Time_Color = _ECurs.Color
                    End If
                    RaiseEvent m6Gantt_Actualizar(Me, "INSERT", _ECurs.Key, _Time_Key, Dini, Dfin, "", ToARGB(_Time_Color))
                End If
                _ECurs = Nothing
                pan.Cursor = Cursors.Arrow
                Call PanRefresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the whole canvas: ruler lines and labels, then each row with its spans and
    ''' overlaps, then the optional summary band. It does nothing while the Tag panel reports IsIn,
    ''' while the canvas is under 50 px high, or while drawing is off.
    ''' </summary>
    Private Sub PanRefresh()
        If IsNothing(Me.Tag) = False Then
            If CType(Me.Tag, Panel).IsIn = True Then Exit Sub
        End If
        Dim D As Long
        Dim Org As Integer
        Dim X As Single
        Dim IdA As Integer
        Dim Dif As Long
        Dim F As Date
        Dim nA As Integer
        Dim nYM As Integer
        Dim Z As Integer
        Dim Rct As Rectangle
        Dim T As TextBlock
        pan.Children.Clear()
        ' UpdateLayout refreshes ActualHeight before the 50 px check.
        pan.UpdateLayout
        If pan.ActualHeight < 50 Then Exit Sub
        If _Dibujar = False Then Exit Sub
        ' The ruler runs from one tick unit before FechaInicio to FechaFin, sampled every _Zoom
        ' minutes. Org and nA hold the tick part and header part of the previous sample.
        Dif = DateDiff(DateInterval.Minute, DateAdd(_EscalaV, -1, Me.FechaInicio), DateAdd(_EscalaV, 0, Me.FechaFin))
        Org = DatePart(_EscalaV, DateAdd(_EscalaV, -1, Me.FechaInicio))

        nA = -1
        If Not IsNothing(_EscalaVS) Then
            nA = DatePart(_EscalaVS, DateAdd(_EscalaV, -1, Me.FechaInicio))
        End If

        _DX = (1 / _Zoom) * _ZoomF
        For D = 0 To Dif Step _Zoom
            F = DateAdd(DateInterval.Minute, CDbl(D), DateAdd(_EscalaV, -1, Me.FechaInicio))
            X = D * _DX

            If DatePart(_EscalaV, F) <> Org Then
                Rct = New Rectangle
                pan.Children.Add(Rct)
                Rct.Stroke = _Gray.Brush
                Rct.StrokeThickness = 1
                Canvas.SetLeft(Rct, X)
                Canvas.SetTop(Rct, 33)
                Rct.Width = 1
                Rct.Height = pan.ActualHeight - 33

                T = New TextBlock
                pan.Children.Add(T)
                T.Text = FormatoEscala(F, _EscalaV)
                T.FontFamily = New FontFamily("Arial")
                T.FontSize = 12
                T.Foreground = Brushes.Gray
                Canvas.SetLeft(T, X + 15)
                Canvas.SetTop(T, 23)
                T.RenderTransform = New RotateTransform(90)

                Org = DatePart(_EscalaV, F)
            End If

            ' Each change of the header unit, such as a new day on Hour, gets a darker line and
            ' label.
            If DatePart(_EscalaVS, F) <> nA Or (Not (_Primer_EscalaV = -1 Or DatePart(_EscalaV, F) = _Primer_EscalaV)) Then
                Rct = New Rectangle
                pan.Children.Add(Rct)
                Rct.Stroke = Brushes.Gray
                Rct.StrokeThickness = 1
                Canvas.SetLeft(Rct, X)
                Canvas.SetTop(Rct, 13)
                Rct.Width = 1
                Rct.Height = pan.ActualHeight - 13

                T = New TextBlock
                pan.Children.Add(T)
                T.Text = FormatoEscala(F, _EscalaVS)
                T.FontFamily = New FontFamily("Arial")
                T.FontSize = 12
                T.Foreground = Brushes.Gray
                Canvas.SetLeft(T, X + 5)
                Canvas.SetTop(T, 3)

                nA = DatePart(_EscalaVS, F)
            End If
        Next

        ' Canvas width follows the last sample plus a 60 px margin, so scrolling can reach the
        ' end.
        pan.Width = X + 60

        ' Rows start at y 60 and are 30 px apart. Each row's Area is a 10 px strip at Z+10,
        ' running from FechaInicio to FechaFin.
        Z = 60
        X = GetPosX(Me.FechaInicio)
        IdA = 0

        ' The summary band sits below the rows at 60 + count*30 and is count*10 px high.
        If Me.Resumen Then
            Rct = New Rectangle
            pan.Children.Add(Rct)
            Rct.Stroke = Brushes.Gray
            Rct.StrokeThickness = 1
            Canvas.SetLeft(Rct, GetPosX(Me.FechaInicio))
            Canvas.SetTop(Rct, Z + _Elementos.Count * 30)
            Rct.Width = GetPosX(FechaFin) - X
            Rct.Height = _Elementos.Count * 10
        End If

        For Each Elem As m6GanttElement In _Elementos
            X = GetPosX(Me.FechaInicio)
            Elem.Area = New Rect(X, Z + 10, GetPosX(FechaFin) - X, 10)
            Dim RctBk As New Rectangle
            pan.Children.Add(RctBk)
            RctBk.Stroke = Brushes.Gray
            RctBk.StrokeThickness = 1
            Canvas.SetLeft(RctBk, Elem.Area.X)
            Canvas.SetTop(RctBk, Elem.Area.Y)
            RctBk.Width = Elem.Area.Width + 1
            RctBk.Height = Elem.Area.Height
            ' Each span is an 8 px bar at Z+11. Where another span of the same row overlaps it,
            ' the overlap is painted black.
            For Each Time As m6GanttTime In Elem.Times
                X = GetPosX(Time.Inicio)
                Dim R As New Rect(X, Z + 11, GetPosX(Time.Fin) - X, 8)
                rct = New Rectangle
                pan.Children.Add(rct)
                rct.Fill = New SolidColorBrush(Time.Color)
                Canvas.SetLeft(rct, R.X)
                Canvas.SetTop(rct, R.Y)
                rct.Width = R.Width
                rct.Height = R.Height
                For Each Other As m6GanttTime In Elem.Times
                    If Not Other Is Time Then
                        Dim XO As Single = GetPosX(Other.Inicio)
                        Dim Otro As New Rect(XO, Z + 11, GetPosX(Other.Fin) - XO, 9)
                        If Otro.IntersectsWith(R) Then
                            Dim RctC As New Rectangle
                            pan.Children.Add(RctC)
                            RctC.Fill = New SolidColorBrush(Colors.Black)
                            Canvas.SetLeft(RctC, Rect.Intersect(R, Otro).X)
                            Canvas.SetTop(RctC, Rect.Intersect(R, Otro).Y)
                            RctC.Width = Rect.Intersect(R, Otro).Width
                            RctC.Height = Rect.Intersect(R, Otro).Height
                        End If
                    End If
                Next
                ' In the summary band each bar is (count - row index)*10 - 1 px high, so earlier
                ' rows reach further down. With 3 rows, row 0 gives 29 px, row 1 gives 19 px and
                ' row 2 gives 9 px. Gray markers with rotated labels show each span's start and
                ' end.
                If Me.Resumen Then
                    R = New Rect(X, 60 + _Elementos.Count * 30 + 1, GetPosX(Time.Fin) - X, (_Elementos.Count - IdA) * 10 - 1)
                    Dim rct1 As New Rectangle
                    pan.Children.Add(rct1)
                    rct1.Fill = New SolidColorBrush(Time.Color)
                    Canvas.SetLeft(rct1, R.X)
                    Canvas.SetTop(rct1, R.Y)
                    rct1.Width = R.Width
                    rct1.Height = R.Height
                    For Each Other As m6GanttTime In Elem.Times
                        If Not Other Is Time Then
                            Dim XO As Single = GetPosX(Other.Inicio)
                            Dim Otro As New Rect(XO, Z + 11, GetPosX(Other.Fin) - XO, 9)
                            If Otro.IntersectsWith(R) Then
                                Dim RctC As New Rectangle
                                pan.Children.Add(RctC)
                                RctC.Fill = New SolidColorBrush(Colors.Black)
                                Canvas.SetLeft(RctC, Rect.Intersect(R, Otro).X)
                                Canvas.SetTop(RctC, Rect.Intersect(R, Otro).Y)
                                RctC.Width = Rect.Intersect(R, Otro).Width
                                RctC.Height = Rect.Intersect(R, Otro).Height
                            End If
                        End If
                    Next
                    Dim RctR As New Rectangle
                    pan.Children.Add(RctR)
                    RctR.Stroke = Brushes.Gray
                    RctR.StrokeThickness = 1
                    Canvas.SetLeft(RctR, R.X)
                    Canvas.SetTop(RctR, R.Y)
                    RctR.Width = 1
                    RctR.Height = _Elementos.Count * 10 + 10
                    Dim TR As New TextBlock
                    pan.Children.Add(TR)
                    TR.Text = Format(Time.Inicio, FormatoToolTip())
                    TR.FontFamily = New FontFamily("Arial")
                    TR.FontSize = 12
                    TR.Foreground = Brushes.Gray
                    Canvas.SetLeft(TR, R.X + 15)
                    Canvas.SetTop(TR, R.Y + _Elementos.Count * 10 + 5)
                    TR.RenderTransform = New RotateTransform(90)
                    Dim RctRF As New Rectangle
                    pan.Children.Add(RctRF)
                    RctRF.Stroke = Brushes.Gray
                    RctRF.StrokeThickness = 1
                    Canvas.SetLeft(RctRF, R.X + R.Width)
                    Canvas.SetTop(RctRF, R.Y)
                    RctRF.Width = 1
                    RctRF.Height = _Elementos.Count * 10 + 10
                    Dim TRF As New TextBlock
                    pan.Children.Add(TRF)
                    TRF.Text = Format(Time.Fin, FormatoToolTip())
                    TRF.FontFamily = New FontFamily("Arial")
                    TRF.FontSize = 12
                    TRF.Foreground = Brushes.Gray
                    Canvas.SetLeft(TRF, R.X + R.Width - 1)
                    Canvas.SetTop(TRF, R.Y + _Elementos.Count * 10 + 5)
                    TRF.RenderTransform = New RotateTransform(90)
                End If
            Next
            IdA += 1
            Z += 30
        Next
    End Sub
    ''' <summary>
    ''' Redraws the row labels on panE at y 65 + 30 per row, level with the row strips at 70, then
    ''' sizes both canvases and redraws the chart. Unlike PanRefresh, it does nothing when Tag is
    ''' Nothing.
    ''' </summary>
    Private Sub PanERefresh()
        If IsNothing(Me.Tag) Then Exit Sub
        If CType(Me.Tag, Panel).IsIn = True Then Exit Sub
        Dim Z As Integer
        panE.Children.Clear()
        If _Dibujar = True Then
            Z = 65
            For Each Elem As m6GanttElement In _Elementos
                Dim T As New TextBlock
                panE.Children.Add(T)
                T.Text = Elem.Text
                T.FontFamily = New FontFamily("Arial")
                T.FontSize = 16
                T.Foreground = Brushes.Black
                Canvas.SetLeft(T, 3)
                Canvas.SetTop(T, Z)
                Z += 30
            Next
        End If
        ' Height is 65, plus 30 per row and one more row, plus count*10+20 for the summary.
        ' Example: 4 rows with the summary give 65+150+60 = 275.
        panE.Height = 65 + ((_Elementos.Count + 1) * 30) + CInt(IIf(Me.Resumen, (_Elementos.Count * 10 + 20), 0))
        pan.Height = panE.Height
        Call PanRefresh()
    End Sub
    Private Sub svH_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles svH.ScrollChanged
        ' Keeps the label column scrolled vertically with the chart.
        svV.ScrollToVerticalOffset(e.VerticalOffset)
    End Sub
    Private Sub svH_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles svH.SizeChanged
        If e.NewSize.Equals(e.PreviousSize) Then Exit Sub
        ' Keeps the fit state across a resize. The flag is cleared, the button is enabled only if
        ' fitting gives at least 0.1, and fitting comes back only in that case; otherwise the
        ' factor returns to 1.
        Dim aaEncuadrar As Boolean = Not Me.Encuadrar
        Dim Dif As Long = DateDiff(DateInterval.Minute, DateAdd(_EscalaV, -1, Me.FechaInicio), DateAdd(_EscalaV, +1, Me.FechaFin))
        Me.Encuadrar = False
        btnEncuadrar.IsEnabled = Math.Round(_Zoom * ((svH.ActualWidth - 24) / Dif), 1) >= 0.1
        If btnEncuadrar.IsEnabled Then Me.Encuadrar = Not aaEncuadrar
        If Me.Encuadrar = False Then
            Me.Zoom = 1
            Exit Sub
        Else
            Me.Zoom = Math.Round(_Zoom * ((svH.ActualWidth - 24) / Dif), 1)
        End If
    End Sub
    Private Sub svV_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles svV.ScrollChanged
        svH.ScrollToVerticalOffset(e.VerticalOffset)
        PanRefresh()
    End Sub
    Private Sub svV_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles svV.SizeChanged
        Call PanERefresh()
    End Sub

    ''' <summary>
    ''' Rebuilds Elementos from the table, grouping rows by consecutive Elemento_ID, so rows must be
    ''' sorted by it. An ID that reappears after another ID starts a second element. The Color
    ''' column colors both the element and its spans, and a DBNull Tiempo_ID gives a row with no
    ''' span. A row that throws is skipped.
    ''' </summary>
    Private Sub Cargar()
        Dim sE As String = ""
        Dim E As m6GanttElement = Nothing
        _Elementos.Clear()
        If Not IsNothing(_Table) Then
            For Each Ro As DataRow In _Table.Rows
                Try
                    Dim sEId As String = Ro.Item("Elemento_ID")
                    If sEId <> sE Then
                        sE = sEId
                        If IsDBNull(Ro.Item("Color")) Then
                            E = New m6GanttElement(sEId, Ro.Item("Elemento_Texto"))
                        Else
                            E = New m6GanttElement(sEId, Ro.Item("Elemento_Texto"), ColorFromARGB(Ro.Item("Color")))
                        End If
                        _Elementos.Add(E)
                    End If
                    If Not IsDBNull(Ro.Item("Tiempo_ID")) Then
                        E.Times.Add(New m6GanttTime(E, Ro.Item("Tiempo_Inicio"), Ro.Item("Tiempo_Fin"), Ro.Item("Tiempo_ID"), ColorFromARGB(Ro.Item("Color")), Ro.Item("Tiempo_Texto")))
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Call Dibujar(True)
    End Sub
    Private Function DiasMes(ByVal d As Date) As Integer
        ' Returns the last day of d's month. Any date in February 2024 gives 29.
        Return Date.DaysInMonth(Year(d), Month(d))
    End Function
    ''' <summary>
    ''' Drawing is turned off first and turned back on only for a valid date range, then PanERefresh
    ''' lays out and draws.
    ''' </summary>
    Private Sub Dibujar(_Dibujar_value As Boolean)
        _Dibujar = False
        If _Dibujar_value = True Then
            If Not IsNothing(Me.FechaInicio) And Not IsNothing(Me.FechaFin) And Not IsNothing(Me.Escala) Then
                If Me.FechaInicio <= Me.FechaFin Then
                    _Dibujar = True
                    Me.PanERefresh()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Label text for a ruler unit. Day shows day and month only when MostrarFechas is "S", and a
    ''' fixed placeholder otherwise. Weekday shows the short day name, counted from Monday, plus the
    ''' day of the month.
    ''' </summary>
    Private Function FormatoEscala(ByVal d As Date, ByVal di As DateInterval) As String
        Dim sF As String = ""
        Select Case di
            Case DateInterval.Day
                If Me.aParams(eParámetros.MostrarFechas) = "S" Then
                    sF = Format(d, "dd MMM")
                Else
                    sF = "xx yyy"
                End If
            Case DateInterval.Hour : sF = Format(d, "HH:mm")
            Case DateInterval.Minute : sF = Format(d, "HH:mm")
            Case DateInterval.Month : sF = Format(d, "MMM yy")
            Case DateInterval.Year : sF = Format(d, "yyyy")
            Case DateInterval.Weekday : sF = WeekdayName(DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Monday), True, FirstDayOfWeek.Monday) & " " & DatePart(DateInterval.Day, d, FirstDayOfWeek.Monday)
        End Select
        Return sF
    End Function
    Private Function FormatoToolTip() As String
        ' Tooltips and summary labels include the date only when MostrarFechas is "S"; otherwise
        ' they show the time only.
        If Me.aParams(eParámetros.MostrarFechas) = "S" Then
            Return "dd/MM/yy HH:mm"
        Else
            Return "HH:mm"
        End If
    End Function
    ''' <summary>
    ''' Inverse of GetPosX: minutes from the origin are x / _DX, rounded to 0.1. Example on Hour at
    ''' factor 1 (_DX 0.2) with FechaInicio 08:00: x 30 gives 150 minutes after 07:00, which is
    ''' 09:30.
    ''' </summary>
    Private Function GetDate(ByVal nPosX As Double) As Date
        Return DateAdd(DateInterval.Minute, CSng(Math.Round(nPosX / _DX, 1)), DateAdd(_EscalaV, -1, Me.FechaInicio))
    End Function
    ''' <summary>
    ''' Minutes from one tick unit before FechaInicio to d, times _DX. Dates before that origin give
    ''' a negative x.
    ''' </summary>
    Private Function GetPosX(ByVal d As Date) As Single
        Return DateDiff(DateInterval.Minute, DateAdd(_EscalaV, -1, FechaInicio), d, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) * _DX
    End Function
    ''' <summary>
    ''' Weekday is measured in days because DateDiff with Weekday counts weeks, while DateAdd with
    ''' Weekday, used for the shift, adds days.
    ''' </summary>
    Private Function EscalaMov() As DateInterval
        If Me.Escala = DateInterval.Weekday Then Return DateInterval.Day
        Return Me.Escala
    End Function
    Private _Resumen As Boolean = False
    Private _Encuadrar As Boolean = False
    Private _ZoomF As Single
End Class
