Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Form of kind "F": several forms shown at once, each in its own cells of the grid pan of
''' frmMultiform. The forms and their places come from DatosForm.MultiForms. Each child form keeps
''' its own controller, with Multiform pointing back here, so the children share this form's
''' variables, and the child that takes the focus becomes the active one.
''' </summary>
Friend Class cFrmMultiform
    Inherits cFrm

    Private _frm As frmMultiform
    ' The child forms in the order of DatosForm.MultiForms, and the layout of each one. The main
    ' window looks a child's handle up in _Frms.
    Friend ReadOnly _Frms As New List(Of cFrm)
    Private ReadOnly _Splitters As New List(Of Splitter)
    Private _FrmActiu As cFrm = Nothing

    ''' <summary>
    ''' True while Releer reloads the children. Their GotFocus then does not change the active form.
    ''' </summary>
    Friend _InReleer As Boolean = False
    ''' <summary>
    ''' Depth of the reloads in progress. While it is not 0, the children's grids do not take focus.
    ''' </summary>
    Friend _Releyendo As Integer = 0
    ''' <summary>
    ''' Result of the last M6INS or M6UPD that a child ran. A child whose field checks fail sets it
    ''' False, which stops an action passed to the children.
    ''' </summary>
    Friend _ComprovarCamps As Boolean = True

    ''' <summary>
    ''' "Cerrar" closes the multiform. Any other action goes to each child in turn, and stops after
    ''' the child whose M6INS or M6UPD failed.
    ''' </summary>
    Friend Overrides Sub Acció(ByVal sAcció As String)
        Select Case sAcció
            Case "Cerrar"
                Mdi.TancarForm()
            Case ""
            Case Else
                _ComprovarCamps = True
                For Each cn As cFrm In _Frms.ToList
                    cn.Acció(sAcció)
                    If Not _ComprovarCamps Then Exit For
                Next
        End Select
    End Sub
    ''' <summary>
    ''' On its return the multiform gives the active state back to the child that last had it.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()
        Mdi.IsWindow(False)
        If Not IsNothing(_FrmActiu) Then _FrmActiu.Activar()
    End Sub
    ''' <summary>
    ''' Makes the child whose title is sTítulo the active form. The child's title button passes the
    ''' text of its label, which holds the form's title.
    ''' </summary>
    Friend Sub ActivarFrmXTítulo(ByVal sTítulo As String)
        Dim cn As cFrm = _Frms.Find(Function(f) f.Título = sTítulo)
        If Not IsNothing(cn) Then Frm_Activado(cn)
    End Sub
    ''' <summary>
    ''' Reloads every child.
    ''' </summary>
    Friend Sub Actualizar()
        Releer(Nothing)
    End Sub
    ''' <summary>
    ''' Reloads the children that show form nForm.
    ''' </summary>
    Friend Sub Actualizar(ByVal nForm As Integer)
        For Each cn As cFrm In _Frms.Where(Function(f) f.Form = nForm).ToList
            Rellegir(cn)
        Next
    End Sub
    ''' <summary>
    ''' Takes out of the grid and closes the children that an earlier option added, the ones opened
    ''' from another child. This form's own children and cnx, the child that asks, stay.
    ''' </summary>
    Friend Sub BorrarControls(ByVal cnx As cFrm)
        For i As Integer = _Frms.Count - 1 To 0 Step -1
            If _Frms(i).HandleOrigen = Handle OrElse _Frms(i) Is cnx Then Continue For
            With _frm.pan
                .Children.Remove(_Frms(i).frm)
                If Not IsNothing(_Splitters(i).VSplit) Then .Children.Remove(_Splitters(i).VSplit)
                If Not IsNothing(_Splitters(i).HSplit) Then .Children.Remove(_Splitters(i).HSplit)
            End With
            If _Frms(i) Is _FrmActiu Then _FrmActiu = Nothing
            _Frms(i).Close()
            _Frms.RemoveAt(i)
            _Splitters.RemoveAt(i)
        Next
    End Sub
    Friend Overrides Function CanCloseFrm() As Boolean
        For Each cn As cFrm In _Frms
            If Not cn.CanCloseFrm() Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Closes only when every child closes. The children that closed are taken out, so a later call
    ''' tries only the rest.
    ''' </summary>
    Friend Overrides Function Close() As Boolean
        For Each cn As cFrm In _Frms.ToList
            If Not cn.Close() Then Return False
            _Frms.Remove(cn)
        Next
        If Not String.IsNullOrEmpty(_AccióCLS) Then Connexió.ActualizarBDD(_AccióCLS)
        frm = Nothing
        _frm = Nothing
        Return True
    End Function
    Friend Overrides Sub DesactivarFrm()
        If Not IsNothing(_FrmActiu) Then _FrmActiu.DesactivarFrm()
    End Sub
    Friend Overrides Sub EstatWF(Optional ByVal lActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' Widens the child that shows form nForm to nCols columns. Its vertical splitter follows its
    ''' new right edge.
    ''' </summary>
    Friend Sub ExpandCols(ByVal nForm As Integer, ByVal nCols As Integer)
        Dim i As Integer = _Splitters.FindIndex(Function(f) f.Form = nForm)
        If i = -1 Then Exit Sub
        With _Splitters(i)
            .Cols = Math.Max(1, nCols)
            Grid.SetColumnSpan(_Frms(i).frm, .Cols)
            If Not IsNothing(.VSplit) Then Grid.SetColumn(.VSplit, Grid.GetColumn(_Frms(i).frm) + .Cols - 1)
            If Not IsNothing(.HSplit) Then Grid.SetColumnSpan(.HSplit, .Cols)
        End With
    End Sub
    ''' <summary>
    ''' Makes the child that shows form nForm nRows rows high. Its horizontal splitter follows its
    ''' new bottom edge.
    ''' </summary>
    Friend Sub ExpandRows(ByVal nForm As Integer, ByVal nRows As Integer)
        Dim i As Integer = _Splitters.FindIndex(Function(f) f.Form = nForm)
        If i = -1 Then Exit Sub
        With _Splitters(i)
            .Rows = Math.Max(1, nRows)
            Grid.SetRowSpan(_Frms(i).frm, .Rows)
            If Not IsNothing(.HSplit) Then Grid.SetRow(.HSplit, Grid.GetRow(_Frms(i).frm) + .Rows - 1)
            If Not IsNothing(.VSplit) Then Grid.SetRowSpan(.VSplit, .Rows)
        End With
    End Sub
    ''' <summary>
    ''' Called when a child takes the focus or has just loaded. The child that was active shows its
    ''' title button as unpinned, and cn becomes the form the toolbar acts on.
    ''' </summary>
    Friend Sub Frm_Activado(ByVal cn As cFrm)
        If cn Is _FrmActiu AndAlso cn Is Mdi.ActiveMdiChild Then Exit Sub
        If Not IsNothing(_FrmActiu) AndAlso _FrmActiu IsNot cn Then _FrmActiu.DesactivarFrm()
        _FrmActiu = cn
        If cn IsNot Mdi.ActiveMdiChild Then cn.Activar()
    End Sub
    Protected Overrides Sub Load()
        _frm = CType(frm, frmMultiform)
        LlegirControls(Me, Form)
        ' The first child starts as the active form.
        If _Frms.Count > 0 Then Frm_Activado(_Frms(0))
        Activar()
    End Sub
    ''' <summary>
    ''' Adds to the grid the children from the MultiForms of form nForm, each opened from cn. The
    ''' grid grows to as many rows and columns as the furthest child reaches. A child with VSplit
    ''' gets a splitter on its right edge, and one with HSplit a splitter on its bottom edge.
    ''' </summary>
    Friend Sub LlegirControls(ByVal cn As cFrm, ByVal nForm As Integer)
        Dim cnx As m6ConexiónDB = Connexió
        Dim nRows As Integer = 0, nCols As Integer = 0

        ' The option of another form is read on a connection of its own, so this form's definition
        ' stays as it is.
        If nForm <> Form Then
            cnx = New m6ConexiónDB(Connexió.M6Global, False)
            cnx.LeerForm(nForm)
        End If
        For Each mf As Datos.Datos.MultiForm In cnx.DatosForm.MultiForms
            nRows = Math.Max(nRows, mf.Fila + Math.Max(1, mf.Filas))
            nCols = Math.Max(nCols, mf.Columna + Math.Max(1, mf.Columnas))
        Next
        With _frm.pan
            For i As Integer = .RowDefinitions.Count + 1 To nRows
                .RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
            Next
            For i As Integer = .ColumnDefinitions.Count + 1 To nCols
                .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            Next
        End With

        For Each mf As Datos.Datos.MultiForm In cnx.DatosForm.MultiForms
            Dim oFrm As cFrm = Mdi.NouFrm(mf.TipoForm)
            Dim oSplit As New Splitter With {.Form = mf.Form, .Cols = Math.Max(1, mf.Columnas), .Rows = Math.Max(1, mf.Filas)}

            oFrm.Connexió = New m6ConexiónDB(Connexió.M6Global, False)
            oFrm.Handle = Mdi._MdiHandle
            Mdi._MdiHandle += 1
            oFrm.HandleOrigen = cn.Handle
            oFrm.Mdi = Mdi
            ' Tipus goes before Form, which reads the form at once for kind "?", and builds frm.
            oFrm.Tipus = mf.TipoForm
            oFrm.Form = mf.Form
            oFrm.Multiform = Me
            oFrm.VariablesReset(Variables)

            Grid.SetRow(oFrm.frm, mf.Fila)
            Grid.SetColumn(oFrm.frm, mf.Columna)
            Grid.SetRowSpan(oFrm.frm, oSplit.Rows)
            Grid.SetColumnSpan(oFrm.frm, oSplit.Cols)
            _frm.pan.Children.Add(oFrm.frm)

            If mf.VSplit Then
                oSplit.VSplit = New GridSplitter With {.Width = 5, .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Stretch, .Background = Brushes.Transparent}
                Grid.SetRow(oSplit.VSplit, mf.Fila)
                Grid.SetColumn(oSplit.VSplit, mf.Columna + oSplit.Cols - 1)
                Grid.SetRowSpan(oSplit.VSplit, oSplit.Rows)
                _frm.pan.Children.Add(oSplit.VSplit)
            End If
            If mf.HSplit Then
                oSplit.HSplit = New GridSplitter With {.Height = 5, .HorizontalAlignment = HorizontalAlignment.Stretch, .VerticalAlignment = VerticalAlignment.Bottom, .Background = Brushes.Transparent}
                Grid.SetRow(oSplit.HSplit, mf.Fila + oSplit.Rows - 1)
                Grid.SetColumn(oSplit.HSplit, mf.Columna)
                Grid.SetColumnSpan(oSplit.HSplit, oSplit.Cols)
                _frm.pan.Children.Add(oSplit.HSplit)
            End If

            _Frms.Add(oFrm)
            _Splitters.Add(oSplit)
            oFrm.Show(True)
        Next
    End Sub
    ''' <summary>
    ''' Reloads the children after a global variable of cnx changed, cnx itself excepted. A reload
    ''' started while another runs is dropped, so the children's own changes do not start a chain.
    ''' </summary>
    Friend Sub Releer(ByVal cnx As cFrm)
        If _InReleer Then Exit Sub
        _InReleer = True
        For Each cn As cFrm In _Frms.ToList
            If cn IsNot cnx Then Rellegir(cn)
        Next
        _InReleer = False
    End Sub
    ''' <summary>
    ''' Runs "M6LNK" on the child. The kinds whose Acció reads on it read their data again; a KPIs
    ''' screen only returns its grid to the current code, and dashboard, OLAP and report screens do
    ''' not read again.
    ''' </summary>
    Private Sub Rellegir(ByVal cn As cFrm)
        _Releyendo += 1
        cn.Acció("M6LNK")
        _Releyendo -= 1
    End Sub
    Friend Overrides Sub Rule(ByVal lOn As Boolean)
        For Each cn As cFrm In _Frms
            cn.Rule(lOn)
        Next
    End Sub
End Class
