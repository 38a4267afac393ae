' Wraps a DevExpress GridControl (dtg) and its TableView (view) in a WPF user control with a
' toolbar, and turns toolbar clicks, keys and mouse hits on the grid into events for the host.
' Properties set up the grid and toolbar, and the Params setter does so from a "·"-separated flag
' string that the constructor first sets to a placeholder. The handlers share several fields.
' _CódigoDtg is refreshed by Código and sent with most events. _GC is the grid that last changed
' its current item. Independent toggle flags remember whether groups and detail rows are expanded.
' Most handlers call btSearch_Click before raising events so the search panel is reset first.
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

#Region "Propiedades"

    ''' <summary>
    ''' Setting True enlarges the grid for touch: the first setter of the first trigger of dtg's
    ''' first resource Style becomes 40, rows get a fixed height of 32, and the header panel gets a
    ''' minimum height of 40. Setting False changes nothing, so these sizes are not undone.
    ''' </summary>
    Public WriteOnly Property Táctil As Boolean
        Set(value As Boolean)
            If value Then
                ' Relies on the order of dtg's resources; it needs a Style with at least one
                ' trigger that has at least one setter.
                Dim s As Style = Me.dtg.Resources.Values(0)
                Dim st As Trigger = s.Triggers(0)
                Dim setter As Setter = st.Setters(0)
                setter.Value = 40.0

                Dim sRow As New Style
                sRow.Setters.Add(New Setter(FrameworkElement.HeightProperty, 32.0))
                view.RowStyle = sRow
                view.HeaderPanelMinHeight = 40

                Me.DataContext = Me
            End If
        End Set
    End Property

#Region "Properties visibles en el diseñador"
    ''' <summary>
    ''' Default indexed property: grid("Campo") gives the selected row's value in that column as
    ''' text, read through _GC, the grid set in dtg_CurrentItemChanged.
    ''' </summary>
    Default Public ReadOnly Property Texto(ByVal sLinkDB_value As String) As String
        Get
            ' Returns "" when there is no selected item or when _GC has no column with that name.
            If IsNothing(Me._GC.SelectedItem) Or IsNothing(_GC.Columns.GetColumnByName(sLinkDB_value)) Then Return ""
            Try
                ' DBNull and any failure, such as a selected item that is not a DataRowView, also
                ' give "".
                If IsDBNull(CType(Me._GC.SelectedItem, DataRowView)(sLinkDB_value)) Then
                    Return ""
                Else
                    Return CType(Me._GC.SelectedItem, DataRowView)(sLinkDB_value)
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed field at the given index of the split Params string, or "" when the
    ''' index is past the last field.
    ''' </summary>
    Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) <= Indice Then Return ""
            Return _AParams(Indice).Trim
        End Get
    End Property
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' Split gives one more field than there are separators, and each field keeps its
            ' surrounding spaces here; only AParams trims them.
            _AParams = value.Split("·")
            ' The constructor's placeholder leaves the view's defaults untouched, but _AParams is
            ' already filled, so AParams still works afterwards.
            If value = "m6Grid····················" Then Exit Property
            ' Any other value must have enough fields to reach the eParámetros indexes used below.
            ' The flags match only an exact untrimmed "S".
            view.AllowDragDrop = _AParams(eParámetros.DragDrop) = "S"
            ' "S" turns grouping off, but any other value never turns it back on, so a later
            ' Params value cannot undo an earlier one.
            If _AParams(eParámetros.NoGroup) = "S" Then
                chkGroups.Visibility = Visibility.Collapsed
                view.AllowGrouping = False
                view.ShowGroupPanel = False
            End If
            If _AParams(eParámetros.NoTotal) = "S" Then
                chkSumC.Visibility = Visibility.Collapsed
                view.AllowCountTotalSummary = False
            End If
        End Set
    End Property

    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            _LinkForm = value
            ' A LinkForm of 0 hides the link button. Any other value, negative ones included,
            ' shows it.
            btnLink.Visibility = IIf(value = 0, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property
    Public Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            ' The refresh button is shown only when automatic refresh is off.
            If value Then
                _AutoRefresh = True
                btnRefresh.Visibility = Visibility.Collapsed
            Else
                _AutoRefresh = False
                btnRefresh.Visibility = Visibility.Visible
            End If

        End Set
    End Property
    Public Property ShowToolbar As Boolean
        Get
            Return _ShowToolbar
        End Get
        Set(value As Boolean)
            ' The toolbar border and the built-in search panel are shown or hidden together.
            _ShowToolbar = value
            If _ShowToolbar Then
                bdr.Visibility = Visibility.Visible
                view.ShowSearchPanelMode = ShowSearchPanelMode.Always
            Else
                bdr.Visibility = Visibility.Collapsed
                view.ShowSearchPanelMode = ShowSearchPanelMode.Never
            End If
        End Set
    End Property
    Friend WriteOnly Property Conexión As m6ConexiónDB
        Set(value As m6ConexiónDB)
            _Conexión = value
        End Set
    End Property
    Public Property MultiSelección As Boolean
        Get
            Return _MultiSelección
        End Get
        Set(value As Boolean)
            _MultiSelección = value
        End Set
    End Property
    Public WriteOnly Property DocumentXML As String
        Set(value As String)
            _DocumentXML = value
        End Set
    End Property
    ''' <summary>
    ''' This is the view's row handle, not a row index. Handlers below treat values below 0 as no
    ''' focused data row.
    ''' </summary>
    Public ReadOnly Property Row As Integer
        Get
            Return view.FocusedRowHandle
        End Get
    End Property
    Public Property Encode As Integer
        Get
            Return _Encode
        End Get
        Set(value As Integer)
            ' Values outside 1–5 are stored as 0. For example, 7 gives 0 and 3 gives 3.
            If value < 1 Or value > 5 Then
                _Encode = 0
            Else
                _Encode = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the tooltip only while the button is visible.
    ''' </summary>
    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then Return btnTT.ToolTip.ToString
            Return ""
        End Get
        Set(value As String)
            ' Null or empty input is ignored, so this setter never hides the button once it has
            ' been shown.
            If String.IsNullOrEmpty(value) Then Exit Property
            btnTT.ToolTip = value
            btnTT.Visibility = Visibility.Visible
        End Set
    End Property

    Public Property IsMasterDetail As Boolean
        Get
            Return _IsMasterDetail
        End Get
        Set(value As Boolean)
            _IsMasterDetail = value
        End Set
    End Property
