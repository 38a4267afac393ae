Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraGrid
Imports Microsoft.VisualBasic

Public Class m6Grid2Card
    ''' <summary>
    ''' Positions inside the "·"-separated Params string, read back through AParams.
    ''' </summary>
    Public Enum eParámetros
        Control
        MultiSelección
        LinkDBCheck
        AutoRefresh
        Card
        OcultarToolbar
        UpdAll
        Groups
        Totals
        DragDrop
        ExpandGroups
        NoGroup
        NoTotal
        NoTitulos
    End Enum

    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesScrolled As New Collection
    Public AccionesScroll As New Collection
    Public AccionesDrop As New Collection

    ''' <summary>
    ''' Set by Mostrar so that the next Código raises its event even when the key equals the one
    ''' already published.
    ''' </summary>
    Dim _Mostrar As Boolean = False
    ''' <summary>
    ''' Hidden text field sized for long values, filled on Ctrl+A with the current row's value and
    ''' handed out through m6Grid_ShowText; Mostrar rebuilds it from the widest visible text column.
    ''' </summary>
    Dim _TextShow As m6Text = Nothing
    ''' <summary>
    ''' While true, Código reports key changes through m6Grid_Scroll instead of
    ''' m6Grid_CódigoChanged.
    ''' </summary>
    Dim _Scroll As Boolean = False
    ''' <summary>
    ''' True while MakeText walks the rows, so dtg_CurrentItemChanged stops selecting and publishing
    ''' each row it passes.
    ''' </summary>
    Dim _LTxt As Boolean = False
    ''' <summary>
    ''' Shared save dialog; Fichero(sFile, sExt) only resets its filter for TXT, XML and CSV, so
    ''' other extensions reuse the filter left by the last call.
    ''' </summary>
    ReadOnly _sfd As New Microsoft.Win32.SaveFileDialog
    ReadOnly _ofd As New Microsoft.Win32.OpenFileDialog
    ''' <summary>
    ''' Caption of the list node that GlPerformClick treats as the reset entry, clearing the caption
    ''' and running the refresh button.
    ''' </summary>
    WriteOnly Property CYV As String
        Set(value As String)
            _CYV = value
        End Set
    End Property
    Dim _CYV As String
    ''' <summary>
    ''' Target path resolved by the Fichero overloads and read by MakeText, OpenText, XML_Read and
    ''' XML_Write; an empty value makes those callers do nothing.
    ''' </summary>
    Dim _FileTxt As String = ""
    Property FileTxt As String
        Get
            Return _FileTxt
        End Get
        Set(value As String)
            _FileTxt = value
        End Set
    End Property

    ''' <summary>
    ''' Key of the current record as last published by Código. The initial "·" tells Mostrar that no
    ''' key has been published yet, so it runs Código instead of trying to reposition.
    ''' </summary>
    Dim _CódigoDtg As String = "·"
    Public ReadOnly Property CódigoDtg As String
        Get
            Return _CódigoDtg
        End Get
    End Property
    ''' <summary>
    ''' While true, Código stays quiet about key changes and Abajo skips scrolling, so
    ''' PosicionarGrid can step through rows without raising events for each one.
    ''' </summary>
    Dim _Posicionant As Boolean = False
    Property Posicionant As Boolean
        Get
            Return _Posicionant
        End Get
        Set(value As Boolean)
            _Posicionant = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a table rebuilds the grid through Mostrar; assigning Nothing leaves the current
    ''' table and grid unchanged.
    ''' </summary>
    Dim _Table As DataTable = Nothing
    Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            If Not IsNothing(value) Then
                _Table = value
                Mostrar()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field controls (m6Text, m6Block, m6Check, m6Picture, m6Doc, m6Gauge, m6Link) that define the
    ''' grid columns and the text export layout, in order.
    ''' </summary>
    ReadOnly _Columns As New Collection
    ReadOnly Property Columns As Collection
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Value of the named field in the selected row as text. It returns "" when nothing is
    ''' selected, the value is DBNull, or reading the field throws, for example when the row has no
    ''' such field.
    ''' </summary>
    Default ReadOnly Property Texto(ByVal sLinkDB_value As String) As String
        Get
            If IsNothing(dtg.SelectedItem) Then
                Return ""
            Else
                Try
                    If IsDBNull(CType(dtg.SelectedItem(), DataRowView).Item(sLinkDB_value)) Then
                        Return ""
                    Else
                        Return CType(dtg.SelectedItem(), DataRowView).Item(sLinkDB_value)
                    End If
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Get
    End Property

    Dim _AParams() As String
    ''' <summary>
    ''' Entry of Params at the given position, trimmed, or "" when the split produced fewer entries
    ''' than that position needs.
    ''' </summary>
    ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            Return If(_AParams.GetLength(0) > Indice, _AParams(Indice).Trim, "")
        End Get
    End Property

    Dim _Params As String
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal Value As String)
            _Params = Value
            ' The string is split on the middle dot, so the default set in New yields "m6GridCard"
            ' followed by empty entries.
            _AParams = Value.Split("·"c)
        End Set
    End Property

    Dim _LinkDB As String = ""
    Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property

    Dim _LinkForm As Integer = 0
    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            _LinkForm = value
        End Set
    End Property

    Dim _ShowToolbar As Boolean
    ''' <summary>
    ''' The toolbar border and the search panel are shown or hidden together.
    ''' </summary>
    Public Property ShowToolbar As Boolean
        Get
            Return _ShowToolbar
        End Get
        Set(value As Boolean)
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

    Dim _AutoRefresh As Boolean = True
    ''' <summary>
    ''' The refresh button is visible only while AutoRefresh is off; while it is on,
    ''' view_CompleteRecordDragDrop also cancels the grid's own record move.
    ''' </summary>
    Public Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            If value Then
                _AutoRefresh = True
                btnRefresh.Visibility = Visibility.Collapsed
            Else
                _AutoRefresh = False
                btnRefresh.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Dim _Conexión As m6ConexiónDB = Nothing
    Friend WriteOnly Property Conexión As m6ConexiónDB
        Set(value As m6ConexiónDB)
            _Conexión = value
        End Set
    End Property

    Dim _MultiSelección As Boolean = False
    Property MultiSelección As Boolean
        Get
            Return _MultiSelección
        End Get
        Set(value As Boolean)
            _MultiSelección = value
        End Set
    End Property

    Dim _DocumentXML As String = ""
    WriteOnly Property DocumentXML As String
        Set(value As String)
            _DocumentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Row handle of the focused card; Abajo and Arriba use it to keep moves from starting below
    ''' row 0.
    ''' </summary>
    ReadOnly Property Row As Int32
        Get
            Return view.FocusedRowHandle
        End Get
    End Property

    ''' <summary>
    ''' Reads "" while the tooltip button is hidden. Setting an empty value leaves the current
    ''' tooltip and visibility unchanged.
    ''' </summary>
    Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Sub New()
        ' Llamada necesaria para el diseñador.
        Me.InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Params = "m6GridCard····················"
        ' Tag "Table" is also restored by Netejar each time the grid is detached.
        dtg.Tag = "Table"
    End Sub
    Public Event m6Grid_CódigoChanged(ByVal sender As Object, ByVal sCódigo As String, ByVal lCT As Boolean)
    Public Event m6Grid_DobleClick(ByVal sender As Object, ByVal button As System.Windows.Input.MouseButton)
    Public Event m6Grid_Refresh(ByVal sender As Object)
    Public Event m6Grid_ShowText(ByVal sender As Object, m6Text As m6Text)
    Public Event m6Grid_KeyDown(ByVal sender As UserControl, ByVal key As System.Windows.Input.Key)
    Public Event m6Grid_ColChanged(ByVal sender As Object, Colummn As GridColumn, ColText As Object)
    Public Event m6Grid_Scroll(ByVal sender As Object, ByVal sCódigo As String)
    Public Event m6Grid_Scrolled(ByVal sender As Object)
    Public Event m6Grid_Drop(ByVal sender As Object, de As m6DropElement)
    ''' <summary>
    ''' The toolbar buttons below act directly on the card view and keep no state of their own.
    ''' </summary>
    Private Sub btnContract_Button1_Click(sender As Object) Handles btnContract.Button1_Click
        view.CollapseAllCards()
    End Sub

    Private Sub btnExcel_Button1_Click(sender As Object) Handles btnExcel.Button1_Click
        ' A new dialog is created on each export, so it does not share filters with _sfd.
        Dim sfd As New Microsoft.Win32.SaveFileDialog With {.Filter = "Excel|*.xlsx", .DefaultExt = "xlsx"}
        If sfd.ShowDialog Then
            view.ExportToXlsx(sfd.FileName)
        End If
    End Sub

    Private Sub btnExpand_Button1_Click(sender As Object) Handles btnExpand.Button1_Click
        view.ExpandAllCards()
    End Sub

    Private Sub btnFields_Button1_Click(sender As Object) Handles btnFields.Button1_Click
        view.IsColumnChooserVisible = Not view.IsColumnChooserVisible
    End Sub

    Private Sub btnPrint_Button1_Click(sender As Object) Handles btnPrint.Button1_Click
        view.ShowPrintPreview(Me)
    End Sub

    ''' <summary>
    ''' Resets grouping, sorting and both filter kinds, then lets the owner reload data through
    ''' m6Grid_Refresh before focus returns and the filter caption set by GlPerformClick is cleared.
    ''' </summary>
    Private Sub btnRefresh_Button1_Click(sender As Object) Handles btnRefresh.Button1_Click
        With dtg
            .ClearGrouping()
            .ClearSorting()
            .ClearMRUFilter()
            .FilterString = ""
            RaiseEvent m6Grid_Refresh(Me)
            MakeFocus()
            txt.Text = ""
            txt.Visibility = Visibility.Collapsed
        End With
    End Sub

    Private Sub chkGroups_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkGroups.Checked
        view.ShowGroupPanel = True
    End Sub

    Private Sub chkGroups_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkGroups.Unchecked
        view.ShowGroupPanel = False
    End Sub

    ''' <summary>
    ''' Selection follows the current item so that Texto and Código read the new row. With a table
    ''' loaded, Código runs only when a row is selected or the table is empty, so a transient empty
    ''' selection does not publish a blank key.
    ''' </summary>
    Private Sub dtg_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles dtg.CurrentItemChanged
        If Not _LTxt Then
            dtg.SelectedItem = e.NewItem
            If IsNothing(_Table) Then
                Código()
            Else
                If (_Table.Rows.Count = 0) _
                Or (Not IsNothing(dtg.SelectedItem)) Then
                    Código()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hit-tested element's type name decides whether the click landed on a card or on grid
    ''' chrome (layout grid, scroll viewer, border or glyph path); only card hits are reported,
    ''' first as the current key with False, then as the double-click with its button.
    ''' </summary>
    Private Sub dtg_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dtg.MouseDoubleClick
        Dim elem As System.Windows.IInputElement
        elem = dtg.InputHitTest(e.GetPosition(dtg))
        If Not IsNothing(elem) Then
            If (elem.ToString <> "System.Windows.Controls.Grid") _
            And (elem.ToString <> "System.Windows.Controls.ScrollViewer") _
            And (elem.ToString <> "DevExpress.Xpf.Core.DXBorder") _
            And (elem.ToString <> "System.Windows.Shapes.Path") Then
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A single press on the row indicator, either on its border or on the glyph path inside it, is
    ''' reported exactly like a double-click on a card.
    ''' </summary>
    Private Sub dtg_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dtg.MouseDown
        Dim elem As System.Windows.IInputElement
        elem = dtg.InputHitTest(e.GetPosition(dtg))
        If Not IsNothing(elem) Then
            If elem.ToString = "DevExpress.Xpf.Core.DXBorder" Then
                If CType(elem, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                End If
            ElseIf elem.ToString = "System.Windows.Shapes.Path" Then
                ' The path counts only when its templated parent is a ContentPresenter whose
                ' parent is a border templated by the row indicator; AndAlso stops the chain of
                ' casts at the first mismatch.
                If TypeOf (CType(elem, System.Windows.Shapes.Path).TemplatedParent) Is ContentPresenter _
                AndAlso CType(CType(elem, System.Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent.ToString = "DevExpress.Xpf.Core.DXBorder" _
                AndAlso CType(CType(CType(elem, System.Windows.Shapes.Path).TemplatedParent, ContentPresenter).Parent, DXBorder).TemplatedParent.ToString = "DevExpress.Xpf.Grid.RowIndicator" Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                    RaiseEvent m6Grid_DobleClick(Me, e.ChangedButton)
                End If
            End If
        End If
    End Sub

    Private Sub dtg_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dtg.PreviewKeyDown
        ' Static, so it keeps the previous key between calls; Ctrl+A is recognised as A arriving
        ' right after a Ctrl key press.
        Static KeyPress As Key = Key.None

        Select Case e.Key
            Case Key.A
                If (KeyPress = Key.RightCtrl) Or (KeyPress = Key.LeftCtrl) Then
                    ' Ctrl+A does nothing until Mostrar has picked a text field for _TextShow.
                    If Not IsNothing(_TextShow) Then
                        e.Handled = True
                        _TextShow.Texto = Texto(_TextShow.LinkDB)
                        RaiseEvent m6Grid_ShowText(Me, _TextShow)
                    End If
                End If
            ' F5 behaves like a left double-click on the current card; Enter publishes the key
            ' with True and then forwards the key, and Escape and Tab are only forwarded. Marking
            ' them handled keeps the grid from applying its own behaviour to them.
            Case Key.F5
                e.Handled = True
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
                RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)
            Case Key.Enter
                e.Handled = True
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)
                RaiseEvent m6Grid_KeyDown(Me, e.Key)
            Case Key.Escape, Key.Tab
                e.Handled = True
                RaiseEvent m6Grid_KeyDown(Me, e.Key)
        End Select
        ' Stored after the Select so the next key press can see this one.
        KeyPress = e.Key
    End Sub

    Private Sub view_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles view.CellValueChanging
        ' Fires while the value is still being edited, with the pending value, so owners can react
        ' before the edit is committed.
        RaiseEvent m6Grid_ColChanged(Me, e.Column, e.Cell.Value)
    End Sub

    Private Sub view_CompleteRecordDragDrop(ByVal sender As Object, e As DevExpress.Xpf.Core.CompleteRecordDragDropEventArgs) Handles view.CompleteRecordDragDrop
        If _AutoRefresh Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only drags coming from outside the grid that carry an m6DropElement in the named data format
    ''' are accepted, and only as a move.
    ''' </summary>
    Private Sub view_DragRecordOver(ByVal sender As Object, ByVal e As DevExpress.Xpf.Core.DragRecordOverEventArgs) Handles view.DragRecordOver
        If e.IsFromOutside And e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            e.Effects = System.Windows.DragDropEffects.Move
            e.Handled = True
        End If
    End Sub

    Private Sub view_DropRecord(ByVal sender As Object, ByVal e As DevExpress.Xpf.Core.DropRecordEventArgs) Handles view.DropRecord
        ' The owner receives the dropped m6DropElement and decides what to do with it; the grid
        ' itself changes nothing here.
        If e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            RaiseEvent m6Grid_Drop(Me, CType(e.Data.GetData("Dralefen.m6DropElement"), m6DropElement))
        End If
    End Sub

    Public Sub Abajo()

        With Me.view
            ' Moving past the last card can throw; the error is ignored and the focus stays where
            ' it was.
            If Me.Row >= 0 Then
                Try
                    .FocusedRowHandle += 1
                    Código()
                Catch ex As Exception
                End Try
            End If
        End With
        ' Skipped while PosicionarGrid is running, since it scrolls once at the end.
        If Not _Posicionant Then
            Visualizar()
        End If
    End Sub

    ''' <summary>
    ''' Writes the rows in fixed-width form to the end of a file. A known extension (.txt, .csv,
    ''' .xml, any case) is cut off and passed in lower case, any other extension is passed
    ''' upper-cased, for example "out.dat" becomes "out" with "DAT". An empty sFile keeps the
    ''' previous _FileTxt, so repeated calls extend the same file.
    ''' </summary>
    Public Sub AppendText(Optional ByVal sFile As String = "")
        Dim sExt As String = "TXT"
        ' Nothing is written when no row is selected or the table has no rows.
        If Not (IsNothing(dtg.SelectedItem) OrElse CInt(_Table.Rows.Count) = 0) Then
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
                ElseIf IO.Path.HasExtension(sFile) Then
                    sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
                    sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
                End If
                Me.Fichero(sFile, sExt)
            End If
            Call MakeText()
        End If
    End Sub

    Public Sub Arriba()
        With Me.view
            ' Requires Row > 0, so the focus never moves above the first card; unlike Abajo, it
            ' always scrolls into view.
            If Me.Row > 0 Then
                Try
                    .FocusedRowHandle -= 1
                    Código()
                Catch ex As Exception
                End Try
            End If
        End With
        Visualizar()
    End Sub


    ''' <summary>
    ''' Builds the record key by joining the trimmed values of every column whose header ends in "#"
    ''' with "·"; two key columns holding "A1 " and "7" give "A1·7". When no column qualifies the
    ''' key is "".
    ''' </summary>
    Friend Sub Código()
        Dim _Código As String = ""
        If Not IsNothing(dtg.CurrentItem) Then
            dtg.SelectedItem = dtg.CurrentItem
        End If

        For Each Colum As ColumnBase In dtg.Columns
            If Not IsNothing(Colum.Header) Then
                If CStr(Colum.Header).EndsWith("#") Then
                    Dim sValor As String = Me.Texto(Colum.Name).TrimEnd
                    _Código &= IIf(String.IsNullOrEmpty(_Código), "", "·") & sValor
                End If
            End If
        Next
        ' A new key, or a pending _Mostrar, publishes the key. Under _Scroll only a real change
        ' raises m6Grid_Scroll; otherwise m6Grid_CódigoChanged is raised unless PosicionarGrid is
        ' running. The stored key is updated in every case.
        If _Código <> _CódigoDtg Or _Mostrar Then
            _Mostrar = False
            If _Scroll Then
                If _Código <> _CódigoDtg Then
                    RaiseEvent m6Grid_Scroll(Me, _Código)
                End If
            Else
                If Not _Posicionant Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _Código, True)
                End If
            End If
            _CódigoDtg = _Código
            ' With multi-selection the current column returns to the first column, which Mostrar
            ' fills with the check column.
            If _MultiSelección And Not IsNothing(dtg.SelectedItem) Then
                dtg.CurrentColumn = dtg.Columns(0)
            End If
        End If
    End Sub

    Private Function Columna(ByVal sLinkDB_value As String) As Integer
        ' Gives the index of the grid column for the field, or -1 when the grid has no such column.
        For i As Integer = 0 To dtg.Columns.Count - 1
            If dtg.Columns(i).Name = sLinkDB_value Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Sort field of the first column whose header equals the given text, or "" when none matches.
    ''' </summary>
    Private Function ColumnaCabecera(ByVal sCabecera As String) As String
        For Each Col As GridColumn In dtg.Columns
            If CStr(Col.Header) = sCabecera Then
                Return Col.SortFieldName
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Same extension handling as AppendText, but an empty sFile has no extension, so it goes to
    ''' Fichero as "" with "TXT", which opens the save dialog. MakeText opens the file in append
    ''' mode, so an existing file keeps its earlier content.
    ''' </summary>
    Public Sub CreateText(Optional ByVal sFile As String = "")
        Dim sExt As String = "TXT"
        If Not (IsNothing(dtg.SelectedItem) OrElse CInt(_Table.Rows.Count) = 0) Then
            If sFile.ToLower.EndsWith(".txt") Then
                sExt = "txt"
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.ToLower.EndsWith(".csv") Then
                sExt = "csv"
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.ToLower.EndsWith(".xml") Then
                sExt = "xml"
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf IO.Path.HasExtension(sFile) Then
                sExt = IO.Path.GetExtension(sFile).Substring(1).ToUpper
                sFile = sFile.Substring(0, sFile.Length - IO.Path.GetExtension(sFile).Length)
            End If
            Me.Fichero(sFile, sExt)
            Call MakeText()
        End If
    End Sub

    ''' <summary>
    ''' A "*.ext" pattern opens the file dialog filtered to that pattern, with DefaultExt taken
    ''' after the first dot ("*.xml" gives "xml"). Cancelling leaves _FileTxt empty. Any other value
    ''' is used as the path unchanged.
    ''' </summary>
    Private Sub Fichero(ByVal sFile As String)
        If sFile.StartsWith("*.") Then
            _ofd.Filter = sFile & "|" & sFile
            _ofd.DefaultExt = sFile.Split("."c)(1)
            If _ofd.ShowDialog Then
                _FileTxt = _ofd.FileName
            Else
                _FileTxt = ""
            End If
        Else
            _FileTxt = sFile
        End If
    End Sub


    ''' <summary>
    ''' Picks the dialog filter for TXT, XML or CSV. A blank or "*" name opens the save dialog,
    ''' where cancelling leaves _FileTxt empty. Any other name gets the extension appended, for
    ''' example "report" with "TXT" becomes "report.TXT".
    ''' </summary>
    Private Sub Fichero(ByVal sFile As String, ByVal sExt As String)
        Select Case sExt.ToUpper
            Case "TXT"
                _sfd.Filter = "*.txt|*.txt|*.*|*.*"
                _sfd.DefaultExt = "txt"
            Case "XML"
                _sfd.Filter = "*.xml|*.xml"
                _sfd.DefaultExt = "xml"
            Case "CSV"
                _sfd.Filter = "*.csv|*.csv"
                _sfd.DefaultExt = "csv"
        End Select
        If String.IsNullOrEmpty(sFile.Trim) Or sFile.Trim = "*" Then
            If _sfd.ShowDialog Then
                _FileTxt = _sfd.FileName
            Else
                _FileTxt = ""
            End If
        Else
            _FileTxt = sFile & "." & sExt
        End If
    End Sub

    ''' <summary>
    ''' An empty filter clears all filtering; otherwise the new condition is ANDed onto the current
    ''' one, for example "[A] &gt; 1" plus "[B] = 2" gives "([A] &gt; 1) AND ([B] = 2)". When a row
    ''' was selected its key is kept and the focus returns to it; otherwise Código publishes
    ''' whatever row the filter leaves current.
    ''' </summary>
    Public Sub Filtrar(ByVal sFiltro_value As String)
        Dim _Código As String = ""
        If Not IsNothing(dtg.SelectedItem) Then
            _Código = _CódigoDtg
        End If
        If String.IsNullOrEmpty(sFiltro_value) Then
            dtg.FilterString = ""
        Else
            dtg.FilterString = If(String.IsNullOrEmpty(dtg.FilterString), sFiltro_value, "(" & dtg.FilterString & ") AND (" & sFiltro_value & ")")
        End If
        MakeFocus()
        If Not String.IsNullOrEmpty(_Código) Then
            Me.PosicionarGrid(_Código)
        Else
            Código()
        End If
    End Sub


    ''' <summary>
    ''' The node's text is shown as a caption of the active filter, except for the reset node, which
    ''' hides the caption.
    ''' </summary>
    Public Sub GlPerformClick(ByVal node As m6ListElement)
        If node.Text = _CYV Then
            txt.Text = ""
            txt.Visibility = Visibility.Collapsed
        Else
            txt.Text = node.Text
            txt.Visibility = Visibility.Visible
        End If
        Select Case node.Text
            Case _CYV
                btnRefresh.PerformClick(True)
            ' These two nodes carry a ready filter string in their Key.
            Case "Last10", "Top10"
                dtg.FilterString = node.Key
            Case Else
                ' Other nodes pack a saved grid layout and a filter in Key as "^"-separated parts
                ' read through Rutinas.TreuVar: the part at 2 is streamed into
                ' RestoreLayoutFromStream, and the part at 1 becomes the filter with doubled
                ' quotes collapsed.
                Using memoryStream = New IO.MemoryStream
                    Using writer = New IO.StreamWriter(memoryStream)
                        writer.Write(Rutinas.TreuVar(node.Key, 2, "^"c))
                        writer.Flush()
                        ' The stream must be rewound after writing, or the layout would be read
                        ' from its end.
                        memoryStream.Position = 0
                        dtg.RestoreLayoutFromStream(memoryStream)
                    End Using
                End Using
                dtg.FilterString = Rutinas.TreuVar(node.Key, 1, "^"c).Replace("''", "'")
        End Select
    End Sub

    Public Sub MakeFocus()
        dtg.Focus()
    End Sub

    ''' <summary>
    ''' Writes every row, starting at the first card, as one line of fixed-width fields in Columns
    ''' order, then puts the focus back on the original row. While it runs, _LTxt stops row-change
    ''' events. Errors show a message box and still clear _LTxt.
    ''' </summary>
    Private Sub MakeText()
        Dim iRowCurrent As Integer
        If Not String.IsNullOrEmpty(_FileTxt) Then
            Try
                iRowCurrent = view.FocusedRowHandle
                ' Appends to any existing file, using the system default encoding.
                Using file As New StreamWriter(_FileTxt, True, System.Text.Encoding.Default)
                    With Me.dtg
                        _LTxt = True
                        view.FocusedRowHandle = 0
                        If Not IsNothing(dtg.CurrentItem) Then
                            dtg.SelectedItem = dtg.CurrentItem
                        End If
                        Do
                            Dim sLine As String = ""
                            ' Hidden controls, and control types without a case here, leave the
                            ' field width at 0, so they add nothing to the line.
                            For Each Col As Control In _Columns
                                Dim sC As String = ""
                                Dim [iS] As Integer = 0
                                Dim iI As Integer = 0
                                If Col.Visibility = Visibility.Visible Then
                                    If TypeOf (Col) Is m6Text Then
                                        Dim m6Text As m6Text = CType(Col, m6Text)
                                        iI = Columna(m6Text.LinkDB)
                                        Dim oV As Object = CType(.SelectedItem(), DataRowView).Item(m6Text.LinkDB)
                                        If IsDBNull(oV) Then
                                            m6Text.Texto = ""
                                        Else
                                            m6Text.Texto = CStr(oV)
                                        End If
                                        ' Line breaks are removed so that each record stays on one
                                        ' line; the width comes from the control's Tamaño.
                                        sC = m6Text.Texto.Replace(vbCrLf, "")
                                        [iS] = m6Text.Tamaño

                                    ElseIf TypeOf (Col) Is m6Check Then
                                        Dim m6Check As m6Check = CType(Col, m6Check)
                                        iI = Columna(m6Check.LinkDB)
                                        ' Checks always take one character, "1" or "0".
                                        sC = IIf(CType(CType(.SelectedItem(), DataRowView).Item(m6Check.LinkDB), Boolean), "1", "0")
                                        [iS] = 1
                                    ElseIf TypeOf (Col) Is m6Link Then
                                        Dim m6Link As m6Link = CType(Col, m6Link)
                                        iI = Columna(m6Link.LinkDB)
                                        sC = CType(.SelectedItem(), DataRowView).Item(m6Link.LinkDB).ToString
                                        ' Links take their full text length, so they are never
                                        ' padded or cut.
                                        [iS] = sC.Length
                                    End If
                                End If
                                ' Longer values are cut to the width. Shorter values are
                                ' right-aligned when the column's display format starts with N, M
                                ' or %, and left-aligned otherwise; width 5 turns "42" under "N0"
                                ' into "   42" and "AB" into "AB   ". A width of 0 writes the
                                ' value as it is.
                                If [iS] <> 0 Then
                                    If sC.Length > [iS] Then
                                        sC = sC.Substring(0, [iS])
                                    ElseIf sC.Length < [iS] Then
                                        ' The format is the StringFormat that Mostrar put on the
                                        ' column binding, looked up by the grid index that Columna
                                        ' found.
                                        Dim sFormat As String = If(IsNothing(.Columns(iI).Binding), "", If(.Columns(iI).Binding.StringFormat, ""))
                                        If sFormat.StartsWith("N") _
                                        Or sFormat.StartsWith("M") _
                                        Or sFormat.StartsWith("%") Then
                                            sC = sC.PadLeft([iS])
                                        Else
                                            sC = sC.PadRight([iS])
                                        End If
                                    End If
                                End If
                                sLine &= sC
                            Next
                            file.WriteLine(sLine)
                            ' The walk ends when moving the focus throws or leaves a negative row
                            ' handle.
                            Try
                                view.FocusedRowHandle += 1
                            Catch ex As Exception
                                Exit Do
                            End Try
                            If view.FocusedRowHandle < 0 Then
                                Exit Do
                            End If
                            If Not IsNothing(dtg.CurrentItem) Then
                                dtg.SelectedItem = dtg.CurrentItem
                            End If
                        Loop
                    End With
                    file.Close()
                End Using
                view.FocusedRowHandle = iRowCurrent
                If Not IsNothing(dtg.CurrentItem) Then
                    dtg.SelectedItem = dtg.CurrentItem
                End If
                _LTxt = False
            Catch ex As Exception
                _LTxt = False
                MsgBox(ex.Message)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds all grid columns for _Table, binds the grid to its default view, and then returns
    ''' to the previously published key. _CódigoDtg is cleared first so that the restored row counts
    ''' as a change.
    ''' </summary>
    Private Sub Mostrar()
        Dim _Código As String = ""
        Dim sPaddingT As Integer = 0
        _TextShow = Nothing

        _Código = _CódigoDtg
        _CódigoDtg = ""
        Netejar()

        With Me.dtg
            .ShowLoadingPanel = True
            .Columns.Clear()
            ' With no configured controls the grid generates columns from the table; otherwise
            ' only the columns built below are shown.
            If (_Columns.Count = 0) Then
                .AutoGenerateColumns = AutoGenerateColumnsMode.KeepOld
            Else
                .AutoGenerateColumns = AutoGenerateColumnsMode.None
            End If

        End With

        If Not IsNothing(_Table) Then
            ' Multi-selection adds an editable unbound boolean column first and switches the view
            ' to cell navigation with editors opening on mouse down, so the check boxes can be
            ' toggled.
            If _MultiSelección Then
                Dim dgc As New GridColumn
                Dim CheckBinding As New System.Windows.Data.Binding("m6GridCheck")
                CheckBinding.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged
                CheckBinding.Mode = System.Windows.Data.BindingMode.TwoWay

                dgc.Name = "m6GridCheck"
                dgc.Binding = CheckBinding
                dgc.AllowEditing = DefaultBoolean.True
                dgc.UnboundType = UnboundColumnType.Boolean
                dgc.Header = ""
                dgc.ReadOnly = False
                dgc.Width = 50
                dtg.Columns.Add(dgc)

                With view
                    .NavigationStyle = GridViewNavigationStyle.Cell
                    .EditorShowMode = EditorShowMode.MouseDown
                    .EditorButtonShowMode = EditorButtonShowMode.ShowOnlyInEditor
                    .AllowEditing = True
                    .IsEnabled = True
                    .IsSynchronizedWithCurrentItem = True
                End With


            End If
            For Each Col As UserControl In _Columns
                ' VB Collection indexes start at 1, so index Count is the last control; only that
                ' column may grow beyond 500 wide.
                Dim lUltimo As Boolean = (Col Is _Columns(_Columns.Count))
                If TypeOf (Col) Is m6Text Then
                    Dim m6Text As m6Text = CType(Col, m6Text)
                    Dim dgc As New GridColumn
                    Dim mask As String = ""
                    Dim edit As BaseEditSettings = Nothing
                    ' When the mask is linked to a stored variable, it is fetched through the
                    ' connection, with InFormat set only for the duration of the assignment.
                    If Not String.IsNullOrEmpty(m6Text.MáscaraLinkDB) Then
                        m6Text.InFormat = True
                        If Not IsNothing(_Conexión) Then
                            m6Text.Máscara = _Conexión.M6Global.VariableGet(m6Text.MáscaraLinkDB, False)
                        End If
                        m6Text.InFormat = False
                    End If
                    ' The card header binds to the first m6Text field that is not marked Código.
                    If IsNothing(view.CardHeaderBinding) And Not m6Text.Código Then
                        view.CardHeaderBinding = New System.Windows.Data.Binding(m6Text.LinkDB)
                    End If

                    ' The mask type picks the display format and editor. "0" pads with zeros to
                    ' Tamaño (Tamaño 4 gives "0000"), "N" and "M" take the character at index 1 of
                    ' Máscara as the decimals ("M2" gives "N2"), "D", "G" and "H" use date,
                    ' date-time or time patterns, and "%" uses "N2".
                    Select Case m6Text.MáscaraTipo
                        Case "0"
                            mask = New String("0"c, m6Text.Tamaño)
                            Dim textEditSettings As New TextEditSettings
                            textEditSettings.DisplayFormat = mask
                            textEditSettings.Focusable = False
                            edit = textEditSettings
                        Case "N", "M"
                            mask = "N" & m6Text.Máscara.Substring(1, 1)
                            Dim textEditSettings As New TextEditSettings
                            textEditSettings.DisplayFormat = mask
                            textEditSettings.Focusable = False
                            edit = textEditSettings
                        Case "D"
                            mask = "dd/MM/yyyy"
                            Dim dateEditSettings As New DateEditSettings
                            dateEditSettings.DisplayFormat = mask
                            dateEditSettings.Focusable = False
                            edit = dateEditSettings
                        Case "G"
                            mask = "dd/MM/yyyy HH:mm:ss"
                            Dim dateEditSettings As New DateEditSettings
                            dateEditSettings.DisplayFormat = mask
                            dateEditSettings.Focusable = False
                            edit = dateEditSettings
                        Case "H"
                            mask = "HH:mm:ss"
                            Dim dateEditSettings As New DateEditSettings
                            dateEditSettings.DisplayFormat = mask
                            dateEditSettings.Focusable = False
                            edit = dateEditSettings
                        Case "%"
                            mask = "N2"
                            Dim textEditSettings As New TextEditSettings
                            textEditSettings.DisplayFormat = mask
                            textEditSettings.Focusable = False
                            edit = textEditSettings
                    End Select
                    With dgc
                        .Name = m6Text.LinkDB
                        .Binding = New System.Windows.Data.Binding(.Name) With {.StringFormat = mask}
                        .EditSettings = edit
                        ' The header stays empty for hidden fields unless they are Código, because
                        ' Código builds the key only from headers ending in "#".
                        .Header = IIf(m6Text.Visibility = Visibility.Visible Or m6Text.Código, m6Text.Descripción, "")
                        If m6Text.MáscaraTipo = "*" Then
                            .Visible = False
                        Else
                            .Visible = If(m6Text.Visibility = Visibility.Visible, True, False)
                        End If
                        .ReadOnly = True
                        .Focusable = False
                        If Not lUltimo Then
                            .MaxWidth = 500
                        End If
                    End With
                    ' The visible text field with the largest Tamaño becomes the model for
                    ' _TextShow, used by Ctrl+A, with a 4096-character size.
                    If (m6Text.Visibility = Visibility.Visible) And (m6Text.Tamaño > sPaddingT) Then
                        sPaddingT = m6Text.Tamaño
                        _TextShow = New m6Text
                        With _TextShow
                            .Params = m6Text.Params
                            .LinkDB = m6Text.LinkDB
                            .Tamaño = 4096
                        End With
                    End If
                    ' Columns are added only for fields the table has, and the control's Tag
                    ' receives the column's visible index, which is read after the add.
                    If _Table.Columns.Contains(m6Text.LinkDB) Then
                        Me.dtg.Columns.Add(dgc)
                        m6Text.Tag = dgc.VisibleIndex
                    End If
                ElseIf TypeOf (Col) Is m6Block Then
                    Dim m6Text As m6Text = (CType(Col, m6Block)).m6Text
                    Dim dgc As New GridColumn
                    Dim mask As String = ""
                    ' Block columns share a single TextEditSettings and only change its format and
                    ' focus per mask type.
                    Dim edit As BaseEditSettings = New TextEditSettings
                    Dim template As New DataTemplate
                    If Not String.IsNullOrEmpty(m6Text.MáscaraLinkDB) Then
                        m6Text.InFormat = True
                        If Not IsNothing(_Conexión) Then
                            m6Text.Máscara = _Conexión.M6Global.VariableGet(m6Text.MáscaraLinkDB, False)
                        End If
                        m6Text.InFormat = False
                    End If

                    Select Case m6Text.MáscaraTipo
                        Case "0"
                            mask = New String("0"c, m6Text.Tamaño)
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                        Case "N", "M"
                            mask = "N" & m6Text.Máscara.Substring(1, 1)
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                        Case "D"
                            mask = "dd/MM/yyyy"
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                        Case "G"
                            mask = "dd/MM/yyyy HH:mm:ss"
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                        Case "H"
                            mask = "HH:mm:ss"
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                        Case "%"
                            mask = "N2"
                            edit.DisplayFormat = mask
                            edit.Focusable = False
                    End Select

                    ' Cells are drawn by an m6GridBlock that receives the block's Params through
                    ' Tag and the cell value, formatted with the mask, through its Block property.
                    template.VisualTree = New FrameworkElementFactory(GetType(m6GridBlock))
                    With template
                        .VisualTree.SetValue(FrameworkElement.TagProperty, CType(Col, m6Block).Params)
                        .VisualTree.SetBinding(m6GridBlock.BlockProperty, New System.Windows.Data.Binding("Value") With {.StringFormat = mask})
                    End With

                    With dgc
                        .Name = m6Text.LinkDB
                        .Binding = New System.Windows.Data.Binding(.Name) With {.StringFormat = mask}
                        .EditSettings = edit
                        .Header = IIf(m6Text.Visibility = Visibility.Visible Or m6Text.Código, m6Text.Descripción, "")
                        If m6Text.MáscaraTipo = "*" Then
                            .Visible = False
                        Else
                            .Visible = If(m6Text.Visibility = Visibility.Visible, True, False)
                        End If
                        .ReadOnly = True
                        .Focusable = False
                        .CellTemplate = template
                        ' Sorting uses the underlying value rather than the templated display.
                        .SortMode = ColumnSortMode.Value
                        .AllowSorting = DefaultBoolean.True
                    End With
                    If _Table.Columns.Contains(m6Text.LinkDB) Then
                        dtg.Columns.Add(dgc)
                        m6Text.Tag = dgc.VisibleIndex
                    End If
                ElseIf TypeOf (Col) Is m6Check Then
                    Dim m6Check As m6Check = CType(Col, m6Check)
                    Dim dgc As New GridColumn
                    With dgc
                        .Name = m6Check.LinkDB
                        .Binding = New System.Windows.Data.Binding(.Name)
                        .Header = IIf(m6Check.Visibility = Visibility.Visible, m6Check.Descripción, "")
                        .Visible = If(m6Check.Visibility = Visibility.Visible, True, False)
                        .ReadOnly = True
                        .Focusable = False
                    End With
                    If _Table.Columns.Contains(m6Check.LinkDB) Then
                        Me.dtg.Columns.Add(dgc)
                        m6Check.Tag = dgc.VisibleIndex
                    End If
                ElseIf TypeOf (Col) Is m6Picture Then
                    Dim m6Picture As m6Picture = CType(Col, m6Picture)
                    ' Pictures flagged as colours are drawn by an m6GridColor bound to the cell
                    ' value; all others use an image editor as wide as Tamaño.
                    If m6Picture(m6Picture.eParámetros.Color) = "S" Then
                        Dim dgc As New GridColumn
                        Dim template As New DataTemplate

                        template.VisualTree = New FrameworkElementFactory(GetType(m6GridColor))
                        template.VisualTree.SetBinding(m6GridColor.ColorProperty, New System.Windows.Data.Binding("Value"))

                        With dgc
                            .Name = m6Picture.LinkDB
                            .Binding = New System.Windows.Data.Binding(.Name)
                            .Header = IIf(m6Picture.Visibility = Visibility.Visible, m6Picture.Descripción, "")
                            .Visible = If(m6Picture.Visibility = Visibility.Visible, True, False)
                            .Focusable = False
                            .ReadOnly = True
                            .CellTemplate = template
                        End With
                        If _Table.Columns.Contains(m6Picture.LinkDB) Then
                            Me.dtg.Columns.Add(dgc)
                            m6Picture.Tag = dgc.VisibleIndex
                        End If
                    Else
                        Dim dgc As New GridColumn
                        Dim picture As New ImageEditSettings
                        picture.Stretch = System.Windows.Media.Stretch.Uniform
                        picture.MaxWidth = m6Picture.Tamaño
                        picture.Focusable = False

                        With dgc
                            .Name = m6Picture.LinkDB
                            .Binding = New System.Windows.Data.Binding(.Name)
                            .Header = IIf(m6Picture.Visibility = Visibility.Visible, m6Picture.Descripción, "")
                            .EditSettings = picture
                            .Width = m6Picture.Tamaño
                            .Visible = If(m6Picture.Visibility = Visibility.Visible, True, False)
                            .ReadOnly = True
                            .Focusable = False
                        End With
                        If _Table.Columns.Contains(m6Picture.LinkDB) Then
                            Me.dtg.Columns.Add(dgc)
                            m6Picture.Tag = dgc.VisibleIndex
                        End If
                    End If
                ElseIf TypeOf (Col) Is m6Doc Then
                    Dim Doc As m6Doc = CType(Col, m6Doc)
                    Dim dgc As New GridColumn
                    ' A missing document field is added to the table as a writable byte-array
                    ' column, so a document column is always present in the grid.
                    If Not _Table.Columns.Contains(Doc.LinkDB) Then
                        Dim dc As New DataColumn(Doc.LinkDB, System.Type.GetType("System.Byte[]"))
                        dc.ReadOnly = False
                        _Table.Columns.Add(dc)
                    End If
                    With dgc
                        .Name = Doc.LinkDB
                        .Header = IIf(Doc.Visibility = Visibility.Visible, Doc.Descripción, "")
                        .Visible = If(Doc.Visibility = Visibility.Visible, True, False)
                        .ReadOnly = True
                        .Focusable = False
                    End With

                    If _Table.Columns.Contains(Doc.LinkDB) Then
                        Me.dtg.Columns.Add(dgc)
                        Doc.Tag = dgc.VisibleIndex
                    End If
                ElseIf TypeOf (Col) Is m6Gauge Then
                    Dim m6Gauge As m6Gauge = CType(Col, m6Gauge)
                    Dim dgc As New GridColumn
                    If _Table.Columns.Contains(m6Gauge.LinkDB) Then
                        With dgc
                            .Name = m6Gauge.LinkDB
                            .Header = IIf(m6Gauge.Visibility = Visibility.Visible, m6Gauge.Descripción, "")
                            .Visible = If(m6Gauge.Visibility = Visibility.Visible, True, False)
                            .ReadOnly = True
                            .Focusable = False
                        End With
                        If _Table.Columns.Contains(m6Gauge.LinkDB) Then
                            Me.dtg.Columns.Add(dgc)
                            m6Gauge.Tag = dgc.VisibleIndex
                        End If
                    End If
                ElseIf TypeOf (Col) Is m6Link Then
                    Dim m6Link As m6Link = CType(Col, m6Link)
                    If _Table.Columns.Contains(m6Link.LinkDB) Then
                        Dim dgc As New GridColumn
                        With dgc
                            .Name = m6Link.LinkDB
                            .Binding = New System.Windows.Data.Binding(.Name)
                            .Header = IIf(m6Link.Visibility = Visibility.Visible, m6Link.Descripción, "")
                            .Visible = If(m6Link.Visibility = Visibility.Visible, True, False)
                            .ReadOnly = True
                            .Focusable = False
                        End With
                        If _Table.Columns.Contains(m6Link.LinkDB) Then
                            Me.dtg.Columns.Add(dgc)
                            m6Link.Tag = dgc.VisibleIndex
                        End If
                    End If
                End If
            Next
        End If

        ' Binding to the default view lets filters and sorting apply to the view while the table
        ' stays unchanged.
        Me.dtg.ItemsSource = _Table.DefaultView
        _Mostrar = True
        ' The "·" still present means no key was ever published, so the first row's key is
        ' published instead of searched for.
        If _Código <> "·" Then
            PosicionarGrid(_Código)
        Else
            Código()
        End If
        dtg.ShowLoadingPanel = False
    End Sub


    ''' <summary>
    ''' Detaching the source and forcing a layout pass leaves the grid empty before Mostrar rebuilds
    ''' its columns.
    ''' </summary>
    Public Sub Netejar()
        With Me.dtg
            .Tag = "Table"
            .ItemsSource = Nothing
            .UpdateLayout()
        End With
    End Sub

    ''' <summary>
    ''' Loads a text file as a two-column table, one row per line numbered from 1. The default "*.*"
    ''' opens the file dialog. The "Line" column is marked Código and titled "Line #", so Código
    ''' uses the line number as the key. The configured columns are replaced by these two.
    ''' </summary>
    Public Sub OpenText(Optional ByVal sFile As String = "*.*")
        Me.Fichero(sFile)
        If Not String.IsNullOrEmpty(_FileTxt) Then
            Try
                _Columns.Clear()
                Me.Table = Nothing
                _CódigoDtg = ""
                Dim lco As New m6Text With {.LinkDB = "Line", .Descripción = "Line #", .Código = True}
                _Columns.Add(lco)
                Dim lct As New m6Text With {.LinkDB = "Text", .Descripción = "Text", .VarSet = True}
                _Columns.Add(lct)

                ' This local table shadows the field until it is assigned through Table, which
                ' then runs Mostrar.
                Dim _Table As DataTable = New DataTable()
                Dim i As Integer = 1
                _Table.Columns.Add(New DataColumn("Line", System.Type.GetType("System.Int32")))
                _Table.Columns.Add(New DataColumn("Text", System.Type.GetType("System.String")))
                Using file As New StreamReader(_FileTxt, System.Text.Encoding.Default)
                    Dim linea As String
                    Do While file.Peek >= 0
                        linea = file.ReadLine
                        _Table.Rows.Add(i, linea)
                        i += 1
                    Loop
                    file.Close()
                End Using

                Table = _Table

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Moves the focus to the first row whose key starts with sCódigo, compared in upper case with
    ''' Like. Pattern characters such as *, ? and # in sCódigo act as wildcards, so "AB" matches
    ''' "ABC·1".
    ''' </summary>
    Public Sub PosicionarGrid(ByVal sCódigo As String)
        Dim sCódigoAnt As String = ""

        If Not IsNothing(_Table) Then
            ' Without a selection, with an empty table, or when already on that key, no search
            ' runs; the key is published only if it differs, and the view scrolls.
            If (IsNothing(dtg.SelectedItem) Or CInt(_Table.Rows.Count) = 0 Or sCódigo = _CódigoDtg) Then
                If sCódigo <> _CódigoDtg Then
                    Código()
                End If
                Visualizar()
            Else
                _Posicionant = True
                With view
                    ' At row 0 Código would see no change for the first row, so the scroll event
                    ' for it is raised here.
                    If _Scroll AndAlso .FocusedRowHandle = 0 Then
                        RaiseEvent m6Grid_Scroll(Me, _CódigoDtg)
                    End If
                    If .FocusedRowHandle = 0 Then
                        Código()
                    Else
                        .FocusedRowHandle = 0
                        Código()
                    End If
                    ' The search stops at the first prefix match. When stepping stops changing the
                    ' key, the end has been reached without a match and the focus returns to row
                    ' 0.
                    Do While Not _CódigoDtg.ToUpper Like sCódigo.ToUpper & "*"
                        .FocusedRowHandle += 1
                        Código()
                        If _CódigoDtg = sCódigoAnt Then
                            .FocusedRowHandle = 0
                            Código()
                            Exit Do
                        Else
                            sCódigoAnt = _CódigoDtg
                        End If
                    Loop
                    _Posicionant = False
                End With
                Visualizar()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Searches for a key that would have to start with ten "|" characters, so in practice every
    ''' row is stepped through and, with _Scroll set, each new key is raised through m6Grid_Scroll.
    ''' The original key is then found again and m6Grid_Scrolled marks the end.
    ''' </summary>
    Public Sub Scroll()
        Dim sCódigo As String = _CódigoDtg
        _Scroll = True
        PosicionarGrid("||||||||||")
        _Scroll = False
        PosicionarGrid(sCódigo)
        RaiseEvent m6Grid_Scrolled(Me)
    End Sub

    ''' <summary>
    ''' Layout is updated first so the selected card has a position to scroll to; failures here are
    ''' ignored and focus is restored.
    ''' </summary>
    Public Sub Visualizar()
        Try
            dtg.UpdateLayout()
            view.ScrollIntoView(dtg.SelectedItem)
        Catch
        End Try
        MakeFocus()
    End Sub


    ''' <summary>
    ''' An empty name opens the file dialog for XML; a name without a dot gets ".xml" appended and
    ''' is used directly. When the file exists, the first table read, with its column types
    ''' inferred, replaces the grid's data.
    ''' </summary>
    Public Sub XML_Read(ByVal sFile As String)
        If String.IsNullOrEmpty(sFile) Then
            sFile = "*.xml"
        ElseIf Not sFile.Contains(".") Then
            sFile &= ".xml"
        End If
        Me.Fichero(sFile)
        If Not String.IsNullOrEmpty(_FileTxt) Then
            If System.IO.File.Exists(_FileTxt) Then
                Using dataSet As New DataSet
                    dataSet.ReadXml(_FileTxt, XmlReadMode.InferTypedSchema)
                    Table = dataSet.Tables(0)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the table as XML only when a row is selected and the table has rows; the path comes
    ''' from Fichero, which prompts when sFile is blank or "*".
    ''' </summary>
    Public Sub XML_Write(ByVal sFile As String)
        If Not (IsNothing(dtg.SelectedItem) OrElse CInt(_Table.Rows.Count) = 0) Then
            Me.Fichero(sFile, "XML")
            If Not String.IsNullOrEmpty(_FileTxt) Then
                Using dataSet As New DataSet
                    ' A DataTable can belong to only one DataSet. A copy of the table is lent to a
                    ' temporary one for writing and then removed, so a table already owned by
                    ' another DataSet can still be exported.
                    Dim dtCopia As DataTable = _Table.Copy()
                    dataSet.Tables.Add(dtCopia)
                    dataSet.WriteXml(_FileTxt)
                    dataSet.Tables.Remove(dtCopia)
                End Using
                ' The saved text is edited afterwards: any standalone="yes" becomes
                ' encoding="UTF-8", and with DocumentXML set every "NewDataSet" becomes "Document"
                ' and DocumentXML is inserted as attributes of the root tag, for example
                ' version="1" gives <Document version="1">.
                Dim sXml As String = File.ReadAllText(_FileTxt)
                sXml = sXml.Replace("standalone=""yes""", "encoding=""UTF-8""")
                If Not String.IsNullOrEmpty(_DocumentXML) Then
                    sXml = sXml.Replace("NewDataSet", "Document")
                    sXml = sXml.Replace("<Document>", "<Document " & _DocumentXML & ">")
                End If
                File.WriteAllText(_FileTxt, sXml)

            End If
        End If
    End Sub
End Class
