' Shows a DataTable in a WPF DataGrid whose columns are built from a collection of field controls
' (m6Text, m6Check, m6Picture, m6Doc, m6Gauge, m6Link), and keeps a "·"-joined key for the
' selected row. It also lets the user sort, search incrementally, filter, export to text or XML
' and load text or XML. Assigning Table runs Mostrar, which rebuilds the columns, binds the
' table's DefaultView and hooks RowChanged and ColumnChanged; Encolumnar and Filtrar then apply
' AutoEncolumnado and AutoFiltro. Selection moves lead to Código, which recomputes the key from
' columns whose header ends in "#" and raises m6Grid_CódigoChanged or m6Grid_Scroll, with the
' flags _Posicionant, _Scroll, _Mostrar and _Txt deciding whether it fires. dtg.Tag holds "Table"
' while the whole DefaultView is shown and "View" while a RowFilter is active, and most methods
' branch on it.
Imports System.IO
Imports System.Data.DataView
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Xml
Imports Microsoft.Windows.Themes

''' <summary>
''' Control DataGrid
''' </summary>
Public Class m6Grid
    Inherits UserControl

    ''' <summary>
    ''' Positions inside the "·"-separated Params string: AParams(eParámetros.Control) reads element
    ''' 0, MultiSelección element 1, and so on in declaration order.
    ''' </summary>
    Public Enum eParámetros
        Control
        MultiSelección
        LinkDBCheck
        AutoRefresh
    End Enum
    Private Enum ePageMode
        Primera = 1
        Siguiente = 2
        Anterior = 3
        Ultima = 4
    End Enum
    ''' <summary>
    ''' Chooses the text encoding used by AppendText, CreateText and OpenText. Defecto, and any
    ''' value the Encode setter rejects, falls through to System.Text.Encoding.Default.
    ''' </summary>
    Public Enum eEncoding
        Defecto
        Ascii
        UTF7
        UTF8
        Unicode
        UTF32
    End Enum
    ''' <summary>
    ''' m6Grid_CódigoChanged carries lCT True when raised from Código, Enter, BuscaGrid or
    ''' PosicionarGrid, and False when raised from a double-click, F5 or dtg_Select, so handlers can
    ''' tell a plain selection from an activation.
    ''' </summary>
    Public Event m6Grid_DobleClick(sender As Object, button As MouseButton)
    Public Event m6Grid_CódigoChanged(sender As Object, ByVal sCódigo As String, lCT As Boolean)
    Public Event m6Grid_Scroll(sender As Object, ByVal sCódigo As String)
    Public Event m6Grid_Scrolled(sender As Object)
    Public Event m6Grid_RowChanged(sender As Object, Action As DataRowAction)
    Public Event m6Grid_ColChanged(sender As Object, ByVal Colummn As DataColumn, ByVal ColText As Object)
    Public Event m6Grid_Lista(sender As Object)
    Public Event m6Grid_Refresh(sender As Object)
    Public Event m6Grid_ShowText(sender As Object, m6Text As m6Text)
    Public Event m6Grid_Resize(sender As Object)
    Public Event m6Grid_KeyDown(sender As UserControl, key As Key)

    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesRowEdited As New Collection
    Public AccionesColEdited As New Collection
    Public AccionesScrolled As New Collection
    Public AccionesScroll As New Collection

    ''' <summary>
    ''' Set by dtg_Sorting so that the next dtg_LayoutUpdated, which runs after the grid has
    ''' re-sorted, selects the first row and recomputes the key; dtg_LayoutUpdated and MostrarRows
    ''' clear it.
    ''' </summary>
    Private _SortClick As Boolean
    ''' <summary>
    ''' Forces the next Código call to raise its event even when the key has not changed; Mostrar
    ''' and NewRow set it and Código clears it.
    ''' </summary>
    Private _Mostrar As Boolean
    ''' <summary>
    ''' While True, Código raises m6Grid_Scroll for each new key instead of m6Grid_CódigoChanged;
    ''' only Scroll and PosicionarGrid change it.
    ''' </summary>
    Private _Scroll As Boolean
    ''' <summary>
    ''' True while AutoRefresh is off; only then does btnFiltra_IsVisibleChanged swap btnR against
    ''' btnFilter.
    ''' </summary>
    Private _VisAR As Boolean
    ''' <summary>
    ''' Total row count captured when Mostrar binds the table; MostrarRows shows it alone or as the
    ''' denominator of the filtered count, and later row additions do not change it.
    ''' </summary>
    Private _Rows As Integer
    ''' <summary>
    ''' Set while AppendText or CreateText walk the rows by moving the selection, so
    ''' dtg_SelectionChanged does not run Código for every exported row.
    ''' </summary>
    Private _Txt As Boolean
    ''' <summary>
    ''' Last column change ColChanged forwarded. It suppresses repeated notifications for the same
    ''' row, column and value, and InvalidarColChanged uses its row to revert edits.
    ''' </summary>
    Private _UltimColChanged As DataColumnChangeEventArgs = Nothing
    ''' <summary>
    ''' Built by Mostrar from the visible read-only m6Text with the largest Tamaño; Ctrl followed by
    ''' A in dtg_PreviewKeyDown fills it with the selected row's value and hands it out through
    ''' m6Grid_ShowText.
    ''' </summary>
    Private _TextShow As m6Text = Nothing
    ''' <summary>
    ''' Both dialogs are kept for the life of the control; the Fichero overloads set their filter
    ''' and default extension before each showing.
    ''' </summary>
    Private ReadOnly _Sfd As New Microsoft.Win32.SaveFileDialog
    Private ReadOnly _Ofd As New Microsoft.Win32.OpenFileDialog

    Private _Descripción As String = ""
    Public Property Descripción As String
        Get
            Return _Descripción
        End Get
        Set(sValue As String)
            _Descripción = sValue
        End Set
    End Property

    Private _Posicionant As Boolean = False
    Public Property Posicionant() As Boolean
        Get
            Return _Posicionant
        End Get
        Set(lValue As Boolean)
            _Posicionant = lValue
        End Set
    End Property

    ''' <summary>
    ''' Field of the column last sorted by the user; BuscaGrid searches in it. It is "" after
    ''' Mostrar or btnR_Click, and while btnFilter_Click has a header filter applied.
    ''' </summary>
    Private _ColSort As String = ""
    Public ReadOnly Property ColSort() As String
        Get
            Return _ColSort
        End Get
    End Property

    ''' <summary>
    ''' Holds "Ascending" or "Descending" as tracked by dtg_Sorting, or "" while a header filter is
    ''' applied; BuscaGrid compares it with "Ascending" to choose its search direction.
    ''' </summary>
    Private _SortAscDesc As String = "Ascending"
    Public ReadOnly Property SortAscDesc() As String
        Get
            Return _SortAscDesc
        End Get
    End Property

    ''' <summary>
    ''' Path used by every export and import method. The Fichero overloads set it from a dialog or a
    ''' given name, and an empty value makes the calling method stop before touching any file.
    ''' </summary>
    Private _FileTxt As String = ""
    Public Property FileTxt() As String
        Get
            Return _FileTxt
        End Get
        Set(value As String)
            _FileTxt = value
        End Set
    End Property

    Public ReadOnly Property Row() As Integer
        Get
            Return dtg.SelectedIndex
        End Get
    End Property

    ''' <summary>
    ''' Key of the selected row as last computed by Código. It starts as "·" rather than "", so a
    ''' first Código that yields an empty key still differs from it and raises its event.
    ''' </summary>
    Private _CódigoDtg As String = "·"
    Public Property CódigoDtg() As String
        Get
            Return _CódigoDtg
        End Get
        Set(value As String)
            _CódigoDtg = value
        End Set
    End Property

    Private _Filtro As String = ""
    Public ReadOnly Property Filtro() As String
        Get
            ' In "Table" mode this returns "" whatever _Filtro holds, so callers see an empty
            ' filter whenever the whole DefaultView is shown.
            If CStr(dtg.Tag) = "Table" Then
                Return ""
            Else
                Return _Filtro
            End If
        End Get
    End Property

    Public ReadOnly Property Encolumnado() As String
        Get
            Dim sRet As String = ""
            ' For each display position from 0 upward, the inner loop finds the column with that
            ' DisplayIndex and appends its field, so columns dragged into the order B, A give
            ' "B·A", the same form Encolumnar reads back.
            For nPass As Integer = 0 To dtg.Columns.Count - 1
                For Each dtgCol As DataGridBoundColumn In dtg.Columns
                    If dtgCol.DisplayIndex = nPass Then
                        If Not String.IsNullOrEmpty(sRet) Then
                            sRet &= "·"
                        End If
                        sRet &= dtgCol.SortMemberPath
                        Exit For
                    End If
                Next
            Next
            Return sRet
        End Get
    End Property

    Friend ReadOnly Property DataRow() As DataRow
        Get
            ' Prefers SelectedItem and falls back to CurrentItem. An unbound grid, no item at all,
            ' or an item that is not a DataRowView all give Nothing.
            If IsNothing(dtg.ItemsSource) Then
                Return Nothing
            Else
                Try
                    If IsNothing(dtg.SelectedItem) Then
                        If IsNothing(dtg.CurrentItem) Then
                            Return Nothing
                        Else
                            Return CType(dtg.CurrentItem, DataRowView).Row
                        End If
                    Else
                        Return CType(dtg.SelectedItem, DataRowView).Row
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property

    Private _Table As DataTable = Nothing
    Public Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            ' Any filter on the previous table is cleared before anything else, even when the new
            ' value is Nothing.
            If Not IsNothing(_Table) Then
                If CStr(dtg.Tag) <> "Table" Then Filtrar("")
            End If
            ' Assigning Nothing stops here, so _Table and its handlers stay as they were.
            If Not IsNothing(value) Then
                If Not IsNothing(_Table) Then
                    ' Detaching the old table's handlers before Mostrar attaches new ones leaves
                    ' exactly one RowChanged and one ColumnChanged subscription per assignment,
                    ' even when the same table is assigned twice.
                    RemoveHandler _Table.RowChanged, AddressOf RowChanged
                    RemoveHandler _Table.ColumnChanged, AddressOf ColChanged
                End If
                _Table = value
                Mostrar()
                Encolumnar(_AutoEncolumnado) 'Ho he de fer aquí per a que en l'event Mostrar no s'estiga generant infinitament
                ' Filtrar runs when either setting is non-empty. With only AutoEncolumnado set it
                ' is called with "", which rebinds the whole DefaultView after any column rebuild
                ' Encolumnar made.
                If Not String.IsNullOrEmpty(_AutoFiltro) Or Not String.IsNullOrEmpty(_AutoEncolumnado) Then Filtrar(_AutoFiltro)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field controls in column order, held in a 1-based VB Collection. Mostrar builds one grid
    ''' column per control, and Encolumnar and MoverColumna reorder it.
    ''' </summary>
    Private ReadOnly _Columns As New Collection
    Public ReadOnly Property Columns() As Collection
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Default property: Me("Field") returns the selected row's Field value as text; no selection,
    ''' DBNull or an unknown field all return "".
    ''' </summary>
    Default Public ReadOnly Property Texto(ByVal sLinkDB_value As String) As String
        Get
            If IsNothing(dtg.SelectedItem) Then
                Return ""
            Else
                Try
                    If IsDBNull(CType(dtg.SelectedItem, DataRowView).Item(sLinkDB_value)) Then
                        Return ""
                    End If
                    Return CStr(CType(dtg.SelectedItem, DataRowView).Item(sLinkDB_value))
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Get
    End Property

    Private _AParams() As String
    Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            ' Indices past the end of the split array return "", so a short Params string reads as
            ' empty parameters rather than failing.
            If _AParams.GetLength(0) > Indice Then Return _AParams(Indice).Trim
            Return ""
        End Get
    End Property

    Private _Params As String
    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' Params is split as soon as it is set; with the constructor's value, element 0 is
            ' "m6Grid" and the remaining elements are empty.
            _AParams = value.Split("·"c)
        End Set
    End Property

    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Private _LinkForm As Integer = 0
    Public Property LinkForm() As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            _LinkForm = value
        End Set
    End Property

    Public Shadows Property Editable() As Boolean
        Get
            Return Not dtg.IsReadOnly
        End Get
        Set(value As Boolean)
            ' Either value also turns off the grid's own row adding and deleting; rows are added
            ' through NewRow and removed through DelRow.
            dtg.IsReadOnly = Not value
            dtg.CanUserAddRows = False
            dtg.CanUserDeleteRows = False
        End Set
    End Property

    Private _MultiSelección As Boolean = False
    Public Property MultiSelección() As Boolean
        Get
            Return _MultiSelección
        End Get
        Set(value As Boolean)
            _MultiSelección = value
        End Set
    End Property

    Private _AutoRefresh As Boolean = True
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            ' Turning auto refresh off shows btnR, whose click raises m6Grid_Refresh, and sets
            ' _VisAR so btnR gives way to btnFilter while a filter button is visible.
            If value Then
                _AutoRefresh = True
                _VisAR = False
                btnR.Visibility = Visibility.Collapsed
            Else
                _AutoRefresh = False
                _VisAR = True
                btnR.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Private _KPIs As Boolean = False
    Public Property KPIs() As Boolean
        Get
            Return _KPIs
        End Get
        Set(value As Boolean)
            _KPIs = value
            ' True keeps only row headers, hiding the column headers that dtg_MouseDown uses to
            ' start a filter.
            If _KPIs Then
                dtg.HeadersVisibility = DataGridHeadersVisibility.Row
            Else
                dtg.HeadersVisibility = DataGridHeadersVisibility.All
            End If
        End Set
    End Property

    Private _DataRW As m6DataRW = Nothing
    Public Property DataRW() As m6DataRW
        Get
            Return _DataRW
        End Get
        Set(value As m6DataRW)
            _DataRW = value
        End Set
    End Property

    Private _Lista As Boolean = False
    Public Shadows Property Lista() As Boolean
        Get
            Return _Lista
        End Get
        Set(lValue As Boolean)
            _Lista = lValue
            If _Lista Then
                btnList.Visibility = Visibility.Visible
            Else
                btnList.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Friend ReadOnly Property EstatDataRW() As Integer
        Get
            ' With a selected row, a row without a state value counts as Actiu; with no selection
            ' the result is Inactiu. DataRow("m6DataRWEstado") reads through the DataRow property.
            If dtg.SelectedIndex >= 0 Then
                If IsDBNull(DataRow("m6DataRWEstado")) Then
                    Return eEstatData.Actiu
                Else
                    Return CInt(DataRow("m6DataRWEstado"))
                End If
            Else
                Return eEstatData.Inactiu
            End If
        End Get
    End Property

    Public Shadows Property VisibleOpciones() As Boolean
        Get
            Return pan.IsVisible
        End Get
        Set(value As Boolean)
            If value Then
                pan.Visibility = Visibility.Visible
            Else
                ' Hidden rather than Collapsed, so the panel keeps its layout space.
                pan.Visibility = Visibility.Hidden
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filter expression that the Table setter passes to Filtrar on each assignment.
    ''' </summary>
    Private _AutoFiltro As String = ""
    Public Property AutoFiltro() As String
        Get
            Return _AutoFiltro
        End Get
        Set(sValue As String)
            _AutoFiltro = sValue
        End Set
    End Property

    ''' <summary>
    ''' "·"-separated field order that the Table setter passes to Encolumnar on each assignment, in
    ''' the format Encolumnado returns.
    ''' </summary>
    Private _AutoEncolumnado As String = ""
    Public Property AutoEncolumnado() As String
        Get
            Return _AutoEncolumnado
        End Get
        Set(sValue As String)
            _AutoEncolumnado = sValue
        End Set
    End Property

    Public Shadows Property MostrandoRows As Boolean
        Get
            Return tbkRows.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            ' btnList comes back only when Lista is also True; hiding the row count always
            ' collapses it.
            If value Then
                tbkRows.Visibility = Visibility.Visible
                If _Lista Then
                    btnList.Visibility = Visibility.Visible
                Else
                    btnList.Visibility = Visibility.Collapsed
                End If
            Else
                tbkRows.Visibility = Visibility.Hidden
                btnList.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property
    ''' <summary>
    ''' True while txtSearch has keyboard focus, as maintained by its focus handlers.
    ''' </summary>
    Private _InSearch As Boolean = False
    Public ReadOnly Property InSearch As Boolean
        Get
            Return _InSearch
        End Get
    End Property

    ''' <summary>
    ''' Attribute text that XML_Write inserts into the root element; when empty, the root keeps the
    ''' DataSet's default name.
    ''' </summary>
    Private _DocumentXML As String = ""
    Public Property DocumentXML As String
        Get
            Return _DocumentXML
        End Get
        Set(value As String)
            _DocumentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Used by Mostrar only to load an m6Text mask by its MáscaraLinkDB name.
    ''' </summary>
    Private _Conexión As m6ConexiónDB = Nothing
    Friend WriteOnly Property Conexión As m6ConexiónDB
        Set(value As m6ConexiónDB)
            _Conexión = value
        End Set
    End Property

    Private _Encode As Integer = eEncoding.Defecto
    Public Property Encode As Integer
        Get
            Return _Encode
        End Get
        Set(value As Integer)
            ' Only 1 to 5, the non-default members of eEncoding, are kept; any other value, such
            ' as 7 or -1, becomes Defecto.
            If value < 1 Or value > 5 Then
                _Encode = eEncoding.Defecto
            Else
                _Encode = value
            End If
        End Set
    End Property

    Public WriteOnly Property Táctil As Boolean
        Set(value As Boolean)
            If value Then
                ' Relies on the first entry in dtg.Resources being a Style whose first trigger's
                ' first setter is the one to change; setting False changes nothing.
                CType(CType(CType(dtg.Resources.Values(0), Style).Triggers(0), Trigger).Setters(0), Setter).Value = 40.0
                dtg.MinRowHeight = 32
                dtg.RowHeaderWidth = 40
                dtg.MinWidth = 32
                dtg.FontSize = 13
            End If
        End Set
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' Aquesta crida és requerida pel Dissenyador.
        InitializeComponent()
        ' Afageix tota inicialització després de la crida a InitializeComponent().
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)
        ' The Language set just above makes binding StringFormat use the current culture instead
        ' of the WPF default. Params starts as "m6Grid" followed by empty elements, so every other
        ' AParams index reads "".
        Params = "m6Grid····················"
        Lista = False
        With dtg
            .AutoGenerateColumns = False
            .ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader
            .SelectionMode = DataGridSelectionMode.Single
            ' Tag "Table" marks the unfiltered mode that Filtro, Filtrar and MostrarRows test.
            ' Mostrar turns AutoGenerateColumns on only when no field controls are registered.
            .Tag = "Table"
        End With
    End Sub

    Private Sub btnFilter_Click(sender As Object) Handles btnFilter.Button1_Click
        ' These static locals keep the sort column and direction across clicks: applying a header
        ' filter stores and clears them, and removing it restores them.
        Static sColSortAnt As String
        Static sSortAscDescAnt As String
        ' An empty tbkSearch (no column chosen) or a button already tagged "Desfiltrar" removes
        ' the filter. Otherwise tbkSearch holds the field name from the header click and txtSearch
        ' the like pattern.
        If String.IsNullOrEmpty(tbkSearch.Text) Or CStr(btnFilter.Tag) = "Desfiltrar" Then
            _ColSort = sColSortAnt
            _SortAscDesc = sSortAscDescAnt
            Filtrar("", "")
        Else
            sColSortAnt = _ColSort
            sSortAscDescAnt = _SortAscDesc
            _ColSort = ""
            _SortAscDesc = ""
            Filtrar(tbkSearch.Text, txtSearch.Text.Trim)
        End If

        panSearch.Visibility = Visibility.Hidden
        ' Filtrar(sColumna, sValor) leaves the button alone, so its state is toggled here; after a
        ' filter is removed the button is also collapsed.
        If CStr(btnFilter.Tag) = "Filtrar" Then
            btnFilter.Tag = "Desfiltrar"
        Else
            btnFilter.Tag = "Filtrar"
            btnFilter.Visibility = Visibility.Collapsed
        End If
    End Sub
    Private Sub btnFiltra_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles btnFilter.IsVisibleChanged
        ' While auto refresh is off, btnR and btnFilter take turns, and btnR is shown only when
        ' btnFilter is not visible.
        If _VisAR Then
            If btnFilter.Visibility = Visibility.Visible Then
                btnR.Visibility = Visibility.Collapsed
            Else
                btnR.Visibility = Visibility.Visible
            End If
        End If
    End Sub
    Private Sub btnList_Button1_Click(sender As Object) Handles btnList.Button1_Click
        RaiseEvent m6Grid_Lista(Me)
    End Sub
    Private Sub btnR_Click(sender As Object) Handles btnR.Button1_Click
        ' Resets sort tracking to the defaults Mostrar uses before asking the host to refresh.
        _ColSort = ""
        _SortAscDesc = "Ascending"
        RaiseEvent m6Grid_Refresh(Me)
        MakeFocus()
    End Sub

    Private Sub cmOpciones_CopiaCelda_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_CopiaCelda.Click
        Try
            ' Reads the selected row's value for the current column through the default Texto
            ' property; any failure, such as no current column, copies nothing.
            Dim oText As String = Me(dtg.CurrentColumn.SortMemberPath)
            If IsNothing(oText) Then
                Clipboard.SetText("")
            Else
                Clipboard.SetText(oText)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub cmOpciones_CopiaFilas_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_CopiaFilas.Click
        ' Uses the grid's own Copy command, so headers are included as ClipboardCopyMode sets;
        ' unchecking the mode afterwards returns the grid to single selection.
        ApplicationCommands.Copy.Execute(Nothing, dtg)
        cmOpciones_ModoSelección.IsChecked = False
    End Sub
    Private Sub cmOpciones_ModoSelección_Checked(sender As Object, e As RoutedEventArgs) Handles cmOpciones_ModoSelección.Checked
        ' Extended selection and the copy-rows menu item are switched on together here and off
        ' together below.
        dtg.SelectionMode = DataGridSelectionMode.Extended
        cmOpciones_CopiaFilas.IsEnabled = True
    End Sub
    Private Sub cmOpciones_ModoSelección_Unchecked(sender As Object, e As RoutedEventArgs) Handles cmOpciones_ModoSelección.Unchecked
        dtg.SelectionMode = DataGridSelectionMode.Single
        cmOpciones_CopiaFilas.IsEnabled = False
    End Sub


    Private Sub ColChanged(sender As Object, e As DataColumnChangeEventArgs)
        ' Changes to the check and state fields are always forwarded and never start an edit. This
        ' branch also receives the nested state change that EditRow makes on the selected row.
        If e.Column.ColumnName = "m6GridCheck" Or e.Column.ColumnName = "m6DataRWEstado" Then
            _UltimColChanged = e
            RaiseEvent m6Grid_ColChanged(Me, e.Column, e.ProposedValue)
        ElseIf IsNothing(_UltimColChanged) Then
            ' The first ordinary change marks the selected row Escriure through EditRow; EditRow's
            ' own state change passes through the first branch before _UltimColChanged is
            ' overwritten here.
            EditRow()
            _UltimColChanged = e
            RaiseEvent m6Grid_ColChanged(Me, e.Column, e.ProposedValue)
        Else
            ' Later changes are forwarded only when the column, row or proposed value differs from
            ' the last one, so the same value reported twice for the same cell reaches the host
            ' once.
            If Not e.Column.Equals(_UltimColChanged.Column) Or Not e.Row.Equals(_UltimColChanged.Row) Or Not e.ProposedValue.Equals(_UltimColChanged.ProposedValue) Then
                ' Only a row without a state yet is sent to EditRow, so rows already marked keep
                ' their state.
                If IsDBNull(e.Row("m6DataRWEstado")) Then EditRow()
                _UltimColChanged = e
                RaiseEvent m6Grid_ColChanged(Me, e.Column, e.ProposedValue)
            End If
        End If
    End Sub
    Private Sub dtg_LayoutUpdated(sender As Object, e As EventArgs) Handles dtg.LayoutUpdated
        ' LayoutUpdated fires often; _SortClick limits this work to the first layout pass after a
        ' header sort.
        If _SortClick Then
            If dtg.Items.Count > 0 Then dtg.SelectedIndex = 0
            Código()
            _SortClick = False
        End If
    End Sub
    Private Sub dtg_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dtg.MouseDoubleClick

        ' Hit-tests the double-click point and compares element type names. It reacts to a Border
        ' belonging to a row or cell, a text view or an image, or the bare ScrollViewer of an
        ' empty table; clicks on headers and other chrome are ignored.
        Dim Obj As System.Windows.IInputElement = dtg.InputHitTest(e.GetPosition(Me.dtg))
        If Not IsNothing(Obj) Then
            If Obj.ToString = "System.Windows.Controls.Border" Then
                ' Splitting TemplatedParent.ToString at ":" keeps the type name even when ToString
                ' appends content after it.
                If CType(Obj, System.Windows.Controls.Border).TemplatedParent.ToString.Split(":"c)(0) = "System.Windows.Controls.DataGridRow" Or CType(Obj, System.Windows.Controls.Border).TemplatedParent.ToString.Split(":"c)(0) = "System.Windows.Controls.DataGridCell" Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                    Exit Sub
                End If
            ElseIf Obj.ToString = "System.Windows.Controls.TextBoxView" Or Obj.ToString = "System.Windows.Controls.Image" Then
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                Exit Sub
            ElseIf Not IsNothing(_Table) Then
                If Obj.ToString = "System.Windows.Controls.ScrollViewer" And _Table.Rows.Count = 0 Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                End If
            End If
        End If
    End Sub



    Private Sub dtg_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dtg.MouseDown
        Dim sCabecera As String = ""
        ' A header's TextBlock or border carries the header text as its DataContext when it is a
        ' String; cell clicks leave sCabecera empty.
        If TypeOf e.OriginalSource Is TextBlock Then
            If TypeOf CType(e.OriginalSource, TextBlock).DataContext Is String Then
                sCabecera = CType(CType(e.OriginalSource, TextBlock).DataContext, String)
            End If
        ElseIf TypeOf e.OriginalSource Is DataGridHeaderBorder Then
            If TypeOf CType(e.OriginalSource, DataGridHeaderBorder).DataContext Is String Then
                sCabecera = CType(CType(e.OriginalSource, DataGridHeaderBorder).DataContext, String)
            End If
        End If

        ' Outside headers the options menu is available; on a header the menu is removed so the
        ' click opens the search panel instead.
        If String.IsNullOrEmpty(sCabecera) Then
            dtg.ContextMenu = cmOpciones
        Else
            dtg.ContextMenu = Nothing
            ' Puts the panel in filter mode for that column: tbkSearch gets the field name, and
            ' txtSearch gets "*" with the caret before it, so typing abc gives the pattern abc*.
            tbkSearch.Text = ColumnaCabecera(sCabecera)
            panSearch.Visibility = Visibility.Visible
            btnFilter.Visibility = Visibility.Visible
            btnFilter.Tag = "Filtrar"
            txtSearch.Text = "*"
            txtSearch.Focus()
            txtSearch.SelectionStart = 0
        End If

    End Sub

    Private Sub dtg_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dtg.PreviewKeyDown
        ' Only active when no DataRW is attached. nKey is the previously pressed key, not a held
        ' modifier, so pressing Ctrl and then A shows the long text; F5 acts as a left
        ' double-click.
        If IsNothing(_DataRW) Then
            Static nKey As Key = Key.None
            Select Case e.Key
                Case Key.A
                    If nKey = Key.RightCtrl Or nKey = Key.LeftCtrl Then
                        If Not IsNothing(_TextShow) Then
                            e.Handled = True
                            _TextShow.Texto = Me(_TextShow.LinkDB)
                            RaiseEvent m6Grid_ShowText(Me, _TextShow)
                        End If
                    End If
                Case Key.F5
                    e.Handled = True
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)
                ' Enter reports the key with lCT True and hands the key to the host; Tab and
                ' Escape are swallowed and only forwarded through m6Grid_KeyDown.
                Case Key.Enter
                    e.Handled = True
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                    RaiseEvent m6Grid_KeyDown(Me, e.Key)
                Case Key.Tab, Key.Escape
                    e.Handled = True
                    RaiseEvent m6Grid_KeyDown(Me, e.Key)
            End Select
            ' Stored after the Select so the next keystroke can check whether this one was Ctrl.
            nKey = e.Key

        End If
    End Sub
    Private Sub dtg_Select(sender As Object, e As RoutedEventArgs)
        ' Acts as a left-button double-click after focusing the current cell or the search box.
        MakeFocus()
        RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
        RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)
    End Sub
    Private Sub dtg_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dtg.SelectionChanged
        ' Skipped during exports. With a table bound, Código runs only when something is selected
        ' or the table is empty, so the moment Filtrar clears the selection does not blank the
        ' key.
        If Not _Txt Then
            If IsNothing(_Table) Then
                Código()
            ElseIf _Table.Rows.Count = 0 Or Not IsNothing(dtg.SelectedItem) Then
                Código()
            End If
        End If
    End Sub


    Private Sub dtg_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles dtg.Sorting
        Dim sCol As String
        ' Tracks the direction: a second click on the same column flips it and a new column starts
        ' ascending. e.Handled stays False, so the grid performs the sort itself.
        sCol = e.Column.SortMemberPath
        _SortClick = True
        If sCol = _ColSort Then
            _SortAscDesc = CStr(IIf(_SortAscDesc = "Ascending", "Descending", "Ascending"))
        Else
            _ColSort = sCol
            _SortAscDesc = "Ascending"
        End If

        ' Showing the field with btnFilter collapsed puts txtSearch in incremental-search mode,
        ' because txtSearch_TextChanged searches only while btnFilter is not visible.
        tbkSearch.Text = _ColSort
        panSearch.Visibility = Visibility.Visible
        btnFilter.Visibility = Visibility.Collapsed
        dtg.UpdateLayout()
        MakeFocus()
    End Sub

    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            ' Only additions, changes and deletions reach the host; Commit, Rollback and other
            ' actions are dropped, and exceptions from host handlers are swallowed.
            If e.Action = DataRowAction.Add Or e.Action = DataRowAction.Change Or e.Action = DataRowAction.Delete Then
                RaiseEvent m6Grid_RowChanged(Me, e.Action)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub txtSearch_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtSearch.GotKeyboardFocus
        _InSearch = True
    End Sub
    Private Sub txtSearch_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtSearch.LostKeyboardFocus
        _InSearch = False
    End Sub
    Private Sub txtSearch_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.PreviewKeyDown
        ' Enter is consumed in the search box and applies the filter only in filter mode, when
        ' btnFilter is visible.
        If e.Key = Key.Enter Then
            e.Handled = True
            If btnFilter.IsVisible Then
                btnFilter.PerformClick(True)
            End If
        End If
    End Sub
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        ' In sort mode each non-empty edit runs BuscaGrid; MostrarRows's own clearing of the box
        ' fails the empty check and does nothing.
        If btnFilter.Visibility <> Visibility.Visible Then
            If Not String.IsNullOrEmpty(txtSearch.Text) Then BuscaGrid(txtSearch.Text.Trim())
        End If
    End Sub

    Public Sub Abajo()
        With dtg
            ' With no selection (Row -1) nothing moves; errors from moving past the end are
            ' ignored.
            If Row >= 0 Then
                Try
                    .SelectedIndex += 1
                    Código()
                Catch ex As Exception

                End Try
            End If
        End With
        ' Scrolling into view is skipped while _Posicionant is set by a positioning walk.
        If Not _Posicionant Then Visualizar()
    End Sub
    ''' <summary>
    ''' Appends each row of the current view, from the first, as one fixed-width line made from the
    ''' visible m6Text, m6Check and m6Link controls, with no separators. An empty sFile reuses
    ''' _FileTxt. A .txt, .csv or .xml name loses its extension and Fichero joins it back, and .xml
    ''' switches to UTF-8. Any other extension is upper-cased, so out.dat is written as out.DAT.
    ''' </summary>
    Public Sub AppendText(Optional sFile As String = "")
        Dim sExt As String = "TXT"
        Dim nEncode As Integer = _Encode
        Dim nLast As Integer
        Dim nSelectedItem As Integer
        ' Nothing is written without a selection or with an empty table; _Table must be set.
        If dtg.SelectedIndex = -1 OrElse _Table.Rows.Count = 0 Then Exit Sub
        If Not String.IsNullOrEmpty(sFile) Then
            If sFile.ToLower.EndsWith(".txt") Then
                sExt = "txt"
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.ToLower.EndsWith(".csv") Then
                sExt = "csv"
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.ToLower.EndsWith(".xml") Then
                sExt = "xml"
                sFile = sFile.Substring(0, sFile.Length - 4)
                nEncode = eEncoding.UTF8
            ElseIf IO.Path.HasExtension(sFile) Then
                sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
                sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
            End If
            Fichero(sFile, sExt)
        End If
        ' Cancelling a dialog leaves _FileTxt empty, and the export stops here.
        If String.IsNullOrEmpty(_FileTxt) Then Exit Sub
        Try
            nLast = 0
            nSelectedItem = dtg.SelectedIndex
            Dim MyEncode As System.Text.Encoding = System.Text.Encoding.Default
            Select Case nEncode
                Case eEncoding.Ascii
                    MyEncode = System.Text.Encoding.ASCII
                Case eEncoding.Unicode
                    MyEncode = System.Text.Encoding.Unicode
                Case eEncoding.UTF32
                    MyEncode = System.Text.Encoding.UTF32
                Case eEncoding.UTF7
                    MyEncode = System.Text.Encoding.UTF7
                Case eEncoding.UTF8
                    MyEncode = System.Text.Encoding.UTF8
            End Select
            Using sWrite As New StreamWriter(_FileTxt, True, MyEncode)
                With dtg
                    ' Rows are read by moving the selection from row 0; _Txt keeps
                    ' SelectionChanged quiet, and the original selection is restored after the
                    ' file is closed.
                    _Txt = True
                    .SelectedIndex = 0
                    Dim sText As String
                    Do
                        sText = ""
                        For Each ctl As Control In _Columns
                            Dim sCtl As String = ""
                            Dim nLarg As Integer = 0
                            Dim nColum As Integer = 0
                            ' Hidden controls leave sCtl empty and nLarg 0, so they add nothing to
                            ' the line.
                            If ctl.Visibility = Visibility.Visible Then
                                If TypeOf ctl Is m6Text Then
                                    Dim m6Text As m6Text = CType(ctl, m6Text)
                                    nColum = ColumnaLink(m6Text.LinkDB)
                                    Dim oText As Object = CType(.SelectedItem, DataRowView).Item(m6Text.LinkDB)
                                    If IsDBNull(oText) Then
                                        m6Text.Texto = ""
                                    Else
                                        m6Text.Texto = CStr(oText)
                                    End If
                                    ' CR LF pairs are removed so that each row stays on a single
                                    ' line.
                                    sCtl = m6Text.Texto.Replace(Chr(13) & Chr(10), "")
                                    nLarg = m6Text.Tamaño
                                ElseIf TypeOf ctl Is m6Check Then
                                    Dim m6Check As m6Check = CType(ctl, m6Check)
                                    nColum = ColumnaLink(m6Check.LinkDB)
                                    ' DBNull and False both write "0" and True writes "1", always
                                    ' one character wide.
                                    sCtl = CStr(IIf(Not IsDBNull(CType(.SelectedItem, DataRowView).Item(m6Check.LinkDB)) AndAlso CBool(CType(.SelectedItem, DataRowView).Item(m6Check.LinkDB)), "1", "0"))
                                    nLarg = 1
                                ElseIf TypeOf ctl Is m6Link Then
                                    Dim m6Link As m6Link = CType(ctl, m6Link)
                                    nColum = ColumnaLink(m6Link.LinkDB)
                                    sCtl = CType(.SelectedItem, DataRowView).Item(m6Link.LinkDB).ToString
                                    ' A link value's width is its own length, so it is written
                                    ' without padding or cutting.
                                    nLarg = sCtl.Length
                                End If
                            End If
                            ' nLarg is tested as a Boolean, so a width of 0 writes the text
                            ' unchanged. Longer text is cut; shorter text is right-aligned when
                            ' the column's StringFormat starts with N, M or %, otherwise
                            ' left-aligned. For example, width 5 turns 12 in an N2 column into
                            ' three spaces then 12, and AB into AB followed by three spaces.
                            If nLarg Then
                                If sCtl.Length > nLarg Then
                                    sCtl = sCtl.Substring(0, nLarg)
                                ElseIf sCtl.Length < nLarg Then
                                    If CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("N") Or CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("M") Or CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("%") Then
                                        sCtl = sCtl.PadLeft(nLarg)
                                    Else
                                        sCtl = sCtl.PadRight(nLarg)
                                    End If
                                End If
                            End If
                            sText &= sCtl
                        Next
                        sWrite.WriteLine(sText)
                        .SelectedIndex += 1
                        ' The walk ends when a step leaves SelectedIndex where it was before the
                        ' step.
                        If .SelectedIndex = nLast Then Exit Do
                        nLast = .SelectedIndex
                    Loop
                End With
                sWrite.Close()
            End Using
            dtg.SelectedIndex = nSelectedItem
            _Txt = False
        Catch ex As Exception
            _Txt = False
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub Arriba()
        With dtg
            ' Moves up only when the selection is past the first row; unlike Abajo, it always
            ' scrolls the selection into view.
            If Row > 0 Then
                Try
                    .SelectedIndex -= 1
                    Código()
                Catch ex As Exception

                End Try
            End If
        End With
        Visualizar()
    End Sub
    ''' <summary>
    ''' Incremental search in the sorted column _ColSort. It moves the selection one row at a time
    ''' from the current row toward the typed prefix, comparing upper-cased text with ª, º and
    ''' accented vowels folded to plain letters. Example in ascending order A, B, CA searching C: A
    ''' steps to B, B steps to CA, and CA matches.
    ''' </summary>
    Private Sub BuscaGrid(sValor As String)
        Dim nPLastIndex As Integer = -1
        Dim Tot As DataView = dtg.ItemsSource
        ' A view with rows but no selection starts at row 0; if nothing can be selected or the
        ' value is empty, MostrarRows resets the search box.
        If dtg.SelectedIndex = -1 And Tot.Count > 0 Then dtg.SelectedIndex = 0
        If dtg.SelectedIndex = -1 Or String.IsNullOrEmpty(sValor) Then MostrarRows() : Exit Sub
        ' While set, Código run from SelectionChanged updates the key without raising
        ' CódigoChanged for each intermediate row.
        _Posicionant = True
        Dim sCodAct As String
        Dim sCodBus As String
        Dim nIncrem As Integer
        With dtg
            Do
                sCodAct = Me(_ColSort).ToUpper
                sCodBus = sValor.ToUpper
                ' nIncrem starts in the sort direction and is reversed when the current value
                ' already sorts after the prefix; for example, ascending from D searching B steps
                ' upward.
                nIncrem = CInt(IIf(_SortAscDesc = "Ascending", 1, -1))
                sCodAct = sCodAct.Replace("ª", "A")
                sCodAct = sCodAct.Replace("º", "O")
                sCodAct = sCodAct.Replace("Á", "A") : sCodAct = sCodAct.Replace("À", "A") : sCodAct = sCodAct.Replace("Ä", "A")
                sCodAct = sCodAct.Replace("É", "E") : sCodAct = sCodAct.Replace("È", "E") : sCodAct = sCodAct.Replace("Ë", "E")
                sCodAct = sCodAct.Replace("Í", "I") : sCodAct = sCodAct.Replace("Ì", "I") : sCodAct = sCodAct.Replace("Ï", "I")
                sCodAct = sCodAct.Replace("Ó", "O") : sCodAct = sCodAct.Replace("Ò", "O") : sCodAct = sCodAct.Replace("Ö", "O")
                sCodAct = sCodAct.Replace("Ú", "U") : sCodAct = sCodAct.Replace("Ù", "U") : sCodAct = sCodAct.Replace("Ü", "U")

                sCodBus = sCodBus.Replace("ª", "A")
                sCodBus = sCodBus.Replace("º", "O")
                sCodBus = sCodBus.Replace("Á", "A") : sCodBus = sCodBus.Replace("À", "A") : sCodBus = sCodBus.Replace("Ä", "A")
                sCodBus = sCodBus.Replace("É", "E") : sCodBus = sCodBus.Replace("È", "E") : sCodBus = sCodBus.Replace("Ë", "E")
                sCodBus = sCodBus.Replace("Í", "I") : sCodBus = sCodBus.Replace("Ì", "I") : sCodBus = sCodBus.Replace("Ï", "I")
                sCodBus = sCodBus.Replace("Ó", "O") : sCodBus = sCodBus.Replace("Ò", "O") : sCodBus = sCodBus.Replace("Ö", "O")
                sCodBus = sCodBus.Replace("Ú", "U") : sCodBus = sCodBus.Replace("Ù", "U") : sCodBus = sCodBus.Replace("Ü", "U")
                If sCodAct.StartsWith(sCodBus) Then Exit Do
                If String.Compare(sCodAct, sCodBus, StringComparison.CurrentCultureIgnoreCase) > 0 Then nIncrem = CInt(IIf(_SortAscDesc = "Ascending", -1, 1))
                .SelectedIndex += nIncrem
                ' The selection did not move (same index as the last step, or -1), so the walk has
                ' hit an end: the last index is restored and MostrarRows clears and hides the
                ' search box.
                If .SelectedIndex = nPLastIndex Or .SelectedIndex = -1 Then
                    .SelectedIndex = nPLastIndex
                    MostrarRows()
                    Exit Do
                Else
                    nPLastIndex = .SelectedIndex
                    sCodAct = Me(_ColSort).ToUpper
                    sCodAct = sCodAct.Replace("ª", "A")
                    sCodAct = sCodAct.Replace("º", "O")
                    sCodAct = sCodAct.Replace("Á", "A") : sCodAct = sCodAct.Replace("À", "A") : sCodAct = sCodAct.Replace("Ä", "A")
                    sCodAct = sCodAct.Replace("É", "E") : sCodAct = sCodAct.Replace("È", "E") : sCodAct = sCodAct.Replace("Ë", "E")
                    sCodAct = sCodAct.Replace("Í", "I") : sCodAct = sCodAct.Replace("Ì", "I") : sCodAct = sCodAct.Replace("Ï", "I")
                    sCodAct = sCodAct.Replace("Ó", "O") : sCodAct = sCodAct.Replace("Ò", "O") : sCodAct = sCodAct.Replace("Ö", "O")
                    sCodAct = sCodAct.Replace("Ú", "U") : sCodAct = sCodAct.Replace("Ù", "U") : sCodAct = sCodAct.Replace("Ü", "U")
                    If sCodAct.StartsWith(sCodBus) Then Exit Do
                    ' After a step, the walk stops once the value has crossed the prefix in the
                    ' direction of travel, and the search box is cleared.
                    If _SortAscDesc = "Ascending" Then
                        If String.Compare(sCodAct, sCodBus, StringComparison.CurrentCultureIgnoreCase) > 0 And nIncrem = 1 Then
                            MostrarRows()
                            Exit Do
                        ElseIf String.Compare(sCodAct, sCodBus, StringComparison.CurrentCultureIgnoreCase) < 0 And nIncrem = -1 Then
                            MostrarRows()
                            Exit Do
                        End If
                    Else
                        If String.Compare(sCodAct, sCodBus, StringComparison.CurrentCultureIgnoreCase) > 0 And nIncrem = -1 Then
                            MostrarRows()
                            Exit Do
                        ElseIf String.Compare(sCodAct, sCodBus, StringComparison.CurrentCultureIgnoreCase) < 0 And nIncrem = 1 Then
                            MostrarRows()
                            Exit Do
                        End If
                    End If
                End If
            Loop
            _Posicionant = False
            ' The final check does not fold accents. A match is scrolled into view and reported
            ' with lCT True; otherwise the selection takes one more step, down for ascending and
            ' up for descending, and if that step throws, row 0 is chosen when the view has rows.
            If Me(_ColSort).ToUpper.StartsWith(sValor.ToUpper) Then
                Visualizar()
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
            Else
                Try
                    .SelectedIndex -= CInt(IIf(_SortAscDesc = "Ascending", -1, 1))
                    Visualizar()
                Catch ex As Exception
                    If dtg.SelectedIndex = -1 And Tot.Count > 0 Then dtg.SelectedIndex = 0
                End Try
            End If
        End With

    End Sub
    ''' <summary>
    ''' Builds the key of the selected row by joining, with "·", the right-trimmed values of each
    ''' column whose header ends with "#", skipping the check and state fields. Key columns holding
    ''' "A  " and 12 give "A·12", and OpenText's "Line #" column makes the line number the key. With
    ''' no selection every value reads "" through Texto.
    ''' </summary>
    Friend Sub Código()
        Dim sCódigo As String = ""
        For Each dtgCol As DataGridColumn In dtg.Columns
            ' Hidden m6Text columns keep their header only when Código is set on the control (see
            ' Mostrar), so that flag is what lets a hidden field take part in the key.
            If CStr(dtgCol.Header).EndsWith("#") And dtgCol.SortMemberPath <> "m6DataRWEstado" And dtgCol.SortMemberPath <> "m6GridCheck" Then
                Dim sText As String = CType(Me(dtgCol.SortMemberPath), String).TrimEnd
                sCódigo &= CStr(IIf(String.IsNullOrEmpty(sCódigo), "", "·")) & sText
            End If
        Next
        ' Events fire only when the key changed, when _Mostrar forces one pass, or on every call
        ' while a DataRW is attached.
        If sCódigo <> _CódigoDtg Or _Mostrar Or Not IsNothing(_DataRW) Then
            _Mostrar = False
            ' In scroll mode only a changed key raises m6Grid_Scroll; otherwise
            ' m6Grid_CódigoChanged is raised unless a positioning walk has set _Posicionant.
            If _Scroll Then
                If sCódigo <> _CódigoDtg Then
                    RaiseEvent m6Grid_Scroll(Me, sCódigo)
                End If
            ElseIf Not _Posicionant Then
                RaiseEvent m6Grid_CódigoChanged(Me, sCódigo, True)
            End If
            ' The key is stored even when no event fired, because PosicionarGrid and BuscaGrid
            ' read it while walking.
            _CódigoDtg = sCódigo
            If _MultiSelección And Not IsNothing(dtg.SelectedCells) Then
                If dtg.SelectedCells.Count > 0 Then dtg.CurrentCell = dtg.SelectedCells(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the field bound to the first column whose header equals the given text, or "" when
    ''' none does.
    ''' </summary>
    Private Function ColumnaCabecera(sCabecera As String) As String
        Dim sRet As String = ""
        For Each dtgCol As DataGridColumn In dtg.Columns
            If CStr(dtgCol.Header) = sCabecera Then
                sRet = dtgCol.SortMemberPath
                Exit For
            End If
        Next
        Return sRet
    End Function
    ''' <summary>
    ''' Returns the position in dtg.Columns of the first column sorting by the field, or -1 when
    ''' none does.
    ''' </summary>
    Private Function ColumnaLink(sLinkDB_value As String) As Integer
        Dim nRet As Integer = -1
        For Each dtgCol As DataGridColumn In dtg.Columns
            If dtgCol.SortMemberPath = sLinkDB_value Then
                nRet = dtg.Columns.IndexOf(dtgCol)
                Exit For
            End If
        Next
        Return nRet
    End Function
    ''' <summary>
    ''' Returns the 0-based position in the 1-based _Columns of the first control whose LinkDB, read
    ''' late-bound, equals the field, or -1 when none does.
    ''' </summary>
    Private Function ColumnaControl(sLinkDB_value As String) As Integer
        For nCtl As Integer = 1 To _Columns.Count
            If CStr(CallByName(_Columns(nCtl), "LinkDB", CallType.Get)) = sLinkDB_value Then Return nCtl - 1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same fixed-width export as AppendText, but it always goes through Fichero, where an empty or
    ''' "*" name opens the save dialog, and it overwrites the file instead of appending.
    ''' </summary>
    Public Sub CreateText(Optional sFile As String = "")
        Dim sExt As String = "TXT"
        Dim nEncode As Integer = _Encode
        Dim nLast As Integer
        Dim nSelectedItem As Integer
        If dtg.SelectedIndex = -1 OrElse _Table.Rows.Count = 0 Then Exit Sub
        If sFile.ToLower.EndsWith(".txt") Then
            sExt = "txt"
            sFile = sFile.Substring(0, sFile.Length - 4)
        ElseIf sFile.ToLower.EndsWith(".csv") Then
            sExt = "csv"
            sFile = sFile.Substring(0, sFile.Length - 4)
        ElseIf sFile.ToLower.EndsWith(".xml") Then
            sExt = "xml"
            sFile = sFile.Substring(0, sFile.Length - 4)
            nEncode = eEncoding.UTF8
        ElseIf IO.Path.HasExtension(sFile) Then
            sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
            sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
        End If
        Fichero(sFile, sExt)
        If String.IsNullOrEmpty(_FileTxt) Then Exit Sub
        Try
            nLast = 0
            nSelectedItem = dtg.SelectedIndex
            Dim MyEncode As System.Text.Encoding = System.Text.Encoding.Default
            Select Case nEncode
                Case eEncoding.Ascii
                    MyEncode = System.Text.Encoding.ASCII
                Case eEncoding.Unicode
                    MyEncode = System.Text.Encoding.Unicode
                Case eEncoding.UTF32
                    MyEncode = System.Text.Encoding.UTF32
                Case eEncoding.UTF7
                    MyEncode = System.Text.Encoding.UTF7
                Case eEncoding.UTF8
                    MyEncode = System.Text.Encoding.UTF8
            End Select
            Using sWrite As New StreamWriter(_FileTxt, False, MyEncode)
                With dtg
                    _Txt = True
                    .SelectedIndex = 0
                    Dim sText As String
                    Do
                        sText = ""
                        For Each ctl As Control In _Columns
                            Dim sCtl As String = ""
                            Dim nLarg As Integer = 0
                            Dim nColum As Integer = 0
                            If ctl.Visibility = Visibility.Visible Then
                                If TypeOf ctl Is m6Text Then
                                    Dim m6Text As m6Text = CType(ctl, m6Text)
                                    nColum = ColumnaLink(m6Text.LinkDB)
                                    Dim oText As Object = CType(.SelectedItem, DataRowView).Item(m6Text.LinkDB)
                                    If IsDBNull(oText) Then
                                        m6Text.Texto = ""
                                    Else
                                        m6Text.Texto = CStr(oText)
                                    End If
                                    sCtl = m6Text.Texto.Replace(Chr(13) & Chr(10), "")
                                    nLarg = m6Text.Tamaño
                                ElseIf TypeOf ctl Is m6Check Then
                                    Dim m6Check As m6Check = CType(ctl, m6Check)
                                    nColum = ColumnaLink(m6Check.LinkDB)
                                    sCtl = CStr(IIf(Not IsDBNull(CType(.SelectedItem, DataRowView).Item(m6Check.LinkDB)) AndAlso CBool(CType(.SelectedItem, DataRowView).Item(m6Check.LinkDB)), "1", "0"))
                                    nLarg = 1
                                ElseIf TypeOf ctl Is m6Link Then
                                    Dim m6Link As m6Link = CType(ctl, m6Link)
                                    nColum = ColumnaLink(m6Link.LinkDB)
                                    sCtl = CType(.SelectedItem, DataRowView).Item(m6Link.LinkDB).ToString
                                    nLarg = sCtl.Length
                                End If
                            End If
                            If nLarg Then
                                If sCtl.Length > nLarg Then
                                    sCtl = sCtl.Substring(0, nLarg)
                                ElseIf sCtl.Length < nLarg Then
                                    If CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("N") Or CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("M") Or CType(.Columns(nColum), DataGridBoundColumn).Binding.StringFormat.StartsWith("%") Then
                                        sCtl = sCtl.PadLeft(nLarg)
                                    Else
                                        sCtl = sCtl.PadRight(nLarg)
                                    End If
                                End If
                            End If
                            sText &= sCtl
                        Next
                        sWrite.WriteLine(sText)
                        .SelectedIndex += 1
                        If .SelectedIndex = nLast Then Exit Do
                        nLast = .SelectedIndex
                    Loop
                End With
                sWrite.Close()
            End Using
            dtg.SelectedIndex = nSelectedItem
            _Txt = False
        Catch ex As Exception
            _Txt = False
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Changes the selected row's state instead of removing it, except for a Bloquejat row, which
    ''' Delete plus AcceptChanges removes from the table. A Desfer row goes back to NoDefinit; any
    ''' other row, including one without state, becomes Borrar. AcceptChanges keeps the DataRow
    ''' itself Unchanged, so pending work is recorded only in the state field. Abajo then moves to
    ''' the next row.
    ''' </summary>
    Public Sub DelRow()
        If IsNothing(DataRow) Then Exit Sub
        With DataRow
            If IsDBNull(.Item("m6DataRWEstado")) Then
                .BeginEdit()
                .Item("m6DataRWEstado") = eEstatData.Borrar
                .AcceptChanges()
            Else
                Select Case CInt(.Item("m6DataRWEstado"))
                    Case eEstatData.Bloquejat
                        .Delete()
                        .AcceptChanges()
                    Case eEstatData.Desfer
                        .BeginEdit()
                        .Item("m6DataRWEstado") = eEstatData.NoDefinit
                        .AcceptChanges()
                    Case Else
                        .BeginEdit()
                        .Item("m6DataRWEstado") = eEstatData.Borrar
                        .AcceptChanges()
                End Select
            End If
        End With
        Abajo()
    End Sub
    ''' <summary>
    ''' Marks a row without state as Escriure, brings it into view and, when the grid is editable,
    ''' moves focus from the row's first focusable element to the next cell and starts editing
    ''' there. Failures in the focus steps, such as a row not yet generated or focus not on a cell,
    ''' are ignored.
    ''' </summary>
    Public Sub EditRow()
        If Not IsNothing(DataRow) Then
            With DataRow
                If IsDBNull(.Item("m6DataRWEstado")) Then
                    .BeginEdit()
                    .Item("m6DataRWEstado") = eEstatData.Escriure
                    .AcceptChanges()
                End If
            End With
        End If
        Try
            Try
                dtg.UpdateLayout()
                dtg.ScrollIntoView(dtg.SelectedItem)
            Catch ex As Exception

            End Try
            If Not dtg.IsReadOnly Then
                Dim dtgR As DataGridRow = CType(dtg.ItemContainerGenerator.ContainerFromItem(dtg.SelectedItem), DataGridRow)
                Dim evt As New KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Tab)
                dtgR.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                CType(Keyboard.FocusedElement, DataGridCell).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                dtg.BeginEdit()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reorders _Columns to follow a "·"-separated field list. Each grid column with a field is
    ''' paired with the next name; at the first mismatch whose wanted control sits later in
    ''' _Columns, that control is moved forward, the columns are rebuilt and the scan restarts.
    ''' Controls A, B, C with "C·A·B" move C to the front, and the next pass matches all three and
    ''' ends.
    ''' </summary>
    Public Sub Encolumnar(sColumnas As String)
        Dim nPos As Integer = 0
        Dim lFounded As Boolean
        ' Through Filtro, this empties _Filtro when the grid is in Table mode.
        _Filtro = Filtro
        If Not String.IsNullOrEmpty(sColumnas.Trim) Then
            Do
                lFounded = False
                Try
                    For Each dtgCol As DataGridColumn In dtg.Columns
                        If Not String.IsNullOrEmpty(dtgCol.SortMemberPath) Then
                            Dim sLink As String = sColumnas.Split(CChar("·"))(nPos)
                            If dtgCol.SortMemberPath <> sLink Then
                                Dim nColLink As Integer = ColumnaControl(sLink)
                                Dim nColDest As Integer = ColumnaControl(dtgCol.SortMemberPath)
                                If nColDest <> -1 And nColLink > nColDest Then
                                    MoverColumna(nColLink, nColDest)
                                    ' With lRecolumnar True, Mostrar rebuilds columns but leaves
                                    ' the grid unbound after Netejar, so the caller has to rebind,
                                    ' as the Table setter does through Filtrar.
                                    Mostrar(False, True)
                                    lFounded = True
                                    nPos = 0
                                    Exit For
                                End If
                            End If
                            nPos += 1
                        End If
                    Next
                Catch ex As Exception
                    ' A list shorter than the columns throws on Split(...)(nPos), which ends the
                    ' loop here.
                    lFounded = False
                End Try
            Loop While lFounded
        End If
    End Sub
    ''' <summary>
    ''' Rows in NoDefinit or Actiu become Escriure; rows without state and rows in any other state
    ''' are left as they are. The caller's AcceptChanges settles the write.
    ''' </summary>
    Private Shared Sub EstatRow(dr As DataRow)
        Dim lEstat As Boolean
        If IsDBNull(dr("m6DataRWEstado")) Then
            lEstat = False
        Else
            Select Case CInt(dr("m6DataRWEstado"))
                Case eEstatData.NoDefinit, eEstatData.Actiu
                    lEstat = True
                Case Else
                    lEstat = False
            End Select
        End If
        If lEstat Then dr("m6DataRWEstado") = eEstatData.Escriure
    End Sub
    ''' <summary>
    ''' A pattern starting with "*." opens the open dialog filtered to it, so "*.xml" gets default
    ''' extension xml, and cancelling leaves _FileTxt empty; any other value is used as the path
    ''' itself.
    ''' </summary>
    Private Sub Fichero(sFile As String)
        If sFile.StartsWith("*.") Then
            _Ofd.Filter = sFile & "|" & sFile
            _Ofd.DefaultExt = sFile.Split(CChar("."))(1)
            If _Ofd.ShowDialog Then
                _FileTxt = _Ofd.FileName
            Else
                _FileTxt = ""
            End If
        Else
            _FileTxt = sFile
        End If
    End Sub
    ''' <summary>
    ''' TXT, XML and CSV set the save filter; other extensions keep the previous filter. An empty or
    ''' "*" name opens the dialog; otherwise name and extension are joined, so ("report", "csv")
    ''' gives report.csv.
    ''' </summary>
    Private Sub Fichero(sFile As String, sExt As String)
        Select Case sExt.ToUpper
            Case "TXT"
                _Sfd.Filter = "*.txt|*.txt|*.*|*.*"
                _Sfd.DefaultExt = "txt"
            Case "XML"
                _Sfd.Filter = "*.xml|*.xml"
                _Sfd.DefaultExt = "xml"
            Case "CSV"
                _Sfd.Filter = "*.csv|*.csv"
                _Sfd.DefaultExt = "csv"
        End Select
        If String.IsNullOrEmpty(sFile.Trim) Or sFile.Trim = "*" Then
            If _Sfd.ShowDialog Then
                _FileTxt = _Sfd.FileName
            Else
                _FileTxt = ""
            End If
        Else
            _FileTxt = sFile & "." & sExt
        End If
    End Sub
    ''' <summary>
    ''' Applies a RowFilter expression. In View mode the new condition is placed in front of the
    ''' active one with AND, so "Qty &gt; 5" over Name like 'A*' becomes "Qty &gt; 5 AND Name like
    ''' 'A*'". In Table mode the table's DefaultView itself is filtered.
    ''' </summary>
    Public Sub Filtrar(sFiltro As String)
        Dim sFAct As String = ""
        Dim sFiltroAct As String = ""
        ' The current key is remembered so that the same row can be found again after rebinding.
        If dtg.SelectedIndex <> -1 Then sFiltroAct = _CódigoDtg
        Dim dv As DataView
        If CStr(dtg.Tag) = "Table" Then
            dv = _Table.DefaultView
        Else
            dv = dtg.ItemsSource
            sFAct = " AND " & _Filtro
        End If
        If dtg.SelectedIndex <> -1 Then dtg.SelectedItem = Nothing
        ' Netejar resets Tag to Table and unbinds the grid, so each branch below sets the mode and
        ' source again.
        Netejar()
        ' An empty expression removes all filtering and returns to the whole DefaultView.
        If String.IsNullOrEmpty(sFiltro) Then
            dtg.Tag = "Table"
            _Filtro = ""
            _Table.DefaultView.RowFilter = Nothing
            dtg.ItemsSource = _Table.DefaultView
            MostrarRows()
            btnFilter.Tag = "Filtrar"
            btnFilter.Visibility = Visibility.Collapsed
        Else
            Dim sFiltroAnt As String = _Filtro
            Dim sRowFilterAnt As String = dv.RowFilter
            Try
                dtg.Tag = "View"
                _Filtro = sFiltro & sFAct
                dv.RowFilter = _Filtro
                dtg.ItemsSource = dv
                MostrarRows()
            Catch
                ' A rejected expression leaves the previous filter, view and mode in place.
                dtg.Tag = CStr(IIf(String.IsNullOrEmpty(sFAct), "Table", "View"))
                _Filtro = sFiltroAnt
                dv.RowFilter = sRowFilterAnt
                dtg.ItemsSource = dv
                MostrarRows()
            Finally
                ' The button shows "Desfiltrar" only while a filter is applied.
                btnFilter.Tag = If(CStr(dtg.Tag) = "View", "Desfiltrar", "Filtrar")
                btnFilter.Visibility = If(CStr(dtg.Tag) = "View", Visibility.Visible, Visibility.Collapsed)
            End Try
        End If
        ' After rebinding, a view with rows but no selection gets row 0.
        If dtg.SelectedIndex = -1 Then
            If CStr(dtg.Tag) = "Table" Then
                If _Table.Rows.Count Then
                    dtg.SelectedIndex = 0
                    Visualizar()
                End If
            Else
                If dv.Count Then
                    dtg.SelectedIndex = 0
                    Visualizar()
                End If
            End If
        End If
        MakeFocus()
        ' The remembered key is sought again; without one, Código reports whatever row is
        ' selected.
        If Not String.IsNullOrEmpty(sFiltroAct) Then
            PosicionarGrid(sFiltroAct)
        Else
            Código()
        End If
    End Sub
    ''' <summary>
    ''' Builds a RowFilter for one field from typed text. "IN (...)" becomes a field IN list; a
    ''' leading &lt;, &gt; or = makes a comparison, so ("Qty", "&gt;5") gives "Qty &gt;5"; LEN=3
    ''' gives LEN(field)=3. Anything else is a like pattern with single quotes doubled, so ("Name",
    ''' "abc*") gives Name like 'abc*'.
    ''' </summary>
    Public Sub Filtrar(sColumna As String, sValor As String)
        Dim sFAct As String = _Filtro
        Dim dv As DataView
        ' In Table mode a new DataView is filtered and DefaultView is left alone. In View mode the
        ' active filter becomes an " AND ..." suffix that each new condition is placed in front
        ' of.
        If CStr(dtg.Tag) = "Table" Then
            dv = New DataView(_Table)
            sFAct = ""
        Else
            dv = dtg.ItemsSource
            _Filtro = " AND " & dv.RowFilter
        End If
        ' The mode and filter are saved so the block after the cases can restore them.
        Dim sTagAnt As String = CStr(dtg.Tag)
        Dim sRowFilterAnt As String = dv.RowFilter
        If dtg.SelectedIndex <> -1 Then dtg.SelectedItem = Nothing
        Netejar()
        ' An empty field or value clears all filtering.
        If String.IsNullOrEmpty(sValor) Or String.IsNullOrEmpty(sColumna) Then
            dtg.Tag = "Table"
            _Filtro = ""
            _Table.DefaultView.RowFilter = Nothing
            dtg.ItemsSource = _Table.DefaultView
            MostrarRows()
        ElseIf sValor.ToUpper.StartsWith("IN (") Then
            Try
                dtg.Tag = "View"
                _Filtro = sColumna & " " & sValor & _Filtro
                dv.RowFilter = _Filtro
                dtg.ItemsSource = dv
                MostrarRows()
            Catch
                _Filtro = sFAct
            End Try
        ElseIf "<>=".IndexOf(sValor.Substring(0, 1).ToUpper) <> -1 Then
            ' For DateTime fields the literal is wrapped in convert, so ("Fecha", ">=X") gives
            ' Fecha>=convert('X','System.DateTime'); two-character operators are detected first.
            If _Table.Columns(sColumna).DataType.Equals(GetType(DateTime)) Then
                Try
                    dtg.Tag = "View"
                    Dim sValor2 As String
                    If sValor.StartsWith("<>") Or sValor.StartsWith(">=") Or sValor.StartsWith("<=") Then
                        sValor2 = sValor.Substring(2)
                        _Filtro = sColumna & sValor.Substring(0, 2) & "convert('" & sValor2 & "','System.DateTime')" & _Filtro
                    Else
                        sValor2 = sValor.Substring(1)
                        _Filtro = sColumna & sValor.Substring(0, 1) & "convert('" & sValor2 & "','System.DateTime')" & _Filtro
                    End If
                    dv.RowFilter = _Filtro
                    dtg.ItemsSource = dv
                    MostrarRows()
                Catch
                    _Filtro = sFAct
                End Try
            Else
                Try
                    dtg.Tag = "View"
                    _Filtro = sColumna & " " & sValor & _Filtro
                    dtg.ItemsSource = dv
                    dv.RowFilter = _Filtro
                    dtg.ItemsSource = dv
                    MostrarRows()
                Catch
                    _Filtro = sFAct
                End Try
            End If
        ElseIf _Table.Columns(sColumna).DataType.Equals(GetType(DateTime)) Then
            ' DateTime fields without an operator are compared as trimmed text. A trailing % is
            ' used as given; otherwise " %" is appended, so the value must be followed by a space
            ' and more text.
            If sValor.EndsWith("%") Then
                Try
                    dtg.Tag = "View"
                    _Filtro = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor & "'" & _Filtro
                    dv.RowFilter = _Filtro
                    dtg.ItemsSource = dv
                    MostrarRows()
                Catch
                    _Filtro = sFAct
                End Try
            Else
                Try
                    dtg.Tag = "View"
                    _Filtro = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor & " %'" & _Filtro
                    dv.RowFilter = _Filtro
                    dtg.ItemsSource = dv
                    MostrarRows()
                Catch
                    _Filtro = sFAct
                End Try
            End If
        ElseIf sValor.ToUpper.IndexOf("LEN=") <> -1 Then
            Try
                dtg.Tag = "View"
                _Filtro = "LEN(" & sColumna & ")=" & sValor.Replace("LEN=", "") & _Filtro
                dv.RowFilter = _Filtro
                dtg.ItemsSource = dv
                MostrarRows()
            Catch
                _Filtro = sFAct
            End Try
        Else
            Try
                dtg.Tag = "View"
                ' like applies only to strings, so when this is rejected the retry converts the
                ' field to a trimmed string first.
                _Filtro = sColumna & " like " & "'" & sValor.Replace("'", "''") & "'" & _Filtro
                dv.RowFilter = _Filtro
                dtg.ItemsSource = dv
                MostrarRows()
            Catch ex As Exception
                _Filtro = sFAct
                Try
                    dtg.Tag = "View"
                    _Filtro = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor.Replace("'", "''") & "'" & _Filtro
                    dv.RowFilter = _Filtro
                    dtg.ItemsSource = dv
                    MostrarRows()
                Catch
                    _Filtro = sFAct
                End Try
            End Try
        End If
        If IsNothing(dtg.ItemsSource) Then
            ' No form of the value was accepted (Netejar left no source), so the view and mode in
            ' place before are restored.
            _Filtro = sFAct
            dtg.Tag = sTagAnt
            dv.RowFilter = sRowFilterAnt
            If sTagAnt = "Table" Then dtg.ItemsSource = _Table.DefaultView Else dtg.ItemsSource = dv
            MostrarRows()
        End If
        ' Same rule as the one-argument overload: a view with rows but no selection gets row 0.
        If dtg.SelectedIndex = -1 Then
            If CStr(dtg.Tag) = "Table" Then
                If _Table.Rows.Count Then
                    dtg.SelectedIndex = 0
                    Visualizar()
                End If
            Else
                If dv.Count Then
                    dtg.SelectedIndex = 0
                    Visualizar()
                End If
            End If
        End If
        ' Unlike the one-argument overload, the previous key is not sought; Código reports
        ' whichever row is selected.
        Código()
    End Sub
    ''' <summary>
    ''' Reverts the row of the last change ColChanged forwarded to its values as of its last
    ''' AcceptChanges.
    ''' </summary>
    Public Sub InvalidarColChanged()
        If Not IsNothing(_UltimColChanged) Then _UltimColChanged.Row.RejectChanges()
    End Sub
    ''' <summary>
    ''' The search box takes focus while its panel is visible; otherwise the current cell follows
    ''' the first selected cell.
    ''' </summary>
    Public Sub MakeFocus()
        If panSearch.Visibility = Visibility.Visible Then
            If Not txtSearch.IsFocused Then txtSearch.Focus()
        ElseIf Not IsNothing(dtg.SelectedItem) Then
            With dtg
                If .SelectedCells.Count > 0 Then .CurrentCell = .SelectedCells(0)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds every grid column from _Columns for _Table. With lRecolumnar False it also rebinds
    ''' the unfiltered DefaultView, recounts rows and attaches the table handlers; with True, as
    ''' from Encolumnar, only columns are rebuilt. lRemostrar True keeps the state field from being
    ''' added to the table. Sort tracking, _TextShow and the key are reset, and the previous key is
    ''' sought again at the end.
    ''' </summary>
    Private Sub Mostrar(Optional ByVal lRemostrar As Boolean = False, Optional ByVal lRecolumnar As Boolean = False)
        Dim sCodAct As String = ""
        Dim nLenText As Integer = 0
        Dim sLinkDB As String = ""
        _TextShow = Nothing
        _ColSort = ""
        _SortAscDesc = "Ascending"
        ' The previous key is kept only when a row was selected.
        If dtg.SelectedIndex <> -1 Then sCodAct = _CódigoDtg
        _CódigoDtg = ""
        Netejar()
        With dtg
            .IsEnabled = True
            .CancelEdit()
            ' Clearing the columns is retried once when the first attempt throws.
            Try
                .Columns.Clear()
            Catch ex As Exception
                .Columns.Clear()
            End Try
            .AutoGenerateColumns = _Columns.Count = 0
        End With
        If Not IsNothing(_Table) Then
            ' Multi-selection puts an editable, fixed check column bound to m6GridCheck first and
            ' makes the grid editable.
            If _MultiSelección Then
                Dim dtgCheckColumn As New DataGridCheckBoxColumn
                dtgCheckColumn.Binding = New Binding("m6GridCheck")
                dtgCheckColumn.CanUserReorder = False
                dtgCheckColumn.CanUserResize = False
                dtgCheckColumn.CanUserSort = False
                dtgCheckColumn.DisplayIndex = 0
                dtgCheckColumn.Header = ""
                dtgCheckColumn.IsReadOnly = False
                dtgCheckColumn.IsThreeState = False
                dtgCheckColumn.Width = 30
                dtg.Columns.Add(dtgCheckColumn)
                dtg.IsReadOnly = False
            End If
            ' With a DataRW, a read-only state column comes next, and the table gets an Int16
            ' m6DataRWEstado field if it lacks one.
            If Not IsNothing(_DataRW) Then
                Dim dtgEstatColumn As New m6GridColumns.m6GridEstatColumn With {
                    .Binding = New Binding("m6DataRWEstado"),
                    .Header = "",
                    .IsReadOnly = True,
                    .Visibility = Visibility.Visible
                }
                dtg.Columns.Add(dtgEstatColumn)
                ' A DataTable cannot hold two columns with the same name, so the state column is
                ' added only when lRemostrar is False and the table lacks it.
                If Not lRemostrar And Not _Table.Columns.Contains("m6DataRWEstado") Then
                    Dim COl As New DataColumn("m6DataRWEstado", System.Type.GetType("System.Int16")) With {
                        .ReadOnly = False
                    }
                    _Table.Columns.Add(COl)
                End If
            End If
            For Each ctl As UserControl In _Columns
                ' Marks the last control, whose column is the only one left without the 500
                ' maximum width.
                Dim lÚltima As Boolean = ctl Is _Columns(_Columns.Count)
                If TypeOf ctl Is m6Text Then
                    Dim m6Text As m6Text = CType(ctl, m6Text)
                    Dim sMáscara As String = ""
                    ' Collects each control's field followed by "·"; later, table fields not in
                    ' this list get their own columns.
                    sLinkDB &= m6Text.LinkDB & "·"
                    ' With a connection, Máscara is reloaded from the variable named by
                    ' MáscaraLinkDB, with InFormat set around the assignment.
                    If Not String.IsNullOrEmpty(m6Text.MáscaraLinkDB) Then
                        m6Text.InFormat = True
                        If Not IsNothing(_Conexión) Then m6Text.Máscara = _Conexión.M6Global.VariableGet(m6Text.MáscaraLinkDB, False)
                        m6Text.InFormat = False
                    End If
                    ' MáscaraTipo picks the binding StringFormat. "0" gives Tamaño zeros (Tamaño 4
                    ' gives 0000, showing 7 as 0007). "N" and "M" take the digit count from
                    ' Máscara's second character (3 gives N3), and "%" gives N2. D, G and H give
                    ' fixed date, date-time and time patterns; other types leave it empty.
                    Select Case m6Text.MáscaraTipo
                        Case "0"
                            sMáscara = New String(Chr(48), m6Text.Tamaño)
                        Case "N", "M"
                            sMáscara = "N" & m6Text.Máscara.Substring(1, 1)
                        Case "D"
                            sMáscara = "dd/MM/yyyy"
                        Case "G"
                            sMáscara = "dd/MM/yyyy HH:mm:ss"
                        Case "H"
                            sMáscara = "HH:mm:ss"
                        Case "%"
                            sMáscara = "N2"
                    End Select

                    ' A read-only grid, a disabled control or multi-selection gives a read-only
                    ' custom text column. Otherwise dates get a picker column and other text a
                    ' plain editable column.
                    If dtg.IsReadOnly Or Not m6Text.M6Enabled Or _MultiSelección Then
                        Dim dtgCol As New m6GridColumns.m6GridTextColumn(m6Text)
                        With dtgCol
                            .Binding = New Binding(m6Text.LinkDB) With {
                                .StringFormat = sMáscara
                                }
                            ' Hidden fields get an empty header unless Código is set, which keeps
                            ' a hidden key field visible to Código.
                            .Header = CStr(IIf(m6Text.Visibility = Visibility.Visible Or m6Text.Código, m6Text.Descripción, ""))
                            .IsReadOnly = True
                            ' MáscaraTipo "*" hides the column even when its control is visible.
                            If m6Text.MáscaraTipo = "*" Then
                                .Visibility = Visibility.Hidden
                            Else
                                .Visibility = m6Text.Visibility
                            End If
                            If Not lÚltima Then .MaxWidth = 500
                        End With

                        ' The widest visible read-only text field becomes the source for
                        ' _TextShow, copied with its Params and LinkDB and with Tamaño 4096.
                        If m6Text.Visibility = Visibility.Visible And m6Text.Tamaño > nLenText Then
                            nLenText = m6Text.Tamaño
                            _TextShow = New m6Text
                            With _TextShow
                                .Params = m6Text.Params
                                .LinkDB = m6Text.LinkDB
                                .Tamaño = 4096
                            End With
                        End If
                        ' Only fields the table contains get a column, and the control's Tag
                        ' records the column's display position.
                        If _Table.Columns.Contains(m6Text.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Text.Tag = dtgCol.DisplayIndex
                        End If
                    ElseIf m6Text.MáscaraTipo = "D" Or m6Text.MáscaraTipo = "G" Then
                        ' Editable date fields display through a centred TextBlock and edit
                        ' through a DatePicker, both bound to the same field and format.
                        Dim dtgCol As New DataGridTemplateColumn
                        Dim dtgDatePicker As New DatePicker
                        Dim dtgTextBlock As New TextBlock
                        Dim dtgCell As FrameworkElementFactory = New FrameworkElementFactory(dtgDatePicker.GetType)
                        Dim dtgTextEdit As FrameworkElementFactory = New FrameworkElementFactory(dtgTextBlock.GetType)
                        Dim BindDate As New Binding(m6Text.LinkDB)
                        Dim dtgTemplate As New DataTemplate
                        Dim dtgTemplateTextEdit As New DataTemplate
                        BindDate.StringFormat = sMáscara
                        dtgTextEdit.SetValue(TextBlock.TextProperty, BindDate)
                        dtgTextEdit.SetValue(TextBlock.TextAlignmentProperty, TextAlignment.Center)
                        dtgTemplateTextEdit.VisualTree = dtgTextEdit
                        dtgCol.CellTemplate = dtgTemplateTextEdit
                        dtgCell.SetValue(DatePicker.SelectedDateProperty, BindDate)
                        dtgCell.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
                        dtgTemplate.VisualTree = dtgCell
                        dtgCol.CellEditingTemplate = dtgTemplate
                        dtgCol.Header = CStr(IIf(m6Text.Visibility = Visibility.Visible Or m6Text.Código, m6Text.Descripción, ""))
                        dtgCol.IsReadOnly = Not m6Text.M6Enabled Or _MultiSelección
                        dtgCol.Visibility = m6Text.Visibility
                        If _Table.Columns.Contains(m6Text.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Text.Tag = dtgCol.DisplayIndex
                        End If
                    Else
                        Dim dtgCol As New DataGridTextColumn
                        With dtgCol
                            .Binding = New Binding(m6Text.LinkDB) With {
                                .StringFormat = sMáscara
                                }
                            .FontSize = 13
                            .Header = CStr(IIf(m6Text.Visibility = Visibility.Visible Or m6Text.Código, m6Text.Descripción, ""))
                            .IsReadOnly = Not m6Text.M6Enabled Or _MultiSelección
                            .Visibility = m6Text.Visibility
                            If Not lÚltima Then .MaxWidth = 500
                        End With
                        ' Numeric and percentage fields are right-aligned through the AlignRight
                        ' resource.
                        Select Case m6Text.MáscaraTipo
                            Case "N", "M"
                                dtgCol.CellStyle = CType(Me.Resources("AlignRight"), Style)
                            Case "%"
                                dtgCol.CellStyle = CType(Me.Resources("AlignRight"), Style)
                        End Select
                        If _Table.Columns.Contains(m6Text.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Text.Tag = dtgCol.DisplayIndex
                        End If
                    End If
                ElseIf TypeOf ctl Is m6Check Then
                    Dim m6Check As m6Check = CType(ctl, m6Check)
                    sLinkDB &= m6Check.LinkDB & "·"
                    ' Checks follow the same read-only rule as text fields.
                    If dtg.IsReadOnly Or Not m6Check.M6Enabled Or _MultiSelección Then
                        Dim dtgCol As New m6GridColumns.m6GridCheckColumn(m6Check) With {
                            .Binding = New Binding(m6Check.LinkDB),
                            .Header = CStr(IIf(m6Check.Visibility = Visibility.Visible, m6Check.Descripción, "")),
                            .IsReadOnly = True,
                            .Visibility = m6Check.Visibility
                        }
                        If _Table.Columns.Contains(m6Check.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Check.Tag = dtgCol.DisplayIndex
                        End If
                    Else
                        Dim dtgCol As New DataGridCheckBoxColumn With {
                            .Binding = New Binding(m6Check.LinkDB),
                            .Header = CStr(IIf(m6Check.Visibility = Visibility.Visible, m6Check.Descripción, "")),
                            .IsReadOnly = Not m6Check.M6Enabled Or _MultiSelección,
                            .Visibility = m6Check.Visibility
                        }
                        If _Table.Columns.Contains(m6Check.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Check.Tag = dtgCol.DisplayIndex
                        End If
                    End If
                ElseIf TypeOf ctl Is m6Picture Then
                    ' Pictures always use the custom image column, with editability taken from
                    ' M6Enabled and multi-selection.
                    Dim m6Picture As m6Picture = CType(ctl, m6Picture)
                    Dim dtgCol As New m6GridColumns.m6GridImageColumn(m6Picture)
                    sLinkDB &= m6Picture.LinkDB & "·"
                    dtgCol.Binding = New Binding(m6Picture.LinkDB)
                    dtgCol.Header = CStr(IIf(m6Picture.Visibility = Visibility.Visible, m6Picture.Descripción, ""))
                    dtgCol.IsReadOnly = Not m6Picture.M6Enabled Or _MultiSelección
                    dtgCol.Visibility = m6Picture.Visibility
                    If _Table.Columns.Contains(m6Picture.LinkDB) Then
                        dtg.Columns.Add(dtgCol)
                        m6Picture.Tag = dtgCol.DisplayIndex
                    End If
                ElseIf TypeOf ctl Is m6Doc Then
                    Dim m6Doc As m6Doc = CType(ctl, m6Doc)
                    Dim dtgCol As New m6GridColumns.m6GridDocColumn(m6Doc)
                    sLinkDB &= m6Doc.LinkDB & "·"
                    ' A document field the table lacks is added as Byte[], so this column is
                    ' always shown.
                    If Not _Table.Columns.Contains(m6Doc.LinkDB) Then
                        Dim nCol As New DataColumn(m6Doc.LinkDB, System.Type.GetType("System.Byte[]")) With {
                            .ReadOnly = False
                        }
                        _Table.Columns.Add(nCol)
                    End If
                    dtgCol.Header = CStr(IIf(m6Doc.Visibility = Visibility.Visible, m6Doc.Descripción, ""))
                    dtgCol.IsReadOnly = Not m6Doc.M6Enabled Or _MultiSelección
                    dtgCol.Visibility = m6Doc.Visibility
                    If _Table.Columns.Contains(m6Doc.LinkDB) Then
                        dtg.Columns.Add(dtgCol)
                        m6Doc.Tag = dtgCol.DisplayIndex
                    End If
                ElseIf TypeOf ctl Is m6Gauge Then
                    Dim m6Gauge As m6Gauge = CType(ctl, m6Gauge)
                    Dim dtgCol As New m6GridColumns.m6GridGaugeColumn(m6Gauge)
                    sLinkDB &= m6Gauge.LinkDB & "·"
                    If _Table.Columns.Contains(m6Gauge.LinkDB) Then
                        dtgCol.Header = CStr(IIf(m6Gauge.Visibility = Visibility.Visible, m6Gauge.Descripción, ""))
                        ' Gauges take editability from IsEnabled rather than M6Enabled.
                        dtgCol.IsReadOnly = Not m6Gauge.IsEnabled Or _MultiSelección
                        dtgCol.Visibility = m6Gauge.Visibility
                        If _Table.Columns.Contains(m6Gauge.LinkDB) Then
                            dtg.Columns.Add(dtgCol)
                            m6Gauge.Tag = dtgCol.DisplayIndex
                        End If
                    End If
                ElseIf TypeOf ctl Is m6Link Then
                    Dim m6Link As m6Link = CType(ctl, m6Link)
                    sLinkDB &= m6Link.LinkDB & "·"
                    If _Table.Columns.Contains(m6Link.LinkDB) Then
                        ' String link fields show as plain text; any other type uses the custom
                        ' link column.
                        If _Table.Columns(m6Link.LinkDB).DataType.Equals(System.Type.GetType("System.String")) Then
                            Dim dtgCol As New DataGridTextColumn With {
                                .Binding = New Binding(m6Link.LinkDB),
                                .Header = CStr(IIf(m6Link.Visibility = Visibility.Visible, m6Link.Descripción, "")),
                                .IsReadOnly = Not m6Link.M6Enabled Or _MultiSelección,
                                .Visibility = m6Link.Visibility,
                                .FontSize = 13
                            }
                            If _Table.Columns.Contains(m6Link.LinkDB) Then
                                dtg.Columns.Add(dtgCol)
                                m6Link.Tag = dtgCol.DisplayIndex
                            End If
                        Else
                            Dim dtgCol As New m6GridColumns.m6GridLinkColumn(m6Link)
                            With dtgCol
                                .Binding = New Binding(m6Link.LinkDB)
                                .Header = CStr(IIf(m6Link.Visibility = Visibility.Visible, m6Link.Descripción, ""))
                                .IsReadOnly = Not m6Link.M6Enabled Or _MultiSelección
                                .Visibility = m6Link.Visibility
                                If _Table.Columns.Contains(m6Link.LinkDB) Then
                                    dtg.Columns.Add(dtgCol)
                                    m6Link.Tag = .DisplayIndex
                                End If
                            End With
                        End If
                    End If
                End If
            Next
        End If
        ' With a DataRW, every table field not claimed by a control, other than the state field
        ' and fields starting with "_", is appended as a read-only text column headed by its name.
        If Not IsNothing(_DataRW) Then
            For Each dtc As DataColumn In _Table.Columns
                If Not sLinkDB.Contains(dtc.ColumnName & "·") And dtc.ColumnName <> "m6DataRWEstado" And Not dtc.ColumnName.StartsWith("_") Then
                    Dim dtgCol As New DataGridTextColumn
                    With dtgCol
                        .Binding = New Binding(dtc.ColumnName)
                        .Header = dtc.ColumnName
                        .IsReadOnly = True
                    End With
                    dtg.Columns.Add(dtgCol)
                End If
            Next
        End If
        ' A full rebuild captures the row count, clears any DefaultView filter, binds it and
        ' selects row 0 when there are rows.
        If Not lRecolumnar Then
            _Rows = _Table.Rows.Count
            _Filtro = ""
            _Table.DefaultView.RowFilter = ""
            dtg.ItemsSource = _Table.DefaultView
            If _Table.Rows.Count > 0 Then
                dtg.SelectedIndex = 0
                Código()
            End If
            MostrarRows()
            ' Attached here and detached by the Table setter before the next assignment.
            AddHandler _Table.RowChanged, New DataRowChangeEventHandler(AddressOf RowChanged)
            AddHandler _Table.ColumnChanged, New DataColumnChangeEventHandler(AddressOf ColChanged)
        End If
        ' _Mostrar makes the following Código raise its event even if the key equals the old one.
        _Mostrar = True
        If Not String.IsNullOrEmpty(sCodAct) Then
            PosicionarGrid(sCodAct)
        Else
            Código()
        End If
    End Sub
    ''' <summary>
    ''' Shows the total (e.g. 340) in Table mode and visible over total (e.g. 12/340) in View mode.
    ''' It also empties and hides the search box and cancels any pending post-sort selection.
    ''' </summary>
    Private Sub MostrarRows()
        _SortClick = False
        txtSearch.Text = ""
        panSearch.Visibility = Visibility.Hidden
        If CStr(dtg.Tag) = "Table" Then
            tbkRows.Text = Format(_Rows, "N0")
        Else
            Dim dv As DataView = dtg.ItemsSource
            tbkRows.Text = Format(dv.Count, "N0") & "/" & Format(_Rows, "N0")
        End If
    End Sub
    ''' <summary>
    ''' Converts 0-based positions to the Collection's 1-based ones and reinserts before the
    ''' destination, so (2, 0) removes item 3 and inserts it before item 1; exceptions are ignored.
    ''' </summary>
    Private Sub MoverColumna(nOrigen As Integer, nDestino As Integer)
        Try
            Dim ctl As UserControl = CType(_Columns(nOrigen + 1), UserControl)
            _Columns.Remove(nOrigen + 1)
            _Columns.Add(ctl, , nDestino + 1)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Unbinds the grid and resets the mode to Table; each caller that wants rows shown has to
    ''' rebind.
    ''' </summary>
    Public Sub Netejar()
        With dtg
            .Tag = "Table"
            .ItemsSource = Nothing
            .UpdateLayout()
        End With
    End Sub
    ''' <summary>
    ''' Adds a blank row, writes DataRowState.Added into its state field and accepts it, so the row
    ''' counts as new only through that field. The table must already have m6DataRWEstado, as
    ''' Mostrar adds when a DataRW is set. The row's item is then selected in the view, Código is
    ''' forced to report it, and editing starts as in EditRow.
    ''' </summary>
    Public Sub NewRow()
        Dim nRow As DataRow = _Table.NewRow
        _Table.Rows.Add(nRow)
        With nRow
            .BeginEdit()
            .Item("m6DataRWEstado") = DataRowState.Added
            .AcceptChanges()
        End With
        _Mostrar = True
        ' A filter that hides the new row leaves the selection where it was.
        For Each drv As DataRowView In dtg.Items
            If drv.Row Is nRow Then
                dtg.SelectedIndex = dtg.Items.IndexOf(drv)
                Exit For
            End If
        Next
        _Mostrar = True
        Código()
        Try
            Visualizar()
            If Not dtg.IsReadOnly Then
                Dim dtgR As DataGridRow = CType(dtg.ItemContainerGenerator.ContainerFromItem(dtg.SelectedItem), DataGridRow)
                Dim evt As New KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Tab)
                dtgR.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                CType(Keyboard.FocusedElement, DataGridCell).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                dtg.BeginEdit()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads a text file as a two-field table, Line and Text, after replacing _Columns with two
    ''' matching m6Text controls; the "Line #" description makes the line number the key. The
    ''' default "*.*" opens the open dialog.
    ''' </summary>
    Public Sub OpenText(Optional sFile As String = "*.*")
        Fichero(sFile)
        Try
            _Columns.Clear()
            ' Assigning Nothing only clears an active filter; the previous table stays bound until
            ' Table = dt.
            Table = Nothing
            _CódigoDtg = ""
            Dim m6Text As New m6Text With {
                .LinkDB = "Line",
                .Descripción = "Line #",
                .Código = True
            }
            _Columns.Add(m6Text, Nothing, Nothing, Nothing)
            Dim m6Text2 As New m6Text With {
                .LinkDB = "Text",
                .Descripción = "Text",
                .VarSet = True
            }
            _Columns.Add(m6Text2, Nothing, Nothing, Nothing)
            Dim dt As New DataTable()
            Dim line As Integer = 1
            dt.Columns.Add(New DataColumn("Line", System.Type.GetType("System.Int32")))
            dt.Columns.Add(New DataColumn("Text", System.Type.GetType("System.String")))
            ' Cancelling the dialog stops here with _Columns already replaced.
            If String.IsNullOrEmpty(_FileTxt) Then Exit Sub
            Dim MyEncode As System.Text.Encoding = System.Text.Encoding.Default
            Select Case _Encode
                Case eEncoding.Ascii
                    MyEncode = System.Text.Encoding.ASCII
                Case eEncoding.Unicode
                    MyEncode = System.Text.Encoding.Unicode
                Case eEncoding.UTF32
                    MyEncode = System.Text.Encoding.UTF32
                Case eEncoding.UTF7
                    MyEncode = System.Text.Encoding.UTF7
                Case eEncoding.UTF8
                    MyEncode = System.Text.Encoding.UTF8
            End Select
            Using StreamRead As New StreamReader(_FileTxt, MyEncode)
                ' Peek returns -1 at the end of the stream; lines are numbered from 1.
                While StreamRead.Peek() >= 0
                    Dim txt As String = StreamRead.ReadLine
                    dt.Rows.Add(line, txt)
                    line += 1
                End While
                StreamRead.Close()
            End Using
            Table = dt
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Finds a row by key with VB Like on upper-cased text, so wildcards apply: "12*" matches key
    ''' 123.
    ''' </summary>
    Public Sub PosicionarGrid(ByVal sCódigo As String)
        Dim sCodAct As String = ""
        If Not IsNothing(_Table) Then
            If dtg.SelectedIndex = -1 And _Table.Rows.Count <> 0 Then dtg.SelectedIndex = 0
            ' With no selectable row or the key already current, it only refreshes the key if
            ' needed and scrolls.
            If dtg.SelectedIndex = -1 Or _Table.Rows.Count = 0 Or sCódigo = _CódigoDtg Then
                If sCódigo <> _CódigoDtg Then Código()
                Visualizar()
            Else
                ' Otherwise the scan starts at row 0, with _Posicionant suppressing CódigoChanged
                ' during the walk.
                _Posicionant = True
                With dtg
                    If _Scroll Then
                        ' In scroll mode the first row's key is reported before the walk, because
                        ' Código raises m6Grid_Scroll only on a change.
                        If .SelectedIndex = 0 Then RaiseEvent m6Grid_Scroll(Me, _CódigoDtg)
                    End If
                    If .SelectedIndex <> 0 Then .SelectedIndex = 0
                    Código()
                    ' The walk stops on a match, for an empty pattern, or when a step leaves the
                    ' key unchanged. That happens when the selection can no longer move and also
                    ' when two adjacent rows share a key.
                    Do Until _CódigoDtg.ToUpper Like sCódigo.ToUpper Or String.IsNullOrEmpty(sCódigo)
                        .SelectedIndex += 1
                        Código()
                        If _CódigoDtg = sCodAct Then Exit Do
                        sCodAct = _CódigoDtg
                    Loop
                End With
                _Posicionant = False
                ' A match outside scroll mode is reported with lCT True. Without a match, the
                ' first row is chosen; leaving scroll mode, Código then reports it if its key
                ' changed.
                If (String.IsNullOrEmpty(sCódigo) Or _CódigoDtg.ToUpper Like sCódigo.ToUpper) And Not _Scroll Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                ElseIf dtg.SelectedIndex = 0 Then
                    If sCódigo <> _CódigoDtg Then
                        dtg.SelectedIndex = 0
                        Código()
                        RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                    End If
                Else
                    _Scroll = False
                    dtg.SelectedIndex = 0
                    Código()
                End If
                Visualizar()
            End If
        End If
    End Sub
    Friend Sub PosisionarInici()
        ' _Table must be set; an empty table leaves the selection unchanged.
        If _Table.Rows.Count Then
            dtg.SelectedIndex = 0
            Visualizar()
        End If
    End Sub
    ''' <summary>
    ''' Walks every row from the first with _Scroll set, so Código raises m6Grid_Scroll once per
    ''' distinct key. It then returns to the key selected before and raises m6Grid_Scrolled. The
    ''' walk continues until the given pattern matches a key or the selection stops advancing.
    ''' </summary>
    Public Sub Scroll()
        Dim sCódigoDtg As String = _CódigoDtg
        _Scroll = True
        PosicionarGrid("||||||||||")
        _Scroll = False
        PosicionarGrid(sCódigoDtg)
        RaiseEvent m6Grid_Scrolled(Me)
    End Sub
    ''' <summary>
    ''' Writes the check state as 1 or 0 into the selected row after marking the row for writing;
    ''' fields the table lacks are ignored. _Table must be set, unlike in the m6Link and m6Picture
    ''' overloads, which test for it.
    ''' </summary>
    Friend Sub UpdRow(m6Check As m6Check)
        If Not String.IsNullOrEmpty(m6Check.LinkDB) And _Table.Columns.Contains(m6Check.LinkDB) Then
            If IsNothing(DataRow) Then Exit Sub
            Dim dr As DataRow = DataRow
            EstatRow(dr)
            With dr
                .BeginEdit()
                .Item(m6Check.LinkDB) = IIf(m6Check.Check, 1, 0)
                .AcceptChanges()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Writes only when the stored value is not null and differs from Estado, and leaves the row's
    ''' state field untouched.
    ''' </summary>
    Friend Sub UpdRow(m6Link As m6Link)
        If Not IsNothing(_Table) Then
            If Not String.IsNullOrEmpty(m6Link.LinkDB) And _Table.Columns.Contains(m6Link.LinkDB) Then
                If IsNothing(DataRow) Then Exit Sub
                With DataRow
                    If Not IsDBNull(.Item(m6Link.LinkDB)) Then
                        If CInt(.Item(m6Link.LinkDB)) <> m6Link.Estado() Then
                            .BeginEdit()
                            .Item(m6Link.LinkDB) = m6Link.Estado()
                            .AcceptChanges()
                        End If
                    End If
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the whole stream from position 0 into a byte array; a null or zero-length stream
    ''' stores DBNull.
    ''' </summary>
    Friend Sub UpdRow(m6Doc As m6Doc)
        If Not String.IsNullOrEmpty(m6Doc.LinkDB) And _Table.Columns.Contains(m6Doc.LinkDB) Then
            If IsNothing(DataRow) Then Exit Sub
            Dim dr As DataRow = DataRow
            EstatRow(dr)
            With dr
                Dim img As MemoryStream = m6Doc.Imagen
                Dim BLOB As Object
                If Not IsNothing(img) Then
                    Dim ImgStr(0 To CInt(img.Length) - 1) As Byte
                    img.Position = 0
                    img.Read(ImgStr, 0, CInt(img.Length))
                    BLOB = IIf(img.Length = 0, DBNull.Value, ImgStr)
                Else
                    BLOB = DBNull.Value
                End If
                .BeginEdit()
                .Item(m6Doc.LinkDB) = BLOB
                .AcceptChanges()
            End With
        End If
    End Sub
    Friend Sub UpdRow(m6Gauge As m6Gauge)
        If Not String.IsNullOrEmpty(m6Gauge.LinkDB) And _Table.Columns.Contains(m6Gauge.LinkDB) Then
            If IsNothing(DataRow) Then Exit Sub
            Dim dr As DataRow = DataRow
            EstatRow(dr)
            With dr
                .BeginEdit()
                .Item(m6Gauge.LinkDB) = m6Gauge.Value
                .AcceptChanges()
            End With
        End If
    End Sub
    ''' <summary>
    ''' When the control's Color parameter is "S", ColorImagen is stored as it is; otherwise the
    ''' image stream is copied as in the m6Doc overload.
    ''' </summary>
    Friend Sub UpdRow(m6Picture As m6Picture)
        If Not IsNothing(_Table) Then
            If Not String.IsNullOrEmpty(m6Picture.LinkDB) And _Table.Columns.Contains(m6Picture.LinkDB) Then
                If IsNothing(DataRow) Then Exit Sub
                Dim dr As DataRow = DataRow
                EstatRow(dr)
                With dr
                    Dim BLOB As Object = Nothing
                    If m6Picture(Global.Dralefen.m6Picture.eParámetros.Color) = "S" Then
                        BLOB = m6Picture.ColorImagen
                    Else
                        Dim img As MemoryStream = m6Picture.Imagen
                        If Not IsNothing(img) Then
                            Dim ImgStr(0 To CInt(img.Length) - 1) As Byte
                            img.Position = 0
                            img.Read(ImgStr, 0, CInt(img.Length))
                            BLOB = IIf(img.Length = 0, DBNull.Value, ImgStr)
                        Else
                            BLOB = DBNull.Value
                        End If
                    End If
                    .BeginEdit()
                    .Item(m6Picture.LinkDB) = BLOB
                    .AcceptChanges()
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empty text is stored as DBNull rather than "".
    ''' </summary>
    Friend Sub UpdRow(m6Text As m6Text)
        If Not String.IsNullOrEmpty(m6Text.LinkDB) And _Table.Columns.Contains(m6Text.LinkDB) Then
            If IsNothing(DataRow) Then Exit Sub
            Dim dr As DataRow = DataRow
            EstatRow(dr)
            With dr
                .BeginEdit()
                If String.IsNullOrEmpty(m6Text.Texto) Then .Item(m6Text.LinkDB) = DBNull.Value Else .Item(m6Text.LinkDB) = m6Text.Texto
                .AcceptChanges()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Scroll errors, such as with nothing selected, are ignored before focus is restored.
    ''' </summary>
    Public Sub Visualizar()
        Try
            dtg.UpdateLayout()
            dtg.ScrollIntoView(dtg.SelectedItem)
        Catch ex As Exception

        End Try
        MakeFocus()
    End Sub
    ''' <summary>
    ''' No name opens the open dialog for *.xml, and a name without a dot gets ".xml". DTD
    ''' processing is prohibited and no resolver is set, so no external entities or DTDs are fetched
    ''' while reading.
    ''' </summary>
    Public Sub XML_Read(sFile As String)
        If String.IsNullOrEmpty(sFile) Then
            sFile = "*.xml"
        Else
            If Not sFile.Contains(Chr(46)) Then sFile &= ".xml"
        End If
        Fichero(sFile)
        ' A cancelled dialog or a file that does not exist ends the call silently.
        If String.IsNullOrEmpty(_FileTxt) OrElse Not File.Exists(_FileTxt) Then Exit Sub
        Using nDtSet As New DataSet()
            Dim xSettings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }
            Using xReader As XmlReader = XmlReader.Create(_FileTxt, xSettings)
                ' InferTypedSchema gives the columns types inferred from the values instead of
                ' plain strings.
                nDtSet.ReadXml(xReader, XmlReadMode.InferTypedSchema)
            End Using
            ' Only the first table is used. Copy detaches it from the DataSet disposed at End
            ' Using, and assigning Table rebuilds the grid.
            Table = nDtSet.Tables(0).Copy()
        End Using
    End Sub

    Public Sub XML_Write(sFile As String)
        ' Nothing is written without a selection or with an empty table.
        If dtg.SelectedIndex = -1 OrElse _Table.Rows.Count = 0 Then Exit Sub
        Fichero(sFile, "XML")
        If String.IsNullOrEmpty(_FileTxt) Then Exit Sub
        Using nDtSet As New DataSet()
            ' A DataTable can belong to only one DataSet, so _Table is added for writing and
            ' removed again; it must not already belong to another one.
            nDtSet.Tables.Add(_Table)
            nDtSet.WriteXml(_FileTxt)
            nDtSet.Tables.Remove(_Table)
        End Using
        Dim sXml As String = File.ReadAllText(_FileTxt)
        ' WriteXml declares standalone="yes", which is swapped for an encoding attribute. With
        ' DocumentXML set, the default root NewDataSet is renamed Document and given DocumentXML
        ' as its attribute text.
        sXml = sXml.Replace("standalone=""yes""", "encoding=""UTF-8""")
        If Not String.IsNullOrEmpty(_DocumentXML) Then
            sXml = sXml.Replace("NewDataSet", "Document")
            sXml = sXml.Replace("<Document>", "<Document " & _DocumentXML & ">")
        End If
        ' The edited text is written back as UTF-8, matching the declared encoding.
        File.WriteAllText(_FileTxt, sXml, System.Text.Encoding.UTF8)
    End Sub

End Class
