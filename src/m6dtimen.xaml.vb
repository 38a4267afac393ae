' Wraps a DevExpress range control (tn) and its calendar client (cc) as a time navigator whose
' levels and captions come from a "·"-separated Params string. A caller sets Params and then calls
' Mostrar, which turns the "|"-separated Levels field into interval factories handed to cc.
' Value-change hooks on tn's selection and on cc's current factory run SelectedRangeChanged and
' SelectedIntervalChanged. Those handlers update the header captions and raise this control's two
' events. _Level is the index of the factory cc shows, shared by those handlers and the Fin
' setter, and it stays -1 until cc reports a factory that is in the list.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors.RangeControl

Public Class m6DTimeN

    ' AccionesChanged: Colección de métodos que ejecutará el evento "Changed"
    Public AccionesChanged As New Collection

    ' m6DTimeN_Changed: Evento que se dispara al cambiar un módulo de m6Table
    Public Event m6DTimeN_Changed(ByVal sender As Object, ByVal dInicio As Date, ByVal dFin As Date, ByVal sLevel As String)
    Public Event m6DTimeN_LevelChanged(ByVal sender As Object, ByVal sLevel As String)

    ' Tipo de Nivel
    Private ReadOnly _Levels As New ObservableCollection(Of IntervalFactory)
    ''' <summary>
    ''' Parallel to _Levels: entry i is the DateInterval unit that Fin adds for factory i. Mostrar
    ''' always fills and clears both lists together, which keeps their indexes aligned.
    ''' </summary>
    Private ReadOnly _LevelsU As New List(Of DateInterval)
    Private _Level As Integer = -1

    '------------------------------OK-
    ' Inicio:  Punto de inicio del control temporal
    Public Property Inicio As Date
        Get
            Return tn.RangeStart
        End Get
        Set(value As Date)
            tn.RangeStart = value
        End Set
    End Property

    '------------------------------OK-
    ' Fin: Fin del control temporal
    Public Property Fin As Date
        Get
            Return tn.RangeEnd
        End Get
        Set(value As Date)
            ' Stores the end one unit of the current level past the given date. For example, at
            ' Day level a value of 5 Jan becomes 6 Jan 00:00, so reading Fin back returns 6 Jan.
            ' While _Level is still -1 the list lookup throws. The setter then replays the
            ' selection so the captions and the Changed event follow.
            tn.RangeEnd = DateAdd(_LevelsU(_Level), 1, value)
            Actualizar()
        End Set
    End Property

    '------------------------------OK-
    ' Level: Propiedad para seleccionar un determinado Nivel
    Private WriteOnly Property Level As Integer
        Set(ByVal value As Integer)
            ' Out-of-range values are ignored, including the -1 that IndexOf returns for an
            ' unknown factory, so _Level keeps its previous index.
            If value >= 0 And value < _Levels.Count Then _Level = value
        End Set
    End Property

    ' Levels
    Public Enum eParámetros
        Control
        Levels
        Inicial
    End Enum

    Private _AParams() As String
    Private _Params As String
    Default Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            ' Missing trailing fields read as an empty string instead of throwing.
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            ' The constructor's default is "m6DTimeN" followed only by empty fields, so Levels and
            ' Inicial read as empty until a caller sets Params.
            _AParams = value.Split("·")
        End Set
    End Property

    Private _LinkDB As String = ""
    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    '------------------------------OK-
    ' Texto: Texto de la cabecera
    Public Property Texto As String
        Get
            Return HeaderTn.tb.Text
        End Get
        Set(ByVal value As String)
            HeaderTn.tb.Text = value
        End Set
    End Property

    Public Property SubTexto As String
        Get
            Return HeaderTn.tbS.Text
        End Get
        Set(ByVal value As String)
            HeaderTn.tbS.Text = value
        End Set
    End Property

    '------------------------------OK-
    ' New: Constructor del Control
    Public Sub New()
        InitializeComponent()
        SurroundingSub()
        Params = "m6DTimeN····················"
    End Sub

    '------------------------------OK-
    ' SelectedIntervalChanged-> _Interval
    Private Sub SelectedIntervalChanged(ByVal sender As Object, ByVal e As EventArgs)
        Level = _Levels.IndexOf(cc.ItemIntervalFactory)
        ' This exit fires only while _Level is still -1. Once a level has been accepted, an
        ' unrecognised factory leaves the old index in place and execution continues.
        If _Level < 0 Then Exit Sub
        ' Relies on ToString giving the namespace-qualified type name.
        ' "DevExpress.Xpf.Editors.RangeControl.DayIntervalFactory" splits into five parts, part 4
        ' is "DayIntervalFactory", and removing the suffix leaves "Day".
        Dim sLevel = cc.ItemIntervalFactory.ToString.Split(".")(4).Replace("IntervalFactory", "")
        HeaderTn.Texto = sLevel
        RaiseEvent m6DTimeN_LevelChanged(Me, sLevel)
    End Sub

    '------------------------------OK-
    ' SelectedRangeChanged
    Private Sub SelectedRangeChanged(ByVal sender As Object, ByVal e As EventArgs)
        Level = _Levels.IndexOf(cc.ItemIntervalFactory)
        If _Level < 0 Then Exit Sub
        Dim sLevel = cc.ItemIntervalFactory.ToString.Split(".")(4).Replace("IntervalFactory", "")
        Dim dInicio As Date = tn.SelectionRangeStart
        Dim dFin As Date
        ' An absent selection end is treated as a zero-length selection at the start.
        If IsNothing(tn.SelectionRangeEnd) Then
            dFin = dInicio
        Else
            dFin = tn.SelectionRangeEnd
        End If

        ' The branch is chosen from the whole configured Levels list, not from the level currently
        ' shown. Both arms of this branch produce the same "start » end" text.
        If AParams(eParámetros.Levels).Contains("Second") Then
            If dInicio.Equals(dFin) Then
                SubTexto = dInicio.ToString & " » " & dFin.ToString
            Else
                SubTexto = dInicio.ToString & " » " & dFin.ToString
            End If
        ElseIf AParams(eParámetros.Levels).Contains("Hour") Then
            ' The end is exclusive, so one second is taken off before display: a 10:00 to 11:00
            ' selection shows its end as 10:59:59. A start equal to that adjusted end is shown
            ' alone.
            If dInicio.ToString = DateAdd(DateInterval.Second, -1, dFin).ToString Then
                SubTexto = dInicio.ToString
            Else
                SubTexto = dInicio.ToString & " » " & DateAdd(DateInterval.Second, -1, dFin).ToString
            End If
        ElseIf AParams(eParámetros.Levels).Contains("Minute") Then
            If dInicio.ToString = DateAdd(DateInterval.Second, -1, dFin).ToString Then
                SubTexto = dInicio.ToString
            Else
                SubTexto = dInicio.ToString & " » " & DateAdd(DateInterval.Second, -1, dFin).ToString
            End If
        Else
            ' Compares short dates only. For example, 5 Jan 00:00 to 6 Jan 00:00 gives an adjusted
            ' end of 5 Jan 23:59:59, whose short date matches the start, so the caption is the
            ' single date.
            If dInicio.ToShortDateString = DateAdd(DateInterval.Second, -1, dFin).ToShortDateString Then
                SubTexto = dInicio.ToShortDateString
            Else
                SubTexto = dInicio.ToShortDateString & " » " & DateAdd(DateInterval.Second, -1, dFin).ToShortDateString
            End If
        End If

        ' Listeners receive the unadjusted exclusive end, not the minus-one-second value shown in
        ' SubTexto.
        RaiseEvent m6DTimeN_Changed(Me, dInicio, dFin, sLevel)
    End Sub

    Private Sub cc_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cc.SizeChanged
        ' Marks the change handled whenever either dimension is zero or less, which stops that
        ' SizeChanged from routing further.
        e.Handled = e.NewSize.Width <= 0 Or e.NewSize.Height <= 0
    End Sub
    Private Sub tn_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles tn.SizeChanged
        e.Handled = e.NewSize.Width <= 0 Or e.NewSize.Height <= 0
    End Sub

    '------------------------------OK-
    ' Actualizar:  Actualiza la visualización del calendario
    Public Sub Actualizar()
        ' Feeds the current selection through the same handler the range control triggers, so
        ' SubTexto is refreshed and m6DTimeN_Changed is raised even when nothing changed.
        SelectedRangeChanged(tn, Nothing)
    End Sub

    '------------------------------OK-
    ' Mostrar:  Actualiza la visualización del calendario
    Public Sub Mostrar()
        tn.Cursor = Cursors.Hand

        ' Levels: Crea las Tablas de Niveles x de Días/Meses/Años/...
        _Levels.Clear()
        _LevelsU.Clear()
        cc.IntervalFactories.Clear()

        ' Names that match no Select Case label, and also "Decade" and "Week", leave the factory
        ' Nothing and are dropped.
        Dim C = AParams(eParámetros.Levels).Split("|")

        For Each _C In C
            ' The first pass adds every level except the one named by Inicial, in Levels order,
            ' and the second loop appends the initial level last. For example, "Year|Month|Day"
            ' with Inicial "Month" gives Year, Day, Month.
            If _C <> AParams(eParámetros.Inicial) Then

                Dim _Level As IntervalFactory = Nothing
                Dim _LevelU As DateInterval = DateInterval.Year

                Select Case _C
                    Case "Decade"
                        _Level = Nothing
                        _LevelU = DateInterval.Year
                    Case "Year"
                        _Level = New YearIntervalFactory
                        _LevelU = DateInterval.Year
                    Case "Quarter"
                        _Level = New QuarterIntervalFactory
                        _LevelU = DateInterval.Month
                    Case "Month"
                        _Level = New MonthIntervalFactory
                        _LevelU = DateInterval.Month
                    Case "Week"
                        _Level = Nothing
                        _LevelU = DateInterval.Year
                    Case "Day"
                        _Level = New DayIntervalFactory
                        _LevelU = DateInterval.Day
                    Case "Hour"
                        _Level = New HourIntervalFactory
                        _LevelU = DateInterval.Hour
                    Case "Minute"
                        _Level = New MinuteIntervalFactory
                        _LevelU = DateInterval.Minute
                    Case "Second"
                        _Level = New SecondIntervalFactory
                        _LevelU = DateInterval.Second
                End Select
                If Not IsNothing(_Level) Then
                    _Levels.Add(_Level)
                    _LevelsU.Add(_LevelU)
                End If
            End If
        Next

        For Each _C In AParams(eParámetros.Levels).Split("|")
            If _C = AParams(eParámetros.Inicial) Then
                Dim _Level As IntervalFactory = Nothing
                Dim _LevelU As DateInterval = DateInterval.Year

                Select Case _C
                    Case "Decade"
                        _Level = Nothing
                        _LevelU = DateInterval.Year
                    Case "Year"
                        _Level = New YearIntervalFactory
                        _LevelU = DateInterval.Year
                    Case "Quarter"
                        _Level = New QuarterIntervalFactory
                        _LevelU = DateInterval.Month
                    Case "Month"
                        _Level = New MonthIntervalFactory
                        _LevelU = DateInterval.Month
                    Case "Week"
                        _Level = Nothing
                        _LevelU = DateInterval.Year
                    Case "Day"
                        _Level = New DayIntervalFactory
                        _LevelU = DateInterval.Day
                    Case "Hour"
                        _Level = New HourIntervalFactory
                        _LevelU = DateInterval.Hour
                    Case "Minute"
                        _Level = New MinuteIntervalFactory
                        _LevelU = DateInterval.Minute
                    Case "Second"
                        _Level = New SecondIntervalFactory
                        _LevelU = DateInterval.Second
                End Select
                If Not IsNothing(_Level) Then
                    _Levels.Add(_Level)
                    _LevelsU.Add(_LevelU)
                End If
            End If
        Next
        ' cc receives this control's own collection. After the first call both refer to one
        ' collection, so the Clear calls above empty it for both.
        cc.IntervalFactories = _Levels
    End Sub

    ''' <summary>
    ''' Subscribes to value changes of tn's selection start and end and of cc's interval factory.
    ''' Each descriptor keeps the handler until RemoveValueChanged is called with the same pair.
    ''' </summary>
    Private Sub SurroundingSub()
        Dim d As System.ComponentModel.DependencyPropertyDescriptor

        d = DependencyPropertyDescriptor.FromProperty(RangeControl.SelectionRangeStartProperty, GetType(RangeControl))
        If d IsNot Nothing Then d.AddValueChanged(tn, AddressOf SelectedRangeChanged)

        d = DependencyPropertyDescriptor.FromProperty(RangeControl.SelectionRangeEndProperty, GetType(RangeControl))
        If d IsNot Nothing Then d.AddValueChanged(tn, AddressOf SelectedRangeChanged)

        d = DependencyPropertyDescriptor.FromProperty(CalendarClient.ItemIntervalFactoryProperty, GetType(CalendarClient))
        If d IsNot Nothing Then d.AddValueChanged(cc, AddressOf SelectedIntervalChanged)

    End Sub

    Private Sub QuitarHandlers()
        Dim d As System.ComponentModel.DependencyPropertyDescriptor

        d = DependencyPropertyDescriptor.FromProperty(RangeControl.SelectionRangeStartProperty, GetType(RangeControl))
        If d IsNot Nothing Then d.RemoveValueChanged(tn, AddressOf SelectedRangeChanged)

        d = DependencyPropertyDescriptor.FromProperty(RangeControl.SelectionRangeEndProperty, GetType(RangeControl))
        If d IsNot Nothing Then d.RemoveValueChanged(tn, AddressOf SelectedRangeChanged)

        d = DependencyPropertyDescriptor.FromProperty(CalendarClient.ItemIntervalFactoryProperty, GetType(CalendarClient))
        If d IsNot Nothing Then d.RemoveValueChanged(cc, AddressOf SelectedIntervalChanged)
    End Sub

    Private Sub m6DTimeN_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The constructor has already subscribed, and a control can be loaded again after
        ' unloading. Removing first keeps exactly one subscription per property.
        QuitarHandlers()
        SurroundingSub()
    End Sub

    Private Sub m6DTimeN_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        QuitarHandlers()
    End Sub
End Class
