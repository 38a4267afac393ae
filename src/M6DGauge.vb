' Builds a gauge control from a "·"-separated parameter string and then fills it from the first
' row of a DataTable. Params must be set first, because every choice comes from it. Genera then
' creates the gauge type picked by the Tipo field and stores it in ucGraph. The Table setter reads
' that same Tipo again and casts ucGraph back to the matching control type, so Genera must run
' before Table with an unchanged Tipo. Click actions, including the one LinkForm adds, must be in
' AccionesClick before Genera; otherwise no click handler is attached.
Imports System.Windows.Input
Imports System.Windows
Imports Dralefen.Rutinas
Imports System.Data

Public Class m6DGauge
    ''' <summary>
    ''' Each member is the zero-based position of a field in the "·"-separated Params string;
    ''' aParams reads fields by these positions.
    ''' </summary>
    Public Enum eParámetros
        Control = 0
        LinkDBSel
        Tipo
        VerticalHorizontal
        PopUp
        MinPath
        MaxPath
        TargetPath
        ValuePath
        Gradiente
        OffsetRelativo
        RojoPath
        AmbarPath
        VerdePath
    End Enum

    Public Event m6DGauge_Click(sender As Object)
    ''' <summary>
    ''' Raises the event with this wrapper as sender, not the inner WPF control, so listeners get
    ''' access to Params and AccionesClick.
    ''' </summary>
    Private Sub Click(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent m6DGauge_Click(Me)
    End Sub


    ''' <summary>
    ''' Click actions keyed by string. Genera only attaches the mouse handler when this holds at
    ''' least one item at that moment.
    ''' </summary>
    Public AccionesClick As New Collection

    ''' <summary>
    ''' Split form of sParams, rebuilt on each Params assignment and read only through aParams.
    ''' </summary>
    Private saParams() As String
    Private sParams As String = ""
    Private sLinkDB As String = ""
    ''' <summary>
    ''' Gauge control created by Genera or assigned through Graph. Its runtime type must match the
    ''' current Tipo for the Table setter's casts to succeed.
    ''' </summary>
    Private ucGraph As Windows.Controls.Control = Nothing
    Private sTexto As String = ""
    Private nLinkForm As Integer = 0

    ''' <summary>
    ''' Pushes data into the gauge already built by Genera. Only row 0 is used, and its columns are
    ''' looked up by the names held in the MinPath, MaxPath, ValuePath and color fields.
    ''' </summary>
    Public WriteOnly Property Table As DataTable
        Set(dt As DataTable)
            ' An empty table leaves the gauge exactly as it was.
            If dt.Rows.Count > 0 Then
                Dim drx As DataRow
                drx = dt.Rows(0)
                ' Tipo decides both the cast of ucGraph and which scale members are written; a
                ' Tipo outside "1" to "8" does nothing.
                Select Case Me.aParams(eParámetros.Tipo)
                    Case "1"
                        Dim dg As m6DGaugeBullet = ucGraph
                        ' BeginInit and EndInit bracket the scale changes so the control applies
                        ' them as a single initialization.
                        dg.BeginInit()
                        With dg.linear.Scales(0)
                            ' The scale is widened to always contain the value. Example: min 0,
                            ' max 100, value 130 gives a scale of 0 to 130; min 10, max 100, value
                            ' -5 gives -5 to 100.
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .LevelBars(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            ' Called after EndValue is set because the native color branch ends
                            ' its last range at sc.EndValue.
                            Me.AddColors(dg.linear.Scales(0), drx)

                            ' RetEsc returns "multiplier·caption". The multiplier shrinks the axis
                            ' labels and the caption goes into tbk. Example: EndValue 25000 gives
                            ' "0.01·x100", so 25000 is labelled 250 with caption "x100".
                            Dim sVT() As String = RetEsc(.EndValue, Me.aParams(eParámetros.OffsetRelativo)).Split("·")
                            ' Val parses with a "." decimal point regardless of the current
                            ' culture, matching the literals RetEsc returns.
                            .LabelOptions.Multiplier = Val(sVT(0))
                            dg.tbk.Text = sVT(1)
                        End With
                        dg.EndInit()
                    Case "2"
                        Dim dg As m6DGaugeCilindro = ucGraph
                        dg.BeginInit()
                        With dg.cilynder.Scales(0)
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .LevelBars(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            Me.AddColors(dg.cilynder.Scales(0), drx)
                            If ADoble(drx(Me.aParams(eParámetros.MaxPath))) - ADoble(drx(Me.aParams(eParámetros.MinPath))) = 0 Then
                                dg.tbk.Text = "(na)"
                            Else
                                ' The percentage uses the row's own min and max, not the widened
                                ' scale, so it can pass 100%. Example: min 0, max 200, value 250
                                ' gives "125.0%". "(na)" is shown when the row's span is zero.
                                dg.tbk.Text = Format(((.LevelBars(0).Value - ADoble(drx(Me.aParams(eParámetros.MinPath)))) / (ADoble(drx(Me.aParams(eParámetros.MaxPath))) - ADoble(drx(Me.aParams(eParámetros.MinPath))))), "#,##0.0%")
                            End If
                        End With
                        dg.EndInit()
                    Case "3"
                        Dim dg As m6DGaugeSemidonut = ucGraph
                        dg.BeginInit()
                        With dg.halfDonut.Scales(0)
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .Needles(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            Me.AddColors(dg.halfDonut.Scales(0), drx)
                            If ADoble(drx(Me.aParams(eParámetros.MaxPath))) - ADoble(drx(Me.aParams(eParámetros.MinPath))) = 0 Then
                                dg.tbk.Text = "(na)"
                            Else
                                ' Same percentage rule as the cylinder case, measured from the
                                ' needle rather than a level bar.
                                dg.tbk.Text = Format(((.Needles(0).Value - ADoble(drx(Me.aParams(eParámetros.MinPath)))) / (ADoble(drx(Me.aParams(eParámetros.MaxPath))) - ADoble(drx(Me.aParams(eParámetros.MinPath))))), "#,##0.0%")
                            End If
                        End With
                        dg.EndInit()
                    Case "4"
                        Dim dg As m6DGaugeIndicator = ucGraph
                        ' The indicator has no scale object; its bounds and value go to its own
                        ' properties, widened the same way as the other gauges.
                        dg.Mínimo = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                        dg.Máximo = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                        dg.Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                        ' StateIndex is copied from the control's State only after Mínimo, Máximo
                        ' and Value have been assigned.
                        dg.indicator.StateIndex = dg.State
                    Case "5"
                        Dim dg As m6dGaugeLineal = ucGraph
                        dg.BeginInit()
                        With dg.linear.Scales(0)
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .LevelBars(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            Me.AddColors(dg.linear.Scales(0), drx)

                            ' Same label scaling and caption as the bullet gauge.
                            Dim sVT() As String = RetEsc(.EndValue, Me.aParams(eParámetros.OffsetRelativo)).Split("·")
                            .LabelOptions.Multiplier = Val(sVT(0))
                            dg.tbk.Text = sVT(1)
                        End With
                        dg.EndInit()
                    Case "6"
                        Dim dg As m6DGaugeNumeric = ucGraph
                        ' A null cell shows blank text instead of being passed to ADoble.
                        If IsDBNull(drx(Me.aParams(eParámetros.ValuePath))) Then
                            dg.tbk.Text = ""
                        Else
                            ' Two decimals with digit grouping under the current culture. Example:
                            ' 1234.5 shows as "1,234.50" with English settings.
                            dg.tbk.Text = Format(ADoble(drx(Me.aParams(eParámetros.ValuePath))), "#,##0.00")
                        End If
                    Case "7"
                        Dim dg As m6DGaugeRadial = ucGraph
                        dg.BeginInit()
                        With dg.radial.Scales(0)
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .Needles(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            ' The radial gauge gets colors but no percentage or scale caption.
                            Me.AddColors(dg.radial.Scales(0), drx)
                        End With
                        dg.EndInit()
                    Case "8"
                        Dim dg As m6DGaugeTermometro = ucGraph
                        dg.BeginInit()
                        With dg.thermometer.Scales(0)
                            .StartValue = Math.Min(ADoble(drx(Me.aParams(eParámetros.MinPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .EndValue = Math.Max(ADoble(drx(Me.aParams(eParámetros.MaxPath))), ADoble(drx(Me.aParams(eParámetros.ValuePath))))
                            .LevelBars(0).Value = ADoble(drx(Me.aParams(eParámetros.ValuePath)))
                            Me.AddColors(dg.thermometer.Scales(0), drx)
                        End With
                        dg.EndInit()
                End Select
            End If
        End Set
    End Property
    ''' <summary>
    ''' Storing a new string also resplits it. Example: "A·B·1" makes aParams(Control) "A",
    ''' aParams(LinkDBSel) "B" and aParams(Tipo) "1".
    ''' </summary>
    Public Property Params As String
        Get
            Return sParams
        End Get
        Set(ByVal sValue As String)
            sParams = sValue
            saParams = sValue.Split("·")
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property. Each field is trimmed, and a position past the end returns "", so
    ''' trailing fields may be omitted. Example: with three fields, aParams(RojoPath) is "", and
    ''' AddColors then uses 0.
    ''' </summary>
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If Me.saParams.GetLength(0) > Indice Then
                Return Me.saParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property LinkDB As String
        Get
            Return Me.sLinkDB
        End Get
        Set(ByVal sValue As String)
            Me.sLinkDB = sValue
        End Set
    End Property
    Public Property Graph As Windows.Controls.Control
        Get
            Return ucGraph
        End Get
        Set(value As Windows.Controls.Control)
            ucGraph = value
        End Set
    End Property
    Public Property Texto As String
        Get
            Return sTexto
        End Get
        Set(value As String)
            sTexto = value
        End Set
    End Property
    ''' <summary>
    ''' Zero clears the "M6LNK" action. A new nonzero value replaces it, and setting the same
    ''' nonzero value again changes nothing.
    ''' </summary>
    Public Property LinkForm As Integer
        Get
            Return nLinkForm
        End Get
        Set(ByVal nLinkForm_ As Integer)
            If nLinkForm_ = 0 Then
                nLinkForm = nLinkForm_
                ' Clearing is done even when the stored value is already zero, so a stale action
                ' never survives.
                If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
            Else
                If nLinkForm_ <> nLinkForm Then
                    nLinkForm = nLinkForm_
                    ' Removal comes first because adding a duplicate key to a VB Collection
                    ' throws.
                    If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
                    AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Sets the scale's three ranges. Range 0 runs from the RojoPath value to the AmbarPath value,
    ''' range 1 from AmbarPath to VerdePath, and range 2 from VerdePath to the end. The scale must
    ''' already hold at least three ranges.
    ''' </summary>
    Private Sub AddColors(sc As DevExpress.Xpf.Gauges.LinearScale, ByVal drx As DataRow)
        Dim bOffsetRelativo As Boolean
        ' Only the exact text "S" selects relative (percent) ranges; any other text, including "",
        ' selects native scale units.
        bOffsetRelativo = (Me.aParams(eParámetros.OffsetRelativo) = "S")

        Dim sColorPathR As Double
        ' An empty column name gives a boundary of 0 without reading the row, so omitted color
        ' fields collapse their ranges toward the scale start.
        If String.IsNullOrEmpty(Me.aParams(eParámetros.RojoPath)) Then
            sColorPathR = 0
        Else
            sColorPathR = ADoble(drx.Item(Me.aParams(eParámetros.RojoPath)))
        End If
        Dim sColorPathA As Double
        If String.IsNullOrEmpty(Me.aParams(eParámetros.AmbarPath)) Then
            sColorPathA = 0
        Else
            sColorPathA = ADoble(drx.Item(Me.aParams(eParámetros.AmbarPath)))
        End If
        Dim sColorPathV As Double
        If String.IsNullOrEmpty(Me.aParams(eParámetros.VerdePath)) Then
            sColorPathV = 0
        Else
            sColorPathV = ADoble(drx.Item(Me.aParams(eParámetros.VerdePath)))
        End If

        ' Relative values are percentages of the scale length. Example: boundaries 0, 60 and 80
        ' give 0–60%, 60–80% and 80–100%.
        If bOffsetRelativo Then
            With sc.Ranges(0)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathR, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With
            With sc.Ranges(1)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With

            With sc.Ranges(2)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                ' The last range always closes at 100%, the full scale.
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(100, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With
        Else
            With sc.Ranges(0)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathR, DevExpress.Xpf.Gauges.RangeValueType.Native)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With
            With sc.Ranges(1)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Native)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With
            With sc.Ranges(2)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Native)
                ' In native units the last range ends at the scale's EndValue, which the Table
                ' setter has already widened to include the value.
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sc.EndValue, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Identical logic for arc scales; overload resolution picks this version whenever the gauge's
    ''' scale is an ArcScale.
    ''' </summary>
    Private Sub AddColors(sc As DevExpress.Xpf.Gauges.ArcScale, ByVal drx As DataRow)
        Dim bOffsetRelativo As Boolean
        bOffsetRelativo = (Me.aParams(eParámetros.OffsetRelativo) = "S")

        Dim sColorPathR As Double
        If String.IsNullOrEmpty(Me.aParams(eParámetros.RojoPath)) Then
            sColorPathR = 0
        Else
            sColorPathR = ADoble(drx.Item(Me.aParams(eParámetros.RojoPath)))
        End If
        Dim sColorPathA As Double
        If String.IsNullOrEmpty(Me.aParams(eParámetros.AmbarPath)) Then
            sColorPathA = 0
        Else
            sColorPathA = ADoble(drx.Item(Me.aParams(eParámetros.AmbarPath)))
        End If
        Dim sColorPathV As Double
        If String.IsNullOrEmpty(Me.aParams(eParámetros.VerdePath)) Then
            sColorPathV = 0
        Else
            sColorPathV = ADoble(drx.Item(Me.aParams(eParámetros.VerdePath)))
        End If

        If bOffsetRelativo Then
            With sc.Ranges(0)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathR, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With
            With sc.Ranges(1)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With

            With sc.Ranges(2)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Relative)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(100, DevExpress.Xpf.Gauges.RangeValueType.Relative)
            End With
        Else
            With sc.Ranges(0)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathR, DevExpress.Xpf.Gauges.RangeValueType.Native)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With
            With sc.Ranges(1)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathA, DevExpress.Xpf.Gauges.RangeValueType.Native)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With

            With sc.Ranges(2)
                .StartValue = New DevExpress.Xpf.Gauges.RangeValue(sColorPathV, DevExpress.Xpf.Gauges.RangeValueType.Native)
                .EndValue = New DevExpress.Xpf.Gauges.RangeValue(sc.EndValue, DevExpress.Xpf.Gauges.RangeValueType.Native)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Creates a new gauge control for the current Tipo and replaces ucGraph with it; an unknown
    ''' Tipo leaves ucGraph unchanged. The optional subtitle is used only by type "6".
    ''' </summary>
    Public Sub Genera(Optional ByVal sSubtítulo As String = "")
        Select Case Me.aParams(eParámetros.Tipo)
            Case "1"
                Dim dg As New m6DGaugeBullet
                With dg
                    ' The handler and hand cursor are only added if actions already exist, so
                    ' LinkForm or AccionesClick must be filled before this call.
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                    ' "V" lays the scale bottom-to-top with labels written left-to-right; any
                    ' other value lays it left-to-right with labels rotated bottom-to-top.
                    .linear.Scales(0).LayoutMode = IIf(Me.aParams(eParámetros.VerticalHorizontal) = "V", DevExpress.Xpf.Gauges.LinearScaleLayoutMode.BottomToTop, DevExpress.Xpf.Gauges.LinearScaleLayoutMode.LeftToRight)
                    .linear.Scales(0).LabelOptions.Orientation = IIf(Me.aParams(eParámetros.VerticalHorizontal) = "V", DevExpress.Xpf.Gauges.LinearScaleLabelOrientation.LeftToRight, DevExpress.Xpf.Gauges.LinearScaleLabelOrientation.BottomToTop)
                End With
                Me.ucGraph = dg
            Case "2"
                Dim dg As New m6DGaugeCilindro
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                End With
                Me.ucGraph = dg
            Case "3"
                Dim dg As New m6DGaugeSemidonut
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                End With
                Me.ucGraph = dg
            Case "4"
                Dim dg As New m6DGaugeIndicator
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                    ' Texto is copied once at creation; changing Texto later does not update an
                    ' existing control.
                    .tbk.Text = Me.sTexto
                    .Margin = New Thickness(5)
                End With
                Me.ucGraph = dg
            Case "5"
                Dim dg As New m6dGaugeLineal
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                    .linear.Scales(0).LayoutMode = IIf(Me.aParams(eParámetros.VerticalHorizontal) = "V", DevExpress.Xpf.Gauges.LinearScaleLayoutMode.BottomToTop, DevExpress.Xpf.Gauges.LinearScaleLayoutMode.LeftToRight)
                    .linear.Scales(0).LabelOptions.Orientation = IIf(Me.aParams(eParámetros.VerticalHorizontal) = "V", DevExpress.Xpf.Gauges.LinearScaleLabelOrientation.LeftToRight, DevExpress.Xpf.Gauges.LinearScaleLabelOrientation.BottomToTop)
                End With
                Me.ucGraph = dg
            Case "6"
                Dim dg As New m6DGaugeNumeric
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                    .txt.Text = Me.sTexto
                    .txtS.Text = sSubtítulo
                    ' When both title and subtitle are empty, the first grid row is collapsed to
                    ' zero height so the number fills the control.
                    If String.IsNullOrEmpty(Me.sTexto) And String.IsNullOrEmpty(sSubtítulo) Then .gr.RowDefinitions(0).Height = New GridLength(0)
                    .Margin = New Thickness(5)
                End With
                Me.ucGraph = dg
            Case "7"
                Dim dg As New m6DGaugeRadial
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                End With
                Me.ucGraph = dg
            Case "8"
                Dim dg As New m6DGaugeTermometro
                With dg
                    If Me.AccionesClick.Count > 0 Then
                        AddHandler .MouseLeftButtonDown, AddressOf Click
                        .Cursor = Cursors.Hand
                    End If
                End With
                Me.ucGraph = dg
        End Select
    End Sub
    ''' <summary>
    ''' Chooses the label multiplier and caption from how many characters of the value's text come
    ''' before and including the first ".". Relative mode always gives multiplier 1 with caption
    ''' "%".
    ''' </summary>
    Private Shared Function RetEsc(ByVal nValor As Double, ByVal sRelativo As String) As String
        If sRelativo = "S" Then
            Return "1·%"
        Else
            Dim nPos As Integer = 0
            ' nPos counts characters up to and including the first "."; with no "." it ends as the
            ' full text length.
            For Each ch As Char In nValor.ToString.ToCharArray
                nPos += 1
                If ch = "."c Then Exit For
            Next
            ' Example: 850 gives nPos 3 and "1·x1"; 1500 gives 4 and "0.1·x10"; 2500000 gives 7
            ' and "0.0001·x10000". Nine or more characters fall to the x1000000 case.
            Select Case nPos
                Case 0, 1, 2, 3
                    Return "1·x1"
                Case 4
                    Return "0.1·x10"
                Case 5
                    Return "0.01·x100"
                Case 6
                    Return "0.001·x1000"
                Case 7
                    Return "0.0001·x10000"
                Case 8
                    Return "0.00001·x100000"
                Case Else
                    Return "0.000001·x1000000"
            End Select
        End If
    End Function
End Class
