' Wraps a DevExpress WPF scheduler in a user control that loads appointments, resources, labels
' and statuses from DataTables and reports user edits to its host through events instead of
' storing them itself. The host sets Params, a "·"-separated list read through aParams, then the
' lookup tables and then Table; only assigning Table rebuilds the scheduler from the cached lists.
' Dragging, resizing, removing, opening or selecting an appointment raises m6Schedulle_Actualizar
' or m6Schedulle_Click, keyed by the appointment's "ID" custom field, while a drop of grid records
' raises m6Schedulle_Drop. Toolbar buttons toggle the calendar navigator and a resource timeline
' summary, and zoom between views.
Imports DevExpress.Xpf.Scheduling
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports SchedulerGroupType = DevExpress.XtraScheduler.SchedulerGroupType

Public Class m6Schedulle
    ''' <summary>
    ''' Raised after a drag, resize or removal with the appointment's "ID", new start and end,
    ''' duration in minutes (0 on removal), resource id ("" on resize) and all-day flag.
    ''' </summary>
    Public Event m6Schedulle_Actualizar(sender As Object, sID As String, dInicio As Date, dFin As Date, nDuración As Integer, sRecursos As String, lAllDay As Boolean)
    ''' <summary>
    ''' lOpen is True when the scheduler tried to open its editor window and False when the
    ''' selection merely moved onto an appointment.
    ''' </summary>
    Public Event m6Schedulle_Click(sender As Object, sID As String, lOpen As Boolean)
    ''' <summary>
    ''' Carries the start of the cell and the resource id where external grid records were dropped.
    ''' </summary>
    Public Event m6Schedulle_Drop(sender As Object, dInicio As Date, sRecursos As String)
    Public Event m6Schedulle_Releer(sender As Object)
    ''' <summary>
    ''' Keyed collection of click actions; LinkForm adds or removes the "M6LNK" entry.
    ''' </summary>
    Public AccionesClick As New Collection

    Public Sub New()
        InitializeComponent()
        ' Sets the default marker value first so _AParams exists before anything reads aParams;
        ' the Params setter recognises this exact string and leaves calendar and zoom buttons
        ' untouched.
        Params = "m6Schedulle····················"
        ' The combo holds the enum values themselves, so cmbAgrupa_SelectionChanged can assign
        ' SelectedItem straight to GroupType.
        cmbAgrupa.Items.Add(SchedulerGroupType.None)
        cmbAgrupa.Items.Add(SchedulerGroupType.Resource)
        cmbAgrupa.Items.Add(SchedulerGroupType.Date)
        cmbAgrupa.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Toggles the navigator by reading Calendario, which reports IsVisible, so the state shown
    ''' depends on the navigator actually being on screen.
    ''' </summary>
    Private Sub btnC_Button1_Click(sender As Object) Handles btnC.Button1_Click
        If Calendario Then
            Calendario = False
        Else
            Calendario = True
        End If
    End Sub

    Private Sub btnR_Button1_Click(sender As Object) Handles btnR.Button1_Click
        RaiseEvent m6Schedulle_Releer(Me)
    End Sub

    ''' <summary>
    ''' Position of each view in the scheduler's view list; ActiveViewIndex is compared with and set
    ''' to these values, so the XAML view order must match.
    ''' </summary>
    Private Enum eVista
        Diaria
        SemanaLaboral
        Semanal
        Mensual
        Timeline
    End Enum

    ''' <summary>
    ''' Switches into or out of a resource timeline summary, using btnResumen.Tipo as the on/off
    ''' state.
    ''' </summary>
    Private Sub btnResumen_Button1_Click(sender As Object) Handles btnResumen.Button1_Click

        ' Static locals survive between clicks, holding the view and grouping active before the
        ' summary so the second click can restore them.
        Static nVista As Integer = 0
        Static nAgrupación As SchedulerGroupType = SchedulerGroupType.None

        If btnResumen.Tipo = "VerOff" Then
            btnResumen.Tipo = "VerOn"
            nVista = dvSchedulle.ActiveViewIndex
            nAgrupación = dvSchedulle.GroupType
            ' Setting the combo rather than GroupType directly lets cmbAgrupa_SelectionChanged
            ' apply the grouping and keeps the combo in step; the combo is then disabled while the
            ' summary is shown.
            cmbAgrupa.SelectedItem = SchedulerGroupType.Resource
            dvSchedulle.ActiveViewIndex = eVista.Timeline
            spAgrupa.IsEnabled = False
            chkWork.IsEnabled = True

            ' The cast only holds because ActiveViewIndex was just set to the timeline view.
            Dim tt = CType(dvSchedulle.ActiveView, TimelineView)

            Dim tsc As TimeScaleCollection = tt.TimeScales
            tsc.Clear()
            tsc.Add(New TimeScaleYear)
            ' Work-hours mode shows year, work-day and work-hour scales across 12 intervals;
            ' otherwise full days and hours across 24 intervals, matching chkWork_Checked and
            ' chkWork_Unchecked.
            If chkWork.IsChecked Then
                tsc.Add(New TimeScaleWorkDay)
                tsc.Add(New TimeScaleWorkHour)
                tt.IntervalCount = 12
            Else
                tsc.Add(New TimeScaleDay)
                tsc.Add(New TimeScaleHour)
                tt.IntervalCount = 24
            End If
        Else
            btnResumen.Tipo = "VerOff"
            ' Restores the grouping and view saved on entry; chkWork is disabled so its handlers
            ' cannot run against a non-timeline view.
            cmbAgrupa.SelectedItem = nAgrupación
            dvSchedulle.ActiveViewIndex = nVista
            spAgrupa.IsEnabled = True
            chkWork.IsEnabled = False
        End If

    End Sub
    ''' <summary>
    ''' In the timeline widens the range one interval at a time; elsewhere steps Diaria to
    ''' SemanaLaboral to Semanal to Mensual, and Mensual stays put.
    ''' </summary>
    Private Sub btnZoomMas_Button1_Click(sender As Object) Handles btnZoomMas.Button1_Click

        If dvSchedulle.ActiveViewIndex = eVista.Timeline Then
            With CType(dvSchedulle.ActiveView, TimelineView)
                .IntervalCount += 1
            End With
        Else
            Select Case dvSchedulle.ActiveViewIndex
                Case eVista.Diaria : dvSchedulle.ActiveViewIndex = eVista.SemanaLaboral
                Case eVista.SemanaLaboral : dvSchedulle.ActiveViewIndex = eVista.Semanal
                Case eVista.Semanal : dvSchedulle.ActiveViewIndex = eVista.Mensual
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Mirror of btnZoomMas: narrows the timeline by one interval or steps back toward Diaria;
    ''' Diaria has no case and stays put.
    ''' </summary>
    Private Sub btnZoomMenos_Button1_Click(sender As Object) Handles btnZoomMenos.Button1_Click

        If dvSchedulle.ActiveViewIndex = eVista.Timeline Then
            With CType(dvSchedulle.ActiveView, TimelineView)
                .IntervalCount -= 1
            End With
        Else
            Select Case dvSchedulle.ActiveViewIndex
                Case eVista.SemanaLaboral : dvSchedulle.ActiveViewIndex = eVista.Diaria
                Case eVista.Semanal : dvSchedulle.ActiveViewIndex = eVista.SemanaLaboral
                Case eVista.Mensual : dvSchedulle.ActiveViewIndex = eVista.Semanal
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Skips the rebuild while loading, when the checkbox state is set before the view exists;
    ''' otherwise assumes the active view is the timeline, which holds because chkWork is enabled
    ''' only in summary mode.
    ''' </summary>
    Private Sub chkWork_Checked(sender As Object, e As RoutedEventArgs) Handles chkWork.Checked
        If IsLoaded Then
            Dim tt As TimelineView = dvSchedulle.ActiveView
            Dim tsc As TimeScaleCollection = tt.TimeScales

            tsc.Clear()
            tsc.Add(New TimeScaleYear)
            tsc.Add(New TimeScaleWorkDay)
            tsc.Add(New TimeScaleWorkHour)
            tt.IntervalCount = 12
        End If
    End Sub
    Private Sub chkWork_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkWork.Unchecked
        If IsLoaded Then
            Dim tt As TimelineView = dvSchedulle.ActiveView
            Dim tsc As TimeScaleCollection = tt.TimeScales

            tsc.Clear()
            tsc.Add(New TimeScaleYear)
            tsc.Add(New TimeScaleDay)
            tsc.Add(New TimeScaleHour)
            tt.IntervalCount = 24
        End If
    End Sub

    Private Sub cmbAgrupa_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAgrupa.SelectionChanged
        dvSchedulle.GroupType = cmbAgrupa.SelectedItem
    End Sub

    ''' <summary>
    ''' Cancels the built-in appointment editor and hands the appointment's "ID" to the host with
    ''' lOpen True, so editing happens outside this control.
    ''' </summary>
    Private Sub dvSchedulle_AppointmentWindowShowing(sender As Object, e As AppointmentWindowShowingEventArgs) Handles dvSchedulle.AppointmentWindowShowing
        e.Cancel = True
        RaiseEvent m6Schedulle_Click(Me, e.Appointment.CustomFields("ID"), True)
    End Sub
    <Obsolete>
    Private Sub dvSchedulle_AppointmentDrag(sender As Object, e As AppointmentItemDragDropEventArgs) Handles dvSchedulle.AppointmentDrag
        ' Drag is permitted only while M6Enabled, i.e. while AllowDrop was granted.
        e.Allow = M6Enabled
    End Sub
    <Obsolete>
    Private Sub dvSchedulle_AppointmentDrop(sender As Object, e As AppointmentItemDragDropEventArgs) Handles dvSchedulle.AppointmentDrop
        ' Only the first dragged appointment is reported; its duration is the minute difference
        ' between start and end, e.g. 09:00 to 10:30 gives 90.
        Dim vm As AppointmentDragResizeViewModel = e.ViewModels(0)
        RaiseEvent m6Schedulle_Actualizar(Me, vm.CustomFields("ID"), vm.Start, vm.End, DateDiff(DateInterval.Minute, vm.Start, vm.End),
                                                 vm.Resource.Id, vm.AllDay)
    End Sub
    Private Sub dvSchedulle_AppointmentRemoved(sender As Object, e As AppointmentRemovedEventArgs) Handles dvSchedulle.AppointmentRemoved
        Dim apt As AppointmentItem = e.Appointments(0)
        ' Reports removal through the same event as edits, passing 0 instead of a computed
        ' duration so the host can tell the cases apart.
        RaiseEvent m6Schedulle_Actualizar(Me, apt.CustomFields("ID"), apt.Start, apt.End, 0, apt.ResourceId, apt.AllDay)
    End Sub
    <Obsolete>
    Private Sub dvSchedulle_AppointmentResize(sender As Object, e As AppointmentItemResizeEventArgs) Handles dvSchedulle.AppointmentResize
        ' Resize keeps the resource, so an empty resource string is sent and only times and the
        ' minute duration change.
        Dim rz As AppointmentDragResizeViewModel = e.ViewModel
        RaiseEvent m6Schedulle_Actualizar(Me, rz.CustomFields("ID"), rz.Start, rz.End, DateDiff(DateInterval.Minute, rz.Start, rz.End),
                                                 "", rz.AllDay)
    End Sub
    Private Sub dvSchedulle_DependencyPropertyChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles dvSchedulle.DependencyPropertyChanged
        ' A change of SelectedInterval is used as the selection signal; the first selected
        ' appointment, if any, is reported with lOpen False.
        If e.Property.ToString = "SelectedInterval" Then
            If dvSchedulle.SelectedAppointments.Count > 0 Then
                RaiseEvent m6Schedulle_Click(Me, dvSchedulle.SelectedAppointments(0).CustomFields("ID"), False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Refuses drops by default; DragOver switches to Move only for DevExpress grid record data.
    ''' </summary>
    Private Sub dvSchedulle_DragEnter(sender As Object, e As DragEventArgs) Handles dvSchedulle.DragEnter
        e.Effects = DragDropEffects.None
    End Sub
    Private Sub dvSchedulle_DragOver(sender As Object, e As DragEventArgs) Handles dvSchedulle.DragOver
        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then
            e.Effects = DragDropEffects.Move
        End If
    End Sub
    ''' <summary>
    ''' Works out where external grid records landed from the element under the cursor and raises
    ''' m6Schedulle_Drop with that cell's start and resource.
    ''' </summary>
    Private Sub dvSchedulle_Drop(sender As Object, e As DragEventArgs) Handles dvSchedulle.Drop

        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then

            ' Day and timeline cells expose their interval and resource through their view-model
            ' DataContext.
            If TypeOf e.OriginalSource Is DevExpress.Xpf.Scheduling.Visual.DayCellControl Then
                Dim cellData As DevExpress.Xpf.Scheduling.VisualData.DayCellViewModel = CType(CType(e.OriginalSource, DevExpress.Xpf.Scheduling.Visual.DayCellControl).DataContext, DevExpress.Xpf.Scheduling.VisualData.DayCellViewModel)
                RaiseEvent m6Schedulle_Drop(Me, cellData.Interval.Start, cellData.Resource.Id.ToString)
            ElseIf TypeOf e.OriginalSource Is DevExpress.Xpf.Scheduling.Visual.TimelineCellControl Then
                Dim cellData As DevExpress.Xpf.Scheduling.VisualData.TimelineCellViewModel = CType(CType(e.OriginalSource, DevExpress.Xpf.Scheduling.Visual.TimelineCellControl).DataContext, DevExpress.Xpf.Scheduling.VisualData.TimelineCellViewModel)
                RaiseEvent m6Schedulle_Drop(Me, cellData.Interval.Start, cellData.Resource.Id.ToString)
            ElseIf TypeOf e.OriginalSource Is DevExpress.Xpf.Scheduling.Panels.DayCellsDecorationPanel Then
                Dim c = dvSchedulle.SelectedInterval
                RaiseEvent m6Schedulle_Drop(Me, dvSchedulle.SelectedInterval.Start, dvSchedulle.SelectedResource.Id.ToString)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Enables zoom buttons for the new view: Diaria cannot narrow, Mensual cannot widen, and the
    ''' timeline cannot narrow below one interval, e.g. IntervalCount 1 disables zoom-out.
    ''' </summary>
    Private Sub dvSchedulle_VisibleIntervalsChanged(sender As Object, e As VisibleIntervalsChangedEventArgs) Handles dvSchedulle.VisibleIntervalsChanged
        Select Case dvSchedulle.ActiveViewIndex
            Case eVista.Diaria
                btnZoomMenos.IsEnabled = False : btnZoomMas.IsEnabled = True
            Case eVista.SemanaLaboral
                btnZoomMenos.IsEnabled = True : btnZoomMas.IsEnabled = True
            Case eVista.Semanal
                btnZoomMenos.IsEnabled = True : btnZoomMas.IsEnabled = True
            Case eVista.Mensual
                btnZoomMenos.IsEnabled = True : btnZoomMas.IsEnabled = False
            Case eVista.Timeline
                Dim tt As TimelineView = dvSchedulle.ActiveView
                btnZoomMenos.IsEnabled = tt.IntervalCount > 1 : btnZoomMas.IsEnabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the scheduler's collections from the cached lists inside BeginInit/EndInit so the
    ''' control processes one batch rather than each item.
    ''' </summary>
    Private Sub Actualizar()

        With dvSchedulle
            .BeginInit()
            ' Appointments are cleared before resources and labels are replaced so none refers to
            ' a removed item during the rebuild.
            .AppointmentItems.Clear()
            .LabelItems.Clear()
            For Each tipo In _Tipos : .LabelItems.Add(tipo) : Next
            .StatusItems.Clear()
            For Each status In _Estados : .StatusItems.Add(status) : Next
            .ResourceItems.Clear()
            For Each resource In _Recursos : .ResourceItems.Add(resource) : Next
            For Each cita In _Citas
                Dim Apt As New AppointmentItem
                ' Copies each cached appointment into a new item via Assign, leaving _Citas
                ' unchanged for the next rebuild.
                Apt.Assign(cita)
                .AppointmentItems.Add(Apt)
            Next
            .EndInit()
            .UpdateLayout()
        End With

    End Sub


    ''' <summary>
    ''' Editing is on only when requested and Params holds a LinkDBUpd entry; resize and delete
    ''' follow the resulting AllowDrop value.
    ''' </summary>
    Public Property M6Enabled As Boolean
        Get
            Return dvSchedulle.AllowDrop
        End Get
        Set(value As Boolean)
            '--- para habilitar el Resize pase lo que pase la propiedad siempre es = a AllowDrop
            dvSchedulle.AllowDrop = value And Not String.IsNullOrEmpty(Me.aParams(eParámetros.LinkDBUpd))
            dvSchedulle.AllowAppointmentResize = dvSchedulle.AllowDrop
            dvSchedulle.AllowAppointmentDelete = dvSchedulle.AllowDrop
        End Set
    End Property
    Private _HoraInicial As String = "08:30"
    Public Property HoraInicial As String
        Get
            Return _HoraInicial
        End Get
        Set(value As String)
            ' Values that IsDate rejects are ignored and the previous time is kept.
            If IsDate(value) Then
                _HoraInicial = value
            End If
        End Set
    End Property
    Private _HoraFinal As String = "19:00"
    Public Property HoraFinal As String
        Get
            Return _HoraFinal
        End Get
        Set(value As String)
            If IsDate(value) Then
                _HoraFinal = value
            End If
        End Set
    End Property
    Private _Escala As Integer = 30
    Public Property Escala As Integer
        Get
            Return _Escala
        End Get
        Set(value As Integer)
            _Escala = value
        End Set
    End Property

    Public Property Inicio As Date
        Get
            Return dvSchedulle.Start
        End Get
        Set(value As Date)
            ' Before the control is loaded the assignment is dropped, not deferred.
            If IsLoaded Then
                dvSchedulle.Start = value
            End If
        End Set
    End Property
    Public Property Calendario As Boolean
        Get
            Return dvNavigator.IsVisible
        End Get
        Set(value As Boolean)
            If value Then
                dvNavigator.Visibility = Windows.Visibility.Visible
                btnC.Tipo = "CalendarOn"
            Else
                dvNavigator.Visibility = Windows.Visibility.Collapsed
                btnC.Tipo = "CalendarOff"
            End If
        End Set
    End Property

    Private _AParams As String()

    Private _Params As String = ""
    ''' <summary>
    ''' Returns the trimmed parameter at the enum's position, or "" past the end; e.g. Params
    ''' "m6Schedulle·x·db" gives aParams(LinkDBUpd) = "db" and aParams(ShowCalendar) = "".
    ''' </summary>
    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Positions in the "·"-separated Params string, starting with Control at 0; ZoomEnabled is
    ''' index 11.
    ''' </summary>
    Public Enum eParámetros
        Control
        LinkDBSel
        LinkDBUpd
        LinkBDResources
        LinkBDTypes
        LinkBDStatus
        ShowCalendar
        HoraLaboralInicio
        HoraLaboralFin
        Escala
        ZoomInicial
        ZoomEnabled
    End Enum
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' Split keeps empty entries, so positions stay aligned when fields are blank.
            _AParams = value.Split("·")

            ' Any value other than the default marker applies its options: the navigator shows
            ' only when ShowCalendar is "S", and zoom buttons are hidden unless ZoomEnabled is
            ' "S".
            If Not value = "m6Schedulle····················" Then
                Calendario = aParams(eParámetros.ShowCalendar) = "S"
                If aParams(eParámetros.ZoomEnabled) <> "S" Then
                    btnZoomMas.Visibility = Windows.Visibility.Collapsed
                    btnZoomMenos.Visibility = Windows.Visibility.Collapsed
                End If
            End If

        End Set
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Private _LinkForm As Integer = 0
    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            ' 0 drops the "M6LNK" action; a new non-zero value adds it once under that key;
            ' repeating the same value changes nothing.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
            ElseIf value <> _LinkForm Then
                _LinkForm = value

                If Not AccionesClick.Contains("M6LNK") Then AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
            End If
        End Set
    End Property
    Public Property Descripción As String
        Get
            Return tbTítulo.Text
        End Get
        Set(value As String)
            tbTítulo.Text = value
        End Set
    End Property

    Private _Table As DataTable = Nothing
    Public Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            ' Nothing is ignored and the previous table stays; a non-null table reloads the
            ' appointments and redraws.
            If Not IsNothing(value) Then
                _Table = value
                CargarCitas()
            End If
        End Set
    End Property
    Private _TableRecursos As DataTable = Nothing
    Public Property TableRecursos As DataTable
        Get
            Return _TableRecursos
        End Get
        Set(value As DataTable)
            ' Only refreshes the cached resource list; the scheduler shows it at the next Table
            ' assignment, so set this before Table.
            If Not IsNothing(value) Then
                _TableRecursos = value
                CargarRecursos()
            End If
        End Set
    End Property
    Private _TableTipos As DataTable = Nothing
    Public Property TableTipos As DataTable
        Get
            Return _TableTipos
        End Get
        Set(value As DataTable)
            If Not IsNothing(value) Then
                _TableTipos = value
                CargarTipos()
            End If
        End Set
    End Property
    Private _TableEstados As DataTable = Nothing
    Public Property TableEstados As DataTable
        Get
            Return _TableEstados
        End Get
        Set(value As DataTable)
            If Not IsNothing(value) Then
                _TableEstados = value
                CargarEstados()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads "" while the tooltip button is hidden; setting an empty value is ignored rather than
    ''' hiding the button.
    ''' </summary>
    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Windows.Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property

    Private ReadOnly _Tipos As New List(Of AppointmentLabelItem)
    Private ReadOnly _Estados As New List(Of AppointmentStatusItem)
    Private ReadOnly _Recursos As New List(Of ResourceItem)
    Private ReadOnly _Citas As New List(Of AppointmentItem)

    ''' <summary>
    ''' Expects columns by position: 0 id, 1 subject, 2 description, 3 start, 4 end, 5 duration
    ''' minutes, 6 label id, 7 resource id, 8 status id, optional 9 all-day.
    ''' </summary>
    Private Sub CargarCitas()
        If Not IsNothing(_Table) Then
            _Citas.Clear()
            For Each r As DataRow In _Table.Rows
                Dim apt As New AppointmentItem With {
                    .Id = CStr(r(0)),
                .Subject = r(1),
                .Description = r(2),
                .Start = r(3)}

                ' A null end is derived from start plus duration, e.g. start 10:00 with 45 in
                ' column 5 gives an end of 10:45.
                If IsDBNull(r(4)) Then
                    apt.End = DateAdd(DateInterval.Minute, CInt(r(5)), r(3))
                Else
                    apt.End = r(4)
                End If

                apt.ResourceId = CStr(r(7))
                If Not IsDBNull(r(6)) Then apt.LabelId = CStr(r(6))
                If Not IsDBNull(r(8)) Then apt.StatusId = CStr(r(8))
                If _Table.Columns.Count > 9 Then apt.AllDay = r(9)

                ' Stores the id as the "ID" custom field, which every event handler reads back to
                ' identify the appointment.
                apt.CustomFields("ID") = apt.Id

                _Citas.Add(apt)
            Next
        End If

        ' Redraw happens here, so lookup tables loaded earlier become visible together with the
        ' appointments.
        Actualizar()
    End Sub
    Private Sub CargarEstados()
        If Not IsNothing(_TableEstados) Then
            _Estados.Clear()
            For Each r As DataRow In _TableEstados.Rows
                Dim e As New AppointmentStatusItem With {
                    .Id = CStr(r(0)),
                    .Caption = r(1)}
                ' A missing colour is replaced by a random number between about -1,000,000 and
                ' 1,000,000 from Rnd, so it may differ on every load.
                If IsDBNull(r(2)) Then
                    e.Brush = New SolidColorBrush(ColorFrom(-(Rnd() * 2000000) + 1000000))
                Else
                    e.Brush = New SolidColorBrush(ColorFrom(r(2)))
                End If
                _Estados.Add(e)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Column 0 is the resource id and column 1 its caption; the list is only cached until the next
    ''' redraw.
    ''' </summary>
    Private Sub CargarRecursos()
        If Not IsNothing(_TableRecursos) Then
            _Recursos.Clear()
            For Each r As DataRow In _TableRecursos.Rows
                Dim rc As New ResourceItem With {
                    .Id = CStr(r(0)),
                    .Caption = r(1)}
                _Recursos.Add(rc)
            Next
        End If
    End Sub
    Private Sub CargarTipos()
        If Not IsNothing(_TableTipos) Then
            _Tipos.Clear()
            For Each r As DataRow In _TableTipos.Rows
                Dim t As New AppointmentLabelItem With {
                    .Id = CStr(r(0)),
                   .Caption = r(1)}
                ' Same random fallback as for statuses when the label's colour column is null.
                If IsDBNull(r(2)) Then
                    t.Color = ColorFrom(-(Rnd() * 2000000) + 1000000)
                Else
                    t.Color = ColorFrom(r(2))
                End If
                _Tipos.Add(t)
            Next
        End If
    End Sub
End Class
