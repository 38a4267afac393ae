' Handles events raised by this maintenance form's grid controls: code changes, column edits,
' double clicks, drops, key presses, print/export and refresh. Three grid kinds are supported:
' m6Grid2, m6Grid2Card and m6TGrid. On a row change or a column edit, the values of the current
' row's columns are copied into connection and global variables. The grid's configured actions
' then run: "M6CT" entries call ActualitzarControls, and "M6EXE" entries call ActualizarBDD. After
' an ActualizarBDD, any m6LoginResult other than "0" leads to Acció("LogOutToken"). The
' _InColEdited flag is shared between the edit and code-change handlers, and m6Grid_Refresh
' reloads a grid and then returns it to the record it was on.
Imports Dralefen.Datos.Datos

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

    ''' <summary>
    ''' Does nothing while _InColEdited is True, so a code change raised while m6Grid_ColEdited runs
    ''' is ignored. Otherwise it publishes the current row's column values, optionally runs the
    ''' "M6CT" change actions, and finally may call Código_Changed.
    ''' </summary>
    Private Sub m6Grid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)
        ' Collects the Boolean results of the VariableSetGlobal calls with third argument False
        ' that the code counts. If any of them returns True, Código_Changed(Me) runs once after
        ' all columns are processed.
        Dim bFiltros As Boolean = False

        If Not _InColEdited Then
            If TypeOf sender Is m6Grid2 Then
                With DirectCast(sender, m6Grid2)
                    ' Each column's value for the current row is read with Texto(.LinkDB) and
                    ' published under that column's LinkDB name.
                    For Each Column As Object In .Columns
                        If TypeOf Column Is m6Check Then
                            With DirectCast(Column, m6Check)
                                Dim sValor As String = DirectCast(sender, m6Grid2).Texto(.LinkDB)
                                ' The check text is compared case-insensitively with "true". For
                                ' example, "True" or "TRUE" gives 1, while "False" or an empty
                                ' string gives 0.
                                If .VarSet Then bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, IIf(sValor.ToLower = "true", 1, 0), False)
                            End With
                        ElseIf TypeOf Column Is m6Picture Then
                            With DirectCast(Column, m6Picture)
                                If .VarSet Then
                                    ' When the picture column's Color parameter is "S", its
                                    ' ColorImagen is published and counts toward bFiltros.
                                    ' Otherwise the variable is set to the literal "(Image)" and
                                    ' the image itself is stored through M6Global.ImageSet. The
                                    ' result of that "(Image)" write does not count toward
                                    ' bFiltros.
                                    If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                        bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                    Else
                                        VariableSetGlobal(.LinkDB, "(Image)", False)
                                        _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                    End If
                                End If
                            End With
                        ElseIf TypeOf Column Is m6Text Then
                            With DirectCast(Column, m6Text)
                                Dim sValor As String = DirectCast(sender, m6Grid2).Texto(.LinkDB)
                                ' Code columns are written to the connection variable and to the
                                ' global variable with third argument True. Only when Multiform is
                                ' set is a further global write made with False, and only that
                                ' write is counted. Non-code VarSet columns are always counted.
                                If .Código Then
                                    _m6.Conexión.VariableSet(.LinkDB, sValor, False)
                                    VariableSetGlobal(.LinkDB, sValor, True)
                                    If Not IsNothing(Multiform) Then
                                        bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, sValor, False)
                                    End If
                                ElseIf .VarSet Then
                                    bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, sValor, False)
                                End If
                            End With
                        End If
                    Next

                    ' lCT decides whether AccionesChanged run at all. Only "M6CT" entries are
                    ' acted on here; other action types are passed over.
                    If lCT Then
                        For Each oAcción As m6Acción In .AccionesChanged
                            Dim Accion As String = oAcción.TipoAcción
                            Select Case Accion
                                Case "M6CT"
                                    ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)

                                    ' Focus returns to the grid after the controls refresh. Inside
                                    ' a Multiform this happens only when _Releyendo is 0.
                                    ' Otherwise it happens only when both _CnFocus and cnDefTPV
                                    ' are Nothing; `And` evaluates both tests.
                                    If Not IsNothing(Multiform) Then
                                        If Multiform._Releyendo = 0 Then .MakeFocus()
                                    Else
                                        If _CnFocus Is Nothing And cnDefTPV Is Nothing Then .MakeFocus()
                                    End If
                            End Select
                        Next
                    End If
                End With
            ElseIf TypeOf sender Is m6Grid2Card Then
                ' The card grid repeats the m6Grid2 branch step for step, reading values through
                ' m6Grid2Card. A change to either branch usually needs the same change in the
                ' other.
                With DirectCast(sender, m6Grid2Card)
                    For Each Column As System.Windows.Controls.UserControl In .Columns
                        If TypeOf Column Is m6Check Then
                            With DirectCast(Column, m6Check)
                                Dim sValor As String = DirectCast(sender, m6Grid2Card).Texto(.LinkDB)
                                If .VarSet Then bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, IIf(sValor.ToLower = "true", 1, 0), False)
                            End With
                        ElseIf TypeOf Column Is m6Picture Then
                            With DirectCast(Column, m6Picture)
                                If .VarSet Then
                                    If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                        bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                    Else
                                        VariableSetGlobal(.LinkDB, "(Image)", False)
                                        _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                    End If
                                End If
                            End With
                        ElseIf TypeOf Column Is m6Text Then
                            With DirectCast(Column, m6Text)
                                Dim sValor As String = DirectCast(sender, m6Grid2Card).Texto(.LinkDB)
                                If .Código Then
                                    _m6.Conexión.VariableSet(.LinkDB, sValor, False)
                                    VariableSetGlobal(.LinkDB, sValor, True)
                                    If Not IsNothing(Multiform) Then
                                        bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, sValor, False)
                                    End If
                                ElseIf .VarSet Then
                                    bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, sValor, False)
                                End If
                            End With
                        End If
                    Next

                    If lCT Then
                        For Each oAcción As m6Acción In .AccionesChanged
                            Dim Accion As String = oAcción.TipoAcción
                            Select Case Accion
                                Case "M6CT"
                                    ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)

                                    If Not IsNothing(Multiform) Then
                                        If Multiform._Releyendo = 0 Then .MakeFocus()
                                    Else
                                        If _CnFocus Is Nothing And cnDefTPV Is Nothing Then .MakeFocus()
                                    End If
                            End Select
                        Next
                    End If
                End With
            ElseIf TypeOf sender Is m6TGrid Then
                ' The tree grid only looks at m6Text columns. Its code columns take their values
                ' from the sCódigo argument, not from the row text.
                With DirectCast(sender, m6TGrid)
                    Dim i As Integer
                    For Each Column As System.Windows.Controls.UserControl In .Columns
                        If TypeOf Column Is m6Text Then
                            With DirectCast(Column, m6Text)
                                Dim sValor As String = DirectCast(sender, m6TGrid).Texto(.LinkDB)
                                If .Código Then
                                    ' i counts code columns in column order, and each one passes
                                    ' its count to Rutinas.TreuVar with the separator '·'. For
                                    ' example, with three code columns they ask for parts 1, 2 and
                                    ' 3 of sCódigo. The order of the code columns is therefore
                                    ' tied to the order of the parts in sCódigo.
                                    i += 1
                                    _m6.Conexión.VariableSet(.LinkDB, Rutinas.TreuVar(sCódigo, i, "·"c), False)
                                    VariableSetGlobal(.LinkDB, Rutinas.TreuVar(sCódigo, i, "·"c), True)
                                ' In the tree grid, code-column writes never affect bFiltros; only
                                ' VarSet columns can trigger Código_Changed.
                                ElseIf .VarSet Then
                                    bFiltros = bFiltros Or VariableSetGlobal(.LinkDB, sValor, False)
                                End If
                            End With
                        End If
                    Next

                    ' Unlike the other two grid kinds, the tree grid runs its "M6CT" actions
                    ' without moving focus back to the grid.
                    If lCT Then
                        For Each oAcción As m6Acción In .AccionesChanged
                            Dim Accion As String = oAcción.TipoAcción
                            Select Case Accion
                                Case "M6CT"
                                    ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)
                            End Select
                        Next
                    End If
                End With
            End If

            ' Runs at most once per event, however many columns reported a change.
            If bFiltros Then Código_Changed(Me)
        End If
    End Sub

    ''' <summary>
    ''' Sets _InColEdited for the whole run so m6Grid_CódigoChanged stays inactive meanwhile. The
    ''' flag is cleared both on the normal exit and on the early logout exit.
    ''' </summary>
    Private Sub m6Grid_ColEdited(sender As Object, Column As DevExpress.Xpf.Grid.GridColumn, ColText As Object)
        _InColEdited = True

        ' Boolean cell text in any case, such as "True" or "FALSE", is turned into "1" or "0". Any
        ' other text passes through unchanged.
        If CStr(ColText).ToLower = "true" Then ColText = "1"
        If CStr(ColText).ToLower = "false" Then ColText = "0"

        If TypeOf sender Is m6Grid2 Then
            With DirectCast(sender, m6Grid2)
                ' The edited column's name and its new text are stored as m6ColGrid and
                ' m6ColTextGrid before any action runs.
                _m6.Conexión.VariableSet("m6ColGrid", Column.Name, False)
                _m6.Conexión.VariableSet("m6ColTextGrid", ColText, False)

                ' Unlike the code-change handler, these writes ignore VariableSetGlobal's result
                ' and never call Código_Changed. Check values are passed as read, without the 1/0
                ' conversion.
                For Each ColumnC As System.Windows.Controls.UserControl In .Columns
                    If TypeOf ColumnC Is m6Check Then
                        With DirectCast(ColumnC, m6Check)
                            Dim sValor As String = DirectCast(sender, m6Grid2).Texto(.LinkDB)
                            If .VarSet Then VariableSetGlobal(.LinkDB, sValor, False)
                        End With
                    ElseIf TypeOf ColumnC Is m6Picture Then
                        With DirectCast(ColumnC, m6Picture)
                            If .VarSet Then
                                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                    VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                Else
                                    VariableSetGlobal(.LinkDB, "(Image)", False)
                                    _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                End If
                            End If
                        End With
                    ElseIf TypeOf ColumnC Is m6Text Then
                        With DirectCast(ColumnC, m6Text)
                            Dim sValor As String = DirectCast(sender, m6Grid2).Texto(.LinkDB)
                            If .Código Then
                                _m6.Conexión.VariableSet(.LinkDB, sValor, False)
                                VariableSetGlobal(.LinkDB, sValor, True)
                            ElseIf .VarSet Then
                                VariableSetGlobal(.LinkDB, sValor, False)
                            End If
                        End With
                    End If
                Next

                ' AccionesColEdited run in list order. If an "M6EXE" leaves m6LoginResult other
                ' than "0", the method logs out and returns at once. That skips later actions and
                ' the multi-selection check below.
                For Each oAcción As m6Acción In .AccionesColEdited
                    Dim Accion As String = oAcción.TipoAcción
                    Select Case Accion
                        Case "M6CT"
                            ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oAcción.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                Acció("LogOutToken")
                                _InColEdited = False
                                Exit Sub
                            End If
                    End Select
                Next

                ' In a multi-selection grid, editing the m6GridCheck column stores its value as
                ' m6GridCheck. It then executes the grid's LinkDBCheck parameter through
                ' ActualizarBDD. A login failure here logs out but does not stop the method.
                If .MultiSelección And Column.Name = "m6GridCheck" Then
                    _m6.Conexión.VariableSet("m6GridCheck", ColText, False)
                    _m6.Conexión.ActualizarBDD(.AParams(m6Grid2.eParámetros.LinkDBCheck))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then Acció("LogOutToken")
                End If
            End With
        ElseIf TypeOf sender Is m6Grid2Card Then
            ' The card grid publishes the same variables but has no AccionesColEdited loop; only
            ' the multi-selection check follows.
            With DirectCast(sender, m6Grid2Card)
                _m6.Conexión.VariableSet("m6ColGrid", Column.Name, False)
                _m6.Conexión.VariableSet("m6ColTextGrid", ColText, False)

                For Each ColumnC As System.Windows.Controls.UserControl In .Columns
                    If TypeOf ColumnC Is m6Check Then
                        With DirectCast(ColumnC, m6Check)
                            Dim sValor As String = DirectCast(sender, m6Grid2Card).Texto(.LinkDB)
                            If .VarSet Then VariableSetGlobal(.LinkDB, sValor, False)
                        End With
                    ElseIf TypeOf ColumnC Is m6Picture Then
                        With DirectCast(ColumnC, m6Picture)
                            If .VarSet Then
                                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                    VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                Else
                                    VariableSetGlobal(.LinkDB, "(Image)", False)
                                    _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                End If
                            End If
                        End With
                    ElseIf TypeOf ColumnC Is m6Text Then
                        With DirectCast(ColumnC, m6Text)
                            Dim sValor As String = DirectCast(sender, m6Grid2Card).Texto(.LinkDB)
                            If .Código Then
                                _m6.Conexión.VariableSet(.LinkDB, sValor, False)
                                VariableSetGlobal(.LinkDB, sValor, True)
                            ElseIf .VarSet Then
                                VariableSetGlobal(.LinkDB, sValor, False)
                            End If
                        End With
                    End If
                Next

                If .MultiSelección And Column.Name = "m6GridCheck" Then
                    _m6.Conexión.VariableSet("m6GridCheck", ColText, False)
                    _m6.Conexión.ActualizarBDD(.AParams(m6Grid2Card.eParámetros.LinkDBCheck))
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then Acció("LogOutToken")
                End If
            End With
        End If

        ' Normal exit: re-enables m6Grid_CódigoChanged.
        _InColEdited = False
    End Sub

    ''' <summary>
    ''' Records the clicked grid in _CnLink and its LinkDB in _CnLinkS, then runs AccionesClick.
    ''' Afterwards it opens a form, unless an "M6EXE" left m6LoginResult other than "0". In that
    ''' case the remaining actions are skipped and the user is logged out instead.
    ''' </summary>
    Private Sub m6Grid_DobleClick(sender As Object, button As System.Windows.Input.MouseButton)
        ' lObj False selects the logout path. lSPa False means the master-detail branch already
        ' handled the click, so the default option is not looked up.
        Dim lObj As Boolean = True
        Dim lSPa As Boolean = True

        If TypeOf sender Is m6Grid2 Then
            With DirectCast(sender, m6Grid2)
                _CnLink = sender
                _CnLinkS = .LinkDB

                For Each oAcción As m6Acción In .AccionesClick
                    Dim Accion As String = oAcción.TipoAcción
                    Select Case Accion
                        Case "M6CT"
                            ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oAcción.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                lObj = False
                                Exit For
                            End If
                    End Select
                Next

                If lObj Then
                    ' Only m6Grid2 checks for master-detail: the grid's GC.Tag must be a
                    ' MasterDetail. Its Form number picks the form to open.
                    If .IsMasterDetail AndAlso IsNothing((.GC).Tag) = False AndAlso TypeOf (.GC).Tag Is MasterDetail Then
                        Dim SPa As Integer = CType((.GC).Tag, MasterDetail).Form
                        ' A Form of 0 opens nothing, yet lSPa is still cleared, so no default
                        ' option opens either. A non-zero Form is opened with the type given by
                        ' LeerTipoForm.
                        If Not SPa = 0 Then Mdi.Opció(_m6.LeerTipoForm(SPa), SPa, True, "", 0, "", 0, "", False)
                        lSPa = False
                    End If

                    If lSPa Then
                        Dim coll As List(Of Opcion)
                        coll = _m6.Conexión.LeerFormOpciones(.LinkForm)
                        Dim op As Opcion
                        ' The default option is the first Opcion with Defecto True among the
                        ' options of .LinkForm. If none has it, Find returns Nothing and no form
                        ' opens.
                        op = coll.Find(Function(x) x.Defecto)
                        If Not IsNothing(op) Then
                            Mdi.Opció(op.TipoForm, op.Form, True, "", 0, "", 0, "", False)
                            ' _CT is cleared only when a form was actually opened.
                            _CT = False
                        End If
                    End If
                Else
                    Acció("LogOutToken")
                End If
            End With
        ElseIf TypeOf sender Is m6Grid2Card Then
            ' The card grid skips the master-detail test and goes straight to the default option
            ' of its LinkForm.
            With DirectCast(sender, m6Grid2Card)
                _CnLink = sender
                _CnLinkS = .LinkDB

                For Each oAcción As m6Acción In .AccionesClick
                    Dim Accion As String = oAcción.TipoAcción
                    Select Case Accion
                        Case "M6CT"
                            ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oAcción.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                lObj = False
                                Exit For
                            End If
                    End Select
                Next

                If lObj Then
                    Dim coll As List(Of Opcion)
                    coll = _m6.Conexión.LeerFormOpciones(.LinkForm)
                    Dim op As Opcion
                    op = coll.Find(Function(x) x.Defecto)
                    If Not IsNothing(op) Then
                        Mdi.Opció(op.TipoForm, op.Form, True, "", 0, "", 0, "", False)
                        _CT = False
                    End If
                Else
                    Acció("LogOutToken")
                End If
            End With
        ElseIf TypeOf sender Is m6TGrid Then
            ' The tree grid follows the same sequence as the card grid.
            With DirectCast(sender, m6TGrid)
                _CnLink = sender
                _CnLinkS = .LinkDB

                For Each oAcción As m6Acción In .AccionesClick
                    Dim Accion As String = oAcción.TipoAcción
                    Select Case Accion
                        Case "M6CT"
                            ActualitzarControls(oAcción.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oAcción.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                lObj = False
                                Exit For
                            End If
                    End Select
                Next

                If lObj Then
                    Dim coll As List(Of Opcion)
                    coll = _m6.Conexión.LeerFormOpciones(.LinkForm)
                    Dim op As Opcion
                    op = coll.Find(Function(x) x.Defecto)
                    If Not IsNothing(op) Then
                        Mdi.Opció(op.TipoForm, op.Form, True, "", 0, "", 0, "", False)
                        _CT = False
                    End If
                Else
                    Acció("LogOutToken")
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Before any action runs, the target column's ID is stored under its panel's LinkDB and the
    ''' dropped element's ID under m6DropElement_ID. Only m6Grid2Card runs AccionesDrop, and only
    ''' "M6EXE" entries count there.
    ''' </summary>
    Private Sub m6Grid_Drop(sender As Object, de As m6DropElement)
        Dim Panel As m6DropPanel = de.Column.Panel
        _m6.Conexión.VariableSet(Panel.LinkDB, de.Column.ID, False)
        _m6.Conexión.VariableSet("m6DropElement_ID", de.ID, False)

        If TypeOf sender Is m6Grid2Card Then
            With DirectCast(sender, m6Grid2Card)
                For Each oAcción As m6Acción In .AccionesDrop
                    Dim Accion As String = oAcción.TipoAcción
                    Select Case Accion
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(oAcción.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                ' After a logout the loop stops, but the variable write, panel
                                ' reread and refresh below still run.
                                Call Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
            End With
        End If

        ' m6DropElement_ID is written again with third argument True before the target column is
        ' reread. The whole grid is then refreshed so it shows the moved element.
        _m6.Conexión.VariableSet("m6DropElement_ID", de.ID, True)
        LlegirColumnDropPanel(Panel, de.Column)
        m6Grid_Refresh(sender)
    End Sub

    ''' <summary>
    ''' Return triggers OK when that toolbar button is enabled, and otherwise behaves like a left
    ''' double click on the grid. Escape triggers Cancel only when that button is enabled. Any other
    ''' key goes to KeyData.
    ''' </summary>
    Private Sub m6Grid_KeyDown(sender As Object, oKey As System.Windows.Input.Key)
        Select Case oKey
            Case System.Windows.Input.Key.Return
                If Mdi.tbh.IsButtonEnabled("OK") Then
                    Acció("OK")
                Else
                    m6Grid_DobleClick(sender, System.Windows.Input.MouseButton.Left)
                End If
            Case System.Windows.Input.Key.Escape
                If Mdi.tbh.IsButtonEnabled("Cancel") Then Acció("Cancel")
            Case Else
                KeyData(sender, oKey)
        End Select
    End Sub

    ''' <summary>
    ''' Forwards the event to GravarLogPrintExport, putting the arguments in its order: object,
    ''' filter, then record count.
    ''' </summary>
    Private Sub m6Grid_PrintExport(sender As Object, sFilter As String, nRegs As Integer, sObjetoDB As String)
        GravarLogPrintExport(sObjetoDB, sFilter, nRegs)
    End Sub

    ''' <summary>
    ''' Saves CódigoDtg before reloading so PosicionarGrid can return to the same record. The reload
    ''' source is the ObjetoDB of the first "M6LEC" action in the form's actions. When there is
    ''' none, the grid is only repositioned.
    ''' </summary>
    Private Sub m6Grid_Refresh(sender As Object)
        If TypeOf sender Is m6Grid2 Then
            With DirectCast(sender, m6Grid2)
                Dim sCódigoDtg As String = .CódigoDtg

                Dim coll As List(Of Accion)
                coll = _m6.Conexión.LeerFormAcciones(.LinkForm)
                Dim oAccion As Accion
                oAccion = coll.Find(Function(x) x.Accion = "M6LEC")
                If Not IsNothing(oAccion) Then
                    Dim sObjetoDB As String = oAccion.ObjetoDB
                    'Si no estoy en un Master, trabajo con la table original del grid, sino con la table ligada
                    If .IsMasterDetail Then
                        ' A master-detail grid is given a whole dataset through DeSPaDataset and
                        ' assigned to .DS. Otherwise a single table is loaded into .Table.
                        .DS = _m6.Conexión.DeSPaDataset(sObjetoDB)
                    Else
                        .Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)
                    End If

                    ' On a login failure the method leaves before PosicionarGrid, so the grid is
                    ' not repositioned.
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Call Acció("LogOutToken")
                        Exit Sub
                    End If
                End If

                .PosicionarGrid(sCódigoDtg)
            End With
        ElseIf TypeOf sender Is m6Grid2Card Then
            With DirectCast(sender, m6Grid2Card)
                Dim sCódigoDtg As String = .CódigoDtg

                Dim coll As List(Of Accion)
                coll = _m6.Conexión.LeerFormAcciones(.LinkForm)
                Dim oAccion As Accion
                oAccion = coll.Find(Function(x) x.Accion = "M6LEC")
                If Not IsNothing(oAccion) Then
                    Dim sObjetoDB As String = oAccion.ObjetoDB
                    ' The card grid always loads a single table; it has no master-detail case.
                    .Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)

                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Call Acció("LogOutToken")
                        Exit Sub
                    End If
                End If

                .PosicionarGrid(sCódigoDtg)
            End With
        ElseIf TypeOf sender Is m6TGrid Then
            With DirectCast(sender, m6TGrid)
                Dim sCódigoDtg As String = .CódigoDtg

                Dim coll As List(Of Accion)
                coll = _m6.Conexión.LeerFormAcciones(.LinkForm)
                Dim oAccion As Accion
                oAccion = coll.Find(Function(x) x.Accion = "M6LEC")
                If Not IsNothing(oAccion) Then
                    Dim sObjetoDB As String = oAccion.ObjetoDB
                    ' The tree grid also stores the ObjetoDB name in Descripción before loading
                    ' its table.
                    .Descripción = sObjetoDB
                    .Table = _m6.Conexión.DeSPaTable(sObjetoDB, False)

                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                        Call Acció("LogOutToken")
                        Exit Sub
                    End If
                End If

                .PosicionarGrid(sCódigoDtg)
            End With
        End If
    End Sub

End Class
