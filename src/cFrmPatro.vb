' Drives a step-by-step data entry form whose panels and controls are built at run time from the
' form definition held by the connection in _m6. Load builds the panels and controls through
' LlegirControls. NextLabel then walks the panels in tab order: for each panel it reads a table
' through the M6LEC procedure, expands the panel and lets Mostrar fill its controls one row at a
' time. When every table is used up, FinalitzarLabel re-evaluates formulas and the OK button can
' appear. Control handlers copy values into connection and global variables and run each event's
' configured actions, mostly M6CT instructions applied by ActualitzarControls, while Acció serves
' toolbar commands and OK saves the tables group by group through GravarPatrón.
Imports System.Data
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Friend Class cFrmPatro
    Inherits cFrm

    ''' <summary>
    ''' Declared WithEvents so that ofrm_SizeChanged can handle its SizeChanged event. Load assigns
    ''' it from the base class's frm, and Close sets it back to Nothing.
    ''' </summary>
    Private WithEvents _frm As frmMantenimiento

    ''' <summary>
    ''' Holds the label tables (Label), the current table and row counters (TableLabel, RowLabel)
    ''' and the connection. Load creates it, and the Afegir command replaces it with a new one to
    ''' start the entry over.
    ''' </summary>
    Private _m6 As Patrón
    ''' <summary>
    ''' Every built control, in creation order. LlegirControls increments a single counter for each
    ''' control it adds and uses that counter as the TabIndex, so a control's position in this list
    ''' equals its TabIndex. NextLabel relies on this when it starts scanning just after a panel.
    ''' </summary>
    Private ReadOnly _m6cns_tabindex As New List(Of System.Windows.Controls.UserControl)
    ''' <summary>
    ''' The same controls keyed by their built name: LinkDB, or "_" plus the ID when there is no
    ''' LinkDB, with '$' turned into 'ç' and spaces removed. Dictionary.Add throws on a repeated
    ''' key, so two definitions that produce the same name stop LlegirControls.
    ''' </summary>
    Private ReadOnly _m6cns_name As New Dictionary(Of String, UserControl)
    ''' <summary>
    ''' Control that gets focus back after a command and once ActualitzarControls finishes.
    ''' ActualitzarControls sets it to Nothing on entry, and a "Focus" instruction or the field
    ''' recorded at entry fills it again.
    ''' </summary>
    Private _CnFocus As System.Windows.IInputElement = Nothing
    ''' <summary>
    ''' Target chosen by a "Focus" instruction during ActualitzarControls. It is copied into
    ''' _CnFocus after the instructions are applied and cleared when the outermost call ends.
    ''' </summary>
    Private _CnFocusCT As System.Windows.IInputElement = Nothing
    ''' <summary>
    ''' Control that opened another form: a button, check, list, text, link or grid, or the toolbar
    ''' for M6EXE links. When this form is activated again, ActivarFrm reads it to decide what to
    ''' reload and then sets it to Nothing.
    ''' </summary>
    Private _CnLink As System.Windows.Controls.UserControl = Nothing
    ''' <summary>
    ''' LinkDB of that control, or "m6ToolBar". It names the global variable that ActivarFrm reads
    ''' the returned value from, and ActivarFrm clears it once that is done.
    ''' </summary>
    Private _CnLinkS As String = ""
    ''' <summary>
    ''' First field that Mostrar gave focus to. Acció and MeButtonsTbr fall back to it when no other
    ''' focus target is known.
    ''' </summary>
    Private _CnPrimer As System.Windows.Controls.UserControl = Nothing
    Private ReadOnly _CodiAvansIns As String = ""
    ''' <summary>
    ''' Set by AcciónEnlace when it opens a linked form, so that ActivarFrm restores focus
    ''' afterwards. ActivarFrm resets it when it does so.
    ''' </summary>
    Private _LeerDEnlace As Boolean = False
    Private ReadOnly _Docs As Boolean = False
    Private ReadOnly _DocsData As Boolean = False
    ''' <summary>
    ''' Path carried from a CreateText instruction to later AppendText instructions, so successive
    ''' appends write to the same file even when they target different grids.
    ''' </summary>
    Private _FileTxt As String = ""
    ''' <summary>
    ''' Text the field held when its calendar opened. m6Text_HideCalendar compares the field against
    ''' it to decide whether a change has to be raised.
    ''' </summary>
    Private _CalendarTmp As String = ""
    ''' <summary>
    ''' Hash computed by an "SHA1" instruction, kept until a "GetSHA1" instruction writes it into a
    ''' text control, which may be a different control.
    ''' </summary>
    Private _SHA1 As String = ""
    Private _AutoPanels As Boolean = True
    ''' <summary>
    ''' True while ActualitzarPanels is laying out. Size changes caused by its own UpdateLayout
    ''' calls therefore do not start another layout pass through ofrm_SizeChanged.
    ''' </summary>
    Private _InPanels As Boolean = False
    ''' <summary>
    ''' True during Load. While it is set, ActualitzarPanels does not choose a panel to stretch to
    ''' the window height.
    ''' </summary>
    Private _InLoad As Boolean = False
    ''' <summary>
    ''' The NextLabel command only advances while this is True. Afegir sets it, while OK and Cancel
    ''' clear it.
    ''' </summary>
    Private _Next As Boolean = True
    ''' <summary>
    ''' Together with _OK and _Esc, these flags decide which of the DOC, OK and Cancel buttons are
    ''' visible; Afegir is disabled while _Esc is set. MeButtonsTbr applies all of them.
    ''' </summary>
    Private _Doc As Boolean = False
    Private _OK As Boolean = False
    Private _Esc As Boolean = False
    ''' <summary>
    ''' True while Mostrar blanks the controls of a panel. During that time the change handlers
    ''' still set variables but skip ActualizarCampoLabel and CHANGED actions.
    ''' </summary>
    Private _Net As Boolean = False
    ''' <summary>
    ''' Passed by the change handlers to ActualizarCampoLabel. ActualitzarControls sets it to True
    ''' when its outermost call starts.
    ''' </summary>
    Private _Act As Boolean = False
    ''' <summary>
    ''' Calendar popup currently shown under a text field, or Nothing. m6Text_ShowCalendar opens a
    ''' new popup only while this is Nothing, so at most one exists at a time.
    ''' </summary>
    Private _m6CalendarTmp As m6Calendar = Nothing
    Private _m6Opción As Integer = 0
    ''' <summary>
    ''' Answer of the last message box shown by a _m6Box instruction. ShowInfo sets it to Yes
    ''' without asking anything.
    ''' </summary>
    Private _m6Box As MsgBoxResult = 0

    ''' <summary>
    ''' When True, ofrm_SizeChanged and ActivarFrm skip their layout and link work.
    ''' </summary>
    Friend ReadOnly Property Tancant As Boolean = False

    ''' <summary>
    ''' Re-lays out the panels on every resize, except while ActualitzarPanels itself is running or
    ''' the form is closing.
    ''' </summary>
    Private Sub ofrm_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles _frm.SizeChanged
        If Not _InPanels And Not _Tancant Then
            ActualitzarPanels()
        End If
    End Sub
    ''' <summary>
    ''' Handles a click on a built button by running its CLICK actions in order and then, if one of
    ''' them was M6LNK, opening the button's LinkForm. Focus first goes to the button, or to the
    ''' default TPV field when one exists. Mdi.DoEvents then lets that focus change be processed
    ''' before any action runs.
    ''' </summary>
    Private Sub m6Button_Click(sender As Object)
        Dim m6 As m6Button = sender
        If IsNothing(cnDefTPV) Then
            m6.Focus()
        Else
            cnDefTPV.Focus()
        End If
        Mdi.DoEvents()

        With m6
            Dim m6Opció As m6Acción = Nothing
            ' Only the last M6LNK action is kept, and navigation waits until the loop ends. An
            ' M6ACC, M6CT or M6EXE listed after it therefore still runs before the linked form
            ' opens.
            For Each m6Acció As m6Acción In .AccionesClick
                Select Case m6Acció.TipoAcción
                    Case "M6LNK"
                        m6Opció = m6Acció
                    Case "M6ACC"
                        ' For form types Z, G and W, the connection's M6 flag is off while the
                        ' procedure runs and is switched back on afterwards. Other form types
                        ' leave the flag as it is. The same bracket appears wherever an output
                        ' procedure is called below.
                        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                            _m6.Conexión.M6 = False
                        End If

                        ' The button is recorded as _CnLink before Acció runs the command, in case
                        ' that command opens another form. ActivarFrm then knows which control to
                        ' refresh on return.
                        _CnLink = m6
                        _CnLinkS = m6.LinkDB
                        ' The procedure's output string is executed as a toolbar command. For
                        ' example, an output of "OK" saves the entry when the OK button is
                        ' enabled.
                        Acció(_m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción))

                        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                            _m6.Conexión.M6 = True
                        End If
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                End Select
            Next

            If Not IsNothing(m6Opció) Then
                _CnLink = m6
                _CnLinkS = m6.LinkDB
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "")
                Me._CT = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes the check state as 1 or 0 into the connection variable named by LinkDB, and into the
    ''' global variable as well when VarSet is set. Unless Mostrar is blanking controls (_Net), it
    ''' then updates the label field and runs the CHANGED M6CT actions. A check without LinkDB does
    ''' nothing here.
    ''' </summary>
    Private Sub m6Check_Changed(sender As Object)
        Dim m6 As m6Check = sender
        If Not String.IsNullOrEmpty(m6.LinkDB) Then
            _m6.Conexión.VariableSet(m6.LinkDB, IIf(m6.Check, 1, 0))
            If m6.VarSet Then
                Me.VariableSetGlobal(m6.LinkDB, IIf(m6.Check, 1, 0))
            End If
            If Not _Net Then
                _m6.ActualizarCampoLabel(m6.LinkDB, IIf(m6.Check, 1, 0), _Act)
                For Each m6Acció As m6Acción In m6.AccionesChanged
                    Select Case m6Acció.TipoAcción
                        Case "M6CT"
                            Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    End Select
                Next
            End If
        End If
        m6 = Nothing
    End Sub
    ''' <summary>
    ''' M6LNK publishes "1" or "0" globally under LinkDB, records this check for ActivarFrm and
    ''' opens LinkForm. M6RV replaces the state with the procedure output, which CBool must be able
    ''' to convert, such as "True" or "1".
    ''' </summary>
    Private Sub m6Check_Click(sender As Object)
        Dim m6 As m6Check = sender
        m6.Focus()

        With m6
            For Each m6Acció As m6Acción In .AccionesClick
                Select Case m6Acció.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, IIf(.Check, "1", "0"), True)

                        _CnLink = m6
                        _CnLinkS = m6.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True)
                        Me._CT = False
                    Case "M6RV"
                        .Check = CBool(_m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción))
                End Select
            Next
        End With

        m6 = Nothing
    End Sub
    Private Sub m6Check_GotFocus(sender As Object)
        TextEnCurs = sender
    End Sub
    ''' <summary>
    ''' Outside a DataRW container, focus moves to the next control in _m6cns_tabindex and wraps
    ''' from the last to index 0: with five controls, index 4 goes to 0. Inside a container, the
    ''' container's own _m6cns list is used, going to its first control from its last. The key is
    ''' then passed to KeyData.
    ''' </summary>
    Private Sub m6Check_KeyDown(sender As System.Windows.Controls.UserControl, key As System.Windows.Input.Key)
        Dim m6Check As m6Check = sender
        If IsNothing(m6Check.DataRW) Then
            Dim Index As Integer = _m6cns_tabindex.IndexOf(m6Check)
            If Index = _m6cns_tabindex.Count - 1 Then
                _m6cns_tabindex(0).Focus()
            Else
                _m6cns_tabindex(Index + 1).Focus()
            End If
        Else
            Dim Index As Integer = m6Check.DataRW._m6cns.IndexOf(m6Check)
            If Index = m6Check.DataRW._m6cns.Count - 1 Then
                m6Check.DataRW._m6cns(0).Focus()
            Else
                m6Check.DataRW._m6cns(Index).Focus()
            End If
        End If
        KeyData(sender, key)
    End Sub
    ''' <summary>
    ''' Same flow as m6Check_Changed but with the list's value. ValueOld is set to the current value
    ''' before the value is published.
    ''' </summary>
    Private Sub m6CheckList_Changed(sender As Object)
        Dim m6 As m6CheckList = sender
        If Not String.IsNullOrEmpty(m6.LinkDB) Then
            m6.ValueOld = m6.Value
            _m6.Conexión.VariableSet(m6.LinkDB, m6.Value)
            If m6.VarSet Then
                Me.VariableSetGlobal(m6.LinkDB, m6.Value)
            End If
            If Not _Net Then
                _m6.ActualizarCampoLabel(m6.LinkDB, m6.Value, _Act)
                For Each m6Acció As m6Acción In m6.AccionesChanged
                    Select Case m6Acció.TipoAcción
                        Case "M6CT"
                            Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    End Select
                Next
            End If
        End If
        m6 = Nothing
    End Sub
    ''' <summary>
    ''' M6LNK publishes the value and opens LinkForm with False as the third argument, while the
    ''' button and check handlers pass True. M6RV loads the value from the procedure's output.
    ''' </summary>
    Private Sub m6CheckList_Click(sender As Object)
        Dim m6 As m6CheckList = sender
        m6.Focus()
        With m6
            For Each m6Acció As m6Acción In .AccionesClick
                Select Case m6Acció.TipoAcción
                    Case "M6LNK"
                        Me.VariableSetGlobal(.LinkDB, .Value, True)

                        _CnLink = m6
                        _CnLinkS = m6.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False)
                        Me._CT = False
                    Case "M6RV"
                        .Value = _m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción)
                End Select
            Next
        End With

        m6 = Nothing
    End Sub
    ''' <summary>
    ''' Moves focus to the next control in tab order, wrapping from the last to the first. If the
    ''' list does not hold this control, IndexOf gives -1 and focus goes to index 0.
    ''' </summary>
    Private Sub m6CheckList_KeyDown(sender As System.Windows.Controls.UserControl, key As System.Windows.Input.Key)
        Dim m6Check As m6CheckList = sender
        Dim Index As Integer = _m6cns_tabindex.IndexOf(m6Check)
        If Index = _m6cns_tabindex.Count - 1 Then
            _m6cns_tabindex(0).Focus()
        Else
            _m6cns_tabindex(Index + 1).Focus()
        End If
        KeyData(sender, key)
    End Sub

    ''' <summary>
    ''' Copies the date picked in the popup into the text field stored in the calendar's Tag, which
    ''' m6Text_ShowCalendar set. The field's InFocus is saved, turned off while the date is written
    ''' and selected, and then restored. Clicking a day also closes the popup through the field's
    ''' HideCalendar.
    ''' </summary>
    Private Sub m6CalendarTmp_Changed(sender As Object)
        Dim m6Calendar As m6Calendar = sender
        Dim m6T As m6Text = m6Calendar.Tag
        Dim InFocus As Boolean = m6T.InFocus
        m6T.InFocus = False
        m6T.Texto = m6Calendar.Fecha
        With m6T
            .SelectAll()
        End With
        m6T.InFocus = InFocus

        If m6Calendar.ClickDay Then
            m6T.HideCalendar()
        End If

    End Sub

    ''' <summary>
    ''' Runs when the grid's current row changes and copies that row's value for each column into
    ''' variables. Check columns publish 1 for "true" in any case and 0 otherwise. Picture columns
    ''' publish their colour when the Color parameter is "S"; otherwise they publish the text
    ''' "(Image)" and store the picture through ImageSet. Code text columns go to the connection
    ''' variable and to the global one twice, while other VarSet text columns go to the global one
    ''' only.
    ''' </summary>
    Private Sub m6Grid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)
        Dim m6Grid As m6Grid = sender
        With m6Grid
            For Each m6Control As UserControl In m6Grid.Columns
                If TypeOf m6Control Is m6Check Then
                    Dim m6Check As m6Check = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Check.LinkDB)
                    If m6Check.VarSet Then
                        Me.VariableSetGlobal(m6Check.LinkDB, IIf(sValor.ToLower = "true", 1, 0))
                    End If
                ElseIf TypeOf m6Control Is m6Picture Then
                    Dim m6Picture As m6Picture = m6Control
                    If m6Picture.VarSet Then
                        If m6Picture.AParams(m6Picture.eParámetros.Color) = "S" Then
                            Me.VariableSetGlobal(m6Picture.LinkDB, m6Picture.ColorImagen)
                        Else
                            Me.VariableSetGlobal(m6Picture.LinkDB, "(Image)")
                            _m6.Conexión.M6Global.ImageSet(m6Picture.LinkDB, m6Picture.Imagen)
                        End If
                    End If
                ElseIf TypeOf m6Control Is m6Text Then
                    Dim m6Text As m6Text = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Text.LinkDB)
                    If m6Text.Código Then
                        _m6.Conexión.VariableSet(m6Text.LinkDB, sValor)
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor, True)
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor)
                    ElseIf m6Text.VarSet Then
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor)
                    End If
                End If
            Next
            ' The grid takes focus unless a multiform is in the middle of rereading (_Releyendo
            ' not 0).
            If IsNothing(Multiform) Then
                .MakeFocus()
            Else
                If Multiform._Releyendo = 0 Then
                    .MakeFocus()
                End If
            End If

            For Each m6Acció As m6Acción In m6Grid.AccionesChanged
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                End Select
            Next
        End With
    End Sub

    Private Sub m6Grid_ColEdited(sender As Object, Column As System.Data.DataColumn, ColText As Object)
        Dim m6Grid As m6Grid = sender
        ' Booleans are turned into the 1/0 form before use: "True" or "true" becomes "1", and
        ' "False" or "false" becomes "0". The edited column's name and text then go into m6ColGrid
        ' and m6ColTextGrid.
        If CStr(ColText).ToLower = "true" Then ColText = "1"
        If CStr(ColText).ToLower = "false" Then ColText = "0"
        With m6Grid
            _m6.Conexión.VariableSet("m6ColGrid", Column.ColumnName)
            _m6.Conexión.VariableSet("m6ColTextGrid", ColText)
            ' Same column-to-variable copy as in m6Grid_CódigoChanged, with two differences. Check
            ' columns publish the raw cell text rather than 1 or 0, and code text columns set the
            ' global variable only once.
            For Each m6Control As UserControl In m6Grid.Columns
                If TypeOf m6Control Is m6Check Then
                    Dim m6Check As m6Check = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Check.LinkDB)
                    If m6Check.VarSet Then
                        Me.VariableSetGlobal(m6Check.LinkDB, sValor)
                    End If
                ElseIf TypeOf m6Control Is m6Picture Then
                    Dim m6Picture As m6Picture = m6Control
                    If m6Picture.VarSet Then
                        If m6Picture.AParams(m6Picture.eParámetros.Color) = "S" Then
                            Me.VariableSetGlobal(m6Picture.LinkDB, m6Picture.ColorImagen)
                        Else
                            Me.VariableSetGlobal(m6Picture.LinkDB, "(Image)")
                            _m6.Conexión.M6Global.ImageSet(m6Picture.LinkDB, m6Picture.Imagen)
                        End If
                    End If
                ElseIf TypeOf m6Control Is m6Text Then
                    Dim m6Text As m6Text = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Text.LinkDB)
                    If m6Text.Código Then
                        _m6.Conexión.VariableSet(m6Text.LinkDB, sValor)
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor, True)
                    ElseIf m6Text.VarSet Then
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor)
                    End If
                End If
            Next
            ' On a multi-select grid, ticking the m6GridCheck column runs the LinkDBCheck
            ' procedure with m6GridCheck set to 1 or 0. A non-zero result counts as True and
            ' invalidates the column change.
            If m6Grid.MultiSelección And Column.ColumnName = "m6GridCheck" Then
                _m6.Conexión.VariableSet("m6GridCheck", CStr(ColText))
                If _m6.Conexión.ActualizarBDD(.AParams(m6Grid.eParámetros.LinkDBCheck)) Then
                    m6Grid.InvalidarColChanged()
                End If
            End If
            For Each m6Acció As m6Acción In m6Grid.AccionesColEdited
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                End Select
            Next
        End With
    End Sub

    ''' <summary>
    ''' Runs the grid's CLICK actions, then opens the option of LinkForm whose Defecto flag is set.
    ''' When no option is marked as default, Find returns Nothing and no form opens. The grid is
    ''' recorded as _CnLink first, so ActivarFrm refreshes and refocuses it on return.
    ''' </summary>
    Private Sub m6Grid_DobleClick(sender As Object, button As MouseButton)
        Dim m6Grid As m6Grid = sender
        _CnLink = m6Grid
        _CnLinkS = m6Grid.LinkDB
        With m6Grid
            For Each m6Acció As m6Acción In .AccionesClick
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                End Select
            Next
        End With

        Dim m6Opcions As List(Of Datos.Datos.Opcion) = _m6.Conexión.LeerFormOpciones(m6Grid.LinkForm)
        Dim m6Opció As Datos.Datos.Opcion = m6Opcions.Find(Function(x) x.Defecto = True)

        If Not IsNothing(m6Opció) Then
            Mdi.Opció(m6Opció.TipoForm, m6Opció.Form, True)
            Me._CT = False
        End If
    End Sub
    ''' <summary>
    ''' Enter confirms with OK when that button is enabled, and otherwise behaves like a double
    ''' click. Escape runs Cancel only when that button is enabled. Every other key goes to KeyData.
    ''' </summary>
    Private Sub m6Grid_KeyDown(sender As System.Object, key As System.Windows.Input.Key)
        Select Case key
            Case Key.Enter
                If Mdi.tbh.IsButtonEnabled("OK") Then
                    Me.Acció("OK")
                Else
                    m6Grid_DobleClick(sender, MouseButton.Left)
                End If
            Case Key.Escape
                If Mdi.tbh.IsButtonEnabled("Cancel") Then
                    Me.Acció("Cancel")
                End If
            Case Else
                KeyData(sender, key)

        End Select


    End Sub
    ''' <summary>
    ''' Reloads the grid from the procedure of its form's M6LEC action, then reselects the row whose
    ''' code was current. The code is read before Table is replaced. If the form has no M6LEC
    ''' action, the old table stays and only the position is restored.
    ''' </summary>
    Private Sub m6Grid_Refresh(sender As Object)
        If TypeOf sender Is m6Grid Then
            Dim m6Grid As m6Grid = sender
            With m6Grid
                Dim sCódigo As String = .CódigoDtg

                Dim m6Accions As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(.LinkForm)
                Dim m6Acció As Datos.Datos.Accion = m6Accions.Find(Function(x) x.Accion = "M6LEC")
                If Not IsNothing(m6Acció) Then
                    Dim sLec As String = m6Acció.ObjetoDB
                    .Table = _m6.Conexión.DeSPaTable(sLec)
                End If

                .PosicionarGrid(sCódigo)
            End With
        End If

    End Sub

    Private Sub m6Grid_RowEdited(sender As Object, Action As System.Data.DataRowAction)
        Dim m6Grid As m6Grid = sender
        With m6Grid
            ' The DataRowAction name, such as "Add", "Change" or "Delete", goes into m6AcciónGrid.
            ' The current row values are then published as in m6Grid_ColEdited, and the ROW_EDITED
            ' actions run.
            _m6.Conexión.VariableSet("m6AcciónGrid", Action.ToString)
            For Each m6Control As UserControl In m6Grid.Columns
                If TypeOf m6Control Is m6Check Then
                    Dim m6Check As m6Check = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Check.LinkDB)
                    If m6Check.VarSet Then
                        Me.VariableSetGlobal(m6Check.LinkDB, sValor)
                    End If
                ElseIf TypeOf m6Control Is m6Picture Then
                    Dim m6Picture As m6Picture = m6Control
                    If m6Picture.VarSet Then
                        If m6Picture.AParams(m6Picture.eParámetros.Color) = "S" Then
                            Me.VariableSetGlobal(m6Picture.LinkDB, m6Picture.ColorImagen)
                        Else
                            Me.VariableSetGlobal(m6Picture.LinkDB, "(Image)")
                            _m6.Conexión.M6Global.ImageSet(m6Picture.LinkDB, m6Picture.Imagen)
                        End If
                    End If
                ElseIf TypeOf m6Control Is m6Text Then
                    Dim m6Text As m6Text = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Text.LinkDB)
                    If m6Text.Código Then
                        _m6.Conexión.VariableSet(m6Text.LinkDB, sValor)
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor, True)
                    ElseIf m6Text.VarSet Then
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor)
                    End If
                End If
            Next
            For Each m6Acció As m6Acción In m6Grid.AccionesRowEdited
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Publishes the current row's values in the same way as m6Grid_RowEdited, then runs the SCROLL
    ''' actions, which may include M6EXE.
    ''' </summary>
    Private Sub m6Grid_Scroll(sender As Object, sCódigo As String)
        Dim m6Grid As m6Grid = sender
        With m6Grid
            For Each m6Control As UserControl In m6Grid.Columns
                If TypeOf m6Control Is m6Check Then
                    Dim m6Check As m6Check = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Check.LinkDB)
                    If m6Check.VarSet Then
                        Me.VariableSetGlobal(m6Check.LinkDB, sValor)
                    End If
                ElseIf TypeOf m6Control Is m6Picture Then
                    Dim m6Picture As m6Picture = m6Control
                    If m6Picture.VarSet Then
                        If m6Picture.AParams(m6Picture.eParámetros.Color) = "S" Then
                            Me.VariableSetGlobal(m6Picture.LinkDB, m6Picture.ColorImagen)
                        Else
                            Me.VariableSetGlobal(m6Picture.LinkDB, "(Image)")
                            _m6.Conexión.M6Global.ImageSet(m6Picture.LinkDB, m6Picture.Imagen)
                        End If
                    End If
                ElseIf TypeOf m6Control Is m6Text Then
                    Dim m6Text As m6Text = m6Control
                    Dim sValor As String = m6Grid.Texto(m6Text.LinkDB)
                    If m6Text.Código Then
                        _m6.Conexión.VariableSet(m6Text.LinkDB, sValor)
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor, True)
                    ElseIf m6Text.VarSet Then
                        Me.VariableSetGlobal(m6Text.LinkDB, sValor)
                    End If
                End If
            Next
            For Each m6Acció As m6Acción In m6Grid.AccionesScroll
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Unlike m6Grid_Scroll, no variables are published here; only the M6CT actions of SCROLLED
    ''' run.
    ''' </summary>
    Private Sub m6Grid_Scrolled(sender As Object)
        Dim m6Grid As m6Grid = sender
        With m6Grid
            For Each m6Acció As m6Acción In m6Grid.AccionesScrolled
                Select Case m6Acció.TipoAcción
                    Case "M6CT"
                        Me.ActualitzarControls(m6Acció.ObjetoAcción)
                End Select
            Next
        End With
    End Sub
    Private Sub m6Grid_ShowText(sender As System.Object, m6Text As m6Text)
        Mdi.Help(m6Text)
    End Sub
    ''' <summary>
    ''' A disabled link (M6Enabled False) ignores clicks. While its actions run, the variable m6Link
    ''' holds the link's LinkDB, or its description when LinkDB is empty. It is reset to "" after
    ''' the loop, before the linked form opens. Only the last M6LNK action is used for navigation.
    ''' </summary>
    Private Sub m6Link_Click(sender As Object)
        Dim m6 As m6Link = sender
        If m6.M6Enabled Then
            If IsNothing(cnDefTPV) Then
                m6.Focus()
            Else
                cnDefTPV.Focus()
            End If
            Mdi.DoEvents()

            With m6
                Dim m6Opció As m6Acción = Nothing
                _m6.Conexión.VariableSet("m6Link", IIf(String.IsNullOrEmpty(.LinkDB), .Descripción, .LinkDB))
                For Each m6Acció As m6Acción In .AccionesClick
                    Select Case m6Acció.TipoAcción
                        Case "M6LNK"
                            m6Opció = m6Acció
                        Case "M6ACC"
                            If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                                _m6.Conexión.M6 = False
                            End If

                            _CnLink = m6
                            _CnLinkS = m6.LinkDB
                            Acció(_m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción))

                            If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                                _m6.Conexión.M6 = True
                            End If
                        Case "M6CT"
                            Me.ActualitzarControls(m6Acció.ObjetoAcción)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(m6Acció.ObjetoAcción)
                    End Select
                Next
                _m6.Conexión.VariableSet("m6Link", "", True)

                If Not IsNothing(m6Opció) Then
                    _CnLink = m6
                    _CnLinkS = m6.LinkDB
                    Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True)
                    Me._CT = False
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Publishes the text under LinkDB, and globally too when VarSet is set. If the LinkDBDesc
    ''' parameter names a procedure, that procedure's output becomes the description shown beside
    ''' the field; an empty text clears the description without calling it. The label update and
    ''' CHANGED actions are skipped while _Net is set.
    ''' </summary>
    Private Sub m6Text_Changed(sender As Object)
        Dim m6Desc As String
        With DirectCast(sender, m6Text)
            m6Desc = .AParams(m6Text.eParámetros.LinkDBDesc)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, .Texto)
                If .VarSet Then
                    Me.VariableSetGlobal(.LinkDB, .Texto)
                End If
                If Not String.IsNullOrEmpty(m6Desc) Then
                    If String.IsNullOrEmpty(.Texto) Then
                        .LinkDesc = ""
                    Else
                        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                            _m6.Conexión.M6 = False
                        End If

                        .LinkDesc = _m6.Conexión.ObtenerOutputSP(m6Desc)

                        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
                            _m6.Conexión.M6 = True
                        End If
                    End If
                End If

                If Not _Net Then
                    _m6.ActualizarCampoLabel(.LinkDB, .Texto, _Act)
                    For Each m6Acció As m6Acción In .AccionesChanged
                        Select Case m6Acció.TipoAcción
                            Case "M6CT"
                                Me.ActualitzarControls(m6Acció.ObjetoAcción)
                        End Select
                    Next
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' M6LNK publishes the text globally, records the field for ActivarFrm and opens LinkForm. M6RV
    ''' replaces the text with the procedure's output, which can set off the field's change
    ''' handling.
    ''' </summary>
    Private Sub m6Text_Click(sender As Object)
        Dim m6Text As m6Text = sender
        With m6Text
            For Each m6Acció As m6Acción In .AccionesClick
                Select Case m6Acció.TipoAcción
                    Case "M6LNK"
                        VariableSetGlobal(.LinkDB, .Texto, True)

                        _CnLink = m6Text
                        _CnLinkS = m6Text.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False)
                        Me._CT = False
                    Case "M6RV"
                        .Texto = _m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción)
                End Select
            Next
        End With

    End Sub
    Private Sub m6Text_GotFocus(sender As Object)
        TextEnCurs = sender
    End Sub
    ''' <summary>
    ''' Closing the calendar raises m6Text_Changed by hand only when the text differs from the value
    ''' saved when it opened. A calendar closed without a new date therefore does not rerun the
    ''' change logic. The popup is then removed from the panel and its handler detached, which lets
    ''' the next ShowCalendar open one.
    ''' </summary>
    Private Sub m6Text_HideCalendar(sender As Object)
        Dim m6Text As m6Text = sender
        If Not IsNothing(_m6CalendarTmp) Then
            If m6Text.Texto <> _CalendarTmp Then
                m6Text_Changed(m6Text)
            End If
            If Not IsNothing(_m6CalendarTmp) Then
                _frm.pan.Children.Remove(_m6CalendarTmp)
                RemoveHandler _m6CalendarTmp.m6Calendar_Changed, AddressOf m6CalendarTmp_Changed
                _m6CalendarTmp = Nothing
                _CalendarTmp = ""
            End If
        End If
    End Sub
    Private Sub m6Text_KeyDown(sender As System.Windows.Controls.UserControl, key As System.Windows.Input.Key)
        KeyData(sender, key)
    End Sub
    ''' <summary>
    ''' Opens a calendar only for an editable field and only when none is open. It is placed in
    ''' _frm.pan at the field's top-left corner, moved 4 pixels left and down by the field height
    ''' minus 20: a field at (100, 50) with height 30 puts it at (96, 60). It starts on the field's
    ''' date when the text parses as a date, and on the current time otherwise.
    ''' </summary>
    Private Sub m6Text_ShowCalendar(sender As Object)
        Dim m6Text As m6Text = sender
        If m6Text.Editable And IsNothing(_m6CalendarTmp) Then
            Dim m6Calendar As New m6Calendar()
            Dim p As System.Windows.Point = m6Text.TransformToAncestor(_frm.pan).Transform(New System.Windows.Point(0, 0))
            _frm.pan.Children.Add(m6Calendar)
            m6Calendar.RenderTransform = New TranslateTransform(p.X - 4, p.Y + m6Text.ActualHeight - 20)
            m6Calendar.IsTabStop = False
            m6Calendar.HorizontalAlignment = HorizontalAlignment.Left
            m6Calendar.VerticalAlignment = VerticalAlignment.Top
            _m6CalendarTmp = m6Calendar
            With m6Calendar
                .Name = "CalendarTmp"
                .Params = ""
                .Visibility = Visibility.Visible
                .IsEnabled = True
                .Tag = m6Text
                If IsDate(m6Text.Texto) Then
                    .Fecha = m6Text.Texto
                Else
                    .Fecha = Now
                End If
                AddHandler .m6Calendar_Changed, AddressOf m6CalendarTmp_Changed
            End With
            _CalendarTmp = m6Text.Texto
        End If
    End Sub
    Private Sub m6Text_ShowText(sender As Object)
        Mdi.Help(sender)
    End Sub
    Private Sub Panel_IsExpandedChange(sender As Object)
        ActualitzarPanels()
    End Sub
    Private Sub Panel_NextLabel(sender As Object)
        Me.Acció("NextLabel")
    End Sub
    Private Sub AbrirDoc()
        _frm.AbrirDoc(_m6.Label)
    End Sub
    ''' <summary>
    ''' Entry point for toolbar buttons and for command strings built by the handlers and by M6ACC
    ''' instructions. Except for strings starting with "M6CT ·", it first clears the message line
    ''' and restores focus to _CnFocus or, failing that, _CnPrimer. Named commands check that their
    ''' toolbar button is enabled. Any other string is read as '·'-separated fields with the command
    ''' in the first field.
    ''' </summary>
    Friend Overrides Sub Acció(s As String)
        If Not s.StartsWith("M6CT ·") Then
            Mdi.tbMissage.Text = ""
            If IsNothing(_CnFocus) Then
                If Not IsNothing(_CnPrimer) Then
                    _CnPrimer.Focus()
                End If
            Else
                _CnFocus.Focus()
            End If
        End If

        Select Case s
            ' Starts over: _m6 is replaced with a new Patrón, which leaves TableLabel empty, so
            ' NextLabel begins again from the first panel.
            Case "Afegir"
                If Mdi.tbh.IsButtonEnabled(s) Then
                    _Next = True

                    _m6 = New Patrón(Connexió)
                    NextLabel()
                End If
            ' The document panel is closed first if it is shown, and all buttons are hidden
            ' through MeButtonsTbr. GravarPatrón then saves with InInsert set only for the length
            ' of the save. If saving fails, GravarPatrón shows the buttons again.
            Case "OK"
                If Mdi.tbh.IsButtonEnabled(s) Then
                    If _frm.panDoc.Visibility = Visibility.Visible Then AbrirDoc()
                    _Doc = False : _OK = False : _Esc = False : _Next = False
                    Me.MeButtonsTbr()
                    _m6.InInsert = True
                    GravarPatrón()
                    _m6.InInsert = False
                End If
            Case "Cancel"
                If Mdi.tbh.IsButtonEnabled(s) Then
                    If _frm.panDoc.Visibility = Visibility.Visible Then AbrirDoc()
                    _Doc = False : _OK = False : _Esc = False : _Next = False
                    Me.MeButtonsTbr()
                End If
            Case "Cerrar"
                Mdi.TancarForm()
            ' Moves on only when _Next allows it and the fields of the current panel pass
            ' ComprovarCamps.
            Case "NextLabel"
                If _Next Then
                    If ComprovarCamps() Then NextLabel()
                End If
            Case "DOC"
                AbrirDoc()
            ' An empty command does nothing and skips the enabled check.
            Case ""
            Case Else
                If Mdi.tbh.IsButtonEnabled(s) Then
                    Dim Var As String = TreuVar(s, 1, "·"c).Trim
                    Select Case Var
                        ' "Aplicación·name" switches the current application, stores it globally
                        ' as m6Aplicación, and redraws the logos and colours.
                        Case "Aplicación"
                            Rutinas.Aplicación = TreuVar(s, 2, "·"c)
                            _m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación)
                            Mdi.Logos()
                            Mdi.Colores()
                        ' "Execute·file·arguments" starts the file through the shell in a normal
                        ' window. A failure to start is shown in a message box instead of
                        ' propagating.
                        Case "Execute"
                            Dim startInfo = New ProcessStartInfo()
                            Try
                                startInfo.FileName = TreuVar(s, 2, "·"c)
                                startInfo.UseShellExecute = True
                                startInfo.Arguments = TreuVar(s, 3, "·"c)
                                startInfo.WindowStyle = ProcessWindowStyle.Normal
                                startInfo.ErrorDialog = True

                                Process.Start(startInfo)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        ' "M6EXE·procedure·mode·option·procedure" runs only after the current
                        ' panel passes validation. A procedure starting with "(" is not executed,
                        ' and the link step runs directly. Otherwise the link step runs unless
                        ' ActualizarBDD returns -1.
                        Case "M6EXE"
                            If ComprovarCamps() Then
                                Dim sProcedure = TreuVar(s, 2, "·"c)
                                If sProcedure.StartsWith("(") Then
                                    AcciónEnlace(s)
                                Else
                                    If _m6.Conexión.ActualizarBDD(sProcedure) <> -1 Then
                                        AcciónEnlace(s)
                                    End If
                                End If
                            End If
                        Case "M6CT"
                            ActualitzarControls(TreuVar(s, 2, "·"c))
                        ' "M6LNK·12^34^" opens option 12 and passes "M6LNK·34^" to the form it
                        ' opens, which continues the chain. Every option must be followed by '^':
                        ' the While runs at most once because of Exit While, and a string without
                        ' '^' opens nothing. Each option is converted from text to Integer, so it
                        ' must be numeric.
                        Case "M6LNK"
                            Dim _m6Opció As String = TreuVar(s, 2, "·"c)
                            Dim i As Integer = _m6Opció.IndexOf("^"c)

                            Dim Tipus As Char = " "c
                            ' When Mdi.BtnMotor is set, the current form is closed before
                            ' navigating.
                            If Not IsNothing(Mdi.BtnMotor) Then
                                Mdi.TancarForm()
                            End If

                            While i <> -1
                                Dim _Opció As Integer = _m6Opció.Substring(0, i)
                                Tipus = _m6.LeerTipoForm(_Opció)

                                _m6Opció = _m6Opció.Substring(i + 1)
                                i = _m6Opció.IndexOf("^"c)

                                ' When link variables are pending in _VariablesM6LNK, copies are
                                ' taken of the form's (or the multiform's) variables, the global
                                ' variables and the link variables. The pending values are applied
                                ' only around the Mdi.Opció call, and all three sets are restored
                                ' right after it.
                                If _VariablesM6LNK.Count > 0 Then
                                    Dim _Variables As New List(Of m6Variables)
                                    Dim _VariablesG As New List(Of m6Variables)
                                    Dim _VariablesL As New List(Of m6Variables)
                                    If IsNothing(Multiform) Then
                                        For Each v As m6Variables In Variables
                                            _Variables.Add(New m6Variables(v.Variable, v.Valor))
                                        Next
                                    Else
                                        For Each v As m6Variables In Multiform.Variables
                                            _Variables.Add(New m6Variables(v.Variable, v.Valor))
                                        Next
                                    End If

                                    For Each v As m6Variables In _m6.Conexión.M6Global.Variables
                                        _VariablesG.Add(New m6Variables(v.Variable, v.Valor))
                                    Next
                                    For Each v As m6Variables In _m6.Conexión.M6Global.VariablesLink
                                        _VariablesL.Add(New m6Variables(v.Variable, v.Valor))
                                    Next

                                    VariablesReset(_VariablesM6LNK)

                                    Mdi.Opció(Tipus, _Opció, True, IIf(String.IsNullOrEmpty(_m6Opció), "", "M6LNK·" & _m6Opció))

                                    VariablesReset(_Variables, _VariablesL)
                                    _m6.Conexión.M6Global.VariablesReset(_VariablesG)
                                Else
                                    Mdi.Opció(Tipus, _Opció, True, IIf(String.IsNullOrEmpty(_m6Opció), "", "M6LNK·" & _m6Opció))
                                End If
                                Exit While
                            End While
                    End Select
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Decides what follows an M6EXE. Mode "3" asks the procedure in field 5 for the mode and falls
    ''' back to "0" on any exception. Mode "2" opens the option number in field 4 with the toolbar
    ''' as _CnLink, so ActivarFrm clears the variable "m6ToolBar" on return. An option of 0 or less
    ''' opens nothing and clears _LeerDEnlace again.
    ''' </summary>
    Private Sub AcciónEnlace(s As String)
        Dim sOp As String = TreuVar(s, 3, "·"c)
        If sOp = "3" Then
            Try
                sOp = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5, "·"c))
            Catch ex As Exception
                sOp = "0"
            End Try
            '0 No enlazar
            '1 Cerrar Form
            '2 Enlazar
        End If

        Select Case sOp
            Case "0"
            Case "1"
                Acció("Cerrar")
            Case "2"
                Dim _m6Sel As Integer = TreuVar(s, 4, "·"c)
                _LeerDEnlace = True
                If _m6Sel > 0 Then
                    Dim Tipus As Char = _m6.LeerTipoForm(_m6Sel)
                    _CnLink = Mdi.tbh
                    _CnLinkS = "m6ToolBar"
                    Mdi.Opció(Tipus, _m6Sel, True)
                Else
                    _LeerDEnlace = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs when this form becomes active again and acts according to the type of _CnLink. Grids
    ''' marked AutoRefresh are reloaded in every case. When Mdi.M6LNK is set and the control is
    ''' editable and enabled, the value the other form left in the global variable named _CnLinkS is
    ''' loaded: a text gets the text, a check list reloads its items and then its value, and a check
    ''' gets its state. Links and buttons refill their SubLinks controls instead.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()
        ' m6ControlLink starts empty and is set to the linking field's LinkDB only when the link
        ' came from a text field.
        Me.VariableSetGlobal("m6ControlLink", "")
        Mdi.IsWindow(False)

        If Not IsNothing(cnDefTPV) Then
            cnDefTPV.Focus()
        End If

        If TypeOf _CnLink Is m6Text Then
            Dim m6Text As m6Text = _CnLink
            With m6Text
                Me.VariableSetGlobal("m6ControlLink", m6Text.LinkDB)
                ActualitzarGrids()
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    .Texto = _m6.Conexión.M6Global.VariableGet(_CnLinkS, True)
                    .SelectAll()
                End If
            End With
        ElseIf TypeOf _CnLink Is m6CheckList Then
            Dim m6CheckList As m6CheckList = _CnLink
            With m6CheckList
                ActualitzarGrids()
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    .Elementos = _m6.Conexión.DeSPaTable(.AParams(m6CheckList.eParámetros.LinkDBSel))
                    .Value = _m6.Conexión.M6Global.VariableGet(_CnLinkS, True)
                    .Focus()
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Grid Then
            Dim m6Grid As m6Grid = _CnLink
            ActualitzarGrids()
            m6Grid.Focus()
        ElseIf TypeOf _CnLink Is m6Check Then
            Dim m6Check As m6Check = _CnLink
            With m6Check
                ActualitzarGrids()
                If .Editable And .M6Enabled And Mdi.M6LNK Then
                    .Check = _m6.Conexión.M6Global.VariableGet(_CnLinkS, True)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Link Then
            Dim m6Link As m6Link = _CnLink
            With m6Link
                ActualitzarGrids()
                If Mdi.M6LNK Then
                    ActualitzarSubLinks(.SubLinks)
                End If
            End With
        ElseIf TypeOf _CnLink Is m6Button Then
            Dim m6Btn As m6Button = _CnLink
            With m6Btn
                ActualitzarGrids()
                If Mdi.M6LNK Then
                    ActualitzarSubLinks(.SubLinks)
                End If
            End With
        Else
            ActualitzarGrids()
        End If

        ' Once the value has been read back, the link is forgotten. The link's global variable is
        ' cleared, the link variables are reset, the toolbar is restored and focus returns to the
        ' TPV field when one exists. None of this runs while the form is closing.
        Me._CnLink = Nothing
        If Not Tancant Then
            If Not String.IsNullOrEmpty(_CnLinkS) Then
                Me.VariableSetGlobal(_CnLinkS, "", True)
            End If
            _m6.Conexión.M6Global.VariablesLinkReset(VariablesLink, _CnLinkS)
            _CnLinkS = ""
            If Not IsNothing(cnDefTPV) Then
                _CnFocus = cnDefTPV
                _CnFocus.Focus()
            End If
            Me.MeButtonsTbr()

            ' After a link opened by M6EXE, focus goes back to the TPV field or to the last
            ' focused control.
            If _LeerDEnlace Then
                _LeerDEnlace = False
                If Not IsNothing(cnDefTPV) Then
                    _CnFocus = cnDefTPV
                End If
                If Not IsNothing(_CnFocus) Then
                    _CnFocus.Focus()
                End If
            End If
            _frm.scroll.ScrollToHome()
        End If
    End Sub

    ''' <summary>
    ''' Runs sProcedure and applies each non-null cell of the result as an instruction of the form
    ''' "target.property=value". Changes made here can fire handlers that call back in, so the
    ''' static iContador tracks nesting depth. Only the outermost call records the focused field,
    ''' for procedures named usM6CTI_ or usM6CTU_, and sets _Act. Focus is restored once, when the
    ''' last nested call ends.
    ''' </summary>
    Private Sub ActualitzarControls(ByVal sProcedure As String)
        Static sEventConnect As System.Windows.IInputElement = Nothing
        Static iContador As Integer = 0

        Dim tc As Integer = 0
        _CnFocus = Nothing
        If iContador = 0 Then
            If sProcedure.StartsWith("usM6CTI_") Or sProcedure.StartsWith("usM6CTU_") Then
                sEventConnect = TextEnCurs
            End If
            _Act = True
        End If
        _CT = True

        iContador += 1
        Try
        Dim Tabla As DataTable
        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
            _m6.Conexión.M6 = False
        End If
        Tabla = _m6.Conexión.DeSPaTable(sProcedure)
        If "ZGW".IndexOf(Me.Tipus) <> -1 Then
            _m6.Conexión.M6 = True
        End If

        ' Every column of every row is a separate instruction. With TreuVar taking the pieces
        ' around '.' and '=', "txtImp.Texto=1.5" gives target txtImp, property Texto and value
        ' "1.5". The value is everything after the first '=', so it may contain dots.
        For Each filaAct As DataRow In Tabla.Rows
            For Each columnaAct As DataColumn In Tabla.Columns
                If Not IsDBNull(filaAct(columnaAct)) Then
                    Dim sValor As String = filaAct(columnaAct)
                    Dim sParams As String = TreuVar(sValor, 1, "."c)
                    Dim iIgual As Integer = sValor.IndexOf("="c)
                    Dim sControl As String
                    Dim sDesti As String
                    Dim lEsAction As Boolean = False
                    If iIgual = -1 Then
                        sControl = TreuVar(sValor, 2, "."c)
                        sDesti = ""
                    Else
                        sControl = TreuVar(TreuVar(sValor, 2, "."c), 1, "="c)
                        sDesti = sValor.Remove(0, iIgual + 1)
                    End If

                    ' Targets starting with "m6", and "_m6Box", are pseudo-targets. They are
                    ' rewritten to a fixed keyword before the Select below. A name matching none of
                    ' them still falls through to the control lookup.
                    If sParams.StartsWith("m6") Or sParams = "_m6Box" Then
                        Dim sControlToolBar As String = ""
                        ' "m6ToolBar(OK).Enabled=True" names the button OK. A doubled closing
                        ' parenthesis keeps one of them, so "m6ToolBar(Btn(1)).Visible=False"
                        ' names the button Btn(1).
                        If sParams.StartsWith("m6ToolBar(") Then
                            sControlToolBar = sParams.Replace("m6ToolBar(", "").Replace("))", "^").Replace(")", "").Replace("^", ")")
                            sParams = "m6ToolBar"
                        End If

                        If sParams.StartsWith("m6Beep(") Then
                            sControl = sParams.Replace("m6Beep(", "").Replace(")", "")
                            sParams = "m6Beep"
                        End If

                        ' These forms carry their value inside the target itself: "m6Opción=5"
                        ' leaves the target m6Opción with the value "5".
                        If sParams.StartsWith("m6Opción=") Then
                            sDesti = sParams.Split("="c)(1)
                            sParams = "m6Opción"
                        End If

                        If sParams.StartsWith("m6LNK=") Then
                            sDesti = sParams.Split("="c)(1)
                            sParams = "m6LNK"
                        End If

                        If sParams.StartsWith("m6CanClose=") Then
                            sDesti = sParams.Split("="c)(1)
                            sParams = "m6CanClose"
                        End If

                        ' tc counts the m6ACC instructions of this call. From the second one on,
                        ' each is preceded by a one-second Thread.Sleep on the calling thread.
                        If sParams.StartsWith("m6ACC=") Then
                            sDesti = sParams.Split("="c)(1)
                            sParams = "m6ACC"
                            tc += 1
                        End If

                        ' m6Nota takes its value from the whole instruction rather than from the
                        ' target, so a note text containing '.' is not cut at the first dot.
                        ' Mdi.Nota then receives the value split at '·' into a title part and a
                        ' text part.
                        If sParams.StartsWith("m6Nota=") Then
                            sDesti = sValor.Split("="c)(1)
                            sParams = "m6Nota"
                        End If

                        Select Case sParams
                            Case "m6ToolBar"
                                Select Case sControl
                                    Case "Enabled"
                                        ' Toolbar changes apply to both the horizontal and the
                                        ' vertical bar, and only to buttons that HiHaAcció
                                        ' accepts. The instruction counts as handled either way.
                                        If HiHaAcció(sControlToolBar) Then
                                            Mdi.tbh.ButtonEnabled(sControlToolBar, CBool(sDesti))
                                            Mdi.tbv.ButtonEnabled(sControlToolBar, CBool(sDesti))
                                        End If
                                        lEsAction = True
                                    Case "Visible"
                                        If HiHaAcció(sControlToolBar) Then
                                            Mdi.tbh.ButtonVisible(sControlToolBar, CBool(sDesti))
                                            Mdi.tbv.ButtonVisible(sControlToolBar, CBool(sDesti))
                                        End If
                                        lEsAction = True
                                End Select
                            Case "_m6Box"
                                Select Case sControl
                                    Case "ShowInfo"
                                        _m6Box = MsgBoxResult.Yes
                                        If Not String.IsNullOrEmpty(sDesti) Then
                                            MsgBox(sDesti, MsgBoxStyle.Information)
                                        End If
                                        lEsAction = True
                                    ' The answer is stored in the connection variable _m6Box, 1
                                    ' for Yes and 0 otherwise, so later procedures can read it.
                                    ' ShowQueryNo makes No the default button. With an empty text
                                    ' no box appears and the previous answer stays.
                                    Case "ShowQuery", "ShowQueryYes"
                                        If Not String.IsNullOrEmpty(sDesti) Then
                                            _m6Box = MsgBox(sDesti, MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                                            _m6.Conexión.VariableSet("_m6Box", IIf(_m6Box = MsgBoxResult.Yes, 1, 0))
                                        End If
                                        lEsAction = True
                                    Case "ShowQueryNo"
                                        If Not String.IsNullOrEmpty(sDesti) Then
                                            _m6Box = MsgBox(sDesti, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2)
                                            _m6.Conexión.VariableSet("_m6Box", IIf(_m6Box = MsgBoxResult.Yes, 1, 0))
                                        End If
                                        lEsAction = True
                                End Select
                            ' "m6Beep(Stock low)" beeps and shows "Stock low" as a warning.
                            ' "m6Beep()" only beeps.
                            Case "m6Beep"
                                Beep()
                                If Not String.IsNullOrEmpty(sControl) Then
                                    MsgBox(sControl, MsgBoxStyle.Exclamation)
                                End If
                                lEsAction = True
                            ' A non-numeric option is ignored but still counts as handled.
                            Case "m6Opción"
                                If IsNumeric(sDesti) Then
                                    _m6Opción = sDesti
                                    OpcióSet(Me, sDesti)
                                End If
                                lEsAction = True
                            Case "m6LNK"
                                Select Case sDesti.ToUpper
                                    ' The words 1, S, TRUE, SI, VERDADERO, X, V, CHECK and
                                    ' CHECKED, in any case, turn the flag on. Any other value,
                                    ' including an empty one, turns it off. The same list is used
                                    ' for check values throughout this class.
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        Mdi.M6LNK = True
                                    Case Else
                                        Mdi.M6LNK = False
                                End Select
                                lEsAction = True
                            Case "m6CanClose"
                                Select Case sDesti.ToUpper
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        Me.CanClose = True
                                    Case Else
                                        Me.CanClose = False
                                End Select
                                lEsAction = True
                            Case "m6ACC"
                                If tc > 1 Then
                                    System.Threading.Thread.Sleep(1000)
                                End If
                                Acció(sDesti)
                                lEsAction = True
                            Case "m6Nota"
                                Mdi.Nota(TreuVar(sDesti, 1, "·"c), TreuVar(sDesti, 2, "·"c))
                                lEsAction = True
                            Case "m6Multiform"
                                Select Case sControl
                                    Case "Actualizar"
                                        If Not IsNothing(Multiform) Then
                                            Multiform.Actualizar()
                                        End If
                                        lEsAction = True
                                End Select

                        End Select
                    End If

                    ' Anything not handled above is looked up as a control name. Unknown names,
                    ' and properties the control type does not list, leave lEsAction False.
                    If lEsAction = False AndAlso _m6cns_name.ContainsKey(sParams) Then
                        Dim m6Cn As UserControl = _m6cns_name(sParams)
                        If TypeOf m6Cn Is m6Text Then
                            Dim m6Text As m6Text = m6Cn
                            Select Case sControl
                                ' Focus only records the target, and only if it accepts focus. The
                                ' actual focus change happens after every instruction has been
                                ' applied.
                                Case "Focus"
                                    If m6Text.IsTabStop Then
                                        _CnFocusCT = m6Text
                                    End If
                                    lEsAction = True
                                Case "Enabled"
                                    m6Text.M6Enabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6Text.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Máscara"
                                    m6Text.Máscara = sDesti
                                    lEsAction = True
                                Case "Texto"
                                    m6Text.Texto = sDesti
                                    lEsAction = True
                                Case "ShowText"
                                    Me.m6Text_ShowText(m6Text)
                                    lEsAction = True
                                ' Stores the hash of this field's text. A later GetSHA1 can write
                                ' it into another field.
                                Case "SHA1"
                                    _SHA1 = SHA1(m6Text.Texto)
                                    lEsAction = True
                                Case "GetSHA1"
                                    m6Text.Texto = _SHA1
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6Grid Then
                            Dim m6Grid As m6Grid = m6Cn
                            Select Case sControl
                                Case "Focus"
                                    If m6Grid.Focusable Then
                                        _CnFocusCT = m6Grid
                                    End If
                                    lEsAction = True
                                Case "Enabled"
                                    m6Grid.IsEnabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6Grid.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Actualizar"
                                    If Not IsNothing(m6Grid.Table) Then
                                        ' The value, when given, is the code of the row to select
                                        ' after reloading; an empty value keeps the current row. A
                                        ' grid that has no table yet is left as it is.
                                        Dim sCodi As String = IIf(String.IsNullOrEmpty(sDesti), m6Grid.CódigoDtg, sDesti)
                                        Dim m6Accions As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(m6Grid.LinkForm)
                                        Dim m6Acció As Datos.Datos.Accion = m6Accions.Find(Function(x) x.Accion = "M6LEC")
                                        If Not IsNothing(m6Acció) Then
                                            Dim sLec As String = m6Acció.ObjetoDB
                                            m6Grid.Descripción = sLec
                                            m6Grid.Table = _m6.Conexión.DeSPaTable(sLec)
                                        End If

                                        m6Grid.PosicionarGrid(sCodi)
                                    End If

                                    lEsAction = True
                                Case "Filtro"
                                    m6Grid.Filtrar(sDesti)
                                    lEsAction = True
                                Case "Scroll"
                                    m6Grid.Scroll()
                                    lEsAction = True
                                Case "Print"
                                Case "PrintCabecera"
                                Case "PrintEnd"
                                Case "CreateText"
                                    ' The file path goes to both _FileTxt and the global m6File. A
                                    ' later AppendText reuses the path, even when it targets
                                    ' another grid.
                                    m6Grid.CreateText(sDesti)
                                    _FileTxt = m6Grid.FileTxt
                                    VariableSetGlobal("m6File", _FileTxt)
                                    lEsAction = True
                                Case "AppendText"
                                    m6Grid.FileTxt = _FileTxt
                                    m6Grid.AppendText(sDesti)
                                    _FileTxt = m6Grid.FileTxt
                                    VariableSetGlobal("m6File", _FileTxt)
                                    lEsAction = True
                                Case "DocumentXML"
                                    m6Grid.DocumentXML = sDesti
                                    lEsAction = True
                                Case "WriteXML"
                                    m6Grid.XML_Write(sDesti)
                                    VariableSetGlobal("m6File", m6Grid.FileTxt)
                                    lEsAction = True
                                Case "ReadXML"
                                    m6Grid.XML_Read(sDesti)
                                    VariableSetGlobal("m6File", m6Grid.FileTxt)
                                    lEsAction = True
                                Case "Arriba"
                                    m6Grid.Arriba()
                                    lEsAction = True
                                Case "Abajo"
                                    m6Grid.Abajo()
                                    lEsAction = True
                                Case "OpenText"
                                    ' An empty value, or one without '.', opens with the pattern
                                    ' "*.*" instead.
                                    If String.IsNullOrEmpty(sDesti) Or Not sDesti.Contains(".") Then
                                        m6Grid.OpenText("*.*")
                                    Else
                                        m6Grid.OpenText(sDesti)
                                    End If
                                    VariableSetGlobal("m6File", m6Grid.FileTxt)
                                    lEsAction = True
                                Case "Encode"
                                    If IsNumeric(sDesti) Then
                                        m6Grid.Encode = sDesti
                                    End If
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6Check Then
                            Dim m6Check As m6Check = m6Cn
                            Select Case sControl
                                Case "Focus"
                                    If m6Check.Focusable Then
                                        _CnFocusCT = m6Check
                                    End If
                                    lEsAction = True
                                Case "Enabled"
                                    m6Check.M6Enabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6Check.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Check"
                                    m6Check.Check = CBool(sDesti)
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6CheckList Then
                            Dim m6CheckList As m6CheckList = m6Cn
                            Select Case sControl
                                Case "Enabled"
                                    m6CheckList.M6Enabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6CheckList.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Actualizar"
                                    m6CheckList.Elementos = _m6.Conexión.DeSPaTable(m6CheckList.AParams(m6CheckList.eParámetros.LinkDBSel))
                                    If Not String.IsNullOrEmpty(m6CheckList.Defecto) Then
                                        m6CheckList.Value = _m6.ValorDefecto(m6CheckList.Defecto)
                                    End If
                                    lEsAction = True
                                Case "Focus"
                                    If m6CheckList.Focusable Then
                                        _CnFocusCT = m6CheckList
                                    End If
                                    lEsAction = True
                                Case "Value"
                                    m6CheckList.Value = sDesti
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is Panel Then
                            Dim m6Panel As Panel = m6Cn
                            Select Case sControl
                                Case "Enabled"
                                    ' "-2" and "-1" set IsEnabled directly to False and True. Any
                                    ' other value goes through CBool into M6Enabled, so "0" gives
                                    ' M6Enabled False.
                                    If sDesti = "-2" Then
                                        m6Panel.IsEnabled = False
                                    ElseIf sDesti = "-1" Then
                                        m6Panel.IsEnabled = True
                                    Else
                                        m6Panel.M6Enabled = CBool(sDesti)
                                    End If
                                    lEsAction = True
                                Case "Visible"
                                    m6Panel.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Expandir"
                                    m6Panel.Expandir()
                                    lEsAction = True
                                Case "Contraer"
                                    m6Panel.Contraer()
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6Link Then
                            Dim m6Link As m6Link = m6Cn
                            Select Case sControl
                                Case "Enabled"
                                    m6Link.M6Enabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6Link.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Click"
                                    m6Link.GenerarClick()
                                    lEsAction = True
                                Case "Estado"
                                    m6Link.Estado(sDesti)
                                    lEsAction = True
                                Case "Texto"
                                    m6Link.Descripción = sDesti
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6Button Then
                            Dim m6Button As m6Button = m6Cn
                            Select Case sControl
                                Case "Enabled"
                                    m6Button.M6Enabled = CBool(sDesti)
                                    lEsAction = True
                                Case "Visible"
                                    m6Button.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "Click"
                                    m6Button.GenerarClick()
                                    lEsAction = True
                            End Select
                        ElseIf TypeOf m6Cn Is m6MensajeM6 Then
                            ' Message properties are set one instruction at a time, and Send and
                            ' AddTask use whatever has been set so far. Attachment appends with
                            ' ';', so "Attachment=a.pdf" followed by "Attachment=b.pdf" gives
                            ' "a.pdf;b.pdf".
                            Dim m6MensajeM6 As m6MensajeM6 = m6Cn
                            Select Case sControl
                                Case "ReadRequested"
                                    m6MensajeM6.ReadRequested = sDesti
                                    lEsAction = True
                                Case "Enabled"
                                    m6MensajeM6.IsEnabled = sDesti
                                    lEsAction = True
                                Case "Visible"
                                    m6MensajeM6.Visibility = IIf(CBool(sDesti), Visibility.Visible, Visibility.Collapsed)
                                    lEsAction = True
                                Case "User"
                                    m6MensajeM6.User = sDesti
                                    lEsAction = True
                                Case "Message"
                                    m6MensajeM6.Message = sDesti
                                    lEsAction = True
                                Case "Body"
                                    m6MensajeM6.Body = sDesti
                                    lEsAction = True
                                Case "Firma"
                                    m6MensajeM6.Firma = sDesti
                                    lEsAction = True
                                Case "Start"
                                    ' Start, Duration and Aviso accept only dates or numbers.
                                    ' Other values are dropped but still count as handled.
                                    If IsDate(sDesti) Then
                                        m6MensajeM6.Start = sDesti
                                    End If
                                    lEsAction = True
                                Case "Duration"
                                    If IsNumeric(sDesti) Then
                                        m6MensajeM6.Duration = sDesti
                                    End If
                                    lEsAction = True
                                Case "Aviso"
                                    If IsNumeric(sDesti) Then
                                        m6MensajeM6.Alarm = sDesti
                                    End If
                                    lEsAction = True
                                Case "UserSMTP"
                                    m6MensajeM6.UserSMTP = sDesti
                                    lEsAction = True
                                Case "PasswordSMTP"
                                    m6MensajeM6.PasswordSMTP = sDesti
                                    lEsAction = True
                                Case "Port"
                                    m6MensajeM6.Port = sDesti
                                    lEsAction = True
                                Case "Send"
                                    'Correu electònic
                                    MensajeM6Enviar(_m6.Conexión.M6Global, m6MensajeM6.User, m6MensajeM6.Message, m6MensajeM6.Outlook, m6MensajeM6.Body, m6MensajeM6.Attachment, m6MensajeM6.ReadRequested, m6MensajeM6.SMTP, m6MensajeM6.From, m6MensajeM6.Server, m6MensajeM6.CCO, m6MensajeM6.UserSMTP, m6MensajeM6.PasswordSMTP, m6MensajeM6.Port, m6MensajeM6.Firma, m6MensajeM6.HTMLBody, m6MensajeM6.SMTP_Secure)
                                    lEsAction = True
                                Case "AddTask"
                                    TareaM6Crear(_m6.Conexión.M6Global, m6MensajeM6.User, m6MensajeM6.Message, m6MensajeM6.Outlook, m6MensajeM6.Body, m6MensajeM6.Start, m6MensajeM6.Duration, m6MensajeM6.Alarm)
                                    lEsAction = True
                                Case "From"
                                    m6MensajeM6.From = sDesti
                                    lEsAction = True
                                Case "Server"
                                    m6MensajeM6.Server = sDesti
                                    lEsAction = True
                                Case "CCO"
                                    m6MensajeM6.CCO = sDesti
                                    lEsAction = True
                                Case "Attachment"
                                    If String.IsNullOrEmpty(m6MensajeM6.Attachment) Then
                                        m6MensajeM6.Attachment = sDesti
                                    Else
                                        m6MensajeM6.Attachment &= ";" & sDesti
                                    End If
                                    lEsAction = True
                                Case "HTMLBody"
                                    m6MensajeM6.HTMLBody = sDesti
                                    lEsAction = True
                                Case "SMTP_Secure"
                                    m6MensajeM6.SMTP_Secure = sDesti
                                    lEsAction = True
                            End Select
                        End If
                    End If

                    ' Any unhandled cell that holds text is shown in a message box titled with the
                    ' procedure name. A procedure can therefore return plain text rows as
                    ' messages.
                    If Not lEsAction And Not String.IsNullOrEmpty(sValor) Then MsgBox(sValor, MsgBoxStyle.Question, sProcedure)
                End If
            Next
        Next

        ' If this form is not the active child, a Focus instruction first activates it before
        ' focusing the target.
        If Me Is Mdi.ActiveMdiChild Then
            If Not IsNothing(_CnFocusCT) Then
                _CnFocus = _CnFocusCT
                _CnFocus.Focus()
            End If
        Else
            If Not IsNothing(_CnFocusCT) Then
                Me.Activar()
                _CnFocus = _CnFocusCT
                _CnFocus.Focus()
            End If
        End If

        Finally
        ' This runs even when the procedure or an instruction throws, so the nesting count is
        ' always decremented. _CT stays True while an outer call is still running. At depth zero,
        ' focus falls back to the field recorded at entry when no instruction chose one, and
        ' FocusCN is queued on the dispatcher only when this form is the active child.
        iContador -= 1
        Me._CT = iContador > 0

        If iContador < 0 Then iContador = 0
        If iContador = 0 Then
            If IsNothing(_CnFocus) Then _CnFocus = sEventConnect
            If Not IsNothing(frm) And Me Is Mdi.ActiveMdiChild Then
                frm.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New FocusDelegate(AddressOf Me.FocusCN))
            End If
            _CnFocusCT = Nothing
            sEventConnect = Nothing
        End If
        End Try
    End Sub
    ''' <summary>
    ''' Reloads every AutoRefresh grid from its form's M6LEC procedure, reapplying the filter that
    ''' was active and reselecting the current row by code. Filter and code are read before Table is
    ''' replaced. Afterwards focus goes to the TPV field, or to _CnFocus when there is none.
    ''' </summary>
    Private Sub ActualitzarGrids()
        For iComponent As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim m6Cn As Control = _m6cns_tabindex(iComponent)
            If TypeOf m6Cn Is m6Grid Then
                Dim m6Grid As m6Grid = m6Cn
                If m6Grid.AutoRefresh Then
                    Dim sCódigo As String = m6Grid.CódigoDtg

                    Dim m6Accions As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(m6Grid.LinkForm)
                    Dim m6Acció As Datos.Datos.Accion = m6Accions.Find(Function(x) x.Accion = "M6LEC")
                    If Not IsNothing(m6Acció) Then
                        Dim sLec As String = m6Acció.ObjetoDB
                        Dim sFiltroAcción As String = m6Grid.Filtro
                        m6Grid.Descripción = sLec
                        m6Grid.Table = _m6.Conexión.DeSPaTable(sLec)
                        If Not String.IsNullOrEmpty(sFiltroAcción) Then
                            m6Grid.Filtrar(sFiltroAcción)
                        End If
                    End If
                    m6Grid.PosicionarGrid(sCódigo)
                End If
            End If
        Next
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(_CnFocus) Then
                _CnFocus.Focus()
            End If
        Else
            cnDefTPV.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Lays out every panel in _frm.pan and rebuilds the tab label strip in panLabels. It sets each
    ''' panel's visibility and row heights, then stretches the last expanded panel's grid area to
    ''' fill the window. _InPanels is held True throughout so that SizeChanged does not re-enter.
    ''' </summary>
    Private Sub ActualitzarPanels()
        Dim TF As Double = Rutinas.TF
        Dim iH As Double = 0
        Dim mPan As Panel = Nothing

        _InPanels = True
        _frm.bdrPanels.Height = 0
        _frm.panLabels.Children.Clear()
        For Each oControl As UIElement In _frm.pan.Children
            If TypeOf oControl Is Panel Then
                Dim Panel As Panel = oControl
                Dim iRow As Integer = Grid.GetRow(Panel)

                If Panel.Visible Then
                    ' A new tab label (PanelS) is created for each panel marked Visible on every
                    ' layout pass. It is added to the strip only if the panel ends up visible.
                    Dim mPanL As New PanelS() With {.Panel = Panel}
                    Panel.PanelS = mPanL


                    ' A panel is shown only when it is enabled or already expanded.
                    If Panel.M6Enabled Or Panel.IsExpanded Then
                        Panel.Visibility = Visibility.Visible
                    Else
                        Panel.Visibility = Visibility.Collapsed
                    End If
                    If Panel.Visibility = Visibility.Visible Then
                        _frm.panLabels.Children.Add(mPanL)
                    End If
                    ' The label bar gets a height of 36 once more than one label is shown. Inside
                    ' a multiform it stays at 0.
                    If IsNothing(Multiform) AndAlso _frm.panLabels.Children.Count > 1 Then
                        _frm.bdrPanels.Height = 36
                    End If

                    _frm.pan.RowDefinitions(iRow).Height = New GridLength(0, GridUnitType.Auto)
                    ' An expanded panel's body rows get Rows × TF and Rows0 × TF pixels: with TF
                    ' 20 and Rows 3, row 1 is 60 px. A collapsed panel gets 0 for both rows.
                    If Panel.IsExpanded Then
                        Panel.panG.RowDefinitions(1).Height = New GridLength(Panel.Rows * TF, GridUnitType.Pixel)
                        Panel.panG.RowDefinitions(2).Height = New GridLength(Panel.Rows0 * TF, GridUnitType.Pixel)

                        ' Outside Load, the last expanded panel is kept as the one to stretch.
                        If Not _InLoad Then
                            iH += Panel.panG.ActualHeight
                            mPan = Panel
                        End If
                    Else
                        Panel.panG.RowDefinitions(1).Height = New GridLength(0, GridUnitType.Pixel)
                        Panel.panG.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Pixel)
                    End If
                Else
                    Panel.Visibility = Visibility.Collapsed
                End If

                ' Every panel refreshes the enabled state of its contents, whether it is visible
                ' or not.
                Panel.ActualizarEnabledPanels()
            End If
        Next
        _frm.pan.UpdateLayout()

        ' This applies only when that panel holds a grid (IsHight0) and Rows0 > 0. Row 2 grows one
        ' TF step at a time until the vertical scroll bar appears, then shrinks until the bar
        ' goes. With Rows0 3 and TF 20, growth might stop at n = 9 (180 px) and settle back to n =
        ' 8 (160 px).
        If Not IsNothing(mPan) Then
            If mPan.Rows0 > 0 And mPan.IsHight0 Then
                Dim n As Integer = mPan.Rows0
                While _frm.scroll.ComputedVerticalScrollBarVisibility <> Visibility.Visible
                    n += 1
                    mPan.panG.RowDefinitions(2).Height = New GridLength(n * TF, GridUnitType.Pixel)
                    _frm.pan.UpdateLayout()
                End While
                ' The "n > Rows0" test ends the shrink loop, so n never goes below Rows0.
                While _frm.scroll.ComputedVerticalScrollBarVisibility = Visibility.Visible And n > mPan.Rows0
                    n -= 1
                    mPan.panG.RowDefinitions(2).Height = New GridLength(n * TF, GridUnitType.Pixel)
                    _frm.pan.UpdateLayout()
                End While
            End If
        End If

        _InPanels = False
    End Sub

    ''' <summary>
    ''' SubLinks is a '·'-separated list of control names taken from the control's Defecto.
    ''' "txtA·txtB" becomes "txtA·txtB·" and splits into txtA, txtB and an empty entry, which is
    ''' skipped. Each named control that is editable and enabled takes focus and then the global
    ''' value stored under its own LinkDB.
    ''' </summary>
    Private Sub ActualitzarSubLinks(ByVal sLinks As String)
        sLinks &= "·"
        Dim arControls() As String = sLinks.Split("·"c)
        For Each m6Cn As String In arControls
            If Not String.IsNullOrEmpty(m6Cn.Trim) AndAlso _m6cns_name.ContainsKey(m6Cn) Then
                Dim m6Enb As Control = _m6cns_name(m6Cn)
                If TypeOf m6Enb Is m6Text Then
                    Dim m6Text As m6Text = m6Enb
                    With m6Text
                        If .Editable And .M6Enabled Then
                            .Focus()
                            .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                ElseIf TypeOf m6Enb Is m6Check Then
                    Dim m6Check As m6Check = m6Enb
                    With m6Check
                        If .Editable And .M6Enabled Then
                            .Focus()
                            .Check = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                ElseIf TypeOf m6Enb Is m6CheckList Then
                    Dim m6CheckList As m6CheckList = m6Enb
                    With m6CheckList
                        If .Editable And .M6Enabled Then
                            .Focus()
                            .Elementos = _m6.Conexión.DeSPaTable(.AParams(m6CheckList.eParámetros.LinkDBSel))
                            .Value = _m6.Conexión.M6Global.VariableGet(.LinkDB, True)
                        End If
                    End With
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the _Esc, _OK and _Doc flags to both toolbars and returns focus to the first field
    ''' of the entry. A new empty DataSet is given to Doc while _Doc is set, and Doc is cleared
    ''' otherwise.
    ''' </summary>
    Private Sub MeButtonsTbr()
        With Mdi.tbh
            .ButtonEnabled("Afegir", Not _Esc)
            .ButtonVisible("OK", _OK)
            .ButtonVisible("Cancel", _Esc)
            .ButtonVisible("DOC", _Doc)
        End With
        With Mdi.tbv
            .ButtonEnabled("Afegir", Not _Esc)
            .ButtonVisible("OK", _OK)
            .ButtonVisible("Cancel", _Esc)
            .ButtonVisible("DOC", _Doc)
        End With
        If Not IsNothing(_CnPrimer) Then
            _CnPrimer.Focus()
        End If
        If _Doc Then
            Me.Doc = New DataSet()
        Else
            Me.Doc = Nothing
        End If
    End Sub

    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Runs the closing procedure _AccióCLS when one is set, then releases both references to the
    ''' window.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        If Not String.IsNullOrEmpty(_AccióCLS) Then
            _m6.Conexión.ActualizarBDD(_AccióCLS)
        End If

        frm = Nothing
        _frm = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Validates only the fields of the panel being shown, stopping at the first failure. On
    ''' failure it focuses that field, beeps and puts the message on the message line. When every
    ''' field passes, the message line is cleared and True is returned.
    ''' </summary>
    Private Function ComprovarCamps() As Boolean
        Dim sMissage As String = ""
        Dim sIdioma As String = _m6.Conexión.M6Global.LeerMensaje("*")

        Dim bRetorn As Boolean = True
        For iComponent As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim m6Cn As Control = _m6cns_tabindex(iComponent)
            ' A control is checked only when the panel in its Tag has a LinkDB equal to
            ' m6PatrónLabel; controls of other panels are ignored.
            If Not IsNothing(m6Cn.Tag) AndAlso CType(m6Cn.Tag, Panel).LinkDB = _m6.Conexión.VariableGet("m6PatrónLabel") Then
                If TypeOf m6Cn Is m6Text Then
                    Dim m6Text As m6Text = m6Cn
                    ' A visible text is required when its description ends with "*" or it is a
                    ' code field. The message is the description with '*' turned into a space,
                    ' followed by the text LeerMensaje returns for "*".
                    If m6Text.Visibility = Visibility.Visible And (m6Text.Descripción.EndsWith("*") Or m6Text.Código) AndAlso String.IsNullOrEmpty(m6Text.Texto) Then
                        sMissage = m6Text.Descripción.Replace("*"c, " "c) & sIdioma
                        bRetorn = False
                        m6Text.Focus()

                        Exit For
                    Else
                        ' Otherwise each VALIDATING M6VD procedure runs, and any non-empty output
                        ' is the error message. Exit For inside leaves only the action loop, so
                        ' the test right after it is what stops the outer loop.
                        For Each m6Acció As m6Acción In m6Text.AccionesValidating
                            Select Case m6Acció.TipoAcción
                                Case "M6VD"
                                    Dim sValid As String = _m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción)
                                    If Not String.IsNullOrEmpty(sValid) Then
                                        sMissage = sValid
                                        bRetorn = False
                                        m6Text.Focus()
                                        Exit For
                                    End If
                            End Select
                        Next
                        If Not bRetorn Then Exit For
                    End If
                ElseIf TypeOf m6Cn Is m6CheckList Then
                    Dim m6CheckList As m6CheckList = m6Cn
                    If m6CheckList.Descripción.EndsWith("*") AndAlso String.IsNullOrEmpty(m6CheckList.Value) Then
                        sMissage = m6CheckList.Descripción.Replace("*"c, " "c) & sIdioma
                        bRetorn = False
                        m6CheckList.Focus()

                        Exit For
                    Else
                        For Each m6Acció As m6Acción In m6CheckList.AccionesValidating
                            Select Case m6Acció.TipoAcción
                                Case "M6VD"
                                    Dim sValid As String = _m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción)
                                    If Not String.IsNullOrEmpty(sValid) Then
                                        sMissage = sValid
                                        bRetorn = False
                                        m6CheckList.Focus()
                                        Exit For
                                    End If
                            End Select
                        Next
                        If Not bRetorn Then Exit For
                    End If
                ElseIf TypeOf m6Cn Is m6Check Then
                    ' Checks have no required-field rule; only their M6VD procedures can fail
                    ' them.
                    Dim m6Check As m6Check = m6Cn

                    For Each m6Acció As m6Acción In m6Check.AccionesValidating
                        Select Case m6Acció.TipoAcción
                            Case "M6VD"
                                Dim sValid As String = _m6.Conexión.ObtenerOutputSP(m6Acció.ObjetoAcción)
                                If Not String.IsNullOrEmpty(sValid) Then
                                    sMissage = sValid
                                    bRetorn = False
                                    m6Check.Focus()
                                    Exit For
                                End If
                        End Select
                    Next
                    If Not bRetorn Then Exit For
                End If
            End If
        Next
        If Not bRetorn Then
            Beep()
        End If
        Mdi.tbMissage.Text = sMissage

        Return bRetorn
    End Function

    Friend Overrides Sub DesactivarFrm()
    End Sub
    Friend Overrides Sub EstatWF(Optional ByVal _ActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' Evaluates every row's formula over all label tables and writes the results into the matching
    ''' controls, repeating the whole pass several times. The pass count is one plus the number of
    ''' row-group changes counted in the latest pass. Groups 1, 1, 2 in one table and 1 in another
    ''' give three changes, so four passes run. Returns False when any value in the last pass is
    ''' still "!".
    ''' </summary>
    Private Function FinalitzarLabel() As Boolean
        Dim iCont As Integer = 0
        Dim bOK As Boolean
        Dim [iF], iFa As Integer

        Do
            bOK = True
            [iF] = 1 : iCont += 1
            For Each m6Table As DataTable In _m6.Label.Tables
                iFa = 0 : _m6.TableLabel = m6Table.TableName : _m6.RowLabel = 0

                For Each m6Row As DataRow In m6Table.Rows
                    Dim sValor1 As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Valor)
                    Dim sValor2 As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Fórmula)
                    Dim sValor3 As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Variable)

                    ' Column 2 holds the row group number. Each change of group adds one to
                    ' RowLabel and one to the pass count [iF].
                    If CInt(m6Row.Item(2)) <> iFa Then iFa = CInt(m6Row.Item(2)) : _m6.RowLabel += 1 : [iF] += 1

                    Dim lFórmula As Boolean = False
                    ' A formula other than empty, "?" or "//" is evaluated, and its result
                    ' replaces the stored value.
                    If Not String.IsNullOrEmpty(sValor2) And sValor2 <> "?" And sValor2 <> "//" Then
                        sValor1 = _m6.Evaluar(sValor2) : lFórmula = True
                    End If

                    If sValor1 = "!" Then
                        bOK = False
                    Else
                        If lFórmula Then
                            ' The result goes to the control named in column 0 and is written only
                            ' when it differs from the control's current value.
                            Dim m6Cn As UserControl = _m6cns_name(CStr(m6Row.Item(0)))
                            If TypeOf m6Cn Is m6Text Then
                                Dim m6Text As m6Text = m6Cn
                                If m6Text.Texto <> sValor1 Then
                                    m6Text.Texto = sValor1
                                End If
                            ElseIf TypeOf m6Cn Is m6CheckList Then
                                Dim m6CheckList As m6CheckList = m6Cn
                                If m6CheckList.Value <> sValor1 Then
                                    m6CheckList.Value = sValor1
                                End If
                            ElseIf TypeOf m6Cn Is m6Check Then
                                Dim m6Check As m6Check = m6Cn

                                Select Case sValor1
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        m6Check.Check = True
                                    Case Else
                                        m6Check.Check = False
                                End Select
                            End If
                        End If
                    End If
                Next
            Next
        Loop While iCont < [iF]

        Return bOK
    End Function
    ''' <summary>
    ''' Queued through the dispatcher at the end of ActualitzarControls. The TPV field always takes
    ''' priority. Grids and DataRW containers are focused through MakeFocus, and any other control
    ''' through Focus.
    ''' </summary>
    Private Sub FocusCN()
        If IsNothing(cnDefTPV) Then
            If Not IsNothing(_CnFocus) Then
                If TypeOf _CnFocus Is m6Grid Then
                    Dim m6G As m6Grid = _CnFocus
                    m6G.MakeFocus()
                ElseIf TypeOf _CnFocus Is m6DataRW Then
                    Dim m6G As m6DataRW = _CnFocus
                    m6G.MakeFocus()
                Else
                    _CnFocus.Focus()
                End If
            End If
        Else
            If Not IsNothing(cnDefTPV) Then
                cnDefTPV.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves every label table group by group. For each table, m6PatrónLabel names the table, and
    ''' the rows of one group (column 2) are written into their controls. Then M6INS runs once for
    ''' that group with Línea set to its number: groups 1, 1, 2 run M6INS after the second row and
    ''' again after the table ends. A negative result stops the whole save and shows the OK, DOC and
    ''' Cancel buttons again.
    ''' </summary>
    Private Sub GravarPatrón()
        Dim iFa As Integer
        Dim sValor1, sControl As String, bOK As Boolean = True

        For Each m6Table As DataTable In _m6.Label.Tables
            iFa = 0 : _m6.TableLabel = m6Table.TableName
            _m6.Conexión.VariableSet("m6PatrónLabel", _m6.TableLabel)
            _m6.RowLabel = 0

            For Each m6Row As DataRow In m6Table.Rows
                If CInt(m6Row.Item(2)) <> iFa Then
                    If iFa <> 0 Then
                        ' A negative result stops the save.
                        If _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6INS")) < 0 Then
                            bOK = False
                            Exit For
                        End If
                    End If
                    iFa = CInt(m6Row.Item(2))
                    _m6.Conexión.VariableSet("Línea", iFa.ToString)
                    _m6.RowLabel += 1
                End If

                sValor1 = _m6.ValorRow(m6Row, Patrón.eTipoValor.Valor)
                sControl = CStr(m6Row.Item(0))
                ' A row whose column 0 names no built control is skipped. Check values use the
                ' same list of true words as ActualitzarControls.
                If _m6cns_name.ContainsKey(sControl) Then
                    Dim m6Cn As UserControl = _m6cns_name(sControl)
                    If TypeOf m6Cn Is m6Text Then
                        Dim m6Text As m6Text = m6Cn
                        If m6Text.Texto <> sValor1 Then
                            m6Text.Texto = sValor1
                        End If
                    ElseIf TypeOf m6Cn Is m6CheckList Then
                        Dim m6CheckList As m6CheckList = m6Cn
                        If m6CheckList.Value <> sValor1 Then
                            m6CheckList.Value = sValor1
                        End If
                    ElseIf TypeOf m6Cn Is m6Check Then
                        Dim m6Check As m6Check = m6Cn

                        Select Case sValor1
                            Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                m6Check.Check = True
                            Case Else
                                m6Check.Check = False
                        End Select
                    End If
                End If
            Next

            If Not bOK Then Exit For
            ' The last group of each table is inserted after its rows are applied. A table with no
            ' rows inserts nothing, because iFa stays 0.
            If iFa <> 0 Then
                If _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6INS")) < 0 Then
                    bOK = False
                    Exit For
                End If
            End If
        Next

        If Not bOK Then
            _OK = True : _Doc = True : _Esc = True : _Next = False
            MeButtonsTbr()
        End If
    End Sub

    ''' <summary>
    ''' Makes a grid column header unique by appending '_' until it is not in lDescs. With "Nombre"
    ''' already used, a second gets "Nombre_" and a third "Nombre__".
    ''' </summary>
    Private Function GridColumnDesc(sDesc As String, lDescs As List(Of String)) As String
        Dim sRet As String = sDesc
        If lDescs.Contains(sDesc) Then
            sRet = GridColumnDesc(sDesc & "_", lDescs)
        End If
        Return sRet
    End Function
    ''' <summary>
    ''' The order matters. LlegirControls needs _frm and _m6, and ActualitzarPanels runs after
    ''' _InLoad is cleared so that it can stretch a panel. NextLabel then opens the first panel.
    ''' </summary>
    Protected Overrides Sub Load()
        _InLoad = True

        _frm = frm
        _m6 = New Patrón(Connexió)

        LlegirControls()

        Me.Activar()
        _InLoad = False
        ActualitzarPanels()
        NextLabel()
    End Sub
    ''' <summary>
    ''' Builds the form from the connection's definition. First one hidden panel and one 1-pixel
    ''' grid row are created for each panel entry. Then the controls are placed in order: an m6Label
    ''' entry chooses the panel that the following controls go into, and inside a panel the controls
    ''' fill horizontal StackPanel rows.
    ''' </summary>
    Private Sub LlegirControls()
        Dim mPan As Panel = Nothing
        Dim i As Integer = -1
        Dim BR As Boolean = False
        Dim iWid As Double = 0
        Dim lPan As Boolean = False
        Dim lCol As Boolean = False

        Dim row As Integer = 0
        For Each m6Panel As Datos.Datos.Panel In _m6.Conexión.DatosForm.Panels
            Dim rdf As New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Pixel)}
            _frm.pan.RowDefinitions.Add(rdf)

            Dim mP = New Panel()
            With mP
                .Visibility = Visibility.Hidden
                .Label = m6Panel.Panel
                .IsTabStop = False
                .Rows = m6Panel.Rows
                .Rows0 = m6Panel.Rows0
                .Estado = m6Panel.Estado
                .Visible = m6Panel.Visible
            End With
            ' Controls that come before any m6Label entry go into the first panel created.
            If IsNothing(mPan) Then
                mPan = mP
            End If
            With _frm.pan
                .Children.Add(mP)
                Grid.SetColumn(mP, 0)
                Grid.SetColumnSpan(mP, 6)
                Grid.SetRow(mP, row)
                Grid.SetRowSpan(mP, 1)

                .UpdateLayout()
            End With
            row += 1
        Next
        ' Without panels the form cannot be shown: an error box appears, Mdi.btnLeft is clicked,
        ' and the build stops.
        If row = 0 Then
            MsgBox("Faltan paneles !", MsgBoxStyle.Critical)
            Mdi.btnLeft.PerformClick(True)
            Exit Sub
        End If

        _AutoPanels = _m6.Conexión.DatosForm.Form.AutoPanels

        For Each m6Control As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
            Dim Nam As String = ""
            Dim Desc As String = ""
            Dim DescAct As String = ""
            Dim sTipo As String = ""
            Dim mPar As String = ""

            ' A new row is opened only after a line break (BR) in a row that held a visible
            ' control (lCol). An m6Label entry sets both flags, so the first control after a label
            ' always gets a fresh row.
            If BR And lCol Then
                Dim p As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Left}
                mPan.pan.Children.Add(p)
                If mPan.pan.Children.Count > 1 Then
                    p.Margin = New Thickness(0, 10, 0, 0)
                End If
                iWid = 0 : lCol = False
            End If

            With m6Control
                ' LinkDB "Cod Cli$" becomes the name "CodCliç", and a control without LinkDB and
                ' with ID 7 becomes "_7".
                Nam = IIf(String.IsNullOrEmpty(.LinkDB), "_" & .ID, .LinkDB)

                Nam = Nam.Replace("$"c, "ç"c).Replace(" ", "")
                sTipo = .Tipo
                mPar = IIf(String.IsNullOrEmpty(.Parametros), sTipo, sTipo & "·" & .Parametros)

                ' A code field's " #" overrides the mandatory " *". A field that is both therefore
                ' ends with "#" and is caught by the Código test in ComprovarCamps.
                If .Obligatorio Then Desc = " *"
                If .Codigo Then Desc = " #"

                If .SoloAlta Then DescAct = "# "

                ' A Columna ahead of the current width inserts an empty spacer up to that x
                ' position. With iWid 120 and Columna 200, an 80-pixel TextBlock is added and iWid
                ' becomes 200.
                If .Columna <> 0 And .Visible And .Columna > iWid Then
                    Dim txb As New TextBlock()
                    DirectCast(mPan.pan.Children(mPan.pan.Children.Count - 1), StackPanel).Children.Add(txb)
                    txb.Text = ""
                    txb.Visibility = Visibility.Visible
                    txb.Width = m6Control.Columna - iWid
                    iWid += txb.Width
                End If
            End With

            Select Case m6Control.Tipo
                Case "m6Button"
                    Dim m6Button As New m6Button()
                    Dim parentOfm6Button As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                    i += 1

                    m6Button.TabIndex = i
                    m6Button.VerticalAlignment = VerticalAlignment.Top
                    ' Visible controls get a 10-pixel right margin, counted in iWid, and mark the
                    ' panel and the row as holding something visible.
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        m6Button.Margin = New Thickness(0, 0, 10, 0)
                        iWid += 10
                    End If
                    BR = m6Control.NewLine

                    parentOfm6Button.Children.Add(m6Button)
                    With m6Button
                        AddHandler .m6Button_Click, AddressOf m6Button_Click
                        .Params = mPar
                        .Descripción = DescAct & m6Control.Label & Desc

                        .IsTabStop = False
                        .LinkDB = m6Control.LinkDB
                        .Name = Nam

                        .M6Enabled = m6Control.Enabled
                        .SubLinks = m6Control.Defecto
                        .Tag = mPan
                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)

                        If IsNothing(m6Control.Imagen) Then
                            .Imagen = Nothing
                        Else
                            Dim Array As Byte() = m6Control.Imagen
                            .Imagen = New MemoryStream(Array)
                        End If

                        If Not Me.Tipus = "B"c Then
                            .LinkForm = m6Control.FormD
                        End If

                        .Focusable = True
                        ' A button with CLICK actions is made non-focusable, so clicking it leaves
                        ' focus where it was.
                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CLICK"
                                    .Focusable = False
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next


                        _m6cns_name.Add(.Name, m6Button)
                        _m6cns_tabindex.Add(m6Button)
                        .UpdateLayout()
                        iWid += .ActualWidth
                        .Show()
                    End With
                Case "m6Check"
                    Dim m6Check As New m6Check()
                    Dim parentOfm6Check As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                    i += 1

                    m6Check.TabIndex = i
                    m6Check.VerticalAlignment = VerticalAlignment.Top
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        m6Check.Margin = New Thickness(0, 0, 10, 0)
                        iWid += 10
                    End If
                    BR = m6Control.NewLine

                    parentOfm6Check.Children.Add(m6Check)
                    With m6Check
                        AddHandler .m6Check_Click, AddressOf m6Check_Click
                        AddHandler .m6Check_Changed, AddressOf m6Check_Changed
                        AddHandler .m6Check_GotFocus, AddressOf m6Check_GotFocus
                        AddHandler .m6Check_KeyDown, AddressOf m6Check_KeyDown

                        .Params = mPar
                        .Defecto = m6Control.Defecto
                        .Descripción = DescAct & m6Control.Label & Desc

                        .IsTabStop = True
                        .LinkDB = m6Control.LinkDB
                        .Log = m6Control.LogChange And Tipus = "M"c
                        .Name = Nam

                        .M6Enabled = m6Control.Enabled
                        .Tag = mPan
                        ' Code fields always publish globally, as if VarSet were set.
                        .VarSet = m6Control.VarSet Or m6Control.Codigo
                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)

                        If Not Me.Tipus = "B"c Then
                            .LinkForm = m6Control.FormD
                        End If

                        ' The connection variable starts empty, so a procedure reading it before
                        ' any change gets "".
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            _m6.Conexión.VariableSet(.LinkDB, "")
                        End If

                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next

                        _m6cns_name.Add(.Name, m6Check)
                        _m6cns_tabindex.Add(m6Check)
                        .UpdateLayout()
                        iWid += .ActualWidth
                        .Show()
                    End With

                Case "m6CheckList"
                    Dim m6CheckList As New m6CheckList()
                    Dim parentOfm6CheckList As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                    i += 1

                    m6CheckList.TabIndex = i
                    m6CheckList.VerticalAlignment = VerticalAlignment.Top
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        m6CheckList.Margin = New Thickness(0, 0, 10, 0)
                        iWid += 10
                    End If
                    BR = m6Control.NewLine

                    parentOfm6CheckList.Children.Add(m6CheckList)
                    With m6CheckList
                        AddHandler .m6CheckList_Changed, AddressOf m6CheckList_Changed
                        AddHandler .m6CheckList_Click, AddressOf m6CheckList_Click
                        AddHandler .m6CheckList_KeyDown, AddressOf m6CheckList_KeyDown
                        .Params = mPar
                        .Código = m6Control.Codigo
                        .Defecto = m6Control.Defecto
                        .Descripción = DescAct & m6Control.Label & Desc

                        .InMantenimiento = Not (Me.Tipus = "B"c)
                        .IsTabStop = False
                        .LinkDB = m6Control.LinkDB
                        .Log = m6Control.LogChange And Tipus = "M"c
                        .Name = Nam

                        .M6Enabled = m6Control.Enabled
                        .Tag = mPan
                        .Tamaño = m6Control.Tamano
                        .VarSet = m6Control.VarSet Or m6Control.Codigo
                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        .Width = .Ancho
                        If Not Me.Tipus = "B"c Then
                            .LinkForm = m6Control.FormD
                        End If
                        ' HasCodi turns True once any visible code field exists and is never
                        ' turned back off here.
                        If Not HasCodi Then
                            HasCodi = (Desc = " #" And m6Control.Visible)
                        End If

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            _m6.Conexión.VariableSet(.LinkDB, "")
                        End If

                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                    .HabilitarClick()
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next

                        _m6cns_name.Add(.Name, m6CheckList)
                        _m6cns_tabindex.Add(m6CheckList)
                        .UpdateLayout()
                        iWid += .ActualWidth
                        .Show()
                    End With
                Case "m6Grid"
                    Dim m6Grid As New m6Grid()
                    i += 1
                    m6Grid.TabIndex = i
                    m6Grid.VerticalAlignment = VerticalAlignment.Top
                    ' A visible grid always ends the current row. It goes into the panel's panH0
                    ' area in a star-height row, and IsHight0 lets ActualitzarPanels stretch it.
                    ' An empty StackPanel row left before the grid is removed first.
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        BR = True
                    Else
                        BR = m6Control.NewLine
                    End If

                    If m6Control.Visible Then
                        With mPan
                            If .pan.Children.Count > 0 Then
                                Dim p As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                                If p.Children.Count = 0 Then
                                    .pan.Children.Remove(p)
                                End If
                            End If
                            .IsHight0 = True
                            Dim r As New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}
                            .panH0.RowDefinitions.Add(r)
                            .panH0.Children.Add(m6Grid)
                            Grid.SetRow(m6Grid, .panH0.RowDefinitions.Count - 1)
                        End With

                        m6Grid.HorizontalAlignment = HorizontalAlignment.Stretch
                        m6Grid.VerticalAlignment = VerticalAlignment.Stretch
                    End If

                    With m6Grid
                        AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
                        AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
                        AddHandler .m6Grid_RowChanged, AddressOf m6Grid_RowEdited
                        AddHandler .m6Grid_ColChanged, AddressOf m6Grid_ColEdited
                        AddHandler .m6Grid_Scroll, AddressOf m6Grid_Scroll
                        AddHandler .m6Grid_Scrolled, AddressOf m6Grid_Scrolled
                        AddHandler .m6Grid_Refresh, AddressOf m6Grid_Refresh
                        AddHandler .m6Grid_ShowText, AddressOf m6Grid_ShowText
                        AddHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
                        .Params = mPar
                        .AutoRefresh = .AParams(m6Grid.eParámetros.AutoRefresh) = "S"
                        .Conexión = _m6.Conexión : .Descripción = m6Control.Label
                        .Editable = False
                        .IsTabStop = False

                        .LinkDB = m6Control.LinkDB : .LinkForm = m6Control.FormD
                        .MultiSelección = .AParams(m6Grid.eParámetros.MultiSelección) = "S"

                        .Name = Nam

                        .Tag = mPan

                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)

                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "ROW_EDITED"
                                    .AccionesRowEdited.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "COL_EDITED"
                                    .AccionesColEdited.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "SCROLL"
                                    .AccionesScroll.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "SCROLLED"
                                    .AccionesScrolled.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next

                        ' A saved user option with the grid's name holds "filter^columns", split
                        ' into AutoFiltro and AutoEncolumnado.
                        For Each Opciones As Datos.Datos.OpcionUsuario In _m6.Conexión.DatosForm.OpcionesUsuario
                            If Opciones.Nombre = m6Grid.Name Then
                                m6Grid.AutoFiltro = TreuVar(Opciones.Filtro, 1, "^"c)
                                m6Grid.AutoEncolumnado = TreuVar(Opciones.Filtro, 2, "^"c)
                                Exit For
                            End If
                        Next

                        _m6cns_name.Add(.Name, m6Grid)
                        _m6cns_tabindex.Add(m6Grid)
                        .UpdateLayout()
                        iWid += .ActualWidth

                        LlegirControlsGrid(m6Grid)

                    End With
                Case "m6Label"
                    ' Closes the previous panel: an empty trailing row is removed, and the panel
                    ' stays Visible only if it received a visible control (lPan).
                    If Not IsNothing(mPan) Then
                        If mPan.pan.Children.Count > 0 Then
                            Dim p As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                            If p.Children.Count = 0 Then
                                mPan.pan.Children.Remove(p)
                            End If
                        End If
                        If mPan.pan.Children.Count > 0 Then
                            mPan.Visible = mPan.Visible And lPan
                        End If
                    End If
                    lPan = False : lCol = True

                    ' The panel whose Label equals this entry's ID becomes the target. It is
                    ' registered in both lookups with the next TabIndex, so later panel scans in
                    ' NextLabel see panels in definition order.
                    For Each oControl As UIElement In _frm.pan.Children
                        If TypeOf oControl Is Panel Then
                            Dim Panel As Panel = oControl
                            If Panel.Label = m6Control.ID Then
                                mPan = Panel
                                i += 1
                                mPan.TabIndex = i
                                With Panel
                                    AddHandler .Panel_IsExpandedChange, AddressOf Panel_IsExpandedChange
                                    AddHandler .Panel_NextLabel, AddressOf Panel_NextLabel

                                    .Name = Nam

                                    .IsIn = True
                                    .Texto = m6Control.Label
                                    .M6Enabled = False
                                    .IsExpanded = False

                                    .IsIn = False

                                    .IsTabStop = False
                                    .LinkDB = m6Control.LinkDB

                                    .Patrón = True
                                    .Visible = m6Control.Visible

                                    For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                                        Select Case m6Acció.Evento
                                            Case "CONTRACTED"
                                                .AccionesContracted.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                            Case "EXPANDED"
                                                .AccionesExpanded.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                        End Select
                                    Next

                                    _m6cns_name.Add(.Name, Panel)
                                    _m6cns_tabindex.Add(Panel)
                                End With
                            End If
                        End If
                    Next
                    BR = True
                Case "m6Link"
                    Dim m6Link As New m6Link()
                    Dim parentOfm6Link As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                    i += 1

                    m6Link.TabIndex = i
                    m6Link.VerticalAlignment = VerticalAlignment.Top
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        m6Link.Margin = New Thickness(0, 0, 10, 0)
                        iWid += 10
                    End If
                    BR = m6Control.NewLine

                    parentOfm6Link.Children.Add(m6Link)
                    With m6Link
                        AddHandler .m6Link_Click, AddressOf m6Link_Click
                        .Params = mPar
                        .Descripción = DescAct & m6Control.Label & Desc

                        .IsTabStop = False
                        .LinkDB = m6Control.LinkDB
                        .Name = Nam

                        .M6Enabled = m6Control.Enabled
                        .SubLinks = m6Control.Defecto
                        .Tag = mPan
                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)
                        If Not Me.Tipus = "B"c Then
                            .LinkForm = m6Control.FormD
                        End If
                        .Focusable = True

                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CLICK"
                                    .Focusable = False
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next

                        _m6cns_name.Add(.Name, m6Link)
                        _m6cns_tabindex.Add(m6Link)
                        .UpdateLayout()
                        iWid += .ActualWidth
                        .Show()
                    End With
                Case "m6Text"
                    Dim m6Text As New m6Text()
                    Dim parentOfm6Text As StackPanel = mPan.pan.Children(mPan.pan.Children.Count - 1)
                    i += 1

                    m6Text.TabIndex = i
                    m6Text.VerticalAlignment = VerticalAlignment.Top
                    If m6Control.Visible Then
                        lPan = True : lCol = True
                        m6Text.Margin = New Thickness(0, 0, 10, 0)
                        iWid += 10
                    End If
                    BR = m6Control.NewLine

                    parentOfm6Text.Children.Add(m6Text)
                    With m6Text
                        AddHandler .m6Text_Click, AddressOf m6Text_Click
                        AddHandler .m6Text_Changed, AddressOf m6Text_Changed
                        AddHandler .m6Text_GotFocus, AddressOf m6Text_GotFocus
                        AddHandler .m6Text_ShowText, AddressOf m6Text_ShowText
                        AddHandler .m6Text_KeyDown, AddressOf m6Text_KeyDown
                        AddHandler .m6Text_ShowCalendar, AddressOf m6Text_ShowCalendar
                        AddHandler .m6Text_HideCalendar, AddressOf m6Text_HideCalendar

                        .Params = mPar
                        .Código = m6Control.Codigo
                        .Defecto = m6Control.Defecto
                        .Descripción = DescAct & m6Control.Label & Desc

                        .InMantenimiento = Not (Me.Tipus = "B"c)
                        .IsTabStop = True
                        .LinkDB = m6Control.LinkDB
                        .Log = m6Control.LogChange And Tipus = "M"c
                        .Name = Nam

                        .M6Enabled = m6Control.Enabled

                        .Tag = mPan
                        .Tamaño = m6Control.Tamano
                        .VarSet = m6Control.VarSet Or m6Control.Codigo
                        .Visibility = IIf(m6Control.Visible, Visibility.Visible, Visibility.Collapsed)

                        If Not String.IsNullOrEmpty(.MáscaraLinkDB) Then
                            .Máscara = _m6.Conexión.M6Global.VariableGet(.MáscaraLinkDB)
                        End If

                        If Not Me.Tipus = "B"c Then
                            .LinkForm = m6Control.FormD
                        End If

                        ' A field with a description procedure gets extra width: 50 size units
                        ' when TamañoDesc is 0 or empty, which also forces a line break, otherwise
                        ' TamañoDesc capped at 50. A TamañoDesc of 80 adds PixelsTamaño(50).
                        If Not String.IsNullOrEmpty(.AParams(m6Text.eParámetros.LinkDBDesc)) And m6Control.Visible Then
                            If .AParams(m6Text.eParámetros.TamañoDesc) = "0" Or String.IsNullOrEmpty(.AParams(m6Text.eParámetros.TamañoDesc)) Then
                                .Width = .Ancho + PixelsTamaño(50)

                                BR = m6Control.Visible
                            Else
                                Dim iT As Integer = CInt(.AParams(m6Text.eParámetros.TamañoDesc))
                                .Width = .Ancho + PixelsTamaño(IIf(iT > 50, 50, iT))
                            End If
                        End If
                        If Not HasCodi Then
                            HasCodi = (Desc = " #" And m6Control.Visible)
                        End If

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            _m6.Conexión.VariableSet(.LinkDB, "")
                        End If
                        ' The first SoloAlta text on a form of type L or P, when Rutinas.TPV is
                        ' set, becomes the default TPV field. That field then takes focus
                        ' throughout this class.
                        If m6Control.SoloAlta _
                                AndAlso (Not "LP".IndexOf(Tipus) = -1 _
                                And Not String.IsNullOrEmpty(Rutinas.TPV) And IsNothing(cnDefTPV)) Then
                            cnDefTPV = m6Text
                            m6Text.DefTPV = True
                        End If

                        For Each m6Acció As Datos.Datos.ControlAccion In m6Control.AccionesControl
                            Select Case m6Acció.Evento
                                Case "CLICK"
                                    .AccionesClick.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "CHANGED"
                                    .AccionesChanged.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                                Case "VALIDATING"
                                    .AccionesValidating.Add(New m6Acción(m6Acció.Accion, m6Acció.ObjetoDB))
                            End Select
                        Next

                        ' For a panel whose Label is -1, the field is filled now from the global
                        ' variable when VarSet is set. Its default then applies when the text is
                        ' empty or numeric zero.
                        If mPan.Label = -1 Then
                            If .VarSet Then
                                .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                            End If
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                If String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                Else
                                    If IsNumeric(.Texto) Then
                                        If Val(.Texto) = 0 Then .Texto = _m6.ValorDefecto(.Defecto)
                                    End If
                                End If
                            End If
                        End If

                        _m6cns_name.Add(.Name, m6Text)
                        _m6cns_tabindex.Add(m6Text)
                        .UpdateLayout()
                        iWid += .ActualWidth
                        .Show()
                        .Width = .Ancho
                    End With
            End Select

            ' At a line break the last control of the row loses its right margin.
            If BR And lPan Then
                With DirectCast(mPan.pan.Children(mPan.pan.Children.Count - 1), StackPanel)
                    If .Children.Count > 0 Then
                        DirectCast(.Children(.Children.Count - 1), System.Windows.Controls.UserControl).Margin = New Thickness(0)
                    End If
                End With
            End If
        Next


        ' After the last entry, an empty trailing row is removed, and the last panel stays Visible
        ' only if it received a visible control.
        If mPan.pan.Children.Count > 0 Then
            With DirectCast(mPan.pan.Children(mPan.pan.Children.Count - 1), StackPanel)
                If .Children.Count = 0 Then
                    mPan.pan.Children.Remove(mPan.pan.Children(mPan.pan.Children.Count - 1))
                End If
            End With
        End If

        mPan.Visible = mPan.Visible And lPan
    End Sub
    ''' <summary>
    ''' Builds the grid's columns from the controls of its LinkForm, supporting text, link, picture
    ''' and check types. Names follow the same rules as in LlegirControls, and headers are made
    ''' unique through GridColumnDesc. Other control types add no column.
    ''' </summary>
    Private Sub LlegirControlsGrid(m6Grid As m6Grid)
        Dim lDesc As New List(Of String)
        Dim sTipus As String, sParams As String

        For Each m6Ct As Datos.Datos.Control In _m6.Conexión.LeerFormControls(m6Grid.LinkForm)
            Dim Nam = ""
            Dim Desc As String = ""
            Dim DescAct As String = ""

            With m6Ct
                Nam = IIf(String.IsNullOrEmpty(.LinkDB), "_" & .ID, .LinkDB)
                Nam = Nam.Replace("$"c, "ç"c).Replace(" ", "")
                sTipus = .Tipo
                If String.IsNullOrEmpty(.Parametros) Then
                    sParams = sTipus
                Else
                    sParams = sTipus & "·" & .Parametros
                End If
            End With
            Select Case sTipus
                Case "m6Text"
                    Dim m6Text As New m6Text()
                    m6Grid.Columns.Add(m6Text)
                    With m6Text
                        If m6Ct.Obligatorio Then Desc = " *"
                        If m6Ct.Codigo Then Desc = " #"
                        If m6Ct.SoloAlta Then DescAct = "# "
                        .Name = Nam : .Descripción = GridColumnDesc(DescAct & m6Ct.Label & Desc, lDesc) : lDesc.Add(.Descripción) : .Params = sParams : .LinkDB = m6Ct.LinkDB : .Tamaño = m6Ct.Tamano : .Visibility = IIf(m6Ct.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = m6Ct.Enabled : .Código = m6Ct.Codigo : .VarSet = m6Ct.VarSet : .Defecto = m6Ct.Defecto
                    End With
                Case "m6Link"
                    Dim m6Link As New m6Link()
                    m6Grid.Columns.Add(m6Link)
                    With m6Link
                        .Name = Nam : .Descripción = GridColumnDesc(DescAct & m6Ct.Label & Desc, lDesc) : lDesc.Add(.Descripción) : .Params = sParams : .LinkDB = m6Ct.LinkDB : .Visibility = IIf(m6Ct.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = m6Ct.Enabled
                    End With
                Case "m6Picture"
                    Dim m6Picture As New m6Picture()
                    m6Grid.Columns.Add(m6Picture)
                    With m6Picture
                        If m6Ct.SoloAlta Then DescAct = "# "
                        .Name = Nam : .Descripción = GridColumnDesc(DescAct & m6Ct.Label, lDesc) : lDesc.Add(.Descripción) : .Params = sParams : .LinkDB = m6Ct.LinkDB : .Tamaño = m6Ct.Tamano : .Visibility = IIf(m6Ct.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = m6Ct.Enabled : .VarSet = m6Ct.VarSet
                    End With
                Case "m6Check"
                    Dim m6Check As New m6Check()
                    m6Grid.Columns.Add(m6Check)
                    With m6Check
                        If m6Ct.SoloAlta Then DescAct = "# "
                        .Name = Nam : .Descripción = GridColumnDesc(DescAct & m6Ct.Label & Desc, lDesc) : lDesc.Add(.Descripción) : .Params = sParams : .LinkDB = m6Ct.LinkDB : .Visibility = IIf(m6Ct.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = m6Ct.Enabled : .VarSet = m6Ct.VarSet : .Defecto = m6Ct.Defecto
                    End With
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Shows the current row of the current label table in the controls of the panel whose LinkDB
    ''' equals m6PatrónLabel. First every field is blanked with _Net set, so no change actions run.
    ''' Then each field takes its row's value, and the first visible, enabled, editable text field
    ''' gets focus. When no field can take focus, NextLabel moves on straight away.
    ''' </summary>
    Private Sub Mostrar()
        Dim m6Foco As System.Windows.Controls.UserControl = Nothing
        Dim m6Row As DataRow = Nothing

        EstatForm = cFrm.eEstatForm.Llegir
        Codi = _m6.ComentarioPatrón

        _m6.Conexión.VariableSet("m6Acción", "PATRON")

        _Net = True
        For iComponent As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim m6Cn As Control = _m6cns_tabindex(iComponent)
            If Not IsNothing(m6Cn.Tag) AndAlso CType(m6Cn.Tag, Panel).LinkDB = _m6.Conexión.VariableGet("m6PatrónLabel") Then
                If TypeOf m6Cn Is m6Text Then
                    Dim m6Text As m6Text = m6Cn
                    m6Text.Texto = ""
                ElseIf TypeOf m6Cn Is m6CheckList Then
                    Dim m6CheckList As m6CheckList = m6Cn
                    m6CheckList.Elementos = _m6.Conexión.DeSPaTable(m6CheckList.AParams(m6CheckList.eParámetros.LinkDBSel))
                ElseIf TypeOf m6Cn Is m6Check Then
                    Dim m6Check As m6Check = m6Cn
                    m6Check.Check = False
                End If
            End If
        Next
        _Net = False

        For iComponent As Integer = 0 To _m6cns_tabindex.Count - 1
            Dim m6Cn As Control = _m6cns_tabindex(iComponent)
            If Not IsNothing(m6Cn.Tag) AndAlso CType(m6Cn.Tag, Panel).LinkDB = _m6.Conexión.VariableGet("m6PatrónLabel") Then
                If TypeOf m6Cn Is m6Text Then
                    Dim m6Text As m6Text = m6Cn
                    With m6Text
                        .Editable = True

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            m6Row = _m6.BuscarRow(.LinkDB)
                            If Not IsNothing(m6Row) Then
                                Dim sFórmula As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Fórmula)
                                Dim sValor2 As String = _m6.Evaluar(sFórmula)

                                Dim sText = _m6.ValorRow(m6Row, Patrón.eTipoValor.Valor)
                                If Not String.IsNullOrEmpty(_m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)) Then _
                                    sText = _m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)

                                ' A formula starting with '?' leaves the field editable; any other
                                ' formula, including an empty one, locks it.
                                .M6Enabled = sFórmula.StartsWith("?")
                                ' The evaluated formula is used unless it returns "!". In that
                                ' case the row's initial value is used when set, and the stored
                                ' value otherwise.
                                If sValor2 <> "!" Then
                                    .Texto = sValor2 : _m6.ActualizarCampoLabel(.LinkDB, sValor2, False)
                                Else
                                    .Texto = sText
                                End If
                            Else
                                If .VarSet Then
                                    .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                End If
                            End If
                            ' The default also replaces a numeric zero, so "0" or "0.00" is
                            ' replaced just like an empty text.
                            If Not String.IsNullOrEmpty(.Defecto) Then
                                If String.IsNullOrEmpty(.Texto) Then
                                    .Texto = _m6.ValorDefecto(.Defecto)
                                Else
                                    If IsNumeric(.Texto) Then
                                        If Val(.Texto) = 0 Then .Texto = _m6.ValorDefecto(.Defecto)
                                    End If
                                End If
                            End If
                        End If
                    End With

                    If IsNothing(m6Foco) AndAlso m6Text.Visibility = Visibility.Visible And m6Text.M6Enabled And m6Text.Editable Then
                        m6Foco = m6Text
                    End If
                ElseIf TypeOf m6Cn Is m6CheckList Then
                    Dim m6CheckList As m6CheckList = m6Cn
                    Dim sText As String = ""
                    With m6CheckList
                        .Editable = True

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            m6Row = _m6.BuscarRow(.LinkDB)
                            If Not IsNothing(m6Row) Then
                                Dim sFórmula As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Fórmula)
                                Dim sValor2 As String = _m6.Evaluar(sFórmula)

                                sText = _m6.ValorRow(m6Row, Patrón.eTipoValor.Valor)
                                If Not String.IsNullOrEmpty(_m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)) Then _
                                    sText = _m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)

                                .M6Enabled = sFórmula.StartsWith("?")
                                If sValor2 <> "!" Then
                                    _m6.ActualizarCampoLabel(.LinkDB, sValor2, False)
                                    _m6.Conexión.VariableSet(.LinkDB, sValor2)
                                    If .VarSet Then
                                        Me.VariableSetGlobal(.LinkDB, sValor2)
                                    End If
                                ElseIf Not String.IsNullOrEmpty(sText) Then
                                    _m6.Conexión.VariableSet(.LinkDB, sText)
                                    If .VarSet Then
                                        Me.VariableSetGlobal(.LinkDB, sText)
                                    End If
                                End If
                            Else
                                If Not String.IsNullOrEmpty(m6CheckList.Defecto) Then
                                    .Value = _m6.ValorDefecto(.Defecto)
                                End If
                            End If

                        End If
                    End With
                    ' The list's items are reloaded after the value has been published. The value
                    ' read from the row is then set again, so it refers to the new items.
                    m6CheckList.Elementos = _m6.Conexión.DeSPaTable(m6CheckList.AParams(m6CheckList.eParámetros.LinkDBSel))

                    If Not String.IsNullOrEmpty(sText) Then
                        m6CheckList.Value = sText
                    End If

                ElseIf TypeOf m6Cn Is m6Check Then
                    Dim m6Check As m6Check = m6Cn
                    With m6Check
                        .Editable = True

                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            m6Row = _m6.BuscarRow(.LinkDB)
                            If Not IsNothing(m6Row) Then
                                Dim sFórmula As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Fórmula)
                                Dim sValor2 As String = _m6.Evaluar(sFórmula)

                                Dim sText As String = _m6.ValorRow(m6Row, Patrón.eTipoValor.Valor)
                                If Not String.IsNullOrEmpty(_m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)) Then _
                                    sText = _m6.ValorRow(m6Row, Patrón.eTipoValor.ValorInicial)
                                .M6Enabled = sFórmula.StartsWith("?")
                                If sValor2 <> "!" Then
                                    Select Case sValor2
                                        Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                            m6Check.Check = True
                                        Case Else
                                            m6Check.Check = False
                                    End Select
                                    ' The field in the label is updated with 1 or 0, not with the
                                    ' formula's text.
                                    _m6.ActualizarCampoLabel(.LinkDB, IIf(m6Check.Check, 1, 0), False)
                                Else
                                    If Not String.IsNullOrEmpty(sText) Then
                                        .Check = CBool(sText)
                                    End If
                                End If
                            Else
                                ' A check with no row in the label takes the global value when
                                ' VarSet is set, with an empty value meaning unchecked. Otherwise
                                ' it takes its default, read with the list of true words.
                                If .VarSet Then
                                    If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(.LinkDB, False)) Then
                                        .Check = False
                                    Else
                                        .Check = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                    End If
                                Else
                                    Dim sText = _m6.ValorDefecto(m6Check.Defecto).ToUpper
                                    Select Case sText
                                        Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                            m6Check.Check = True
                                        Case Else
                                            m6Check.Check = False
                                    End Select
                                End If
                            End If

                        End If
                    End With
                ElseIf TypeOf m6Cn Is m6Grid Then
                    Dim m6Grid As m6Grid = m6Cn

                    Dim m6Accions As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(m6Grid.LinkForm)
                    Dim m6Acció As Datos.Datos.Accion = m6Accions.Find(Function(x) x.Accion = "M6LEC")
                    If Not IsNothing(m6Acció) Then
                        Dim sLec As String = m6Acció.ObjetoDB
                        Dim sFiltroAcción As String = m6Grid.Filtro
                        m6Grid.Descripción = sLec
                        m6Grid.Table = _m6.Conexión.DeSPaTable(sLec)
                        If Not String.IsNullOrEmpty(sFiltroAcción) Then
                            m6Grid.Filtrar(sFiltroAcción)
                        End If
                    End If

                ElseIf TypeOf m6Cn Is m6Link Then
                    Dim m6Link As m6Link = m6Cn
                    If Not String.IsNullOrEmpty(m6Link.LinkDB) Then
                        ' m6Row is the row found last for an earlier field in this loop, so a link
                        ' or button uses that row's column named by its LinkDB.
                        If Not IsNothing(m6Row) AndAlso _m6.LabelTable.Columns.Contains(m6Link.LinkDB) Then
                            If IsNumeric(m6Row.Item(m6Link.LinkDB)) Then
                                Try
                                    Dim _Estado As Integer = CInt(m6Row.Item(m6Link.LinkDB))
                                    m6Link.Estado(_Estado)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                ElseIf TypeOf m6Cn Is m6Button Then
                    Dim m6Button As m6Button = m6Cn
                    If Not String.IsNullOrEmpty(m6Button.LinkDB) Then
                        If Not IsNothing(m6Row) AndAlso _m6.LabelTable.Columns.Contains(m6Button.LinkDB) Then
                            If IsDBNull(m6Row.Item(m6Button.LinkDB)) Then
                                m6Button.Imagen = Nothing
                            Else
                                Dim Array() As Byte = m6Row.Item(m6Button.LinkDB)
                                m6Button.Imagen = New MemoryStream(Array)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        If IsNothing(m6Foco) Then
            NextLabel()
        Else
            m6Foco.Focus()
            If IsNothing(_CnPrimer) Then
                _CnPrimer = m6Foco
            End If
        End If

        _frm.scroll.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Advances to the next row of the current label table. When the table runs out, or none is
    ''' open yet, it collapses the current panel and opens the next panel in tab order:
    ''' m6PatrónLabel is set, that panel's table is read through the M6LEC procedure, the table is
    ''' added to _m6.Label and the panel is expanded. Mostrar shows each row. After the last table,
    ''' FinalitzarLabel decides whether OK is offered.
    ''' </summary>
    Private Sub NextLabel()
        Dim bLabel As Boolean

        If String.IsNullOrEmpty(_m6.TableLabel) Then
            bLabel = True
        Else
            _m6.RowLabel += 1
            bLabel = _m6.LabelRow.GetLength(0) = 0
        End If

        If bLabel Then
            Dim ComponentInicial As Integer = 0
            bLabel = False
            If Not String.IsNullOrEmpty(_m6.TableLabel) Then
                With CType(_m6cns_name(_m6.TableLabel), Panel)
                    .Contraer()
                    ' The scan resumes at the panel's TabIndex + 1, which works because list
                    ' positions equal TabIndex values.
                    ComponentInicial = .TabIndex + 1
                End With
            End If

            For iComponent As Integer = ComponentInicial To _m6cns_tabindex.Count - 1
                Dim m6Cn As Control = _m6cns_tabindex(iComponent)
                If TypeOf m6Cn Is Panel Then
                    Dim m6Pn As Panel = m6Cn
                    _m6.Conexión.VariableSet("m6PatrónLabel", m6Pn.LinkDB)
                    Dim Tabla = _m6.Conexión.DeSPaTable(_m6.Conexión.ObjetoDB("M6LEC"))
                    Tabla.TableName = m6Pn.LinkDB
                    _m6.TableLabel = Tabla.TableName
                    _m6.Label.Tables.Add(Tabla)
                    m6Pn.Expandir()
                    bLabel = True
                    Exit For
                End If
            Next

            ' A panel whose table has no rows is skipped by calling NextLabel again for the next
            ' panel.
            If bLabel And _m6.LabelTable.Rows.Count = 0 Then
                NextLabel()

                Exit Sub
            End If
        End If

        If _m6.LabelRow.GetLength(0) = 0 Then
            Dim lCont As Boolean = True
            Codi = ""
            ' A single label table with no rows ends without running FinalitzarLabel, so only the
            ' toolbar is refreshed.
            If _m6.Label.Tables.Count = 1 Then
                If _m6.Label.Tables(0).Rows.Count = 0 Then
                    lCont = False
                End If
            End If
            If lCont Then
                _Esc = True : _Doc = True
                ' The Cancel and DOC buttons appear in any case. OK appears only when every
                ' formula produced a value, after LabelNet has run.
                If FinalitzarLabel() Then
                    _m6.LabelNet()
                    _OK = True
                End If
                'Fi del patrón
            End If

            MeButtonsTbr()
        Else
            Mostrar()
        End If
    End Sub

    ''' <summary>
    ''' Turns the ruler frame of every panel on or off. Its content is left unscaled (Stretch.None)
    ''' while the ruler shows and scaled uniformly otherwise. Panels already in the requested state
    ''' are left alone.
    ''' </summary>
    Friend Overrides Sub Rule(lOn As Boolean)
        For Each oControl As UIElement In _frm.pan.Children
            If TypeOf oControl Is Panel Then
                Dim Panel As Panel = oControl
                If lOn Then
                    If Panel.frmRule.Visibility = Visibility.Collapsed Then
                        Panel.vb.Stretch = System.Windows.Media.Stretch.None
                        Panel.frmRule.Visibility = Visibility.Visible
                    End If
                Else
                    If Panel.frmRule.Visibility = Visibility.Visible Then
                        Panel.vb.Stretch = System.Windows.Media.Stretch.Uniform
                        Panel.frmRule.Visibility = Visibility.Collapsed
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Signature used to queue FocusCN on the window's dispatcher at the end of
    ''' ActualitzarControls.
    ''' </summary>
    Public Delegate Sub FocusDelegate()

End Class