#End Region 'Properties visibles en el diseñador
#End Region 'Propiedades

#Region "Metodos"
    Private Sub btnAdjust_Button1_Click(sender As Object) Handles btnAdjust.Button1_Click
        BestFit()
    End Sub

    Private Sub btnExcel_Button1_Click(sender As Object) Handles btnExcel.Button1_Click
        ' ShowDialog returns a Nullable(Of Boolean), and Nothing or False skips the export.
        Dim sfd As New Microsoft.Win32.SaveFileDialog() With {.Filter = "Excel|*.xlsx", .DefaultExt = "xlsx"}
        If sfd.ShowDialog Then
            ' The host is told the filter, visible row count and table name before the file is
            ' written, so _Table must be set.
            RaiseEvent m6Grid_PrintExport(Me, dtg.FilterString, dtg.VisibleRowCount, _Table.TableName)
            view.ExportToXlsx(sfd.FileName)
        End If
    End Sub

    Private Sub btnFields_Button1_Click(sender As Object) Handles btnFields.Button1_Click
        view.IsColumnChooserVisible = Not view.IsColumnChooserVisible
    End Sub

    Private Sub btnLista_Button1_Click(sender As Object) Handles btnLista.Button1_Click
        gl.Visibility = Visibility.Visible
    End Sub

    Private Sub btnLink_Button1_Click(sender As Object) Handles btnLink.Button1_Click
        ' Código runs only if the code is empty. Because the field starts as "·", it is normally
        ' not empty.
        If String.IsNullOrEmpty(_CódigoDtg) Then Código()
        RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
        ' Sends the same pair of events as a double-click on a row, with the left button as the
        ' button.
        RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)
    End Sub

    Private Sub btnMD_Button1_Click(sender As Object) Handles btnMD.Button1_Click
        ' The first press expands the master row of each visible row. The next press collapses all
        ' of them except the focused row, which is expanded.
        If _DetailsExpanded = False Then
            For i As Integer = 0 To dtg.VisibleRowCount - 1
                Dim nRowHandle As Integer = dtg.GetRowHandleByVisibleIndex(i)
                dtg.ExpandMasterRow(nRowHandle)
            Next
        Else
            If view.FocusedRowHandle >= 0 Then dtg.ExpandMasterRow(view.FocusedRowHandle)
            For i As Integer = 0 To dtg.VisibleRowCount - 1
                Dim nRowHandle As Integer = dtg.GetRowHandleByVisibleIndex(i)
                If nRowHandle = view.FocusedRowHandle Then Continue For
                dtg.CollapseMasterRow(nRowHandle)
            Next
        End If
        ' The flag flips on every press, so the button alternates between expanding and
        ' collapsing.
        _DetailsExpanded = Not _DetailsExpanded
    End Sub

    Private Sub btnPrint_Button1_Click(sender As Object) Handles btnPrint.Button1_Click
        RaiseEvent m6Grid_PrintExport(Me, dtg.FilterString, dtg.VisibleRowCount, _Table.TableName)
        view.ShowPrintPreview(Me)
    End Sub

    Private Sub btnRefresh_Button1_Click(sender As Object) Handles btnRefresh.Button1_Click
        ' Clears grouping, sorting and filters before raising Refresh, so the host reloads into an
        ' unfiltered, unsorted grid; the saved-layout selection and name label are then cleared.
        With dtg
            .ClearGrouping()
            .ClearSorting()
            .ClearMRUFilter()
            .FilterString = ""
            RaiseEvent m6Grid_Refresh(Me)
            MakeFocus()
            gl.UnselectNode()
            txt.Text = ""
            txt.Visibility = Visibility.Collapsed
        End With
    End Sub

    Private Sub btnUpDown_Button1_Click(sender As Object) Handles btnUpDown.Button1_Click
        ' With groups present, it toggles between expanding and collapsing all groups. Without
        ' groups, it runs the same master-row toggle as btnMD. Both cases use _GroupsExpanded,
        ' which is separate from _DetailsExpanded.
        If dtg.GroupCount > 0 Then
            If _GroupsExpanded = True Then
                dtg.CollapseAllGroups()
            Else
                dtg.ExpandAllGroups()
            End If
            _GroupsExpanded = Not _GroupsExpanded
        Else
            If _GroupsExpanded = False Then
                For i As Integer = 0 To dtg.VisibleRowCount - 1
                    Dim nRowHandle As Integer = dtg.GetRowHandleByVisibleIndex(i)
                    dtg.ExpandMasterRow(nRowHandle)
                Next
            Else
                If view.FocusedRowHandle >= 0 Then dtg.ExpandMasterRow(view.FocusedRowHandle)
                For i As Integer = 0 To dtg.VisibleRowCount - 1
                    Dim nRowHandle As Integer = dtg.GetRowHandleByVisibleIndex(i)
                    If nRowHandle = view.FocusedRowHandle Then Continue For
                    dtg.CollapseMasterRow(nRowHandle)
                Next
            End If
            _GroupsExpanded = Not _GroupsExpanded
        End If
    End Sub

    ''' <summary>
    ''' Closes the incremental search panel and clears its text and the button content, which
    ''' dtg_StartSorting uses as a field-name suffix. Focus then returns to the grid.
    ''' </summary>
    Private Sub btSearch_Click(sender As Object, e As RoutedEventArgs) Handles btSearch.Click
        spSearch.Visibility = Visibility.Collapsed
        tbSearch.Text = ""
        btSearch.Content = ""
        dtg.Focus()
    End Sub

    Private Sub chkAll_Checked(sender As Object, e As RoutedEventArgs)
        ' While _InMostrar is set, check changes raise no event, so the host is not asked to
        ' update every row.
        If _InMostrar Then Exit Sub
        RaiseEvent m6Grid_UpdAll(Me, FiltroSQL, True)
    End Sub

    Private Sub chkAll_Unchecked(sender As Object, e As RoutedEventArgs)
        If _InMostrar Then Exit Sub
        RaiseEvent m6Grid_UpdAll(Me, FiltroSQL, False)
    End Sub

    Private Sub chkGroups_Checked(sender As Object, e As RoutedEventArgs) Handles chkGroups.Checked
        view.ShowGroupPanel = True
        ' Group footers appear only when both grouping and summaries are checked. chkSumC_Checked
        ' applies the same rule from the other side.
        view.ShowGroupFooters = chkSumC.IsChecked
        btnUpDown.Visibility = Visibility.Visible
    End Sub

    Private Sub chkGroups_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkGroups.Unchecked
        view.ShowGroupPanel = False
        view.ShowGroupFooters = False
        btnUpDown.Visibility = Visibility.Collapsed
    End Sub

    Private Sub chkSel_Checked(sender As Object, e As RoutedEventArgs) Handles chkSel.Checked
        ' Summaries count only selected rows. chkSel is enabled only while the total summary is
        ' shown.
        view.SummaryCalculationMode = GridSummaryCalculationMode.SelectedRows
    End Sub

    Private Sub chkSel_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSel.Unchecked
        view.SummaryCalculationMode = GridSummaryCalculationMode.AllRows
    End Sub

    Private Sub chkSumC_Checked(sender As Object, e As RoutedEventArgs) Handles chkSumC.Checked
        view.ShowTotalSummary = True
        view.ShowGroupFooters = chkGroups.IsChecked
        chkSel.IsEnabled = True
    End Sub
    Private Sub chkSumC_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSumC.Unchecked
        view.ShowTotalSummary = False
        view.ShowGroupFooters = False
        chkSel.IsEnabled = False
    End Sub
    Private Sub cmOpciones_CopiaCelda_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmOpciones_CopiaCelda.Click
        Dim o As Object = dtg.GetFocusedValue
        ' Nothing is copied when the focused cell has no value.
        If IsNothing(o) Then Exit Sub
        Clipboard.SetText(o.ToString)
    End Sub
    Private Sub dtg_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles dtg.CurrentItemChanged
        ' Ignores changes while _LTxt is set, and changes that reach dtg from a nested detail
        ' grid, where the sender differs from the original source.
        If _LTxt = True Or sender IsNot e.OriginalSource Then Exit Sub
        ' _GC becomes the grid the Texto property reads from.
        Me._GC = sender
        Me._GC.SelectedItem = e.NewItem
        ' Código runs unless the table has rows but no item is selected. This includes when no
        ' table is set or the table is empty.
        If IsNothing(_Table) Then
            Código()
        ElseIf _Table.Rows.Count = 0 Or Not IsNothing(_GC.SelectedItem) Then
            Código()
        End If
    End Sub

    Private Sub dtg_MasterRowExpanded(sender As Object, e As RowEventArgs) Handles dtg.MasterRowExpanded
        Try
            ' Sizes the columns of a detail grid as it opens. Any failure, such as a detail view
            ' that is not a TableView, is ignored.
            Dim d As GridControl = CType(sender, GridControl).GetDetail(e.RowHandle)
            Dim v As TableView = d.View
            v.BestFitColumns()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub dtg_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dtg.MouseDoubleClick
        ' Decides what was double-clicked from the type name of the hit element.
        Dim o As IInputElement = dtg.InputHitTest(e.GetPosition(dtg))
        If IsNothing(o) Then Exit Sub
        ' A cell editor or text block sends the current code.
        If o.ToString = "DevExpress.Xpf.Editors.InplaceBaseEdit" Or o.ToString = "System.Windows.Controls.TextBlock" Then
            btSearch_Click(btSearch, Nothing)
            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
        ElseIf o.ToString = "System.Windows.Controls.Border" AndAlso Not IsNothing(_Table) AndAlso _Table.Rows.Count = 0 Then
            btSearch_Click(btSearch, Nothing)
            RaiseEvent m6Grid_CódigoChanged(Me, "", False)
            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
        ElseIf o.ToString = "DevExpress.Xpf.Core.DXBorder" Then
            ' The row indicator's border sends the current code.
            If CType(o, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                btSearch_Click(btSearch, Nothing)
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
            End If
        ElseIf o.ToString = "System.Windows.Shapes.Path" AndAlso
            TypeOf CType(o, Shapes.Path).TemplatedParent Is Controls.ContentPresenter AndAlso
            CType(CType(o, Shapes.Path).TemplatedParent, Controls.ContentPresenter).Parent.ToString = "DevExpress.Xpf.Core.DXBorder" AndAlso
            CType(CType(CType(o, Shapes.Path).TemplatedParent, Controls.ContentPresenter).Parent, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
            ' A Path drawn inside the row indicator's ContentPresenter counts as a click on the
            ' indicator. Hits that match none of these cases raise nothing.
            btSearch_Click(btSearch, Nothing)
            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
        End If
    End Sub

    Private Sub dtg_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dtg.MouseDown
        Dim o As IInputElement = dtg.InputHitTest(e.GetPosition(dtg))
        If IsNothing(o) Then Exit Sub
        ' A single press on the row indicator already raises DobleClick with the button that was
        ' pressed. Cells need a real double-click.
        If o.ToString = "DevExpress.Xpf.Core.DXBorder" Then
            If CType(o, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                btSearch_Click(btSearch, Nothing)
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
            End If
        ElseIf o.ToString = "System.Windows.Shapes.Path" AndAlso
            TypeOf CType(o, Shapes.Path).TemplatedParent Is Controls.ContentPresenter AndAlso
            CType(CType(o, Shapes.Path).TemplatedParent, Controls.ContentPresenter).Parent.ToString = "DevExpress.Xpf.Core.DXBorder" AndAlso
            CType(CType(CType(o, Shapes.Path).TemplatedParent, Controls.ContentPresenter).Parent, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
            btSearch_Click(btSearch, Nothing)
            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
        End If
    End Sub
    Private Sub dtg_MouseMove(sender As Object, e As MouseEventArgs) Handles dtg.MouseMove
        ' A drag starts only while the right button is held and a code is set.
        If e.RightButton <> MouseButtonState.Pressed Or String.IsNullOrEmpty(_CódigoDtg) Then Exit Sub
        Dim iSize As Integer
        iSize = 32
        Dim p As New Dralefen.m6Picture() With {.Tamaño = iSize}
        ' "·" in the code is replaced by "|" because "·" separates the payload's fields. For
        ' example, code "A·B" sends "A|B·1·".
        p.DoDrag(_CódigoDtg.Replace("·", "|") & "·" & 1 & "·", Nothing)
    End Sub

    Private Sub dtg_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dtg.PreviewKeyDown
        ' Static, so it keeps the previous key between calls. Ctrl+A is detected as a Ctrl key
        ' event followed directly by A, not from the current modifier state, so Ctrl, Shift, A
        ' does not match.
        Static LastKeyDown As Key = Key.None
        Select Case e.Key
            Case Key.A
                If LastKeyDown = Key.RightCtrl Or LastKeyDown = Key.LeftCtrl Then
                    If IsNothing(_TextShow) Then Exit Select
                    e.Handled = True
                    ' Fills _TextShow with the selected row's value in its LinkDB column before
                    ' handing it to the host.
                    _TextShow.Texto = Texto(_TextShow.LinkDB)
                    RaiseEvent m6Grid_ShowText(Me, _TextShow)
                End If
            Case Key.F5
                ' F5 acts like a left double-click, and the search is reset after the events.
                e.Handled = True
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)
                btSearch_Click(btSearch, Nothing)
            Case Key.Return
                ' Return sends the code with True, unlike every other path, and then passes the
                ' key to the host.
                e.Handled = True
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                RaiseEvent m6Grid_KeyDown(Me, e.Key)
                btSearch_Click(btSearch, Nothing)
            ' Escape and Tab are passed on to the host but not marked handled, so the grid still
            ' processes them.
            Case Key.Escape, Key.Tab 'Forms
                RaiseEvent m6Grid_KeyDown(Me, e.Key)
        End Select
        ' Every key is recorded, including ones with no case above, so any key between Ctrl and A
        ' stops the Ctrl+A match.
        LastKeyDown = e.Key
    End Sub

    Private Sub dtg_StartSorting(sender As Object, e As RoutedEventArgs) Handles dtg.StartSorting
        ' Sorting adjusts the search start only while the search panel is open.
        If spSearch.Visibility <> Visibility.Visible Then Exit Sub
        For Each sortInfo As GridSortInfo In dtg.SortInfo
            ' Finds the sort column whose field name ends in "0" plus the search button's text.
            ' Ascending starts the search at row 0. Descending starts at the last visible row.
            If sortInfo.FieldName.EndsWith("0" & CStr(btSearch.Content)) Then
                If sortInfo.SortOrder = ListSortDirection.Ascending Then
                    _SearchHandle = 0
                    _SearchAscDesc = "A"
                Else
                    _SearchHandle = dtg.VisibleRowCount - 1
                    _SearchAscDesc = "D"
                End If
                ' Only the first matching sort column counts.
                Exit Sub
            End If
        Next
    End Sub

    Private Sub gl_m6List_Add(sender As Object, sNombre As String) Handles gl.m6List_Add
        Dim sLayout As String
        Using ms As New System.IO.MemoryStream()
            ' Saves the grid layout as text. A layout is saved under the given name only when the
            ' text is not empty.
            dtg.SaveLayoutToStream(ms)
            Using reader As New System.IO.StreamReader(ms)
                ' SaveLayoutToStream leaves the position at the end, so without this rewind
                ' ReadToEnd would return "".
                ms.Position = 0
                sLayout = reader.ReadToEnd
                If Not String.IsNullOrEmpty(sLayout) Then
                    txt.Text = sNombre
                    txt.Visibility = Visibility.Visible
                    ' The host gets the layout together with the filter and the group and summary
                    ' check states, which are needed to restore it.
                    RaiseEvent m6Grid_SaveLayout(Me, sNombre, sLayout, dtg.FilterString, chkGroups.IsChecked, chkSumC.IsChecked)
                End If
            End Using
        End Using
        ' Runs whether or not a layout was produced.
        gl.btnList.PerformClick(True)
    End Sub

    Private Sub gl_m6List_Click(sender As Object, node As m6ListElement) Handles gl.m6List_Click
        GlPerformClick(node)
    End Sub

    Private Sub gl_m6List_Close(sender As Object) Handles gl.m6List_Close
        ' Hidden keeps the list's layout space, unlike Collapsed.
        gl.Visibility = Visibility.Hidden
    End Sub

    Private Sub gl_m6List_Default(sender As Object, node As m6ListElement) Handles gl.m6List_Default
        ' Nothing is raised for a missing node, or for the _CYV, "Top10" and "Last10" entries.
        ' This holds for the exact text of each.
        If Not IsNothing(node) AndAlso (node.Text <> _CYV And node.Text <> "Top10" And node.Text <> "Last10") Then RaiseEvent m6Grid_DefaultLayout(Me, node)
        gl.btnList.PerformClick(True)
    End Sub


#End Region 'Metodos'

#Region "declaraciones"
    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesColEdited As New Collection
    Public AccionesScrolled As New Collection
    Public AccionesScroll As New Collection

    Private _Mostrar As Boolean = False
    Private _Scroll As Boolean = False
    Private _LTxt As Boolean = False
    Private _sfd As New Microsoft.Win32.SaveFileDialog
    Private _ofd As New Microsoft.Win32.OpenFileDialog
    Private _GCs As New List(Of GridControl)
    ''' <summary>
    ''' Starts as a lone separator rather than empty, so the empty-code checks in btnLink and
    ''' dtg_MouseMove let it through.
    ''' </summary>
    Private _CódigoDtg As String = "·"
    Private _Posicionant As Boolean = False
    Private _FileTxt As String = ""
    Private _Columns As New Collection

    Private _LinkDB As String = ""
    Private _LinkForm As Integer = 0
    Private _AutoRefresh As Boolean = True
    Private _MultiSelección As Boolean = False
    Private _DocumentXML As String = ""
    Private _SearchHandle As Integer = 0
    ''' <summary>
    ''' "A" or "D". dtg_StartSorting sets it together with _SearchHandle: "A" starts the search at
    ''' row 0, and "D" starts it at the last visible row.
    ''' </summary>
    Private _SearchAscDesc As Char = "A"
    ''' <summary>
    ''' 0 means no encoding was chosen in the valid 1–5 range.
    ''' </summary>
    Private _Encode As Integer = 0
    Private _InMostrar As Boolean = False
    ''' <summary>
    ''' Both toggles start False, so the first press of each button expands.
    ''' </summary>
    Private _GroupsExpanded As Boolean = False
    Private _DetailsExpanded As Boolean = False
    Private _IsMasterDetail As Boolean = False

    ''' <summary>
    ''' InitializeComponent must run first because the next lines and the Params setter use named
    ''' elements.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The timer interval comes from the FitGridMs setting, in milliseconds.
        _Tm.Interval = New TimeSpan(0, 0, 0, 0, My.Settings.FitGridMs)
        ' The placeholder fills _AParams before any host value arrives and hits the setter's early
        ' exit, so the view keeps its defaults.
        Params = "m6Grid····················"
        dtg.Tag = "Table"
    End Sub
#End Region 'declaraciones
End Class
