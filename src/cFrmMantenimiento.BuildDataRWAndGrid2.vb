' Builds the editing controls of a maintenance form from the control definitions that
' _m6.Conexión.LeerFormControls returns for a linked form. It has two paths: one for a record
' panel (m6DataRW) and one for a grid (m6Grid2). For each definition, the Tipo string picks a
' control class. The new control is added to the container's Columns, and then its name, caption,
' parameter string, visibility and actions are copied from the definition. The panel path also
' wires each control's events to handlers of this form, numbers the tab order and ends with
' m6DataRW.Generate. The grid path only configures columns, and it can switch the grid to
' master-detail.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports Dralefen.Datos

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Declaraciones"

#End Region

#Region "Métodos"
    ''' <summary>
    ''' Turns each definition, in the order LeerFormControls returns them, into a column of
    ''' m6DataRW. ID starts at -1 and is incremented before each TabIndex assignment. The first
    ''' control built therefore gets TabIndex 0, and the rest follow one by one across all types.
    ''' The caption markers sObligatorio and sSoloAlta are declared inside the loop, so they are
    ''' reset for every definition and one control's markers never carry over to the next.
    ''' </summary>
    Private Sub LlegirControlsData(m6DataRW As m6DataRW)
        Dim s As String = ""
        Dim ID As Integer = -1
        For Each _Control As Datos.Datos.Control In _m6.Conexión.LeerFormControls(m6DataRW.LinkForm)
            Dim sObligatorio As String = ""
            Dim Params As String
            Dim Tipo As String
            Dim sSoloAlta As String = ""

            ' A definition without a database link is named after its ID, so ID 12 gives "_12".
            s = IIf(String.IsNullOrEmpty(_Control.LinkDB), "_" & _Control.ID, _Control.LinkDB)
            ' The name gets the panel name as a prefix and is cleaned: "$" becomes "ç" and spaces
            ' are dropped. Panel "Cli" with LinkDB "Cod $Alt" gives "Cli_CodçAlt".
            s = m6DataRW.Name & "_" & s.Replace("$"c, "ç"c).Replace(" ", "")
            Tipo = _Control.Tipo

            ' Both forms put the first parameter at position 1 after a split on "·". No parameters
            ' gives the type followed by twenty empty fields. Parameters "a·b" give the type, then
            ' a and b, then twenty empty fields.
            If String.IsNullOrEmpty(_Control.Parametros) Then
                Params = Tipo + "····················" 'afegim punts perquè els flexibles demanen 20 paràmetres
            Else
                Params = Tipo + "·" + _Control.Parametros + "····················"
            End If
            ' Tipo is matched exactly and with case. A type not listed here adds no column and
            ' uses no tab index.
            Select Case Tipo
                Case "m6Text"
                    Dim l As New m6Text
                    ' The control joins Columns before its properties are set. The handlers below
                    ' send its events to this form's m6Text_* methods.
                    m6DataRW.Columns.Add(l)
                    With l
                        AddHandler .m6Text_Click, AddressOf m6Text_Click
                        AddHandler .m6Text_Changed, AddressOf m6Text_Changed
                        AddHandler .m6Text_DescChanged, AddressOf m6Text_DescChanged
                        AddHandler .m6Text_GotFocus, AddressOf m6Text_GotFocus
                        AddHandler .m6Text_ShowText, AddressOf m6Text_ShowText
                        AddHandler .m6Text_KeyDown, AddressOf m6Text_KeyDown
                        AddHandler .m6Text_ShowCalendar, AddressOf m6Text_ShowCalendar
                        AddHandler .m6Text_HideCalendar, AddressOf m6Text_HideCalendar
                        ' Codigo is checked after Obligatorio, so a control with both shows " #"
                        ' instead of " *". A required, new-only field labelled "Nombre" reads "#
                        ' Nombre *".
                        If _Control.Obligatorio Then sObligatorio = " *"
                        If _Control.Codigo Then sObligatorio = " #"
                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .DataRW = m6DataRW
                        ' InFormat stays True while the properties from Name to Defecto are
                        ' assigned, and it is cleared once they are all set.
                        .InFormat = True
                        .InMantenimiento = True
                        .Descripción = sSoloAlta + _Control.Label + sObligatorio
                        .Params = Params
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .LinkDB = _Control.LinkDB
                        .Tamaño = _Control.Tamano
                        ' AParams reads from Params, so Params must be assigned above before this
                        ' check. The Tag holds "Columna·n", where n is the negated Boolean
                        ' NewLine. True converts to -1 in VB, so True gives 1 and False gives 0.
                        ' Column 2 on a new line gives "2·1".
                        If String.IsNullOrEmpty(.AParams(m6Text.eParámetros.LinkDBDesc)) Then
                            .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        Else
                            ' This branch runs only when the LinkDBDesc parameter is filled. If
                            ' TamañoDesc is "0" or empty, the line flag is "-1" whatever NewLine
                            ' holds, so column 3 gives "3·-1". Any other size falls back to the
                            ' NewLine rule.
                            If .AParams(m6Text.eParámetros.TamañoDesc) = "0" Or String.IsNullOrEmpty(.AParams(m6Text.eParámetros.TamañoDesc)) Then
                                .Tag = _Control.Columna.ToString + "·" + (-1).ToString
                            Else
                                .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                            End If
                        End If
                        .Código = _Control.Codigo
                        .VarSet = _Control.VarSet
                        .Defecto = _Control.Defecto
                        .InFormat = False
                        ID += 1
                        .TabIndex = ID
                        ' Only m6Text and m6Check controls in this method are tab stops. Every
                        ' other type still takes the next TabIndex, but IsTabStop is False.
                        .IsTabStop = True
                        .TV = Rutinas.TV
                        ' Actions are matched on the upper-cased event name, so "Click" and
                        ' "CLICK" are the same. Each matched action becomes an m6Acción built from
                        ' its Accion and ObjetoDB, and any other event name is ignored.
                        ' HabilitarClick runs once for each click action, so a text control with
                        ' no click action never calls it.
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                    .HabilitarClick()
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next
                        ' LinkForm is set after the actions, from the definition's FormD.
                        .LinkForm = _Control.FormD

                    End With
                Case "m6Picture"
                    Dim l As New m6Picture
                    m6DataRW.Columns.Add(l)
                    With l
                        ' The picture's click event is wired to the m6Picture_Drag handler.
                        ' Pictures never get the required or code marker in their caption, only
                        ' the new-only prefix.
                        AddHandler .m6Picture_Changed, AddressOf Me.m6Picture_Changed
                        AddHandler .m6Picture_Click, AddressOf Me.m6Picture_Drag
                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .DataRW = m6DataRW
                        .Descripción = sSoloAlta + _Control.Label
                        .Params = Params
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .LinkDB = _Control.LinkDB
                        .Tamaño = _Control.Tamano
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        .VarSet = _Control.VarSet
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                        ' Pictures keep only CLICK and CHANGED actions, so a VALIDATING action on
                        ' a picture is dropped.
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next

                    End With
                Case "m6Doc"
                    Dim l As New m6Doc
                    m6DataRW.Columns.Add(l)
                    With l
                        ' The control receives the shared _m6 object before any of its handlers
                        ' are attached.
                        .m6 = _m6
                        AddHandler .m6Doc_Changed, AddressOf Me.m6Doc_Changed
                        AddHandler .m6Doc_Open, AddressOf Me.m6Doc_Open
                        AddHandler .m6Doc_Close, AddressOf Me.m6Doc_Close
                        AddHandler .m6Doc_Click, AddressOf Me.m6Doc_Click

                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .DataRW = m6DataRW
                        .Descripción = sSoloAlta + _Control.Label
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                        ' As with pictures, documents keep only CLICK and CHANGED actions.
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next

                    End With
                    ' The flag becomes True as soon as any document control is built, and nothing
                    ' in this method sets it back to False.
                    _DocsData = True
                Case "m6Gauge"
                    ' The gauge gets no enabled state, no Tag and no caption markers. Of its
                    ' actions, only CHANGED is kept.
                    Dim l As New m6Gauge
                    m6DataRW.Columns.Add(l)
                    With l
                        AddHandler .m6Gauge_Changed, AddressOf Me.m6Gauge_Changed
                        .Name = s
                        .DataRW = m6DataRW
                        .Descripción = _Control.Label
                        .Params = Params
                        .Tamaño = _Control.Tamano
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next
                    End With
                Case "m6Check"
                    Dim l As New m6Check
                    m6DataRW.Columns.Add(l)
                    With l
                        AddHandler .m6Check_Click, AddressOf Me.m6Check_Click
                        AddHandler .m6Check_Changed, AddressOf Me.m6Check_Changed
                        AddHandler .m6Check_GotFocus, AddressOf Me.m6Check_GotFocus
                        AddHandler .m6Check_KeyDown, AddressOf Me.m6Check_KeyDown

                        ' sObligatorio is never set in this branch, so a check box caption is at
                        ' most the new-only prefix plus the label.
                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .DataRW = m6DataRW
                        .Descripción = sSoloAlta + _Control.Label + sObligatorio
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        .VarSet = _Control.VarSet
                        .Defecto = _Control.Defecto
                        .InFormat = False
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = True
                        ' Check boxes keep the same three action kinds as text controls, but they
                        ' never call HabilitarClick.
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next
                        .LinkForm = _Control.FormD

                    End With
                Case "m6MensajeM6"
                    ' The message control is always Hidden, which in WPF keeps its layout space,
                    ' unlike the Collapsed used for the other types. It sets the plain IsEnabled,
                    ' gets no DataRW, caption or handlers, and still uses a tab index.
                    Dim l As New m6MensajeM6
                    m6DataRW.Columns.Add(l)
                    With l
                        .Name = s
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = Visibility.Hidden
                        .IsEnabled = _Control.Enabled
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString

                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                    End With
                Case "m6Link"
                    Dim l As New m6Link
                    m6DataRW.Columns.Add(l)
                    With l
                        AddHandler .m6Link_Click, AddressOf Me.m6Link_Click

                        .Name = s
                        .DataRW = m6DataRW
                        ' Neither caption marker is set in this branch, and both are reset each
                        ' iteration, so the description is just the label.
                        .Descripción = sSoloAlta + _Control.Label + sObligatorio
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        ' The definition's Defecto value becomes the link's SubLinks.
                        .SubLinks = _Control.Defecto
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                        ' The link starts focusable and becomes non-focusable once any CLICK
                        ' action is found. HabilitarClick runs for each click action and once more
                        ' after LinkForm is set, so every link calls it at least once.
                        .Focusable = True
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .Focusable = False
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                                    .HabilitarClick()
                            End Select
                        Next
                        .LinkForm = _Control.FormD
                        .HabilitarClick()
                    End With
                Case "m6Button"
                    Dim l As New m6Button
                    m6DataRW.Columns.Add(l)
                    With l
                        AddHandler .m6Button_Click, AddressOf Me.m6Button_Click

                        .Name = s
                        .DataRW = m6DataRW
                        ' As with links, the button caption is the bare label, and Defecto feeds
                        ' SubLinks.
                        .Descripción = sSoloAlta + _Control.Label + sObligatorio
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Tag = _Control.Columna.ToString + "·" + (-CType(_Control.NewLine, Integer)).ToString
                        .SubLinks = _Control.Defecto
                        ' Only an exact uppercase "S" shows the label. aParams depends on Params
                        ' being set above.
                        .ShowLabel = .aParams(m6Button.eParámetros.ShowLabel) = "S"
                        ' The image bytes from the definition are wrapped in a MemoryStream over
                        ' that array. A definition without an image leaves Imagen as Nothing.
                        If IsNothing(_Control.Imagen) Then
                            .Imagen = Nothing
                        Else
                            Dim bt() As Byte = _Control.Imagen
                            .Imagen = New System.IO.MemoryStream(bt)
                        End If
                        ID += 1
                        .TabIndex = ID
                        .IsTabStop = False
                        ' A button stays focusable only while it has no CLICK action.
                        ' HabilitarClick runs once, after LinkForm is assigned, whether or not
                        ' there are actions.
                        .Focusable = True
                        For Each oAcción As Datos.Datos.ControlAccion In _Control.AccionesControl
                            Select Case oAcción.Evento.ToUpper
                                Case "CLICK"
                                    .Focusable = False
                                    .AccionesClick.Add(New m6Acción(oAcción.Accion, oAcción.ObjetoDB))
                            End Select
                        Next
                        .LinkForm = _Control.FormD
                        .HabilitarClick()
                    End With
            End Select
        Next
        ' Generate runs once, only after every column has been added and configured.
        m6DataRW.Generate()
    End Sub
    ''' <summary>
    ''' Reads the same kind of definitions, but for grid columns. Names get no container prefix,
    ''' Params is not padded, and no events, tab order or actions are wired. ColDesc holds the
    ''' descriptions already taken, in order. Each new caption is passed to GridColumnDesc along
    ''' with that list, and the returned text is added to ColDesc right after, so later columns see
    ''' it.
    ''' </summary>
    Private Sub LlegirControlsGrid(m6Grid As m6Grid2)
        Dim s As String = ""
        Dim Params As String
        Dim Tipo As String
        Dim ColDesc As New List(Of String)
        For Each _Control As Datos.Datos.Control In _m6.Conexión.LeerFormControls(m6Grid.LinkForm)
            Dim sObligatorio As String = ""
            Dim sSoloAlta As String = ""

            s = IIf(String.IsNullOrEmpty(_Control.LinkDB), "_" & _Control.ID, _Control.LinkDB)
            ' This is the same cleaning as the panel path without the prefix. LinkDB "Cod $Alt"
            ' gives "CodçAlt", and an empty link with ID 7 gives "_7".
            s = s.Replace("$"c, "ç"c).Replace(" ", "")
            Tipo = _Control.Tipo
            ' Without padding, positional reads of Params see only the fields that are actually
            ' present. For example, "m6Text" on its own splits into a single field.
            If String.IsNullOrEmpty(_Control.Parametros) Then
                Params = Tipo
            Else
                Params = Tipo + "·" + _Control.Parametros
            End If
            Select Case Tipo
                Case "m6Block"
                    ' LinkDB and Name belong to the block, and the block also takes the full
                    ' Params. The caption, size, visibility, enabled state, code flag and VarSet
                    ' go to its inner m6Text, which gets no Defecto.
                    Dim l As New m6Block() With {.LinkDB = _Control.LinkDB, .Name = s}
                    m6Grid.Columns.Add(l)
                    With l.m6Text
                        If _Control.Obligatorio Then sObligatorio = " *"
                        If _Control.Codigo Then sObligatorio = " #"
                        If _Control.SoloAlta Then sSoloAlta = "# "
                        l.Params = Params
                        .Descripción = GridColumnDesc(sSoloAlta + _Control.Label + sObligatorio, ColDesc)
                        ColDesc.Add(.Descripción)
                        ' Params is not padded in the grid, so it is padded here for this read,
                        ' and a block with fewer than six parameters after its type gives an
                        ' empty sixth one. For example "m6Block·a·b·c·d·e·f" gives the
                        ' inner text box "m6Text·f".
                        .Params = "m6Text·" & (Params & "······").Split("·"c)(6)
                        .LinkDB = _Control.LinkDB
                        .Tamaño = _Control.Tamano
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Código = _Control.Codigo
                        .VarSet = _Control.VarSet
                    End With
                Case "m6Text"
                    Dim l As New m6Text
                    m6Grid.Columns.Add(l)
                    With l
                        ' Same markers as in the panel path: Codigo replaces Obligatorio's " *"
                        ' with " #", and SoloAlta adds "# " in front.
                        If _Control.Obligatorio Then sObligatorio = " *"
                        If _Control.Codigo Then sObligatorio = " #"
                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .Descripción = GridColumnDesc(sSoloAlta + _Control.Label + sObligatorio, ColDesc)
                        ColDesc.Add(.Descripción)
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Tamaño = _Control.Tamano
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .Código = _Control.Codigo
                        .VarSet = _Control.VarSet
                        ' Grid text columns take Defecto; block columns do not.
                        .Defecto = _Control.Defecto
                    End With
                Case "m6Link"
                    Dim l As New m6Link
                    m6Grid.Columns.Add(l)
                    With l
                        .Name = s
                        ' A grid link never sets its markers, so the caption passed to
                        ' GridColumnDesc is the bare label.
                        .Descripción = GridColumnDesc(sSoloAlta + _Control.Label + sObligatorio, ColDesc)
                        ColDesc.Add(.Descripción)
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                    End With
                Case "m6Picture"
                    Dim l As New m6Picture
                    m6Grid.Columns.Add(l)
                    With l
                        ' Picture columns can carry only the new-only prefix.
                        If _Control.SoloAlta Then sSoloAlta = "# "
                        .Name = s
                        .Descripción = GridColumnDesc(sSoloAlta + _Control.Label, ColDesc)
                        ColDesc.Add(.Descripción)
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Tamaño = _Control.Tamano
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .VarSet = _Control.VarSet
                    End With
                Case "m6Check"
                    Dim l As New m6Check
                    m6Grid.Columns.Add(l)
                    With l
                        ' sObligatorio stays empty for check columns, so only the new-only prefix
                        ' can appear.
                        If _Control.SoloAlta Then sSoloAlta = "# "

                        .Name = s
                        .Descripción = GridColumnDesc(sSoloAlta + _Control.Label + sObligatorio, ColDesc)
                        ColDesc.Add(.Descripción)
                        .Params = Params
                        .LinkDB = _Control.LinkDB
                        .Visibility = IIf(_Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = _Control.Enabled
                        .VarSet = _Control.VarSet
                        .Defecto = _Control.Defecto
                    End With
                Case "m6Divisor"
                    ' A divisor adds a MasterDetail column, built from the unpadded Params, only
                    ' when the definition is both visible and enabled. In that case the grid is
                    ' also marked as master-detail. A hidden or disabled divisor adds nothing and
                    ' leaves IsMasterDetail unchanged.
                    If _Control.Visible And _Control.Enabled Then
                        Dim l As New MasterDetail(Params)
                        ' The definition's label becomes the detail's Nombre, and FormD becomes
                        ' its Form.
                        l.Nombre = _Control.Label
                        l.Form = _Control.FormD
                        m6Grid.Columns.Add(l)
                        m6Grid.IsMasterDetail = True
                    End If
            End Select
        Next
    End Sub
#End Region

End Class
