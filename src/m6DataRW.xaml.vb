' Binds a grid of rows (m6Grid) to a panel of edit controls and a toolbar of New, Delete, OK and
' Cancel buttons, so that it works as a record editor over a DataTable. Generate lays the grid's
' column controls out in rows of nested Grids and records them in _m6cns, and every later pass
' (MostrarData, IgualarData, IniciarData, ComprovarCamps, ActivarFunciones) walks that list. Grid
' row changes come in through m6Grid events and reach MostrarData, which copies the current
' DataRow into the controls. Focus loss and toolbar actions go back out through DesActivate and
' IgualarData, which push modified control values into the row. The edit state is held in
' _EstatData and mirrored into the status button and the m6DataRW_Estatdata event, while _Mostrant
' and _Posicionant suppress feedback during filling and programmatic row walks. _m6 must be set
' before any path that reads messages, variables, defaults or validations.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class m6DataRW
    Inherits UserControl

    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesScroll As New Collection
    Public AccionesScrolled As New Collection
    Public AccionesFunctionEnd As New Collection
    ''' <summary>
    ''' Controls placed by Generate, in the order of the grid's Columns collection. Every
    ''' per-control pass in this class iterates this list, so a control that is not in it is never
    ''' shown, cleared, saved or validated here.
    ''' </summary>
    Friend _m6cns As New List(Of UserControl)

    Public Event m6DataRW_Activated(ByVal sender As Object)
    Public Event m6DataRW_Focused(ByVal sender As Object, ByVal lFocus As Boolean)
    ''' <summary>
    ''' Raised when the current row's code changes, but not while _Posicionant is set. It carries
    ''' the new code and the state as an Integer.
    ''' </summary>
    Public Event m6DataRW_CódigoChanged(ByVal sender As Object, ByVal sCódigo As String, ByVal nEstatData As Integer)
    Public Event m6DataRW_ButtonClick(ByVal sender As Object, ByVal sAcción As String)
    Public Event m6DataRW_Scroll(ByVal sender As Object, ByVal sCódigo As String, ByVal nEstatData As Integer)
    Public Event m6DataRW_Scrolled(ByVal sender As Object)
    Public Event m6DataRW_DoubleClick(ByVal sender As Object, ByVal button As System.Windows.Input.MouseButton)
    ''' <summary>
    ''' Raised at the end of every Funció call, including when the table or the column is missing,
    ''' in which case nCálculo is 0.
    ''' </summary>
    Public Event m6DataRW_FunciónEnd(ByVal sender As Object, ByVal sFunción As String, ByVal _LinkDB As String, ByVal nCálculo As Double)
    Public Event m6DataRW_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Event m6DataRW_Estatdata(ByVal sender As Object, ByVal nEstatData As Integer)

    ''' <summary>
    ''' Indexes into the "·"-separated Params string, which is read through the default AParams
    ''' property.
    ''' </summary>
    Public Enum eParámetros As Integer
        Control = 0
        OcultarToolbar = 1
    End Enum
    ''' <summary>
    ''' First visible, enabled tab-stop control found by MostrarData, whether or not it is editable
    ''' (an m6Check must also be editable). MakeFocus uses it as the fallback when _Primer is
    ''' Nothing.
    ''' </summary>
    Private _CnPrimerInsert As UserControl = Nothing
    ''' <summary>
    ''' Cleared by ComprovarCamps when a row fails validation, so the OK action in Acció does not
    ''' reposition the grid away from the failing row.
    ''' </summary>
    Private _ComprovarCamps As Boolean = True
    Private _AParams As String()
    ''' <summary>
    ''' Last code reported by the grid. "·" is the sentinel for no code seen yet, so the next code
    ''' counts as a change, even an empty one.
    ''' </summary>
    Private _CódigoDtr As String = "·"
    Private _Descripción As String = ""
    Private _EstatData As eEstatData
    Private _LinkDB As String = ""
    Private _LinkForm As Integer = 0
    Private _m6 As Mantenimiento = Nothing
    Private _M6Enabled As Boolean = True
    ''' <summary>
    ''' True while MostrarData copies a row into the controls. DesActivate, Anterior and Posterior
    ''' do nothing while it is set, so focus changes and navigation caused by filling neither write
    ''' back nor move the grid.
    ''' </summary>
    Private _Mostrant As Boolean = False
    Private _Params As String
    ''' <summary>
    ''' True while rows are walked programmatically, by ComprovarCamps or by a caller through
    ''' Posicionant. Grid code changes then skip MostrarData and the CódigoChanged event, and
    ''' MostrarData skips variable and default filling for new rows.
    ''' </summary>
    Private _Posicionant As Boolean = False
    ''' <summary>
    ''' First visible, enabled, editable tab-stop control of the current row. MostrarData recomputes
    ''' it and MakeFocus prefers it.
    ''' </summary>
    Private _Primer As UserControl = Nothing
    Private _ValidDelete As Boolean = False
    Private _ValidInsert As Boolean = False
    Private _ShowToolbar As Boolean

    ''' <summary>
    ''' The default Params makes AParams(Control) return "m6DataRW" and every other index return "".
    ''' The Llegir assignment only takes effect if panData is enabled and the value differs from the
    ''' field's initial value, because the EstatData setter ignores other cases. The grid receives a
    ''' back reference to this control.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Params = "m6DataRW····················"
        EstatData = eEstatData.Llegir
        m6Grid.DataRW = Me
    End Sub
    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        RaiseEvent m6DataRW_Focused(Me, True)
    End Sub
    Private Sub Me_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        RaiseEvent m6DataRW_Focused(Me, False)
    End Sub

#Region "Eventos Usercontrols"
    ''' <summary>
    ''' Each toolbar button's Tag holds its action name. MakeAcció commits pending control edits
    ''' before running the action through Acció.
    ''' </summary>
    Private Sub btn_Click(sender As Object) Handles btnCancel.Button1_Click, btnOK.Button1_Click, btnNew.Button1_Click, btnDel.Button1_Click
        Dim btn As Button1 = CType(sender, Button1)
        Call MakeAcció(CStr(btn.Tag))
    End Sub
    ''' <summary>
    ''' These shortcuts work only while btnNew has keyboard focus: F1 clicks New and F2 clicks
    ''' Delete. MostrarData leaves btnNew focusable only when the grid has no current row.
    ''' </summary>
    Private Sub btnNew_KeyUp(sender As Object, e As KeyEventArgs) Handles btnNew.KeyUp
        Select Case e.Key
            Case Key.F1
                btnNew.PerformClick(True)
            Case Key.F2
                btnDel.PerformClick(True)
        End Select
    End Sub
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Returns the trimmed element of Params at the given index, or "" when Params has fewer
    ''' elements. For example, Params "A·B" gives AParams(OcultarToolbar) = "B". Params must have
    ''' been set first, which the constructor does.
    ''' </summary>
    Default Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return CStr(_AParams(Indice)).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property CódigoDtr() As String
        Get
            Return _CódigoDtr
        End Get
    End Property
    Public ReadOnly Property Columns() As Collection
        Get
            Return Me.m6Grid.Columns
        End Get
    End Property
    Public ReadOnly Property Data() As StackPanel
        Get
            Return Me.panData
        End Get
    End Property
    ''' <summary>
    ''' Also pushed to the grid, so both always show the same description.
    ''' </summary>
    Public Property Descripción() As String
        Get
            Return _Descripción
        End Get
        Set(value As String)
            _Descripción = value
            Me.m6Grid.Descripción = _Descripción
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Integer so callers can assign raw numbers; this class itself assigns 0 and 2. An
    ''' assignment applies only when it differs from the current state and panData is enabled.
    ''' Otherwise it is silently ignored and no event is raised. On a change, the status button's
    ''' Tipo follows the state and m6DataRW_Estatdata reports the new value.
    ''' </summary>
    Public Property EstatData() As Integer
        Get
            Return CInt(_EstatData)
        End Get
        Set(value As Integer)
            If value <> _EstatData And Me.panData.IsEnabled Then
                _EstatData = value
                Select Case _EstatData
                    Case eEstatData.NoDefinit
                        Me.btn.Tipo = "Select"
                    Case eEstatData.Llegir
                        Me.btn.Tipo = "Select"
                    Case eEstatData.Escriure
                        Me.btn.Tipo = "EditBlack"
                    Case eEstatData.Borrar
                        Me.btn.Tipo = "DelBlack"
                    Case eEstatData.Afegir
                        Me.btn.Tipo = "NewBlack"
                    Case eEstatData.Buit
                        Me.btn.Tipo = "None"
                End Select
                RaiseEvent m6DataRW_Estatdata(Me, CInt(_EstatData))
            End If
        End Set
    End Property
    Public ReadOnly Property Grid As m6Grid
        Get
            Return Me.m6Grid
        End Get
    End Property

    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Public Property LinkForm() As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            _LinkForm = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the Mantenimiento instance and gives its Conexión to the grid. ComprovarCamps and
    ''' MostrarData read _m6 for messages, session variables, defaults and stored procedure output,
    ''' so this must be set before they run.
    ''' </summary>
    Friend WriteOnly Property m6() As Mantenimiento
        Set(value As Mantenimiento)
            _m6 = value
            Me.m6Grid.Conexión = _m6.Conexión
        End Set
    End Property
    ''' <summary>
    ''' Enables or disables the toolbar and the data panel together. When the grid has no table yet,
    ''' IniciarData clears the controls and disables panData again, overriding the value just set.
    ''' </summary>
    Public Property M6Enabled() As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value
            Me.panTB.IsEnabled = _M6Enabled
            Me.panData.IsEnabled = _M6Enabled
            If IsNothing(Me.m6Grid.Table) Then IniciarData()
        End Set
    End Property
    Public ReadOnly Property Mostrant() As Boolean
        Get
            Return _Mostrant
        End Get
    End Property
    ''' <summary>
    ''' Splits the string on "·" into _AParams for the indexer and keeps the raw string for the
    ''' getter.
    ''' </summary>
    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            _AParams = value.Split("·"c)
        End Set
    End Property
    ''' <summary>
    ''' Turning positioning off resets the code sentinel, so the next grid code change is always
    ''' reported, even if it equals the previous code.
    ''' </summary>
    Public WriteOnly Property Posicionant() As Boolean
        Set(value As Boolean)
            _Posicionant = value
            If _Posicionant = False Then _CódigoDtr = "·"
        End Set
    End Property
    ''' <summary>
    ''' MostrarData recomputes Primer on every row display, so a value set here lasts only until the
    ''' next display.
    ''' </summary>
    Public Property Primer() As UserControl
        Get
            Return _Primer
        End Get
        Set(value As UserControl)
            _Primer = value
        End Set
    End Property
    ''' <summary>
    ''' Order matters here. The code sentinel is reset and IniciarData clears the existing controls,
    ''' driving the state through 2 to 0 and disabling panData, before the grid receives the new
    ''' table. ActivarFunciones then recomputes every aggregate against the new table.
    ''' </summary>
    Public Property Table() As DataTable
        Get
            Return Me.m6Grid.Table
        End Get
        Set(value As DataTable)
            _CódigoDtr = "·"
            IniciarData()
            Me.m6Grid.Table = value
            Call ActivarFunciones()
        End Set
    End Property
    ''' <summary>
    ''' Also enables or disables btnDel. ActivarBotón keeps honouring this flag whenever it
    ''' re-enables the buttons after an action.
    ''' </summary>
    Public Property ValidDelete() As Boolean
        Get
            Return _ValidDelete
        End Get
        Set(value As Boolean)
            _ValidDelete = value
            btnDel.IsEnabled = _ValidDelete
        End Set
    End Property
    ''' <summary>
    ''' Also enables or disables btnNew. ActivarBotón keeps honouring this flag after each action.
    ''' </summary>
    Public Property ValidInsert() As Boolean
        Get
            Return _ValidInsert
        End Get
        Set(value As Boolean)
            _ValidInsert = value
            btnNew.IsEnabled = _ValidInsert
        End Set
    End Property
    Public Property ShowToolbar() As Boolean
        Get
            Return _ShowToolbar
        End Get
        Set(value As Boolean)
            _ShowToolbar = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the tooltip only while btnTT is visible. The setter never hides btnTT: a
    ''' null or empty value leaves both the tooltip and the visibility unchanged.
    ''' </summary>
    Public Property ToolTipC() As String
        Get
            If btnTT.Visibility = Windows.Visibility.Visible Then
                ToolTipC = btnTT.ToolTip.ToString
            Else
                ToolTipC = ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only True has an effect: it sets bdr to 40 high and switches the grid to touch mode. False
    ''' does not undo an earlier True.
    ''' </summary>
    Public WriteOnly Property Táctil() As Boolean
        Set(value As Boolean)
            If value Then
                Me.bdr.Height = 40
                Me.m6Grid.Táctil = True
            End If
        End Set
    End Property
