' Drives a tree form. It loads rows from the M6LEA database object and turns each row's backslash
' path into a parent link, so the DevExpress tree list nests the rows. When a node is selected,
' its key, its path and any extra columns are published as connection variables and global
' variables. Load wires the selection, double-click, F5, right-drag and drop events, and Close
' removes the same handlers. Acció routes toolbar and link commands; the M6UPD and M6LEA commands
' reload the tree and reselect a node by its key.
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Dralefen.Datos
Imports System.IO

Partial Friend Class cFrmArbol
  Inherits cFrm

#Region "Declaración de variables"
  ''' <summary>
  ''' Set in Load from the inherited frm and cleared in Close, so every handler assumes it is not
  ''' Nothing between those two calls.
  ''' </summary>
  Private WithEvents _frm As frmArbol
  Private _m6 As Consulta

  ''' <summary>
  ''' Holds a double-click that arrived while a selection change was still being processed;
  ''' trw_CódigoChanged replays it once the new code is published.
  ''' </summary>
  Private _DblClick As MouseButtonEventArgs = Nothing
  ''' <summary>
  ''' True only while trw_CódigoChanged runs, which tells trw_DobleClick to defer the click instead
  ''' of acting on it.
  ''' </summary>
  Private _InCódigo As Boolean = False
  ''' <summary>
  ''' Name of column 0 of the source table, taken on each reload; the selected key is published
  ''' under this name.
  ''' </summary>
  Private _LinkDBCodi As String = ""
  ''' <summary>
  ''' Name of column 2 of the source table; the selected node's full path is published under this
  ''' name.
  ''' </summary>
  Private _LinkDBPath As String = ""
  ''' <summary>
  ''' Option read from a numeric m6Opción column of the selected row; _OpciónSet says whether the
  ''' current row supplied one, and ActivarFrm reapplies it.
  ''' </summary>
  Private _Opción As Integer = 0
  Private _OpciónSet As Boolean = False
  ''' <summary>
  ''' Re-entrancy guard, so a selection change raised while variables are being published does not
  ''' publish again.
  ''' </summary>
  Private _PreventChange As Boolean = False
  ''' <summary>
  ''' PNG bytes of the form's image, used as the node image for any row without its own.
  ''' </summary>
  Private _bPunto As Byte()
  Private _SelectedRow As DataRowView
  Private ReadOnly _DragRow As DataRowView

#End Region

#Region "Eventos de la clase"
  ''' <summary>
  ''' El formulario ha recibido el foco
  ''' </summary>
  ''' <remarks>08/05/2019 15:45:49</remarks>
  Private Sub _frm_GotFocus(sender As Object, e As RoutedEventArgs) Handles _frm.GotFocus
    If Not IsNothing(Multiform) Then
      If Not Multiform._InReleer Then
        Multiform.Frm_Activado(Me)
      End If
    End If
  End Sub

  ''' <summary>
  '''  El código ha sido cambiado en el tree.
  ''' </summary>
  ''' <remarks>30/04/2019 18:46:48</remarks>
  Private Sub trw_CódigoChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs)
    Dim sCódigo As String = ""
    Dim lChanged As Boolean = False
    ' The new selection is kept so that the right-drag in trw_MouseMove can read its key,
    ' description and image.
    _SelectedRow = e.NewItem

    ' Reset on every selection, so an option from the previously selected row is never reapplied.
    _OpciónSet = False
    _InCódigo = True
    If Not IsNothing(_SelectedRow) Then
      If Not _PreventChange Then
        _PreventChange = True
        Try
          Dim oTable As DataTable = _SelectedRow.DataView.Table
          Dim sPath As String = _SelectedRow("_PathEntero")
          sCódigo = _SelectedRow("_Key")
          _m6.Conexión.VariableSet(_LinkDBCodi, sCódigo, False)
          _m6.Conexión.VariableSet(_LinkDBPath, sPath, False)
          ' VariableSetGlobal is called with True and then with False for each value; only the
          ' results of the False calls feed lChanged, which decides whether Código_Changed runs.
          VariableSetGlobal(_LinkDBCodi, sCódigo, True)
          VariableSetGlobal(_LinkDBPath, sPath, True)
          lChanged = VariableSetGlobal(_LinkDBCodi, sCódigo, False)
          lChanged = lChanged Or VariableSetGlobal(_LinkDBPath, sPath, False)
          ' Posem els valors que tenim de la resta de columnes
          If oTable.Columns.Count > 5 Then
            For i As Integer = 5 To oTable.Columns.Count - 1
              Dim sColumnName As String = oTable.Columns(i).ColumnName
              Dim sValor As String
              ' A null cell is published as an empty string, so the variable is still overwritten
              ' rather than keeping the previous row's value.
              If IsDBNull(_SelectedRow(i)) Then
                sValor = ""
              Else
                sValor = _SelectedRow(i)
              End If
              If sColumnName = "m6Opción" Then
                If IsNumeric(sValor) Then
                  _OpciónSet = True
                  _Opción = sValor
                End If
              Else
                If Not IsNothing(Multiform) Then _m6.Conexión.VariableSet(sColumnName, sValor, False)
                lChanged = lChanged Or VariableSetGlobal(sColumnName, sValor, False)
              End If
            Next
          End If
        Catch ex As Exception
        End Try
      End If

      Codi = sCódigo
      Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo & " " & Codi
      ' An empty key leaves the form undefined; any other key puts it in read state.
      EstatForm = IIf(String.IsNullOrEmpty(sCódigo), eEstatForm.NoDefinit, eEstatForm.Llegir)

      If _OpciónSet Then OpcióSet(Me, _Opción)
      If lChanged Then Código_Changed(Me)
      ' Cleared before the replay below, otherwise trw_DobleClick would store the click again
      ' instead of running it.
      _InCódigo = False

      If Not IsNothing(_DblClick) Then
        trw_DobleClick(_frm.trw, _DblClick)
      End If
      _PreventChange = False
    End If
  End Sub

  ''' <summary>
  ''' Un doble clic sobre el Tree o un botón
  ''' </summary>
  ''' <param name="e">Parámetros extendidos.</param>
  ''' <remarks>12/05/2018 10:48:17</remarks>
  Private Sub trw_DobleClick(sender As Object, e As MouseButtonEventArgs)
    Dim obj As TreeListControl = sender
    ' The element under the pointer is what decides whether the click lands on a row or on the
    ' tree's chrome.
    Dim tag = obj.InputHitTest(e.GetPosition(obj))

    ' Stored first, so a click that arrives during a selection change survives until
    ' trw_CódigoChanged replays it.
    _DblClick = e
    ' Miramos que no se haga el click en el separador de columnas o al abrir o cerrar el árbol
    If Not _InCódigo Then
      _DblClick = Nothing
      If Not IsNothing(tag) Then
        ' Clicks whose hit element is a scrollbar chrome or a bare Grid are ignored.
        If tag.ToString <> "Microsoft.Windows.Themes.ScrollChrome" And tag.ToString <> "System.Windows.Controls.Grid" Then
          ' A right double-click closes the form, and any other button runs the default option.
          ' _DblClick is cleared whenever the click is processed here.
          If e.ChangedButton = MouseButton.Right Then
            Mdi.TancarForm()
          Else
            Mdi.OpcióDefecte()
          End If
          _DblClick = Nothing
        End If
      End If
    End If
  End Sub

  Private Sub trw_DragOver(sender As Object, e As DragEventArgs)
    Dim oPict As New m6Picture
    ' Only an m6Picture payload is accepted; anything else shows no drop effect.
    oPict = e.Data.GetData(oPict.GetType)
    If IsNothing(oPict) Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Exit Sub
    End If
    Dim sTag As String = oPict.Tag
    ' The tag has the form key·effect·description, and its middle field becomes the effect. For
    ' example, "K1·2·Desc" gives 2, which is DragDropEffects.Move, the value trw_MouseMove always
    ' sends.
    e.Effects = sTag.Split("·"c)(1)
    e.Handled = True
  End Sub

  ''' <summary>
  ''' A drop on a node selects that node, which publishes its code and path, and puts the key
  ''' of the dragged element (the first field of its tag) in m6DropId before the update runs.
  ''' </summary>
  Private Sub trw_Drop(sender As Object, e As DragEventArgs)
    Dim oPict As New m6Picture
    oPict = e.Data.GetData(oPict.GetType)
    If IsNothing(oPict) Then Exit Sub
    ' A negative row handle means the drop did not land on a row, so nothing is selected or
    ' updated.
    Dim iRow As Integer = _frm.view.CalcHitInfo(CType(e.OriginalSource, DependencyObject)).RowHandle
    If iRow < 0 Then Exit Sub
    e.Handled = True
    ' Setting SelectedItem raises trw_CódigoChanged, which publishes the target's code and path
    ' that the M6UPD update then reads.
    _frm.trw.SelectedItem = _frm.trw.GetRow(iRow)
    _m6.Conexión.M6Global.VariableSet("m6DropId", CStr(oPict.Tag).Split("·"c)(0))
    Acció("M6UPD")
  End Sub

  ''' <summary>
  ''' Attached to PreviewKeyDown, so F5 is caught before the tree list handles the key itself.
  ''' </summary>
  Private Sub trw_KeyDown(sender As Object, e As KeyEventArgs)
    Select Case e.Key
      Case Key.F5
        e.Handled = True
        Mdi.OpcióDefecte()
    End Select
  End Sub

  Private Sub trw_MouseMove(sender As Object, e As MouseEventArgs)
    If e.RightButton = MouseButtonState.Pressed Then
      If Not IsNothing(_SelectedRow) Then
        Dim oStream As New MemoryStream
        Dim oPict As New m6Picture

        ' Column 3 is _Imagen; when it is null the drag carries an empty stream.
        If Not IsDBNull(_SelectedRow(3)) Then
          Dim bImagen() As Byte = _SelectedRow(3)
          oStream = New MemoryStream(bImagen)
        End If

        oPict.Tamaño = 32
        ' Builds the key·2·description tag that trw_DragOver and trw_Drop split on the middle dot.
        oPict.DoDrag(DbToStrng(_SelectedRow(0)) & "·" & 2 & "·" & DbToStrng(_SelectedRow(1)), oStream)
      End If
    End If
  End Sub

#End Region

#Region "Métodos de la clase"
  ''' <summary>
  ''' Realiza una operativa, ya general, ya propia del formulario
  ''' </summary>
  ''' <param name="s">Operativa a realizar</param>
  ''' <remarks></remarks>
  Friend Overrides Sub Acció(s As String)
    Select Case s
      Case "Expandir"
        If Mdi.tbh.IsButtonEnabled(s) Then
          Dim sCodi As String
          ' Codi is saved and restored around the expand, and the caption is rewritten, so both
          ' show the code that was current before the nodes were expanded.
          sCodi = Codi
          ExpandAll()
          Codi = sCodi
          Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo & " " & Codi
        End If
      Case "Contraer"
        If Mdi.tbh.IsButtonEnabled(s) Then
          Dim sCodi As String
          sCodi = Codi
          ContractAll()
          Codi = sCodi
          Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo & " " & Codi
        End If
      Case "Cerrar"
        Mdi.TancarForm()
      Case "M6UPD"
        ' The dropped key is read before the update and reload, and the tree is then repositioned
        ' on it.
        Dim sCodi As String = _m6.Conexión.M6Global.VariableGet("m6DropId")
        _m6.Conexión.ActualizarBDD(_m6.Conexión.ObjetoDB("M6UPD"))
        Mostrar(_m6.Conexión.ObjetoDB("M6LEA"))
        Posicionar(sCodi)
      Case "M6LEA", "M6LNK"
        ' The reload reselects the node whose key is stored in the global variable named by
        ' _LinkDBCodi, which is the last key that trw_CódigoChanged published.
        Dim sCodigo As String = _m6.Conexión.M6Global.VariableGet(_LinkDBCodi)
        Mostrar(_m6.Conexión.ObjetoDB("M6LEA"))
        Posicionar(sCodigo)
      Case Else
        If Mdi.tbh.IsButtonEnabled(s) Then
          ' Compound commands are read by field position with TreuVar; field 1 picks the
          ' sub-command.
          Select Case TreuVar(s, 1)
            Case "Aplicación"
              Aplicación = TreuVar(s, 2)
              _m6.Conexión.M6Global.VariableSet("m6Aplicación", Aplicación)
              Mdi.Logos()
              Mdi.Colores()
            Case "Execute"
              Dim oInfo As New System.Diagnostics.ProcessStartInfo
              Try
                oInfo.FileName = TreuVar(s, 2)
                oInfo.UseShellExecute = True
                oInfo.Arguments = TreuVar(s, 3)
                oInfo.WindowStyle = ProcessWindowStyle.Normal
                oInfo.ErrorDialog = True
                Process.Start(oInfo)
              Catch ex As Exception
                MsgBox(ex.Message)
              End Try
            Case "M6EXE"
              Dim sObjetoDB = TreuVar(s, 2)
              ' A name starting with "(" skips the database update and goes straight to the link
              ' action. Otherwise the link action runs only when ActualizarBDD does not return -1.
              If sObjetoDB.StartsWith("(") Then
                AcciónEnlace(s)
              ElseIf _m6.Conexión.ActualizarBDD(sObjetoDB) = -1 Then
              Else
                AcciónEnlace(s)
              End If
            Case "M6LNK"
              Dim sLink As String = TreuVar(s, 2)
              ' The link is a chain of form numbers separated by "^". For example, "12^34^" opens
              ' form 12 and passes "M6LNK·34^" on to it. A link with no "^" opens nothing.
              Dim iPos As Integer = sLink.IndexOf("^")
              Dim TipoForm = " "c
              ' The open form is closed before the link is followed whenever Mdi.BtnMotor is set,
              ' even when the chain then opens nothing.
              If Not IsNothing(Mdi.BtnMotor) Then Mdi.TancarForm()
              Do While iPos <> -1
                Dim iForm As Integer
                iForm = CInt(sLink.Substring(0, iPos))
                TipoForm = _m6.LeerTipoForm(iForm)
                sLink = sLink.Substring(iPos + 1)
                iPos = sLink.IndexOf("^")
                ' When link variables exist, the form, global and link variables are copied by
                ' value, replaced by _VariablesM6LNK while the target form opens, and then
                ' restored, so the link's values do not leak into this form.
                If _VariablesM6LNK.Count > 0 Then
                  Dim oAuxVarsM6 As New List(Of m6Variables)
                  Dim oAuxVars As New List(Of m6Variables)
                  Dim oAuxVarsLnk As New List(Of m6Variables)
                  If IsNothing(Multiform) Then
                    For Each oVariable As m6Variables In Variables
                      oAuxVarsM6.Add(New m6Variables(oVariable.Variable, oVariable.Valor))
                    Next
                  Else
                    For Each oVariable As m6Variables In Multiform.Variables
                      oAuxVarsM6.Add(New m6Variables(oVariable.Variable, oVariable.Valor))
                    Next
                  End If
                  For Each oVariable As m6Variables In _m6.Conexión.M6Global.Variables
                    oAuxVars.Add(New m6Variables(oVariable.Variable, oVariable.Valor))
                  Next
                  For Each oVariable As m6Variables In _m6.Conexión.M6Global.VariablesLink
                    oAuxVarsLnk.Add(New m6Variables(oVariable.Variable, oVariable.Valor))
                  Next
                  VariablesReset(_VariablesM6LNK)
                  Mdi.Opció(TipoForm, iForm, True, IIf(String.IsNullOrEmpty(sLink), "", "M6LNK·" & sLink))
                  VariablesReset(oAuxVarsM6, oAuxVarsLnk)
                  _m6.Conexión.M6Global.VariablesReset(oAuxVars)
                Else
                  Mdi.Opció(TipoForm, iForm, True, IIf(String.IsNullOrEmpty(sLink), "", "M6LNK·" & sLink))
                End If
                ' Only the first form of the chain is opened here; the rest of the chain travels
                ' inside the argument passed to Mdi.Opció.
                Exit Do
              Loop
          End Select
        End If
    End Select
  End Sub

  Private Sub AcciónEnlace(s As String)
    ' Field 3 is the link action. The value "3" means the action is read from the output of the
    ' stored procedure named in field 5, and any failure there is treated as "0", meaning no
    ' action.
    Dim sLinkAction As String = TreuVar(s, 3)
    If sLinkAction = "3" Then
      Try
        sLinkAction = _m6.Conexión.ObtenerOutputSP(TreuVar(s, 5))
      Catch ex As Exception
        sLinkAction = "0"
      End Try
    End If
    Select Case sLinkAction
      Case "0"
      Case "1"
        Acció("Cerrar")
      Case "2"
        Dim iForm As Integer = TreuVar(s, 4)
        ' A form number of zero or less reloads this tree instead of opening a form.
        If iForm > 0 Then
          Mdi.Opció(_m6.LeerTipoForm(iForm), iForm, True)
        Else
          Acció("M6LEA")
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Obre el form
  ''' </summary>
  ''' <remarks>08/05/2018 18:08:40</remarks>
  Protected Overrides Sub ActivarFrm()
    ' Clears m6ControlLink each time the form is activated, then reapplies the stored option of
    ' the current row.
    VariableSetGlobal("m6ControlLink", "", False)
    Mdi.IsWindow(False)
    If _OpciónSet Then OpcióSet(Me, _Opción)
    ' The "Pin" state set here is paired with "PinOff" in DesactivarFrm, and both apply only
    ' inside a Multiform.
    If Not IsNothing(Multiform) Then _frm.bt.Tipo = "Pin"
  End Sub

  ''' <summary>
  ''' Deixa permès tancar el form
  ''' </summary>
  ''' <remarks></remarks>
  Friend Overrides Function CanCloseFrm() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Tanca el form
  ''' </summary>
  ''' <remarks></remarks>
  Friend Overrides Function Close() As Boolean
    With _frm.trw
      ' Removes exactly the handlers that Load added, so a closed form no longer reacts to tree
      ' events.
      RemoveHandler .SelectedItemChanged, AddressOf trw_CódigoChanged
      RemoveHandler .MouseDoubleClick, AddressOf trw_DobleClick
      RemoveHandler .MouseMove, AddressOf trw_MouseMove
      RemoveHandler .PreviewKeyDown, AddressOf trw_KeyDown
      RemoveHandler .DragOver, AddressOf trw_DragOver
    End With
    RemoveHandler _frm.view.Drop, AddressOf trw_Drop
    ' The close action, when one is configured, runs before the form references are cleared.
    If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)
    GC.SuppressFinalize(_frm.trw)
    GC.Collect()
    frm = Nothing
    _frm = Nothing
    Return True
  End Function

  Private Sub ContractAll()
    Dim oItem As Object = _frm.trw.SelectedItem
    _frm.view.CollapseAllNodes()
    ' Row handle 0 is the first row, so after collapsing, the first level under it stays visible,
    ' and the previous selection is then scrolled into view.
    _frm.view.ExpandNode(0)
    _frm.view.ScrollIntoView(oItem)
  End Sub

  ''' <summary>
  ''' Inactiva el formulario
  ''' </summary>
  ''' <remarks></remarks>
  Friend Overrides Sub DesactivarFrm()
    If Not IsNothing(Multiform) Then _frm.bt.Tipo = "PinOff"
  End Sub

  Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
  End Sub

  Private Sub ExpandAll()
    _frm.view.ExpandAllNodes()
    _frm.view.ScrollIntoView(_frm.trw.SelectedItem)
  End Sub

  Private Function FirstNode(nodx As TreeViewItem) As TreeViewItem
    Dim oRet As TreeViewItem = Nothing
    ' Returns Nothing when the node has no children.
    If nodx.Items.Count > 0 Then
      oRet = nodx.Items(0)
    End If
    Return oRet
  End Function

  Private Function IgualarCodi() As String
    ' A value stored for this form's Handle takes precedence, then the unscoped global value, and
    ' finally Mdi.Codi when both are empty.
    Dim sVarCodi As String = _m6.Conexión.M6Global.VariableGet(_LinkDBCodi, Handle.ToString)
    Dim sRet As String

    If String.IsNullOrEmpty(sVarCodi) Then
      sVarCodi = _m6.Conexión.M6Global.VariableGet(_LinkDBCodi)
    End If
    _m6.Conexión.VariableSet(_LinkDBCodi, sVarCodi, False)
    sRet = IIf(String.IsNullOrEmpty(sVarCodi), Mdi.Codi, sVarCodi)
    Return sRet
  End Function

  ''' <summary>
  ''' Entra al form
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub Load()
    Dim oEncoder As New PngBitmapEncoder

    _frm = frm
    _m6 = New Consulta(Connexió)
    ' The form's image is encoded once as PNG, and this must happen before Mostrar, which uses it
    ' for rows without an image.
    oEncoder.Frames.Add(BitmapFrame.Create(_frm.img.Source))
    Using ms As New MemoryStream
      oEncoder.Save(ms)
      _bPunto = ms.ToArray
    End Using

    If Not IsNothing(Multiform) Then
      _frm.Multiform = Multiform
      _frm.panTitle.Visibility = Visibility.Visible
      _frm.lbl.Content = Connexió.DatosForm.Form.Titulo
    End If

    With _frm.trw
      ' The handlers are attached before Mostrar, so the first Posicionar already publishes the
      ' selected code.
      AddHandler .SelectedItemChanged, AddressOf trw_CódigoChanged
      AddHandler .MouseDoubleClick, AddressOf trw_DobleClick
      AddHandler .MouseMove, AddressOf trw_MouseMove
      AddHandler .PreviewKeyDown, AddressOf trw_KeyDown
      AddHandler .DragOver, AddressOf trw_DragOver
    End With

    AddHandler _frm.view.Drop, AddressOf trw_Drop

    Labels = True
    Activar()
    _frm.view.AllowDrop = _HasDrop
    Mostrar(_m6.Conexión.ObjetoDB("M6LEA"))
  End Sub

  ''' <summary>
  ''' Muestra el contenido del Arbol
  ''' </summary>
  ''' <param name="sObjetoDb"></param>
  ''' <remarks></remarks>
  Private Sub Mostrar(sObjetoDb As String)
    Dim oTable = _m6.Conexión.DeSPaTable(sObjetoDb)
    Dim oDest As New DataTable
    Dim sCodiActual As String = ""

    With oDest.Columns
      .Add(New DataColumn("_Key", Type.GetType("System.String")))
      .Add(New DataColumn("_Descripcion", Type.GetType("System.String")))
      .Add(New DataColumn("_Parent", Type.GetType("System.String")))
      .Add(New DataColumn("_Imagen", Type.GetType("System.Byte[]")))
      .Add(New DataColumn("_PathEntero", Type.GetType("System.String")))
      ' The source layout is key, description, path, optional image, then extra columns. Each
      ' extra column keeps its name and type and is shifted one place right, behind _PathEntero.
      If oTable.Columns.Count > 4 Then
        For i As Integer = 4 To oTable.Columns.Count - 1
          .Add(New DataColumn(oTable.Columns(i).ColumnName, oTable.Columns(i).DataType))
        Next
      End If
    End With

    ' The variable names come from the source column names, so they can change with each M6LEA
    ' reload.
    _LinkDBCodi = oTable.Columns(0).ColumnName
    _LinkDBPath = oTable.Columns(2).ColumnName
    sCodiActual = IgualarCodi()

    For Each oRow As DataRow In oTable.Rows
      Dim oNewRow As DataRow = oDest.NewRow
      oNewRow(0) = CType(oRow(0), String)
      oNewRow(1) = CType(oRow(1), String)
      ' The parent is the path minus its last segment, and the full path is the tree key, so the
      ' nesting follows the paths. For example, "A\B" hangs under the row whose path is "A".
      oNewRow(2) = Padre(CType(oRow(2), String))
      oNewRow(4) = oRow(2)
      ' A source without a column 3, or with a null value in it, gets the default image in
      ' _Imagen.
      If oTable.Columns.Count > 3 Then
        If IsDBNull(oRow(3)) Then
          oNewRow(3) = _bPunto
        Else
          oNewRow(3) = oRow(3)
        End If
      Else
        oNewRow(3) = _bPunto
      End If
      If oTable.Columns.Count > 4 Then
        For i As Integer = 4 To oTable.Columns.Count - 1
          oNewRow(i + 1) = oRow(i)
        Next
      End If
      oDest.Rows.Add(oNewRow)
    Next

    With _frm.trw
      .ShowLoadingPanel = True
      .BeginInit()
      .ItemsSource = oDest.DefaultView
      .View.ParentFieldName = "_Parent"
      .View.ImageFieldName = "_Imagen"
      ' The key is the full path, not _Key, so two rows may share a _Key as long as their paths
      ' differ.
      .View.KeyFieldName = "_PathEntero"
      .View.ShowNodeImages = True
      .View.ShowColumnHeaders = False
      .View.ShowHorizontalLines = False
      .View.ShowVerticalLines = False
      .View.ShowIndicator = False
      .View.AutoWidth = True
      .EndInit()
      .SortBy("_Descripcion")
      ' Ocultamos las columnas que no deseemos mostrar.
      For Each oColumn As TreeListColumn In .Columns
        ' Only the description is shown; the remaining columns are kept for the variables that
        ' trw_CódigoChanged publishes.
        If oColumn.FieldName <> "_Descripcion" Then oColumn.Visible = False
      Next
      ExpandAll()
      .ShowLoadingPanel = False
    End With

    oTable.Dispose()
    _frm.panPanel.Visibility = Visibility.Visible
    ' Expands all nodes and then collapses them again, leaving only the first level open before
    ' the current code is reselected.
    ContractAll()
    Posicionar(sCodiActual)
  End Sub

  Private Shared Function Padre(sPath As String) As String
    Dim sRet As String = ""

    ' A path without a backslash gives an empty parent, which makes the row a root.
    If sPath.Contains("\") Then
      sRet = sPath.Substring(0, sPath.LastIndexOf("\"c))
    End If

    Return sRet
  End Function

  Private Sub Posicionar(sCódigo As String)
    Try
      With _frm.trw
        Dim iRow As Integer = .FindRowByValue("_Key", sCódigo)
        ' A key that is not found falls back to the first row, and any error, such as one raised
        ' on an empty tree, is ignored.
        If iRow < 0 Then iRow = 0
        .SelectedItem = .GetRow(iRow)
        _frm.view.FocusedRowHandle = iRow
      End With
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Realiza una operativa, ya general, ya propia del formulario
  ''' </summary>
  ''' <param name="lOn">El estado de las opciones</param>
  ''' <remarks></remarks>
  Friend Overrides Sub Rule(lOn As Boolean)
  End Sub
#End Region

End Class
