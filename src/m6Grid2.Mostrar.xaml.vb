' Rebuilds the grid dtg from the control list _Columns and the DataTable _Table, then binds it and
' restores its position. Mostrar resets state through Netejar and takes the pending code from
' _CódigoDtg. If _Columns is empty, the grid auto-generates its columns. Otherwise one GridColumn
' is built per m6Text, m6Block, m6Check, m6Picture, m6Doc, m6Gauge or m6Link; it is added only
' when _Table has the matching field, and its VisibleIndex is stored in the control's Tag. An
' optional editable check column comes first when _MultiSelección is on. After binding
' _Table.DefaultView, it applies checks, groups and totals, positions the grid on the saved code
' or calls Código, and finally starts _Tm.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports DevExpress.Printing.Core
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.TreeMap
Imports DevExpress.XtraGrid
Imports Dralefen.Datos
Imports Newtonsoft.Json
Imports System.Windows.Threading
Imports System.Math

Partial Public Class m6Grid2
    Inherits UserControl

    Private Sub Mostrar()
        Dim sCod As String = ""
        Dim iTamTextShow As Integer = 0

        ' _InMostrar stays True for the whole rebuild and is cleared only after checks, groups and
        ' totals are applied. _TextShow is reset so that it can only be set again from a visible
        ' m6Text in this pass.
        _InMostrar = True
        _TextShow = Nothing
        Netejar()
        _GC = dtg
        _GCs.Add(dtg)
        ' The pending code is used once: it is copied to sCod and _CódigoDtg is emptied. Unless
        ' _CódigoDtg is set again before the next call, that call passes an empty string to
        ' PosicionarGrid; the value "·" selects Código() instead.
        sCod = _CódigoDtg
        _CódigoDtg = ""

        With dtg
            .ShowLoadingPanel = True
            .Columns.Clear()
            ' With no configured controls, the grid creates its columns from _Table itself
            ' (AddNew); otherwise only the columns built below appear.
            If _Columns.Count = 0 Then
                .AutoGenerateColumns = AutoGenerateColumnsMode.AddNew
            Else
                .AutoGenerateColumns = AutoGenerateColumnsMode.None
            End If
        End With

        ' _AParams(eParámetros.Groups) and _AParams(eParámetros.Totals) switch grouping and totals
        ' on when not empty. The array needs at least nine entries, and _AParams(eParámetros.UpdAll)
        ' is also read below.
        chkGroups.IsChecked = Not String.IsNullOrEmpty(_AParams(eParámetros.Groups))
        chkSumC.IsChecked = Not String.IsNullOrEmpty(_AParams(eParámetros.Totals))

        If IsNothing(_Table) = False Then
            ' The selection column is added before any other, so it sits first. Its two-way
            ' binding with PropertyChanged writes each change back to the row's m6GridCheck value
            ' at once, rather than when the cell is left.
            If _MultiSelección = True Then
                Dim Col As New GridColumn
                Dim bindCheck As New Binding("m6GridCheck") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged, .Mode = BindingMode.TwoWay}

                With Col
                    .Name = "m6GridCheck"
                    .Binding = bindCheck
                    .AllowEditing = DefaultBoolean.True
                    .UnboundType = DevExpress.Data.UnboundColumnType.Boolean
                    ' Empty _AParams(eParámetros.UpdAll) uses the "NoAll" header template, otherwise "All"; both
                    ' keys must exist in Resources.
                    If String.IsNullOrEmpty(_AParams(eParámetros.UpdAll)) Then
                        .HeaderTemplate = Resources.Item("NoAll")
                    Else
                        .HeaderTemplate = Resources.Item("All")
                    End If
                    .ReadOnly = False
                    .MinWidth = 40
                    .Width = 40
                    .SortMode = ColumnSortMode.Value
                    .AllowSorting = DefaultBoolean.True
                End With
                dtg.Columns.Add(Col)

                ' Row navigation and editors that open on mouse down apply to the check column.
                ' Every other column built below is ReadOnly and not focusable.
                With view
                    .NavigationStyle = GridViewNavigationStyle.Row
                    .EditorShowMode = EditorShowMode.MouseDown
                    .EditorButtonShowMode = EditorButtonShowMode.ShowOnlyInEditor
                    .AllowEditing = True
                    .IsEnabled = True
                    .IsSynchronizedWithCurrentItem = True
                End With
            End If

            For Each Ctr As Control In _Columns
                ' iLast is True only for the item at index _Columns.Count. That text column is the
                ' one left without the 500 MaxWidth cap below.
                Dim iLast = Ctr Is _Columns.Item(_Columns.Count)
                If TypeOf Ctr Is m6Text Then
                    Dim TextBox = CType(Ctr, m6Text)
                    Dim Col As New GridColumn
                    Dim Format As String = ""
                    Dim TextSetting As New TextEditSettings

                    ' When MáscaraLinkDB names a global variable, Máscara is reloaded from it
                    ' through _Conexión, with InFormat raised only during the assignment. Without
                    ' a connection, the mask already on the control is kept.
                    If Not String.IsNullOrEmpty(TextBox.MáscaraLinkDB) Then
                        TextBox.InFormat = True
                        If IsNothing(_Conexión) = False Then
                            TextBox.Máscara = _Conexión.M6Global.VariableGet(TextBox.MáscaraLinkDB, False)
                        End If
                        TextBox.InFormat = False
                    End If

                    ' MáscaraTipo picks the display format. "0" pads to Tamaño digits, e.g. Tamaño
                    ' 5 gives "00000" and 42 shows as 00042. "N"/"M" take the second character of
                    ' Máscara as the decimals, so Máscara must have at least two characters; "N3"
                    ' gives "N3". "%" is fixed at two decimals. "C" and any unlisted type leave
                    ' Format empty and set no DisplayFormat.
                    Select Case TextBox.MáscaraTipo
                        Case "0"
                            Format = New String("0", TextBox.Tamaño)
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "N", "M"
                            Format = "N" & TextBox.Máscara.Substring(1, 1)
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "D"
                            Format = "dd/MM/yyyy"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "G"
                            Format = "dd/MM/yyyy HH:mm:ss"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "C"
                        Case "H"
                            Format = "HH:mm:ss"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "%"
                            Format = "N2"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                    End Select

                    ' The same Format string feeds both the Binding's StringFormat and the edit
                    ' settings' DisplayFormat.
                    With Col
                        .Name = TextBox.LinkDB
                        .Binding = New Binding(.Name) With {.StringFormat = Format}
                        .EditSettings = TextSetting
                        ' Hidden key fields (Código True) still get their description as header,
                        ' while other hidden controls get an empty header. Mask type "*" hides the
                        ' column even when the control is visible.
                        .Header = IIf(TextBox.Visibility = Visibility.Visible Or TextBox.Código = True, TextBox.Descripción, "")
                        If TextBox.MáscaraTipo = "*" Then
                            .Visible = False
                        Else
                            .Visible = TextBox.Visibility = Visibility.Visible
                        End If
                        .ReadOnly = True
                        .Focusable = False
                        If iLast = False Then .MaxWidth = 500
                        .SortMode = ColumnSortMode.Value
                        .AllowSorting = DefaultBoolean.True
                    End With
                    ' The visible m6Text with the largest Tamaño becomes the model for _TextShow,
                    ' which copies its Params and LinkDB and takes Tamaño 4096. Because the test
                    ' is strictly greater, the earlier control wins a tie: sizes 10, 40, 40 pick
                    ' the first 40.
                    If TextBox.Visibility = Visibility.Visible And TextBox.Tamaño > iTamTextShow Then
                        iTamTextShow = TextBox.Tamaño
                        _TextShow = New m6Text()
                        With _TextShow
                            .Params = TextBox.Params
                            .LinkDB = TextBox.LinkDB
                            .Tamaño = 4096
                        End With
                    End If

                    ' Controls whose LinkDB is not a field of _Table are configured but never
                    ' added. For those that are, Tag receives the column's VisibleIndex right
                    ' after it joins the grid.
                    If _Table.Columns.Contains(TextBox.LinkDB) = True Then
                        dtg.Columns.Add(Col)
                        TextBox.Tag = Col.VisibleIndex
                    End If
                ElseIf TypeOf Ctr Is m6Block Then

                    ' A block is shown through its inner m6Text, with the same mask handling as a
                    ' plain text column plus a custom cell template.
                    Dim TextBox = CType(Ctr, m6Block).m6Text
                    Dim Col As New GridColumn
                    Dim Format As String = ""
                    Dim TextSetting As New TextEditSettings
                    Dim Tmp As New DataTemplate

                    If Not String.IsNullOrEmpty(TextBox.MáscaraLinkDB) Then
                        TextBox.InFormat = True
                        If IsNothing(_Conexión) = False Then
                            TextBox.Máscara = _Conexión.M6Global.VariableGet(TextBox.MáscaraLinkDB, False)
                        End If
                        TextBox.InFormat = False
                    End If

                    Select Case TextBox.MáscaraTipo
                        Case "0"
                            Format = New String("0", TextBox.Tamaño)
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "N", "M"
                            Format = "N" & TextBox.Máscara.Substring(1, 1)
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "D"
                            Format = "dd/MM/yyyy"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "G"
                            Format = "dd/MM/yyyy HH:mm:ss"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "C"
                        Case "H"
                            Format = "HH:mm:ss"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                        Case "%"
                            Format = "N2"
                            TextSetting.DisplayFormat = Format
                            TextSetting.Focusable = False
                    End Select

                    ' Each cell is an m6GridBlock whose Tag carries the block's Params and whose
                    ' Block property is bound to the cell Value with the same StringFormat. tx and
                    ' Tmp refer to the same template object.
                    Tmp.VisualTree = New FrameworkElementFactory(GetType(m6GridBlock))
                    Dim tx = Tmp
                    tx.VisualTree.SetValue(FrameworkElement.TagProperty, CType(Ctr, m6Block).Params)
                    tx.VisualTree.SetBinding(m6GridBlock.BlockProperty, New Binding("Value") With {.StringFormat = Format})

                    With Col
                        .Name = TextBox.LinkDB
                        .Binding = New Binding(.Name) With {.StringFormat = Format}
                        .EditSettings = TextSetting
                        .Header = IIf(TextBox.Visibility = Visibility.Visible Or TextBox.Código = True, TextBox.Descripción, "")
                        If TextBox.MáscaraTipo = "*" Then
                            .Visible = False
                        Else
                            .Visible = TextBox.Visibility = Visibility.Visible
                        End If
                        .ReadOnly = True
                        .Focusable = False
                        .CellTemplate = Tmp
                        .SortMode = ColumnSortMode.Value
                        .AllowSorting = DefaultBoolean.True
                    End With

                    If _Table.Columns.Contains(TextBox.LinkDB) = True Then
                        dtg.Columns.Add(Col)
                        TextBox.Tag = Col.VisibleIndex
                    End If

                ElseIf TypeOf Ctr Is m6Check Then
                    Dim Check = CType(Ctr, m6Check)
                    Dim Col As New GridColumn

                    ' Unlike text columns, the header is shown only for visible checks; there is
                    ' no Código exception.
                    With Col
                        .Name = Check.LinkDB
                        .Binding = New Binding(.Name)
                        .Header = IIf(Check.Visibility = Visibility.Visible, Check.Descripción, "")
                        .Visible = Check.Visibility = Visibility.Visible
                        .ReadOnly = True
                        .Focusable = False
                        .SortMode = ColumnSortMode.Value
                        .AllowSorting = DefaultBoolean.True
                    End With
                    If _Table.Columns.Contains(Check.LinkDB) = True Then
                        dtg.Columns.Add(Col)
                        Check.Tag = Col.VisibleIndex
                    End If
                ElseIf TypeOf Ctr Is m6Picture Then
                    Dim Picture = CType(Ctr, m6Picture)
                    ' A Color parameter of "S" shows the field through an m6GridColor template
                    ' bound to the cell value. Any other value shows it as a uniformly scaled
                    ' image, with both the column width and the image MaxWidth set to Tamaño.
                    If Picture.AParams(m6Picture.eParámetros.Color) = "S" Then
                        Dim Col As New GridColumn
                        Dim Tmp As New DataTemplate

                        Tmp.VisualTree = New FrameworkElementFactory(GetType(m6GridColor))
                        Tmp.VisualTree.SetBinding(m6GridColor.ColorProperty, New Binding("Value"))
                        With Col
                            .Name = Picture.LinkDB
                            .Binding = New Binding(.Name)
                            .Header = IIf(Picture.Visibility = Visibility.Visible, Picture.Descripción, "")
                            .Visible = Picture.Visibility = Visibility.Visible
                            .Focusable = False
                            .ReadOnly = True
                            .CellTemplate = Tmp
                            .SortMode = ColumnSortMode.Value
                            .AllowSorting = DefaultBoolean.True
                        End With
                        If _Table.Columns.Contains(Picture.LinkDB) = True Then
                            dtg.Columns.Add(Col)
                            Picture.Tag = Col.VisibleIndex
                        End If
                    Else
                        Dim Col As New GridColumn
                        Dim Tmp As New ImageEditSettings

                        Tmp.Stretch = Media.Stretch.Uniform
                        Tmp.MaxWidth = Picture.Tamaño
                        Tmp.Focusable = False
                        With Col
                            .Name = Picture.LinkDB
                            .Binding = New Binding(.Name)
                            .Header = IIf(Picture.Visibility = Visibility.Visible, Picture.Descripción, "")
                            .EditSettings = Tmp
                            .Width = Picture.Tamaño
                            .Visible = Picture.Visibility = Visibility.Visible
                            .ReadOnly = True
                            .Focusable = False
                            .SortMode = ColumnSortMode.Value
                            .AllowSorting = DefaultBoolean.True
                        End With
                        If _Table.Columns.Contains(Picture.LinkDB) = True Then
                            dtg.Columns.Add(Col)
                            Picture.Tag = Col.VisibleIndex
                        End If

                    End If
                ElseIf TypeOf Ctr Is m6Doc Then
                    Dim Acta = CType(Ctr, m6Doc)
                    Dim Col As New GridColumn
                    ' A missing document field is added to _Table as a writable Byte[] column, so
                    ' the check below always succeeds and every m6Doc gets a grid column.
                    If _Table.Columns.Contains(Acta.LinkDB) = False Then
                        Dim Col1 = New DataColumn(Acta.LinkDB, Type.GetType("System.Byte[]")) With {.ReadOnly = False}
                        _Table.Columns.Add(Col1)
                    End If
                    With Col
                        .Name = Acta.LinkDB
                        .Header = IIf(Acta.Visibility = Visibility.Visible, Acta.Descripción, "")
                        .Visible = Acta.Visibility = Visibility.Visible
                        .ReadOnly = True
                        .Focusable = False
                        .AllowSorting = DefaultBoolean.True
                    End With
                    If _Table.Columns.Contains(Acta.LinkDB) = True Then
                        dtg.Columns.Add(Col)
                        Acta.Tag = Col.VisibleIndex
                    End If
                ElseIf TypeOf Ctr Is m6Gauge Then
                    Dim Nível = CType(Ctr, m6Gauge)
                    Dim Col As New GridColumn
                    ' Built only when _Table already has the field. This column gets no Binding,
                    ' SortMode or AllowSorting, unlike text, check and picture columns.
                    If _Table.Columns.Contains(Nível.LinkDB) = True Then
                        With Col
                            .Name = Nível.LinkDB
                            .Header = IIf(Nível.Visibility = Visibility.Visible, Nível.Descripción, "")
                            .Visible = Nível.Visibility = Visibility.Visible
                            .ReadOnly = True
                            .Focusable = False
                        End With
                        If _Table.Columns.Contains(Nível.LinkDB) = True Then
                            dtg.Columns.Add(Col)
                            Nível.Tag = Col.VisibleIndex
                        End If
                    End If
                ElseIf TypeOf Ctr Is m6Link Then
                    Dim Link = CType(Ctr, m6Link)
                    ' Same presence test as gauges, but with a Binding to the field and no sorting
                    ' settings.
                    If _Table.Columns.Contains(Link.LinkDB) = True Then
                        Dim Col As New GridColumn
                        With Col
                            .Name = Link.LinkDB
                            .Binding = New Binding(.Name)
                            .Header = IIf(Link.Visibility = Visibility.Visible, Link.Descripción, "")
                            .Visible = Link.Visibility = Visibility.Visible
                            .ReadOnly = True
                            .Focusable = False
                        End With
                        If _Table.Columns.Contains(Link.LinkDB) = True Then
                            dtg.Columns.Add(Col)
                            Link.Tag = Col.VisibleIndex
                        End If
                    End If
                End If
            Next
        End If

        ' Binding happens only after all columns exist. SelectedItem is cleared so that no row
        ' stays selected until the positioning step below.
        dtg.ItemsSource = _Table.DefaultView
        dtg.SelectedItem = Nothing

        ' Checks, groups and totals are applied only once the grid has both its columns and its
        ' rows.
        MostrarCheck()
        MostrarGroups()
        MostrarTotals()

        ' _Mostrar marks the grid as built. _InMostrar is cleared before positioning, so
        ' PosicionarGrid and Código run outside the rebuild state.
        _Mostrar = True
        _InMostrar = False

        ' sCod equal to "·" calls Código(); any other value, including the empty string, goes to
        ' PosicionarGrid.
        If sCod <> "·" Then
            PosicionarGrid(sCod)
        Else
            Código()
        End If

        ' _Tm is started only after the grid is bound and positioned.
        _Tm.Start()
    End Sub

End Class