#End Region

#Region "Eventos m6Grid"
    ''' <summary>
    ''' Handles row changes from the grid. While not positioning, the controls are refilled first so
    ''' that handlers of the events below see the new row's values. The change test also passes when
    ''' both codes are empty, so moving between rows without a code still reactivates. A NoDefinit
    ''' state is promoted to Llegir before the row is reported.
    ''' </summary>
    Private Sub m6Grid_m6Grid_CódigoChanged(ByVal sender As Object, ByVal sCódigo As String, ByVal lCT As Boolean) Handles m6Grid.m6Grid_CódigoChanged
        If Not _Posicionant Then Call MostrarData()

        If sCódigo <> _CódigoDtr Or (String.IsNullOrEmpty(sCódigo) And String.IsNullOrEmpty(_CódigoDtr)) Then
            If _EstatData = eEstatData.NoDefinit Then EstatData = eEstatData.Llegir
            RaiseEvent m6DataRW_Activated(Me)

            _CódigoDtr = sCódigo
            If Not _Posicionant Then RaiseEvent m6DataRW_CódigoChanged(Me, _CódigoDtr, _EstatData)
        End If
    End Sub
    ''' <summary>
    ''' Double clicks are forwarded when there is no current row, or when the row's m6DataRWEstado
    ''' is DBNull, 1 or 2. Any other value swallows the double click.
    ''' </summary>
    Private Sub m6Grid_m6Grid_DobleClick(ByVal sender As Object, ByVal button As System.Windows.Input.MouseButton) Handles m6Grid.m6Grid_DobleClick
        If IsNothing(m6Grid.DataRow) Then
            RaiseEvent m6DataRW_DoubleClick(Me, button)
        Else
            If IsDBNull(m6Grid.DataRow("m6DataRWEstado")) Then
                RaiseEvent m6DataRW_DoubleClick(Me, button)
            ElseIf CInt(m6Grid.DataRow("m6DataRWEstado")) = 1 Or CInt(m6Grid.DataRow("m6DataRWEstado")) = 2 Then
                RaiseEvent m6DataRW_DoubleClick(Me, button)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handled like a code change. In addition, m6DataRW_Scroll is raised on every scroll, even
    ''' when the code is unchanged and even while positioning.
    ''' </summary>
    Private Sub m6Grid_m6Grid_Scroll(ByVal sender As Object, ByVal sCódigo As String) Handles m6Grid.m6Grid_Scroll
        If Not _Posicionant Then Call MostrarData()

        If sCódigo <> _CódigoDtr Or (String.IsNullOrEmpty(sCódigo) And String.IsNullOrEmpty(_CódigoDtr)) Then
            If _EstatData = eEstatData.NoDefinit Then EstatData = eEstatData.Llegir
            RaiseEvent m6DataRW_Activated(Me)

            _CódigoDtr = sCódigo
            If Not _Posicionant Then RaiseEvent m6DataRW_CódigoChanged(Me, _CódigoDtr, _EstatData)
        End If

        RaiseEvent m6DataRW_Scroll(Me, sCódigo, _EstatData)
    End Sub
    Private Sub m6Grid_m6Grid_Scrolled(ByVal sender As Object) Handles m6Grid.m6Grid_Scrolled
        RaiseEvent m6DataRW_Scrolled(Me)
    End Sub
