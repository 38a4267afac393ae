' Drives a table-style form whose rows are edited in a grid and saved in one batch. Load wraps the
' base form as frmTabla, creates a Consulta on the connection, and builds one grid column per
' control definition. It then wires the grid events, reads the rows through the "M6LEC" database
' object and positions the grid on the code taken from key variables. Edits stay in the grid's
' DataTable until "OK" runs one insert, update or delete per changed row, or "Cancel" rejects
' them; both then reread. Closing is refused while any row still has a pending state.
Option Explicit On
Option Strict On
Imports System.Data

Class cFrmTabla
	Inherits cFrm


	''' <summary>
	''' Typed view of the base class's frm, assigned in Load and set to Nothing in Close; WithEvents
	''' lets its GotFocus reach Multiform.
	''' </summary>
	Private WithEvents _frm As frmTabla
	''' <summary>
	''' Created in Load; its Conexión supplies the variables, the database object names and the
	''' control definitions used by every other method.
	''' </summary>
	Private _m6 As Consulta
	''' <summary>
	''' Built in LlegirControls from the LinkDB of each m6Text code column, joined with "+'·'+", so
	''' columns A and B give "A+'·'+B".
	''' </summary>
	Private _CódigoLastTop As String = ""
	''' <summary>
	''' Orden of the last control definition read by LlegirControls, used by IgualarCodi as the
	''' upper bound of its tab-order scan.
	''' </summary>
	Private _UltimOrdre As Integer = 0

	''' <summary>
	''' Set to True at the start of each close check and back to False when pending rows block the
	''' close.
	''' </summary>
	Private _Tancant As Boolean = False

	''' <summary>
	''' Reports whether the last CanCloseFrm or Close call allowed the form to close.
	''' </summary>
	Friend ReadOnly Property Tancant As Boolean
		Get
			Return _Tancant
		End Get
	End Property

	''' <summary>
	''' Forwards activation to Multiform, except while Multiform is rereading (_InReleer).
	''' </summary>
	Private Sub _frm_GotFocus(sender As Object, e As Windows.RoutedEventArgs) Handles _frm.GotFocus
		If IsNothing(Multiform) = False AndAlso Multiform._InReleer = False Then
			Multiform.Frm_Activado(Me)
		End If
	End Sub
	''' <summary>
	''' Runs when the grid's current code changes and copies the current row into variables. For
	''' checks, "true" in any case becomes 1 and anything else becomes 0. Pictures store their
	''' colour when the Color parameter is "S", otherwise the text "(Image)" plus the image kept in
	''' M6Global. Code text columns go to both the connection and the global variables, other VarSet
	''' columns only to the global ones.
	''' </summary>
	Private Sub m6Grid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)

		With _frm.m6Grid
			For Each ce As Windows.Controls.UserControl In .Columns
				If TypeOf (ce) Is m6Check Then
					With CType(ce, m6Check)
						Dim s As String
						s = _frm.m6Grid(.LinkDB)
						If .VarSet Then
							VariableSetGlobal(.LinkDB, CStr(IIf(s.ToLower = "true", 1, 0)), False)
						End If
					End With
				ElseIf TypeOf (ce) Is m6Picture Then
					With CType(ce, m6Picture)
						If .VarSet Then
							If .AParams(m6Picture.eParámetros.Color) = "S" Then
								VariableSetGlobal(.LinkDB, CStr(.ColorImagen), False)
							Else
								VariableSetGlobal(.LinkDB, "(Image)", False)
								_m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
							End If
						End If
					End With
				ElseIf TypeOf (ce) Is m6Text Then
					With CType(ce, m6Text)
						Dim s As String
						s = _frm.m6Grid(.LinkDB)
						If .Código Then
							_m6.Conexión.VariableSet(.LinkDB, s, False)
							VariableSetGlobal(.LinkDB, s, True) 'La declara si no existeix abans !!!!
							VariableSetGlobal(.LinkDB, s, False)
						ElseIf .VarSet Then
							VariableSetGlobal(.LinkDB, s, False)
						End If
					End With
				End If
			Next
		End With

		Codi = sCódigo
		' An empty code leaves the form in NoDefinit; any other code puts it in read state.
		EstatForm = CType(IIf(String.IsNullOrEmpty(sCódigo), eEstatForm.NoDefinit, eEstatForm.Llegir), eEstatForm)

	End Sub
	''' <summary>
	''' A right-button double-click closes the form; any other button saves the current code as last
	''' top and runs the default option.
	''' </summary>
	Private Sub m6Grid_DobleClick(sender As Object, button As System.Windows.Input.MouseButton)

		If button = Windows.Input.MouseButton.Right Then
			Mdi.TancarForm()
		Else
			_m6.GravarLasTop(Me.Form, Codi)
			Mdi.OpcióDefecte()
		End If

	End Sub
	''' <summary>
	''' Makes this grid the target for printing.
	''' </summary>
	Private Sub m6Grid_GotFocus(sender As Object, e As Windows.RoutedEventArgs)
		Mdi.GridPrinter = CType(sender, m6Grid)
	End Sub
	''' <summary>
	''' Return and Escape map to the OK and Cancel actions, Tab is swallowed, and every other key
	''' goes to KeyData.
	''' </summary>
	Private Sub m6Grid_KeyDown(sender As Windows.Controls.UserControl, key As Windows.Input.Key)

		Select Case key
			Case Windows.Input.Key.Return
				Acció("OK")
			Case Windows.Input.Key.Escape
				Acció("Cancel")
			Case Windows.Input.Key.Tab
			Case Else
				KeyData(sender, key)
		End Select

	End Sub

	''' <summary>
	''' Dispatches actions named by a string. Toolbar actions run only when their button is enabled;
	''' otherwise they fall through the Select and do nothing. "Cerrar" always runs. Compound
	''' actions are "·"-separated fields whose first field selects the branch.
	''' </summary>
	Friend Overrides Sub Acció(s As String)

		Select Case s
			Case "Afegir"
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					_frm.m6Grid.NewRow()
					Exit Sub
				End If
			Case "Borrar"
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					_frm.m6Grid.DelRow()
					Exit Sub
				End If
			Case "Editar"
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					_frm.m6Grid.EditRow()
					Exit Sub
				End If
			Case "OK"
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					ActualitzarCanvis()
					' Rereads after saving, so the grid shows the database state instead of the
					' local edits.
					Acció("M6LEC")
					Exit Sub
				End If
			Case "Cancel"
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					DesferCanvis()
					Acció("M6LEC")
					Exit Sub
				End If
			Case "Cerrar"
				Mdi.TancarForm()
				Exit Sub
			Case ""
			Case "M6INS", "M6UPD", "M6DEL"
				' The action name is resolved to a database object; when no object is configured
				' the action does nothing.
				Dim sObj As String = _m6.Conexión.ObjetoDB(s)
				If String.IsNullOrEmpty(sObj) = False Then
					_m6.Conexión.ActualizarBDD(sObj)
					Exit Sub
				End If
			Case "M6LEC", "M6LNK"
				' The code is captured before Mostrar replaces the table, so PosicionarGrid can
				' return to the same row.
				Dim sCodi As String = IgualarCodi()
				Mostrar(_m6.Conexión.ObjetoDB("M6LEC"), s)
				Me._frm.m6Grid.PosicionarGrid(sCodi)
				Exit Sub
			Case Else
				If Mdi.tbh.IsButtonEnabled(s) = True Then
					' For "Execute·prog·args" field 1 is "Execute", field 2 is the file to start
					' and field 3 its arguments.
					Dim sAcció As String = Rutinas.TreuVar(s, 1, "·"c)
					Select Case sAcció
						Case "Aplicación"
							Rutinas.Aplicación = Rutinas.TreuVar(s, 2, "·"c)
							_m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación)
							Mdi.Logos()
							Mdi.Colores()
							Exit Sub
						Case "Execute"
							Dim proc As New System.Diagnostics.ProcessStartInfo
							Try
								proc.FileName = Rutinas.TreuVar(s, 2, "·"c)
								proc.UseShellExecute = True
								proc.Arguments = Rutinas.TreuVar(s, 3, "·"c)
								proc.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
								proc.ErrorDialog = True
								System.Diagnostics.Process.Start(proc)
							Catch ex As Exception
								Call MsgBox(ex.Message, MsgBoxStyle.OkOnly)
							End Try
							Exit Sub
						' Handles a "Cancel" that carries extra fields; a bare "Cancel" is caught
						' by the outer Case.
						Case "Cancel"
							DesferCanvis()
							Me.Acció("M6LEC")
						Case "OK"
							Me.ActualitzarCanvis()
							Me.AcciónEnlace(s)
						' A field 2 starting with "(" skips the database call. Otherwise a result
						' of -1 from ActualizarBDD stops the action before AcciónEnlace runs.
						Case "M6EXE"
							Dim sObj As String = Rutinas.TreuVar(s, 2, "·"c)
							If sObj.StartsWith("(") Then
								AcciónEnlace(s)
							Else
								If _m6.Conexión.ActualizarBDD(sObj) = -1 Then
									Exit Sub
								Else
									AcciónEnlace(s)
								End If
							End If
						' Field 2 lists form numbers, each ended by "^". With "12^34^" only form
						' 12 is opened here, and it receives "M6LNK·34^" so that form can continue
						' the chain. A number without a trailing "^" opens nothing.
						Case "M6LNK"
							Dim s2 As String = Rutinas.TreuVar(s, 2, "·"c)
							Dim nIdx As Integer
							nIdx = s2.IndexOf("^"c)
							While nIdx <> -1
								Dim nForm As Integer
								Dim cTipo As Char

								nForm = CInt(s2.Substring(0, nIdx))
								cTipo = Me._m6.LeerTipoForm(nForm)
								s2 = s2.Substring(nIdx + 1)
								nIdx = s2.IndexOf("^"c)

								' When link variables exist, the current variables are copied, the
								' link set is installed for the opening form, and the copy is
								' restored afterwards.
								If Me._VariablesM6LNK.Count > 0 Then
									Dim lVariables As New List(Of m6Variables)
									For Each v As m6Variables In Variables
										lVariables.Add(New m6Variables(v.Variable, v.Valor))
									Next
									Me.VariablesReset(Me._VariablesM6LNK)
									Mdi.Opció(cTipo, nForm, True, CStr(IIf(String.IsNullOrEmpty(s2), "", "M6LNK" & "·" & s2)), 0, "", 0, "", False)
									Me.VariablesReset(lVariables)

									Exit Sub
								Else
									Mdi.Opció(cTipo, nForm, True, CStr(IIf(String.IsNullOrEmpty(s2), "", "M6LNK" & "·" & s2)), 0, "", 0, "", False)
									Exit Sub
								End If
							End While
							Exit Sub
					End Select
				End If
		End Select
	End Sub
	''' <summary>
	''' Field 3 chooses what follows a linked action; the value "3" instead asks for the output of
	''' the procedure named in field 5, and a failure there counts as "0". For example, "OK·x·2·15"
	''' opens option 15, and "OK·x·2·0" only rereads.
	''' </summary>
	Private Sub AcciónEnlace(s As String)

		Dim sRespostaSP As String
		sRespostaSP = Rutinas.TreuVar(s, 3, "·"c)
		If sRespostaSP = "3" Then
			Try
				sRespostaSP = _m6.Conexión.ObtenerOutputSP(Rutinas.TreuVar(s, 5, "·"c))
			Catch ex As Exception
				sRespostaSP = "0"
			End Try
		End If

		Select Case sRespostaSP
			Case "0"
				'--- No fa re-lectura
			Case "1"
				'--- Tanca el formulari
				Me.Acció("Cerrar")
			Case "2"
				'--- Canvi de formulari
				Dim nM6Opció As Integer
				nM6Opció = CInt(Rutinas.TreuVar(s, 4, "·"c))
				If nM6Opció > 0 Then
					Mdi.Opció(_m6.LeerTipoForm(nM6Opció), nM6Opció, True, "", 0, "", 0, "", False)
				Else
					Me.Acció("M6LEC")
				End If
			Case Else
				'--- No fa re-lectura
		End Select

	End Sub
	''' <summary>
	''' Clears the global m6ControlLink variable and puts the focus back in the grid each time the
	''' form is activated.
	''' </summary>
	Protected Overrides Sub ActivarFrm()

		VariableSetGlobal("m6ControlLink", "", False)

		Mdi.IsWindow(False)

		Me._frm.m6Grid.MakeFocus()

	End Sub
	''' <summary>
	''' The row state is read from the m6DataRWEstado column, not from DataRow.RowState, and a null
	''' value counts as Unchanged. For example, a row holding 4 (Added) has its values copied into
	''' variables and then runs "M6INS".
	''' </summary>
	Private Sub ActualitzarCanvis()

		Dim t As DataTable = _frm.m6Grid.Table
		For Each dr As DataRow In t.Rows
			Dim nState As Integer = CInt(DataRowState.Unchanged)
			If IsDBNull(dr("m6DataRWEstado")) = False Then
				nState = CInt(dr("m6DataRWEstado"))
			End If
			If nState <> CInt(DataRowState.Unchanged) Then
				EstablirVars(dr, nState)
				Select Case nState
					Case CInt(DataRowState.Added)
						Acció("M6INS")
					Case CInt(DataRowState.Deleted)
						Acció("M6DEL")
					Case CInt(DataRowState.Modified)
						Acció("M6UPD")
				End Select
			End If
		Next
	End Sub
	''' <summary>
	''' Returns False while any row is pending: 4 is Added, 16 is Modified and 8 is Deleted in
	''' DataRowState.
	''' </summary>
	Private Function ComprovarTabla() As Boolean

		Dim lOK As Boolean = True
		Dim al As DataRow() = _frm.m6Grid.Table.Select("m6DataRWEstado IN (4,16,8)")
		If al.Length > 0 Then
			lOK = False
		End If
		Return lOK

	End Function
	''' <summary>
	''' Runs the same pending-row check as Close, but leaves the handlers and references in place.
	''' </summary>
	Friend Overrides Function CanCloseFrm() As Boolean

		_Tancant = True
		If ComprovarTabla() = False Then
			MsgBox(_m6.Conexión.M6Global.LeerMensaje("NotClose"), MsgBoxStyle.Information, _m6.Conexión.M6Global.LeerMensaje("END"))
			Me.Activar()
			_Tancant = False
		End If
		Return _Tancant

	End Function
	''' <summary>
	''' When closing is allowed, the grid handlers are detached so the grid no longer calls back
	''' into this object. The close action _AccióCLS, if set, is sent to the database before both
	''' form references are cleared.
	''' </summary>
	Friend Overrides Function Close() As Boolean

		_Tancant = True
		If ComprovarTabla() = False Then
			MsgBox(_m6.Conexión.M6Global.LeerMensaje("NotClose"), MsgBoxStyle.Information, _m6.Conexión.M6Global.LeerMensaje("END"))
			Me.Activar()
			_Tancant = False
		End If
		If _Tancant = True Then
			With _frm.m6Grid
				RemoveHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
				RemoveHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
				RemoveHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
				RemoveHandler .GotFocus, AddressOf m6Grid_GotFocus
				If String.IsNullOrEmpty(_AccióCLS) = False Then
					_m6.Conexión.ActualizarBDD(_AccióCLS)
				End If
				System.GC.SuppressFinalize(_frm.m6Grid)
				System.GC.Collect()

				frm = Nothing
				_frm = Nothing
			End With

		End If

		Return _Tancant

	End Function
	''' <summary>
	''' Sets the pin button to "PinOff" only when a Multiform exists and the form has not been
	''' closed.
	''' </summary>
	Friend Overrides Sub DesactivarFrm()
		If IsNothing(Multiform) = False And IsNothing(_frm) = False Then
			_frm.bt.Tipo = "PinOff"
		End If
	End Sub
	''' <summary>
	''' Returns every row to its state at the last accept, which drops added rows and restores
	''' edited and deleted ones.
	''' </summary>
	Private Sub DesferCanvis()
		_frm.m6Grid.Table.RejectChanges()

	End Sub
	''' <summary>
	''' Copies each control's column from the row into a connection variable, writing "" for DBNull.
	''' Deleted rows are read from their Original version. A control whose read fails is skipped
	''' silently and keeps its previous variable value.
	''' </summary>
	Private Sub EstablirVars(dr As DataRow, nState As Integer)
		For Each ct As Datos.Datos.Control In Me._m6.Conexión.DatosForm.Controles
			Dim sLinkDB As String
			sLinkDB = ct.LinkDB
			Try
				Dim s As String
				If nState = CInt(DataRowState.Deleted) Then
					'--- per a baixes
					If IsDBNull(dr(sLinkDB, DataRowVersion.Original)) Then
						s = ""
					Else
						s = CStr(dr(sLinkDB, DataRowVersion.Original))
					End If
				Else
					If IsDBNull(dr(sLinkDB)) Then
						s = ""
					Else
						s = CStr(dr(sLinkDB))
					End If
				End If
				Me._m6.Conexión.VariableSet(sLinkDB, s, False)

			Catch ex As Exception

			End Try
		Next
	End Sub
	''' <summary>
	''' Has no behaviour on this form.
	''' </summary>
	Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)

	End Sub
	''' <summary>
	''' Builds the grid position key from the code columns, scanned in tab order from 0 to
	''' _UltimOrdre. Each value is taken from the variable scoped to this form's Handle, falling
	''' back to the global one, and is also pushed into the connection variables. Values are joined
	''' with "·" and an empty one becomes "*", so "A" and "" give "A·*".
	''' </summary>
	Private Function IgualarCodi() As String

		Dim s As String
		s = ""

		'--- Transmetre les dades del Grid a M6 (Variables)

		Dim nTop As Integer
		nTop = Me._UltimOrdre
		For nOrdre As Integer = 0 To nTop
			For Each ce As Windows.Controls.UserControl In Me._frm.m6Grid.Columns
				If ce.TabIndex = nOrdre Then
					If TypeOf (ce) Is m6Text Then
						With CType(ce, m6Text)
							If .Código = True And String.IsNullOrEmpty(.LinkDB) = False Then
								Dim sCodi As String
								sCodi = Me._m6.Conexión.M6Global.VariableGet(.LinkDB, Me.Handle.ToString())
								If String.IsNullOrEmpty(sCodi) = True Then
									sCodi = Me._m6.Conexión.M6Global.VariableGet(.LinkDB, False)
								End If
								Me._m6.Conexión.VariableSet(.LinkDB, sCodi, False)
								If String.IsNullOrEmpty(s) = False Then
									s = s & "·"
								End If
								If String.IsNullOrEmpty(sCodi) Then
									s = s & "*"
								Else
									s = s & sCodi
								End If
							End If
						End With
					End If
				End If
			Next
		Next
		' Collapses runs of separators, turning "A···B" into "A·B".
		While s.Contains("··")
			s = s.Replace("··", "·")
		End While
		Return s

	End Function
	''' <summary>
	''' The order matters: _frm and _m6 must exist before the handlers are added, and the columns
	''' must exist before IgualarCodi scans them and before Mostrar binds the table.
	''' </summary>
	Protected Overrides Sub Load()

		Dim sCódigo As String = ""

		_frm = CType(frm, frmTabla)

		_m6 = New Consulta(Connexió)

		With Me._frm.m6Grid
			.Conexión = _m6.Conexión
			AddHandler .m6Grid_CódigoChanged, AddressOf m6Grid_CódigoChanged
			AddHandler .m6Grid_DobleClick, AddressOf m6Grid_DobleClick
			AddHandler .m6Grid_KeyDown, AddressOf m6Grid_KeyDown
			AddHandler .GotFocus, AddressOf m6Grid_GotFocus

		End With

		LlegirControls()

		Activar()

		sCódigo = IgualarCodi()
		Mostrar(_m6.Conexión.ObjetoDB("M6LEC"), "M6LNK")
		Me._frm.m6Grid.PosicionarGrid(sCódigo)

	End Sub
	''' <summary>
	''' Creates one grid column per control definition of a known type, with TabIndex numbered 0, 1,
	''' 2 and so on; unknown types are skipped and use no index. Labels get a "# " prefix for
	''' SoloAlta and a " *" suffix for Obligatorio. On text columns " #" marks a code and takes the
	''' place of " *".
	''' </summary>
	Private Sub LlegirControls()

		Dim nFila As Integer = -1
		Dim sTipoControl As String
		Dim s As String
		Me._CódigoLastTop = ""

		For Each oCls As Datos.Datos.Control In Me._m6.Conexión.DatosForm.Controles

			Dim sDescripción As String = ""
			Dim sObligatorio As String = ""

			' Updated for every definition, including skipped types, so it ends as the Orden of
			' the last one.
			Me._UltimOrdre = oCls.Orden

			sTipoControl = oCls.Tipo
			If String.IsNullOrEmpty(oCls.Parametros) Then
				s = sTipoControl
			Else
				s = sTipoControl & "·" & oCls.Parametros
			End If
			Select Case sTipoControl
				Case "m6Text"
					Dim oCtrl As New m6Text
					With oCtrl
						If oCls.Obligatorio Then
							sObligatorio = " " & "*"
						End If
						If oCls.Codigo Then
							sObligatorio = " " & "#"
						End If
						If oCls.SoloAlta Then
							sDescripción = "#" & " "
						End If

						.Name = "_" + CStr(oCls.ID)
						.Descripción = sDescripción & oCls.Label & sObligatorio
						.Params = s
						.LinkDB = oCls.LinkDB
						.Tamaño = oCls.Tamano
						.Visibility = CType(IIf(oCls.Visible = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed), System.Windows.Visibility)
						.M6Enabled = oCls.Enabled
						.Código = oCls.Codigo
						.VarSet = oCls.VarSet


						If .Código = True And String.IsNullOrEmpty(.LinkDB) = False Then
							If String.IsNullOrEmpty(Me._CódigoLastTop) Then
								Me._CódigoLastTop = .LinkDB
							Else
								Me._CódigoLastTop &= "+'·'+" & .LinkDB
							End If
						End If

						nFila = nFila + 1
						.TabIndex = nFila
						Me._frm.m6Grid.Columns.Add(oCtrl, Nothing, Nothing, Nothing)
						If Me.HasCodi = False Then
							' The second "=" is a comparison; once a visible code column sets
							' HasCodi to True, later definitions leave it unchanged.
							Me.HasCodi = sObligatorio = " " & "#" And oCls.Visible
						End If
					End With

				Case "m6Check"
					Dim ctrl As New m6Check
					With ctrl
						If oCls.SoloAlta Then
							sDescripción = "#" & " "
						End If

						.Name = "_" + CStr(oCls.ID)
						.Descripción = sDescripción & oCls.Label & sObligatorio
						.Params = s
						.LinkDB = oCls.LinkDB
						.Visibility = CType(IIf(oCls.Visible = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed), System.Windows.Visibility)
						.M6Enabled = oCls.Enabled
						.VarSet = oCls.VarSet
						nFila = nFila + 1
						.TabIndex = nFila
						Me._frm.m6Grid.Columns.Add(ctrl, Nothing, Nothing, Nothing)
					End With

				Case "m6Picture"
					Dim ctrl As New m6Picture
					With ctrl
						If oCls.SoloAlta Then
							sDescripción = "#" & " "
						End If
						.Name = "_" + CStr(oCls.ID)
						.Descripción = sDescripción & oCls.Label & sObligatorio
						.Params = s
						.LinkDB = oCls.LinkDB
						.Visibility = CType(IIf(oCls.Visible = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed), System.Windows.Visibility)
						.M6Enabled = oCls.Enabled
						.Tamaño = oCls.Tamano
						.VarSet = oCls.VarSet
						nFila = nFila + 1
						.TabIndex = nFila
						Me._frm.m6Grid.Columns.Add(ctrl, Nothing, Nothing, Nothing)
					End With

				' Links get no SoloAlta prefix or suffix, so their label is the plain Label.
				Case "m6Link"
					Dim ctrl As New m6Link
					With ctrl
						.Name = "_" + CStr(oCls.ID)
						.Descripción = sDescripción & oCls.Label & sObligatorio
						.Params = s
						.LinkDB = oCls.LinkDB
						.Visibility = CType(IIf(oCls.Visible = True, Windows.Visibility.Visible, Windows.Visibility.Collapsed), System.Windows.Visibility)
						.M6Enabled = oCls.Enabled
						nFila += 1
						.TabIndex = nFila
						Me._frm.m6Grid.Columns.Add(ctrl, Nothing, Nothing, Nothing)
					End With

			End Select

		Next




	End Sub
	''' <summary>
	''' Reads the given database object into a table, binds it to the grid with the object name as
	''' its description, and then shows the panel.
	''' </summary>
	Private Sub Mostrar(sObjetoDb As String, sAcció As String)

		Dim t As DataTable
		t = Me._m6.Conexión.DeSPaTable(sObjetoDb, False)
		With Me._frm.m6Grid
			.Table = t
			.Descripción = sObjetoDb
		End With
		t.Dispose()
		Me._frm.panPanel.Visibility = Windows.Visibility.Visible

	End Sub
	''' <summary>
	''' Has no behaviour on this form.
	''' </summary>
	Friend Overrides Sub Rule(lOn As Boolean)

	End Sub

End Class
