' Stand-in for the DevExpress WPF scheduler (DevExpress.Xpf.Scheduling and its Panels, Visual and VisualData namespaces,
' and the group type of DevExpress.XtraScheduler): scheduler control, views, time scales, appointment, label, status and
' resource items and the scheduler's event arguments as src/ uses them. Plain behaviour: properties hold what is set,
' collections are lists, events are declared; nothing is drawn.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace DevExpress.XtraScheduler

    Public Enum SchedulerGroupType
        None
        [Date]
        Resource
    End Enum

End Namespace

Namespace DevExpress.Xpf.Scheduling

    <ContentProperty("Views")>
    Public Class SchedulerControl
        Inherits Control

        Public ReadOnly Property Views As New Collection(Of SchedulerViewBase)
        Public Property ActiveViewIndex As Integer
        Public Property AllowAppointmentDelete As Boolean
        Public Property AllowAppointmentResize As Boolean
        Public ReadOnly Property AppointmentItems As New Collection(Of AppointmentItem)
        Public Property GroupType As DevExpress.XtraScheduler.SchedulerGroupType
        Public ReadOnly Property LabelItems As New Collection(Of AppointmentLabelItem)
        Public ReadOnly Property ResourceItems As New Collection(Of ResourceItem)
        Public ReadOnly Property SelectedAppointments As New Collection(Of AppointmentItem)
        Public Property SelectedInterval As DateTimeRange
        Public Property SelectedResource As ResourceItem
        Public Property Start As Date
        Public ReadOnly Property StatusItems As New Collection(Of AppointmentStatusItem)

        ''' <summary>The view at ActiveViewIndex, or Nothing when the index is out of Views.</summary>
        Public ReadOnly Property ActiveView As SchedulerViewBase
            Get
                If ActiveViewIndex >= 0 AndAlso ActiveViewIndex < Views.Count Then Return Views(ActiveViewIndex)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' This stub never raises any of these events, so their handlers never run; the DevExpress
        ''' scheduler raises them as the user drags, drops, resizes or deletes appointments and
        ''' opens the appointment dialog.
        ''' </summary>
        Public Event AppointmentDrag As EventHandler(Of AppointmentItemDragDropEventArgs)
        Public Event AppointmentDrop As EventHandler(Of AppointmentItemDragDropEventArgs)
        Public Event AppointmentRemoved As EventHandler(Of AppointmentRemovedEventArgs)
        Public Event AppointmentResize As EventHandler(Of AppointmentItemResizeEventArgs)
        Public Event AppointmentWindowShowing As EventHandler(Of AppointmentWindowShowingEventArgs)
        Public Event DependencyPropertyChanged As DependencyPropertyChangedEventHandler
        Public Event VisibleIntervalsChanged As EventHandler(Of VisibleIntervalsChangedEventArgs)
    End Class

    ''' <summary>
    ''' This holds only Start and has no constructor, so every range here starts at Date's default
    ''' value; the DevExpress range also carries an End.
    ''' </summary>
    Public Structure DateTimeRange
        Public ReadOnly Property Start As Date
    End Structure

    ' Views

    Public Class SchedulerViewBase
        Inherits DependencyObject
    End Class

    Public Class DayView
        Inherits SchedulerViewBase
    End Class

    Public Class WorkWeekView
        Inherits SchedulerViewBase
    End Class

    Public Class WeekView
        Inherits SchedulerViewBase
    End Class

    Public Class MonthView
        Inherits SchedulerViewBase
    End Class

    Public Class TimelineView
        Inherits SchedulerViewBase

        Public Property IntervalCount As Integer
        Public ReadOnly Property TimeScales As New TimeScaleCollection
    End Class

    Public Class TimeScaleCollection
        Inherits Collection(Of TimeScale)
    End Class

    Public Class TimeScale
    End Class

    Public Class TimeScaleYear
        Inherits TimeScale
    End Class

    Public Class TimeScaleDay
        Inherits TimeScale
    End Class

    Public Class TimeScaleWorkDay
        Inherits TimeScale
    End Class

    Public Class TimeScaleHour
        Inherits TimeScale
    End Class

    Public Class TimeScaleWorkHour
        Inherits TimeScale
    End Class

    ' Items

    ''' <summary>Extra values of an appointment by name; a name never set reads Nothing.</summary>
    Public Class CustomFieldCollection
        Private ReadOnly _Valores As New Dictionary(Of String, Object)

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                _Valores.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                _Valores(name) = value
            End Set
        End Property

        Friend Sub CopyFrom(other As CustomFieldCollection)
            _Valores.Clear()
            For Each kv In other._Valores
                _Valores(kv.Key) = kv.Value
            Next
        End Sub
    End Class

    Public Class AppointmentItem
        Public Property AllDay As Boolean
        Public ReadOnly Property CustomFields As New CustomFieldCollection
        Public Property Description As String
        Public Property [End] As Date
        Public Property Id As Object
        Public Property LabelId As Object
        Public Property ResourceId As Object
        Public Property Start As Date
        Public Property StatusId As Object
        Public Property Subject As String

        ''' <summary>Copies every value of the other appointment into this one.</summary>
        Public Sub Assign(other As AppointmentItem)
            AllDay = other.AllDay
            CustomFields.CopyFrom(other.CustomFields)
            Description = other.Description
            [End] = other.End
            Id = other.Id
            LabelId = other.LabelId
            ResourceId = other.ResourceId
            Start = other.Start
            StatusId = other.StatusId
            Subject = other.Subject
        End Sub
    End Class

    Public Class AppointmentLabelItem
        Public Property Caption As String
        Public Property Color As Color
        Public Property Id As Object
    End Class

    Public Class AppointmentStatusItem
        Public Property Brush As Brush
        Public Property Caption As String
        Public Property Id As Object
    End Class

    Public Class ResourceItem
        Public Property Caption As String
        Public Property Id As Object
    End Class

    Public Class AppointmentDragResizeViewModel
        Public Property AllDay As Boolean
        Public ReadOnly Property CustomFields As New CustomFieldCollection
        Public Property [End] As Date
        Public Property Resource As ResourceItem
        Public Property Start As Date
    End Class

    ' Event arguments

    Public Class AppointmentItemDragDropEventArgs
        Inherits EventArgs

        Public Property Allow As Boolean
        Public ReadOnly Property ViewModels As New Collection(Of AppointmentDragResizeViewModel)
    End Class

    Public Class AppointmentItemResizeEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' This is never set, so it always reads Nothing, where the DevExpress event passes the
        ''' appointment being resized.
        ''' </summary>
        Public ReadOnly Property ViewModel As AppointmentDragResizeViewModel
    End Class

    Public Class AppointmentRemovedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Appointments As New Collection(Of AppointmentItem)
    End Class

    Public Class AppointmentWindowShowingEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' This is never set, so it always reads Nothing, where DevExpress passes the appointment
        ''' whose dialog is opening.
        ''' </summary>
        Public ReadOnly Property Appointment As AppointmentItem
        Public Property Cancel As Boolean
    End Class

    Public Class VisibleIntervalsChangedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Lets a date navigator follow the scheduler set in Scheduler.</summary>
    Public Class SchedulerDateNavigatorStateProvider
        Inherits DependencyObject

        Public Shared ReadOnly SchedulerProperty As DependencyProperty =
            DependencyProperty.Register("Scheduler", GetType(SchedulerControl), GetType(SchedulerDateNavigatorStateProvider))

        Public Property Scheduler As SchedulerControl
            Get
                Return GetValue(SchedulerProperty)
            End Get
            Set(value As SchedulerControl)
                SetValue(SchedulerProperty, value)
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.Xpf.Scheduling.Panels

    Public Class DayCellsDecorationPanel
        Inherits Panel
    End Class

End Namespace

Namespace DevExpress.Xpf.Scheduling.Visual

    Public Class DayCellControl
        Inherits Control
    End Class

    Public Class TimelineCellControl
        Inherits Control
    End Class

End Namespace

Namespace DevExpress.Xpf.Scheduling.VisualData

    Public Class DayCellViewModel
        Public Property Interval As DevExpress.Xpf.Scheduling.DateTimeRange
        Public Property Resource As DevExpress.Xpf.Scheduling.ResourceItem
    End Class

    Public Class TimelineCellViewModel
        Public Property Interval As DevExpress.Xpf.Scheduling.DateTimeRange
        Public Property Resource As DevExpress.Xpf.Scheduling.ResourceItem
    End Class

End Namespace