#End Region

#Region "Eventos panData"
    ''' <summary>
    ''' Leaving the data panel commits modified control values to the grid row through DesActivate.
    ''' </summary>
    Private Sub panData_LostFocus(sender As Object, e As RoutedEventArgs) Handles panData.LostFocus
        Call DesActivate()
    End Sub

    ''' <summary>
    ''' lPrimer is a per-instance Static re-entry guard. Setting EstatData raises an event whose
    ''' handlers may move focus back here, and the guard makes that nested call return at once.
    ''' </summary>
    Private Sub panData_PreviewGotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles panData.PreviewGotKeyboardFocus
        Static lPrimer As Boolean = False
        If lPrimer Then Exit Sub

        'Control danys pels UserControl interns
        lPrimer = True

        If _EstatData = eEstatData.NoDefinit Then EstatData = eEstatData.Llegir
        ' Activation is reported only when keyboard focus arrives while no element previously held
        ' it, not on moves between elements.
        If IsNothing(e.OldFocus) And Not IsNothing(e.NewFocus) Then RaiseEvent m6DataRW_Activated(Me)

        lPrimer = False
    End Sub
#End Region

#Region "Métodos xml"
    ''' <summary>
    ''' Runs a toolbar action by name (Afegir, Borrar, OK or Cancel). Any other name only focuses
    ''' panData, and nothing happens when _M6Enabled is False. Each action requires its button to be
    ''' enabled and visible. All buttons are disabled around m6DataRW_ButtonClick, so a handler
    ''' cannot start a second action meanwhile. Afegir adds the row before raising the event, while
    ''' Borrar raises it before deleting, so handlers see the new row or the row about to be
    ''' removed.
    ''' </summary>
    Public Sub Acció(ByVal sAcció As String)
        If _M6Enabled Then
            panData.Focus()
            If sAcció = "Afegir" Then
                If btnNew.IsEnabled And _M6Enabled And btnNew.IsVisible Then
                    Call ActivarBotón(False)
                    Call Afegir()
                    RaiseEvent m6DataRW_ButtonClick(Me, sAcció)
                    Call ActivarBotón(True)
                End If
            ElseIf sAcció = "Borrar" Then
                If btnDel.IsEnabled And _M6Enabled And btnDel.IsVisible Then
                    Call ActivarBotón(False)
                    RaiseEvent m6DataRW_ButtonClick(Me, sAcció)
                    Call Borrar()
                    Call ActivarBotón(True)
                End If
            ElseIf sAcció = "OK" Then
                If btnOK.IsEnabled And _M6Enabled And btnOK.IsVisible Then
                    Call ActivarBotón(False)
                    RaiseEvent m6DataRW_ButtonClick(Me, sAcció)
                    Call ActivarBotón(True)

                    ' _ComprovarCamps is False only after ComprovarCamps found a failing row, for
                    ' instance when called from an OK handler. The grid then stays on that row
                    ' instead of being moved back to _CódigoDtr.
                    If _ComprovarCamps Then Call PosicionarDataRW(_CódigoDtr)
                End If
            ElseIf sAcció = "Cancel" Then
                If btnCancel.IsEnabled And _M6Enabled And btnCancel.IsVisible Then
                    Call ActivarBotón(False)
                    RaiseEvent m6DataRW_ButtonClick(Me, sAcció)
                    Call ActivarBotón(True)

                    ' Cancel always moves the grid back to the last reported code and refocuses
                    ' through PosicionarDataRW.
                    Call Me.PosicionarDataRW(_CódigoDtr)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Re-enabling still honours _M6Enabled, ValidInsert and ValidDelete, so New and Delete stay
    ''' off when they are not allowed. Focus goes to btnNew only when it is focusable and visible,
    ''' which MostrarData allows only with no current row.
    ''' </summary>
    Private Sub ActivarBotón(ByVal lActivar As Boolean)
        btnNew.IsEnabled = lActivar And _M6Enabled And _ValidInsert
        btnDel.IsEnabled = lActivar And _M6Enabled And _ValidDelete
        btnOK.IsEnabled = lActivar And _M6Enabled
        btnCancel.IsEnabled = lActivar And _M6Enabled

        If lActivar AndAlso btnNew.Focusable AndAlso btnNew.IsVisible Then btnNew.Focus()
    End Sub
    ''' <summary>
    ''' Recomputes the aggregate of every m6Text that declares a Función parameter, over that
    ''' control's LinkDB column. It passes False so that recomputing does not write control values
    ''' into the row. The results arrive through m6DataRW_FunciónEnd, one event per function.
    ''' </summary>
    Public Sub ActivarFunciones()
        For Each uc As UserControl In _m6cns
            If TypeOf uc Is m6Text Then
                With CType(uc, m6Text)
                    Dim sFunció As String = CType(uc, m6Text)(m6Text.eParámetros.Función)
                    If Not String.IsNullOrEmpty(sFunció) Then Call Funció(sFunció, .LinkDB, False)
                End With
            End If
        Next

    End Sub
    ''' <summary>
    ''' Navigation is ignored while MostrarData is filling the controls, so a key or event raised
    ''' during filling cannot move the grid in the middle of a display.
    ''' </summary>
    Public Sub Anterior()
        If Not _Mostrant Then Call Me.m6Grid.Arriba()
    End Sub

    ''' <summary>
    ''' Adds a grid row, then focuses the first editable control or a fallback through MakeFocus.
    ''' </summary>
    Public Sub Afegir()
        Me.m6Grid.NewRow()
        Call MakeFocus()
    End Sub
    ''' <summary>
    ''' nRegistre remembers the deleted index. If the grid is left with no selection, the previous
    ''' index is selected: deleting row 3 selects row 2, while deleting row 0 sets -1. If the index
    ''' is the same after deletion, the next row now sits at that index and the controls are
    ''' refreshed explicitly. Nothing happens when no row is selected.
    ''' </summary>
    Public Sub Borrar()
        Dim nRegistre As Integer

        nRegistre = Me.m6Grid.Row

        If Me.m6Grid.Row >= 0 Then
            Me.m6Grid.DelRow()
            ActivarFunciones()
            If Me.m6Grid.Row = -1 Then
                Me.m6Grid.dtg.SelectedIndex = nRegistre - 1
            End If
            If Me.m6Grid.Row = nRegistre Then Me.MostrarData()
        End If
    End Sub
    ''' <summary>
    ''' The toolbar is enabled only if M6Enabled is also True, and False always disables it.
    ''' </summary>
    Public Sub ButtonsEnabled(ByVal l As Boolean)
        Me.panTB.IsEnabled = l And _M6Enabled
    End Sub
    ''' <summary>
    ''' Sets the state to 2, which is ignored if panData is disabled or the state is already 2. It
    ''' then clears the grid filter, positions on the empty code and refocuses.
    ''' </summary>
    Public Sub CancelarData()
        EstatData = 2

        Me.m6Grid.Filtrar("")
        Me.m6Grid.PosicionarGrid("")

        Call MakeFocus()
    End Sub

    ''' <summary>
    ''' Validates every row whose m6DataRWEstado is 16 or 4. The walk starts at the first row and
    ''' moves down with Abajo until the row index stops changing. Each such row is redisplayed with
    ''' lRemostrar True, so defaults are not reapplied. Each m6Text is checked for a required empty
    ''' value, then for its M6VD validating actions, which run as stored procedures whose non-empty
    ''' output counts as the error. An m6Check only runs its M6VD actions. The first failure focuses
    ''' the control and returns its message, and "" means every row passed.
    ''' </summary>
    Public Function ComprovarCamps() As String
        Dim sMessage As String = ""
        ' Text appended to a required field's description to build its error message.
        Dim sMissatge As String = _m6.Conexión.M6Global.LeerMensaje("*")
        Dim nActual As Integer = -1

        ' The positioning flags stop grid moves from raising CódigoChanged and from filling
        ' defaults during the walk. Both are cleared again before returning.
        _Posicionant = True
        _ComprovarCamps = True
        Me.m6Grid.MakeFocus()
        Me.m6Grid.Posicionant = True
        Me.m6Grid.PosisionarInici()

        If IsNothing(_Primer) Then
            panData.Focus()
        Else
            _Primer.Focus()
        End If

        ' The loop stops once Abajo leaves Row unchanged, that is, on the last row. If Row is
        ' already -1 at the start, the body never runs and "" is returned.
        While nActual <> Me.m6Grid.Row
            nActual = Me.m6Grid.Row

            If Not String.IsNullOrEmpty(Me.m6Grid("m6DataRWEstado")) Then
                If CInt(Me.m6Grid("m6DataRWEstado")) = 16 Or CInt(Me.m6Grid("m6DataRWEstado")) = 4 Then
                    Me.MostrarData(True)

                    For Each uc In _m6cns
                        If TypeOf uc Is m6Text Then
                            With CType(uc, m6Text)
                                ' A field is required when its description ends in "*" or it is a
                                ' Código control. For example, the description "Name*" with empty
                                ' text gives "Name " followed by the LeerMensaje("*") text.
                                If (.Descripción.EndsWith("*") Or .Código) AndAlso String.IsNullOrEmpty(.Texto) Then
                                    sMessage = .Descripción.Replace("*"c, " "c) & sMissatge
                                    Me.m6Grid.Visualizar()
                                    uc.Focus()
                                    Exit For
                                Else
                                    ' Exit For inside this action loop leaves only the action
                                    ' loop. The sMessage test after End With then leaves the
                                    ' control loop.
                                    For Each oAcció As m6Acción _
                                    In .AccionesValidating
                                        If oAcció.TipoAcción = "M6VD" Then
                                            Dim sRetorno As String = _m6.Conexión.ObtenerOutputSP(oAcció.ObjetoAcción)
                                            If Not String.IsNullOrEmpty(sRetorno) Then
                                                sMessage = sRetorno
                                                Me.m6Grid.Visualizar()
                                                uc.Focus()
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End With
                            If Not String.IsNullOrEmpty(sMessage) Then Exit For
                        ElseIf TypeOf uc Is m6Check Then
                            With CType(uc, m6Check)
                                For Each oAcció As m6Acción _
                                In .AccionesValidating
                                    If oAcció.TipoAcción = "M6VD" Then
                                        Dim sRetorno As String = _m6.Conexión.ObtenerOutputSP(oAcció.ObjetoAcción)
                                        If Not String.IsNullOrEmpty(sRetorno) Then
                                            sMessage = sRetorno
                                            Me.m6Grid.Visualizar()
                                            uc.Focus()
                                            Exit For
                                        End If
                                    End If
                                Next
                            End With
                            If Not String.IsNullOrEmpty(sMessage) Then Exit For
                        End If

                    Next
                End If
            End If

            ' On failure the walk stops on the failing row, whose code becomes _CódigoDtr, and
            ' _ComprovarCamps is cleared so the OK action does not reposition the grid.
            If Not String.IsNullOrEmpty(sMessage) Then
                _ComprovarCamps = False
                _CódigoDtr = m6Grid.CódigoDtg
                Exit While
            Else
                Call Me.m6Grid.Abajo()
            End If
        End While

        Me.m6Grid.Posicionant = False
        _Posicionant = False

        Return sMessage
    End Function
    ''' <summary>
    ''' Collapses or shows btnDel. While it is collapsed, Acció skips Borrar because that action
    ''' requires IsVisible.
    ''' </summary>
    Public Sub DelEnabled(ByVal l As Boolean)
        If l Then
            Me.btnDel.Visibility = Windows.Visibility.Visible
        Else
            Me.btnDel.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Commits control edits into the current grid row, unless a display is in progress or there is
    ''' no row. A Llegir state is first set to 2, which is ignored if panData is disabled.
    ''' IgualarData then replaces the state with the grid's EstatDataRW.
    ''' </summary>
    Private Sub DesActivate()
        If Not _Mostrant Then
            If Not (IsNothing(Me.m6Grid.DataRow)) Then
                If _EstatData = eEstatData.Llegir Then EstatData = 2

                Call IgualarData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Aggregates a column over all table rows and reports the result through m6DataRW_FunciónEnd.
    ''' lIgualarData True first commits control edits, so a value being typed in the current row is
    ''' counted. Example: values 3, "x", 5 and DBNull in rows not marked Borrar give Sum 8, Avg 4,
    ''' Max 5, Min 3 and Count 3. Count includes "x" but not DBNull.
    ''' </summary>
    Public Sub Funció(ByVal sFunció As String, ByVal sCamp As String, Optional ByVal lIgualarData As Boolean = True)
        Dim nCálculo As Double = 0
        Dim lFirst As Boolean = False
        Dim nRows As Integer = 0

        If Not IsNothing(Me.m6Grid.Table) Then
            If (Me.m6Grid.Table.Columns.Contains(sCamp)) And Not String.IsNullOrEmpty(sFunció) Then
                If lIgualarData Then IgualarData()

                For Each dr As DataRow In Me.m6Grid.Table.Rows
                    ' A row whose state is DBNull counts as state 2.
                    Dim nEstat As Integer = 2

                    If Not IsDBNull(dr("m6DataRWEstado")) Then nEstat = CInt(dr("m6DataRWEstado"))

                    ' Rows in the Borrar state and DBNull values never take part in any function.
                    If nEstat <> eEstatData.Borrar And Not IsDBNull(dr(sCamp)) Then
                        Select Case sFunció
                            Case "Sum", "Avg"
                                If IsNumeric(CStr(dr(sCamp))) Then
                                    nCálculo += Val(dr(sCamp))
                                    nRows += 1
                                End If
                            Case "Max"
                                If IsNumeric(CStr(dr(sCamp))) Then
                                    ' lFirst seeds Max and Min with the first numeric value, so an
                                    ' all-negative column gives its real maximum instead of 0.
                                    ' With no numeric values the result stays 0.
                                    If lFirst Then
                                        If Val(dr(sCamp)) > nCálculo Then nCálculo = Val(dr(sCamp))
                                    Else
                                        nCálculo = Val(dr(sCamp))
                                        lFirst = True
                                    End If
                                End If
                            Case "Min"
                                If IsNumeric(CStr(dr(sCamp))) Then
                                    If lFirst Then
                                        If Val(dr(sCamp)) < nCálculo Then nCálculo = Val(dr(sCamp))
                                    Else
                                        nCálculo = Val(dr(sCamp))
                                        lFirst = True
                                    End If
                                End If
                            Case "Count"
                                nRows += 1
                        End Select
                    End If
                Next

                ' Avg divides by the count of numeric rows. With no numeric rows this is 0/0 in
                ' Double, which gives NaN. A function name not listed above leaves nCálculo at 0.
                Select Case sFunció
                    Case "Avg"
                        nCálculo = nCálculo / nRows
                    Case "Count"
                        nCálculo = nRows
                End Select
            End If
        End If

        RaiseEvent m6DataRW_FunciónEnd(Me, sFunció, sCamp, nCálculo)
    End Sub
    ''' <summary>
    ''' Lays out the grid's column controls, then forces a layout pass so that sizes are up to date
    ''' when it returns.
    ''' </summary>
    Public Sub Generate()
        Call Generate(Me.m6Grid.Columns)
        Me.UpdateLayout()
    End Sub
    ''' <summary>
    ''' Each control's Tag has the form "pixels·newrow". A non-zero pixels value places the control
    ''' at that horizontal offset within its row by fixing the width of the column before it. A
    ''' non-zero newrow value closes the current row, so the next control starts in a new Grid.
    ''' _m6cns is rebuilt in the same order.
    ''' </summary>
    Private Sub Generate(cColumns As Collection)
        Dim lGrid As Boolean = True
        Dim pan As StackPanel = Me.panData
        Dim Grd As Grid = Nothing
        Dim colDef As ColumnDefinition = Nothing
        Dim nCol As Integer = -1
        Dim nPixels As Integer = -1

        Grd = New Grid With {.VerticalAlignment = Windows.VerticalAlignment.Top, .Margin = New Thickness(5)}
        pan.Children.Add(Grd)
        _m6cns.Clear()

        For Each uc As UserControl In cColumns

            nPixels = CInt(CStr(uc.Tag).Split("·"c)(0))
            lGrid = CInt(CStr(uc.Tag).Split("·"c)(1)) <> 0
            If nPixels <> 0 Then
                Dim Ancho As Double = 0

                ' At the start of a row, a leading spacer column is created so the first control
                ' can be indented. In the middle of a row, colDef is still the previous control's
                ' Auto column, and that column is widened instead.
                If nCol = -1 Then
                    colDef = New ColumnDefinition
                    Grd.ColumnDefinitions.Add(colDef)
                    nCol += 1
                End If

                ' Sums the widths of all occupied columns except colDef. An Auto column counts its
                ' child's Width plus the 5 px right margin, and a fixed column counts its set
                ' width.
                For Each uc1 As UserControl In Grd.Children
                    Dim cd As ColumnDefinition = Grd.ColumnDefinitions(System.Windows.Controls.Grid.GetColumn(uc1))
                    If cd IsNot colDef Then
                        If cd.Width.IsAuto Then
                            Ancho = Ancho + uc1.Width + 5
                        Else
                            Ancho = Ancho + cd.Width.Value
                        End If
                    End If
                Next
                ' Example: A (Tag "0·0") goes into Auto column 0. B (Tag "200·0") fixes column 0
                ' at 200, so B starts at 200. C (Tag "350·1") sums 200 for column 0 and fixes B's
                ' column 1 at 150, so C starts at 350, then a new row opens. A pixels value at or
                ' below the width already used leaves the column Auto.
                If nPixels > Ancho Then colDef.Width = New GridLength(nPixels - Ancho, GridUnitType.Pixel)
            End If

            ' Every control gets its own Auto column, so nCol always equals the index of the last
            ' column added.
            colDef = New ColumnDefinition
            Grd.ColumnDefinitions.Add(colDef)
            colDef.Width = New GridLength(0, GridUnitType.Auto)
            nCol += 1

            If TypeOf uc Is m6Text Then
                With CType(uc, m6Text)
                    Grd.Children.Add(uc)
                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    With CType(uc, m6Text)
                        ' An m6Text with a description column and a TamañoDesc other than empty or
                        ' "0" is widened by PixelsTamaño of that size, capped at 50. For example,
                        ' TamañoDesc "80" uses 50.
                        If Not String.IsNullOrEmpty(CType(uc, m6Text)(m6Text.eParámetros.LinkDBDesc)) AndAlso
                        CType(uc, m6Text)(m6Text.eParámetros.TamañoDesc) <> "0" And Not String.IsNullOrEmpty(CType(uc, m6Text)(m6Text.eParámetros.TamañoDesc)) Then
                            Dim _tam As Integer = CInt(CType(uc, m6Text)(m6Text.eParámetros.TamañoDesc))
                            .Width = .Ancho + PixelsTamaño(CInt(IIf(_tam > 50, 50, _tam)))
                        End If

                        .HorizontalAlignment = Windows.HorizontalAlignment.Left
                        .VerticalAlignment = Windows.VerticalAlignment.Top
                        .Show()
                    End With

                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Check Then
                With CType(uc, m6Check)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    .Show()
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Picture Then
                With CType(uc, m6Picture)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Doc Then
                With CType(uc, m6Doc)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Gauge Then
                With CType(uc, m6Gauge)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Link Then
                With CType(uc, m6Link)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    .Show()
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6Button Then
                With CType(uc, m6Button)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    .Show()
                    _m6cns.Add(uc)
                End With
            ElseIf TypeOf uc Is m6MensajeM6 Then
                With CType(uc, m6MensajeM6)
                    Grd.Children.Add(uc)

                    System.Windows.Controls.Grid.SetColumn(uc, nCol)
                    .Margin = New Thickness(0, 0, 5, 0)
                    _m6cns.Add(uc)
                End With
            End If

            ' Later row Grids get no top margin, unlike the first, which has 5 on every side.
            If lGrid Then
                Grd = New Grid With {.VerticalAlignment = Windows.VerticalAlignment.Top, .Margin = New Thickness(5, 0, 5, 5)}
                pan.Children.Add(Grd)
                nCol = -1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes back each control flagged DataModificado through UpdRow, clearing the flag first.
    ''' m6Link controls are written every time, without a flag. Finally the state is taken from the
    ''' grid's EstatDataRW, still subject to the setter's change and panData checks.
    ''' </summary>
    Public Sub IgualarData()

        For Each uc In _m6cns
            If TypeOf uc Is m6Text Then
                With CType(uc, m6Text)
                    If .DataModificado Then
                        .DataModificado = False
                        Me.m6Grid.UpdRow(CType(uc, m6Text))
                    End If
                End With
            ElseIf TypeOf uc Is m6Picture Then
                With CType(uc, m6Picture)
                    If .DataModificado Then
                        .DataModificado = False
                        Me.m6Grid.UpdRow(CType(uc, m6Picture))
                    End If
                End With
            ElseIf TypeOf uc Is m6Doc Then
                With CType(uc, m6Doc)
                    If .DataModificado Then
                        .DataModificado = False
                        Me.m6Grid.UpdRow(CType(uc, m6Doc))
                    End If
                End With
            ElseIf TypeOf uc Is m6Gauge Then
                With CType(uc, m6Gauge)
                    If .DataModificado Then
                        .DataModificado = False
                        Me.m6Grid.UpdRow(CType(uc, m6Gauge))
                    End If
                End With
            ElseIf TypeOf uc Is m6Check Then
                With CType(uc, m6Check)
                    If .DataModificado Then
                        .DataModificado = False
                        Me.m6Grid.UpdRow(CType(uc, m6Check))
                    End If
                End With
            ElseIf TypeOf uc Is m6Link Then
                With CType(uc, m6Link)
                    Me.m6Grid.UpdRow(CType(uc, m6Link))
                End With
            End If
        Next

        EstatData = Me.m6Grid.EstatDataRW
    End Sub
    ''' <summary>
    ''' Clears every control to an empty value. The state is set to 2 and then 0, so that when
    ''' panData is enabled the final 0 is always a change and raises m6DataRW_Estatdata, even if the
    ''' state was already 0. panData is then disabled, so EstatData assignments are ignored until
    ''' MostrarData or M6Enabled enables it again.
    ''' </summary>
    Private Sub IniciarData()
        Me.panData.Focus()
        EstatData = 2
        EstatData = 0
        Me.panData.IsEnabled = False

        For ic As Integer = 0 To _m6cns.Count - 1
            Dim uc As UserControl = _m6cns.Item(ic)

            If TypeOf uc Is m6Text Then
                With CType(uc, m6Text)
                    .Texto = ""
                    .DataModificado = False
                End With
            ElseIf TypeOf uc Is m6Picture Then
                With CType(uc, m6Picture)
                    ' m6Picture has three modes, chosen by its parameters: Color "S" uses
                    ' ColorImagen, File "S" uses FileImagen, and otherwise Imagen holds image
                    ' bytes. Only the property of the active mode is cleared.
                    If CType(uc, m6Picture)(m6Picture.eParámetros.Color) = "S" Then
                        .ColorImagen = 0
                    ElseIf CType(uc, m6Picture)(m6Picture.eParámetros.File) = "S" Then
                        .FileImagen = Nothing
                    Else
                        .Imagen = Nothing
                    End If
                    .DataModificado = False
                End With
            ElseIf TypeOf uc Is m6Doc Then
                With CType(uc, m6Doc)
                    .Imagen = Nothing
                    .Documento = ""
                    .DataModificado = False
                End With
            ElseIf TypeOf uc Is m6Gauge Then
                With CType(uc, m6Gauge)
                    .Value = "0"
                    .DataModificado = False
                End With
            ElseIf TypeOf uc Is m6Check Then
                With CType(uc, m6Check)
                    .Check = False
                    .DataModificado = False
                End With
            ElseIf TypeOf uc Is m6Link Then
                With CType(uc, m6Link)
                    .Estado(m6Link.eEstados.Normal)
                    .M6Enabled = True
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' Moves focus to Primer and then commits modified control values through DesActivate, so the
    ''' row holds the current edits before the action runs.
    ''' </summary>
    Public Sub MakeAcció(ByVal sAcció As String)
        If Not IsNothing(Primer) Then Primer.Focus()
        Call DesActivate()
        Call Acció(sAcció)
    End Sub
    ''' <summary>
    ''' Focus goes first to _Primer, then to _CnPrimerInsert, then to btnNew if it is focusable. An
    ''' m6Text that already has focus gets its text selected instead of being refocused. Nothing
    ''' happens while this control is disabled.
    ''' </summary>
    Public Sub MakeFocus()
        If Me.IsEnabled Then
            If Not IsNothing(_Primer) Then
                If TypeOf _Primer Is m6Text Then
                    If CType(_Primer, m6Text).InFocus Then
                        CType(_Primer, m6Text).SelectAll()
                    Else
                        Primer.Focus()
                    End If
                Else
                    Primer.Focus()
                End If
            ElseIf Not IsNothing(_CnPrimerInsert) Then
                If TypeOf _CnPrimerInsert Is m6Text Then
                    If CType(_CnPrimerInsert, m6Text).InFocus Then
                        CType(_CnPrimerInsert, m6Text).SelectAll()
                    Else
                        _CnPrimerInsert.Focus()
                    End If
                Else
                    _CnPrimerInsert.Focus()
                End If
            ElseIf btnNew.Focusable Then
                btnNew.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the grid's current DataRow into every control in _m6cns and recomputes editability
    ''' and the focus targets. With no current row, only btnNew becomes focusable and the controls
    ''' keep their previous contents. lRemostrar True, as used by ComprovarCamps, skips applying
    ''' defaults so that the values being validated are not replaced. _Mostrant stays set for the
    ''' whole pass.
    ''' </summary>
    Private Sub MostrarData(Optional lRemostrar As Boolean = False)
        Dim _Taula As DataTable
        Dim _Registre As DataRow
        Dim nEstatData As Integer

        ' The focus targets are rebuilt for each row, because editability depends on the row's
        ' state.
        _Primer = Nothing
        _CnPrimerInsert = Nothing

        _Mostrant = True
        _Taula = m6Grid.Table
        _Registre = m6Grid.DataRow
        If IsNothing(m6Grid.DataRow) Then
            btnNew.Focusable = True
        Else
            btnNew.Focusable = False
            Me.panData.IsEnabled = _M6Enabled
            EstatData = m6Grid.EstatDataRW
            If _EstatData = eEstatData.NoDefinit Then EstatData = eEstatData.Llegir

            For ic As Integer = 0 To _m6cns.Count - 1
                Dim uc As UserControl = _m6cns.Item(ic)
                If TypeOf uc Is m6Text Then
                    With CType(uc, m6Text)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                If IsDBNull(_Registre(.LinkDB)) Then
                                    ' For a new row with a null value, and not while positioning,
                                    ' the value comes from the session variable when VarSet is
                                    ' True and otherwise starts empty. A default then replaces the
                                    ' text if it is empty or numerically zero: a variable "0" with
                                    ' a Defecto set gives ValorDefecto(Defecto). DataModificado is
                                    ' set whenever there is text, so IgualarData writes the
                                    ' prefilled value into the row.
                                    If _EstatData = eEstatData.Afegir And Not _Posicionant Then
                                        If .VarSet Then
                                            .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                            If Not lRemostrar And Not String.IsNullOrEmpty(.Defecto) Then
                                                If String.IsNullOrEmpty(.Texto) Then
                                                    .Texto = _m6.ValorDefecto(.Defecto)
                                                ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                                    .Texto = _m6.ValorDefecto(.Defecto)
                                                End If
                                            End If
                                        Else
                                            .Texto = ""

                                            If Not lRemostrar And Not String.IsNullOrEmpty(.Defecto) Then
                                                If String.IsNullOrEmpty(.Texto) Then
                                                    .Texto = _m6.ValorDefecto(.Defecto)
                                                ElseIf IsNumeric(.Texto) AndAlso Val(.Texto) = 0 Then
                                                    .Texto = _m6.ValorDefecto(.Defecto)
                                                End If
                                            End If
                                        End If

                                        .DataModificado = Not String.IsNullOrEmpty(.Texto)
                                    Else
                                        ' In rows that are not new, a null value shows as empty
                                        ' text and is not marked modified.
                                        .Texto = ""
                                        .DataModificado = False
                                    End If
                                Else
                                    .Texto = Trim(CStr(_Registre(.LinkDB)))
                                    .DataModificado = False
                                End If
                            Else
                                ' A control bound to a name that is not a table column is filled
                                ' from the variable or the default, but it is not marked modified.
                                If .VarSet Then
                                    .Texto = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                    If Not lRemostrar And Not String.IsNullOrEmpty(.Defecto) Then
                                        If (String.IsNullOrEmpty(.Texto)) Or (IsNumeric(.Texto) And Val(.Texto) = 0) Then .Texto = _m6.ValorDefecto(.Defecto)
                                    End If
                                Else
                                    If Not lRemostrar And Not String.IsNullOrEmpty(.Defecto) Then
                                        .Texto = _m6.ValorDefecto(.Defecto)
                                    End If
                                End If
                                .DataModificado = False
                            End If
                        End If

                        ' Afegir makes every text editable and Borrar makes none editable. In the
                        ' other states, a description starting with "#" or a Código control is
                        ' read only, so key fields can be typed only on new rows.
                        Select Case _EstatData
                            Case eEstatData.Afegir
                                .Editable = True
                            Case eEstatData.Borrar
                                .Editable = False
                            Case eEstatData.Llegir, eEstatData.NoDefinit, eEstatData.Escriure
                                .Editable = Not (.Descripción.StartsWith("#") Or .Código)
                        End Select

                        ' _Primer requires an editable control while _CnPrimerInsert does not, so
                        ' on a read-only row focus can still land on the first visible text.
                        If IsNothing(_Primer) AndAlso
                        uc.Visibility = Windows.Visibility.Visible And
                        .M6Enabled And
                        .Editable And
                        uc.IsTabStop Then
                            _Primer = uc
                        End If

                        If IsNothing(_CnPrimerInsert) AndAlso
                        uc.Visibility = Windows.Visibility.Visible And
                        .M6Enabled And
                        uc.IsTabStop Then
                            _CnPrimerInsert = uc
                        End If
                    End With
                ElseIf TypeOf uc Is m6Picture Then
                    With CType(uc, m6Picture)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                If IsDBNull(_Registre(.LinkDB)) Then
                                    If _EstatData = eEstatData.Afegir And Not _Posicionant Then
                                        If CType(uc, m6Picture)(m6Picture.eParámetros.Color) = "S" Then
                                            If .VarSet Then
                                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(.LinkDB, False)) Then
                                                    .ColorImagen = 0
                                                Else
                                                    .ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(.LinkDB, False))
                                                End If
                                            Else
                                                .ColorImagen = 0
                                            End If
                                            ' In colour mode, a new row counts as modified unless
                                            ' ColorImagen equals Colors.White.
                                            .DataModificado = Not .ColorImagen.Equals(System.Windows.Media.Colors.White)
                                        ElseIf CType(uc, m6Picture)(m6Picture.eParámetros.File) = "S" Then
                                            If .VarSet Then
                                                If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(.LinkDB, False)) Then
                                                    .FileImagen = Nothing
                                                Else
                                                    .FileImagen = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                                End If
                                            Else
                                                .FileImagen = Nothing
                                            End If
                                            .DataModificado = Not IsNothing(.FileImagen)
                                        Else
                                            If .VarSet Then
                                                .Imagen = _m6.Conexión.M6Global.ImageGet(.LinkDB)
                                            Else
                                                .Imagen = Nothing
                                            End If
                                            .DataModificado = Not IsNothing(.Imagen)
                                        End If
                                    Else
                                        If CType(uc, m6Picture)(m6Picture.eParámetros.Color) = "S" Then
                                            .ColorImagen = 0
                                        ElseIf CType(uc, m6Picture)(m6Picture.eParámetros.File) = "S" Then
                                            .FileImagen = Nothing
                                        Else
                                            .Imagen = Nothing
                                        End If
                                        .DataModificado = False
                                    End If
                                Else
                                    If CType(uc, m6Picture)(m6Picture.eParámetros.Color) = "S" Then
                                        .ColorImagen = CInt(_Registre(.LinkDB))
                                    ElseIf CType(uc, m6Picture)(m6Picture.eParámetros.File) = "S" Then
                                        .FileImagen = CStr(_Registre(.LinkDB))
                                    Else
                                        ' Stored image bytes are wrapped in a MemoryStream for the
                                        ' control.
                                        Dim data As Byte() = CType(_Registre(.LinkDB), Byte())
                                        .Imagen = New System.IO.MemoryStream(data)
                                    End If
                                    .DataModificado = False
                                End If
                            Else
                                If .VarSet Then
                                    If CType(uc, m6Picture)(m6Picture.eParámetros.Color) = "S" Then
                                        If String.IsNullOrEmpty(_m6.Conexión.M6Global.VariableGet(.LinkDB, False)) Then
                                            .ColorImagen = 0
                                        Else
                                            If CType(uc, m6Picture)(m6Picture.eParámetros.File) = "S" Then
                                                .FileImagen = Nothing
                                            Else
                                                .ColorImagen = CInt(_m6.Conexión.M6Global.VariableGet(.LinkDB, False))
                                            End If
                                        End If
                                    Else
                                        .Imagen = _m6.Conexión.M6Global.ImageGet(.LinkDB)
                                    End If
                                End If
                                .DataModificado = False
                            End If
                        End If

                        Select Case _EstatData
                            Case eEstatData.Afegir
                                .Editable = True
                            Case eEstatData.Borrar
                                .Editable = False
                            Case eEstatData.Llegir, eEstatData.NoDefinit, eEstatData.Escriure
                                .Editable = Not (.Descripción.StartsWith("#"))
                        End Select
                    End With
                ElseIf TypeOf uc Is m6Doc Then
                    With CType(uc, m6Doc)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            ' Documents use two columns: the document name in LinkDB followed by
                            ' "$", and the image bytes in LinkDB itself. For example, LinkDB "Doc"
                            ' reads the name from "Doc$". When the "$" column is missing, the
                            ' previous Imagen and Documento are kept and re-added below.
                            If _Taula.Columns.Contains(.LinkDB & "$") Then
                                If IsDBNull(_Registre(.LinkDB & "$")) Then
                                    .Imagen = Nothing
                                    .Documento = ""
                                Else
                                    If IsDBNull(_Registre(.LinkDB)) Then
                                        .Imagen = Nothing
                                    Else
                                        Dim data As Byte() = CType(_Registre(.LinkDB), Byte())

                                        .Imagen = New System.IO.MemoryStream(data)
                                    End If
                                    .Documento = CStr(_Registre(.LinkDB & "$"))
                                End If
                            End If
                        Else
                            .Imagen = Nothing
                            .Documento = ""
                        End If
                        ' Documents is rebuilt with a single entry made from the current name and
                        ' image.
                        .Documents.Clear()
                        .Documents.Add(New Document(.Documento, .Imagen))
                        .DataModificado = False
                        Select Case _EstatData
                            Case eEstatData.Afegir
                                .Editable = True
                            Case eEstatData.Borrar
                                .Editable = False
                            Case eEstatData.Llegir, eEstatData.NoDefinit, eEstatData.Escriure
                                .Editable = Not (.Descripción.StartsWith("#"))
                        End Select
                    End With
                ElseIf TypeOf uc Is m6Gauge Then
                    With CType(uc, m6Gauge)
                        ' Gauge values are strings. A null value or an unbound gauge gives "0",
                        ' while a bound name that is not a column keeps the previous value.
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                If IsDBNull(_Registre(.LinkDB)) Then
                                    .Value = "0"
                                Else
                                    .Value = Trim(CStr(_Registre(.LinkDB)))
                                End If
                            End If
                        Else
                            .Value = "0"
                        End If
                        .DataModificado = False
                    End With
                ElseIf TypeOf uc Is m6Check Then
                    With CType(uc, m6Check)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                If IsDBNull(_Registre(.LinkDB)) Then
                                    If _EstatData = eEstatData.Afegir And Not _Posicionant Then
                                        If .VarSet Then
                                            Select Case _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                                Case Is = ""
                                                    .Check = False
                                                Case Else
                                                    .Check = CBool(_m6.Conexión.M6Global.VariableGet(.LinkDB, False))
                                            End Select
                                        Else

                                            ' The default is matched case-insensitively against
                                            ' the listed words: "si" becomes "SI" and checks the
                                            ' box. Anything else, including an empty default,
                                            ' leaves it unchecked.
                                            Select Case _m6.ValorDefecto(.Defecto).ToUpper
                                                Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                                    .Check = True
                                                Case Else
                                                    .Check = False
                                            End Select
                                        End If
                                        ' A new row is marked modified only when the box is
                                        ' checked, so an unchecked default is not written by
                                        ' IgualarData.
                                        .DataModificado = .Check
                                    Else
                                        .Check = False
                                        .DataModificado = False
                                    End If
                                Else
                                    .Check = CBool(_Registre(.LinkDB))
                                    .DataModificado = False
                                End If
                            Else
                                If .VarSet Then
                                    Select Case _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                                        Case Is = ""
                                            .Check = False
                                        Case Else
                                            .Check = CBool(_m6.Conexión.M6Global.VariableGet(.LinkDB, False))
                                    End Select
                                Else
                                    Select Case _m6.ValorDefecto(.Defecto).ToUpper
                                        Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                            .Check = True
                                        Case Else
                                            .Check = False
                                    End Select
                                End If
                                .DataModificado = False
                            End If
                        End If

                        Select Case _EstatData
                            Case eEstatData.Afegir
                                .Editable = True
                            Case eEstatData.Borrar
                                .Editable = False
                            Case eEstatData.Llegir, eEstatData.NoDefinit, eEstatData.Escriure
                                .Editable = Not (.Descripción.StartsWith("#"))
                        End Select

                        If IsNothing(_Primer) AndAlso
                        uc.Visibility = Windows.Visibility.Visible And
                        .M6Enabled And
                        .Editable And
                        uc.IsTabStop Then
                            _Primer = uc
                        End If

                        If IsNothing(_CnPrimerInsert) AndAlso
                        uc.Visibility = Windows.Visibility.Visible And
                        .M6Enabled And
                        .Editable And
                        uc.IsTabStop Then
                            _CnPrimerInsert = uc
                        End If
                    End With
                ElseIf TypeOf uc Is m6Link Then
                    With CType(uc, m6Link)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                ' A numeric column value is passed to Estado as the link state.
                                ' Conversion failures are ignored and keep the previous state. A
                                ' non-numeric value hides the link, and DBNull leaves the state
                                ' unchanged.
                                If Not IsDBNull(_Registre(.LinkDB)) Then
                                    If IsNumeric(CStr(_Registre(.LinkDB))) Then
                                        Try
                                            nEstatData = CInt(_Registre(.LinkDB))
                                            .Estado(nEstatData)
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        .Estado(m6Link.eEstados.NoVisible)
                                    End If
                                End If
                            End If
                        End If
                        ' Hidden links stay enabled. Visible links are enabled in Afegir or Borrar
                        ' only when their state is Normal, and in every other state they are
                        ' enabled.
                        If .Estado = m6Link.eEstados.NoVisible Then
                            .M6Enabled = True
                        Else
                            Select Case _EstatData
                                Case eEstatData.Afegir
                                    .M6Enabled = (.Estado = m6Link.eEstados.Normal)
                                Case eEstatData.Borrar
                                    .M6Enabled = (.Estado = m6Link.eEstados.Normal)
                                Case Else
                                    .M6Enabled = True
                            End Select
                        End If
                    End With
                ElseIf TypeOf uc Is m6Button Then
                    With CType(uc, m6Button)
                        If Not String.IsNullOrEmpty(.LinkDB) Then
                            If _Taula.Columns.Contains(.LinkDB) Then
                                If IsDBNull(_Registre(.LinkDB)) Then
                                    .Imagen = Nothing
                                Else
                                    Dim data As Byte() = CType(_Registre(.LinkDB), Byte())
                                    .Imagen = New System.IO.MemoryStream(data)
                                End If
                            End If
                        End If
                    End With
                End If
            Next
        End If

        _Mostrant = False
    End Sub
    Public Sub OKEnabled(ByVal l As Boolean)
        If l Then
            Me.btnOK.Visibility = Windows.Visibility.Visible
        Else
            Me.btnOK.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Moves the grid to the row with the given code, then focuses the first suitable control
    ''' through MakeFocus.
    ''' </summary>
    Public Sub PosicionarDataRW(ByVal sCódigo As String)
        Me.m6Grid.PosicionarGrid(sCódigo)
        Call MakeFocus()
    End Sub
    Public Sub Posterior()
        If Not _Mostrant Then Me.m6Grid.Abajo()
    End Sub
    Public Sub Scroll()
        Me.m6Grid.Scroll()
    End Sub
    ''' <summary>
    ''' Returns the text of the first m6Text bound to the given column, or "" when no m6Text is
    ''' bound to it.
    ''' </summary>
    Public Function Texto(ByVal _LinkDB As String) As String
        Dim sTexto As String = ""

        For Each uc As UserControl In _m6cns
            If TypeOf uc Is m6Text Then
                With CType(uc, m6Text)
                    If .LinkDB = _LinkDB Then
                        sTexto = .Texto
                        Exit For
                    End If
                End With
            End If
        Next

        Return sTexto
    End Function
    ''' <summary>
    ''' Sets the tooltip of the toolbar button named by one of the action names that Acció accepts.
    ''' Other names are ignored.
    ''' </summary>
    Public Sub ToolTipPicture(sButton As String, sToolTip As String)
        Select Case sButton
            Case "Afegir"
                Me.btnNew.ToolTip = sToolTip
            Case "Borrar"
                Me.btnDel.ToolTip = sToolTip
            Case "Cancel"
                Me.btnCancel.ToolTip = sToolTip
            Case "OK"
                Me.btnOK.ToolTip = sToolTip

        End Select
    End Sub
#End Region

End Class
