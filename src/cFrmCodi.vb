' Builds an input window from a list of m6Text templates, lets the user fill the fields, validates
' them, and on OK joins the code fields into Mdi.Codi and closes. Load wires the frmMantenimiento,
' creates a Mantenimiento on the connection, copies each template into a new m6Text placed in rows
' of one panel, applies defaults and then sizes the panels. Field edits write connection variables
' and can refresh descriptions from stored procedures. A click can open a linked form, whose
' result ActivarFrm picks up through _CnLink. _InLoad and _InPanels keep panel layout from running
' mid-load or re-entrantly.
Imports System.Windows
Imports System.Windows.Controls

Friend Class cFrmCodi
    Inherits cFrm

#Region "Declaracions"
    ''' <summary>
    ''' Typed view of the base frm; WithEvents lets its SizeChanged rerun the panel layout.
    ''' </summary>
    Private WithEvents _frm As frmMantenimiento
    ''' <summary>
    ''' Copies created by LlegirControls, in creation order, which is also their TabIndex order;
    ''' validation, defaults and code joining all walk this order, so the first failing field is the
    ''' one focused.
    ''' </summary>
    Private ReadOnly _m6cns_tabindex As New List(Of UserControl)
    Private _m6 As Mantenimiento
    ''' <summary>
    ''' Control whose M6LNK click opened a linked form; ActivarFrm reads it once when this form is
    ''' active again, then clears it.
    ''' </summary>
    Private _CnLink As UserControl = Nothing
    Private _CnLinkS As String = ""
    Private ReadOnly _AutoPanels As Boolean = True
    ''' <summary>
    ''' True while ActualitzarPanels runs, so resizes caused by its own height changes do not start
    ''' it again.
    ''' </summary>
    Private _InPanels As Boolean = False
    ''' <summary>
    ''' True during Load; ActualitzarPanels then skips measuring expanded panels, and Load calls it
    ''' again once this is cleared.
    ''' </summary>
    Private _InLoad As Boolean = False
    ''' <summary>
    ''' First visible field found by Mostrar; FocusCN focuses it when cnDefTPV is Nothing.
    ''' </summary>
    Private _cnFocus As m6Text = Nothing
    ''' <summary>
    ''' Templates filled by the caller before Load; each one is copied into a new m6Text, not shown
    ''' itself.
    ''' </summary>
    Friend _Controls As New List(Of m6Text)
    ''' <summary>
    ''' When non-empty the form is in duplicate mode: edits go to variables ending in "_M6DUP", OK
    ''' calls ActualizarBDD with this value, and the state is Duplicar.
    ''' </summary>
    Friend _ObjetoDup As String

    ''' <summary>
    ''' Lets FocusCN be posted through the window's dispatcher.
    ''' </summary>
    Public Delegate Sub FocusDelegate()
#End Region

