' Stand-in for the DevExpress WPF range control (DevExpress.Xpf.Editors.RangeControl): the range control, its calendar client and the interval factories that src/ uses; they hold their ranges and draw nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace DevExpress.Xpf.Editors.RangeControl

    <ContentProperty("Client")>
    Public Class RangeControl
        Inherits Control

        Public Shared ReadOnly SelectionRangeStartProperty As DependencyProperty =
            DependencyProperty.Register("SelectionRangeStart", GetType(Object), GetType(RangeControl))
        Public Shared ReadOnly SelectionRangeEndProperty As DependencyProperty =
            DependencyProperty.Register("SelectionRangeEnd", GetType(Object), GetType(RangeControl))

        ''' <summary>
        ''' These are plain properties here, unlike the dependency properties of the DevExpress
        ''' range control, so a XAML binding on Client, RangeStart or RangeEnd throws when the
        ''' markup loads; the two selection properties below are registered and do bind.
        ''' </summary>
        Public Property Client As Object
        Public Property RangeStart As Object
        Public Property RangeEnd As Object

        Public Property SelectionRangeStart As Object
            Get
                Return GetValue(SelectionRangeStartProperty)
            End Get
            Set(value As Object)
                SetValue(SelectionRangeStartProperty, value)
            End Set
        End Property

        Public Property SelectionRangeEnd As Object
            Get
                Return GetValue(SelectionRangeEndProperty)
            End Get
            Set(value As Object)
                SetValue(SelectionRangeEndProperty, value)
            End Set
        End Property
    End Class

    Public Class CalendarClient
        Inherits Control

        Public Shared ReadOnly ItemIntervalFactoryProperty As DependencyProperty =
            DependencyProperty.Register("ItemIntervalFactory", GetType(IntervalFactory), GetType(CalendarClient))

        Public Property IntervalFactories As New ObservableCollection(Of IntervalFactory)

        Public Property ItemIntervalFactory As IntervalFactory
            Get
                Return CType(GetValue(ItemIntervalFactoryProperty), IntervalFactory)
            End Get
            Set(value As IntervalFactory)
                SetValue(ItemIntervalFactoryProperty, value)
            End Set
        End Property
    End Class

    Public MustInherit Class IntervalFactory
    End Class

    Public Class YearIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class QuarterIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class MonthIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class DayIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class HourIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class MinuteIntervalFactory
        Inherits IntervalFactory
    End Class

    Public Class SecondIntervalFactory
        Inherits IntervalFactory
    End Class

End Namespace
