' Builds the grid's columns and master-detail layout from the DataSet _DS and the column entries
' in _Columns, then binds the root grid to the first table. The entries are walked in order. Each
' field entry becomes a read-only GridColumn on the current target grid when the current table
' holds its LinkDB field; m6Doc adds that field when it is missing. Each MasterDetail entry
' relates the next table to an earlier one, creates a nested detail grid and makes it the target
' for the entries that follow it. _GCs collects the root grid and every detail grid, so later
' MasterDetail entries can attach to any earlier table by index. After binding, the previous row
' code is restored or Código() is called, and the timer _Tm is started.
Imports Dralefen.m6Grid
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Web
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Imaging
Imports DevExpress.Pdf
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.Printing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.DataSources
Imports DevExpress.Xpf.Editors.Settings
Imports System.Data.OleDb
Imports Dralefen.m6SQLServerClient
Imports Dralefen.DragDropExtend
Imports Dralefen.m6Config
Imports System.Xml.Serialization
Imports Dralefen.m6M6Global
Imports DevExpress.Mvvm.Native
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.Native
Imports DevExpress.Xpf.Printing
Imports DevExpress.Printing.Core
Imports Newtonsoft.Json

Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Rebuilds the whole grid. _InMostrar is True during the rebuild and is reset on both the
    ''' normal and the failing path, while _Mostrar is set only when the rebuild succeeds.
    ''' </summary>
    Private Sub MostrarDS()
        ' sOld keeps the row code that was current before the rebuild, so the same row can be
        ' selected again once the new data is bound.
        Dim sOld = ""
        ' iLen holds the largest Tamaño seen so far among visible text columns; it decides which
        ' column _TextShow mirrors.
        Dim iLen As Integer = 0
        ' dt is the grid that new columns go to. It starts as the root grid and is replaced by
        ' each MasterDetail entry.
        Dim dt As DevExpress.Xpf.Grid.GridControl = dtg
        ' nTabla is the index of the DataSet table that column entries are checked against: 0 for
        ' the root grid, then one more for each MasterDetail entry.
        Dim nTabla = 0


        _InMostrar = True
        ' Cleared so a _TextShow from the previous layout is not kept when the new layout has no
        ' visible text column.
        _TextShow = Nothing

        Netejar()

        _GC = dtg
        ' The root grid's detail descriptor is dropped, so nested grids from an earlier build are
        ' not shown again.
        _GC.DetailDescriptor = Nothing
        ' dtg is added before any detail grid. When _GCs is empty here, its positions line up with
        ' table indexes (dtg for table 0, the n-th detail grid for table n), and
        ' _GCs(oMD.TableMaster) relies on that.
        _GCs.Add(dtg)

        sOld = _CódigoDtg
        ' _CódigoDtg stays empty during the rebuild; the saved value in sOld is used after
        ' binding.
        _CódigoDtg = ""

        btnMD.Visibility = Visibility.Visible
        ' The group and total boxes are unchecked and collapsed on every rebuild; their checked
        ' state is set again below from the parameters.
        Me.chkGroups.IsChecked = False
        Me.chkGroups.Visibility = Visibility.Collapsed
        Me.chkSumC.IsChecked = False
        Me.chkSumC.Visibility = Visibility.Collapsed

        Try

            ' The root grid always shows table 0 of _DS; its DefaultView is bound after the loop.
            _Table = _DS.Tables(0)

            With dt
                .ShowLoadingPanel = True
                .Columns.Clear()
                ' With no column entries the grid generates its columns from the data; otherwise
                ' only the columns built below appear.
                If _Columns.Count = 0 Then .AutoGenerateColumns = AutoGenerateColumnsMode.AddNew Else .AutoGenerateColumns = AutoGenerateColumnsMode.None
            End With


            view.AllowMasterDetail = True
            ' Each box is checked when its parameter holds any text, though both boxes stay
            ' collapsed.
            Me.chkGroups.IsChecked = Not String.IsNullOrEmpty(_AParams(eParámetros.Groups))
            Me.chkSumC.IsChecked = Not String.IsNullOrEmpty(_AParams(eParámetros.Totals))

            If IsNothing(_DS) = False Then

                ' Order matters here: every entry after a MasterDetail goes to that entry's detail
                ' grid and is checked against its table.
                For Each Obj In _Columns

                    ' Select Case True runs only the first branch whose TypeOf test holds, so an
                    ' object matching two of these types is handled by the earlier branch.
                    Select Case True

                        Case TypeOf Obj Is m6Text

                            Dim oM6Text As m6Text = CType(Obj, m6Text)
                            Dim Col As New GridColumn
                            Dim M As BaseEditSettings
                            Dim StringFormat As String = ""

                            M = New TextEditSettings()

                            ' With a mask link set, the mask is read from the connection's global
                            ' variable before the format is chosen. InFormat is True only around
                            ' that assignment. Without a connection, the current Máscara is kept.
                            If String.IsNullOrEmpty(oM6Text.MáscaraLinkDB) = False Then
                                oM6Text.InFormat = True
                                If Not IsNothing(_Conexión) Then oM6Text.Máscara = _Conexión.M6Global.VariableGet(oM6Text.MáscaraLinkDB, False)
                                oM6Text.InFormat = False
                            End If

                            ' The mask type picks the display format. With type "0" and Tamaño 6
                            ' the format is "000000", padding numbers to six digits. With type "N"
                            ' and Máscara "N2" it is "N2", built from the second character, so
                            ' Máscara needs at least two characters. Type "C" and unlisted types
                            ' leave the format empty and the value unformatted.
                            Select Case oM6Text.MáscaraTipo

                                Case "0" : StringFormat = New String("0"c, oM6Text.Tamaño) : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "N", "M" : StringFormat = "N" & oM6Text.Máscara.Substring(1, 1) : M.DisplayFormat = StringFormat : M.Focusable = False

                                Case "D" : StringFormat = "dd/MM/yyyy" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "G" : StringFormat = "dd/MM/yyyy HH:mm:ss" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "C"
                                Case "H" : StringFormat = "HH:mm:ss" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "%" : StringFormat = "N2" : M.DisplayFormat = StringFormat : M.Focusable = False

                            End Select

                            With Col
                                .Name = oM6Text.LinkDB
                                ' The same format string goes on the binding and on the editor's
                                ' DisplayFormat.
                                .Binding = New Binding(.Name) With {.StringFormat = StringFormat}
                                .EditSettings = M
                                ' The header shows the description when the entry is visible or
                                ' its Código flag is set; otherwise it is blank.
                                .Header = CStr(IIf(oM6Text.Visibility = Windows.Visibility.Visible Or oM6Text.Código, oM6Text.Descripción, ""))
                                ' Mask type "*" hides the column whatever the entry's Visibility
                                ' is.
                                If oM6Text.MáscaraTipo = "*" Then
                                    .Visible = False
                                Else
                                    .Visible = oM6Text.Visibility = Windows.Visibility.Visible
                                End If
                                .ReadOnly = True
                                .Focusable = False
                                .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                            End With

                            ' Only a strictly larger Tamaño replaces _TextShow, so among equal
                            ' sizes the first column wins. With visible sizes 20, 50 and 50, the
                            ' first 50 column is mirrored, with its Params and LinkDB and a Tamaño
                            ' of 4096.
                            If oM6Text.Visibility = Windows.Visibility.Visible And oM6Text.Tamaño > iLen Then
                                iLen = oM6Text.Tamaño
                                _TextShow = New m6Text
                                With _TextShow
                                    .Params = oM6Text.Params
                                    .LinkDB = oM6Text.LinkDB
                                    .Tamaño = 4096
                                End With
                            End If

                            ' The column is added only if the current table has the field. Tag
                            ' then records the column's VisibleIndex; entries with a missing field
                            ' are skipped and their Tag is left unchanged.
                            If _DS.Tables(nTabla).Columns.Contains(oM6Text.LinkDB) Then dt.Columns.Add(Col) : oM6Text.Tag = Col.VisibleIndex

                        Case TypeOf Obj Is m6Block

                            ' A block takes its name, mask and header from its inner m6Text,
                            ' following the same rules as a text column.
                            Dim oM6Text As m6Text = CType(Obj, m6Block).m6Text
                            Dim Col As New GridColumn
                            Dim M As BaseEditSettings
                            Dim StringFormat As String = ""
                            Dim oTemplate As DataTemplate
                            M = New TextEditSettings()
                            oTemplate = New DataTemplate()

                            If String.IsNullOrEmpty(oM6Text.MáscaraLinkDB) = False Then
                                oM6Text.InFormat = True
                                If Not IsNothing(_Conexión) Then oM6Text.Máscara = _Conexión.M6Global.VariableGet(oM6Text.MáscaraLinkDB, False)
                                oM6Text.InFormat = False
                            End If


                            Select Case oM6Text.MáscaraTipo

                                Case "0" : StringFormat = New String("0"c, oM6Text.Tamaño) : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "N", "M" : StringFormat = "N" & oM6Text.Máscara.Substring(1, 1) : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "D" : StringFormat = "dd/MM/yyyy" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "G" : StringFormat = "dd/MM/yyyy HH:mm:ss" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "C"
                                Case "H" : StringFormat = "HH:mm:ss" : M.DisplayFormat = StringFormat : M.Focusable = False
                                Case "%" : StringFormat = "N2" : M.DisplayFormat = StringFormat : M.Focusable = False
                            End Select

                            ' Each cell gets an m6GridBlock. The block's Params pass through Tag,
                            ' and BlockProperty is bound to the cell's Value with the same format
                            ' as the column.
                            oTemplate.VisualTree = New FrameworkElementFactory(GetType(m6GridBlock))
                            With oTemplate
                                .VisualTree.SetValue(FrameworkElement.TagProperty, CType(Obj, m6Block).Params)
                                .VisualTree.SetBinding(m6GridBlock.BlockProperty, New Binding("Value") With {.StringFormat = StringFormat})
                            End With
                            With Col
                                .Name = oM6Text.LinkDB
                                .Binding = New Binding(.Name) With {.StringFormat = StringFormat}
                                .EditSettings = M
                                .Header = CStr(IIf(oM6Text.Visibility = Windows.Visibility.Visible Or oM6Text.Código, oM6Text.Descripción, ""))
                                If oM6Text.MáscaraTipo = "*" Then
                                    .Visible = False
                                Else
                                    .Visible = oM6Text.Visibility = Windows.Visibility.Visible

                                End If
                                .ReadOnly = True
                                .Focusable = False
                                .CellTemplate = oTemplate
                                .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                            End With

                            If _DS.Tables(nTabla).Columns.Contains(oM6Text.LinkDB) Then dt.Columns.Add(Col) : oM6Text.Tag = Col.VisibleIndex

                        Case TypeOf Obj Is m6Check

                            Dim oM6Check As m6Check = CType(Obj, m6Check)
                            Dim Col As New GridColumn

                            With Col
                                .Name = oM6Check.LinkDB
                                .Binding = New Binding(.Name)
                                ' Check columns show a header only when visible; unlike text
                                ' columns, Código is not considered.
                                .Header = CStr(IIf(oM6Check.Visibility = Windows.Visibility.Visible, oM6Check.Descripción, ""))
                                .Visible = oM6Check.Visibility = Windows.Visibility.Visible
                                .ReadOnly = True
                                .Focusable = False
                                .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                            End With

                            If _DS.Tables(nTabla).Columns.Contains(oM6Check.LinkDB) Then dt.Columns.Add(Col) : oM6Check.Tag = Col.VisibleIndex

                        Case TypeOf Obj Is m6Picture

                            Dim oM6Picture As m6Picture = CType(Obj, m6Picture)

                            ' A Color parameter of "S" shows the value through m6GridColor; any
                            ' other value shows it as an image.
                            If oM6Picture(m6Picture.eParámetros.Color) = "S" Then

                                Dim Col As New GridColumn
                                Dim oTemplate As New DataTemplate

                                oTemplate.VisualTree = New FrameworkElementFactory(GetType(m6GridColor))
                                oTemplate.VisualTree.SetBinding(m6GridColor.ColorProperty, New Binding("Value"))

                                With Col
                                    .Name = oM6Picture.LinkDB
                                    .Binding = New Binding(.Name)
                                    .Header = CStr(IIf(oM6Picture.Visibility = Windows.Visibility.Visible, oM6Picture.Descripción, ""))
                                    .Visible = oM6Picture.Visibility = Windows.Visibility.Visible
                                    .Focusable = False
                                    .ReadOnly = True
                                    .CellTemplate = oTemplate
                                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                    .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                                    If _DS.Tables(nTabla).Columns.Contains(oM6Picture.LinkDB) Then dt.Columns.Add(Col) : oM6Picture.Tag = Col.VisibleIndex
                                End With

                            Else
                                Dim Col As New GridColumn
                                Dim Ed As New ImageEditSettings
                                ' Images scale uniformly, and the column width and the editor's
                                ' maximum width are both Tamaño.
                                Ed.Stretch = Media.Stretch.Uniform
                                Ed.MaxWidth = oM6Picture.Tamaño
                                Ed.Focusable = False

                                With Col
                                    .Name = oM6Picture.LinkDB
                                    .Binding = New Binding(.Name)
                                    .Header = CStr(IIf(oM6Picture.Visibility = Windows.Visibility.Visible, oM6Picture.Descripción, ""))
                                    .EditSettings = Ed
                                    .Width = oM6Picture.Tamaño
                                    .Visible = oM6Picture.Visibility = Windows.Visibility.Visible
                                    .ReadOnly = True
                                    .Focusable = False
                                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                                    .AllowSorting = DevExpress.Utils.DefaultBoolean.True
                                End With

                                If _DS.Tables(nTabla).Columns.Contains(oM6Picture.LinkDB) Then dt.Columns.Add(Col) : oM6Picture.Tag = Col.VisibleIndex

                            End If

                        Case TypeOf Obj Is m6Doc

                            Dim oM6file As m6Doc = CType(Obj, m6Doc)
                            Dim Col As New GridColumn

                            ' A missing document field is added to the table itself as a byte
                            ' array column. The Contains check below therefore always passes, and
                            ' every m6Doc gets a column, with no Binding or SortMode set.
                            If Not _DS.Tables(nTabla).Columns.Contains(oM6file.LinkDB) Then
                                Dim oCol As New DataColumn(oM6file.LinkDB, Type.GetType("System.Byte[]")) With {.ReadOnly = False}
                                _DS.Tables(nTabla).Columns.Add(oCol)
                            End If

                            With Col
                                .Name = oM6file.LinkDB
                                .Header = CStr(IIf(oM6file.Visibility = Windows.Visibility.Visible, oM6file.Descripción, ""))
                                .Visible = oM6file.Visibility = Windows.Visibility.Visible
                                .ReadOnly = True
                                .Focusable = False
                                .AllowSorting = DevExpress.Utils.DefaultBoolean.True

                                If _DS.Tables(nTabla).Columns.Contains(oM6file.LinkDB) Then dt.Columns.Add(Col) : oM6file.Tag = Col.VisibleIndex

                            End With

                        Case TypeOf Obj Is m6Gauge

                            Dim oM6Gauge As m6Gauge = CType(Obj, m6Gauge)
                            Dim Col As New GridColumn

                            ' Gauge columns get neither a Binding nor a SortMode, and are only
                            ' added when the field exists.
                            If _DS.Tables(nTabla).Columns.Contains(oM6Gauge.LinkDB) Then

                                With Col

                                    .Name = oM6Gauge.LinkDB
                                    .Header = CStr(IIf(oM6Gauge.Visibility = Windows.Visibility.Visible, oM6Gauge.Descripción, ""))
                                    .Visible = oM6Gauge.Visibility = Windows.Visibility.Visible
                                    .ReadOnly = True
                                    .Focusable = False

                                    dt.Columns.Add(Col)
                                    oM6Gauge.Tag = Col.VisibleIndex

                                End With
                            End If

                        Case TypeOf Obj Is m6Link

                            Dim oM6Link As m6Link = CType(Obj, m6Link)

                            ' Link columns are bound by name and only added when the field exists;
                            ' unlike text columns, no SortMode is set.
                            If _DS.Tables(nTabla).Columns.Contains(oM6Link.LinkDB) Then

                                Dim Col As New GridColumn

                                With Col
                                    .Name = oM6Link.LinkDB
                                    .Binding = New Binding(.Name)
                                    .Header = CStr(IIf(oM6Link.Visibility = Windows.Visibility.Visible, oM6Link.Descripción, ""))
                                    .Visible = oM6Link.Visibility = Windows.Visibility.Visible
                                    .ReadOnly = True
                                    .Focusable = False
                                    dt.Columns.Add(Col)
                                    oM6Link.Tag = Col.VisibleIndex
                                End With
                            End If

                        Case TypeOf Obj Is MasterDetail

                            ' The n-th MasterDetail always describes table n. A first entry with
                            ' TableMaster 0 gets the relation name "0_1".
                            nTabla += 1
                            Dim oMD As MasterDetail = CType(Obj, MasterDetail)
                            Dim Relation As String = oMD.TableMaster.ToString & "_" & nTabla.ToString
                            ' The relation links the master table's MasterColumn to the detail
                            ' table's DetailColumn. DataRelationCollection.Add throws on a
                            ' duplicate relation name, and the Catch below then reports it.
                            _DS.Relations.Add(New DataRelation(Relation, _DS.Tables(oMD.TableMaster).Columns(oMD.MasterColumn), _DS.Tables(nTabla).Columns(oMD.DetailColumn)))

                            ' The master's grid is looked up in _GCs by table index. Each master
                            ' gets one headerless TabViewDetailDescriptor that holds one tab per
                            ' detail table attached to it.
                            dt = _GCs(oMD.TableMaster)
                            If IsNothing(dt.DetailDescriptor) Then dt.DetailDescriptor = New TabViewDetailDescriptor With {.ShowHeader = False}

                            ' ItemsSourcePath is the relation name, so an expanded master row
                            ' shows the detail rows related to it through that relation.
                            Dim DEx As New DataControlDetailDescriptor() With {.ItemsSourcePath = Relation}
                            CType(dt.DetailDescriptor, TabViewDetailDescriptor).DetailDescriptors.Add(DEx)

                            ' The detail view is read-only, with no search panel, group panel,
                            ' total summary or navigator, and its detail header shows oMD.Nombre.
                            Dim oView As New TableView() With {.UseAnimationWhenExpanding = True, .DetailHeaderContent = oMD.Nombre, .ShowVerticalLines = True, .ShowHorizontalLines = False, .AllowEditing = False,
                                .ShowAutoFilterRow = False, .BestFitMode = BestFitMode.VisibleRows, .ColumnFilterPopupMode = ColumnFilterPopupMode.List, .NavigationStyle = GridViewNavigationStyle.Cell,
                                .ShowFixRowButton = ShowFixRowButton.None, .ShowSearchPanelMode = ShowSearchPanelMode.Never, .ShowTotalSummary = False, .ShowGroupPanel = False, .AllowMasterDetail = True,
                                .AllowFixedColumnMenu = True, .AllowScrollAnimation = True, .ShowSearchPanelFindButton = False, .UseEvenRowBackground = True, .DataNavigatorButtons = NavigatorButtonType.Navigation,
                                .ShowDataNavigator = False, .TotalSummaryItemTemplate = CType(Me.Resources("TotalSummaryTemplate1"), DataTemplate), .ShowDragDropHint = False, .AllowDrop = False}

                            ' From here dt is the new detail grid. Column entries that follow this
                            ' MasterDetail are added to it and checked against _DS.Tables(nTabla).
                            dt = New GridControl() With {.View = oView, .ShowLoadingPanel = True, .AutoGenerateColumns = AutoGenerateColumnsMode.AddNew, .EnableSmartColumnsGeneration = True,
                                                           .SelectionMode = MultiSelectMode.Cell, .ImplyNullLikeEmptyStringWhenFiltering = True, .ShowBorder = False, .OpacityMask = New SolidColorBrush(Colors.Black), .Tag = oMD}

                            ' The descriptor displays this new grid for each expanded master row.
                            DEx.DataControl = dt

                            If _Columns.Count = 0 Then
                                dt.AutoGenerateColumns = AutoGenerateColumnsMode.AddNew
                            Else
                                dt.AutoGenerateColumns = AutoGenerateColumnsMode.None

                            End If

                            ' Detail grids share the root grid's handlers for current-item changes
                            ' and row expansion.
                            AddHandler dt.CurrentItemChanged, AddressOf dtg_CurrentItemChanged
                            AddHandler dt.MasterRowExpanded, AddressOf dtg_MasterRowExpanded
                            ' The grid is added after nTabla was raised, so its position in _GCs
                            ' matches table nTabla, and later MasterDetail entries can name it as
                            ' TableMaster.
                            _GCs.Add(dt)

                    End Select

                Next

                ' Only the root grid gets an ItemsSource; the detail grids receive their rows
                ' through the relation paths.
                dtg.ItemsSource = _Table.DefaultView
                ' No row is selected until the repositioning below.
                dtg.SelectedItem = Nothing

            Else
                dtg.ItemsSource = Nothing : dtg.DetailDescriptor = Nothing
            End If

            ' If an exception is raised earlier, _Mostrar keeps its rebuild value.
            _Mostrar = True
            _InMostrar = False

            ' When the saved code is not the "·" marker, the grid moves back to that row;
            ' otherwise Código() handles the selection.
            If sOld <> "·" Then
                PosicionarGrid(sOld)
            Else
                Código()
            End If

            ' The timer is started only after a successful rebuild.
            _Tm.Start()

        Catch ex As Exception
            ' On failure only _InMostrar is reset and the message is shown. Columns and relations
            ' added before the error remain, and positioning and the timer are skipped.
            _InMostrar = False
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
