Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

    ''' <summary>
    ''' Builds the screen from the form's metadata. pan gets one grid per panel column (the columns
    ''' that m6Divisor starts), each holding its panels one per row. The controls then follow in
    ''' order: each one goes into the current line of the current panel, and the grids, data forms
    ''' and other block controls each take a star-height row of the panel's panH0. An m6Label makes
    ''' the panel whose Label is its ID the current one. Every control is listed in _m6cns, and the
    ''' grids and data forms get their columns from LlegirControlsGrid and LlegirControlsData.
    ''' </summary>
    Private Sub LlegirControls()
        ' The panel that receives the next controls. It is set to the first panel in Panels below,
        ' and only an m6Label moves it to another panel. Colocar, NovaLinia and TancarPanel all
        ' work on whichever panel it holds.
        Dim mPan As Panel = Nothing
        ' Each control increments this before taking it, so the first control read gets TabIndex
        ' 0. Labels share the same counter as the other controls.
        Dim nTab As Integer = -1
        ' lBR means the last control placed in a line had NewLine set. lCol means the current line
        ' already holds a visible control. lPan means the current panel has received a visible
        ' control, and TancarPanel reads it. Colocar updates all three by reference.
        Dim lBR As Boolean = False, lCol As Boolean = False, lPan As Boolean = False
        Dim nCols As Integer = 0

        ' nCols ends as the highest Col plus one. For example, panels with Col 0, 0 and 2 give
        ' nCols = 3, and column 1 then gets an empty grid.
        For Each m6Panel As Datos.Datos.Panel In _m6.Conexión.DatosForm.Panels
            nCols = Math.Max(nCols, m6Panel.Col + 1)
        Next
        ' With no panels the screen cannot be built, as in the pattern forms.
        If nCols = 0 Then
            ' With no panels there is no first panel for mPan, so the method leaves before
            ' anything is added to pan.
            MsgBox("Faltan paneles !", MsgBoxStyle.Critical)
            Mdi.btnLeft.PerformClick(True)
            Exit Sub
        End If
        ' Indexed by the panels' Col value, which the first pass guarantees is below nCols.
        Dim aCols(nCols - 1) As Grid
        For j As Integer = 0 To nCols - 1
            ' Star widths split pan evenly between the columns. With one column no definition is
            ' added here, and the single grid sits in column 0.
            If nCols > 1 Then _frm.pan.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            aCols(j) = New Grid
            Grid.SetRow(aCols(j), 0)
            Grid.SetColumn(aCols(j), j)
            _frm.pan.Children.Add(aCols(j))
        Next
        ' panDoc spans every panel column, however many there are.
        Grid.SetColumnSpan(_frm.panDoc, nCols)

        ' This second pass keeps the Panels order, so within one column the panels stack in the
        ' order the form lists them.
        For Each m6Panel As Datos.Datos.Panel In _m6.Conexión.DatosForm.Panels
            Dim g As Grid = aCols(m6Panel.Col)
            ' Rows start at 1 px; ActualitzarPanels sets them to Auto.
            g.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Pixel)})
            ' IsIn is True while the panel's properties are copied from the metadata, and it is
            ' set back to False before the handlers are attached. The m6Label case brackets its
            ' own assignments the same way.
            Dim mP As New Panel
            With mP
                ' The panel stays Hidden until ActualitzarPanels decides between Visible and
                ' Collapsed.
                .Visibility = Visibility.Hidden
                .IsIn = True
                .Label = m6Panel.Panel
                .IsTabStop = False
                .Rows = m6Panel.Rows
                .Rows0 = m6Panel.Rows0
                .Estado = m6Panel.Estado
                .Visible = m6Panel.Visible
                .IsHight0 = m6Panel.IsHeigh0
                .IsIn = False
                AddHandler .Panel_Activate, AddressOf Panel_Activate
                AddHandler .Panel_IsExpandedChange, AddressOf Panel_IsExpandedChange
                AddHandler .Panel_IsVisibleChange, AddressOf Panel_IsVisibleChange
            End With
            g.Children.Add(mP)
            ' The panel takes the row just added, which is the last row of its column grid.
            Grid.SetRow(mP, g.RowDefinitions.Count - 1)
            ' The controls before the first m6Label go into the first panel.
            If IsNothing(mPan) Then mPan = mP
        Next
        ' The first panel gets a line now, so the controls read before any m6Label have somewhere
        ' to go.
        NovaLinia(mPan)

        ' Controles is read strictly in order. Where a control lands depends on the panel and line
        ' state left by the controls before it.
        For Each oc As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
            ' The element name is the LinkDB when there is one. Otherwise it is "_" plus the ID,
            ' so a control with ID 12 and no LinkDB is named "_12".
            Dim sNom As String = IIf(String.IsNullOrEmpty(oc.LinkDB), "_" & oc.ID, oc.LinkDB)
            ' The parameter string is Tipo, then "·" and Parametros when they exist, then twenty
            ' trailing "·". For example, Tipo m6Text with Parametros "A·B" gives "m6Text·A·B"
            ' followed by twenty separators.
            Dim sParams As String = IIf(String.IsNullOrEmpty(oc.Parametros), oc.Tipo, oc.Tipo & "·" & oc.Parametros) & "····················"
            Dim sDesc As String = "", sAlta As String = ""

            ' Element names can't hold "$" or spaces; ReLlegirControls maps the names the same way.
            sNom = sNom.Replace("$"c, "ç"c).Replace(" ", "")
            If oc.Obligatorio Then sDesc = " *"
            ' A code field overrides the mandatory marker: a control that is both Obligatorio and
            ' Codigo ends with " #", not " *".
            If oc.Codigo Then sDesc = " #"
            ' A SoloAlta control's description gets the "# " prefix, while sDesc is a suffix, so
            ' one label can carry both marks.
            If oc.SoloAlta Then sAlta = "# "

            ' A new line starts when the previous control asked for one and the current line
            ' already holds a visible control.
            If lBR And lCol Then
                NovaLinia(mPan)
                ' lBR is left True here. The next control placed in a line overwrites it with its
                ' own NewLine. An invisible control also sets lBR, but it never sets lCol, so
                ' NewLine on an invisible control still breaks the line only if a visible control
                ' is already in it.
                lCol = False
            End If

            ' A Tipo not listed below adds nothing to the screen and takes no TabIndex.
            Select Case oc.Tipo
                Case "m6Label"
                    ' Closes the current panel, and makes the label's panel the current one. The
                    ' panel's visibility comes from the form's Panels.
                    TancarPanel(mPan, lPan)
                    ' The label starts a fresh panel state, so visibility and line breaks never
                    ' carry over from the panel just closed.
                    lPan = False : lCol = False : lBR = False
                    ' Every panel in every column is searched, and the last panel whose Label
                    ' equals the ID wins. If none matches, mPan stays the panel just closed, and
                    ' the label's settings go to it.
                    For Each g As Grid In aCols
                        For Each mP As Panel In g.Children.OfType(Of Panel)()
                            If mP.Label = oc.ID Then mPan = mP
                        Next
                    Next
                    ' The label takes the next TabIndex from the same counter as the controls.
                    nTab += 1
                    With mPan
                        .IsIn = True
                        ' The panel gets the label's element name, which lets the name lookups
                        ' done over _m6cns find it.
                        .Name = sNom
                        .TabIndex = nTab
                        .Texto = oc.Label
                        .M6Enabled = oc.Enabled
                        .LinkDB = oc.LinkDB
                        .ToolTipC = oc.ToolTip
                        .IsIn = False
                        ' The label's CONTRACTED and EXPANDED actions are attached to the panel it
                        ' selects.
                        Accions(oc, "CONTRACTED", .AccionesContracted)
                        Accions(oc, "EXPANDED", .AccionesExpanded)
                    End With
                    ' A panel that already has lines gets no new line, so the following controls
                    ' continue its last line. This happens with a panel named by an earlier label,
                    ' or the first panel once it holds controls. TancarPanel has already removed
                    ' an empty last line, so that line is a filled one.
                    If mPan.pan.Children.Count = 0 Then NovaLinia(mPan)
                    ' The panel itself is listed in _m6cns along with its controls.
                    _m6cns.Add(mPan)
                Case "m6Divisor"
                    ' The divisors only start the panel columns, which Panels already holds.
                Case "m6Block"
                    ' A block sits at its own X and Y on the panel's canvas, where Rule outlines it.
                    Dim cn As New m6Block With {.Name = sNom, .LinkDB = oc.LinkDB, .Params = sParams}
                    With cn.m6Text
                        ' The inner m6Text takes its mask from the block's Máscara parameter,
                        ' which is read through the block's indexer after Params is set.
                        .Params = "m6Text·" & cn(m6Block.eParámetros.Máscara)
                        .Descripción = sAlta & oc.Label & sDesc
                        .LinkDB = oc.LinkDB
                        .Tamaño = oc.Tamano
                        .M6Enabled = oc.Enabled
                    End With
                    ' A block's visibility is set directly, because Colocar is not called for it.
                    cn.Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
                    mPan.panCanvas.Children.Add(cn)
                    _m6cns.Add(cn)
                Case "m6Text"
                    Dim cn As New m6Text
                    ' Colocar runs first, so the name, TabIndex, Tag and position are in place
                    ' before any property or handler is set.
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Text_Click, AddressOf m6Text_Click
                        AddHandler .m6Text_Changed, AddressOf m6Text_Changed
                        AddHandler .m6Text_DescChanged, AddressOf m6Text_DescChanged
                        AddHandler .m6Text_GotFocus, AddressOf m6Text_GotFocus
                        AddHandler .m6Text_ShowText, AddressOf m6Text_ShowText
                        AddHandler .m6Text_KeyDown, AddressOf m6Text_KeyDown
                        AddHandler .m6Text_ShowCalendar, AddressOf m6Text_ShowCalendar
                        AddHandler .m6Text_HideCalendar, AddressOf m6Text_HideCalendar
                        .Params = sParams
                        .Código = oc.Codigo
                        .Defecto = oc.Defecto
                        .Descripción = sAlta & oc.Label & sDesc
                        ' Only a form of Tipus "B" builds its texts outside maintenance mode.
                        .InMantenimiento = Tipus <> "B"c
                        .IsTabStop = True
                        .LinkDB = oc.LinkDB
                        ' A change is logged only when the metadata asks for it and the form's
                        ' Tipus is "M".
                        .Log = oc.LogChange And Tipus = "M"c
                        .M6Enabled = oc.Enabled
                        .Tamaño = oc.Tamano
                        ' Code fields always set their variable, even when VarSet is off.
                        .VarSet = oc.VarSet Or oc.Codigo
                        If Tipus <> "B"c Then .LinkForm = oc.FormD
                        ' When the text names a mask variable, the mask is that global variable's
                        ' value at the moment the screen is built.
                        If Not String.IsNullOrEmpty(.MáscaraLinkDB) Then .Máscara = _m6.Conexión.M6Global.VariableGet(.MáscaraLinkDB)
                        ' Each linked field's variable is reset to "" while the screen is built.
                        If Not String.IsNullOrEmpty(.LinkDB) Then _m6.Conexión.VariableSet(.LinkDB, "")
                        ' The first SoloAlta text of an L or P form on a TPV becomes cnDefTPV.
                        If oc.SoloAlta AndAlso "LP".IndexOf(Tipus) <> -1 AndAlso Not String.IsNullOrEmpty(Rutinas.TPV) AndAlso IsNothing(cnDefTPV) Then
                            ' The IsNothing test above means only the first qualifying text is
                            ' taken. Later SoloAlta texts keep DefTPV False.
                            cnDefTPV = cn
                            .DefTPV = True
                        End If
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "VALIDATING", .AccionesValidating)
                        ' Show runs once all the properties and actions are in place.
                        .Show()
                    End With
                    ' HasCodi only ever turns True here. Any visible code text or code checklist
                    ' sets it, and a later control cannot clear it.
                    If Not HasCodi Then HasCodi = oc.Codigo And oc.Visible
                Case "m6Check"
                    Dim cn As New m6Check
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Check_Click, AddressOf m6Check_Click
                        AddHandler .m6Check_Changed, AddressOf m6Check_Changed
                        AddHandler .m6Check_GotFocus, AddressOf m6Check_GotFocus
                        AddHandler .m6Check_KeyDown, AddressOf m6Check_KeyDown
                        .Params = sParams
                        .Defecto = oc.Defecto
                        .Descripción = sAlta & oc.Label & sDesc
                        .IsTabStop = True
                        .LinkDB = oc.LinkDB
                        .Log = oc.LogChange And Tipus = "M"c
                        .M6Enabled = oc.Enabled
                        .VarSet = oc.VarSet Or oc.Codigo
                        If Tipus <> "B"c Then .LinkForm = oc.FormD
                        If Not String.IsNullOrEmpty(.LinkDB) Then _m6.Conexión.VariableSet(.LinkDB, "")
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "VALIDATING", .AccionesValidating)
                        .Show()
                    End With
                Case "m6CheckList"
                    Dim cn As New m6CheckList
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6CheckList_Changed, AddressOf m6CheckList_Changed
                        AddHandler .m6CheckList_Click, AddressOf m6CheckList_Click
                        AddHandler .m6CheckList_KeyDown, AddressOf m6CheckList_KeyDown
                        .Params = sParams
                        .Código = oc.Codigo
                        .Defecto = oc.Defecto
                        .Descripción = sAlta & oc.Label & sDesc
                        .InMantenimiento = Tipus <> "B"c
                        .LinkDB = oc.LinkDB
                        .Log = oc.LogChange And Tipus = "M"c
                        .M6Enabled = oc.Enabled
                        .Tamaño = oc.Tamano
                        .VarSet = oc.VarSet Or oc.Codigo
                        ' The width is taken from Ancho after Params and Tamaño are assigned.
                        .Width = .Ancho
                        If Tipus <> "B"c Then .LinkForm = oc.FormD
                        If Not String.IsNullOrEmpty(.LinkDB) Then _m6.Conexión.VariableSet(.LinkDB, "")
                        Accions(oc, "CLICK", .AccionesClick)
                        ' Unlike buttons and links, a checklist enables clicking only when it has
                        ' CLICK actions.
                        If .AccionesClick.Count > 0 Then .HabilitarClick()
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "VALIDATING", .AccionesValidating)
                        .Show()
                    End With
                    If Not HasCodi Then HasCodi = oc.Codigo And oc.Visible
                Case "m6Button"
                    Dim cn As New m6Button
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Button_Click, AddressOf m6Button_Click
                        .Params = sParams
                        .Descripción = sAlta & oc.Label & sDesc
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        ' Defecto is reused as the button's SubLinks.
                        .SubLinks = oc.Defecto
                        ' The label shows only when the ShowLabel parameter is exactly "S".
                        .ShowLabel = .aParams(m6Button.eParámetros.ShowLabel) = "S"
                        If IsNothing(oc.Imagen) Then
                            .Imagen = Nothing
                        Else
                            ' The image bytes from the metadata are wrapped in a MemoryStream for
                            ' the button.
                            .Imagen = New MemoryStream(CType(oc.Imagen, Byte()))
                        End If
                        If Tipus <> "B"c Then .LinkForm = oc.FormD
                        Accions(oc, "CLICK", .AccionesClick)
                        ' A button with click actions leaves the focus on the field being edited.
                        .Focusable = .AccionesClick.Count = 0
                        .HabilitarClick()
                        .Show()
                    End With
                Case "m6Link"
                    Dim cn As New m6Link
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Link_Click, AddressOf m6Link_Click
                        .Params = sParams
                        .Descripción = sAlta & oc.Label & sDesc
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        .SubLinks = oc.Defecto
                        If Tipus <> "B"c Then .LinkForm = oc.FormD
                        Accions(oc, "CLICK", .AccionesClick)
                        ' As with buttons, a link with click actions does not take the focus.
                        .Focusable = .AccionesClick.Count = 0
                        .HabilitarClick()
                        .Show()
                    End With
                Case "m6Picture"
                    Dim cn As New m6Picture
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Picture_Changed, AddressOf m6Picture_Changed
                        ' A picture's click event is handled by m6Picture_Drag.
                        AddHandler .m6Picture_Click, AddressOf m6Picture_Drag
                        .Params = sParams
                        ' Pictures and documents get the SoloAlta prefix but never the " *" or "
                        ' #" suffix.
                        .Descripción = sAlta & oc.Label
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        .Tamaño = oc.Tamano
                        .VarSet = oc.VarSet
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6Doc"
                    Dim cn As New m6Doc
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        ' The data connection object is given before the handlers and properties.
                        .m6 = _m6
                        AddHandler .m6Doc_Changed, AddressOf m6Doc_Changed
                        AddHandler .m6Doc_Open, AddressOf m6Doc_Open
                        AddHandler .m6Doc_Close, AddressOf m6Doc_Close
                        AddHandler .m6Doc_Click, AddressOf m6Doc_Click
                        .Params = sParams
                        .Descripción = sAlta & oc.Label
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                    ' With a document field, UpdateDocs stores the documents on save.
                    _Docs = True
                Case "m6Gauge"
                    Dim cn As New m6Gauge
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Gauge_Changed, AddressOf m6Gauge_Changed
                        .Params = sParams
                        ' Gauges, graphs, gadgets and the grid-like controls take the plain label,
                        ' with no SoloAlta prefix or code or mandatory marks.
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .Tamaño = oc.Tamano
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6Calendar"
                    Dim cn As New m6Calendar
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Calendar_Changed, AddressOf m6Calendar_Changed
                        AddHandler .m6Calendar_DayChanged, AddressOf m6Calendar_DayChanged
                        .Params = sParams
                        .Defecto = oc.Defecto
                        .LinkDB = oc.LinkDB
                        .Log = oc.LogChange And Tipus = "M"c
                        .VarSet = oc.VarSet
                        ' This calendar's Enabled flag goes to IsEnabled, while m6CalendarA below
                        ' takes it as Editable.
                        .IsEnabled = oc.Enabled
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "VALIDATING", .AccionesValidating)
                    End With
                Case "m6CalendarA"
                    Dim cn As New m6CalendarA
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6CalendarA_Changed, AddressOf m6CalendarA_Changed
                        AddHandler .m6CalendarA_DayChanged, AddressOf m6CalendarA_DayChanged
                        .Params = sParams
                        .Defecto = oc.Defecto
                        .LinkDB = oc.LinkDB
                        .VarSet = oc.VarSet
                        .Editable = oc.Enabled
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "DAYCHANGED", .AccionesDayChanged)
                    End With
                Case "m6Html"
                    Dim cn As New m6Html
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Html_Changed, AddressOf m6Html_Changed
                        .Params = sParams
                        .Defecto = oc.Defecto
                        .Descripción = sAlta & oc.Label & sDesc
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                    ' _Htmls records that the form holds at least one m6Html.
                    _Htmls = True
                Case "m62FA"
                    Dim cn As New m62FA
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m62FA_Changed, AddressOf m62FA_Changed
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6GPS"
                    Dim cn As New m6GPS
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6GPS_Changed, AddressOf m6GPS_Changed
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6Gadget"
                    Dim cn As New m6Gadget
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Gadget_Click, AddressOf m6Gadget_Click
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        Accions(oc, "CLICK", .AccionesClick)
                    End With
                Case "m6PortCom"
                    Dim cn As New m6PortCom
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6PortCom_Changed, AddressOf m6PortCom_Changed
                        .Params = sParams
                        .Defecto = oc.Defecto
                        .LinkDB = oc.LinkDB
                        .VarSet = oc.VarSet
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6Timer"
                    Dim cn As New m6Timer
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Timer_Tick, AddressOf m6Timer_Tick
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        Accions(oc, "TICK", .AccionesTick)
                    End With
                Case "m6WebRequest"
                    Dim cn As New m6WebRequest
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6WebRequest_Changed, AddressOf m6WebRequest_Changed
                        AddHandler .m6WebRequest_Send, AddressOf m6WebRequest_Send
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6MensajeM6"
                    Dim cn As New m6MensajeM6
                    Colocar(cn, oc, sNom, False, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                    End With
                Case "m6Graph"
                    Dim cn As New m6Graph
                    ' A graph of size 0 is a block of its own; otherwise it sits in the line.
                    Colocar(cn, oc, sNom, oc.Tamano = 0, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Graph_Changed, AddressOf m6Graph_Changed
                        AddHandler .m6Graph_Click, AddressOf m6Graph_Click
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .Tamaño = oc.Tamano
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                        .Show()
                    End With
                Case "m6Grid"
                    Dim cn As New m6Grid2
                    ' Grids are always blocks. Colocar still places an invisible grid in the
                    ' current line, collapsed, and not in a block row.
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        ' m6Grid2 and m6Grid2Card share their handler set through
                        ' AfegirHandlersGrid, while m6TGrid attaches its own handlers below.
                        AfegirHandlersGrid(cn)
                        AddHandler .m6Grid_PrintExport, AddressOf m6Grid_PrintExport
                        AddHandler .m6Grid_UpdAll, AddressOf m6Grid_UpdAll
                        .Params = sParams
                        .Conexión = _m6.Conexión
                        ' Only an m6Grid2 whose AutoRefresh parameter is "S" is reloaded by
                        ' ActualitzarGridsDatas.
                        .AutoRefresh = .AParams(m6Grid2.eParámetros.AutoRefresh) = "S"
                        .MultiSelección = .AParams(m6Grid2.eParámetros.MultiSelección) = "S"
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        ' AccionsGrid attaches the CLICK, CHANGED, SCROLL and SCROLLED actions.
                        AccionsGrid(oc, cn)
                        Accions(oc, "COL_EDITED", .AccionesColEdited)
                    End With
                    ' The grid's columns are read after Params, Conexión and LinkForm are set.
                    LlegirControlsGrid(cn)
                Case "m6TGrid"
                    Dim cn As New m6TGrid
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
                        AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
                        AddHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
                        AddHandler .m6Grid_Scroll, AddressOf m6Grid_Scroll
                        AddHandler .m6Grid_Scrolled, AddressOf m6Grid_Scrolled
                        .Params = sParams
                        .Conexión = _m6.Conexión
                        .MultiSelección = .aParams(m6TGrid.eParámetros.MultiSelección) = "S"
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        AccionsGrid(oc, cn)
                    End With
                    LlegirControlsGrid(cn)
                Case "m6GridCard"
                    Dim cn As New m6Grid2Card
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AfegirHandlersGrid(cn)
                        .Params = sParams
                        .Conexión = _m6.Conexión
                        .MultiSelección = .AParams(m6Grid2Card.eParámetros.MultiSelección) = "S"
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        AccionsGrid(oc, cn)
                        Accions(oc, "DROP", .AccionesDrop)
                    End With
                    LlegirControlsGrid(cn)
                ' Both metadata types build the same m6DataRW control.
                Case "m6DataR", "m6DataRW"
                    Dim cn As New m6DataRW
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        .m6 = _m6
                        AddHandler .m6DataRW_Activated, AddressOf m6DataRW_Activated
                        AddHandler .m6DataRW_ButtonClick, AddressOf m6DataRW_ButtonClick
                        AddHandler .m6DataRW_CódigoChanged, AddressOf m6DataRW_CódigoChanged
                        AddHandler .m6DataRW_DoubleClick, AddressOf m6DataRW_DobleClick
                        AddHandler .m6DataRW_Estatdata, AddressOf m6DataRW_EstatData
                        AddHandler .m6DataRW_Focused, AddressOf m6DataRW_Focused
                        AddHandler .m6DataRW_FunciónEnd, AddressOf m6DataRW_FunciónEnd
                        AddHandler .m6DataRW_KeyDown, AddressOf m6DataRW_KeyDown
                        AddHandler .m6DataRW_Scroll, AddressOf m6DataRW_Scroll
                        AddHandler .m6DataRW_Scrolled, AddressOf m6DataRW_Scrolled
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "SCROLL", .AccionesScroll)
                        Accions(oc, "SCROLLED", .AccionesScrolled)
                    End With
                    ' LlegirControlsData names the fields after the data form, so Name is set first.
                    LlegirControlsData(cn)
                Case "m6EditGrid"
                    Dim cn As New m6EditGrid
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        .m6 = _m6
                        AddHandler .m6Grid_ButtonCLick, AddressOf m6EditGrid_ButtonClick
                        AddHandler .m6Grid_CódigoChanged, AddressOf m6EditGrid_CódigoChanged
                        AddHandler .m6Grid_ColChanged, AddressOf m6EditGrid_ColChanged
                        AddHandler .m6Grid_DobleClick, AddressOf m6EditGrid_DobleClick
                        AddHandler .m6Grid_Refresh, AddressOf m6EditGrid_Refresh
                        AddHandler .m6Grid_RowChanged, AddressOf m6EditGrid_RowChanged
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6DataColumn"
                    ' A column belongs to the edit grid read before it.
                    _m6cns.OfType(Of m6EditGrid)().Last().Columns.Add(New m6DataColumn(oc))
                Case "m6CrossGrid"
                    Dim cn As New m6CrossGrid
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6CrossGrid_Changed, AddressOf m6CrossGrid_Changed
                        AddHandler .m6CrossGrid_DobleClick, AddressOf m6CrossGrid_DobleClick
                        AddHandler .m6CrossGrid_RowEdited, AddressOf m6CrossGrid_RowEdited
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "CHANGED", .AccionesChanged)
                        Accions(oc, "ROW_EDITED", .AccionesRowEdited)
                    End With
                Case "m6FreeGrid"
                    Dim cn As New m6FreeGrid
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6FreeGrid_Click, AddressOf m6FreeGrid_Click
                        AddHandler .m6FreeGrid_ColEdited, AddressOf m6FreeGrid_ColEdited
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .Editable = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "COL_EDITED", .AccionesColEdited)
                    End With
                Case "m6Gantt"
                    Dim cn As New m6Gantt
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Gantt_Actualizar, AddressOf m6Gantt_Actualizar
                        AddHandler .m6Gantt_Click, AddressOf m6Gantt_Click
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                    End With
                Case "m6Draw"
                    Dim cn As New m6Draw
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Draw_Changed, AddressOf m6Draw_Changed
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .M6Enabled = oc.Enabled
                        .VarSet = oc.VarSet
                    End With
                    ' With a drawing, ActualitzarControls reads the procedures' images too.
                    _HasDraw = True
                Case "m6Mapa"
                    Dim cn As New m6Mapa
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Mapa_Actualizar, AddressOf m6Mapa_Actualizar
                        AddHandler .m6Mapa_Click, AddressOf m6Mapa_Click
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                    End With
                Case "m6Pdf"
                    Dim cn As New m6Pdf
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Pdf_Changed, AddressOf m6Pdf_Changed
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .VarSet = oc.VarSet
                        Accions(oc, "CHANGED", .AccionesChanged)
                    End With
                Case "m6Schedulle"
                    Dim cn As New m6Schedulle
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6Schedulle_Actualizar, AddressOf m6Schedulle_Actualizar
                        AddHandler .m6Schedulle_Click, AddressOf m6Schedulle_Click
                        AddHandler .m6Schedulle_Drop, AddressOf m6Schedulle_Drop
                        AddHandler .m6Schedulle_Releer, AddressOf m6Schedulle_Releer
                        .Params = sParams
                        .Descripción = oc.Label
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                    End With
                Case "m6DropPanel"
                    Dim cn As New m6DropPanel
                    Colocar(cn, oc, sNom, True, mPan, nTab, lBR, lCol, lPan)
                    With cn
                        AddHandler .m6DropPanel_Click, AddressOf m6DropPanel_Click
                        AddHandler .m6DropPanel_DropColumn, AddressOf m6DropPanel_DropColumn
                        AddHandler .m6DropPanel_DropElement, AddressOf m6DropPanel_DropElement
                        .Params = sParams
                        .LinkDB = oc.LinkDB
                        .LinkForm = oc.FormD
                        .M6Enabled = oc.Enabled
                        Accions(oc, "CLICK", .AccionesClick)
                        Accions(oc, "DROP", .AccionesDrop)
                    End With
            End Select
        Next
        ' The panel that is current after the last control is closed the same way an m6Label
        ' closes the one before it.
        TancarPanel(mPan, lPan)
    End Sub
    ''' <summary>
    ''' The form may close only while no data form has pending rows and no edit grid is editing.
    ''' Otherwise the NotClose message shows.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean
        ' The result is kept in _Tancant, which Close returns as well.
        _Tancant = ComprovarDataR()
        If Not _Tancant Then
            Beep()
            Activar()
            ' Both the message and its title are read through LeerMensaje, with the keys
            ' "NotClose" and "END".
            MsgBox(_m6.Conexión.M6Global.LeerMensaje("NotClose"), MsgBoxStyle.Information, _m6.Conexión.M6Global.LeerMensaje("END"))
        End If
        Return _Tancant
    End Function
    ''' <summary>
    ''' Closes as CanCloseFrm allows. The form's close procedure, if any, runs before the screen is
    ''' dropped.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        If CanCloseFrm() Then
            ' The close procedure runs only when one is set, and only after CanCloseFrm has
            ' allowed the close.
            If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)
            ' Once both references are cleared, methods that use _frm, such as ActualitzarPanels
            ' or ActualizarHtmls, have no screen to work on.
            frm = Nothing
            _frm = Nothing
        End If
        ' This is the value CanCloseFrm left, so a refused close returns False and keeps the
        ' screen.
        Return _Tancant
    End Function
    ''' <summary>
    ''' Puts a control in the current panel: in its current line, or, for a block, in a star-height
    ''' row of its own in panH0, which also ends the line. Visible controls in a line get a 10 px
    ''' right margin. Every control takes the next TabIndex and is listed in _m6cns.
    ''' </summary>
    Private Sub Colocar(ByVal cn As UserControl, ByVal oc As Datos.Datos.Control, ByVal sNom As String, ByVal lBloc As Boolean,
                        ByVal mPan As Panel, ByRef nTab As Integer, ByRef lBR As Boolean, ByRef lCol As Boolean, ByRef lPan As Boolean)
        ' Every control takes a TabIndex, whether it is visible or not.
        nTab += 1
        cn.Name = sNom
        cn.TabIndex = nTab
        ' The Tag holds the panel the control was placed in.
        cn.Tag = mPan
        cn.Visibility = IIf(oc.Visible, Visibility.Visible, Visibility.Collapsed)
        ' Only a visible control can be a block. An invisible block goes down the line path: it is
        ' collapsed, gets no margin and leaves lCol as it was.
        If lBloc And oc.Visible Then
            With mPan
                ' An empty last line is dropped before the block.
                Dim p As StackPanel = .pan.Children(.pan.Children.Count - 1)
                ' For example, a block that follows a line break finds an empty last line and
                ' removes it before taking its row.
                If p.Children.Count = 0 Then .pan.Children.Remove(p)
                ' Setting IsHight0 is what lets ActualitzarPanels stretch this panel's block rows.
                .IsHight0 = True
                .panH0.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
                .panH0.Children.Add(cn)
                Grid.SetRow(cn, .panH0.RowDefinitions.Count - 1)
                ' A new line opens, so the next in-line controls sit below the block and not
                ' beside the controls before it.
                NovaLinia(mPan)
            End With
            cn.HorizontalAlignment = HorizontalAlignment.Stretch
            cn.VerticalAlignment = VerticalAlignment.Stretch
            ' The block ends the current line, so a pending NewLine from the previous control is
            ' dropped.
            lPan = True : lCol = False : lBR = False
        Else
            Dim p As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
            cn.VerticalAlignment = VerticalAlignment.Top
            If oc.Visible Then
                ' Only visible controls get the 10 px right margin and mark the line and the panel
                ' as used.
                cn.Margin = New Thickness(0, 0, 10, 0)
                lPan = True : lCol = True
            End If
            p.Children.Add(cn)
            ' Each control in a line sets lBR, even an invisible one, and so decides whether the
            ' next control starts a new line.
            lBR = oc.NewLine
        End If
        ' Blocks and in-line controls alike are listed in _m6cns in reading order, and the later
        ' lookups by name, type or order rely on that order.
        _m6cns.Add(cn)
    End Sub
    ''' <summary>
    ''' Adds an empty horizontal line to the panel. Every line after the first has a 10 px top margin.
    ''' </summary>
    Private Shared Sub NovaLinia(ByVal mPan As Panel)
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Left}
        ' The first line of a panel gets no top margin, so the panel's content starts flush.
        If mPan.pan.Children.Count > 0 Then p.Margin = New Thickness(0, 10, 0, 0)
        mPan.pan.Children.Add(p)
    End Sub
    ''' <summary>
    ''' Drops the panel's empty last line. A panel left with lines none of whose controls is
    ''' visible is hidden.
    ''' </summary>
    Private Shared Sub TancarPanel(ByVal mPan As Panel, ByVal lPan As Boolean)
        ' A panel with no lines is left unchanged.
        If mPan.pan.Children.Count > 0 Then
            Dim p As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
            ' Only one empty trailing line can exist, because NovaLinia never adds a line after an
            ' empty one.
            If p.Children.Count = 0 Then mPan.pan.Children.Remove(p)
        End If
        ' Visible can only be cleared here, never set. A panel that had no visible control ends
        ' hidden even if Panels marked it Visible. A panel with no lines left keeps its Visible as
        ' it is.
        If mPan.pan.Children.Count > 0 Then mPan.Visible = mPan.Visible And lPan
    End Sub
    ''' <summary>
    ''' Adds the control's actions of event sEvento (CLICK, CHANGED and so on) to cAccions.
    ''' </summary>
    Private Shared Sub Accions(ByVal oc As Datos.Datos.Control, ByVal sEvento As String, ByVal cAccions As Object)
        ' Actions are added in the order AccionesControl lists them.
        For Each oa As Datos.Datos.ControlAccion In oc.AccionesControl
            ' The stored event name is upper-cased before the comparison, and callers pass sEvento
            ' already in upper case. cAccions is late-bound, so any collection with an Add method
            ' taking an m6Acción works.
            If oa.Evento.ToUpper = sEvento Then cAccions.Add(New m6Acción(oa.Accion, oa.ObjetoDB))
        Next
    End Sub
    ''' <summary>
    ''' The collection properties are resolved at run time, so cn must expose AccionesClick,
    ''' AccionesChanged, AccionesScroll and AccionesScrolled.
    ''' </summary>
    Private Shared Sub AccionsGrid(ByVal oc As Datos.Datos.Control, ByVal cn As Object)
        Accions(oc, "CLICK", cn.AccionesClick)
        Accions(oc, "CHANGED", cn.AccionesChanged)
        Accions(oc, "SCROLL", cn.AccionesScroll)
        Accions(oc, "SCROLLED", cn.AccionesScrolled)
    End Sub
    ''' <summary>
    ''' The grid events that m6Grid2 and m6Grid2Card share.
    ''' </summary>
    Private Sub AfegirHandlersGrid(ByVal cn As Object)
        ' The same nine handlers are attached through each concrete type, so any other type
        ' reaching here is cast to m6Grid2Card.
        If TypeOf cn Is m6Grid2 Then
            With CType(cn, m6Grid2)
                AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
                ' On both types, ColChanged is handled by m6Grid_ColEdited.
                AddHandler .m6Grid_ColChanged, AddressOf m6Grid_ColEdited
                AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
                AddHandler .m6Grid_Drop, AddressOf m6Grid_Drop
                AddHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
                AddHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
                AddHandler .m6Grid_Scroll, AddressOf m6Grid_Scroll
                AddHandler .m6Grid_Scrolled, AddressOf m6Grid_Scrolled
                AddHandler .m6Grid_ShowText, AddressOf m6Grid_ShowText
            End With
        Else
            With CType(cn, m6Grid2Card)
                AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
                AddHandler .m6Grid_ColChanged, AddressOf m6Grid_ColEdited
                AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
                AddHandler .m6Grid_Drop, AddressOf m6Grid_Drop
                AddHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
                AddHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
                AddHandler .m6Grid_Scroll, AddressOf m6Grid_Scroll
                AddHandler .m6Grid_Scrolled, AddressOf m6Grid_Scrolled
                AddHandler .m6Grid_ShowText, AddressOf m6Grid_ShowText
            End With
        End If
    End Sub
    ''' <summary>
    ''' Reloads the grids and data forms from their M6LEC procedures, as Mostrar loads them, and
    ''' returns each one to the row it was on. A grid with a filter keeps it; an m6Grid2 without
    ''' AutoRefresh is left as it is.
    ''' </summary>
    Private Sub ActualitzarGridsDatas()
        ' The controls are reloaded in their _m6cns order, which is the order the screen was
        ' built.
        For Each cn As UserControl In _m6cns
            If TypeOf cn Is m6Grid2 Then
                With CType(cn, m6Grid2)
                    ' A grid whose linked form has no M6LEC procedure is left with its current
                    ' data.
                    Dim sLec As String = ObjetoLEC(.LinkForm)
                    If .AutoRefresh And Not String.IsNullOrEmpty(sLec) Then
                        ' The current row's code is read before the data is replaced, so
                        ' PosicionarGrid can return to that row afterwards.
                        Dim sCódigo As String = .CódigoDtg
                        ' A master-detail grid is reloaded as a whole DataSet, and any other grid
                        ' as a single table.
                        If .IsMasterDetail Then
                            .DS = _m6.Conexión.DeSPaDataset(sLec)
                        Else
                            .Table = _m6.Conexión.DeSPaTable(sLec)
                        End If
                        .PosicionarGrid(sCódigo)
                    End If
                End With
            ElseIf TypeOf cn Is m6Grid2Card Then
                With CType(cn, m6Grid2Card)
                    Dim sLec As String = ObjetoLEC(.LinkForm)
                    If Not String.IsNullOrEmpty(sLec) Then
                        Dim sCódigo As String = .CódigoDtg
                        .Table = _m6.Conexión.DeSPaTable(sLec)
                        .PosicionarGrid(sCódigo)
                    End If
                End With
            ElseIf TypeOf cn Is m6TGrid Then
                With CType(cn, m6TGrid)
                    Dim sLec As String = ObjetoLEC(.LinkForm)
                    If Not String.IsNullOrEmpty(sLec) Then
                        Dim sCódigo As String = .CódigoDtg
                        ' The filter is saved before the table is replaced and applied again
                        ' afterwards.
                        Dim sFiltro As String = .Filtro
                        .Table = _m6.Conexión.DeSPaTable(sLec)
                        If Not String.IsNullOrEmpty(sFiltro) Then .Filtrar(sFiltro)
                        .PosicionarGrid(sCódigo)
                    End If
                End With
            ElseIf TypeOf cn Is m6DataRW Then
                With CType(cn, m6DataRW)
                    Dim sLec As String = ObjetoLEC(.LinkForm)
                    If Not String.IsNullOrEmpty(sLec) Then
                        Dim sCódigo As String = .CódigoDtr
                        .Table = _m6.Conexión.DeSPaTable(sLec)
                        .PosicionarDataRW(sCódigo)
                    End If
                End With
            End If
            ' A rejected token logs out and stops the reload.
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                Acció("LogOutToken")
                Exit Sub
            End If
        Next
        ' Once the reload is done, the TPV text takes the focus when there is one. Otherwise the
        ' focus goes back to _CnFocus, if it is set.
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(_CnFocus) Then _CnFocus.Focus()
        Else
            cnDefTPV.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The M6LEC procedure of form nForm, or "" when it has none.
    ''' </summary>
    Private Function ObjetoLEC(ByVal nForm As Integer) As String
        ' The first action of the form whose Accion is exactly "M6LEC" is used, and Find gives
        ' Nothing when there is none.
        Dim oa As Datos.Datos.Accion = _m6.Conexión.LeerFormAcciones(nForm).Find(Function(x) x.Accion = "M6LEC")
        Return If(IsNothing(oa), "", oa.ObjetoDB)
    End Function
    ''' <summary>
    ''' Rebuilds the panel tab strip and the row heights after a load, a resize, an expand or a
    ''' contract. Of the vertical panels only the active one shows. _InPanels blocks the SizeChanged
    ''' handler while the layout changes made here raise it again.
    ''' </summary>
    Private Sub ActualitzarPanels()
        ' TF is read once and used for every row height below.
        Dim TF As Double = Rutinas.TF
        Dim mPan As Panel = Nothing

        _InPanels = True
        ' The tab strip starts at height 0 on every call and is raised to 36 only if two or more
        ' tabs are added.
        _frm.bdrPanels.Height = 0
        ' The tabs are rebuilt from scratch on every call.
        _frm.panLabels.Children.Clear()
        For Each g As Grid In _frm.pan.Children.OfType(Of Grid)()
            For Each oPanel As Panel In g.Children.OfType(Of Panel)()
                Dim iRow As Integer = Grid.GetRow(oPanel)
                ' A panel needs Visible, plus either being active or not being vertical. This
                ' leaves one vertical panel at a time, and every hidden panel falls to the Else
                ' branch and is collapsed.
                If oPanel.Visible And (oPanel.IsActivo Or Not oPanel.IsVertical) Then
                    ' A new PanelS is made on every call and linked both ways with its panel.
                    Dim mPanL As New PanelS() With {.Panel = oPanel}
                    oPanel.PanelS = mPanL
                    ' A panel is shown when it is enabled or expanded, and only shown panels get a
                    ' tab.
                    If oPanel.M6Enabled Or oPanel.IsExpanded Then
                        oPanel.Visibility = Visibility.Visible
                        _frm.panLabels.Children.Add(mPanL)
                    Else
                        oPanel.Visibility = Visibility.Collapsed
                    End If
                    ' The tab strip appears only outside a Multiform and with two or more panels.
                    If IsNothing(Multiform) AndAlso _frm.panLabels.Children.Count > 1 Then _frm.bdrPanels.Height = 36

                    ' This replaces the 1 px row that LlegirControls gave the panel.
                    g.RowDefinitions(iRow).Height = New GridLength(0, GridUnitType.Auto)
                    If oPanel.IsExpanded Then
                        ' Rows and Rows0 are multiplied by TF. For example, Rows 3 with a TF of 20
                        ' gives a 60 px row.
                        oPanel.panG.RowDefinitions(1).Height = New GridLength(oPanel.Rows * TF, GridUnitType.Pixel)
                        oPanel.panG.RowDefinitions(2).Height = New GridLength(oPanel.Rows0 * TF, GridUnitType.Pixel)
                        ' During Load the panels are not measured yet, so no panel is fitted.
                        If Not _InLoad Then mPan = oPanel
                    Else
                        oPanel.panG.RowDefinitions(1).Height = New GridLength(0, GridUnitType.Pixel)
                        oPanel.panG.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Pixel)
                    End If
                Else
                    oPanel.Visibility = Visibility.Collapsed
                End If
                ' ActualizarEnabledPanels runs for every panel, shown or collapsed.
                oPanel.ActualizarEnabledPanels()
            Next
        Next
        ' The layout is updated before the scroll bar is read, so its visibility reflects the
        ' heights just set.
        _frm.pan.UpdateLayout()

        ' The last expanded panel with a block row grows one TF step at a time until the scroll
        ' bar appears, then shrinks until it goes away, so it fills the visible height.
        If Not IsNothing(mPan) Then
            ' And binds tighter than Or, so this means Rows0 > 0 with IsHight0 set, or else any
            ' Multiform.
            If mPan.Rows0 > 0 And mPan.IsHight0 Or Not IsNothing(Multiform) Then
                Dim n As Integer = mPan.Rows0
                ' For example, with Rows0 = 2, row 2 becomes 3·TF, then 4·TF, and so on, with a
                ' layout pass each time, until the scroll bar shows.
                While _frm.scroll.ComputedVerticalScrollBarVisibility <> Visibility.Visible
                    n += 1
                    mPan.panG.RowDefinitions(2).Height = New GridLength(n * TF, GridUnitType.Pixel)
                    _frm.pan.UpdateLayout()
                End While
                ' The row shrinks back while the bar is still shown, but never below Rows0·TF. If
                ' the bar first shows at 7·TF and is gone at 6·TF, the row ends at 6·TF.
                While _frm.scroll.ComputedVerticalScrollBarVisibility = Visibility.Visible And n > mPan.Rows0
                    n -= 1
                    mPan.panG.RowDefinitions(2).Height = New GridLength(n * TF, GridUnitType.Pixel)
                    _frm.pan.UpdateLayout()
                End While
            End If
        End If

        ' From here on, SizeChanged can call this method again.
        _InPanels = False
    End Sub
    ''' <summary>
    ''' sLinks is a "·"-separated list of control names. Each editable, enabled text, check or
    ''' checklist of that name takes the global variable of its LinkDB: among the data form's
    ''' fields when m6DataRW is given, else among the form's.
    ''' </summary>
    Private Sub ActualitzarSubLinks(ByVal sLinks As String, ByVal m6DataRW As m6DataRW)
        ' With a data form, the search covers only that data form's own field list.
        Dim lCns As List(Of UserControl) = If(IsNothing(m6DataRW), _m6cns, m6DataRW._m6cns)

        ' The trailing separator leaves an empty last entry, which the Trim test below skips
        ' together with any blank entries.
        sLinks &= "·"
        For Each sL As String In sLinks.Split("·"c)
            If Not String.IsNullOrEmpty(sL.Trim) Then
                ' Data form fields are named with the data form's name, "_" and the field name.
                ' For example, "A" in a data form named "_5" is looked up as "_5_A". A name that
                ' is not found gives Nothing, which matches none of the types below and is
                ' skipped.
                Dim oc As UserControl = lCns.Find(Function(f) f.Name = If(IsNothing(m6DataRW), sL, m6DataRW.Name & "_" & sL))
                If TypeOf oc Is m6Text Then
                    With CType(oc, m6Text)
                        If .Editable And .M6Enabled Then
                            ' The control takes the focus before its value is written.
                            .Focus()
                            .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                ElseIf TypeOf oc Is m6Check Then
                    With CType(oc, m6Check)
                        If .Editable And .M6Enabled Then
                            .Focus()
                            .Check = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                ElseIf TypeOf oc Is m6CheckList Then
                    With CType(oc, m6CheckList)
                        If .Editable And .M6Enabled Then
                            .Focus()
                            ' The elements are reloaded from the table named by the LinkDBSel
                            ' parameter before Value is set, so the value is applied to the new
                            ' element list.
                            .Elementos = _m6.Conexión.DeSPaTable(.AParams(m6CheckList.eParámetros.LinkDBSel), False)
                            .Value = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' An m6Html shows a WebBrowser, which draws over whatever covers it. After a resize, each one
    ''' shows its browser only while it lies inside the visible part of the scroll area.
    ''' </summary>
    Private Sub ActualizarHtmls()
        ' The viewport is a rectangle at the origin in the scroll viewer's own coordinates.
        Dim rVista As New Rect(0, 0, _frm.scroll.ViewportWidth, _frm.scroll.ViewportHeight)
        For Each cn As m6Html In _m6cns.OfType(Of m6Html)()
            If cn.IsVisible Then
                ' The control's full render size is mapped into the scroll viewer's coordinates so
                ' it can be compared with the viewport.
                Dim rHtml As Rect = cn.TransformToAncestor(_frm.scroll).TransformBounds(New Rect(cn.RenderSize))
                ' Contains needs the whole control inside the viewport, so a partly scrolled-out
                ' m6Html hides its browser. Hidden keeps the layout space, so nothing else moves.
                cn.wb.Visibility = IIf(rVista.Contains(rHtml), Visibility.Visible, Visibility.Hidden)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Return and Escape on a box press its button marked OK or ESC: BoxOK takes the first visible,
    ''' enabled button whose OK parameter is "S", and BoxESC the one whose ESC parameter is "S".
    ''' </summary>
    Private Sub ButtonBox(ByVal s As String)
        ' Any value other than "BoxOK" selects the ESC parameter.
        Dim nParam As m6Button.eParámetros = IIf(s = "BoxOK", m6Button.eParámetros.OK, m6Button.eParámetros.ESC)
        ' The first match in _m6cns order wins, which is the order the screen was built. The
        ' parameter must be exactly "S", and the button must be visible and enabled.
        Dim cn As m6Button = _m6cns.OfType(Of m6Button)().FirstOrDefault(Function(f) f(nParam) = "S" And f.IsVisible And f.M6Enabled)
        ' When no button qualifies, the key does nothing.
        If Not IsNothing(cn) Then m6Button_Click(cn)
    End Sub
End Class