#Region "Events"
    Private Sub ofrm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles _frm.SizeChanged

        ' ActualitzarPanels sets heights and calls UpdateLayout, which can raise SizeChanged
        ' again.
        If Not _InPanels Then

            ActualitzarPanels()

        End If

    End Sub
    ''' <summary>
    ''' Fields without LinkDB are ignored. In duplicate mode the text is stored as a connection
    ''' variable named LinkDB plus "_M6DUP" and the description is cleared; e.g. LinkDB "CLI" with
    ''' text "12" sets "CLI_M6DUP" to "12". Otherwise the text becomes the global variable LinkDB,
    ''' and if the LinkDBDesc parameter names a procedure, its output becomes the description.
    ''' </summary>
    Private Sub m6Text_Changed(sender As Object)

        Dim c As m6Text = sender

        Dim NomSP As String = c.AParams(m6Text.eParámetros.LinkDBDesc)

        With c
            If Not String.IsNullOrEmpty(.LinkDB) Then
                If Not String.IsNullOrEmpty(_ObjetoDup) Then
                    _m6.Conexión.VariableSet(.LinkDB & "_M6DUP", .Texto, False)
                    .LinkDesc = ""
                Else
                    VariableSetGlobal(.LinkDB, .Texto, False)
                    If Not String.IsNullOrEmpty(NomSP) Then
                        ' An empty value clears the description without calling the procedure.
                        If String.IsNullOrEmpty(.Texto) Then
                            .LinkDesc = ""
                        Else
                            .LinkDesc = _m6.Conexión.ObtenerOutputSP(NomSP)
                        End If
                    End If
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' Runs the click actions in order. M6LNK publishes the current value, remembers the control
    ''' for ActivarFrm and opens the LinkForm through Mdi.Opció; M6RV replaces the text with the
    ''' output of the action's procedure.
    ''' </summary>
    Private Sub m6Text_Click(sender As Object)

        Dim c As m6Text = sender
        c.Focus()

        With c
            For Each AC As m6Acción In .AccionesClick
                Select Case AC.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, .Texto, True)

                        _CnLink = c : _CnLinkS = c.LinkDB

                        Call Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False, "", 0, "", 0, "", False)
                        _CT = False
                    Case "M6RV"
                        .Texto = _m6.Conexión.ObtenerOutputSP(AC.ObjetoAcción)
                End Select
            Next
        End With

    End Sub
    Private Sub m6Text_GotFocus(sender As Object)
        ' Records the focused field in the base class's TextEnCurs.
        TextEnCurs = sender
    End Sub
    Private Sub m6Text_KeyDown(sender As System.Windows.Controls.UserControl, key As System.Windows.Input.Key)
        ' Key handling is left to the base class's KeyData.
        KeyData(sender, key)
    End Sub
#End Region

#Region "Métodes Públics"
    Friend Overrides Sub Acció(s As String)

        ' Cleared first so an earlier error does not linger; ComprovarCamps writes the new one.
        Mdi.tbMissage.Text = ""

        Select Case s
            Case "OK"
                ' Both actions run only if the toolbar button is enabled. OK writes Mdi.Codi
                ' before closing, and only after validation succeeds; Cancel closes without
                ' setting it.
                If Mdi.tbh.IsButtonEnabled(s) Then
                    If ComprovarCamps() Then
                        If Not String.IsNullOrEmpty(_ObjetoDup) Then _
                            _m6.Conexión.ActualizarBDD(_ObjetoDup)
                        EstablirCodi()
                        Mdi.TancarForm()
                    End If
                End If
            Case "Cancel"
                If Mdi.tbh.IsButtonEnabled(s) Then
                    Mdi.TancarForm()
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Runs when the form becomes active, including after a linked form closes. m6ControlLink is
    ''' reset, then set to the pending linked field's LinkDB; if that field is editable, enabled and
    ''' Mdi.M6LNK holds, the global variable LinkDB is read back into it and selected.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()

        VariableSetGlobal("m6ControlLink", "", False)
        Mdi.IsWindow(False)
        If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()

        If TypeOf _CnLink Is m6Text Then
            With DirectCast(_CnLink, m6Text)
                VariableSetGlobal("m6ControlLink", .LinkDB, False)
                With DirectCast(_CnLink, m6Text)
                    If .Editable And .M6Enabled And Mdi.M6LNK Then
                        .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        .SelectAll()
                    End If
                End With
            End With
        End If

        ' Cleared so a later activation does not repeat the read-back.
        _CnLink = Nothing

        _frm.scroll.ScrollToHome()

    End Sub
    ''' <summary>
    ''' Shows visible panels that are enabled or expanded, adds a PanelS label for each shown one,
    ''' and sizes expanded panels' panG rows 1 and 2 to Rows×TF and Rows0×TF pixels. Outside Load
    ''' the last expanded panel is kept in pe and its row 2 is fitted to the viewport: grown one TF
    ''' unit at a time until the vertical scroll bar appears, then shrunk until it goes away but not
    ''' below Rows0. E.g. Rows0 = 2: row 2 starts at 2 units, grows to 7 when the bar appears, then
    ''' drops back to 6.
    ''' </summary>
    Private Sub ActualitzarPanels()

        Dim unit As Double = TF
        Dim t As Double = 0
        Dim pe As Panel = Nothing

        ' Set before the height changes below, which fire SizeChanged.
        _InPanels = True

        ' The label strip stays hidden unless more than one label is added.
        _frm.bdrPanels.Height = 0

        ' Labels are rebuilt from scratch on every call.
        _frm.panLabels.Children.Clear()

        For Each c As UIElement In _frm.pan.Children
            If TypeOf c Is Panel Then
                With DirectCast(c, Panel)
                    Dim r As Integer = Grid.GetRow(c)
                    If .Visible Then
                        Dim s As New PanelS With {.Panel = c}

                        DirectCast(c, Panel).PanelS = s

                        If .M6Enabled Or .IsExpanded Then
                            c.Visibility = Visibility.Visible
                        Else
                            c.Visibility = Visibility.Collapsed
                        End If

                        If c.Visibility = Visibility.Visible Then
                            _frm.panLabels.Children.Add(s)
                        End If

                        ' The strip is shown at 36 pixels only without a Multiform and with at
                        ' least two shown panels.
                        If IsNothing(Multiform) AndAlso _frm.panLabels.Children.Count > 1 Then
                            _frm.bdrPanels.Height = 36
                        End If

                        ' Auto height lets the outer row follow the pixel heights set on panG.
                        _frm.pan.RowDefinitions(r).Height = New GridLength(0, GridUnitType.Auto)

                        If .IsExpanded Then
                            .panG.RowDefinitions(1).Height = New GridLength(.Rows * unit, GridUnitType.Pixel)
                            .panG.RowDefinitions(2).Height = New GridLength(.Rows0 * unit, GridUnitType.Pixel)

                            ' During Load nothing is measured, so pe stays Nothing and fitting
                            ' waits for Load's final call.
                            If Not _InLoad Then
                                _frm.pan.UpdateLayout()
                                t += .panG.ActualHeight
                                pe = c
                            End If
                        Else
                            .panG.RowDefinitions(1).Height = New GridLength(0, GridUnitType.Pixel)
                            .panG.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Pixel)
                        End If
                    Else
                        c.Visibility = Visibility.Collapsed
                    End If

                    .ActualizarEnabledPanels()

                End With
            End If
        Next

        ' A fresh layout pass makes ComputedVerticalScrollBarVisibility reflect the new heights
        ' before fitting.
        _frm.pan.UpdateLayout()

        If Not IsNothing(pe) Then

            ' pe.IsIn is True only while the fitting loops run.
            pe.IsIn = True

            ' And binds tighter than Or: fitting runs when Rows0 > 0 and Hight0, or whenever a
            ' Multiform exists.
            If pe.Rows0 > 0 And pe.Hight0 Or Not IsNothing(Multiform) Then

                Dim t1 As Integer = pe.Rows0

                Try
                    ' Each step forces UpdateLayout so the scroll bar check sees the new height.
                    Do While _frm.scroll.ComputedVerticalScrollBarVisibility <> Visibility.Visible
                        t1 += 1
                        pe.panG.RowDefinitions(2).Height = New GridLength(t1 * unit, GridUnitType.Pixel)
                        _frm.pan.UpdateLayout()
                    Loop
                    ' The t1 > Rows0 test keeps row 2 from shrinking below its configured size.
                    Do While _frm.scroll.ComputedVerticalScrollBarVisibility = Visibility.Visible And t1 > pe.Rows0
                        t1 -= 1
                        pe.panG.RowDefinitions(2).Height = New GridLength(t1 * unit, GridUnitType.Pixel)
                        _frm.pan.UpdateLayout()
                    Loop
                Catch ex As Exception
                End Try
            End If

            pe.IsIn = False
            pe.UpdateLayout()
        End If

        _InPanels = False

    End Sub
    ''' <summary>
    ''' No unsaved-state check; closing is always allowed.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function
    Friend Overrides Function Close() As Boolean

        ' Drops both references to the window.
        frm = Nothing : _frm = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Walks the fields in tab order and stops at the first problem: it focuses that control, shows
    ''' its message and beeps. A required m6Text (description ending in "*", or a code field) with
    ''' empty text gives the description with "*" turned into a space plus the "*" message; e.g.
    ''' "Client*" gives "Client " followed by that text. Otherwise each M6VD validating action runs
    ''' its procedure, and non-empty output is the error.
    ''' </summary>
    Private Function ComprovarCamps() As Boolean

        Dim t As String = ""

        ' Suffix for required-field messages, read once.
        Dim s As String = _m6.Conexión.M6Global.LeerMensaje("*")

        Dim bOK As Boolean = True

        For i As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim c As UserControl = _m6cns_tabindex(i)

            If TypeOf c Is m6Text Then
                With DirectCast(c, m6Text)
                    If (.Descripción.EndsWith("*") Or .Código) AndAlso String.IsNullOrEmpty(.Texto) Then
                        t = .Descripción.Replace("*"c, " "c) & s
                        bOK = False
                        .Focus()
                        Exit For
                    Else
                        For Each AC As m6Acción In .AccionesValidating
                            If AC.TipoAcción = "M6VD" Then
                                Dim tv As String = _m6.Conexión.ObtenerOutputSP(AC.ObjetoAcción)
                                If Not String.IsNullOrEmpty(tv) Then
                                    t = tv
                                    bOK = False
                                    .Focus()
                                    Exit For
                                End If
                            End If
                        Next
                        ' Exit For above only left the action loop; this leaves the field loop
                        ' too.
                        If Not bOK Then Exit For
                    End If
                End With
            ElseIf TypeOf c Is m6CheckList Then

                ' Check lists use the same required rule on Value, then the same M6VD actions.
                With DirectCast(c, m6CheckList)
                    If .Descripción.EndsWith("*") AndAlso String.IsNullOrEmpty(.Value) Then
                        t = .Descripción.Replace("*"c, " "c) & s
                        bOK = False
                        .Focus()
                        Exit For
                    Else
                        For Each AC As m6Acción In .AccionesValidating
                            If AC.TipoAcción = "M6VD" Then
                                Dim tv As String = _m6.Conexión.ObtenerOutputSP(AC.ObjetoAcción)
                                If Not String.IsNullOrEmpty(tv) Then
                                    t = tv
                                    bOK = False
                                    .Focus()
                                    Exit For
                                End If
                            End If
                        Next
                        If Not bOK Then Exit For
                    End If
                End With

            ElseIf TypeOf c Is m6Calendar Then

                ' Calendars and checks have no required rule, only M6VD actions.
                With DirectCast(c, m6Calendar)
                    For Each AC As m6Acción In .AccionesValidating
                        If AC.TipoAcción = "M6VD" Then
                            Dim tv As String = _m6.Conexión.ObtenerOutputSP(AC.ObjetoAcción)
                            If Not String.IsNullOrEmpty(tv) Then
                                t = tv
                                bOK = False
                                .Focus()
                                Exit For
                            End If
                        End If
                    Next
                    If Not bOK Then Exit For
                End With

            ElseIf TypeOf c Is m6Check Then
                With DirectCast(c, m6Check)
                    For Each AC As m6Acción In .AccionesValidating
                        If AC.TipoAcción = "M6VD" Then
                            Dim tv As String = _m6.Conexión.ObtenerOutputSP(AC.ObjetoAcción)
                            If Not String.IsNullOrEmpty(tv) Then
                                t = tv
                                bOK = False
                                .Focus()
                                Exit For
                            End If
                        End If
                    Next
                    If Not bOK Then Exit For
                End With

            ElseIf TypeOf c Is m6DataRW Then
                With DirectCast(c, m6DataRW)
                    ' Rows in states 4, 16 or 8 block OK with the "NotClose" message.
                    If .Table.Select("m6DataRWEstado IN (4,16,8)").Length > 0 Then
                        t = _m6.Conexión.M6Global.LeerMensaje("NotClose")
                        bOK = False
                        .Focus()
                        Exit For
                    End If
                End With
            End If

        Next

        If Not bOK Then Beep()

        ' On success t is still empty, so this clears the message area.
        Mdi.tbMissage.Text = t

        Return bOK

    End Function
    Friend Overrides Sub DesactivarFrm()
    End Sub
    ''' <summary>
    ''' Joins the text of every code field in tab order with "·"; e.g. codes "A" and "12" give
    ''' "A·12". OK validation rejects empty code fields first, so none is skipped there.
    ''' </summary>
    Private Sub EstablirCodi()
        Dim t As String = ""
        For i As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim c As UserControl = _m6cns_tabindex(i)
            If TypeOf c Is m6Text Then
                With DirectCast(c, m6Text)
                    If .Código Then
                        t &= IIf(String.IsNullOrEmpty(t), "", "·") & .Texto
                    End If
                End With
            End If
        Next
        Mdi.Codi = t
    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
    End Sub
    Private Sub FocusCN()
        ' A cnDefTPV from the base class takes priority over the first visible field.
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(_cnFocus) Then
                _cnFocus.Focus()
            End If
        Else
            cnDefTPV.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Order matters: _frm and _m6 must exist before LlegirControls reads masks through the
    ''' connection, defaults need the created fields, and the final ActualitzarPanels runs only
    ''' after _InLoad is cleared so expanded panels get measured and fitted.
    ''' </summary>
    Protected Overrides Sub Load()
        _InLoad = True
        _frm = DirectCast(frm, frmMantenimiento)
        _m6 = New Mantenimiento(Connexió)
        LlegirControls()
        Activar()
        Mostrar()
        If String.IsNullOrEmpty(_ObjetoDup) Then
            EstatForm = eEstatForm.Llegir
        Else
            EstatForm = eEstatForm.Duplicar
        End If
        _InLoad = False
        ActualitzarPanels()

    End Sub
    ''' <summary>
    ''' Adds one 1-pixel row and one panel spanning six columns at row 0, then copies each template
    ''' into a new m6Text with the event handlers attached. The first copy goes into the last child
    ''' already in the panel's pan, which the cast requires to be a StackPanel; each later copy gets
    ''' its own horizontal StackPanel, 10 pixels below the previous one.
    ''' </summary>
    Private Sub LlegirControls()

        Dim panb As Panel = Nothing
        Dim lb As Integer = -1
        Dim nextRow As Boolean = False

        Dim r As New RowDefinition With {
            .Height = New GridLength(1, GridUnitType.Pixel)
        }

        With _frm.pan
            .RowDefinitions.Add(r)
            ' With three templates Rows is 138, so ActualitzarPanels gives row 1 of panG 138×TF
            ' pixels; Rows0 = 0 means fitting needs a Multiform.
            Dim p As New Panel With {.Visibility = Visibility.Hidden, .Label = -1, .IsTabStop = False, .Rows = _Controls.Count * 46, .Rows0 = 0}
            With p
                .Visible = True
                ' panb is always Nothing here, so every field goes into this one panel.
                If IsNothing(panb) Then panb = p
            End With
            _frm.pan.Children.Add(p)
            Grid.SetColumn(p, 0) : Grid.SetColumnSpan(p, 6) : Grid.SetRow(p, 0) : Grid.SetRowSpan(p, 1) : .UpdateLayout()

            For Each c As m6Text In _Controls
                If nextRow Then
                    Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Left}
                    panb.pan.Children.Add(sp)
                    If panb.pan.Children.Count > 1 Then sp.Margin = New Thickness(0, 10, 0, 0)
                End If

                Dim t As New m6Text
                With DirectCast(panb.pan.Children(panb.pan.Children.Count - 1), StackPanel)
                    lb += 1 : t.TabIndex = lb : t.VerticalAlignment = VerticalAlignment.Top : t.Margin = New Thickness(0, 0, 10, 0) : .Children.Add(t)
                End With

                With t
                    AddHandler .m6Text_Click, AddressOf m6Text_Click
                    AddHandler .m6Text_Changed, AddressOf m6Text_Changed
                    AddHandler .m6Text_GotFocus, AddressOf m6Text_GotFocus
                    AddHandler .m6Text_KeyDown, AddressOf m6Text_KeyDown
                    .Params = c.Params
                    .Código = c.Código
                    .Defecto = c.Defecto
                    .Descripción = c.Descripción
                    .InMantenimiento = True
                    .IsTabStop = True
                    .LinkDB = c.LinkDB
                    .Log = False
                    .Name = c.Name
                    .M6Enabled = True
                    .Tamaño = c.Tamaño
                    .VarSet = c.VarSet
                    .Visibility = c.Visibility
                    ' When MáscaraLinkDB names a variable, that variable's value becomes the mask.
                    If Not String.IsNullOrEmpty(.MáscaraLinkDB) Then .Máscara = _m6.Conexión.M6Global.VariableGet(.MáscaraLinkDB, False)
                    .LinkForm = c.LinkForm

                    nextRow = True

                    .Texto = c.Texto

                    For Each AC As m6Acción In c.AccionesClick
                        ' M6LNK click actions are not copied; all other click, changed and
                        ' validating actions are copied as new m6Acción objects.
                        If AC.TipoAcción <> "M6LNK" Then .AccionesClick.Add(New m6Acción(AC.TipoAcción, AC.ObjetoAcción))
                    Next

                    For Each AC As m6Acción In c.AccionesChanged
                        .AccionesChanged.Add(New m6Acción(AC.TipoAcción, AC.ObjetoAcción))
                    Next

                    For Each AC As m6Acción In c.AccionesValidating
                        .AccionesValidating.Add(New m6Acción(AC.TipoAcción, AC.ObjetoAcción))
                    Next

                    ' Tells the base class this form produces a code.
                    HasCodi = True

                    _m6cns_tabindex.Add(t)
                    .Show()

                    ' Width is taken from Ancho after Show.
                    .Width = .Ancho
                End With

                ' nextRow is True after every template, so this runs each time and removes the
                ' right margin of the row's last control.
                If nextRow And panb.pan.Children.Count > 0 Then
                    Dim cp As StackPanel = DirectCast(panb.pan.Children(panb.pan.Children.Count - 1), StackPanel)
                    With cp
                        If .Children.Count > 0 Then
                            DirectCast(.Children(.Children.Count - 1), UserControl).Margin = New Thickness(0)
                        End If
                    End With
                End If

            Next

            ' A trailing empty StackPanel would only add space, so it is removed.
            If panb.pan.Children.Count > 0 Then
                Dim cp As StackPanel = DirectCast(panb.pan.Children(panb.pan.Children.Count - 1), StackPanel)
                If cp.Children.Count = 0 Then
                    panb.pan.Children.Remove(cp)
                End If
            End If

        End With

    End Sub
    ''' <summary>
    ''' Applies each field's Defecto when the text is empty or numeric zero, so "0" or "0.00" are
    ''' replaced and "5" is kept. The first visible field is remembered for focus.
    ''' </summary>
    Private Sub Mostrar()

        For i As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim c As UserControl = _m6cns_tabindex(i)
            If TypeOf c Is m6Text Then
                With DirectCast(c, m6Text)

                    If Not String.IsNullOrEmpty(.Defecto) Then
                        If String.IsNullOrEmpty(.Texto) Then
                            .Texto = _m6.ValorDefecto(.Defecto)
                        Else
                            If IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then .Texto = _m6.ValorDefecto(.Defecto)
                        End If
                    End If
                    If IsNothing(_cnFocus) And .Visibility = Visibility.Visible Then _cnFocus = c

                End With
            End If
        Next

        ' Posted through the dispatcher so focus is set after the current load work, once the
        ' controls are in the visual tree.
        frm.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))

        _frm.scroll.Visibility = Visibility.Visible

    End Sub
    Friend Overrides Sub Rule(lOn As Boolean)
    End Sub
#End Region

End Class
