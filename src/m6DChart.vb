' Wraps a DevExpress chart or tree map whose kind and options come from a single "·"-separated
' parameter string. It builds the control, feeds it a DataTable and turns double clicks or
' tree-map selections into a filter value. Params must be assigned first, because Genera, Table
' and Acotar all read it through aParams. Click actions (AccionesClick, LinkForm) must be in place
' before Genera, which attaches click handlers only when that collection is non-empty. AddSerie
' should run before Table is set, because the first series supplies the value and colour columns
' Acotar needs to trim the data. The chosen filter is stored in Panel.Subtítulo, with "*" meaning
' nothing selected, and is reported through the m6DChart_Click event.
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.TreeMap

Public Class m6DChart

    ''' <summary>
    ''' Raised after a chart double click or a tree-map selection change, carrying the new
    ''' Panel.Subtítulo value: the chosen argument or label, or "*" when the selection was cleared.
    ''' </summary>
    Public Event m6DChart_Click(sender As Object, sPoint As String)

    ''' <summary>
    ''' Keyed collection of click actions. Genera attaches click handlers only when it holds at
    ''' least one entry, and LinkForm adds or removes the entry keyed "M6LNK".
    ''' </summary>
    Public AccionesClick As New Collection

    ''' <summary>
    ''' Every series passed to AddSerie, in order; only the first one decides YPV.
    ''' </summary>
    Private ReadOnly Series As New List(Of Series)
    ''' <summary>
    ''' Value and colour column names taken from the first series, plus the running total that
    ''' Acotar builds. While this is Nothing, Acotar returns tables untrimmed.
    ''' </summary>
    Private YPV As YPathValue = Nothing

    ''' <summary>
    ''' Params split on "·". It stays Nothing until Params is set, so reading aParams before that
    ''' throws.
    ''' </summary>
    Private saParams() As String
    Private sParams As String = ""

    Private sLinkDB As String = ""

    Private m6DTimeN As m6DTimeN = Nothing

    Public WriteOnly Property Table As DataTable
        Set(value As DataTable)
            ' For Tipo "1" and "2" the table goes through Acotar first, while "3" and "4" bind it
            ' unchanged. Tipo "5" binds it to the tree map's adapter, which must be the
            ' TreeMapFlatDataAdapter created by Genera. Any other type discards the table.
            Select Case aParams(eParámetros.Tipo)
                Case "1", "2"
                    If Not IsNothing(ucChart.SelectedItems) Then
                        If ucChart.SelectedItems.Count > 0 Then
                            Chart_Click(ucChart, Nothing)
                        End If
                    End If
                    ucChart.DataSource = Acotar(value)
                Case "3", "4"
                    ucChart.DataSource = value
                Case "5"
                    CType(ucTreeMap.DataAdapter, TreeMapFlatDataAdapter).DataSource = value
                Case Else
                    Exit Property
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Default property, so an instance can be indexed directly with an eParámetros value. A
    ''' position beyond the split array yields "" instead of failing, and values are trimmed. For
    ''' example, with Params = "A·B· 1 ", aParams(Tipo) is "1" and aParams(Elementos) is "".
    ''' </summary>
    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            If saParams.GetLength(0) > Indice Then
                Return saParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Fields are positional, in eParámetros order, so an empty field between two separators still
    ''' keeps the later fields at their positions.
    ''' </summary>
    Public Property Params As String
        Set(value As String)
            sParams = value
            saParams = value.Split(CType("·", Char))
        End Set
        Get
            Return sParams
        End Get
    End Property
    Public Property LinkDB As String
        Get
            Return sLinkDB
        End Get
        Set(value As String)
            sLinkDB = value
        End Set
    End Property
    Public Property DTimeN As m6DTimeN
        Get
            Return m6DTimeN
        End Get
        Set(value As m6DTimeN)
            m6DTimeN = value
        End Set
    End Property
    ''' <summary>
    ''' Handlers for this control are attached by Genera with AddHandler.
    ''' </summary>
    WithEvents ucChart As ChartControl = Nothing
    Public Property Chart As ChartControl
        Get
            Return ucChart
        End Get
        Set(value As ChartControl)
            ucChart = value
        End Set
    End Property
    Private ucTreeMap As TreeMapControl = Nothing
    Public Property TreeMap As TreeMapControl
        Get
            Return ucTreeMap
        End Get
        Set(value As TreeMapControl)
            ucTreeMap = value
        End Set
    End Property

    Private lVarSet As Boolean

    Public Property VarSet As Boolean
        Set(value As Boolean)
            lVarSet = value
        End Set
        Get
            Return lVarSet
        End Get
    End Property

    ''' <summary>
    ''' Column whose values split the data into series. When it is set, AddSerie binds
    ''' SeriesDataMember instead of adding the series itself.
    ''' </summary>
    Private sSeriePath As String = ""

    Public Property SeriePath As String
        Get
            Return sSeriePath
        End Get
        Set(value As String)
            sSeriePath = value
        End Set
    End Property

    Private nLinkForm As Integer = 0

    ''' <summary>
    ''' Zero removes the "M6LNK" action, and a new non-zero value adds it once, keyed by its code so
    ''' Contains and Remove can find it. Setting the same non-zero value again changes nothing. Set
    ''' this before Genera, because Genera checks AccionesClick.Count when deciding whether to wire
    ''' clicks.
    ''' </summary>
    Public Property LinkForm As Integer
        Set(value As Integer)
            If value = 0 Then
                nLinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            ElseIf value <> nLinkForm Then
                nLinkForm = value
                If Not AccionesClick.Contains("M6LNK") Then AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
            End If
        End Set
        Get
            Return nLinkForm
        End Get
    End Property

    ''' <summary>
    ''' Panel whose Subtítulo holds the current selection. Both click handlers read and write it, so
    ''' it must be assigned before the user can click.
    ''' </summary>
    Private _Panel As m6DPanel = Nothing
    Public Property Panel As m6DPanel
        Get
            Return _Panel
        End Get
        Set(value As m6DPanel)
            _Panel = value
        End Set
    End Property

    ''' <summary>
    ''' An empty selection clears the filter to "*"; otherwise the first column of the first
    ''' selected row becomes the filter. This assumes the bound items are DataRowView rows from a
    ''' DataTable. Any exception, such as a failed cast, is swallowed and no event is raised.
    ''' </summary>
    Private Sub Bloque_Click(sender As Object, e As TreeMapSelectionChangedEventArgs)
        If Not IsNothing(e) Then
            Try
                If e.Selection.Count = 0 Then
                    _Panel.Subtítulo = "*"
                Else
                    _Panel.Subtítulo = CType(e.Selection(0), DataRowView).Row.Item(0).ToString
                End If
                RaiseEvent m6DChart_Click(Me, _Panel.Subtítulo)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Toggles the filter. A hit test at the mouse position finds the series point, and its trimmed
    ''' argument replaces Panel.Subtítulo unless it already equals it, in which case the filter
    ''' resets to "*". Example: with Subtítulo "*", double-clicking "Norte" sets "Norte"; doing it
    ''' again, or double-clicking empty space, sets "*". A Nothing event argument makes the call do
    ''' nothing.
    ''' </summary>
    Private Sub Chart_Click(sender As Object, e As MouseButtonEventArgs)

        If Not IsNothing(e) Then
            Dim chart As ChartControl = DirectCast(sender, ChartControl)
            Dim ChartHit As ChartHitInfo
            Dim sArgumento As String
            Try
                ChartHit = chart.CalcHitInfo(e.GetPosition(chart))
                ' With no point under the cursor the current filter is reused, so the comparison
                ' below resets it to "*".
                If IsNothing(ChartHit.SeriesPoint) Then
                    sArgumento = _Panel.Subtítulo
                Else
                    sArgumento = ChartHit.SeriesPoint.Argument.Trim
                End If
                If sArgumento = _Panel.Subtítulo Then
                    _Panel.Subtítulo = "*"
                Else
                    _Panel.Subtítulo = sArgumento
                End If
            Catch ex As Exception
                ' Any hit-test failure also clears the filter.
                _Panel.Subtítulo = "*"
            End Try
            ' The chart's visual selection is cleared on each double click. The event is raised
            ' even when the filter value did not change, for example "*" followed by a click on
            ' empty space.
            chart.SelectedItem = Nothing
            RaiseEvent m6DChart_Click(Me, _Panel.Subtítulo)
        End If
    End Sub
    ''' <summary>
    ''' For a DateTime X column on a 2D XY diagram, switches the X axis to a continuous date-time
    ''' scale aligned to minutes. Trimming happens only when Elementos is a positive number, the
    ''' table has rows and YPV is set. In that case it returns a new table with the same columns,
    ''' holding the Elementos largest rows by the value column plus one "..." row with the sum of
    ''' the rest. Otherwise the input table is returned as it is.
    ''' </summary>
    Private Function Acotar(dt As DataTable) As DataTable
        Dim CDTSO As ContinuousDateTimeScaleOptions

        If Not IsNothing(ucChart) And Not IsNothing(dt) Then
            ' The axis setting happens before the trimming checks, so it applies even when the
            ' table is returned untrimmed.
            If dt.Columns(aParams(eParámetros.XPath)).DataType.Name = "DateTime" Then
                If TypeOf ucChart.Diagram Is XYDiagram2D Then
                    Dim Diagram As XYDiagram2D = DirectCast(ucChart.Diagram, XYDiagram2D)
                    CDTSO = New ContinuousDateTimeScaleOptions
                    CDTSO.AutoGrid = False
                    CDTSO.GridAlignment = DateTimeGridAlignment.Minute
                    Diagram.ActualAxisX.DateTimeScaleOptions = CDTSO
                End If
            End If
        End If

        ' IsNumeric("") is False, so a missing Elementos field skips trimming.
        If Not IsNumeric(aParams(eParámetros.Elementos)) Or IsNothing(YPV) Or IsNothing(dt) Then
            Return dt
        End If

        If CType(aParams(eParámetros.Elementos), Integer) > 0 Then
            If dt.Rows.Count > 0 Then
                Dim datos As DataView = dt.DefaultView
                Dim acotada As New DataTable
                Dim nRows = CType(aParams(eParámetros.Elementos), Integer)
                Dim Sumatorio As Boolean = False

                For Each x In dt.Columns
                    acotada.Columns.Add(CType(x, DataColumn).ColumnName, CType(x, DataColumn).DataType)
                Next

                ' Sorting goes through dt.DefaultView, so the caller's table keeps this descending
                ' sort afterwards.
                datos.Sort = YPV.YPath & " DESC"

                ' Reset here because the same YPathValue object is reused for every table
                ' assigned.
                YPV.Value = 0
                For index As Integer = 0 To datos.Count - 1
                    ' Rows 0 through nRows - 1 are copied and the rest are summed. With Elementos = 5
                    ' and 10 rows, rows 0 to 4 (five rows) are kept and rows 5 to 9 go into the
                    ' "..." row.
                    If index >= nRows Then
                        Sumatorio = True
                        YPV.Value += CType(datos(index)(YPV.YPath), Double)
                    Else
                        Dim nwR = acotada.NewRow
                        For Each x In acotada.Columns
                            nwR(CType(x, DataColumn).ColumnName) = datos(index)(CType(x, DataColumn).ColumnName)
                        Next
                        acotada.Rows.Add(nwR)
                    End If
                Next
                ' Example: values 50, 40, 30, 20, 10 with Elementos 3 keep 50, 40, 30 and add a
                ' "..." row of 30. With 3 rows or fewer nothing is summed and no extra row is
                ' added.
                If Sumatorio Then
                    Dim nwR = acotada.NewRow

                    For Each x In acotada.Columns
                        ' Columns other than the X, value and colour columns stay DBNull in the
                        ' summary row.
                        nwR(CType(x, DataColumn).ColumnName) = DBNull.Value
                    Next

                    nwR(aParams(eParámetros.XPath)) = "..."
                    ' The total is written as a string, and the row converts it to the value
                    ' column's type when storing it.
                    nwR(YPV.YPath) = CType(YPV.Value, String)
                    If Not String.IsNullOrEmpty(YPV.ColorPath) Then
                        ' Set only when the first series has a colour column.
                        nwR(YPV.ColorPath) = "White"
                    End If
                    acotada.Rows.Add(nwR)
                End If
                Return acotada
            Else
                Return dt
            End If
        Else
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Without SeriePath the series is added to the diagram directly. With SeriePath the chart
    ''' instead generates series from that column's values, and the first series added becomes the
    ''' template those generated series copy.
    ''' </summary>
    Public Sub AddSerie(sr As Series)
        If Not IsNothing(ucChart) Then
            If String.IsNullOrEmpty(sSeriePath) Then
                ucChart.Diagram.Series.Add(sr)
            Else
                ucChart.Diagram.SeriesDataMember = sSeriePath
            End If
            ' Runs for every series added. Rotated charts hide X-axis labels, and Y labels are
            ' shown as whole numbers with group separators.
            If TypeOf ucChart.Diagram Is XYDiagram2D Then
                Dim Diagr As XYDiagram2D = DirectCast(ucChart.Diagram, XYDiagram2D)
                If Diagr.Rotated Then
                    Diagr.ActualAxisX.ActualLabel.Visible = False
                End If
                Diagr.ActualAxisY.ActualLabel.TextPattern = "{V:N0}"
            End If
        End If
        Series.Add(sr)
        ' Only the first series sets YPV and the template; later series are just listed. TypeOf
        ' also matches derived types, so the first matching branch wins and a derived type must be
        ' tested before its base. A series type not listed here leaves YPV Nothing, and Acotar
        ' then never trims.
        If Series.Count = 1 Then
            If TypeOf sr Is AreaSeries3D Then
                YPV = New YPathValue(CType(sr, AreaSeries3D).ValueDataMember, CType(sr, AreaSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaSeries3D)
                End If
            ElseIf TypeOf sr Is AreaStackedSeries3D Then
                YPV = New YPathValue(CType(sr, AreaStackedSeries3D).ValueDataMember, CType(sr, AreaStackedSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaStackedSeries3D)
                End If
            ElseIf TypeOf sr Is AreaFullStackedSeries3D Then
                YPV = New YPathValue(CType(sr, AreaFullStackedSeries3D).ValueDataMember, CType(sr, AreaFullStackedSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaFullStackedSeries3D)
                End If
            ElseIf TypeOf sr Is AreaStepSeries2D Then
                YPV = New YPathValue(CType(sr, AreaStepSeries2D).ValueDataMember, CType(sr, AreaStepSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaStepSeries2D)
                End If
            ElseIf TypeOf sr Is AreaStepStackedSeries2D Then
                YPV = New YPathValue(CType(sr, AreaStepStackedSeries2D).ValueDataMember, CType(sr, AreaStepStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaStepStackedSeries2D)
                End If
            ElseIf TypeOf sr Is AreaStepFullStackedSeries2D Then
                YPV = New YPathValue(CType(sr, AreaStepFullStackedSeries2D).ValueDataMember, CType(sr, AreaStepFullStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaStepFullStackedSeries2D)
                End If
            ElseIf TypeOf sr Is AreaSeries2D Then
                YPV = New YPathValue(CType(sr, AreaSeries2D).ValueDataMember, CType(sr, AreaSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaSeries2D)
                End If
            ElseIf TypeOf sr Is AreaStackedSeries2D Then
                YPV = New YPathValue(CType(sr, AreaStackedSeries2D).ValueDataMember, CType(sr, AreaStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaStackedSeries2D)
                End If
            ElseIf TypeOf sr Is AreaFullStackedSeries2D Then
                YPV = New YPathValue(CType(sr, AreaFullStackedSeries2D).ValueDataMember, CType(sr, AreaFullStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, AreaFullStackedSeries2D)
                End If
            ElseIf TypeOf sr Is BubbleSeries3D Then
                YPV = New YPathValue(CType(sr, BubbleSeries3D).ValueDataMember, CType(sr, BubbleSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BubbleSeries3D)
                End If
            ElseIf TypeOf sr Is BubbleSeries2D Then
                YPV = New YPathValue(CType(sr, BubbleSeries2D).ValueDataMember, CType(sr, BubbleSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BubbleSeries2D)
                End If
            ElseIf TypeOf sr Is BarSideBySideSeries3D Then
                YPV = New YPathValue(CType(sr, BarSideBySideSeries3D).ValueDataMember, CType(sr, BarSideBySideSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BarSideBySideSeries3D)
                End If
            ElseIf TypeOf sr Is BarSideBySideSeries2D Then
                YPV = New YPathValue(CType(sr, BarSideBySideSeries2D).ValueDataMember, CType(sr, BarSideBySideSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BarSideBySideSeries2D)
                End If
            ElseIf TypeOf sr Is BarStackedSeries2D Then
                YPV = New YPathValue(CType(sr, BarStackedSeries2D).ValueDataMember, CType(sr, BarStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BarStackedSeries2D)
                End If
            ElseIf TypeOf sr Is BarFullStackedSeries2D Then
                YPV = New YPathValue(CType(sr, BarFullStackedSeries2D).ValueDataMember, CType(sr, BarFullStackedSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, BarFullStackedSeries2D)
                End If
            ElseIf TypeOf sr Is CandleStickSeries2D Then
                YPV = New YPathValue(CType(sr, CandleStickSeries2D).ValueDataMember, CType(sr, CandleStickSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, CandleStickSeries2D)
                End If
            ElseIf TypeOf sr Is StockSeries2D Then
                YPV = New YPathValue(CType(sr, StockSeries2D).ValueDataMember, CType(sr, StockSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, StockSeries2D)
                End If
            ElseIf TypeOf sr Is FunnelSeries2D Then
                YPV = New YPathValue(CType(sr, FunnelSeries2D).ValueDataMember, CType(sr, FunnelSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, FunnelSeries2D)
                End If
            ElseIf TypeOf sr Is LineStepSeries2D Then
                YPV = New YPathValue(CType(sr, LineStepSeries2D).ValueDataMember, CType(sr, LineStepSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, LineStepSeries2D)
                End If
            ElseIf TypeOf sr Is LineSeries2D Then
                YPV = New YPathValue(CType(sr, LineSeries2D).ValueDataMember, CType(sr, LineSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, LineSeries2D)
                End If
            ElseIf TypeOf sr Is PointSeries2D Then
                YPV = New YPathValue(CType(sr, PointSeries2D).ValueDataMember, CType(sr, PointSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, PointSeries2D)
                End If
            ElseIf TypeOf sr Is PieSeries3D Then
                YPV = New YPathValue(CType(sr, PieSeries3D).ValueDataMember, CType(sr, PieSeries3D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, PieSeries3D)
                End If
            ElseIf TypeOf sr Is PieSeries2D Then
                YPV = New YPathValue(CType(sr, PieSeries2D).ValueDataMember, CType(sr, PieSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, PieSeries2D)
                End If
            ElseIf TypeOf sr Is RadarAreaSeries2D Then
                YPV = New YPathValue(CType(sr, RadarAreaSeries2D).ValueDataMember, CType(sr, RadarAreaSeries2D).ColorDataMember)
                If Not String.IsNullOrEmpty(SeriePath) Then
                    ucChart.Diagram.SeriesTemplate = CType(sr, RadarAreaSeries2D)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the control for the current Tipo. "5" makes a single-selection tree map; every other
    ''' type makes a chart with a simple diagram, in 3D when D3 is "S". Click handlers are attached
    ''' only if AccionesClick already has entries, so adding actions after Genera wires nothing.
    ''' </summary>
    Public Sub Genera()
        Select Case aParams(eParámetros.Tipo)
            Case "5"
                Dim ucT As New TreeMapControl
                With ucT
                    ' BeginInit and EndInit bracket the setup, so the control applies all these
                    ' settings as one batch.
                    .BeginInit()
                    .Background = Nothing
                    .BorderBrush = Nothing
                    .Foreground = Nothing

                    .SelectionMode = DevExpress.Xpf.TreeMap.SelectionMode.Single
                    If AccionesClick.Count > 0 Then
                        AddHandler .SelectionChanged, AddressOf Bloque_Click
                    End If

                    Dim ucA As New TreeMapFlatDataAdapter
                    With ucA
                        ' With SubXPath, blocks are labelled by SubXPath and grouped by XPath.
                        ' Without it they are labelled by XPath alone, with no groups.
                        If Not String.IsNullOrEmpty(aParams(eParámetros.SubXPath)) Then
                            .LabelDataMember = aParams(eParámetros.SubXPath)
                            Dim ucTMGD As New TreeMapGroupDefinition
                            With ucTMGD
                                .GroupDataMember = aParams(eParámetros.XPath)
                            End With
                            .Groups.Add(ucTMGD)
                        Else
                            .LabelDataMember = aParams(eParámetros.XPath)
                        End If
                    End With
                    .DataAdapter = ucA
                    ' Tooltips appear only when PopUp is exactly "S"; D3 and Leyenda use the same
                    ' "S" test.
                    .ToolTipEnabled = aParams(eParámetros.PopUp) = "S"
                    .EndInit()
                End With
                ucTreeMap = ucT
            Case Else
                Dim uc As New ChartControl
                With uc
                    .BeginInit()
                    .Background = Nothing
                    .BorderBrush = Nothing
                    .Foreground = Nothing
                    .Palette = New PastelKitPalette
                    .SelectionMode = ElementSelectionMode.Single
                    .SeriesSelectionMode = SeriesSelectionMode.Series
                    If AccionesClick.Count > 0 Then
                        AddHandler .MouseDoubleClick, AddressOf Chart_Click
                    End If
                    If aParams(eParámetros.D3) = "S" Then
                        .Diagram = New SimpleDiagram3D
                        .IsManipulationEnabled = True
                    Else
                        .Diagram = New SimpleDiagram2D
                    End If

                    If aParams(eParámetros.Leyenda) = "S" Then
                        .Legend = New Legend() With {.HorizontalPosition = HorizontalPosition.LeftOutside}
                    End If

                    .EndInit()
                End With
                ' The new control replaces any previous ucChart, and handlers attached to the old
                ' one are not removed here.
                ucChart = uc
        End Select
    End Sub
    ''' <summary>
    ''' Only Tipo "6" stores the given m6DTimeN; other types ignore it and build nothing.
    ''' </summary>
    Public Sub Genera(tn As m6DTimeN)
        Select Case aParams(eParámetros.Tipo)
            Case "6"
                DTimeN = tn
        End Select
    End Sub
    ''' <summary>
    ''' Builds an XY chart for Tipo "1" only; any other type leaves the current control unchanged.
    ''' sRojo and sVerde, when numeric, become red and green constant lines on the Y axis, drawn in
    ''' front of the series. They apply only to the 2D diagram, so a 3D chart ignores them. Example:
    ''' sRojo "100" and sVerde "" draw just a red line at 100.
    ''' </summary>
    Public Sub Genera(sRojo As String, sVerde As String)
        Select Case aParams(eParámetros.Tipo)
            Case "1"
                Dim uc As New ChartControl
                With uc
                    .BeginInit()
                    .Background = Nothing
                    .BorderBrush = Nothing
                    .Foreground = Nothing
                    .Palette = New PastelKitPalette
                    .SelectionMode = ElementSelectionMode.Single
                    .SeriesSelectionMode = SeriesSelectionMode.Series
                    If AccionesClick.Count > 0 Then
                        AddHandler .MouseDoubleClick, AddressOf Chart_Click
                    End If
                    If aParams(eParámetros.D3) = "S" Then
                        Dim D3 As New XYDiagram3D
                        With D3
                            ' Lets the user rotate and zoom the 3D diagram at runtime.
                            .RuntimeRotation = True
                            .RuntimeZooming = True
                        End With
                        .Diagram = D3
                    Else
                        Dim Diagr As New XYDiagram2D
                        With Diagr
                            ' Any value other than "V", including an empty field, rotates the
                            ' diagram.
                            .Rotated = aParams(eParámetros.VerticalHorizontal) <> "V"
                            If IsNumeric(sRojo) Then
                                Dim CLine As New ConstantLine
                                With CLine
                                    .Brush = New SolidColorBrush(Colors.Red)
                                    ' Val reads the leading number with a period as decimal
                                    ' separator, whatever the culture.
                                    .Value = Val(sRojo)
                                End With
                                ' An AxisY is created when the new diagram has none, so the
                                ' lines are always added.
                                If IsNothing(.AxisY) Then .AxisY = New AxisY2D
                                If Not IsNothing(.AxisY) Then
                                    .AxisY.ConstantLinesInFront.Add(CLine)

                                End If
                            End If
                            If IsNumeric(sVerde) Then
                                Dim CLine As New ConstantLine
                                With CLine
                                    .Brush = New SolidColorBrush(Colors.Green)
                                    .Value = Val(sVerde)
                                End With
                                If IsNothing(.AxisY) Then .AxisY = New AxisY2D
                                If Not IsNothing(.AxisY) Then
                                    .AxisY.ConstantLinesInFront.Add(CLine)

                                End If
                            End If
                        End With
                        .Diagram = Diagr
                    End If

                    If aParams(eParámetros.Leyenda) = "S" Then
                        Dim LG As New Legend
                        With LG
                            .HorizontalPosition = HorizontalPosition.LeftOutside
                        End With
                        .Legends.Add(LG)
                    End If

                    .EndInit()
                End With
                ucChart = uc
        End Select
    End Sub

    ''' <summary>
    ''' Positions of the fields in the "·"-separated Params string, counted from 0. Tipo is field 2,
    ''' XPath is field 9 and Elementos is field 13, so a string needs 14 fields for Elementos to be
    ''' read.
    ''' </summary>
    Public Enum eParámetros
        Control = 0
        LinkDBSel
        Tipo
        Opción
        D3
        PopUp
        Leyenda
        Autocolor
        VerticalHorizontal
        XPath
        SubXPath
        TargetRojoVar
        TargetVerdeVar
        Elementos
    End Enum

End Class
