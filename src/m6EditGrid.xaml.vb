' Wraps a DevExpress grid bound to the DefaultView of a DataTable, so users can add, edit, delete
' and review rows while the host is told about changes through events. Mostrar rebuilds the grid
' columns from the m6DataColumn list, binds the table and then returns to the previously focused
' row code. A timer that Mostrar starts best-fits the columns once layout has run. The row code is
' the "·"-joined values of columns whose header ends in "#"; Código keeps it in _CódigoDtg, and
' PosicionarGrid and Filtrar use it to find rows again. Edits pass through InitNewRow defaults and
' the ValidateCell and ValidateRow checks, and Save raises m6Grid_RowChanged for each changed row
' before Mostrar rejects whatever changes remain.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid.LookUp

Public Class m6EditGrid

    ''' <summary>
    ''' Indices into the Params fields after Params is split on "·": Control is index 0, M6LEC 1,
    ''' M6INS 2, M6UPD 3 and M6DEL 4.
    ''' </summary>
    Enum eParámetros
        Control
        M6LEC
        M6INS
        M6UPD
        M6DEL
    End Enum
    ''' <summary>
    ''' Raised on a double click on a cell editor or the row indicator, on a single press on the row
    ''' indicator, on F5, and by the link button, which always passes Left.
    ''' </summary>
    Public Event m6Grid_DobleClick(sender As Object, button As System.Windows.Input.MouseButton)
    ''' <summary>
    ''' lCT is True when Código or PosicionarGrid report the code after focus moves, and False when
    ''' the mouse or F5 paths send the current code again just before m6Grid_DobleClick.
    ''' </summary>
    Public Event m6Grid_CódigoChanged(sender As Object, sCódigo As String, lCT As Boolean)
    ''' <summary>
    ''' lReCT is True when the event is raised for every column after the current row changes, and
    ''' False for cell edits and for M6VD validation.
    ''' </summary>
    Public Event m6Grid_ColChanged(sender As Object, Colummn As m6DataColumn, Value As Object, lReCT As Boolean)
    ''' <summary>
    ''' Save raises this once per added row, then per modified row, then per deleted row; the
    ''' handler gets the DataRow itself and can tell which case it is by its RowState.
    ''' </summary>
    Public Event m6Grid_RowChanged(sender As Object, dr As DataRow)
    Public Event m6Grid_ButtonCLick(sender As Object, Column As m6DataColumn)
    Public Event m6Grid_Refresh(sender As Object)

    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection

    ''' <summary>
    ''' Started at the end of Mostrar; Tick stops it, so it fires once per display, after FitGridMs
    ''' milliseconds, when the new columns have been laid out.
    ''' </summary>
    WithEvents _Tm As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' One settings instance is shared by every "Button" column, so the click handler finds the
    ''' clicked column through the cell DataContext and not through the settings.
    ''' </summary>
    WithEvents _btBt As New ButtonEditSettings With {.IsTextEditable = False}
    ''' <summary>
    ''' Shared by every "Documents" column, in the same way as _btBt.
    ''' </summary>
    WithEvents _btDoc As New ButtonEditSettings With {.IsTextEditable = False}
    ''' <summary>
    ''' Reused by every documents dialog; it is cleared and refilled each time a dialog opens.
    ''' </summary>
    WithEvents _lstDoc As New ListBox
    ''' <summary>
    ''' True only while a delete or an Escape cancel is running, so view_ValidateRow can return when
    ''' it gets no row.
    ''' </summary>
    Dim _Delete As Boolean = False
    ''' <summary>
    ''' Set by Mostrar so that the next Código raises m6Grid_CódigoChanged even when the code equals
    ''' the stored one.
    ''' </summary>
    Dim _Mostrar As Boolean = False
    ReadOnly _AutoRefresh As Boolean = True
    ''' <summary>
    ''' Grid column last reported by CurrentColumnChanged; SetColEdit switches its ReadOnly.
    ''' </summary>
    Dim _ColActual As GridColumn = Nothing
    ''' <summary>
    ''' Text appended to the name of a required column in row validation errors; it is read when the
    ''' control loads.
    ''' </summary>
    Dim _Obligat As String = ""
    ''' <summary>
    ''' Code of the focused row: the values of the "#" columns joined with "·". The starting value
    ''' "·" makes the first Mostrar call Código instead of PosicionarGrid.
    ''' </summary>
    Dim _CódigoDtg As String = "·"
    ''' <summary>
    ''' While True, Código raises no m6Grid_CódigoChanged and Abajo does not scroll; PosicionarGrid
    ''' sets it around its search.
    ''' </summary>
    Dim _Posicionant As Boolean = False
    Dim _Table As DataTable = Nothing
    ''' <summary>
    ''' Lookup tables for Combo, Grid and Documents columns; each one is found by using the
    ''' control's LinkDB as the table name.
    ''' </summary>
    Dim _TableAux As DataSet = Nothing
    ''' <summary>
    ''' Column definitions that Mostrar builds the grid from; InitNewRow, SetColEdit, SetEnabled and
    ''' SetValor also search it by LinkDB.
    ''' </summary>
    ReadOnly _Columns As New List(Of m6DataColumn)
    Dim _AParams() As String
    Dim _Params As String
    Dim _LinkDB As String = ""
    Dim _LinkForm As Integer = 0

    Dim _m6 As Mantenimiento = Nothing


    Public ReadOnly Property CódigoDtg As String
        Get
            Return _CódigoDtg
        End Get
    End Property

    Public Property Posicionant As Boolean
        Get
            Return _Posicionant
        End Get
        Set(value As Boolean)
            _Posicionant = value
        End Set
    End Property

    Public Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            ' The handler is removed from the outgoing table first. A Nothing value still removes
            ' it, but keeps _Table as it was and skips Mostrar.
            If Not IsNothing(_Table) Then
                RemoveHandler _Table.RowDeleted, AddressOf dtg_RowDeleted
            End If
            If Not IsNothing(value) Then
                _Table = value
                ' Assigning a table rebuilds the columns and rebinds at once, so Columns and
                ' TableAux should be filled before Table is set.
                Mostrar()
            End If
        End Set
    End Property

    Public Property TableAux As DataSet
        Get
            Return _TableAux
        End Get
        Set(value As DataSet)
            ' Nothing is ignored and the current DataSet stays.
            If Not IsNothing(value) Then
                _TableAux = value
            End If
        End Set
    End Property

    Public ReadOnly Property Columns As List(Of m6DataColumn)
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Default property, so Me("X") reads field X of the selected row. It gives "" when nothing is
    ''' selected, when the field is DBNull, or when the lookup throws, for example because there is
    ''' no such field.
    ''' </summary>
    Default Public ReadOnly Property Texto(sLinkDB_value As String) As String
        Get
            If IsNothing(dtg.SelectedItem) Then
                Return ""
            End If
            Try
                If IsDBNull(CType(dtg.SelectedItem, DataRowView)(sLinkDB_value)) Then
                    Return ""
                Else
                    Return CType(dtg.SelectedItem, DataRowView)(sLinkDB_value)
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property AParams(Indice As eParámetros) As String
        Get
            ' An index past the end of the split array gives "" instead of throwing; with Params
            ' "a·b", M6INS (index 2) gives "". Values are trimmed.
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' Every "·" starts a new entry, so "a·b·" splits into "a", "b" and "".
            _AParams = value.Split("·")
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
            ' A value of 0 hides the link button and any other value shows it.
            btnLink.Visibility = IIf(value = 0, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    Public ReadOnly Property Row As Integer
        Get
            ' Focused row handle of the view; Abajo needs it to be 0 or more, and Arriba needs it
            ' above 0.
            Return view.FocusedRowHandle
        End Get
    End Property

    ''' <summary>
    ''' Must be set before Loaded, and before Mostrar meets an "@" mask, before InitNewRow runs, and
    ''' before an M6VD action validates.
    ''' </summary>
    Friend WriteOnly Property m6 As Mantenimiento
        Set(value As Mantenimiento)
            _m6 = value
        End Set
    End Property

    Friend ReadOnly Property IsEdited As Boolean
        Get
            Dim dv As DataView = dtg.ItemsSource
            Dim ch As Boolean = False
            ' The scan uses OriginalRows, which lists unchanged, modified and deleted rows, and
            ' Added. Afterwards the filter is set to CurrentRows, whatever toggle filter was active.
            dv.RowStateFilter = DataViewRowState.OriginalRows Or DataViewRowState.Added
            ' The loop stops at the first row whose state is not Unchanged, so any added, modified
            ' or deleted row makes the result True.
            For Each dr As DataRowView In dv
                If dr.Row.RowState <> DataRowState.Unchanged Then
                    ch = True
                    Exit For
                End If
            Next
            dv.RowStateFilter = DataViewRowState.CurrentRows
            Return ch
        End Get
    End Property

    Public Property ToolTipC As String
        Get
            ' The getter returns the tooltip only while the button is visible.
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Nothing and empty text are ignored, so once the button is shown this property cannot
            ' hide it again.
            If String.IsNullOrEmpty(value) = False Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _Tm.Interval = New TimeSpan(0, 0, 0, 0, My.Settings.FitGridMs)
        ' The starting Params leaves "m6EditGrid" as entry 0 and empty strings after it, so
        ' AParams gives "" for the other indices.
        Params = "m6EditGrid····················"
    End Sub
    Private Sub btnAdd_Button1_Click(sender As Object) Handles btnAdd.Button1_Click
        ' AddNewRow triggers view_InitNewRow, which fills the defaults; focusing the view and
        ' showing the editor put the user straight into the new row.
        view.AddNewRow()
        view.Focus()
        view.ShowEditor()
    End Sub

    Private Sub btnCancel_Button1_Click(sender As Object) Handles btnCancel.Button1_Click
        ' Cancel runs Mostrar again, and its Netejar rejects every pending change of the table.
        If Not IsNothing(_Table) Then Mostrar()
    End Sub

    Private Sub btnDel_Button1_Click(sender As Object) Handles btnDel.Button1_Click
        _Delete = True
        Dim dr As DataRowView = dtg.SelectedItem
        ' With tbDel checked the view lists deleted rows, so the button restores the selected row
        ' by rejecting its changes instead of deleting it. With nothing selected, the ?. calls do
        ' nothing.
        If tbDel.IsChecked Then
            dr?.Row.RejectChanges()
        Else
            dr?.Delete()
        End If
        _Delete = False
    End Sub

    Private Sub btnExcel_Button1_Click(sender As Object) Handles btnExcel.Button1_Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog
        dlg.Filter = "Excel|*.xlsx"
        dlg.DefaultExt = "xlsx"
        ' A cancelled file dialog exports nothing.
        If dlg.ShowDialog Then
            view.ExportToXlsx(dlg.FileName)
        End If
    End Sub

    Private Sub btnLink_Button1_Click(sender As Object) Handles btnLink.Button1_Click
        ' The link button reuses the double-click event with the Left button, so the host handles
        ' both in the same way.
        RaiseEvent m6Grid_DobleClick(Me, Input.MouseButton.Left)
    End Sub

    Private Sub btnPrint_Button1_Click(sender As Object) Handles btnPrint.Button1_Click
        view.ShowPrintPreview(Me)
    End Sub

    Private Sub btnRefresh_Button1_Click(sender As Object) Handles btnRefresh.Button1_Click
        With dtg
            ' Grouping, sorting and every filter are cleared before the host refreshes, and then
            ' focus goes back to the grid.
            .ClearGrouping()
            .ClearSorting()
            .ClearMRUFilter()
            .FilterString = ""
        End With
        RaiseEvent m6Grid_Refresh(Me)
        MakeFocus()
    End Sub

    Private Sub btnSave_Button1_Click(sender As Object) Handles btnSave.Button1_Click
        If IsNothing(_Table) Then Exit Sub
        Dim dv As DataView = dtg.ItemsSource
        ' Moves focus down and back up, so a row still being edited is left before its row states
        ' are read.
        AbajoArriba()
        ' The three passes switch the view's RowStateFilter (added, then modified, then deleted)
        ' and check RowState again before raising each event.
        dv.RowStateFilter = DataViewRowState.Added
        For Each drv As DataRowView In dv
            Dim dr As DataRow = drv.Row
            If dr.RowState = DataRowState.Added Then
                RaiseEvent m6Grid_RowChanged(Me, dr)
            End If
        Next
        dv.RowStateFilter = DataViewRowState.ModifiedCurrent
        For Each drv As DataRowView In dv
            Dim dr As DataRow = drv.Row
            If dr.RowState = DataRowState.Modified Then
                RaiseEvent m6Grid_RowChanged(Me, dr)
            End If
        Next
        dv.RowStateFilter = DataViewRowState.Deleted
        For Each drv As DataRowView In dv
            Dim dr As DataRow = drv.Row
            If dr.RowState = DataRowState.Deleted Then
                RaiseEvent m6Grid_RowChanged(Me, dr)
            End If
        Next

        ' Netejar inside Mostrar calls RejectChanges, so every change the RowChanged handlers left
        ' pending is rolled back; Mostrar then returns to the previous row code.
        Mostrar()
    End Sub

    Private Sub m6EditGrid_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        dtg.Tag = "Table"
        view.EditFormShowMode = EditFormShowMode.InlineHideRow
        view.ShowUpdateRowButtons = ShowUpdateRowButtons.Never
        ' _m6 must already be set here; the message read now becomes the suffix of required-field
        ' errors.
        _Obligat = _m6.Conexión.M6Global.LeerMensaje("*")
    End Sub

    Private Sub btBt_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles _btBt.DefaultButtonClick
        ' Every non-Block grid column carries its m6DataColumn in Tag; Mostrar sets it there.
        Dim c As m6DataColumn = CType(CType(sender, ButtonEdit).DataContext, EditGridCellData).Column.Tag
        RaiseEvent m6Grid_ButtonCLick(Me, c)
    End Sub

    Private Sub btDoc_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles _btDoc.DefaultButtonClick
        Dim dcd As EditGridCellData = CType(sender, ButtonEdit).DataContext
        Dim m6c As m6DataColumn = CType(dcd.Column.Tag, m6DataColumn)
        _lstDoc.Items.Clear()
        ' Only rows whose Value field is not DBNull are listed; each item keeps the display text
        ' and the value.
        For Each dr As DataRow In _TableAux.Tables(m6c.Control.LinkDB).Rows
            If IsDBNull(dr(m6c.Value)) = False Then
                _lstDoc.Items.Add(New DocListItem(dr(m6c.Display), dr(m6c.Value)))
            End If
        Next
        Dim d As New DevExpress.Xpf.Core.DialogClosedDelegate(Sub(dialogResult)
                                                                  ' Only a positive dialog result with a selected item
                                                                  ' opens a document, built from the item's Document
                                                                  ' and its image bytes.
                                                                  If dialogResult AndAlso _lstDoc.SelectedItem IsNot Nothing Then
                                                                      Dim dl As DocListItem = _lstDoc.SelectedItem
                                                                      Dim doc As New m6Doc With {.Documento = dl.Document, .Imagen = New MemoryStream(dl.Image)}
                                                                      doc.Abrir(True)
                                                                  End If
                                                              End Sub)
        ' The dialog is anchored on the active editor, sized 400 by 300, and titled with the cell
        ' value.
        DevExpress.Xpf.Core.FloatingContainer.ShowDialogContent(_lstDoc, view.ActiveEditor, New Size(400, 300), New DevExpress.Xpf.Core.FloatingContainerParameters With {.ClosedDelegate = d, .ContainerFocusable = False, .Title = dcd.Value})
    End Sub

    Private Sub dtg_RowDeleted(sender As Object, e As DataRowChangeEventArgs)
        ' After a row is deleted, focus moves up one row; on the first row Arriba leaves it in
        ' place and only scrolls.
        Arriba()
    End Sub

    Private Sub dtg_CurrentColumnChanged(sender As Object, e As CurrentColumnChangedEventArgs) Handles dtg.CurrentColumnChanged
        ' _ColActual is updated first, because SetColEdit reads it to decide whether the column is
        ' editable on the selected row.
        _ColActual = e.NewColumn
        SetColEdit()
    End Sub

    Private Sub dtg_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles dtg.CurrentItemChanged
        If Not IsNothing(e.NewItem) Then
            If Not IsNothing(dtg.ItemsSource) Then
                dtg.SelectedItem = e.NewItem
                If IsNothing(_Table) Then
                    Código()
                Else
                    ' Selection follows the current item. With a table bound, Código runs when the
                    ' table is empty or a row is selected, and refreshes _CódigoDtg.
                    If _Table.Rows.Count = 0 Or IsNothing(dtg.SelectedItem) = False Then
                        Código()
                    End If
                End If
                SetColEdit()
                ' Each column is reported with the new row's value and lReCT True; the empty Catch
                ' skips any column whose field cannot be read.
                For Each c As GridColumn In dtg.Columns
                    Dim m6c As m6DataColumn = c.Tag
                    Dim dr As DataRowView = dtg.SelectedItem
                    Try
                        RaiseEvent m6Grid_ColChanged(Me, m6c, CType(dtg.SelectedItem, DataRowView)(c.FieldName), True)
                    Catch ex As Exception

                    End Try
                Next c
            End If
        End If
    End Sub

    Private Sub dtg_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dtg.MouseDoubleClick
        ' InputHitTest returns the element under the pointer; the branches compare its type name
        ' text to tell a cell editor from the row indicator.
        Dim d As IInputElement = dtg.InputHitTest(e.GetPosition(dtg))

        If IsNothing(d) = False Then

            If d.ToString = "DevExpress.Xpf.Editors.InplaceBaseEdit" Then
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
            ElseIf d.ToString = "DevExpress.Xpf.Core.DXBorder" Then
                If CType(d, DevExpress.Xpf.Core.DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                End If
            ElseIf d.ToString = "System.Windows.Shapes.Path" Then
                ' A Path inside a ContentPresenter whose parent DXBorder belongs to a RowIndicator
                ' is the indicator glyph, so it counts as the indicator itself.
                If TypeOf (CType(d, Windows.Shapes.Path)).TemplatedParent Is ContentPresenter Then
                    If CType(CType(d, Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent.ToString = "DevExpress.Xpf.Core.DXBorder" Then
                        If CType(CType(CType(d, Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent, DevExpress.Xpf.Core.DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub dtg_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles dtg.MouseDown
        ' Unlike a double click, a single press reaches the host only on the row indicator, not on
        ' cells, and it raises the same pair of events.
        Dim d As IInputElement = dtg.InputHitTest(e.GetPosition(dtg))

        If IsNothing(d) = False Then

            If d.ToString = "DevExpress.Xpf.Core.DXBorder" Then
                If CType(d, DevExpress.Xpf.Core.DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                End If
            ElseIf d.ToString = "System.Windows.Shapes.Path" Then
                If TypeOf (CType(d, Windows.Shapes.Path)).TemplatedParent Is ContentPresenter Then
                    If CType(CType(d, Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent.ToString = "DevExpress.Xpf.Core.DXBorder" Then
                        If CType(CType(CType(d, Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent, DevExpress.Xpf.Core.DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                            RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                            RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub dtg_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dtg.PreviewKeyDown, view.PreviewKeyDown
        Dim r As DataRowView = dtg.SelectedItem
        Select Case e.Key
            Case System.Windows.Input.Key.Enter
                ' Enter commits the open editor, so the value is stored before the row moves.
                If view.IsEditing Then
                    view.CommitEditing()
                End If
            Case System.Windows.Input.Key.Escape
                If view.IsEditing Then
                    ' _Delete is raised around the cancel so view_ValidateRow returns at once if
                    ' the cancelled row comes back as Nothing.
                    _Delete = True
                    view.CancelRowEdit()
                    _Delete = False
                End If
            Case System.Windows.Input.Key.F5
                ' F5 is marked handled so the grid does not act on it, and then it reports the
                ' code and a Left double click.
                e.Handled = True
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, Input.MouseButton.Left)
        End Select
    End Sub
    Private Sub PictureEdit_ConvertEditValue(ByVal sender As DependencyObject, ByVal e As ConvertEditValueEventArgs)
        ' Re-encodes the image shown in the editor as JPEG bytes and stores them as the edit
        ' value; with no image the value is left untouched.
        If Not IsNothing(e.ImageSource) Then
            Using stream As New MemoryStream()
                Dim pngEncoder As New Imaging.JpegBitmapEncoder()
                pngEncoder.Frames.Add(Imaging.BitmapFrame.Create(CType(e.ImageSource, System.Windows.Media.Imaging.BitmapSource)))
                pngEncoder.Save(stream)
                e.EditValue = stream.ToArray()
                e.Handled = True
            End Using
        End If
    End Sub

    Private Sub tb_checkedUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbAdd.Checked, tbDel.Checked, tbEdit.Checked, tbAdd.Unchecked, tbDel.Unchecked, tbEdit.Unchecked
        ' Ignored before the control has loaded and while nothing is bound. Each combination of
        ' the three toggles gives one filter; for example, Add and Edit give Added Or
        ' ModifiedCurrent, and none gives CurrentRows.
        If Me.IsLoaded Then
            If Not IsNothing(dtg.ItemsSource) Then
                Dim v As DataView = dtg.ItemsSource
                If Not tbAdd.IsChecked And Not tbDel.IsChecked And Not tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.CurrentRows
                End If
                If Not tbAdd.IsChecked And Not tbDel.IsChecked And tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.ModifiedCurrent
                End If
                If Not tbAdd.IsChecked And tbDel.IsChecked And Not tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Deleted
                End If
                If tbAdd.IsChecked And Not tbDel.IsChecked And Not tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Added
                End If
                If Not tbAdd.IsChecked And tbDel.IsChecked And tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent
                End If
                If tbAdd.IsChecked And Not tbDel.IsChecked And tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Added Or DataViewRowState.ModifiedCurrent
                End If
                If tbAdd.IsChecked And tbDel.IsChecked And Not tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Added Or DataViewRowState.Deleted
                End If
                If tbAdd.IsChecked And tbDel.IsChecked And tbEdit.IsChecked Then
                    v.RowStateFilter = DataViewRowState.Added Or DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent
                End If
            End If
        End If
    End Sub

    Private Sub Tm_Tick(sender As Object, e As System.EventArgs) Handles _Tm.Tick
        ' Stopped first so the tick runs once per Mostrar.
        _Tm.Stop()
        BestFit()
        dtg.ShowLoadingPanel = False
        ' Calling the handler with the first column as both old and new sets _ColActual and its
        ' ReadOnly as if the user had entered that column.
        dtg_CurrentColumnChanged(sender, New CurrentColumnChangedEventArgs(dtg, dtg.Columns(0), dtg.Columns(0)))
    End Sub

    Private Sub view_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles view.CellValueChanged
        Dim c As m6DataColumn = e.Column.Tag
        ' The event fires only for a real change: Nothing to a value, a value to Nothing, or two
        ' values that are not Equals. Both Nothing raises nothing, and 5 to 5 raises nothing,
        ' while 5 to 6 raises one event.
        If IsNothing(e.Value) And Not IsNothing(e.OldValue) Then
            RaiseEvent m6Grid_ColChanged(Me, c, e.Cell.Value, False)
        ElseIf Not IsNothing(e.Value) And IsNothing(e.OldValue) Then
            RaiseEvent m6Grid_ColChanged(Me, c, e.Cell.Value, False)
        ElseIf Not IsNothing(e.Value) And Not IsNothing(e.OldValue) Then
            If Not e.Value.Equals(e.OldValue) Then
                RaiseEvent m6Grid_ColChanged(Me, c, e.Cell.Value, False)
            End If
        End If
    End Sub

    Private Sub view_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles view.InitNewRow
        ' For each column, the global variable named by LinkDB is used first when VarSet is on;
        ' then Defecto, through _m6.ValorDefecto, if the variable gave nothing. A failed
        ' conversion such as CInt("abc") is caught per column, which leaves that cell unset and
        ' moves on.
        For Each m As m6DataColumn In _Columns
            Dim v As String = ""
            Try
                With m.Control
                    If .VarSet Then
                        v = _m6.Conexión.M6Global.VariableGet(.LinkDB, False)
                        Select Case m.Tipo
                            Case "Button"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Calculadora"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Check"
                                Select Case v.ToUpper
                                    ' The text is compared in upper case, so "si" or "Check" give
                                    ' True; any other text, empty included, gives False.
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, True)
                                    Case Else
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, False)
                                End Select
                            Case "Color"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Combo"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Grid"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Link"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            Case "Memo"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                            ' Picture columns get no value here.
                            Case "Picture"
                            Case "Progress"
                                ' Empty text is skipped so the Defecto step below can still fill
                                ' the cell.
                                If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(v))
                            Case "Rate"
                                If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(v))
                            Case "Spin"
                                If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(v))
                            Case "Standard"
                                ' Only the masks "", D, G, N and M get a value. N or M with
                                ' DecimalesMáscara 0 store "12" as an Integer, and with decimals
                                ' as a Decimal.
                                Select Case m.TipoMáscara
                                    Case ""
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, v)
                                    Case "D", "G"
                                        If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CDate(v))
                                    Case "N", "M"
                                        If m.DecimalesMáscara = 0 Then
                                            If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(v))
                                        Else
                                            If Not String.IsNullOrEmpty(v) Then dtg.SetCellValue(e.RowHandle, .LinkDB, CDec(v))
                                        End If
                                End Select
                        End Select
                    End If
                    ' Defaults apply only when the variable gave nothing, either because VarSet is
                    ' off or because the variable is empty.
                    If String.IsNullOrEmpty(v) And Not String.IsNullOrEmpty(.Defecto) Then
                        Select Case m.Tipo
                            Case "Button"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Calculadora"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, CDec(_m6.ValorDefecto(.Defecto)))
                            Case "Check"
                                Select Case _m6.ValorDefecto(.Defecto).ToUpper
                                    Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, True)
                                    Case Else
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, False)
                                End Select
                            Case "Color"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Combo"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Grid"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Link"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Memo"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                            Case "Picture"
                            Case "Progress"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(_m6.ValorDefecto(.Defecto)))
                            Case "Rate"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(_m6.ValorDefecto(.Defecto)))
                            Case "Spin"
                                dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(_m6.ValorDefecto(.Defecto)))
                            Case "Standard"
                                Select Case m.TipoMáscara
                                    Case ""
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, _m6.ValorDefecto(.Defecto))
                                    Case "D", "G"
                                        dtg.SetCellValue(e.RowHandle, .LinkDB, CDate(_m6.ValorDefecto(.Defecto)))
                                    Case "N", "M"
                                        If m.DecimalesMáscara = 0 Then
                                            dtg.SetCellValue(e.RowHandle, .LinkDB, CInt(_m6.ValorDefecto(.Defecto)))
                                        Else
                                            dtg.SetCellValue(e.RowHandle, .LinkDB, CDec(_m6.ValorDefecto(.Defecto)))
                                        End If
                                End Select
                        End Select
                    End If
                End With
            Catch ex As Exception

            End Try
        Next
        ' Runs after all the defaults are written, so the new row takes them in one update.
        view.UpdateRow()
    End Sub

    Private Sub view_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles view.ValidateCell
        Dim ca As GridColumn = e.Column
        Dim m6c As m6DataColumn = ca.Tag
        Dim v As Object = e.Value
        Dim s As String = ""
        If IsNothing(v) = False Then s = v.ToString.Trim()
        Select Case m6c.TipoMáscara
            Case "C"
                ' Mask "C": the mask after its first character sets the target length, and the "."
                ' in the typed text becomes enough zeros to reach it. With mask "C000000" and
                ' input "12.5", cm has length 6 and s length 4, so "." becomes "000" and the
                ' result is "120005". Longer input, or input without ".", stays as it is.
                Dim cm As String = m6c.Máscara.Substring(1)
                If cm.Length >= s.Length Then
                    v = s.Replace(".", "".PadRight(cm.Length - s.Length + 1, "0"))
                End If
                ' BeginInvoke defers the write-back until validation has finished with the cell.
                Dispatcher.BeginInvoke(Sub() dtg.SetCellValue(e.RowHandle, ca, v))
            Case "9"
                ' Mask "9": numeric text is padded with zeros on the right up to Tamano, so Tamano
                ' 5 turns "12" into "12000"; non-numeric text becomes "".
                If IsNumeric(s) Then
                    If s.Length < m6c.Control.Tamano Then
                        s &= StrDup(m6c.Control.Tamano - s.Length, "0")
                    End If
                    v = s
                Else
                    v = ""
                End If
                Dispatcher.BeginInvoke(Sub() dtg.SetCellValue(e.RowHandle, ca, v))
        End Select
        ' For an M6VD action the host first gets ColChanged with the value, which may have been
        ' rewritten above. Then the text that ObtenerOutputSP returns for ObjetoDB decides: empty
        ' is valid, anything else is shown as a critical error. With several M6VD actions the last
        ' one decides.
        For Each Act As Datos.Datos.ControlAccion In m6c.Control.AccionesControl
            Select Case Act.Accion
                Case "M6VD"
                    RaiseEvent m6Grid_ColChanged(Me, m6c, v, False)
                    Dim so As String = _m6.Conexión.ObtenerOutputSP(Act.ObjetoDB)
                    e.ErrorContent = so
                    e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                    e.IsValid = String.IsNullOrEmpty(so)
            End Select
        Next
    End Sub

    Private Sub view_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles view.ValidateRow
        ' Returns early when a delete or cancel gives no row, or when the row is not being edited.
        If _Delete And IsNothing(e.Row) Then Exit Sub
        Dim dr As DataRowView = e.Row
        If IsNothing(dr) Then Exit Sub
        If dr.IsEdit = False Then Exit Sub
        For Each c As GridColumn In dtg.Columns
            With c
                ' Required columns are those whose header ends in "*". The error reads as the
                ' header with "*" turned into a space plus _Obligat, and the first required field
                ' that is DBNull or empty stops the check as invalid. A column that is both Codigo
                ' and Obligatorio ends in " #" and is not checked here.
                If CStr(.Header).EndsWith("*") Then
                    e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                    e.ErrorContent = CStr(.Header).Replace("*"c, " "c) & _Obligat
                    If IsNothing(dr) Then
                        e.IsValid = False
                        Exit Sub
                    End If
                    If IsDBNull(dr(.FieldName)) Then
                        e.IsValid = False
                        Exit Sub
                    End If
                    e.IsValid = Not String.IsNullOrEmpty(dr(.FieldName))
                    If Not e.IsValid Then Exit Sub
                End If
            End With
        Next
    End Sub

    Public Sub AbajoArriba()
        ' Steps focus to the next row and back, refreshing the code on each step.
        Abajo()
        Arriba()
    End Sub
    Public Sub Abajo()
        With view
            ' Moves one row down and refreshes the code; errors from moving are ignored. The
            ' scroll is skipped while _Posicionant is set.
            If Row >= 0 Then
                Try
                    .FocusedRowHandle += 1
                    Código()
                Catch ex As Exception
                End Try
            End If
        End With
        If _Posicionant = False Then
            Visualizar()
        End If
    End Sub
    Public Sub Arriba()
        With view
            ' Moves up only from below the first row, and always scrolls to the selection.
            If Row > 0 Then
                Try
                    .FocusedRowHandle -= 1
                    Código()
                Catch ex As Exception
                End Try
            End If
        End With
        Visualizar()
    End Sub
    Private Function BestFit() As Boolean
        ' Always returns True; it only auto-sizes the column widths.
        view.BestFitColumns()
        Return True
    End Function

    Friend Sub Código()
        Dim sCódigo As String = ""
        If IsNothing(dtg.CurrentItem) = False Then
            ' The selection is synced to the current item first, so Texto reads the right row.
            dtg.SelectedItem = dtg.CurrentItem
        End If
        For Each c As ColumnBase In dtg.Columns
            If IsNothing(c.Header) = False Then
                ' The code is the "#" columns' values, each with trailing spaces trimmed, joined
                ' with "·": "A01 " and "7" give "A01·7". With no "#" columns it is "".
                If CType(c.Header, String).EndsWith("#") Then
                    ' Reads through Texto by the grid column's Name, which Mostrar builds from
                    ' LinkDB with "$" and spaces changed; when the Name differs from the field
                    ' name, Texto gives "".
                    Dim cmp As String = Me(c.Name).TrimEnd
                    sCódigo &= IIf(String.IsNullOrEmpty(sCódigo), "", "·") & cmp
                End If
            End If
        Next c
        ' The event fires when the code changed or _Mostrar is set, and never while _Posicionant
        ' is set; _CódigoDtg is updated in both cases.
        If sCódigo <> _CódigoDtg Or _Mostrar Then
            _Mostrar = False
            If _Posicionant = False Then
                RaiseEvent m6Grid_CódigoChanged(Me, sCódigo, True)
            End If
            _CódigoDtg = sCódigo
        End If
    End Sub
    Public Sub Filtrar(sFiltro_value As String)
        Dim sCódigo As String = ""
        ' The code is remembered before filtering so that PosicionarGrid can look for the same row
        ' afterwards.
        If IsNothing(dtg.SelectedItem) = False Then
            sCódigo = _CódigoDtg
        End If
        If String.IsNullOrEmpty(sFiltro_value) Then
            dtg.FilterString = ""
        Else
            If String.IsNullOrEmpty(dtg.FilterString) Then
                dtg.FilterString = sFiltro_value
            Else
                ' New conditions are ANDed to the active filter: "[A] > 1" followed by "[B] = 2"
                ' gives "([A] > 1) AND ([B] = 2)". Empty text clears every filter.
                dtg.FilterString = "(" & dtg.FilterString & ") AND (" & sFiltro_value & ")"
            End If
        End If
        MakeFocus()
        If String.IsNullOrEmpty(sCódigo) = False Then
            PosicionarGrid(sCódigo)
        Else
            Código()
        End If
    End Sub
    Public Sub MakeFocus()
        dtg.Focus()
    End Sub

    Private Sub Mostrar()
        Dim sCurrentItem As String = ""
        ' The old code is kept, and _CódigoDtg is emptied so the repositioning below sees a
        ' changed code.
        sCurrentItem = _CódigoDtg
        _CódigoDtg = ""

        ' Pending changes are rejected and the grid unbound before its columns are cleared.
        Netejar()
        With dtg
            .ShowLoadingPanel = True
            .Columns.Clear()
            If Not IsNothing(_Table) Then
                For Each c As m6DataColumn In _Columns
                    Dim obg As String = ""
                    Dim ln As String = ""
                    ' The Name is LinkDB, or "_" and the ID when LinkDB is empty, with "$" turned
                    ' into "ç" and spaces removed: "A B$" becomes "ABç". FieldName keeps LinkDB
                    ' unchanged.
                    Dim lnk As String = IIf(String.IsNullOrEmpty(c.Control.LinkDB), "_" & c.Control.ID, c.Control.LinkDB)
                    lnk = lnk.Replace("$"c, "ç"c).Replace(" ", "")
                    ' Header markers: " *" for required, " #" for code (which replaces " *"), and
                    ' a "# " prefix for SoloAlta. ValidateRow, Código and PosicionarGrid read only
                    ' the suffix.
                    If c.Control.Obligatorio Then obg = " *"
                    If c.Control.Codigo Then obg = " #"
                    If c.Control.SoloAlta Then ln = "# "
                    Select Case c.Tipo
                        Case "Block"
                            ' This m6Text is built only to work out the mask type, mask and size
                            ' that choose the display format.
                            Dim m6tl As New m6Text With {
                            .InFormat = True,
                            .Params = c.Control.Parametros,
                            .Código = c.Control.Codigo,
                            .Defecto = c.Control.Defecto,
                            .IsTabStop = True,
                            .LinkDB = c.Control.LinkDB,
                            .M6Enabled = c.Control.Enabled,
                            .Tamaño = c.Control.Tamano,
                            .VarSet = c.Control.VarSet Or c.Control.Codigo,
                            .Visibility = IIf(c.Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            }
                            Dim gc As New GridColumn
                            Dim s As String = ""
                            Dim p As New TextEditSettings
                            Dim d As New DataTemplate
                            Select Case m6tl.MáscaraTipo
                                Case "0"
                                    ' "0" shows Tamaño zeros, so 4 gives "0000"; N and M use "N"
                                    ' plus the mask's second character, so a mask starting with
                                    ' "N2" gives "N2".
                                    s = "".PadRight(m6tl.Tamaño, "0"c)
                                    p.DisplayFormat = s

                                    p.Focusable = False
                                Case "N", "M"
                                    s = "N" & m6tl.Máscara.Substring(1, 1)
                                    p.DisplayFormat = s

                                    p.Focusable = False
                                Case "D"
                                    s = "dd/MM/yyyy"
                                    p.DisplayFormat = s

                                    p.Focusable = False
                                Case "G"
                                    s = "dd/MM/yyyy HH:mm:ss"
                                    p.DisplayFormat = s

                                    p.Focusable = False
                                Case "H"
                                    s = "HH:mm:ss"
                                    p.DisplayFormat = s

                                    p.Focusable = False
                                Case "%"
                                    s = "N2"
                                    p.DisplayFormat = s
                                    p.Focusable = False

                            End Select
                            ' The cell template is an m6GridBlock whose Tag holds Parametros and
                            ' whose BlockProperty is bound to the cell value with the same format.
                            d.VisualTree = New FrameworkElementFactory(GetType(m6GridBlock))
                            With d
                                .VisualTree.SetValue(FrameworkElement.TagProperty, c.Control.Parametros)
                                .VisualTree.SetBinding(m6GridBlock.BlockProperty, New Binding("Value") With {.StringFormat = s})
                            End With
                            With gc
                                .Name = m6tl.LinkDB
                                .Binding = New Binding(.Name) With {.StringFormat = s}
                                .EditSettings = p
                                .Header = ln & c.Control.Label & obg
                                ' Mask type "*" hides the column.
                                If m6tl.MáscaraTipo = "*" Then
                                    .Visible = False
                                Else
                                    .Visible = m6tl.Visibility = Visibility.Visible
                                End If
                                .ReadOnly = True
                                .Focusable = False
                                .CellTemplate = d
                                .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                            End With
                            ' The column is added only when the table has the LinkDB field; Block
                            ' columns carry no m6DataColumn Tag.
                            If _Table.Columns.Contains(m6tl.LinkDB) Then
                                .Columns.Add(gc)
                                m6tl.Tag = gc.VisibleIndex
                            End If
                        Case Else
                            Dim m6c As New GridColumn
                            With m6c
                                .Name = lnk
                                .FieldName = c.Control.LinkDB
                                .Header = ln & c.Control.Label & obg
                                .Visible = c.Control.Visible
                                .IsEnabled = c.Control.Enabled
                                ' MinWidth is 8 per unit of Tamano below 30 and 4 per unit from 30
                                ' up: Tamano 10 gives 80, Tamano 40 gives 160.
                                .MinWidth = c.Control.Tamano * CInt(IIf(c.Control.Tamano < 30, 8, 4))
                                .Tag = c
                                Select Case c.Tipo
                                    Case "Button"
                                        .EditSettings = _btBt

                                    Case "Check"
                                        .Width = 50
                                        .AllowBestFit = DevExpress.Utils.DefaultBoolean.False
                                        .AllowResizing = DevExpress.Utils.DefaultBoolean.False
                                        .UnboundType = DevExpress.Data.UnboundColumnType.Boolean

                                        .EditSettings = New CheckEditSettings With {
                                            .IsThreeState = False,
                                            .AllowNullInput = False,
                                            .NullValue = 0
                                            }
                                    Case "Color"
                                        .Width = 40
                                        .AllowBestFit = DevExpress.Utils.DefaultBoolean.False
                                        .AllowResizing = DevExpress.Utils.DefaultBoolean.False
                                        .CellTemplateSelector = New TemplateSelector(c.Tipo)
                                    Case "Combo"

                                        ' Combo and Grid columns need a TableAux table named by
                                        ' LinkDB that holds the Value and Display columns.
                                        .EditSettings = New ComboBoxEditSettings With {
                                            .IsTextEditable = False,
                                            .ValueMember = c.Value,
                                            .DisplayMember = c.Display,
                                            .ItemsSource = TableAux.Tables(c.Control.LinkDB).DefaultView
                                            }
                                    Case "Documents"
                                        .EditSettings = _btDoc
                                    Case "Grid"
                                        .EditSettings = New LookUpEditSettings With {
                                            .IsTextEditable = False,
                                            .ValueMember = c.Value,
                                            .DisplayMember = c.Display,
                                            .ItemsSource = TableAux.Tables(c.Control.LinkDB).DefaultView,
                                            .StyleSettings = New DevExpress.Xpf.Grid.LookUp.SearchLookUpEditStyleSettings()
                                        }
                                    Case "Link"
                                        .EditSettings = New HyperlinkEditSettings With {.AllowAutoNavigate = True}
                                    Case "Memo"
                                        .Width = 50
                                        .AllowBestFit = DevExpress.Utils.DefaultBoolean.False
                                        .AllowResizing = DevExpress.Utils.DefaultBoolean.False
                                        .EditSettings = New MemoEditSettings
                                    Case "Progress"
                                        .Width = 100
                                        .AllowBestFit = DevExpress.Utils.DefaultBoolean.False
                                        .AllowResizing = DevExpress.Utils.DefaultBoolean.False
                                        .EditSettings = New TrackBarEditSettings With {.Maximum = 100, .Minimum = 0, .TickFrequency = 10, .TickPlacement = System.Windows.Controls.Primitives.TickPlacement.BottomRight}
                                    Case "Rate"
                                        .Width = 105
                                        .AllowBestFit = DevExpress.Utils.DefaultBoolean.False
                                        .AllowResizing = DevExpress.Utils.DefaultBoolean.False
                                        .EditSettings = New RatingEditSettings
                                    Case "Spin"
                                        .EditSettings = New SpinEditSettings With {.Increment = 1, .AllowSpinOnMouseWheel = True, .MinValue = c.Mínimo, .MaxValue = c.Máximo}
                                    Case "Standard"
                                        ' An "@" mask is replaced by the global variable named by
                                        ' the rest, so "@X" reads VariableGet("X"). c.Máscara is
                                        ' overwritten, so later Mostrar calls use the resolved
                                        ' mask.
                                        If c.Máscara.StartsWith("@") And c.Máscara.Length > 1 Then
                                            c.Máscara = _m6.Conexión.M6Global.VariableGet(c.Máscara.Substring(1), False)
                                        End If
                                        Select Case c.TipoMáscara
                                            Case "*"
                                                .EditSettings = New PasswordBoxEditSettings With {.MaxLength = c.Control.Tamano, .PasswordChar = "●"}
                                            Case "%"
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .Mask = "#,##0.00 %%", .MaskUseAsDisplayFormat = True, .MaskType = MaskType.Numeric}
                                            Case "0"
                                                ' Tamano 4 gives the mask "0000" here, and "####"
                                                ' for mask type "9".
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .Mask = "".PadRight(c.Control.Tamano, "0"), .MaskUseAsDisplayFormat = True, .MaskType = MaskType.Numeric}
                                            Case "9"
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .Mask = "".PadRight(c.Control.Tamano, "#"), .MaskUseAsDisplayFormat = True, .MaskType = MaskType.Numeric}
                                            Case "C"
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .MaskType = MaskType.None}
                                            Case "D", "G"
                                                .EditSettings = New DateEditSettings With {.MaxLength = c.Control.Tamano, .Mask = c.Máscara.ToLower, .MaskUseAsDisplayFormat = True, .MaskType = MaskType.DateTime}
                                            Case "H"
                                                .EditSettings = New DateEditSettings With {.MaxLength = c.Control.Tamano, .Mask = "HH:mm", .MaskUseAsDisplayFormat = True, .MaskType = MaskType.DateTimeAdvancingCaret}
                                            Case "I"
                                                ' Accepts four dot-separated numbers from 0 to 255,
                                                ' with a first number from 1 to 255.
                                                .EditSettings = New DateEditSettings With {.MaxLength = c.Control.Tamano, .Mask = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}", .MaskUseAsDisplayFormat = True, .MaskType = MaskType.RegEx}
                                            Case "N"
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .Mask = c.Máscara, .MaskUseAsDisplayFormat = True, .MaskType = MaskType.Numeric}
                                            Case "M"
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano, .Mask = Rutinas.MaskMoney(c.Máscara), .MaskUseAsDisplayFormat = True, .MaskType = MaskType.Numeric}
                                            Case Else
                                                .EditSettings = New TextEditSettings With {.MaxLength = c.Control.Tamano}
                                        End Select
                                    Case Else
                                        .CellTemplateSelector = New TemplateSelector(c.Tipo)
                                End Select
                            End With
                            dtg.Columns.Add(m6c)
                    End Select
                Next c
            End If
        End With
        ' Bound to the table's DefaultView, and the toggles are reset so that the filter is plain
        ' CurrentRows.
        dtg.ItemsSource = _Table.DefaultView
        tbAdd.IsChecked = False
        tbDel.IsChecked = False
        tbEdit.IsChecked = False
        CType(dtg.ItemsSource, DataView).RowStateFilter = DataViewRowState.CurrentRows
        ' Forces the next Código to raise m6Grid_CódigoChanged.
        _Mostrar = True

        ' "·" is the starting code, so the first display has no row to return to and only reads
        ' the code.
        If sCurrentItem <> "·" Then

            PosicionarGrid(sCurrentItem)
        Else
            Código()
        End If
        ' Started last, so the best fit runs after the grid has laid out the new columns.
        _Tm.Start()
        ' Cancel and Save show the same table again, so the handler is removed first and each
        ' table carries it once.
        RemoveHandler _Table.RowDeleted, AddressOf dtg_RowDeleted
        AddHandler _Table.RowDeleted, AddressOf dtg_RowDeleted
    End Sub
    Public Sub Netejar()
        If Not IsNothing(_Table) Then
            ' RejectChanges rolls back every pending add, edit and delete in the table.
            _Table.RejectChanges()
        End If
        With dtg
            .Tag = "Table"
            ' Unbinding and updating the layout make the grid drop the old rows before anything
            ' new is bound.
            .ItemsSource = Nothing
            .UpdateLayout()
        End With
    End Sub

    Public Sub PosicionarGrid(sCódigo As String)
        Dim sLastItem As String = ""
        Dim iLastItem As Integer = 0
        If Not IsNothing(_Table) Then
            ' With no selection, an empty table or the same code, the method only refreshes the
            ' code (when it differs) and scrolls.
            If IsNothing(dtg.SelectedItem) Or _Table.Rows.Count = 0 Or sCódigo = _CódigoDtg Then
                If sCódigo <> _CódigoDtg Then
                    Código()
                End If
                Visualizar()
                Exit Sub
            Else
                ' Keeps Código silent during the search; a single event is raised at the end.
                _Posicionant = True
                Dim sCol As String = ""
                For Each c As ColumnBase In dtg.Columns
                    If IsNothing(c.Header) = False Then
                        If CType(c.Header, String).EndsWith("#") Then
                            sCol = c.Name
                            Exit For
                        End If
                    End If
                Next c
                If String.IsNullOrEmpty(sCol) = False And String.IsNullOrEmpty(sCódigo) = False Then
                    Try
                        ' Searches the first "#" column for the first part of the code, so "A01·7"
                        ' looks up "A01". If it is not found, focus stays and iLastItem stays 0.
                        Dim iRow As Integer = dtg.FindRowByValue(sCol, (sCódigo & "·").Split("·")(0))
                        If iRow <> -1 Then
                            view.FocusedRowHandle = iRow
                            iLastItem = iRow
                        End If
                    Catch ex As Exception

                    End Try
                End If
                With view
                    ' If focus is on row 0 the code is read there; otherwise focus goes to the
                    ' found row, or to row 0 when nothing was found.
                    If .FocusedRowHandle = 0 Then
                        Código()
                    Else
                        .FocusedRowHandle = iLastItem
                        Código()
                    End If
                    ' Walks down until the row code starts with sCódigo, compared
                    ' case-insensitively with Like. When the code stops changing the end has been
                    ' reached, and focus goes back to row 0. Like reads "#", "?" and "[" in
                    ' sCódigo as patterns, so "#" matches any digit.
                    While _CódigoDtg.ToUpper Like sCódigo.ToUpper & "*" = False
                        .FocusedRowHandle += 1
                        Código()
                        If _CódigoDtg = sLastItem Then
                            .FocusedRowHandle = 0
                            Código()
                            Exit While
                        Else
                            sLastItem = _CódigoDtg
                        End If
                    End While
                    _Posicionant = False
                    ' Raised once with the final code and lCT True.
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                    Visualizar()
                End With
            End If
        End If


    End Sub

    Private Sub SetColEdit()
        If IsNothing(dtg.SelectedItem) = False Then
            ' Throws when no definition's LinkDB equals the current column's FieldName.
            Dim c As m6DataColumn = _Columns.First(Function(f) f.Control.LinkDB = _ColActual.FieldName)
            Dim dvr As DataRowView = dtg.SelectedItem
            ' A disabled column is read-only. On a new or detached row every enabled column is
            ' editable. On an existing row, SoloAlta and Codigo columns are locked, so a code
            ' column can be typed while adding a row and is fixed after that.
            If dtg.Columns(_ColActual.FieldName).IsEnabled Then
                If dvr.Row.RowState = DataRowState.Detached Or dvr.Row.RowState = DataRowState.Added Then
                    _ColActual.ReadOnly = False
                Else
                    If c.Control.SoloAlta Or c.Control.Codigo Then
                        _ColActual.ReadOnly = True
                    Else
                        _ColActual.ReadOnly = False
                    End If
                End If
            Else
                _ColActual.ReadOnly = True
            End If
        End If
    End Sub

    Public Sub SetEnabled(sColumn As String, l As Boolean)
        If IsNothing(dtg.SelectedItem) = False Then
            Dim m As m6DataColumn = _Columns.First(Function(f) f.Control.LinkDB = sColumn)
            Dim gc As GridColumn = dtg.Columns(sColumn)
            ' Acts only while a row is selected. Code and SoloAlta columns are left alone, so the
            ' SetColEdit rule still governs them; l False makes a column read-only and disabled.
            If gc IsNot Nothing AndAlso (Not m.Control.Codigo And Not m.Control.SoloAlta) Then
                gc.ReadOnly = Not l
                gc.IsEnabled = l
            End If
        End If
    End Sub
    Public Sub SetFocus(sColumn As String)
        If IsNothing(dtg.SelectedItem) = False Then
            Dim gc As GridColumn = dtg.Columns(sColumn)
            ' Focuses the column only while a row is selected and only if the column is focusable.
            If gc IsNot Nothing AndAlso gc.Focusable Then
                gc.Focus()
            End If
        End If
    End Sub
    Public Sub SetValor(sColumn As String, sValor As String)
        ' The text is converted by column type and written into the focused row: "7" becomes 7 for
        ' Spin, and Documents and Picture keep the text. Conversion errors are not caught and
        ' reach the caller.
        Dim v As Object = sValor
        With _Columns.First(Function(f) f.Control.LinkDB = sColumn)
            Select Case .Tipo
                Case "Button"
                    v = sValor
                Case "Check"
                    Select Case sValor.ToUpper
                        Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                            v = True
                        Case Else
                            v = False
                    End Select

                Case "Color"
                    v = sValor
                Case "Combo"
                    v = sValor
                Case "Documents"
                Case "Grid"
                    v = sValor
                Case "Link"
                    v = sValor
                Case "Memo"
                    v = sValor
                Case "Picture"
                Case "Progress"
                    v = CInt(sValor)
                Case "Rate"
                    v = CInt(sValor)
                Case "Spin"
                    v = CInt(sValor)
                Case "Standard"
                    Select Case .TipoMáscara
                        Case "%"
                            ' "." is turned into "," and read with "," as the decimal separator
                            ' in any culture, so "12.5" and "12,5" both give 12.5.
                            v = ADecimal(sValor)
                        Case "0"
                            v = CInt(sValor)
                        Case "9"
                            v = CInt(sValor)
                        Case "D", "G"
                            v = CDate(sValor)
                        Case "N", "M"
                            v = ADecimal(sValor)
                        Case Else
                            v = sValor
                    End Select
                Case Else
                    v = sValor
            End Select
        End With
        dtg.SetFocusedRowCellValue(sColumn, v)
    End Sub

    Public Sub Visualizar()
        Try
            ' Layout is updated before scrolling so the selected row exists on screen; errors here
            ' are ignored, and the grid is focused either way.
            dtg.UpdateLayout()
            view.ScrollIntoView(dtg.SelectedItem)
        Catch ex As Exception

        End Try
        MakeFocus()
    End Sub


End Class
