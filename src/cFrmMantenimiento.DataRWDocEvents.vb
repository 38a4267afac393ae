' Handles the events raised by the form's record grids (m6DataRW), document fields (m6Doc),
' drawing fields (m6Draw), drop panels and edit-grid buttons. Each handler first publishes values
' as connection variables, such as "m6AcciónData", a control's LinkDB value or its image. It then
' runs the actions configured on the control. "M6CT" refreshes controls through
' ActualitzarControls, "M6EXE" runs ActualizarBDD, and link actions open another form through
' Mdi.Opció after storing the source in _CnLink/_CnLinkS. After database calls the global
' "m6LoginResult" is checked, and anything but "0" calls Acció("LogOutToken"). Row states 4, 8 and
' 16 are handled as insert, delete and update.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Threading

Imports DevExpress.Mvvm
Imports DevExpress.Data
Imports DevExpress.Xpf.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports System.Windows.Threading

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Funció TEXT"


#End Region
#Region "Gestió Esdeveniments"
    ''' <summary>
    ''' Dispatches an m6DataRW toolbar button by its action name. "Afegir" and "Borrar" set
    ''' m6AcciónData and run the linked form's M6CTI or M6CTD action. "OK" validates the rows and
    ''' writes each changed one. "Cancel" reloads the table. Any other name only moves focus.
    ''' </summary>
    Private Sub m6DataRW_ButtonClick(sender As Object, sAcción As String)

        Dim DataRW As m6DataRW = sender
        Dim DT As DataTable = DataRW.Table
        Dim sDT As String = DT.TableName
        ' accDB holds the actions defined for the grid's linked form; each branch looks up its
        ' action by code and does nothing more when that code is absent.
        Dim accDB As List(Of Datos.Datos.Accion) = _m6.Conexión.LeerFormAcciones(DataRW.LinkForm)
        Dim lOk As Boolean = True
        Mdi.tbMissage.Text = ""
        Select Case sAcción
            Case "Afegir"
                Dim nAcc As Datos.Datos.Accion = accDB.Find(Function(x) x.Accion = "M6CTI")
                _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                If Not IsNothing(nAcc) Then
                    DataRW.Data.Focus()
                    ActualitzarControls(nAcc.ObjetoDB, DataRW)
                    ' Setting the variable again after ActualitzarControls leaves it at "INSERT"
                    ' whatever the refresh wrote meanwhile.
                    _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                End If
            Case "Borrar"
                Dim nAcc As Datos.Datos.Accion = accDB.Find(Function(x) x.Accion = "M6CTD")
                _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                If Not IsNothing(nAcc) Then
                    DataRW.Data.Focus()
                    ActualitzarControls(nAcc.ObjetoDB, DataRW)
                    _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                End If

            Case "OK"

                ' ComprovarCamps returns a message; an empty result means every field passed. The
                ' message is shown in the MDI status text in either case.
                Dim sMT As String = DataRW.ComprovarCamps
                lOk = True
                Mdi.tbMissage.Text = sMT
                If String.IsNullOrEmpty(sMT) Then
                    _m6.Conexión.VariableSet("m6AcciónData", "OK")
                    ' The grid is disabled while rows are written and is enabled again only after
                    ' every write succeeds.
                    DataRW.Grid.IsEnabled = False
                    For Each Dr As DataRow In DT.Rows
                        Dim iDo As Integer = 2
                        ' m6DataRWEstado holds the row's pending state; a null state counts as 2,
                        ' and state 2 is skipped, so only rows in state 4, 8 or 16 reach the
                        ' database.
                        If Not IsDBNull(Dr("m6DataRWEstado")) Then iDo = Dr("m6DataRWEstado")
                        If iDo <> 2 Then
                            ' codiData stays -1 when no matching action exists, which later blocks
                            ' the document writes for that row.
                            Dim codiData As Integer = -1
                            ' S'actualitza la BDD
                            EstablirVarsDataR(DataRW, Dr, iDo)
                            Select Case iDo
                                Case 4
                                    Dim nAcc As Datos.Datos.Accion = accDB.Find(Function(x) x.Accion = "M6INS")
                                    If Not IsNothing(nAcc) Then
                                        codiData = _m6.Conexión.ActualizarBDD(nAcc.ObjetoDB)
                                        ' The result of the write is read from the global
                                        ' m6LoginResult, not from the returned code.
                                        lOk = (_m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0")
                                    End If
                                Case 8
                                    Dim nAcc As Datos.Datos.Accion = accDB.Find(Function(x) x.Accion = "M6DEL")
                                    If Not IsNothing(nAcc) Then
                                        codiData = _m6.Conexión.ActualizarBDD(nAcc.ObjetoDB)
                                        lOk = (_m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0")
                                    End If
                                Case 16
                                    Dim nAcc As Datos.Datos.Accion = accDB.Find(Function(x) x.Accion = "M6UPD")
                                    If Not IsNothing(nAcc) Then
                                        codiData = _m6.Conexión.ActualizarBDD(nAcc.ObjetoDB)
                                        lOk = (_m6.Conexión.M6Global.VariableGet("m6LoginResult") = "0")
                                    End If
                            End Select
                            If lOk Then
                                ' Documents are written only for insert or update rows whose call
                                ' returned 0 or more, and only when _DocsData is set. Example: an
                                ' insert returning 57 calls IgualarCodiData(DataRW, 57) before the
                                ' documents are written, while a return of 0 writes them without
                                ' that call.
                                If iDo <> 8 And codiData >= 0 And _DocsData Then
                                    For Each Con As Control In DataRW.Columns
                                        Dim Doc As m6Doc = TryCast(Con, m6Doc)
                                        If Not IsNothing(Doc) Then
                                            If codiData > 0 Then IgualarCodiData(DataRW, codiData)
                                            For Each N As Document In Doc.Documents
                                                If Not String.IsNullOrEmpty(Doc.LinkDB) Then
                                                    ' For each document, its name goes to LinkDB & "$",
                                                    ' the placeholder "(Image)" goes to LinkDB and its
                                                    ' bytes go through ImageSet. The document's
                                                    ' LinkDBUpd parameter then runs as the update.
                                                    _m6.Conexión.VariableSet(Doc.LinkDB & "$", N.Name)
                                                    _m6.Conexión.VariableSet(Doc.LinkDB, "(Image)")
                                                    _m6.Conexión.ImageSet(Doc.LinkDB, N.nz)
                                                End If
                                                _m6.Conexión.ActualizarBDD(Doc(m6Doc.eParámetros.LinkDBUpd))
                                            Next
                                        End If
                                    Next
                                End If
                            Else
                                ' The first failed write stops the row loop, so later rows are not
                                ' written.
                                Acció("LogOutToken")
                                Exit For
                            End If
                        End If
                    Next
                    ' On failure the reload is skipped, so the grid keeps its edited rows and
                    ' stays disabled.
                    If Not lOk Then Exit Select
                    DataRW.Grid.IsEnabled = True
                    _m6.Conexión.VariableSet("m6AcciónData", "DONE")
                    m6DataRW_Activated(DataRW)
                    DataRW.Grid.CódigoDtg = ""
                    ' The table is read again by name, replacing the edited one, before
                    ' CancelarData runs.
                    DataRW.Table = _m6.Conexión.DeSPaTable(sDT, False)
                    DataRW.CancelarData()
                    If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
                    ' m6LoginResult is checked again after the reload, since DeSPaTable may have
                    ' changed it.
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit Sub
                    End If
                Else
                    ' On a validation failure no row is touched; the message stays in the status
                    ' text.
                    Beep()
                End If
            Case "Cancel"
                _m6.Conexión.VariableSet("m6AcciónData", "CANCEL")
                DataRW.Grid.CódigoDtg = ""
                DataRW.Table = _m6.Conexión.DeSPaTable(sDT, False)
                DataRW.CancelarData()
                If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
                If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                    Acció("LogOutToken")
                    Exit Sub
                End If
            Case Else
                If Not IsNothing(cnDefTPV) Then cnDefTPV.Focus()
        End Select
        ' The grid's click actions run after every branch, including a failed OK, except where a
        ' logout has already returned from the method.
        For Each Acc As m6Acción In DataRW.AccionesClick
            Dim sTA As String = Acc.TipoAcción
            Select Case sTA
                Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, Nothing)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Runs the grid's "changed" actions; only "M6CT" is acted on, and the code and state arguments
    ''' are not used.
    ''' </summary>
    Private Sub m6DataRW_CódigoChanged(sender As Object, sCódigo As String, nEstatData As Integer)

        Dim DataRW As m6DataRW = sender
        For Each Acc As m6Acción In DataRW.AccionesChanged
            Dim sTA As String = Acc.TipoAcción
            Select Case sTA
                Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, Nothing)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' On a double click, focus moves to cnDefTPV when it exists and otherwise stays on the grid.
    ''' Then the click actions run, and the linked form's default option opens, with this grid
    ''' recorded as the link source.
    ''' </summary>
    Private Sub m6DataRW_DobleClick(sender As Object, button As System.Windows.Input.MouseButton)

        Dim DataRW As m6DataRW = sender
        If IsNothing(cnDefTPV) Then
            DataRW.Focus()
        Else
            cnDefTPV.Focus()
        End If
        With DataRW
            For Each Acc As m6Acción In .AccionesClick
                Dim sTA As String = Acc.TipoAcción
                Select Case sTA
                    Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, Nothing)
                End Select
            Next
            Dim oLc As List(Of Datos.Datos.Opcion) = _m6.Conexión.LeerFormOpciones(.LinkForm)
            ' The first option flagged Defecto is taken; when there is none, no form opens.
            Dim oP As Datos.Datos.Opcion = oLc.Find(Function(x) x.Defecto)
            If Not IsNothing(oP) Then
                ' _CnLink and _CnLinkS are set before Mdi.Opció so they already hold the source
                ' when the other form opens; _CT is cleared afterwards.
                _CnLink = DataRW
                _CnLinkS = DataRW.LinkDB
                Mdi.Opció(oP.TipoForm, oP.Form)
                _CT = False
            End If
        End With
    End Sub
    ''' <summary>
    ''' Maps the grid's state to m6AcciónData: 8 is "DELETE", 4 is "INSERT" and 16 is "UPDATE". Any
    ''' other value, for example 2, clears it to "". Nothing happens while _m6 is Nothing.
    ''' </summary>
    Private Sub m6DataRW_EstatData(sender As Object, nEstatData As Integer)

        If Not IsNothing(_m6) Then
            Select Case nEstatData
                Case 8
                    _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
                Case 4
                    _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
                Case 16
                    _m6.Conexión.VariableSet("m6AcciónData", "UPDATE")
                Case Else
                    _m6.Conexión.VariableSet("m6AcciónData", "")
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Keeps the form-level DataRW field on the focused grid and points the MDI print grid at it.
    ''' Losing focus clears the field but leaves GridPrinter unchanged.
    ''' </summary>
    Private Sub m6DataRW_Focused(sender As Object, lFocus As Boolean)

        If lFocus Then
            DataRW = sender
            Mdi.GridPrinter = DataRW.Grid
        Else
            DataRW = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Publishes the function name, its LinkDB and its result as variables before the grid's
    ''' function-end actions run, so those actions can read them.
    ''' </summary>
    Private Sub m6DataRW_FunciónEnd(sender As Object, sFunción As String, sLinkDB As String, nValor As Double)

        Dim DataRW As m6DataRW = sender
        _m6.Conexión.VariableSet("m6Función", sFunción)
        _m6.Conexión.VariableSet("m6Función_LinkDB", sLinkDB)
        _m6.Conexión.VariableSet("m6Función_Valor", nValor)
        With DataRW
            For Each Acc As m6Acción In .AccionesFunctionEnd
                Dim sTA As String = Acc.TipoAcción
                Select Case sTA
                    Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, Nothing)
                End Select
            Next
        End With
    End Sub
    Private Sub m6DataRW_KeyDown(sender As Object, e As KeyEventArgs)

        ' KeyData decides whether the key is consumed; a False result lets the grid handle it too.
        e.Handled = KeyData(sender, e.Key)

    End Sub
    ''' <summary>
    ''' Before the scroll actions run, m6AcciónData is set from the row state with the same mapping
    ''' as m6DataRW_EstatData. "M6EXE" actions stop at the first one that leaves m6LoginResult other
    ''' than "0".
    ''' </summary>
    Private Sub m6DataRW_Scroll(sender As Object, sCódigo As String, nEstatData As Integer)

        Dim DataRW As m6DataRW = sender
        Select Case nEstatData
            Case 4 : _m6.Conexión.VariableSet("m6AcciónData", "INSERT")
            Case 16 : _m6.Conexión.VariableSet("m6AcciónData", "UPDATE")
            Case 8 : _m6.Conexión.VariableSet("m6AcciónData", "DELETE")
            Case Else : _m6.Conexión.VariableSet("m6AcciónData", "")
        End Select
        For Each Acc As m6Acción In DataRW.AccionesScroll
            Dim sTA As String = Acc.TipoAcción
            Select Case sTA
                Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, Nothing)
                Case "M6EXE"
                    _m6.Conexión.ActualizarBDD(Acc.ObjetoAcción)
                    If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                        Acció("LogOutToken")
                        Exit For
                    End If
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Runs only the "M6CT" actions attached to the scrolled event.
    ''' </summary>
    Private Sub m6DataRW_Scrolled(sender As Object)

        Dim DataRW As m6DataRW = sender
        For Each Acc As m6Acción In DataRW.AccionesScrolled
            Dim sTA As String = Acc.TipoAcción
            Select Case sTA
                Case "M6CT"
                    ActualitzarControls(Acc.ObjetoAcción, Nothing)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Publishes a changed drawing as "(Image)" plus its bytes on the form connection. When VarSet
    ''' is on, it also publishes them to the global store.
    ''' </summary>
    Private Sub m6Draw_Changed(sender As Object)

        Dim Draw As m6Draw = sender
        Dim iD As Integer = 0
        With Draw
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, "(Image)")
                _m6.Conexión.ImageSet(.LinkDB, .Imagen)
                If .VarSet Then
                    VariableSetGlobal(.LinkDB, "(Image)")
                    _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                End If
            End If
        End With
        If iD Then Código_Changed(Me)

    End Sub
    ''' <summary>
    ''' Marks the owning grid row as updated (16) unless m6AcciónData is "OK" or "CANCEL", or the
    ''' grid is only displaying data. It then publishes the document name and image and runs the
    ''' changed actions with the grid as context.
    ''' </summary>
    Private Sub m6Doc_Changed(sender As Object)

        Dim Doc As m6Doc = sender
        With Doc
            If Not IsNothing(.DataRW) Then
                Select Case _m6.Conexión.VariableGet("m6AcciónData")
                    Case "OK", "CANCEL"
                    Case Else
                        ' While an OK or CANCEL is in progress the row state is left as it is.
                        If Not .DataRW.Mostrant Then .DataRW.EstatData = 16
                End Select
            End If
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB & "$", .Documento)
                _m6.Conexión.VariableSet(.LinkDB, "(Image)")
                _m6.Conexión.ImageSet(.LinkDB, .Imagen)
                For Each Acc As m6Acción In .AccionesChanged
                    Dim sTA As String = Acc.TipoAcción
                    Select Case sTA
                        Case "M6CT" : ActualitzarControls(Acc.ObjetoAcción, .DataRW)
                    End Select
                Next
                ' The document name is copied into the linked text control, the one bound to LinkDB
                ' plus "$" and so named as the document with "ç". It is looked up among
                ' the form's controls when the document is not in a grid, and among the grid's own
                ' controls otherwise. The cast fails if that control is not an m6Text.
                If IsNothing(Doc.DataRW) Then
                    If _m6cns.Exists(Function(x) x.Name = Doc.Name & "ç") Then
                        With DirectCast(_m6cns.First(Function(x) x.Name = Doc.Name & "ç"), m6Text)
                            .Texto = Doc.Documento
                        End With
                    End If
                Else
                    If Doc.DataRW._m6cns.Exists(Function(x) x.Name = Doc.Name & "ç") Then
                        With DirectCast(Doc.DataRW._m6cns.First(Function(x) x.Name = Doc.Name & "ç"), m6Text)
                            .Texto = Doc.Documento
                        End With
                    End If
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' Stores the clicked document in _DocEnCurs and publishes m6Doc_ReadOnly as 1 for a right
    ''' click or 0 otherwise. It runs the click actions, loads the content if needed, and then opens
    ''' the document read-only or under a lock.
    ''' </summary>
    Private Sub m6Doc_Click(sender As Object, button As System.Windows.Input.MouseButton)

        _DocEnCurs = sender
        VariableSetGlobal("m6Doc_ReadOnly", IIf(button = MouseButton.Right, 1, 0))
        With _DocEnCurs
            Dim lGr As Boolean = False
            For Each Acc As m6Acción In .AccionesClick
                Dim sTA As String = Acc.TipoAcción
                Select Case sTA
                    Case "M6CT"
                        ActualitzarControls(Acc.ObjetoAcción, Nothing)
                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(Acc.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next
            ' The content is fetched only when a document name exists but no image is loaded,
            ' using the LinkDBSel parameter; a Nothing result leaves Imagen empty, so nothing
            ' opens.
            If IsNothing(.Imagen) And Not String.IsNullOrEmpty(.Documento) Then
                Dim oBL As Byte() = _m6.Conexión.ObtenerOutputImageSP(_DocEnCurs(m6Doc.eParámetros.LinkDBSel))
                If IsNothing(oBL) Then
                    .Imagen = Nothing
                Else
                    .Imagen = New MemoryStream(oBL)
                End If
            End If
            If Not IsNothing(.Imagen) Then
                If IsNothing(.DataRW) Then
                    ' Outside a grid, the document opens read-only when the form is in read or
                    ' undefined mode, on a right click, or when the document type is read-only.
                    ' Inside a grid, only the last two cases apply.
                    If EstatForm = eEstatForm.Llegir Or EstatForm = eEstatForm.NoDefinit _
                   Or (button = MouseButton.Right) Or .TipoDocRO Then
                        .Abrir(True)
                        Exit Sub
                    Else
                        ' Lock returns an empty string when the lock is granted. Otherwise its
                        ' text is shown under the "IsOpen" title and the document is not opened.
                        ' The lock is released in m6Doc_Close.
                        Dim sAva As String = _m6.Lock(True, "m6Doc", .Documento)
                        If String.IsNullOrEmpty(sAva) Then
                            .Abrir()
                        Else
                            MsgBox(sAva, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _m6.Conexión.M6Global.LeerMensaje("IsOpen"))
                        End If
                    End If
                Else
                    If (button = MouseButton.Right) Or .TipoDocRO Then
                        .Abrir(True)
                        Exit Sub
                    Else
                        Dim sAva As String = _m6.Lock(True, "m6Doc", .Documento)
                        If String.IsNullOrEmpty(sAva) Then
                            .Abrir()
                        Else
                            MsgBox(sAva, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _m6.Conexión.M6Global.LeerMensaje("IsOpen"))
                        End If
                    End If
                End If
            End If
        End With

    End Sub
    Private Sub m6Doc_Close(sender As Object)

        Dim _Doc As m6Doc = sender
        ' Releases the lock taken in m6Doc_Click, keyed by the same document name.
        _m6.Lock(False, "m6Doc", _Doc.Documento)

    End Sub
    ''' <summary>
    ''' Works on _DocEnCurs, set by the last m6Doc_Click, rather than on sender. The message box
    ''' blocks until it is dismissed, and only then are the document saved and the grid data
    ''' resynced.
    ''' </summary>
    Private Sub m6Doc_Open(sender As Object)

        MsgBox(Mensajes.M_Doc(Idioma), MsgBoxStyle.OkOnly, _DocEnCurs.Documento)
        _DocEnCurs.Grabar()
        If Not IsNothing(_DocEnCurs.DataRW) Then _DocEnCurs.DataRW.IgualarData()
        ActivarFrm()
    End Sub
    ''' <summary>
    ''' Publishes the clicked element's column ID on LinkDB and its element ID, plus a global
    ''' variable when LinkElementClick names one. "M6LNK" actions then open the linked form, and the
    ''' element ID is cleared afterwards.
    ''' </summary>
    Private Sub m6DropPanel_Click(sender As Object, de As m6DropElement)

        Dim Dop As m6DropPanel = sender
        With Dop
            _m6.Conexión.VariableSet(.LinkDB, de.Column.ID)
            If Not IsNothing(de) Then
                _m6.Conexión.VariableSet("m6DropElement_ID", de.ID)
                If Not String.IsNullOrEmpty(Dop(m6DropPanel.eParámetros.LinkElementClick)) Then _
                    VariableSetGlobal(Dop(m6DropPanel.eParámetros.LinkElementClick), de.ID, True)
            End If
            Dim sTa As String
            For Each Acc As m6Acción In .AccionesClick
                sTa = Acc.TipoAcción
                Select Case sTa
                    Case "M6LNK"
                        _CnLink = Dop
                        _CnLinkS = Dop.LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm)
                        _CT = False
                End Select
            Next
            _m6.Conexión.VariableSet("m6DropElement_ID", Nothing, True)
        End With

    End Sub
    ''' <summary>
    ''' An element dropped on a column publishes the column ID, the element ID and an order equal to
    ''' the column's current element count. For example, a column holding 3 elements gives "3".
    ''' "M6EXE" actions then run, the temporary variables are cleared, and the column and grids are
    ''' read again.
    ''' </summary>
    Private Sub m6DropPanel_DropColumn(sender As Object, dc As m6DropColumn, de As m6DropElement)

        Dim DropP As m6DropPanel = sender
        With DropP
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, dc.ID)
                If Not IsNothing(de) Then
                    _m6.Conexión.VariableSet("m6DropElement_ID", de.ID)
                    _m6.Conexión.VariableSet("m6DropElement_Order", dc.Elements.Count.ToString)
                End If
                For Each Acc As m6Acción In .AccionesDrop
                    Select Case Acc.TipoAcción
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(Acc.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
                ' The element variables are cleared only when they were set, that is, when an
                ' element was dropped.
                If Not IsNothing(de) Then
                    _m6.Conexión.VariableSet("m6DropElement_ID", Nothing, True)
                    _m6.Conexión.VariableSet("m6DropElement_Order", Nothing, True)
                End If
                LlegirColumnDropPanel(DropP, dc)
                ActualitzarGridsDatas()
            End If
        End With

    End Sub
    ''' <summary>
    ''' An element dropped on another element takes the target's position in its column as its
    ''' order. Only the target column is read again afterwards; the grids are not refreshed here.
    ''' </summary>
    Private Sub m6DropPanel_DropElement(sender As Object, deO As m6DropElement, deD As m6DropElement)

        Dim DropP As m6DropPanel = sender
        With DropP
            If Not String.IsNullOrEmpty(.LinkDB) Then
                Dim iO As Integer = deD.Column.Orden(deD)
                _m6.Conexión.VariableSet(.LinkDB, deD.Column.ID)
                _m6.Conexión.VariableSet("m6DropElement_ID", deO.ID)
                _m6.Conexión.VariableSet("m6DropElement_Order", iO)
                For Each Acc As m6Acción In .AccionesDrop
                    Select Case Acc.TipoAcción
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(Acc.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                                Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
                _m6.Conexión.VariableSet("m6DropElement_ID", Nothing, True)
                _m6.Conexión.VariableSet("m6DropElement_Order", Nothing, True)
                LlegirColumnDropPanel(DropP, deD.Column)
            End If
        End With

    End Sub
    ''' <summary>
    ''' Runs the "M6CT" actions of the column's control definition. When FormD is positive, it also
    ''' opens that form with this grid as link source, clearing _CnFocusCT first.
    ''' </summary>
    Private Sub m6EditGrid_ButtonClick(sender As Object, dc As m6DataColumn)

        Dim C As Datos.Datos.Control = dc.Control
        If C.AccionesControl.Count > 0 Then
            For Each Acc As Datos.Datos.ControlAccion In C.AccionesControl
                Select Case Acc.Accion
                    Case "M6CT" : ActualitzarControls(Acc.ObjetoDB, Nothing)
                End Select
            Next
        End If
        If C.FormD > 0 Then
            _CnFocusCT = Nothing
            _CnLink = sender
            _CnLinkS = C.LinkDB
            Mdi.Opció(_m6.LeerTipoForm(C.FormD), C.FormD)
            _CT = False
        End If

    End Sub
#End Region
End Class
