' Builds and runs a KPI dashboard form whose main grid lists one row per m6KPI control of the form
' definition. Load adds a fixed set of columns, then Mostrar calls each KPI's procedure, rates the
' value against green and red limits and a trend band, and binds the rows to the grid. When the
' selected row changes, m6Grid_CódigoChanged publishes row values as variables, shows a gauge for
' that row, and sets up a detail grid or chart from the controls that follow the KPI. Double-click
' opens the KPI's linked form, Acció handles toolbar actions, and Close removes the handlers that
' Load added.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Class cFrmKPIs : Inherits cFrm

    ''' <summary>
    ''' Typed view of the base frm, assigned in Load; WithEvents is what lets ofrm_Loaded handle its
    ''' Loaded event.
    ''' </summary>
    Private WithEvents _frm As frmKPIs

    ''' <summary>
    ''' Created in Load from Connexió; its Conexión is shared by the main grid, the detail grid and
    ''' every procedure call here.
    ''' </summary>
    Private _m6 As Consulta

    ''' <summary>
    ''' Linked form id of the selected KPI; 0 means the row has no link, and a double-click then
    ''' does nothing.
    ''' </summary>
    Private _LinkForm As Integer = 0
    ''' <summary>
    ''' Caption passed to the linked form, rebuilt on each row change.
    ''' </summary>
    Private _Caption As String = ""
    Private _CaptionOrigen As String = ""

    ''' <summary>
    ''' Must be set before the view raises Loaded to affect the grid title; it also prefixes every
    ''' caption sent to a linked form.
    ''' </summary>
    Friend WriteOnly Property CaptionOrigen As String
        Set(ByVal value As String)
            _CaptionOrigen = value
        End Set
    End Property

    Private Sub ofrm_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _frm.Loaded

        ' With no origin caption the grid keeps the description it already has.
        If Not String.IsNullOrEmpty(_CaptionOrigen) Then _frm.m6Grid.Descripción = _CaptionOrigen

    End Sub

    ''' <summary>
    ''' Runs on every change of the selected row (sCódigo is the KPI id, empty when nothing is
    ''' selected). It publishes column values first, because the detail grid and chart set up below
    ''' may read those variables.
    ''' </summary>
    Private Sub m6Grid_CódigoChanged(ByVal sender As Object, ByVal sCódigo As String, ByVal lCT As Boolean)

        ' Check columns with VarSet store 1 or 0 (case-insensitive "true"). The text column marked
        ' Código (the KPI id) goes to the connection and to both global stores. Text columns with
        ' VarSet (the hidden "K"+Form column) go only to the store chosen by False.
        For Each o As UserControl In _frm.m6Grid.Columns
            If TypeOf (o) Is m6Check Then
                With CType(o, m6Check)
                    Dim s As String = _frm.m6Grid(.LinkDB)
                    If .VarSet Then VariableSetGlobal(.LinkDB, IIf(s.ToLower = "true", 1, 0))
                End With
            ElseIf TypeOf (o) Is m6Text Then
                With CType(o, m6Text)
                    Dim s As String = _frm.m6Grid(.LinkDB)
                    If .Código Then
                        _m6.Conexión.VariableSet(.LinkDB, s)
                        VariableSetGlobal(.LinkDB, s, True)
                        VariableSetGlobal(.LinkDB, s, False)
                    ElseIf .VarSet Then
                        VariableSetGlobal(.LinkDB, s, False)
                    End If
                End With
            End If
        Next

        Codi = sCódigo
        ' An empty code puts the form in the NoDefinit state instead of Llegir.
        EstatForm = IIf(String.IsNullOrEmpty(sCódigo), eEstatForm.NoDefinit, eEstatForm.Llegir)

        ' Stays False until the control whose ID equals sCódigo is reached; after that, the
        ' controls that follow make up that KPI's detail section.
        Dim l As Boolean = False
        ' All three panels start hidden, so a KPI with no grid or graph after it shows nothing but
        ' its gauge.
        _frm.m6GridDatos.Visibility = Visibility.Collapsed
        _frm.m6Graph.Visibility = Visibility.Collapsed
        _frm.m6Gauge.Visibility = Visibility.Collapsed

        ' Example: with controls [KPI 5, Grid, KPI 7, Graph] and code "7", the first two only pass
        ' through the Else branch, KPI 7 sets l, the Graph is configured, and the loop ends with
        ' the list. With code "5", the Grid is configured and the loop stops at KPI 7.
        For Each o As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
            If l Then
                Select Case o.Tipo
                    Case "m6Grid"
                        With _frm.m6GridDatos
                            .Descripción = o.Label
                            ' Params always begin with the control type name, then the stored
                            ' parameters.
                            .Params = "m6Grid·" + o.Parametros
                            .LinkForm = o.FormD
                            .LinkDB = o.LinkDB
                            .Visibility = Visibility.Visible
                        End With
                        ' Rebuilds the detail grid's columns from the linked form's controls
                        ' before any data is loaded.
                        LlegirControlsGrid(_frm.m6GridDatos)
                        ' The linked form's M6LEC action names the object whose result fills the
                        ' detail grid; without that action the grid shows its columns but gets no
                        ' table.
                        Dim he As Datos.Datos.Accion = _m6.Conexión.LeerFormAcciones(o.FormD).Find(Function(x As Datos.Datos.Accion) x.Accion = "M6LEC")
                        If IsNothing(he) Then Continue For
                        Dim s As String = he.ObjetoDB
                        With _frm.m6GridDatos
                            .Descripción = s
                            .Table = _m6.Conexión.DeSPaTable(s)
                        End With
                    Case "m6Graph"
                        With _frm.m6Graph
                            .Descripción = o.Label
                            .Params = "m6Graph·" + o.Parametros
                            .LinkDB = o.LinkDB
                            .Visibility = Visibility.Visible
                            ' Reads LinkDBLec from the Params just assigned, so the table comes
                            ' from this control's own parameters.
                            .Table = _m6.Conexión.DeSPaTable(_frm.m6Graph(m6Graph.eParámetros.LinkDBLec))
                        End With
                    Case "m6KPI"
                        ' The next KPI marks the end of the selected KPI's section.
                        Exit For
                End Select
            Else
                ' This branch runs for every control up to and including the match, so _LinkForm
                ' ends with the matching control's FormD. If nothing matches, it ends with the
                ' last control's FormD.
                l = o.ID = sCódigo
                _LinkForm = o.FormD
                ' Example: origin "Sales" and row description "Margin" give "Sales · Margin"; with
                ' no origin it is just "Margin".
                _Caption = IIf(String.IsNullOrEmpty(_CaptionOrigen), "", _CaptionOrigen + " · ") + _frm.m6Grid("Descripción")
                With _frm.m6Gauge
                    ' The gauge uses the current grid row (green, red and value), not the form
                    ' control o.
                    .Params = "m6Gauge·" + _frm.m6Grid("Verde") + "·" + _frm.m6Grid("Rojo")
                    .Value = _frm.m6Grid("Valor")
                    .Visibility = Visibility.Visible
                End With
            End If
        Next

    End Sub

    ''' <summary>
    ''' A right-button double-click closes this form; any other button opens the selected KPI's
    ''' linked form in M6LNK mode with _Caption.
    ''' </summary>
    Private Sub m6Grid_DobleClick(sender As Object, button As MouseButton)

        If button = MouseButton.Right Then
            Mdi.TancarForm()
        ElseIf _LinkForm <> 0 Then
            Mdi.Opció(_m6.LeerTipoForm(_LinkForm), _LinkForm, True, "M6LNK", 0, "", 0, _Caption, False)
        End If

    End Sub

    Friend Overrides Sub Acció(ByVal s As String)

        Select Case s
            Case "Cerrar" : Mdi.TancarForm() : Exit Sub
            Case "" : Exit Sub
            ' After a read or link returns to this form, the grid moves back to the current KPI
            ' code.
            Case "M6LEC", "M6LNK" : _frm.m6Grid.PosicionarGrid(Codi) : Exit Sub
        End Select

        ' Only actions whose toolbar button is enabled run. Fields in s are separated by "·", and
        ' field 1 selects the action.
        If Mdi.tbh.IsButtonEnabled(s) Then
            Select Case Rutinas.TreuVar(s, 1, "·"c)
                ' Switches the application to field 2, stores it in the global m6Aplicación
                ' variable, then refreshes logos and colours.
                Case "Aplicación" : Rutinas.Aplicación = Rutinas.TreuVar(s, 2, "·"c) : _m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación) : Mdi.Logos() : Mdi.Colores()
                ' Opens field 2 through the shell with field 3 as arguments; a start failure is
                ' shown in a message box, not thrown.
                Case "Execute"
                    Dim psi As New ProcessStartInfo
                    Try
                        psi.FileName = Rutinas.TreuVar(s, 2, "·"c)
                        psi.UseShellExecute = True
                        psi.Arguments = Rutinas.TreuVar(s, 3, "·"c)
                        psi.WindowStyle = ProcessWindowStyle.Normal
                        psi.ErrorDialog = True
                        Process.Start(psi)
                    Catch e As Exception
                        MsgBox(e.Message)
                    End Try
                ' Field 2 holds a statement. Text starting with "(" skips the database update;
                ' otherwise a -1 result from ActualizarBDD stops the action before AcciónEnlace.
                Case "M6EXE"
                    Dim sSet As String = Rutinas.TreuVar(s, 2, "·"c)
                    If sSet.StartsWith("(") Then
                        AcciónEnlace(s)
                    Else
                        If _m6.Conexión.ActualizarBDD(sSet) = -1 Then Exit Sub
                        AcciónEnlace(s)
                    End If
                ' Field 2 is a chain like "12^34^". The number before the first "^" is opened, and
                ' the rest goes to that form as its own "M6LNK·34^" action. Text with no "^" opens
                ' nothing, and Exit While limits each call to one hop.
                Case "M6LNK"
                    Dim sLnk As String = Rutinas.TreuVar(s, 2, "·"c)
                    Dim ip As Integer = sLnk.IndexOf("^"c)
                    Dim cT As Char = " "
                    ' When Mdi.BtnMotor is set, this form is closed before the link opens.
                    If Not IsNothing(Mdi.BtnMotor) Then Mdi.TancarForm()
                    While ip <> -1
                        ' Implicit conversion; a non-numeric form id throws here.
                        Dim n As Integer = sLnk.Substring(0, ip)
                        cT = _m6.LeerTipoForm(n)
                        sLnk = sLnk.Substring(ip + 1)
                        ip = sLnk.IndexOf("^"c)
                        ' If link variables are pending, local (Multiform's when present), global
                        ' and global-link values are copied first. The link variables are applied
                        ' only while Opció opens the target, and the copies are then restored, so
                        ' this form's variables come back unchanged.
                        If _VariablesM6LNK.Count > 0 Then
                            Dim vLocal As New List(Of m6Variables)
                            Dim vGlobal As New List(Of m6Variables)
                            Dim vGlobalLink As New List(Of m6Variables)
                            If IsNothing(Multiform) Then
                                For Each v As m6Variables In Variables
                                    vLocal.Add(New m6Variables(v.Variable, v.Valor))
                                Next
                            Else
                                For Each v In Multiform.Variables
                                    vLocal.Add(New m6Variables(v.Variable, v.Valor))
                                Next
                            End If
                            For Each v In _m6.Conexión.M6Global.Variables
                                vGlobal.Add(New m6Variables(v.Variable, v.Valor))
                            Next
                            For Each v In _m6.Conexión.M6Global.VariablesLink
                                vGlobalLink.Add(New m6Variables(v.Variable, v.Valor))
                            Next
                            VariablesReset(_VariablesM6LNK)
                            Mdi.Opció(cT, n, True, IIf(String.IsNullOrEmpty(sLnk), "", "M6LNK" + "·" + sLnk), 0, "", 0, "", False)
                            VariablesReset(vLocal, vGlobalLink)
                            _m6.Conexión.M6Global.VariablesReset(vGlobal)
                        Else
                            Mdi.Opció(cT, n, True, IIf(String.IsNullOrEmpty(sLnk), "", "M6LNK" + "·" + sLnk), 0, "", 0, "", False)
                        End If
                        Exit While
                    End While
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Field 3 picks what follows a successful execution. "3" asks the procedure in field 5 for its
    ''' output, and a failure there counts as "0". Then "0" does nothing, "1" closes the form, and
    ''' "2" opens the form in field 4, or re-reads this one when that id is not positive.
    ''' </summary>
    Private Sub AcciónEnlace(ByVal s As String)

        Dim sOK As String = Rutinas.TreuVar(s, 3, "·"c)
        If sOK = "3" Then
            Try
                sOK = _m6.Conexión.ObtenerOutputSP(Rutinas.TreuVar(s, 5, "·"c))
            Catch ex As Exception
                sOK = "0"
            End Try
        End If
        Select Case sOK
            Case "0" : Exit Sub
            Case "1"
                Acció("Cerrar")
            Case "2"
                Dim iForm As Integer = Rutinas.TreuVar(s, 4, "·"c)
                If iForm > 0 Then Mdi.Opció(_m6.LeerTipoForm(iForm), iForm, True, "", 0, "", 0, "", False) Else Acció("M6LEC")
        End Select

    End Sub

    ''' <summary>
    ''' On each activation the global m6ControlLink variable is cleared and Mdi.IsWindow is called
    ''' with False.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()

        VariableSetGlobal("m6ControlLink", "", False)
        Mdi.IsWindow(False)

    End Sub

    ''' <summary>
    ''' This form never blocks closing.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Removes the two grid handlers added in Load and runs the close statement _AccióCLS when one
    ''' is set. After that, frm and _frm are Nothing, so no handler here may run again.
    ''' </summary>
    Friend Overrides Function [Close]() As Boolean

        With _frm.m6Grid
            RemoveHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
            RemoveHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
        End With

        If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)

        ' Finalization of the four grid controls is suppressed and a full collection is forced
        ' before the references are dropped.
        GC.SuppressFinalize(_frm.m6Grid)
        GC.SuppressFinalize(_frm.m6GridDatos)
        GC.SuppressFinalize(_frm.m6Gauge)
        GC.SuppressFinalize(_frm.m6Graph)
        GC.Collect()

        frm = Nothing
        _frm = Nothing

        Return True

    End Function

    ''' <summary>
    ''' No work needed when the form is deactivated.
    ''' </summary>
    Friend Overrides Sub DesactivarFrm()

    End Sub

    ''' <summary>
    ''' No workflow state to update for this form.
    ''' </summary>
    Friend Overrides Sub EstatWF(Optional ByVal lActAcceso As Boolean = True)

    End Sub

    ''' <summary>
    ''' Order matters. The connection must reach the grids before LlegirControls adds columns, and
    ''' Mostrar runs last, binding a table whose column names must match those columns.
    ''' </summary>
    Protected Overrides Sub Load()

        _frm = CType(frm, frmKPIs)
        _m6 = New Consulta(Connexió)

        With _frm.m6Grid
            AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
            AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
            ' Marks the main grid as a KPI list.
            .KPIs = True
            .Conexión = _m6.Conexión
        End With
        _frm.m6GridDatos.Conexión = _m6.Conexión

        LlegirControls()
        Activar()
        Mostrar()

    End Sub

    ''' <summary>
    ''' Adds the ten main-grid columns with tab order 0 to 9 (iComp starts at -1). Each LinkDB must
    ''' equal a column name of the table built in Mostrar.
    ''' </summary>
    Private Sub LlegirControls()

        Dim iComp As Integer = -1

        Dim oKPI As New m6Text
        With oKPI
            .Name = "KPI"
            .Descripción = "#"
            .Params = "m6Text·N0"
            .Tamaño = 6
            .LinkDB = "KPI"
            .Visibility = Visibility.Hidden
            .IsEnabled = False
            ' The only Código column, so its value is the code passed to m6Grid_CódigoChanged and
            ' published as a variable.
            .Código = True
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oKPI)
        End With
        Dim oDescripción As New m6Text
        With oDescripción
            .Name = "Descripción"
            .Descripción = ""
            .Params = "m6Text"
            .Tamaño = 22
            .LinkDB = "Descripción"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oDescripción)
        End With
        Dim oValor As New m6Text
        With oValor
            .Name = "Valor"
            .Descripción = ""
            .Params = "m6Text·N2"
            .Tamaño = 12
            .LinkDB = "Valor"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oValor)
        End With
        Dim oEstado As New m6Gauge
        With oEstado
            .Name = "Estado"
            .Descripción = ""
            .Params = "m6Gauge"
            .LinkDB = "Estado"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oEstado)
        End With
        Dim oTendencia As New m6Gauge
        With oTendencia
            .Name = "Tendencia"
            .Descripción = ""
            .Params = "m6Gauge"
            .LinkDB = "Tendencia"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oTendencia)
        End With
        Dim oValorAnterior As New m6Text
        With oValorAnterior
            .Name = "ValorAnterior"
            .Descripción = ""
            .Params = "m6Text·N2"
            .Tamaño = 12
            .LinkDB = "ValorAnterior"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oValorAnterior)
        End With
        Dim oRojo As New m6Text
        With oRojo
            .Name = "Rojo"
            .Descripción = ""
            .Params = "m6Text·N2"
            .Tamaño = 15
            .LinkDB = "Rojo"
            ' Hidden, yet read by m6Grid_CódigoChanged to set the gauge limits.
            .Visibility = Visibility.Hidden
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oRojo)
        End With
        Dim oVerde As New m6Text
        With oVerde
            .Name = "Verde"
            .Descripción = ""
            .Params = "m6Text·N2"
            .Tamaño = 15
            .LinkDB = "Verde"
            .Visibility = Visibility.Hidden
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oVerde)
        End With
        Dim oLinkDB As New m6Text
        With oLinkDB
            .Name = "LinkDB"
            .Descripción = ""
            .Params = "m6Text·"
            .Tamaño = 128
            ' Uses the per-form name "K"+Form; VarSet makes each row change publish that KPI's
            ' LinkDB value under this name.
            .LinkDB = "K" + Form.ToString
            .Visibility = Visibility.Hidden
            .IsEnabled = False
            .Código = False
            .VarSet = True
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oLinkDB)
        End With
        Dim oLink As New m6Text
        With oLink
            .Name = "LinkDB"
            .Descripción = "..."
            .Params = "m6Text·"
            .Tamaño = 3
            ' Shows "···" for rows whose KPI has a linked form.
            .LinkDB = "Link"
            .Visibility = Visibility.Visible
            .IsEnabled = False
            .Código = False
            .VarSet = False
            iComp += 1 : .TabIndex = iComp
            _frm.m6Grid.Columns.Add(oLink)
        End With

    End Sub

    ''' <summary>
    ''' Clears the given grid and rebuilds its columns from the controls of the grid's LinkForm;
    ''' control types other than the four listed are skipped.
    ''' </summary>
    Private Sub LlegirControlsGrid(ByVal m6Grid As m6Grid)

        Dim sLinkDB As String = ""
        m6Grid.Columns.Clear()

        For Each o As Datos.Datos.Control In _m6.Conexión.LeerFormControls(m6Grid.LinkForm)

            Dim sLabel As String = ""
            Dim sDescr As String = ""

            ' Column name is the LinkDB, or "_"+ID when that is empty, with "$" turned into "ç"
            ' and spaces removed: "Total $" becomes "Totalç".
            sLinkDB = IIf(String.IsNullOrEmpty(o.LinkDB), "_" & o.ID, o.LinkDB)
            sLinkDB = sLinkDB.Replace("$", "ç").Replace(" ", "")
            Dim sTipo As String = o.Tipo
            ' Params are the type alone, or type·parameters when parameters exist.
            Dim sParams As String = IIf(String.IsNullOrEmpty(o.Parametros), sTipo, sTipo + "·" + o.Parametros)
            Select Case sTipo
                Case "m6Text"
                    Dim oText As New m6Text
                    m6Grid.Columns.Add(oText)
                    With oText
                        ' A code field's " #" replaces a required field's " *"; SoloAlta adds a "#
                        ' " prefix.
                        If o.Obligatorio Then sLabel = " *"
                        If o.Codigo Then sLabel = " #"
                        If o.SoloAlta Then sDescr = "# "
                        .Name = sLinkDB
                        .Descripción = sDescr + o.Label + sLabel
                        .Params = sParams
                        .LinkDB = o.LinkDB
                        .Tamaño = o.Tamano
                        .Visibility = IIf(o.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = o.Enabled
                        .Código = o.Codigo
                        .VarSet = o.VarSet
                        .Defecto = o.Defecto
                    End With
                Case "m6Link"
                    Dim oLink As New m6Link
                    m6Grid.Columns.Add(oLink)
                    With oLink
                        .Name = sLinkDB
                        ' sDescr and sLabel are never set for links, so the label is used as it
                        ' stands.
                        .Descripción = sDescr + o.Label + sLabel
                        .Params = sParams
                        .LinkDB = o.LinkDB
                        .Visibility = IIf(o.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = o.Enabled
                    End With
                Case "m6Picture"
                    Dim oPicture As New m6Picture
                    m6Grid.Columns.Add(oPicture)
                    With oPicture
                        If o.SoloAlta Then sDescr = "# "
                        .Name = sLinkDB
                        .Descripción = sDescr + o.Label
                        .Params = sParams
                        .LinkDB = o.LinkDB
                        .Tamaño = o.Tamano
                        .Visibility = IIf(o.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = o.Enabled
                        .VarSet = o.VarSet
                    End With
                Case "m6Check"
                    Dim oCheck As New m6Check
                    m6Grid.Columns.Add(oCheck)
                    With oCheck
                        If o.SoloAlta Then sDescr = "# "
                        .Name = sLinkDB
                        .Descripción = sDescr + o.Label + sLabel
                        .Params = sParams
                        .LinkDB = o.LinkDB
                        .Visibility = IIf(o.Visible, Visibility.Visible, Visibility.Collapsed)
                        .M6Enabled = o.Enabled
                        .VarSet = o.VarSet
                        .Defecto = o.Defecto
                    End With
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Builds the KPI table: one row per m6KPI control, in form order, evaluated through that
    ''' control's procedure.
    ''' </summary>
    Private Sub Mostrar()

        Const sRegular = "Regular"
        Dim Tendencia As String

        Dim t As New DataTable("KPIs")
        Dim oRow As DataRow

        t.Columns.Add("KPI", Type.GetType("System.Int64"))
        t.Columns.Add("Descripción", Type.GetType("System.String"))
        t.Columns.Add("Estado", Type.GetType("System.String"))
        t.Columns.Add("Valor", Type.GetType("System.Decimal"))
        t.Columns.Add("Tendencia", Type.GetType("System.String"))
        t.Columns.Add("ValorAnterior", Type.GetType("System.Decimal"))
        t.Columns.Add("Rojo", Type.GetType("System.Decimal"))
        t.Columns.Add("Verde", Type.GetType("System.Decimal"))
        ' The link column's name depends on Form, matching the hidden column made in
        ' LlegirControls.
        t.Columns.Add("K" + Form.ToString, Type.GetType("System.String"))
        t.Columns.Add("Link", Type.GetType("System.String"))

        For Each o As Datos.Datos.Control In _m6.Conexión.DatosForm.Controles

            If o.Tipo = "m6KPI" Then

                Try

                    ' Expected layout: procedure·greenOperator·green·redOperator·red·band. Too few
                    ' fields, or non-numeric limits, throw, and the catch below drops that KPI.
                    Dim sParams() As String = o.Parametros.Split("·")
                    Dim sOperador1 As String = sParams(1)
                    Dim nVerde As Decimal = sParams(2)
                    Dim sOperador2 As String = sParams(3)
                    Dim nRojo As Decimal = sParams(4)
                    Dim nÑaps As Decimal = sParams(5)

                    ' Row 0 must hold the previous value in column 0 and the current one in column
                    ' 1. Columns 2 and 3, when present, override the green and red limits; null
                    ' cells keep the defaults.
                    Dim rtn As DataTable = _m6.Conexión.DeSPaTable(sParams(0), False)
                    Dim nValorAnterior As Decimal = 0
                    Dim nValor As Decimal = 0

                    If Not IsDBNull(rtn.Rows(0)(0)) Then nValorAnterior = rtn.Rows(0)(0)
                    If Not IsDBNull(rtn.Rows(0)(1)) Then nValor = rtn.Rows(0)(1)
                    If rtn.Columns.Count > 2 Then
                        If Not IsDBNull(rtn.Rows(0)(2)) Then nVerde = rtn.Rows(0)(2)
                        If Not IsDBNull(rtn.Rows(0)(3)) Then nRojo = rtn.Rows(0)(3)
                    End If

                    oRow = t.NewRow
                    With oRow
                        .Item("KPI") = o.ID
                        .Item("Descripción") = o.Label
                        .Item("Valor") = nValor
                        .Item("ValorAnterior") = nValorAnterior
                        .Item("Rojo") = nRojo
                        .Item("Verde") = nVerde
                        ' Starts as Regular. The green test is applied first and the red test
                        ' second, so a value meeting both ends as Mal. Example: ">=" 90 and "<" 70
                        ' rate 95 as Be, 80 as Regular and 60 as Mal; an unknown operator leaves
                        ' its test unapplied.
                        Dim sTipus As String = sRegular
                        Select Case sOperador1
                            Case ">" : If nValor > nVerde Then sTipus = "Be"
                            Case ">=" : If nValor >= nVerde Then sTipus = "Be"
                            Case "=" : If nValor = nVerde Then sTipus = "Be"
                            Case "<=" : If nValor <= nVerde Then sTipus = "Be"
                            Case "<" : If nValor < nVerde Then sTipus = "Be"
                        End Select
                        Select Case sOperador2
                            Case ">" : If nValor > nRojo Then sTipus = "Mal"
                            Case ">=" : If nValor >= nRojo Then sTipus = "Mal"
                            Case "=" : If nValor = nRojo Then sTipus = "Mal"
                            Case "<=" : If nValor <= nRojo Then sTipus = "Mal"
                            Case "<" : If nValor < nRojo Then sTipus = "Mal"
                        End Select
                        .Item("Estado") = sTipus
                        ' Change is measured against the current value, or against the previous
                        ' one when the current is zero. Example: current 110 and previous 100 give
                        ' 10·100/110 ≈ 9.09. Two zeros give 0.
                        Dim nPercent As Decimal = 0
                        If nValor <> 0 Then
                            nPercent = (nValor - nValorAnterior) * 100 / nValor
                        ElseIf nValorAnterior <> 0 Then
                            nPercent = (nValor - nValorAnterior) * 100 / nValorAnterior
                        End If
                        ' Outside the ±band the direction decides Amunt or Avall. Example: 9.09
                        ' with band 5 is Amunt, while -100 (current 0, previous 50) is Avall.
                        ' Inside the band, including its edges, it is Igual.
                        If nPercent < -nÑaps Or nPercent > nÑaps Then
                            If nValor > nValorAnterior Then Tendencia = "Amunt" Else Tendencia = "Avall"
                        Else
                            Tendencia = "Igual"
                        End If
                        .Item("Tendencia") = Tendencia
                        .Item("K" + Form.ToString) = o.LinkDB
                        .Item("Link") = IIf(o.FormD = 0, "", "···")
                        t.Rows.Add(oRow)
                    End With
                Catch ex As Exception
                End Try

            End If

        Next

        ' Rows are accepted as unchanged before binding, and the grid title is set to "KPI's".
        t.AcceptChanges()
        With _frm.m6Grid
            .Table = t
            .Descripción = "KPI's"
        End With
        t.Dispose()

    End Sub

    Friend Overrides Sub Rule(ByVal lOn As Boolean)

    End Sub

End Class
