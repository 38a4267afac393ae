' Turns one series definition, stored as a string with fields separated by middle dots, into a
' configured DevExpress chart series, or into settings on a tree map. The Params setter splits the
' string once. The default indexer then reads fields from the split array by enum position,
' trimming each one and returning "" for missing trailing fields. Genera combines these series
' fields (value, weight, colour, open and close paths, style and step flag) with chart-wide
' settings read through the m6DChart indexer (3D flag, stacking option, argument path, legend,
' auto-colour and pop-up flags). Params must be set before Genera or the indexer is used, because
' the split array is created only by that setter.
Imports System.Windows.Threading
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports DevExpress.LookAndFeel
Imports DevExpress.Mvvm.Native
Imports DevExpress.Schedule.Core
Imports DevExpress.Utils
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Map
Imports DevExpress.Xpf.PdfViewer
Imports DevExpress.Xpf.Scheduling
Imports DevExpress.Xpf.Scheduling.Common
Imports DevExpress.Xpf.Scheduling.Office.Common
Imports Dralefen.Datos.Controladores
Imports Dralefen.Datos.DAccesoBdDatos
Imports Microsoft.Reporting.WinForms
Imports MSStyle = Microsoft.Toolkit.Wpf.UI.Controls
Imports TreeView = System.Windows.Controls.TreeView
#If DESKTOP
Imports Dralefen.FirmarPDF
#End If


Public Class m6DSerie

