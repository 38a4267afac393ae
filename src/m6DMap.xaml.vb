' Draws a choropleth map from a shapefile, colouring each region by a number taken from a
' DataTable, with everything configured by one "·"-separated parameter string. Params must be set
' first, and then Show, which loads the shapefile named by Tipo, sets the tooltip and label
' patterns, builds the colour scale and turns on selection only when AccionesClick has entries.
' Setting Table after that copies each row's YPath value onto the region whose name matches its
' XPath key. Selecting a region writes its name into Panel's subtitle and raises m6DMap_Click, so
' Panel must be set before any selection arrives.
Imports DevExpress.Xpf.Map
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class m6DMap
    Inherits UserControl

    ''' <summary>
    ''' Each member's value is the position of its field in Params, so the order here must match the
    ''' parameter string; Tipo, for example, is the third field (index 2).
    ''' </summary>
    Enum eParámetros
        Control
        LinkDBSel
        Tipo
        PopUp
        Etiquetas
        Leyenda
        XPath
        YPath
        Escala
    End Enum

    Public Event m6DMap_Click(sender As Object, sPoint As String)
    Public AccionesClick As New Collection

    Private saParams() As String
    Private sParams As String = ""
    Private sLinkDB As String = ""
    Private lVarSet As Boolean
    Private nLinkForm As Integer = 0

    Private _Panel As m6DPanel = Nothing

    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            ' Fields past the end of the string read as "", so "a·b" gives "" for Tipo and every
            ' later field.
            If saParams.GetLength(0) > Indice Then
                Return saParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Params As String
        Set(value As String)
            sParams = value
            saParams = value.Split("·")
        End Set
        Get
            Return sParams
        End Get
    End Property
    Public Property LinkDB As String
        Set(value As String)
            sLinkDB = value
        End Set
        Get
            Return sLinkDB
        End Get
    End Property
    Public Property VarSet As Boolean
        Set(value As Boolean)
            lVarSet = value
        End Set
        Get
            Return lVarSet
        End Get
    End Property
    Public Property LinkForm As Integer
        Get
            Return nLinkForm
        End Get
        Set(value As Integer)
            ' Zero removes the "M6LNK" action, and a new non-zero value replaces it, so the
            ' collection holds at most one such entry. Setting the same non-zero value again
            ' changes nothing.
            If value = 0 Then
                nLinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                If value <> nLinkForm Then
                    nLinkForm = value
                    If AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Remove("M6LNK")
                    End If
                    AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                End If
            End If
        End Set
    End Property
    Public Property Panel As m6DPanel
        Get
            Return _Panel
        End Get
        Set(value As m6DPanel)
            _Panel = value
        End Set
    End Property
    Public WriteOnly Property Table As DataTable
        Set(value As DataTable)
            ' Show must run first, because Mostrar reads the region name attribute from the
            ' tooltip pattern that Show builds.
            Mostrar(value)
        End Set
    End Property
    Private Sub Mostrar(dt As DataTable)
        map.ZoomToFitLayerItems()
        If Not IsNothing(dt) Then
            ' Keying the table on the XPath column lets Rows.Contains and Find look up a row by
            ' region name.
            dt.PrimaryKey = New DataColumn() {dt.Columns(aParams(eParámetros.XPath))}
            For Each item As MapItem In mapFile.DisplayItems
                Dim campito As MapItemAttribute
                ' The name attribute is taken from the tooltip pattern. "{ADMIN_NAME} : {X:N2}"
                ' splits at ":" to "{ADMIN_NAME} ", which is trimmed and stripped of braces to
                ' give "ADMIN_NAME".
                Dim nombrecito As String = CType(item.Attributes(vector.ToolTipPattern.Split(":")(0).Trim().Replace("{", "").Replace("}", "")).Value, String)
                ' A region without the YPath attribute gets one set to 0, so the colouriser and
                ' tooltip always find a value. A region with no matching row keeps 0 or its
                ' earlier value.
                If IsNothing(item.Attributes(aParams(eParámetros.YPath))) Then
                    campito = New MapItemAttribute With {.Name = aParams(eParámetros.YPath), .Value = 0}
                    item.Attributes.Add(campito)
                Else
                    campito = item.Attributes(aParams(eParámetros.YPath))
                End If
                If dt.Rows.Contains(nombrecito) Then
                    campito.Value = dt.Rows.Find(nombrecito).Item(aParams(eParámetros.YPath))
                End If
            Next item
        End If
    End Sub
    ''' <summary>
    ''' A selected region is reported by its name, read from the attribute that ToolTipPattern
    ''' starts with, as Mostrar does. An empty selection reports "*".
    ''' </summary>
    Private Sub map_ItemClick(sender As Object, e As MapSelectionChangedEventArgs)
        Dim sPoint As String = "*"
        If e.Selection.Count > 0 Then
            Dim item As MapItem = e.Selection(0)
            sPoint = CType(item.Attributes(vector.ToolTipPattern.Split(":")(0).Trim().Replace("{", "").Replace("}", "")).Value, String)
        End If
        _Panel.Subtítulo = sPoint
        RaiseEvent m6DMap_Click(Me, sPoint)
    End Sub
    Public Sub Show()
        ' The Tipo field names the shapefile under /Controls/Mapas, so "spain" loads spain.shp.
        mapFile.FileUri = New Uri($"/Controls/Mapas/{aParams(eParámetros.Tipo)}.shp", UriKind.RelativeOrAbsolute)
        With map
            ' BeginInit and EndInit wrap the settings so the map applies them together.
            .BeginInit()
            .SelectionMode = ElementSelectionMode.Single
            .EnableScrolling = False
            .EnableZooming = True
            .ToolTipEnabled = aParams(eParámetros.PopUp) = "S"
            ' Selection is wired only when click actions exist, so LinkForm or AccionesClick must
            ' be filled before Show.
            If AccionesClick.Count > 0 Then AddHandler .SelectionChanged, AddressOf map_ItemClick
            If aParams(eParámetros.Leyenda) = "S" Then
                Dim leyenda As ColorListLegend = New ColorListLegend With {.Layer = vector}
                .Legends.Add(leyenda)
            End If
            With vector
                Select Case aParams(eParámetros.Tipo)
                    Case "spain"
                        .ToolTipPattern = "{ADMIN_NAME}"
                        mapFileO.Pattern = "{ADMIN_NAME}"
                    Case "usa_st"
                        .ToolTipPattern = "{STATE_NAME}"
                        mapFileO.Pattern = "{STATE_NAME}"
                    Case Else
                        .ToolTipPattern = "{NAME}"
                        mapFileO.Pattern = "{NAME}"
                End Select
                ' The value is appended in N2 format, so "{NAME}" becomes "{NAME} : {Y:N2}" when
                ' YPath is Y.
                .ToolTipPattern = .ToolTipPattern & " : {" & aParams(eParámetros.YPath) & ":N2}"
                Dim c As ChoroplethColorizer = New ChoroplethColorizer With
                {
                    .ValueProvider = New ShapeAttributeValueProvider With {.AttributeName = aParams(eParámetros.YPath)},
                    .RangeStops = New DoubleCollection
                }
                ' Escala lists the colour range stops joined by "+". For example "0+100+500" gives
                ' stops 0, 100 and 500, and CDbl reads each one using the current culture.
                For Each item As String In aParams(eParámetros.Escala).Split("+")
                    c.RangeStops.Add(CDbl(item))
                Next item
                .Colorizer = c
                .EnableSelection = AccionesClick.Count > 0
            End With
            ' Region labels use the same name pattern as the tooltip and appear only when
            ' Etiquetas is "S".
            If aParams(eParámetros.Etiquetas) = "S" Then
                mapFileO.VisibilityMode = VisibilityMode.Visible
            Else
                mapFileO.VisibilityMode = VisibilityMode.Hidden
            End If
            .EndInit()
        End With
    End Sub
End Class
