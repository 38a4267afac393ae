' Draws the rows of a DataTable as a bar, column, line or pie chart inside a WPF control, and
' reports clicked values to the host through events. Setting Table runs Leer, which loads the
' first two columns (and an optional third color column) into a GraphCol sized by Tamaño and takes
' the chart kind from the second "·" field of Params; it then runs Mostrar, which rebuilds the
' series. Params, Tamaño and KPIs must be set before Table, because nothing redraws when they
' change later. Selection and mouse handlers on the series write the pointed value into the chart
' title and raise m6Graph_Changed. The size of AccionesClick decides whether btnLupa is shown, and
' clicking btnLupa raises m6Graph_Click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Public Class m6Graph
  ''' <summary>
  ''' Each value is a position in the "·"-separated Params fields: Control is 0, Tipo is 1 and
  ''' LinkDBLec is 2.
  ''' </summary>
  Public Enum eParámetros
    Control
    Tipo
    LinkDBLec
  End Enum
  Public Event m6Graph_Click(sender As Object)
  Public Event m6Graph_Changed(sender As Object, e As m6GraphSerie)
  Public AccionesChanged As New Collection
  ''' <summary>
  ''' Keyed by action code; HabilitarClick shows btnLupa only while this holds at least one entry.
  ''' </summary>
  Public AccionesClick As New Collection

  ''' <summary>
  ''' Chart kind letter read by Mostrar: "H", "V", "P" or "T"; any other value leaves the chart
  ''' empty.
  ''' </summary>
  Private _TipusA As String = ""
  Private _Graph As m6GraphElement.GraphCol = Nothing
  ''' <summary>
  ''' True when the table has more than two columns; only MostrarP checks it, to decide whether to
  ''' bind point colors.
  ''' </summary>
  Private _HasColor As Boolean = False

  Private _Table As DataTable
  Private _AParams As String()
  Private _Params As String
  Private _LinkDB As String = ""
  Private _LinkForm As Integer = 0
  Private _KPIs As Boolean = False

  Private _Tamaño As Integer = 0

  Public Property Descripción As String
    Get
      Return lbl.Text
    End Get
    Set(ByVal value As String)
      lbl.Text = value
    End Set
  End Property

  Public Property Table As DataTable
    Get
      Return _Table
    End Get
    Set(value As DataTable)
      ' Reloads and redraws at once, so Params and Tamaño must already hold their final values.
      _Table = value
      Leer()
      Mostrar()

    End Set
  End Property
  Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
    Get
      ' Past the end of the split array this returns "" rather than failing; for example, Params
      ' "X·V" gives "V" for Tipo and "" for LinkDBLec.
      If (_AParams.GetLength(0) > Indice) Then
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
    Set(value As String)
      _Params = value
      ' The fields are stored untrimmed, and Leer reads them directly, so a Tipo field of " V"
      ' does not match "V" in Mostrar.
      _AParams = value.Split("·"c)
    End Set
  End Property
  Public Property LinkDB As String
    Get
      Return _LinkDB
    End Get
    Set(value As String)
      _LinkDB = value
    End Set
  End Property
  Public Property LinkForm As Integer
    Get
      Return _LinkForm
    End Get
    Set(value As Integer)
      ' Zero removes the "M6LNK" click action; a new nonzero value adds it only once, because the
      ' collection key is checked first.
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
      HabilitarClick()
    End Set
  End Property
  Public WriteOnly Property KPIs As Boolean
    Set(value As Boolean)
      _KPIs = value
    End Set
  End Property
  Public Property Tamaño As Integer
    Get
      Return _Tamaño
    End Get
    Set(value As Integer)
      ' Zero and negative values are ignored. Each unit adds 14 pixels, so Tamaño 5 gives a height
      ' of 98 and a width of 203; with KPIs set beforehand, the control keeps its size.
      If value > 0 Then
        _Tamaño = value
        If Not _KPIs Then
          Me.Height = 28 + _Tamaño * 14
          Me.Width = 133 + _Tamaño * 14
        End If
      End If
    End Set
  End Property
  Public Property ToolTipC As String
    Get
      If btnTT.Visibility = Visibility.Visible Then
        Return btnTT.ToolTip.ToString
      Else
        Return ""
      End If
    End Get
    Set(value As String)
      ' Empty values are ignored, so once the button is shown, this setter cannot hide it again.
      If Not String.IsNullOrEmpty(value) Then
        btnTT.ToolTip = value
        btnTT.Visibility = Visibility.Visible
      End If
    End Set
  End Property
  Public Sub New()
    InitializeComponent()

    ' The default fills _AParams with many empty fields after "m6Graph", so aParams lookups return
    ' "" instead of failing. A later Params value needs at least two "·" fields, because Leer
    ' reads _AParams(eParámetros.Tipo).
    Params = "m6Graph····················"
  End Sub
  Friend Sub btnLupa_Click(sender As Object, e As EventArgs) Handles btnLupa.Click
    RaiseEvent m6Graph_Click(Me)
  End Sub

  ''' <summary>
  ''' Each bar or column series holds a single KeyValuePair, so the selected item's value is that
  ''' bar's number. Clearing SelectedItem afterwards lets a second click on the same bar raise the
  ''' event again.
  ''' </summary>
  Private Sub Series_Select(sender As Object, e As SelectionChangedEventArgs)

    If TypeOf sender Is Charting.ColumnSeries Then
      Dim p = TryCast(sender, ColumnSeries)
      If Not IsNothing(p.SelectedItem) Then
        ' to catch a tooltip on all series of a column
        RaiseEvent m6Graph_Changed(Me, New m6GraphSerie With {.Nombre = CStr(p.Title), .Valor = CType(p.SelectedItem, KeyValuePair(Of String, Single)).Value})
        ' to release the tooltip
        p.SelectedItem = Nothing
      End If

    End If
    If TypeOf sender Is Charting.BarSeries Then
      Dim p = TryCast(sender, BarSeries)
      If Not IsNothing(p.SelectedItem) Then
        ' to catch a tooltip on all series of a column
        RaiseEvent m6Graph_Changed(Me, New m6GraphSerie With {.Nombre = CStr(p.Title), .Valor = CType(p.SelectedItem, KeyValuePair(Of String, Single)).Value})
        ' to release the tooltip
        p.SelectedItem = Nothing
      End If
    End If
    If TypeOf sender Is Charting.LineSeries Then
      Dim p = TryCast(sender, LineSeries)
      If Not IsNothing(p.SelectedItem) Then
        ' to catch a tooltip on all series of a column
        RaiseEvent m6Graph_Changed(Me, New m6GraphSerie With {.Nombre = _Table.Rows(p.GlobalSeriesIndex)(0), .Valor = _Table.Rows(p.GlobalSeriesIndex)(1)})
        ' to release the tooltip
        p.SelectedItem = Nothing
      End If
    End If
    If TypeOf sender Is Charting.PieSeries Then
      Dim p = TryCast(sender, PieSeries)
      Dim ps As m6GraphSerie = CType(p.SelectedItem, m6GraphSerie)
      If Not IsNothing(p.SelectedItem) Then
        ' to catch the click of pieSerie
        RaiseEvent m6Graph_Changed(Me, CType(e.AddedItems(0), m6GraphSerie))

        ' TITLE UNDERLINE
        For Each c As LegendItem In p.LegendItems
          ' The legend entry whose text equals the selected slice name turns red, and all others
          ' turn black.
          CType(c, Control).Foreground = New SolidColorBrush(IIf(CStr(c.Content) = ps.Nombre, Colors.Red, Colors.Black))
        Next
        ' The format adds thousands separators and two decimals, so 1234.5 shows as "1,234.50".
        chart.Title = ps.Nombre & " : " & ps.Valor.ToString("#,##0.00")
      End If
    End If
  End Sub
  Private Sub Tooltip_Open(sender As Object, e As MouseEventArgs)

    If TypeOf sender Is Charting.ColumnSeries Then
      Dim p = TryCast(sender, ColumnSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Red)
      ' The series has exactly one point, so item 0 holds its value.
      chart.Title = CStr(p.Title) & " : " & CType(p.ItemsSource, List(Of KeyValuePair(Of String, Single)))(0).Value.ToString("#,##0.00")
    End If
    If TypeOf sender Is Charting.BarSeries Then
      Dim p = TryCast(sender, BarSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Red)
      chart.Title = CStr(p.Title) & " : " & CType(p.ItemsSource, List(Of KeyValuePair(Of String, Single)))(0).Value.ToString("#,##0.00")
    End If
    If TypeOf sender Is Charting.LineSeries Then
      Dim p = TryCast(sender, LineSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Red)
      ' A line series shares one handler for every point, so the value is read from the
      ' m6GraphSerie bound to the element under the mouse; over anything else, the title is left
      ' empty.
      Dim fe As FrameworkElement = TryCast(Mouse.DirectlyOver, FrameworkElement)
      Dim gs As m6GraphSerie = If(fe Is Nothing, Nothing, TryCast(fe.DataContext, m6GraphSerie))
      chart.Title = If(gs Is Nothing, String.Empty, gs.Nombre & " : " & gs.Valor.ToString("#,##0.00"))
    End If
  End Sub
  ''' <summary>
  ''' Undoes Tooltip_Open: the first legend entry goes back to black, and the title is cleared.
  ''' </summary>
  Private Sub Tooltip_Close(sender As Object, e As MouseEventArgs)
    If TypeOf sender Is Charting.ColumnSeries Then
      Dim p = TryCast(sender, ColumnSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Black)
      chart.Title = String.Empty
    End If
    If TypeOf sender Is Charting.BarSeries Then
      Dim p = TryCast(sender, BarSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Black)
      chart.Title = String.Empty
    End If
    If TypeOf sender Is Charting.LineSeries Then
      Dim p = TryCast(sender, LineSeries)
      ' TITLE UNDERLINE
      CType(p.LegendItems(0), Control).Foreground = New SolidColorBrush(Colors.Black)
      chart.Title = String.Empty
    End If
  End Sub
  Public Sub HabilitarClick()
    If AccionesClick.Count > 0 Then
      btnLupa.Visibility = Visibility.Visible
    Else
      btnLupa.Visibility = Visibility.Collapsed
    End If
  End Sub
  Private Sub Leer()
    ' The GraphCol is built fresh on every load, so old rows never carry over.
    chart.UpdateLayout()
    ' The size passed to GraphCol is capped at 15: 0 stays 0, 1 to 14 pass through, and 20 becomes
    ' 15.
    Select Case _Tamaño
      Case 0
        _Graph = New m6GraphElement.GraphCol(0)
      Case Is < 15
        _Graph = New m6GraphElement.GraphCol(_Tamaño)
      Case Else
        _Graph = New m6GraphElement.GraphCol(15)
    End Select

    _HasColor = False
    If Not IsNothing(_Table) Then
      For Each r As DataRow In _Table.Rows
        ' Rows with a null in the name or value column are skipped without notice.
        If Not IsDBNull(r(0)) And Not IsDBNull(r(1)) Then
          If _Table.Columns.Count > 2 Then
            _HasColor = True
            _Graph.Add(r(0), r(1), Rutinas.ColorFrom(r(2)))
          Else
            _Graph.Add(r(0), r(1))
          End If
        End If
      Next
    End If

    If Not String.IsNullOrEmpty(_Params) Then
      _TipusA = _AParams(eParámetros.Tipo)
    Else
      _TipusA = ""
    End If

  End Sub
  Public Sub Mostrar()
    ' Clearing first means repeated calls do not stack duplicate series; with no table, the chart
    ' stays empty.
    chart.Series.Clear()
    If Not IsNothing(_Table) Then
      Select Case _TipusA
        Case "H"
          MostrarH()
        Case "V"
          MostrarV()
        Case "P"
          MostrarP()
        Case "T"
          MostrarT()
      End Select
    End If
  End Sub
  Public Sub MostrarH()
    ' SortNombre returns a 1-based Collection, hence the loop from 1 to Count; an empty table adds
    ' no series.
    Dim s As Collection = _Graph.SortNombre
    For i As Integer = 1 To s.Count
      Dim e As m6GraphElement.GraphElement = s(i)
      Dim bs As New BarSeries
      ' Every bar gets the same empty category key, so all bars sit in one group and the legend
      ' shows the names from Title.
      Dim es As New List(Of KeyValuePair(Of String, Single)) From {
        New KeyValuePair(Of String, Single)("", e.Valor)
      }
      bs.Title = e.Nom
      bs.DependentValuePath = "Value"
      bs.IndependentValuePath = "Key"
      bs.IsSelectionEnabled = True
      bs.ItemsSource = es
      bs.DataPointStyle = New Style
      bs.DataPointStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(e.DeColor)))
      AddHandler bs.SelectionChanged,
      AddressOf Series_Select
      AddHandler bs.MouseEnter,
      AddressOf Tooltip_Open
      AddHandler bs.MouseLeave,
      AddressOf Tooltip_Close
      chart.Series.Add(bs)
    Next
  End Sub
  Public Sub MostrarV()
    Dim s As Collection = _Graph.SortNombre
    For i As Integer = 1 To s.Count
      Dim e As m6GraphElement.GraphElement = s(i)
      ' Built like MostrarH, but with vertical ColumnSeries; the element color is fixed per series
      ' through DataPointStyle.
      Dim ls As New ColumnSeries
      Dim es As New List(Of KeyValuePair(Of String, Single)) From {
        New KeyValuePair(Of String, Single)("", e.Valor)
      }
      ls.Title = e.Nom
      ls.DependentValuePath = "Value"
      ls.IndependentValuePath = "Key"
      ls.IsSelectionEnabled = True
      ls.ItemsSource = es
      ls.DataPointStyle = New Style
      ls.DataPointStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(e.DeColor)))
      AddHandler ls.SelectionChanged,
      AddressOf Series_Select
      AddHandler ls.MouseEnter,
      AddressOf Tooltip_Open
      AddHandler ls.MouseLeave,
      AddressOf Tooltip_Close
      chart.Series.Add(ls)
    Next
  End Sub
  Public Sub MostrarP()
    Dim s As Collection = _Graph.SortNombre
    Dim es As New List(Of m6GraphSerie)
    ' One series carries every element, with Nombre on the category axis and Valor as height.
    Dim ls As New LineSeries
    With ls
      For i As Integer = 1 To s.Count
        Dim e As m6GraphElement.GraphElement = s(i)
        es.Add(New m6GraphSerie With {.Nombre = e.Nom, .Valor = e.Valor, .Color = New SolidColorBrush(e.DeColor)})
      Next

      .Title = ""
      .DependentValuePath = "Valor"
      .IndependentValuePath = "Nombre"
      .ItemsSource = es
      If _HasColor Then
        ' Point colors are bound only when the table supplied a color column; otherwise the
        ' default style remains.
        .DataPointStyle = New Style
        .DataPointStyle.Setters.Add(New Setter(Control.BackgroundProperty, New Binding("Color")))
      End If

      AddHandler .SelectionChanged,
                 AddressOf Series_Select
      AddHandler .MouseEnter,
                 AddressOf Tooltip_Open
      AddHandler .MouseLeave,
                 AddressOf Tooltip_Close

    End With
    chart.Series.Add(ls)
  End Sub
  Public Sub MostrarT()
    Dim s As Collection = _Graph.SortNombre
    Dim es As New List(Of m6GraphSerie)
    ' Slices bind their color and tooltip text to each m6GraphSerie. No mouse handlers are
    ' attached, so the title changes only through selection in Series_Select.
    Dim ps As New PieSeries
    With ps
      For i As Integer = 1 To s.Count
        Dim e As m6GraphElement.GraphElement = s(i)
        es.Add(New m6GraphSerie With {.Nombre = e.Nom, .Valor = e.Valor, .Color = New SolidColorBrush(e.DeColor)})
      Next

      .Title = ""
      .DependentValuePath = "Valor"
      .IndependentValuePath = "Nombre"
      .ItemsSource = es
      .IsSelectionEnabled = True
      .DataPointStyle = New Style
      .DataPointStyle.Setters.Add(New Setter(Control.BackgroundProperty, New Binding("Color")))

      .DataPointStyle.Setters.Add(New Setter(FrameworkElement.ToolTipProperty, New Binding("Nombre")))

      AddHandler .SelectionChanged,
                 AddressOf Series_Select
    End With
    chart.Series.Add(ps)

  End Sub
  Public Sub Show()
    ' Only refreshes btnLupa visibility from the current AccionesClick count.
    HabilitarClick()
  End Sub
End Class