#Region "Declarations"

    ''' <summary>
    ''' Positions of the fields inside Params, counted from zero: Control 0, Tipo 1, Opción 2, YPath
    ''' 3, ZPath 4, ColorPath 5, SeriePath 6, OpenPath 7, ClosePath 8 and Step 9. The member order
    ''' must therefore match the order in which the fields are written in the string.
    ''' </summary>
    Enum eParámetros
            Control
            Tipo
            Opción
            YPath
            ZPath
            ColorPath
            SeriePath
            OpenPath
            ClosePath
            [Step]
    End Enum

    ''' <summary>
    ''' Split form of sParams, rebuilt each time Params is assigned and read only by the default
    ''' indexer.
    ''' </summary>
    Private saParams() As String
    Private sParams As String = ""
    Private sLinkDB As String = ""
    Private sName As String = ""
    Private lM6Enabled As Boolean

#End Region

#Region "Events"

    Event m6Button_Click(sender As Object)

#End Region

    Public Property Params As String
        Get
            Return sParams
        End Get
        Set(value As String)
            ' The raw text is kept for the getter, while the split array below feeds the indexer.
            sParams = value
            ' Splitting on the middle dot keeps empty fields, so "Serie·1··Ventas" gives four
            ' parts, with an empty option at position 2 and the value path at position 3.
            saParams = value.Split(New Char() {"·"})
        End Set
    End Property

    Public Property LinkDB As String
        Get
            Return sLinkDB
        End Get
        Set(value As String)
            sLinkDB = value
        End Set
    End Property

    ''' <summary>
    ''' Every series that Genera builds uses this text as its display name.
    ''' </summary>
    Public Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as the default property, so an instance can be indexed directly with an eParámetros
    ''' value, as Genera does with aParams(eParámetros.YPath).
    ''' </summary>
    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
            Get
                ' The enum value doubles as the array index, and a field past the end of the split
                ' string reads as "" instead of failing. Example: Params "A·3·Liso·Ventas" has
                ' four parts, so YPath (3) returns "Ventas" and ZPath (4) returns "".
                If saParams.GetLength(0) > Indice Then
                    Return saParams(Indice).Trim()
                Else
                    Return ""
                End If
            End Get
        End Property

    Public Property M6Enabled As Boolean
        Get
            Return lM6Enabled
        End Get
        Set(value As Boolean)
            lM6Enabled = value
        End Set
    End Property

    ''' <summary>Genera una serie de tipo Devexpress para ser incluida en diagramas de gráficas</summary>
    Public Function Genera(dch As m6DChart) As Series

        ' Chooses the concrete series class from the series type code and, for most types, from
        ' the chart's 3D flag and stacking option, then binds data members and display flags. The
        ' result starts as Nothing and stays Nothing when a Select matches no case.
        Dim dcsSerie As Series = Nothing

        ' The type code is series field 1. Codes "1" to "9" are handled; any other value,
        ' including "" when Params has fewer than two parts, returns Nothing.
        Select Case aParams(eParámetros.Tipo)

            Case "1" 'Area
                ' A chart-level D3 flag of "S" selects the 3D class; any other value goes to the
                ' 2D branches.
                If dch(m6DChart.eParámetros.D3) = "S" Then

                    Dim dcsas As AreaSeries3D = Nothing

                    ' The chart option, not the series option, sets the stacking mode here. Only
                    ' "Normal", "Apilado" and "Apilado 100%" create a series, and the With block
                    ' below configures whichever one was created.
                    Select Case dch(m6DChart.eParámetros.Opción)
                        Case "Normal"
                            dcsas = New AreaSeries3D
                        Case "Apilado"
                            dcsas = New AreaStackedSeries3D
                        Case "Apilado 100%"
                            dcsas = New AreaFullStackedSeries3D
                    End Select

                    With dcsas
                        .DisplayName = sName
                        ' The argument path comes from the chart, so every series on one chart
                        ' shares the X field, while the value and colour paths come from this
                        ' series.
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        ' Point labels are shown whenever the chart legend flag is not "S", so the
                        ' legend and point labels act as alternatives.
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        ' Tooltips need both the pop-up flag and hidden labels. Example: legend
                        ' "S" with pop-up "S" gives no labels and tooltips on; legend "N" with
                        ' pop-up "S" gives labels and tooltips off.
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        ' Only the 3D series set this flag, which lets the WPF element receive
                        ' touch manipulation events.
                        .IsManipulationEnabled = True

                        ' The series option sets only border and opacity, always with a black
                        ' brush. Translucent styles use opacity 0.6, "Opaca gradiente" uses 0.8
                        ' and the opaque styles use 1, and only plain "Opaca" has a zero-width
                        ' border. An unmatched option keeps the control defaults.
                        Select Case aParams(eParámetros.Opción)
                            Case "Traslúcida gradiente"
                                .BorderBrush = New SolidColorBrush(Colors.Black)
                                .BorderThickness = New Thickness(5)
                                .Opacity = 0.6
                            Case "Traslúcida"
                                .BorderBrush = New SolidColorBrush(Colors.Black)
                                .BorderThickness = New Thickness(5)
                                .Opacity = 0.6
                            Case "Opaca gradiente"
                                .BorderBrush = New SolidColorBrush(Colors.Black)
                                .BorderThickness = New Thickness(5)
                                .Opacity = 0.8
                            Case "Opaca"
                                .BorderBrush = New SolidColorBrush(Colors.Black)
                                .BorderThickness = New Thickness(0)
                                .Opacity = 1
                            Case "Opaca con línea en el borde"
                                .BorderBrush = New SolidColorBrush(Colors.Black)
                                .BorderThickness = New Thickness(5)
                                .Opacity = 1
                        End Select
                    End With
                    dcsSerie = dcsas
                Else


                    ' Series field 9 equal to "S" draws the area in steps. Only the 2D area branch
                    ' reads this flag, so 3D areas ignore it.
                    If aParams(eParámetros.Step) = "S" Then

                        Dim dcss As XYSeries2D = Nothing
                        ' Declared as XYSeries2D so the step, stacked and full-stacked classes can
                        ' share the setup in one With block. The same three chart options apply as
                        ' in 3D.
                        Select Case dch(m6DChart.eParámetros.Opción)
                            Case "Normal"
                                dcss = New AreaStepSeries2D
                            Case "Apilado"
                                dcss = New AreaStepStackedSeries2D
                            Case "Apilado 100%"
                                dcss = New AreaStepFullStackedSeries2D
                        End Select

                        With dcss
                            .DisplayName = sName
                            .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                            .ValueDataMember = aParams(eParámetros.YPath)
                            .ColorDataMember = aParams(eParámetros.ColorPath)
                            .ValueScaleType = ScaleType.Numerical
                            .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                            .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                            .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                            Select Case aParams(eParámetros.Opción)
                                Case "Traslúcida gradiente"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.6
                                Case "Traslúcida"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.6
                                Case "Opaca gradiente"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.8
                                Case "Opaca"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(0)
                                    .Opacity = 1
                                Case "Opaca con línea en el borde"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 1
                            End Select
                            ' Pattern placeholders: {S} is the series name, {A} the point argument
                            ' and {V:N2} the value with two decimals. A point at argument "Ene"
                            ' with value 1234.5 therefore shows "Ene : 1,234.50" in the tooltip,
                            ' with separators taken from the current culture.
                            .LegendTextPattern = "{S}"
                            .CrosshairLabelPattern = "{S} : {V:N2}"
                            .ToolTipPointPattern = "{A} : {V:N2}"
                        End With
                        dcsSerie = dcss
                    Else

                        ' Same setup as the step branch, except that no legend, crosshair or
                        ' tooltip patterns are set, so the control defaults apply.
                        Dim dcss As XYSeries2D = Nothing
                        Select Case dch(m6DChart.eParámetros.Opción)
                            Case "Normal"
                                dcss = New AreaSeries2D
                            Case "Apilado"
                                dcss = New AreaStackedSeries2D
                            Case "Apilado 100%"
                                dcss = New AreaFullStackedSeries2D
                        End Select

                        With dcss
                            .DisplayName = sName
                            .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                            .ValueDataMember = aParams(eParámetros.YPath)
                            .ColorDataMember = aParams(eParámetros.ColorPath)
                            .ValueScaleType = ScaleType.Numerical
                            .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                            .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                            .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                            Select Case aParams(eParámetros.Opción)
                                Case "Traslúcida gradiente"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.6
                                Case "Traslúcida"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.6
                                Case "Opaca gradiente"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 0.8
                                Case "Opaca"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(0)
                                    .Opacity = 1
                                Case "Opaca con línea en el borde"
                                    .BorderBrush = New SolidColorBrush(Colors.Black)
                                    .BorderThickness = New Thickness(5)
                                    .Opacity = 1
                            End Select
                        End With
                        dcsSerie = dcss
                    End If
                End If

            Case "2" 'Burbuja
                ' Bubbles read their size from the ZPath field as the weight. The 3D and 2D
                ' versions differ only in class and in the manipulation flag.
                If dch(m6DChart.eParámetros.D3) = "S" Then
                    Dim dcsb As New BubbleSeries3D
                    With dcsb
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .WeightDataMember = aParams(eParámetros.ZPath)
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        .IsManipulationEnabled = True
                    End With
                    dcsSerie = dcsb
                Else
                    Dim dcss2 As New BubbleSeries2D
                    With dcss2
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .WeightDataMember = aParams(eParámetros.ZPath)
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                    End With
                    dcsSerie = dcss2
                End If

            Case "3" 'Barras
                ' The 3D bar branch always builds a side-by-side series and does not read the
                ' chart stacking option.
                If dch(m6DChart.eParámetros.D3) = "S" Then

                    Dim dcbs3 As BarSeries3D = Nothing
                    dcbs3 = New BarSideBySideSeries3D
                    With dcbs3
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        .IsManipulationEnabled = True

                        ' In 3D the style name chooses the bar shape: box, cylinder, pyramid, cone
                        ' or hexagon. Several names map to the same box or cylinder shape, and an
                        ' unmatched name leaves the default model.
                        Select Case aParams(eParámetros.Opción)
                            Case "Doble borde gradiente"
                                .Model = New BoxBar3DModel
                            Case "Cilindro"
                                .Model = New CylinderBar3DModel
                            Case "Gradiente"
                                .Model = New BoxBar3DModel
                            Case "Gradiente alto contraste"
                                .Model = New PyramidBar3DModel
                            Case "Gradiente esquinas redondeadas"
                                .Model = New ConeBar3DModel
                            Case "Doble borde"
                                .Model = New HexagonBar3DModel
                            Case "Esquinas redondeadas"
                                .Model = New CylinderBar3DModel
                            Case "Liso"
                                .Model = New BoxBar3DModel
                        End Select


                    End With
                    dcsSerie = dcbs3
                Else
                    ' In 2D the chart option picks side-by-side, stacked or full-stacked bars, and
                    ' the With block configures whichever one was created.
                    Dim dcbs As BarSeries2D = Nothing
                    Select Case dch(m6DChart.eParámetros.Opción)
                        Case "Normal"
                            dcbs = New BarSideBySideSeries2D
                        Case "Apilado"
                            dcbs = New BarStackedSeries2D
                        Case "Apilado 100%"
                            dcbs = New BarFullStackedSeries2D
                    End Select


                    With dcbs
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        ' 2D bars use the crosshair for the pop-up. It is on only when the pop-up
                        ' flag is "S" and labels are hidden, the same rule other series apply to
                        ' tooltips.
                        .CrosshairEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        ' Tooltips here depend only on the chart orientation field: "H" turns them
                        ' on and any other value turns them off, whatever the pop-up flag says.
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.VerticalHorizontal) = "H", System.Nullable(Of Boolean))

                        ' In 2D the same style names choose a flat drawing model instead of a 3D
                        ' shape; "Liso" gives the simple model, and an unmatched name keeps the
                        ' default.
                        Select Case aParams(eParámetros.Opción)
                            Case "Doble borde gradiente"
                                .Model = New OutsetBar2DModel
                            Case "Cilindro"
                                .Model = New GlassCylinderBar2DModel
                            Case "Gradiente"
                                .Model = New BorderlessGradientBar2DModel
                            Case "Gradiente alto contraste"
                                .Model = New GradientBar2DModel
                            Case "Gradiente esquinas redondeadas"
                                .Model = New SteelColumnBar2DModel
                            Case "Doble borde"
                                .Model = New FlatBar2DModel
                            Case "Esquinas redondeadas"
                                .Model = New FlatGlassBar2DModel
                            Case "Liso"
                                .Model = New SimpleBar2DModel
                        End Select

                        .LegendTextPattern = "{S}"
                        .CrosshairLabelPattern = "{S} : {V:N2}"
                        .ToolTipPointPattern = "{A} : {V:N2}"

                        ' When labels are shown, each bar is labelled with its argument rather
                        ' than its value.
                        If .LabelsVisibility Then
                            .Label = New SeriesLabel() With {.TextPattern = "{A}"}
                            If dch(m6DChart.eParámetros.Opción) = "Normal" Then
                                ' The outside label position is an attached setting of
                                ' side-by-side bars, so it is applied only when the chart option
                                ' built that class. Stacked bars keep their default label
                                ' position.
                                BarSideBySideSeries2D.SetLabelPosition(.Label, Bar2DLabelPosition.Outside)
                            End If
                        End If
                    End With
                    dcsSerie = dcbs
                End If

            Case "4" 'Candlestick
                ' Financial series read the series option, not the chart option; any value other
                ' than the two names leaves the result Nothing.
                Select Case aParams(eParámetros.Opción)
                    Case "Candlestick"
                        Dim dccss2 As New CandleStickSeries2D
                        With dccss2
                            .DisplayName = sName
                            .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                            .ValueDataMember = aParams(eParámetros.YPath)
                            .ColorDataMember = aParams(eParámetros.ColorPath)
                            .ValueScaleType = ScaleType.Numerical
                            .CloseValueDataMember = aParams(eParámetros.ClosePath)
                            ' The high price reuses YPath, which also feeds ValueDataMember, while
                            ' the low price comes from ZPath. A definition with YPath "High",
                            ' ZPath "Low", OpenPath "Open" and ClosePath "Close" therefore maps
                            ' each price to the field of the same name.
                            .HighValueDataMember = aParams(eParámetros.YPath)
                            .LowValueDataMember = aParams(eParámetros.ZPath)
                            .OpenValueDataMember = aParams(eParámetros.OpenPath)
                            .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                            .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                            .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        End With
                        dcsSerie = dccss2
                    ' Same field mapping as the candlestick branch, drawn as open-high-low-close
                    ' bars.
                    Case "Open-Low-High-Close"
                        Dim dccss3 As New StockSeries2D
                        With dccss3
                            .DisplayName = sName
                            .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                            .ValueDataMember = aParams(eParámetros.YPath)
                            .ColorDataMember = aParams(eParámetros.ColorPath)
                            .ValueScaleType = ScaleType.Numerical
                            .CloseValueDataMember = aParams(eParámetros.ClosePath)
                            .HighValueDataMember = aParams(eParámetros.YPath)
                            .LowValueDataMember = aParams(eParámetros.ZPath)
                            .OpenValueDataMember = aParams(eParámetros.OpenPath)
                            .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                            .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                            .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        End With
                        dcsSerie = dccss3
                End Select


            Case "5" 'Embudo
                ' The funnel is 2D only and sets no per-point colouring; neither the chart 3D flag
                ' nor the series option is read.
                Dim dcfs2 As New FunnelSeries2D
                With dcfs2
                    .DisplayName = sName
                    .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                    .ValueDataMember = aParams(eParámetros.YPath)
                    .ColorDataMember = aParams(eParámetros.ColorPath)
                    .ValueScaleType = ScaleType.Numerical
                    .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                    .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                End With
                dcsSerie = dcfs2

            Case "6" 'Línea
                ' The step flag chooses between a step line and a straight line; both read their
                ' dash style from the series option.
                If aParams(eParámetros.Step) = "S" Then
                    Dim dclss2 As New LineStepSeries2D
                    With dclss2
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                        ' A new LineStyle is assigned first so that DashStyle can be set on an
                        ' object owned by this series. An unmatched option keeps whatever dash the
                        ' new LineStyle starts with.
                        .LineStyle = New LineStyle

                        Select Case aParams(eParámetros.Opción)
                            Case "Normal"
                                .LineStyle.DashStyle = DashStyles.Solid
                            Case "Guiones"
                                .LineStyle.DashStyle = DashStyles.Dash
                            Case "Guiones y puntos"
                                .LineStyle.DashStyle = DashStyles.DashDot
                            Case "Puntos"
                                .LineStyle.DashStyle = DashStyles.Dot
                        End Select
                    End With
                    dcsSerie = dclss2
                Else
                    Dim dcls2 As New LineSeries2D
                    With dcls2
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                        .LineStyle = New LineStyle

                        Select Case aParams(eParámetros.Opción)
                            Case "Normal"
                                .LineStyle.DashStyle = DashStyles.Solid
                            Case "Guiones"
                                .LineStyle.DashStyle = DashStyles.Dash
                            Case "Guiones y puntos"
                                .LineStyle.DashStyle = DashStyles.DashDot
                            Case "Puntos"
                                .LineStyle.DashStyle = DashStyles.Dot
                        End Select


                    End With
                    dcsSerie = dcls2
                End If


            Case "7" 'Puntos
                ' Points are 2D only. The series option picks the marker shape (square, diamond,
                ' cross, plus or triangle), and any other value keeps the default marker.
                Dim dcps2 As New PointSeries2D
                With dcps2
                    .DisplayName = sName
                    .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                    .ValueDataMember = aParams(eParámetros.YPath)
                    .ColorDataMember = aParams(eParámetros.ColorPath)
                    .ValueScaleType = ScaleType.Numerical
                    .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                    .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                    .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                    Select Case aParams(eParámetros.Opción)
                        Case "Cuadrado"
                            .MarkerModel = New SquareMarker2DModel
                        Case "Rombo"
                            .MarkerModel = New DiamondMarker2DModel
                        Case "Signo X"
                            .MarkerModel = New CrossMarker2DModel
                        Case "Signo +"
                            .MarkerModel = New PlusMarker2DModel
                        Case "Triángulo"
                            .MarkerModel = New TriangleMarker2DModel
                    End Select
                End With
                dcsSerie = dcps2

            Case "8" 'Tarta
                ' Pies read the chart option, not the series option, to choose between a full pie
                ' and a donut.
                If dch(m6DChart.eParámetros.D3) = "S" Then
                    Dim dcps3 As New PieSeries3D
                    With dcps3
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        .IsManipulationEnabled = True

                        ' In 3D the option picks the model shape; any other option leaves the
                        ' default model.
                        Select Case dch(m6DChart.eParámetros.Opción)
                            Case "Tarta"
                                .Model = New SemiRectanglePie3DModel
                            Case "Donut"
                                .Model = New CirclePie3DModel
                        End Select

                        ' Pie patterns differ from the other series. The legend shows argument and
                        ' value, and the tooltip uses {VP:P0}, the slice's share of the total as a
                        ' whole percentage, so a slice of 50 in a total of 200 shows 25 percent.
                        .LegendTextPattern = "{A} : {V:N2}"
                        .ToolTipPointPattern = "{A} : {VP:P0}"
                        .ToolTipSeriesPattern = "{A}"

                        If .LabelsVisibility Then
                            .Label = New SeriesLabel() With {.TextPattern = "{A} : {V:N2}"}
                        End If
                    End With
                    dcsSerie = dcps3
                Else
                    Dim dcps As New PieSeries2D
                    With dcps
                        .DisplayName = sName
                        .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                        .ValueDataMember = aParams(eParámetros.YPath)
                        .ColorDataMember = aParams(eParámetros.ColorPath)
                        .ValueScaleType = ScaleType.Numerical
                        .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                        .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))
                        ' 2D pies always use the simple model; the option changes only the size of
                        ' the hole.
                        .Model = New SimplePie2DModel

                        Select Case dch(m6DChart.eParámetros.Opción)
                            Case "Tarta"
                                .HoleRadiusPercent = 0
                            Case "Donut"
                                ' A 50 percent hole turns the pie into a donut, and the total
                                ' label fills the hole with the sum of all values to two decimals.
                                ' "Tarta" sets the hole to 0 for a full pie.
                                .HoleRadiusPercent = 50
                                .TotalLabel = New PieTotalLabel() With {.TextPattern = "{TV:N2}"}
                        End Select

                        .LegendTextPattern = "{A} : {V:N2}"
                        .ToolTipPointPattern = "{A} : {VP:P0}"
                        .ToolTipSeriesPattern = "{A}"

                        If .LabelsVisibility Then
                            .Label = New SeriesLabel() With {.TextPattern = "{A} : {V:N2}"}
                        End If
                    End With
                    dcsSerie = dcps
                End If

            Case "9" 'Radar
                ' Radar charts are always drawn as 2D filled areas; the chart 3D flag is not read.
                Dim dcras2 As New RadarAreaSeries2D
                With dcras2
                    .DisplayName = sName
                    .ArgumentDataMember = dch(m6DChart.eParámetros.XPath)
                    .ValueDataMember = aParams(eParámetros.YPath)
                    .ColorDataMember = aParams(eParámetros.ColorPath)
                    .ValueScaleType = ScaleType.Numerical
                    .LabelsVisibility = dch(m6DChart.eParámetros.Leyenda) <> "S"
                    .ColorEach = dch(m6DChart.eParámetros.Autocolor) = "S"
                    .ToolTipEnabled = CType(dch(m6DChart.eParámetros.PopUp) = "S" And Not .LabelsVisibility, System.Nullable(Of Boolean))

                    ' The nine style names fall into three groups that set only border and
                    ' opacity. Plain names use no border and full opacity, translucent names a
                    ' border of 5 and opacity 0.6, and gradient names a border of 5 and opacity
                    ' 0.8. The polygon, curve and stroke variants are configured alike.
                    Select Case aParams(eParámetros.Opción)
                        Case "Polígono"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(0)
                            .Opacity = 1
                        Case "Curva"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(0)
                            .Opacity = 1
                        Case "Trazo"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(0)
                            .Opacity = 1
                        Case "Polígono traslúcido"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.6
                        Case "Curva traslucida"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.6
                        Case "Trazo traslúcido"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.6
                        Case "Polígono gradiente"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.8
                        Case "Curva gradiente"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.8
                        Case "Trazo gradiente"
                            .BorderBrush = New SolidColorBrush(Colors.Black)
                            .BorderThickness = New Thickness(5)
                            .Opacity = 0.8
                    End Select
                End With
                dcsSerie = dcras2

        End Select
        ' Nothing is returned when the type code, or an option that selects the class, matched no
        ' case.
        Return dcsSerie
    End Function

    ''' <summary>
    ''' Applies this series to a tree map instead of building a Series. The value path goes to the
    ''' map's data adapter, and tooltips follow the chart pop-up flag alone, without depending on
    ''' the legend flag.
    ''' </summary>
    Public Sub Genera(ch As DevExpress.Xpf.TreeMap.TreeMapControl, dch As m6DChart)
        ' The adapter must be a TreeMapFlatDataAdapter. CType throws InvalidCastException for any
        ' other adapter type, and a null adapter causes a null reference error on the assignment.
        CType(ch.DataAdapter, DevExpress.Xpf.TreeMap.TreeMapFlatDataAdapter).ValueDataMember = aParams(eParámetros.YPath)

        ch.ToolTipEnabled = (dch(m6DChart.eParámetros.PopUp) = "S")
        ' {L} is the tile label and {V:N2} its value with two decimals; the next line uses the
        ' same pattern for groups.
        ch.ToolTipPattern = "{L} : {V:N2}"
        ch.ToolTipGroupPattern = "{L} : {V:N2}"

    End Sub

End Class
