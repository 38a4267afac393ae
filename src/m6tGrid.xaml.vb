' Wraps a WPF DataGrid, dtg, that shows a DataTable and takes its layout from a collection of
' field controls (m6Text, m6Check, m6Link, m6Picture, m6Doc, m6Gauge), and also builds a panel of
' RButtons with one button per row. Setting Table, or calling Mostrar, builds the grid columns
' from Columns, rebuilds the row buttons and selects a row. Código computes the selected row's
' code and raises the change and scroll events. PosicionarGrid and Scroll walk the rows by
' stepping SelectedIndex, and the shared flags _Posicionant, _Scroll and _Mostrar decide which
' event Código raises at each step. Filtrar narrows the view with DataView row filters. The text
' and XML methods read or write the table through file dialogs, and each leaves the chosen path in
' _FileTxt.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Fill Columns and set MultiSelección, Editable and Conexión before assigning Table, because
''' Mostrar reads them only while it builds the columns.
''' </summary>
Public Class m6TGrid

    Public Event m6Grid_DobleClick(sender As Object, button As MouseButton)
    ''' <summary>
    ''' lCT is True when Código or PosicionarGrid raises the event and False when dtg_DoubleClick
    ''' raises it after a click on a row button.
    ''' </summary>
    Public Event m6Grid_CódigoChanged(ByVal sender As Object, sCódigo As String, ByVal lCT As Boolean)
    ''' <summary>
    ''' Raised in place of m6Grid_CódigoChanged while _Scroll is set, with the code of each row that
    ''' Scroll's walk reaches.
    ''' </summary>
    Public Event m6Grid_Scroll(sender As Object, ByVal sCódigo As String)
    Public Event m6Grid_Scrolled(ByVal sender As Object)
    ''' <summary>
    ''' Raised only from btnR, which is visible only while AutoRefresh is False.
    ''' </summary>
    Public Event m6Grid_Refresh(sender As Object)
    Public AccionesClick As New Collection()
    Public AccionesChanged As New Collection()
    Public AccionesScrolled As New Collection()
    Public AccionesScroll As New Collection()

    ''' <summary>
    ''' Positions in the "·"-separated Params string that aParams reads: Control is element 0,
    ''' MultiSelección 1, LinkDBCheck 2 and AutoRefresh 3.
    ''' </summary>
    Enum eParámetros
        Control
        MultiSelección
        LinkDBCheck
        AutoRefresh
    End Enum

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Params = "m6TGrid····················"
        Lista = False

        Dim theDatagrid = dtg
        With theDatagrid
            ' Columns are never generated from the table; Mostrar creates each one from a field
            ' control in Columns.
            .AutoGenerateColumns = False
            .ClipboardCopyMode = DataGridClipboardCopyMode.None
            .SelectionMode = DataGridSelectionMode.Single
            ' Tag "Table" marks the unfiltered state. Filtrar switches it to "View", and
            ' MostrarRows, Filtro, Filtrar and the Table setter all branch on it.
            .Tag = "Table"

        End With

    End Sub

    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        dtg.Focus()

    End Sub

    Private Sub btnR_Click(sender As Object) Handles btnR.Button1_Click
        RaiseEvent m6Grid_Refresh(Me)

    End Sub

    ''' <summary>
    ''' Set at the end of Mostrar so that the next Código raises its event even when the code has
    ''' not changed; Código clears it.
    ''' </summary>
    Dim _Mostrar As Boolean = False
    ''' <summary>
    ''' True only while Scroll walks the rows; it makes Código raise m6Grid_Scroll instead of
    ''' m6Grid_CódigoChanged.
    ''' </summary>
    Dim _Scroll As Boolean = False
    ''' <summary>
    ''' True while rows are stepped through in code; in this state Código stores each new code
    ''' without raising m6Grid_CódigoChanged.
    ''' </summary>
    Dim _Posicionant As Boolean = False
    Dim _VisAR As Boolean = False
    ''' <summary>
    ''' Row count of _Table taken by Mostrar; MostrarRows shows it as the total, so it reflects the
    ''' table as of the last rebuild.
    ''' </summary>
    Dim _Rows As Integer = 0
    Dim _Txt As Boolean = False
    ''' <summary>
    ''' Click handler that dtg_DataContextChanged attaches to every row button. The button's Tag
    ''' holds the row code, so the grid moves to that row first. PosicionarGrid may already raise
    ''' m6Grid_CódigoChanged with lCT True; this handler raises it again with False and then raises
    ''' m6Grid_DobleClick.
    ''' </summary>
    Private Sub dtg_DoubleClick(ByVal sender As Object)
        Dim theRButton As RButton = sender
        PosicionarGrid(theRButton.Tag)
        RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, False)
        RaiseEvent m6Grid_DobleClick(Me, MouseButton.Left)

    End Sub

    ReadOnly _UltimColChanged As DataColumnChangeEventArgs = Nothing
    ''' <summary>
    ''' Rebuilds pan1 with one RButton for each row of the bound view; Mostrar calls it right after
    ''' setting ItemsSource. It selects each row in turn, reads every control's LinkDB value from
    ''' the selected DataRowView, and turns those values into the button's text, image and Tag code.
    ''' </summary>
    Private Sub dtg_DataContextChanged(sender As Object)
        'Localizar ultimo texto de la linea
        For Each ct As RButton In pan1.Children
            ' Handlers are detached before Clear so the discarded buttons stop calling
            ' dtg_DoubleClick.
            RemoveHandler ct.Click, AddressOf dtg_DoubleClick

        Next

        pan1.Children.Clear()

        If Not IsNothing(dtg.ItemsSource) Then
            Dim iSURow As Integer = 0
            ' With an empty table no buttons are built and pan1 stays empty.
            If Not IsNothing(dtg.ItemsSource) And _Table.Rows.Count > 0 Then
                Dim iRow As Integer = 0
                ' Kept True while SelectedIndex is stepped; in that state Código updates the code
                ' without raising m6Grid_CódigoChanged.
                _Posicionant = True
                With dtg
                    .SelectedIndex = 0
                    Do
                        Dim theRButton As New RButton()
                        Dim sTexto As String = ""
                        Dim CódigoDtg As String = ""
                        ' When more than one picture or doc column has a value, the last of them
                        ' in Columns supplies the button's image.
                        Dim imgSource As ImageSource = Nothing
                        For Each oTextBox As Control In _Columns
                            Dim sColText As String = ""
                            Dim iColLen As Integer = 0
                            Dim isCod As Boolean = False
                            Dim lVisible As Boolean = False
                            Select Case oTextBox.GetType
                                Case GetType(m6Text)
                                    Dim ctText As m6Text = oTextBox
                                    Columna(ctText.LinkDB)
                                    sColText = ""
                                    ' A DBNull cell leaves the text empty, so the column adds
                                    ' nothing to the button.
                                    If Not IsDBNull(.SelectedItem(ctText.LinkDB)) Then
                                        sColText = .SelectedItem(ctText.LinkDB)

                                    End If
                                    iColLen = ctText.Tamaño
                                    isCod = ctText.Código
                                    lVisible = (ctText.Visibility = Visibility.Visible)

                                Case GetType(m6Check)
                                    Dim ctCheck As m6Check = oTextBox
                                    Columna(ctCheck.LinkDB)
                                    ' A check gives "1" when true and "0" when false or DBNull, so
                                    ' it is always one character wide.
                                    sColText = IIf(Not IsDBNull(.SelectedItem(ctCheck.LinkDB)) AndAlso CBool(.SelectedItem(ctCheck.LinkDB)), "1", "0")
                                    iColLen = 1
                                    lVisible = (ctCheck.Visibility = Visibility.Visible)

                                Case GetType(m6Link)
                                    Dim ctLink As m6Link = oTextBox
                                    Columna(ctLink.LinkDB)
                                    If Not IsDBNull(.SelectedItem(ctLink.LinkDB)) Then sColText = .SelectedItem(ctLink.LinkDB)

                                    iColLen = sColText.Length

                                    lVisible = (ctLink.Visibility = Visibility.Visible)

                                Case GetType(m6Picture)
                                    Dim ctPicture As m6Picture = oTextBox
                                    Columna(ctPicture.LinkDB)
                                    sColText = ""
                                    If Not IsDBNull(.SelectedItem(ctPicture.LinkDB)) Then
                                        ' When the Color parameter is "S", the cell holds a colour
                                        ' value that is shown through ColorImagen and also used as
                                        ' text; otherwise the cell holds image bytes.
                                        If ctPicture(m6Picture.eParámetros.Color) = "S" Then
                                            ctPicture.ColorImagen = .SelectedItem(ctPicture.LinkDB)
                                            sColText = ctPicture.ColorImagen

                                        Else
                                            ' Bytes that fail to load as an image are ignored, and
                                            ' the button gets no image from this column.
                                            Try
                                                ctPicture.Imagen = New IO.MemoryStream(CType(.SelectedItem(ctPicture.LinkDB), Byte()))
                                                imgSource = ctPicture.ImagenSource
                                            Catch ex As Exception

                                            End Try

                                        End If

                                    End If

                                    ' For an image stored as bytes, sColText stays empty, so the
                                    ' column only supplies the image.
                                    iColLen = sColText.Length
                                    lVisible = (ctPicture.Visibility = Visibility.Visible)

                                Case GetType(m6Doc)
                                    Dim ctDoc As m6Doc = oTextBox
                                    Columna(ctDoc.LinkDB)
                                    sColText = ""
                                    If Not IsDBNull(.SelectedItem(ctDoc.LinkDB)) Then
                                        Try
                                            ' The document bytes must decode as an image; any
                                            ' failure is ignored.
                                            imgSource = BitmapFrame.Create(New IO.MemoryStream(CType(.SelectedItem(ctDoc.LinkDB), Byte())))
                                        Catch ex As Exception

                                        End Try

                                    End If

                                    iColLen = 0
                                    lVisible = (ctDoc.Visibility = Visibility.Visible)

                            End Select

                            ' Empty texts and zero widths add nothing, so m6Doc columns only give
                            ' the image. m6Link uses its own length and is never cut. Code parts
                            ' are kept whole, as Código reads them, trimmed and joined with "·";
                            ' visible non-code texts are cut to their size and joined with vbCr.
                            If String.IsNullOrEmpty(sColText) = False And iColLen <> 0 Then
                                If sColText.Length > iColLen And Not isCod Then sColText = sColText.Substring(0, iColLen)
                                If isCod Then
                                    If String.IsNullOrEmpty(CódigoDtg) = False Then CódigoDtg &= "·"
                                    CódigoDtg &= sColText.Trim

                                Else
                                    If lVisible Then
                                        If String.IsNullOrEmpty(sTexto) = False Then sTexto &= vbCr
                                        sTexto &= sColText

                                    End If

                                End If

                            End If

                        Next

                        ' Buttons are numbered from 1 in Name, while TabIndex counts from 0.
                        iRow = iRow + 1
                        With theRButton
                            .Name = "bt" & iRow.ToString
                            .Focusable = True
                            .IsEnabled = True
                            If Not IsNothing(imgSource) Then
                                .Imagen = imgSource

                            Else
                                .Imagen = Nothing

                            End If

                            .TabIndex = iRow - 1
                            .IsTabStop = True
                            ' Marcar compares this Tag with _CódigoDtg, and dtg_DoubleClick passes
                            ' it to PosicionarGrid.
                            .Tag = CódigoDtg.Trim
                            .Texto = sTexto
                            .Visibility = Visibility.Visible

                        End With

                        AddHandler theRButton.Click, AddressOf dtg_DoubleClick
                        pan1.Children.Add(theRButton)
                        ' The loop relies on a step past the last row leaving SelectedIndex
                        ' unchanged. With three rows the index goes 0, 1, 2 and then stays at 2,
                        ' which equals iSURow, so the loop ends after three buttons.
                        .SelectedIndex += 1
                        If .SelectedIndex = iSURow Then Exit Do

                        iSURow = .SelectedIndex

                    Loop

                End With

                ' The first row is selected again, but _CódigoDtg is not recomputed here; Mostrar
                ' calls Código after this method returns.
                dtg.SelectedIndex = 0
                _Posicionant = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' An index past the end gives "" instead of failing, so a short Params string reads as empty
    ''' trailing parameters: with Params "X·S", index 1 gives "S" and index 3 gives "".
    ''' </summary>
    Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim()

            Else
                Return ""

            End If

        End Get

    End Property

    Dim _Table As DataTable = Nothing
    ''' <summary>
    ''' Field controls in the order they become grid columns, button text and export fields; callers
    ''' fill it through Columns.
    ''' </summary>
    ReadOnly _Columns As New Collection()
    ''' <summary>
    ''' Moves to the next row and lets Código report the new code. On the last row the step leaves
    ''' the index where it is, so Código sees no change and raises nothing. Errors are swallowed.
    ''' </summary>
    Public Sub Abajo()
        With dtg
            If Row >= 0 Then
                Try
                    .SelectedIndex += 1
                    Código()
                Catch ex As Exception

                End Try

            End If

        End With

    End Sub

    ''' <summary>
    ''' Appends every row of the current view to _FileTxt, one fixed-width line per row. A non-empty
    ''' sFile sets the path first. An empty one reuses the _FileTxt left by an earlier dialog,
    ''' export or FileTxt, and nothing is written if that is empty too. Nothing happens when no row
    ''' is selected or the table has no rows. Any failure is shown in a message box.
    ''' </summary>
    Public Sub AppendText(Optional sFile As String = "")
        If Not (dtg.SelectedIndex = -1 Or _Table.Rows.Count = 0) Then
            If String.IsNullOrEmpty(sFile) = False Then Fichero(sFile, "TXT")
            If String.IsNullOrEmpty(_FileTxt) = False Then
                Try
                    Dim Piv As Integer = 0
                    Dim vInitial As Integer = dtg.SelectedIndex
                    Using sw As New StreamWriter(_FileTxt, True, Encoding.Default)
                        With dtg
                            _Txt = True
                            .SelectedIndex = 0
                            Do
                                Dim sLine As String = ""
                                ' Only visible controls add text. Hidden ones keep oText "" and
                                ' oLen 0, and picture, doc and gauge controls match no case, so
                                ' none of these add characters.
                                For Each ct As Control In _Columns
                                    Dim oText As String = ""
                                    Dim oLen As Integer = 0
                                    Dim iColumna As Integer = 0
                                    If ct.Visibility = Visibility.Visible Then
                                        Select Case True
                                            Case TypeOf ct Is m6Text
                                                Dim Col As m6Text = ct
                                                iColumna = CInt(Col.Tag)
                                                Dim oCelda As Object = .SelectedItem(Col.LinkDB)
                                                If IsDBNull(oCelda) Then
                                                    Col.Texto = ""

                                                Else
                                                    ' The cell is written into the control's Texto and
                                                    ' then read back, so after the export each m6Text
                                                    ' holds the last row's value.
                                                    Col.Texto = CStr(oCelda)

                                                End If

                                                ' Line breaks are removed so that one cell cannot
                                                ' split a record over two lines.
                                                oText = Col.Texto.Replace(vbCrLf, "")
                                                oLen = Col.Tamaño

                                            Case TypeOf ct Is m6Check
                                                Dim Col As m6Check = ct
                                                iColumna = Columna(Col.LinkDB)
                                                oText = IIf(Not IsDBNull(.SelectedItem(Col.LinkDB)) AndAlso CBool(.SelectedItem(Col.LinkDB)), "1", "0")
                                                oLen = 1

                                            Case TypeOf ct Is m6Link
                                                Dim Col As m6Link = ct
                                                iColumna = Columna(Col.LinkDB)
                                                ' A link's width is its own length, so it is never
                                                ' cut or padded.
                                                oText = .SelectedItem(Col.LinkDB).ToString
                                                oLen = oText.Length

                                        End Select

                                    End If

                                    ' Text longer than its width is cut: "ABCDEFG" with Tamaño 5
                                    ' gives "ABCDE". Only an m6Text can be shorter than its width,
                                    ' so only its Tag index is ever used to look up a
                                    ' StringFormat.
                                    If oText.Length > oLen Then
                                        oText = oText.Substring(0, oLen)

                                    ElseIf oText.Length < oLen Then
                                        ' The column's Tag, set by Mostrar, gives its index in
                                        ' dtg.Columns, so neither the multi-selection check column
                                        ' nor the table's column order shifts it. Formats starting
                                        ' with N, M or % are aligned right, so "12,5" in width 8
                                        ' becomes "    12,5"; all others are padded on the right.
                                        If DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("N") Or DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("M") Or DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("%") Then
                                            oText = oText.PadLeft(oLen)

                                        Else
                                            oText = oText.PadRight(oLen)

                                        End If

                                    End If

                                    sLine &= oText

                                Next

                                sw.WriteLine(sLine)
                                ' The end of the rows is found as in dtg_DataContextChanged: when
                                ' the step leaves SelectedIndex unchanged, the last row has been
                                ' written.
                                .SelectedIndex += 1
                                If .SelectedIndex = Piv Then Exit Do
                                Piv = .SelectedIndex

                            Loop

                        End With

                        sw.Close()

                    End Using

                    ' Código is not called during the walk, so _CódigoDtg still holds the starting
                    ' row's code when the selection returns to vInitial.
                    dtg.SelectedIndex = vInitial
                    _Txt = False

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves to the previous row and reports it through Código; it does nothing on the first row or
    ''' when no row is selected.
    ''' </summary>
    Public Sub Arriba()
        With dtg
            If Row > 0 Then
                Try
                    .SelectedIndex -= 1
                    Código()
                Catch ex As Exception

                End Try

            End If

        End With

    End Sub

    ''' <summary>
    ''' Code of the selected row as last computed by Código. It starts as "·", and Mostrar clears it
    ''' to "" so that a rebuilt grid whose first row has a non-empty code is reported as a change.
    ''' </summary>
    Dim _CódigoDtg As String = "·"
    ''' <summary>
    ''' Builds the selected row's code from every grid column whose header ends in "#", skipping
    ''' m6DataRWEstado. Each value is read through Texto, trimmed and joined with "·": headers
    ''' "Serie #" and "Número #" with values "A " and "12" give "A·12". With no row selected every
    ''' part is "", so two code columns give "·".
    ''' </summary>
    Private Sub Código()
        Dim sCódigo As String = ""
        Dim iColumn As Integer = 0
        For Each theColumn As DataGridColumn In dtg.Columns
            If CStr(theColumn.Header).EndsWith("#") And theColumn.SortMemberPath <> "m6DataRWEstado" Then
                Dim CódigoElt = Me(theColumn.SortMemberPath).Trim
                sCódigo &= IIf(String.IsNullOrEmpty(sCódigo), "", "·") & CódigoElt

            End If

            iColumn += 1
        Next

        ' An event is raised only when the code changes, or once after Mostrar through _Mostrar.
        ' During Scroll's walk it is m6Grid_Scroll. Otherwise it is m6Grid_CódigoChanged with lCT
        ' True, unless _Posicionant is set, in which case the new code is only stored.
        If sCódigo <> _CódigoDtg Or _Mostrar Then
            _CódigoDtg = sCódigo
            _Mostrar = False
            If _Scroll Then
                RaiseEvent m6Grid_Scroll(Me, _CódigoDtg)

            Else
                If _Posicionant = False Then
                    RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Position of the column in _Table, or -1 when the table has no column with that name.
    ''' </summary>
    Private Function Columna(ByVal _LinkDB_value As String) As Integer
        Return _Table.Columns.IndexOf(_LinkDB_value)

    End Function

    ''' <summary>
    ''' Bound path of the first grid column whose header equals sCabecera, or "" when no header
    ''' matches.
    ''' </summary>
    Private Function ColumnaCabecera(ByVal sCabecera As String) As String
        Dim theColumna As String = ""
        For Each theCol As DataGridBoundColumn In dtg.Columns
            If CStr(theCol.Header) = sCabecera Then
                theColumna = theCol.SortMemberPath
                Exit For

            End If

        Next

        Return theColumna

    End Function

    ''' <summary>
    ''' Position in dtg.Columns of the first column whose SortMemberPath is the given path, or -1
    ''' when none matches.
    ''' </summary>
    Private Function ColumnaLink(ByVal _LinkDB_value As String) As Integer
        Dim i As Integer = -1
        For Each Col As DataGridBoundColumn In dtg.Columns
            If Col.SortMemberPath = _LinkDB_value Then
                i = dtg.Columns.IndexOf(Col)
                Exit For

            End If

        Next

        Return i

    End Function

    ''' <summary>
    ''' Same export as AppendText, but Fichero always runs, so an empty sFile opens the save dialog,
    ''' and a cancel leaves _FileTxt empty so nothing is written.
    ''' </summary>
    Public Sub CreateText(Optional sFile As String = "")
        If Not (dtg.SelectedIndex = -1 Or _Table.Rows.Count = 0) Then
            Fichero(sFile, "TXT")
            If String.IsNullOrEmpty(_FileTxt) = False Then
                Try
                    Dim Piv As Integer = 0
                    Dim vInitial As Integer = dtg.SelectedIndex
                    ' Append set to False creates the file or replaces any earlier content.
                    Using sw As New StreamWriter(_FileTxt, False, Encoding.Default)
                        With dtg
                            _Txt = True
                            .SelectedIndex = 0
                            Do
                                Dim sLine As String = ""
                                For Each ct As Control In _Columns
                                    Dim oText As String = ""
                                    Dim oLen As Integer = 0
                                    Dim iColumna As Integer = 0
                                    If ct.Visibility = Visibility.Visible Then
                                        Select Case True
                                            Case TypeOf ct Is m6Text
                                                Dim Col As m6Text = ct
                                                iColumna = CInt(Col.Tag)
                                                Dim oCelda As Object = .SelectedItem(Col.LinkDB)
                                                If IsDBNull(oCelda) Then
                                                    Col.Texto = ""

                                                Else
                                                    Col.Texto = CStr(oCelda)

                                                End If

                                                oText = Col.Texto.Replace(vbCrLf, "")
                                                oLen = Col.Tamaño

                                            Case TypeOf ct Is m6Check
                                                Dim Col As m6Check = ct
                                                iColumna = Columna(Col.LinkDB)
                                                oText = IIf(Not IsDBNull(.SelectedItem(Col.LinkDB)) AndAlso CBool(.SelectedItem(Col.LinkDB)), "1", "0")
                                                oLen = 1

                                            Case TypeOf ct Is m6Link
                                                Dim Col As m6Link = ct
                                                iColumna = Columna(Col.LinkDB)
                                                oText = .SelectedItem(Col.LinkDB).ToString
                                                oLen = oText.Length

                                        End Select

                                    End If

                                    If oText.Length > oLen Then
                                        oText = oText.Substring(0, oLen)

                                    ElseIf oText.Length < oLen Then
                                        If DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("N") Or DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("M") Or DirectCast(Me.dtg.Columns(iColumna), DataGridBoundColumn).Binding.StringFormat.StartsWith("%") Then
                                            oText = oText.PadLeft(oLen)

                                        Else
                                            oText = oText.PadRight(oLen)

                                        End If

                                    End If

                                    sLine &= oText

                                Next

                                sw.WriteLine(sLine)
                                .SelectedIndex += 1
                                If .SelectedIndex = Piv Then Exit Do
                                Piv = .SelectedIndex

                            Loop

                        End With

                        sw.Close()

                    End Using

                    dtg.SelectedIndex = vInitial
                    _Txt = False
                    Return

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

            End If

        End If

    End Sub

    Dim _FileTxt As String = ""
    ''' <summary>
    ''' Path used by the export and load methods. Every call to Fichero overwrites it, so it holds
    ''' the last file chosen or given.
    ''' </summary>
    Public Property FileTxt As String
        Get
            Return _FileTxt
        End Get
        Set(ByVal Value As String)
            _FileTxt = Value
        End Set
    End Property

    ''' <summary>
    ''' _Sfd serves the text and XML exports and XML_Read; _Ofd serves only OpenText.
    ''' </summary>
    ReadOnly _Sfd As New SaveFileDialog
    ReadOnly _Ofd As New OpenFileDialog
    ''' <summary>
    ''' Shows the open dialog only for a pattern that starts with "*.": "*.txt" gives the filter
    ''' "*.txt|*.txt" and the default extension "txt". A cancel clears _FileTxt; any other sFile
    ''' leaves _FileTxt as it was.
    ''' </summary>
    Private Sub Fichero(sFile As String)
        If sFile.StartsWith("*.") Then
            _Ofd.Filter = sFile & "|" & sFile
            Dim sArrayExt() As String = sFile.Split(".")
            _Ofd.DefaultExt = sArrayExt(1)
            If _Ofd.ShowDialog Then
                _FileTxt = _Ofd.FileName

            Else
                _FileTxt = ""

            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the save dialog's filter for the given kind, and shows the dialog only when sFile is
    ''' blank. A cancel gives "", which callers treat as nothing to do. Any other sFile becomes the
    ''' path as given, with no extension added. Kinds other than TXT and XML keep the previous
    ''' filter.
    ''' </summary>
    Private Sub Fichero(sFile As String, sExt As String)
        Select Case sExt
            Case "TXT"
                _Sfd.Filter = "*.txt|*.txt|*.*|*.*"
                _Sfd.DefaultExt = "txt"

            Case "XML"
                _Sfd.Filter = "*.xml|*.xml"
                _Sfd.DefaultExt = "xml"

        End Select

        If String.IsNullOrEmpty(sFile.Trim) Then
            If _Sfd.ShowDialog Then
                _FileTxt = _Sfd.FileName

            Else
                _FileTxt = ""

            End If

        Else
            _FileTxt = sFile

        End If

    End Sub

    ''' <summary>
    ''' Applies a DataView row filter expression. An empty sFiltro removes all filtering and returns
    ''' to the "Table" state. A filter the DataView rejects is ignored, and ItemsSource and Tag stay
    ''' as they were. Either way MostrarRows updates the counter and Código reports the row that is
    ''' now selected.
    ''' </summary>
    Public Sub Filtrar(ByVal sFiltro As String)
        Dim sFilter As String = ""
        Dim tDefaultView As DataView
        ' When a filter is already active, the new one is joined to it. An existing "A=1" and a
        ' new "B=2" give "(B=2) AND (A=1)".
        If dtg.Tag = "Table" Then
            ' In the "Table" state the filter is set on _Table.DefaultView itself, the same view
            ' that Mostrar and the empty-filter branch clear and bind.
            tDefaultView = _Table.DefaultView

        Else
            tDefaultView = CType(dtg.ItemsSource, DataView)
            sFilter = " AND (" & tDefaultView.RowFilter & ")"

        End If

        If dtg.SelectedIndex <> -1 Then
            dtg.SelectedItem = Nothing

        End If

        If String.IsNullOrEmpty(sFiltro) Then
            _Table.DefaultView.RowFilter = Nothing
            dtg.ItemsSource = _Table.DefaultView
            dtg.Tag = "Table"
            MostrarRows()

        Else
            Try
                tDefaultView.RowFilter = "(" & sFiltro & ")" & sFilter
                dtg.ItemsSource = tDefaultView
                dtg.Tag = "View"

            Catch
            Finally
                MostrarRows()
            End Try

        End If

        Código()

    End Sub

    Private _MultiSelección As Boolean = False
    Public Property MultiSelección As Boolean
        Get
            Return _MultiSelección
        End Get

        Set(value As Boolean)
            _MultiSelección = value

        End Set

    End Property

    ''' <summary>
    ''' Builds a row filter from a column name and a value; the form of the value chooses the
    ''' expression. In the "Table" state a new DataView over _Table is used, so _Table.DefaultView
    ''' keeps no filter. An empty column or value clears all filtering.
    ''' </summary>
    Public Sub Filtrar(ByVal sColumna As String, ByVal sValor As String)
        Dim sFilter As String = ""
        Dim tDefaultView As DataView
        If dtg.Tag = "Table" Then
            tDefaultView = New DataView(_Table)

        Else
            tDefaultView = CType(dtg.ItemsSource, DataView)
            sFilter = " AND (" & tDefaultView.RowFilter & ")"

        End If

        If dtg.SelectedIndex <> -1 Then
            dtg.SelectedItem = Nothing

        End If

        If String.IsNullOrEmpty(sValor) Or String.IsNullOrEmpty(sColumna) Then
            _Table.DefaultView.RowFilter = Nothing
            dtg.ItemsSource = _Table.DefaultView
            dtg.Tag = "Table"
            MostrarRows()

        ElseIf sValor.ToUpper.StartsWith("IN (") Then
            Try
                tDefaultView.RowFilter = sColumna & " " & sValor & sFilter
                dtg.ItemsSource = tDefaultView
                dtg.Tag = "View"

            Catch
            Finally
                MostrarRows()

            End Try

        ElseIf "<>=".IndexOf(sValor.Substring(0, 1).ToUpper) <> -1 Then
            If _Table.Columns.Item(sColumna).DataType.Equals(GetType(Date)) Then
                Try
                    ' For date columns "<>", ">=" and "<=" are read as two-character operators;
                    ' otherwise only the first character is taken as the operator.
                    If sValor.StartsWith("<>") Or sValor.StartsWith(">=") Or sValor.StartsWith("<=") Then
                        ' Column Fecha with ">=X" gives "Fecha>=convert('X','System.DateTime')".
                        tDefaultView.RowFilter = sColumna & sValor.Substring(0, 2) & "convert('" & sValor.Substring(2) & "','System.DateTime')" & sFilter

                    Else
                        tDefaultView.RowFilter = sColumna & sValor.Substring(0, 1) & "convert('" & sValor.Substring(1) & "','System.DateTime')" & sFilter

                    End If

                    dtg.ItemsSource = tDefaultView
                    dtg.Tag = "View"

                Catch ex As Exception
                Finally
                    MostrarRows()

                End Try

            Else
                Try
                    ' On a column that is not a date, the value follows the column and a space as
                    ' typed: "Importe" with ">100" gives "Importe >100".
                    tDefaultView.RowFilter = sColumna & " " & sValor & sFilter
                    dtg.ItemsSource = tDefaultView
                    dtg.Tag = "View"

                Catch
                Finally
                    MostrarRows()

                End Try

            End If

        Else
            ' Any other value on a date column is matched as text against the column converted to
            ' a string.
            If _Table.Columns.Item(sColumna).DataType.Equals(GetType(Date)) Then
                If sValor.EndsWith("%") Then
                    Try
                        tDefaultView.RowFilter = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor & "'" & sFilter
                        dtg.ItemsSource = tDefaultView
                        dtg.Tag = "View"

                    Catch
                    Finally
                        MostrarRows()

                    End Try

                Else
                    Try
                        ' Without a trailing %, the pattern becomes sValor plus " %", so it
                        ' matches values whose text is sValor followed by a space and anything
                        ' after it.
                        tDefaultView.RowFilter = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor & " %'" & sFilter
                        dtg.ItemsSource = tDefaultView
                        dtg.Tag = "View"

                    Catch
                    Finally
                        MostrarRows()

                    End Try

                End If

            ElseIf sValor.ToUpper.IndexOf("LEN=") <> -1 Then
                Try
                    ' "Código" with "LEN=5" gives "LEN(Código)=5".
                    tDefaultView.RowFilter = "LEN(" & sColumna & ")=" & sValor.Replace("LEN=", "") & sFilter
                    dtg.ItemsSource = tDefaultView
                    dtg.Tag = "View"

                Catch
                Finally
                    MostrarRows()

                End Try

            Else
                Try
                    ' Any other value is a LIKE pattern with its single quotes doubled: "D'Or%"
                    ' becomes 'D''Or%'.
                    tDefaultView.RowFilter = sColumna & " like '" & sValor.Replace("'", "''") & "'" & sFilter
                    dtg.ItemsSource = tDefaultView
                    dtg.Tag = "View"

                Catch ex As Exception
                    ' If LIKE is rejected for the column's type, the same pattern is tried on the
                    ' column's trimmed string form; if that also fails, the view stays as it was.
                    Try
                        tDefaultView.RowFilter = "trim(convert(" & sColumna & ",'System.String')) like '" & sValor.Replace("'", "''") & "'" & sFilter
                        dtg.ItemsSource = tDefaultView
                        dtg.Tag = "View"

                    Catch exc As Exception
                    End Try

                Finally
                    MostrarRows()

                End Try

            End If

        End If

        Código()

    End Sub

    Public Sub InvalidarColChanged()
        If Not IsNothing(_UltimColChanged) Then _UltimColChanged.Row.RejectChanges()

    End Sub

    Dim _AutoRefresh As Boolean = True
    Dim _AParams() As String
    Dim _Params As String
    ''' <summary>
    ''' Setting Params also splits it on "·" into _AParams, which aParams reads.
    ''' </summary>
    Public Overloads Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal Value As String)
            _Params = Value
            _AParams = Value.Split("·")

        End Set
    End Property

    Dim _Descripción As String
    Public Property Descripción As String
        Get
            Return _Descripción
        End Get
        Set(ByVal Value As String)
            _Descripción = Value
        End Set
    End Property

    Dim _LinkDB As String = ""
    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal Value As String)
            _LinkDB = Value
        End Set
    End Property

    Dim _LinkForm As Integer = 0
    Public Overloads Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(ByVal Value As Integer)
            _LinkForm = Value
        End Set
    End Property

    ''' <summary>
    ''' True also allows adding and deleting rows. Mostrar reads IsReadOnly to choose between its
    ''' own column classes and the plain WPF ones, and MultiSelección makes the grid editable again
    ''' during Mostrar.
    ''' </summary>
    Public Overloads Property Editable As Boolean
        Get
            Return Not dtg.IsReadOnly
        End Get
        Set(Value As Boolean)
            dtg.IsReadOnly = Not Value
            dtg.CanUserAddRows = Value
            dtg.CanUserDeleteRows = Value
        End Set
    End Property

    ''' <summary>
    ''' False shows btnR so the user can raise m6Grid_Refresh; True hides it.
    ''' </summary>
    Public Overloads Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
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

    Dim _Conexión As m6ConexiónDB = Nothing
    ''' <summary>
    ''' Used only by Mostrar to turn each m6Text's MáscaraLinkDB into a mask; without a connection
    ''' the masks stay as they were set.
    ''' </summary>
    Friend WriteOnly Property Conexión() As m6ConexiónDB
        Set(ByVal value As m6ConexiónDB)
            _Conexión = value
        End Set
    End Property

    Dim _KPIs As Boolean = False
    ''' <summary>
    ''' True shows only the row headers and hides the column headers; False shows both.
    ''' </summary>
    WriteOnly Property KPIs() As Boolean
        Set(ByVal lKPIs As Boolean)
            _KPIs = lKPIs
            If _KPIs Then
                dtg.HeadersVisibility = DataGridHeadersVisibility.Row

            Else
                dtg.HeadersVisibility = DataGridHeadersVisibility.All

            End If

        End Set
    End Property

    ''' <summary>
    ''' Reads the selected row's m6DataRWEstado column: 0 with no selection, 2 when the cell is
    ''' DBNull, and otherwise the stored value. Código leaves this column out of the row code.
    ''' </summary>
    Friend ReadOnly Property EstatDataRW As Integer
        Get
            If dtg.SelectedIndex >= 0 Then
                If IsDBNull(DataRow("m6DataRWEstado")) Then
                    Return 2

                Else
                    Return DataRow("m6DataRWEstado")

                End If

            Else
                Return 0

            End If

        End Get

    End Property

    Dim _DocumentXML As String = ""
    ''' <summary>
    ''' Attribute text that XML_Write puts into the root tag; an empty value keeps the DataSet's own
    ''' root name.
    ''' </summary>
    WriteOnly Property DocumentXML() As String
        Set(ByVal sDocument As String)
            _DocumentXML = sDocument
        End Set
    End Property

    Dim _Lista As Boolean
    Public Property Lista As Boolean
        Get
            Return _Lista
        End Get
        Set(ByVal Value As Boolean)
            _Lista = Value
            If _Lista Then btnList.Visibility = Visibility.Visible Else btnList.Visibility = Visibility.Collapsed

        End Set

    End Property

    ''' <summary>
    ''' The setter ignores empty values, so once btnTT is shown it stays visible; the getter gives
    ''' "" while the button is hidden.
    ''' </summary>
    Public Property ToolTipC As String
        Get

            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString

            Else
                Return ""

            End If

        End Get

        Set(ByVal value As String)

            If String.IsNullOrEmpty(value) = False Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible

            End If

        End Set

    End Property

    ''' <summary>
    ''' Rebuilds the columns and row buttons from _Columns and _Table, then goes back to the row
    ''' that was current before. The current code is saved and _CódigoDtg is cleared. After
    ''' rebinding, the first row is selected and reported. Then the saved code is looked up with
    ''' PosicionarGrid, or Código runs again with _Mostrar set so that its event fires even if the
    ''' code has not changed.
    ''' </summary>
    Friend Sub Mostrar(Optional ByVal lRemostrar As Boolean = False, Optional lRecolumnar As Boolean = False)
        Dim sCódigo As String = ""
        Dim iSelectedIdx As Integer = 0
        If dtg.SelectedIndex <> -1 Then
            sCódigo = _CódigoDtg

        End If

        _CódigoDtg = ""

        With dtg
            .Columns.Clear()
            .ItemsSource = Nothing

        End With

        If Not IsNothing(_Table) Then
            ' Multi-selection puts a check column bound to m6GridCheck in front, makes the grid
            ' editable, and makes every data column below read-only.
            If _MultiSelección Then
                'Col[0]
                Dim colCheck As New DataGridCheckBoxColumn()
                With colCheck
                    .Binding = New Binding("m6GridCheck")
                    .CanUserReorder = False
                    .CanUserResize = False
                    .CanUserSort = False
                    .DisplayIndex = 0
                    .Header = ""
                    .IsReadOnly = False
                    .IsThreeState = False
                    .Width = 30

                End With

                dtg.Columns.Add(colCheck)
                dtg.IsReadOnly = False

            End If

            For Each oTextBox As UserControl In _Columns
                If TypeOf oTextBox Is m6Text Then
                    Dim ctText As m6Text = oTextBox
                    ' InFormat is set while Máscara is assigned from the connection variable named
                    ' by MáscaraLinkDB, and cleared afterwards.
                    If String.IsNullOrEmpty(ctText.MáscaraLinkDB) = False Then
                        ctText.InFormat = True
                        If IsNothing(_Conexión) = False Then
                            ctText.Máscara = _Conexión.M6Global.VariableGet(ctText.MáscaraLinkDB, False)

                        End If

                        ctText.InFormat = False

                    End If

                    ' A read-only grid, a disabled control or multi-selection uses the
                    ' m6GridTextColumn built from the control; an editable one uses a plain
                    ' DataGridTextColumn. Both bind LinkDB with the mask as StringFormat, and the
                    ' text exports check that format for N, M or %.
                    If dtg.IsReadOnly Or ctText.M6Enabled = False Or _MultiSelección Then
                        Dim DataGridTextColumn As New m6GridColumns.m6GridTextColumn(ctText)
                        With DataGridTextColumn
                            .Binding = New Binding(ctText.LinkDB) With {.StringFormat = ctText.Máscara}
                            ' A hidden code column keeps its Descripción as header, because Código
                            ' finds code columns by a header ending in "#"; other hidden columns
                            ' get an empty header.
                            .Header = IIf(ctText.Visibility = Visibility.Visible Or ctText.Código, ctText.Descripción, "")
                            .IsReadOnly = (Not ctText.M6Enabled) Or _MultiSelección
                            .Visibility = ctText.Visibility
                            If ctText.Visibility = Visibility.Visible And ctText.Tamaño > iSelectedIdx Then iSelectedIdx = ctText.Tamaño

                        End With

                        dtg.Columns.Add(DataGridTextColumn)
                        ' Tag keeps the DisplayIndex the column received when it was added; the
                        ' text exports use it to find the column's StringFormat.
                        ctText.Tag = DataGridTextColumn.DisplayIndex

                    Else
                        Dim theColumn As New DataGridTextColumn
                        With theColumn
                            .Binding = New Binding(ctText.LinkDB) With {.StringFormat = ctText.Máscara}
                            .Header = IIf(ctText.Visibility = Visibility.Visible Or ctText.Código, ctText.Descripción, "")
                            .IsReadOnly = (Not ctText.M6Enabled) Or _MultiSelección
                            .Visibility = ctText.Visibility

                        End With

                        dtg.Columns.Add(theColumn)
                        ctText.Tag = theColumn.DisplayIndex

                    End If

                    ' A visible, disabled code column stops the user from adding rows, since a new
                    ' row's code could not be typed.
                    If ctText.Código AndAlso Not ctText.M6Enabled AndAlso ctText.Visibility = Visibility.Visible Then dtg.CanUserAddRows = False

                ElseIf TypeOf oTextBox Is m6Check Then
                    Dim ctCheck As m6Check = oTextBox
                    If dtg.IsReadOnly Or ctCheck.M6Enabled = False Or _MultiSelección Then
                        Dim theColumn As New m6GridColumns.m6GridCheckColumn(ctCheck)
                        With theColumn
                            .Binding = New Binding(ctCheck.LinkDB)
                            .Header = IIf(ctCheck.Visibility = Visibility.Visible, ctCheck.Descripción, "")
                            .IsReadOnly = (Not ctCheck.M6Enabled) Or _MultiSelección
                            .Visibility = ctCheck.Visibility

                        End With

                        dtg.Columns.Add(theColumn)
                        ctCheck.Tag = theColumn.DisplayIndex

                    Else
                        Dim theColumn As New DataGridCheckBoxColumn()
                        With theColumn
                            .Binding = New Binding(ctCheck.LinkDB)
                            .Header = IIf(ctCheck.Visibility = Visibility.Visible, ctCheck.Descripción, "")
                            .IsReadOnly = (Not ctCheck.M6Enabled) Or _MultiSelección
                            .Visibility = ctCheck.Visibility

                        End With

                        dtg.Columns.Add(theColumn)
                        ctCheck.Tag = theColumn.DisplayIndex

                    End If

                ElseIf TypeOf oTextBox Is m6Picture Then
                    Dim ctPicture As m6Picture = oTextBox
                    Dim theColumn As New m6GridColumns.m6GridImageColumn(ctPicture)
                    With theColumn
                        .Header = IIf(ctPicture.Visibility = Visibility.Visible, ctPicture.Descripción, "")
                        .IsReadOnly = (Not ctPicture.M6Enabled) Or _MultiSelección
                        .Visibility = ctPicture.Visibility

                    End With

                    dtg.Columns.Add(theColumn)
                    ctPicture.Tag = theColumn.DisplayIndex

                ElseIf TypeOf oTextBox Is m6Doc Then
                    Dim ctPicture As m6Doc = oTextBox
                    Dim theColumn As New m6GridColumns.m6GridDocColumn(ctPicture)
                    If Not _Table.Columns.Contains(ctPicture.LinkDB) Then
                        ' A document column the table lacks is added as a byte array column, so
                        ' the grid column has a field to bind to.
                        Dim CellIdCol As New DataColumn(ctPicture.LinkDB, System.Type.GetType("System.Byte[]")) With {.ReadOnly = False}
                        _Table.Columns.Add(CellIdCol)

                    End If

                    With theColumn
                        .Header = IIf(ctPicture.Visibility = Visibility.Visible, ctPicture.Descripción, "")
                        .IsReadOnly = (Not ctPicture.M6Enabled) Or _MultiSelección
                        .Visibility = ctPicture.Visibility

                    End With

                    dtg.Columns.Add(theColumn)
                    ctPicture.Tag = theColumn.DisplayIndex

                ElseIf TypeOf oTextBox Is m6Gauge Then
                    Dim ctGauge As m6Gauge = oTextBox
                    Dim theColumn As New m6GridColumns.m6GridGaugeColumn(ctGauge)
                    ' A gauge gets a column only when the table has its field.
                    If _Table.Columns.Contains(ctGauge.LinkDB) Then
                        With theColumn
                            .Header = IIf(ctGauge.Visibility = Visibility.Visible, ctGauge.Descripción, "")
                            .IsReadOnly = (Not ctGauge.IsEnabled) Or _MultiSelección
                            .Visibility = ctGauge.Visibility

                        End With

                        dtg.Columns.Add(theColumn)
                        ctGauge.Tag = theColumn.DisplayIndex

                    End If

                ElseIf TypeOf oTextBox Is m6Link Then
                    Dim ctLink As m6Link = oTextBox
                    If _Table.Columns.Contains(ctLink.LinkDB) Then
                        ' A string link becomes a plain text column; any other type uses
                        ' m6GridLinkColumn.
                        If _Table.Columns.Item(ctLink.LinkDB).DataType.Equals(System.Type.GetType("System.String")) Then
                            Dim DataGridTextColumn As New DataGridTextColumn
                            With DataGridTextColumn
                                .Binding = (New Binding(ctLink.LinkDB))
                                .Header = IIf(ctLink.Visibility = Visibility.Visible, ctLink.Descripción, "")
                                .IsReadOnly = (Not ctLink.M6Enabled) Or _MultiSelección
                                .Visibility = ctLink.Visibility

                            End With

                            dtg.Columns.Add(DataGridTextColumn)
                            ctLink.Tag = DataGridTextColumn.DisplayIndex

                        Else
                            Dim theColumn As New m6GridColumns.m6GridLinkColumn(ctLink)
                            With theColumn
                                .Binding = (New Binding(ctLink.LinkDB))
                                .Header = IIf(ctLink.Visibility = Visibility.Visible, ctLink.Descripción, "")
                                .IsReadOnly = (Not ctLink.M6Enabled) Or _MultiSelección
                                .Visibility = ctLink.Visibility

                            End With

                            dtg.Columns.Add(theColumn)
                            ctLink.Tag = theColumn.DisplayIndex

                        End If

                    End If

                End If

            Next

        End If

        ' Any filter on DefaultView is removed and the whole view is bound, so a rebuild always
        ' starts unfiltered.
        _Table.DefaultView.RowFilter = Nothing
        dtg.ItemsSource = _Table.DefaultView
        ' Called directly so the row buttons match the newly bound view.
        dtg_DataContextChanged(dtg)
        If _Table.Rows.Count > 0 Then
            dtg.SelectedIndex = 0
            Código()

        End If

        _Rows = _Table.Rows.Count
        MostrarRows()
        _Mostrar = True
        ' When there was a previous code it is looked up again; PosicionarGrid falls back to the
        ' first row if that code is gone.
        If String.IsNullOrEmpty(sCódigo) = False Then
            PosicionarGrid(sCódigo)

        Else
            Código()

        End If

    End Sub

    ''' <summary>
    ''' Returns the live _Columns collection; controls added here take effect at the next Mostrar.
    ''' </summary>
    Public Overloads ReadOnly Property Columns() As Collection
        Get
            Return _Columns
        End Get

    End Property

    ''' <summary>
    ''' Assigning a table first clears any filter on the old one through Filtrar(""), which sets Tag
    ''' back to "Table"; then Mostrar rebuilds everything. Assigning Nothing is ignored and the
    ''' current table stays.
    ''' </summary>
    Public Overloads Property Table As DataTable
        Get
            Return _Table

        End Get

        Set(ByVal Value As DataTable)
            If Not IsNothing(_Table) Then
                If dtg.Tag <> "Table" Then
                    Filtrar("")

                End If

            End If

            If Not IsNothing(Value) Then
                _Table = Value
                Mostrar()

            End If

        End Set

    End Property

    ''' <summary>
    ''' "" when unfiltered; otherwise the current view's full RowFilter, including conditions joined
    ''' by earlier Filtrar calls.
    ''' </summary>
    Public ReadOnly Property Filtro() As String
        Get
            If dtg.Tag = "Table" Then
                Return ""

            Else
                Return CType(dtg.ItemsSource, DataView).RowFilter.Trim

            End If

        End Get

    End Property

    Public ReadOnly Property CódigoDtg() As String
        Get
            Return _CódigoDtg

        End Get

    End Property

    ''' <summary>
    ''' -1 when no row is selected.
    ''' </summary>
    Public ReadOnly Property Row() As Integer
        Get
            Return dtg.SelectedIndex
        End Get

    End Property

    ''' <summary>
    ''' Highlights and focuses the row button passed in or, when none is passed, the button whose
    ''' Tag equals _CódigoDtg. The static rbMarcado keeps the last highlighted button between calls
    ''' so it can be unmarked. With no match nothing changes.
    ''' </summary>
    Private Sub Marcar(Optional rb As RButton = Nothing)
        Static rbMarcado As RButton = Nothing
        If IsNothing(rb) Then
            For Each theRButton As RButton In pan1.Children
                If theRButton.Tag = _CódigoDtg Then
                    rb = theRButton
                    Exit For

                End If

            Next

        End If

        If IsNothing(rb) = False Then
            If IsNothing(rbMarcado) = False Then rbMarcado.IsSelected = False
            rb.IsSelected = True
            rb.Focus()
            rbMarcado = rb

        End If

    End Sub

    ''' <summary>
    ''' Walks every row so that m6Grid_Scroll handlers receive each row's code. It then returns to
    ''' the row that was current and raises m6Grid_Scrolled.
    ''' </summary>
    Public Sub Scroll()
        Dim sCódigo As String = _CódigoDtg
        _Scroll = True
        ' A pattern that no row code is expected to match, so the walk runs through every row to
        ' the end.
        PosicionarGrid("||||||||||")
        _Scroll = False
        PosicionarGrid(sCódigo)
        RaiseEvent m6Grid_Scrolled(Me)

    End Sub

    ''' <summary>
    ''' Clears and hides the search box and updates the row counter.
    ''' </summary>
    Private Sub MostrarRows()
        txtSearch.Text = ""
        panSearch.Visibility = Visibility.Hidden
        If dtg.Tag = "Table" Then
            tbkRows.Text = Format(_Rows, "N0")

        Else
            Dim tDefaultView As DataView = dtg.ItemsSource
            ' In the "View" state the counter shows visible rows over total rows, so 12 of 340
            ' rows appear as "12/340".
            tbkRows.Text = Format(tDefaultView.Count, "N0") & "/" & Format(_Rows, "N0")

        End If

    End Sub

    ''' <summary>
    ''' Moves to the first row, from the top, whose code matches sCódigo as a case-insensitive Like
    ''' pattern, so *, ?, # and brackets act as wildcards. With codes "A·1", "A·2" and "B·1", "b*"
    ''' stops on the third row. When nothing matches, the grid goes back to the first row. Nothing
    ''' moves when sCódigo already equals the current code.
    ''' </summary>
    Public Sub PosicionarGrid(ByVal sCódigo As String)
        Dim sCódigoLast As String = ""
        ' A grid with rows but no selection starts from the first row.
        If dtg.SelectedIndex = -1 And _Table.Rows.Count <> 0 Then dtg.SelectedIndex = 0
        If dtg.SelectedIndex = -1 Or _Table.Rows.Count = 0 Or sCódigo = _CódigoDtg Then
            If sCódigo <> _CódigoDtg Then Código()

        Else
            _Posicionant = True
            With dtg
                ' During Scroll the first row is reported here, because moving to it gives no code
                ' change when it is already selected.
                If _Scroll And .SelectedIndex = 0 Then
                    RaiseEvent m6Grid_Scroll(Me, _CódigoDtg)

                End If

                If .SelectedIndex <> 0 Then
                    .SelectedIndex = 0
                    Código()

                Else
                    Código()

                End If

                While (_CódigoDtg.ToUpper Like sCódigo.ToUpper) = False And String.IsNullOrEmpty(sCódigo) = False
                    .SelectedIndex += 1
                    Código()
                    ' The walk stops when a step does not change the code: at the end of the rows,
                    ' or at two neighbouring rows with equal codes.
                    If _CódigoDtg = sCódigoLast Then Exit While
                    sCódigoLast = _CódigoDtg

                End While

            End With

            dtg.UpdateLayout()
            dtg.ScrollIntoView(dtg.SelectedItem)
            _Posicionant = False

            ' When the target is found, or sCódigo is empty, m6Grid_CódigoChanged is raised once
            ' for the final row and not for the rows passed on the way.
            If (String.IsNullOrEmpty(sCódigo) Or _CódigoDtg.ToUpper Like sCódigo.ToUpper) And _Scroll = False Then
                RaiseEvent m6Grid_CódigoChanged(Me, _CódigoDtg, True)

            Else
                ' Not found, or during Scroll: a grid on the first row reports it only if sCódigo
                ' differs from its code; otherwise the grid returns to the first row with _Scroll
                ' cleared, and Código reports any change.
                If dtg.SelectedIndex = 0 Then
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

            End If

            Marcar()

        End If

    End Sub

    ''' <summary>
    ''' Loads a text file as a two-column table of line number and text, replacing Columns. The file
    ''' comes from the open dialog when sFile is a pattern such as "*.txt".
    ''' </summary>
    Public Sub OpenText(Optional sFile As String = "*.*")
        Fichero(sFile)
        If String.IsNullOrEmpty(_FileTxt) = False Then
            Try
                _Columns.Clear()
                Dim oText As New m6Text
                With oText
                    .LinkDB = "Line"
                    .Descripción = "Line #"
                    ' Marking the "Line #" field as code makes each row's code its line number, so
                    ' lines "x" and "y" get rows (1, "x") and (2, "y") with codes "1" and "2".
                    .Código = True

                End With

                _Columns.Add(oText)
                oText = Nothing

                oText = New m6Text
                With oText
                    .LinkDB = "Text"
                    .Descripción = "Text"
                    .VarSet = True

                End With

                _Columns.Add(oText)
                oText = Nothing

                Dim tTable As New DataTable
                Dim iLine As Integer = 1
                tTable.Columns.Add(New DataColumn("Line", System.Type.GetType("System.Int32")))
                tTable.Columns.Add(New DataColumn("Text", System.Type.GetType("System.String")))
                Using sr As New StreamReader(_FileTxt, Encoding.Default)
                    While sr.Peek() >= 0
                        Dim line As String = sr.ReadLine()
                        tTable.Rows.Add(New Object() {iLine, line})
                        iLine += 1

                    End While

                    sr.Close()

                End Using

                ' Assigning Table runs Mostrar, which builds the grid from the two new columns.
                Table = tTable

            Catch ex As Exception
                MsgBox(ex.Message)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Row of the selected item, else of the current item, else Nothing. An item that is not a
    ''' DataRowView makes the cast fail, and the property returns Nothing.
    ''' </summary>
    Friend Overloads ReadOnly Property DataRow() As DataRow
        Get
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

    ''' <summary>
    ''' Default property, so Me("Campo") gives that field of the selected row. It gives "" when no
    ''' row is selected or the read fails; Código builds the row code through it.
    ''' </summary>
    Default Public Overloads ReadOnly Property Texto(ByVal _LinkDB_value As String) As String

        Get
            If IsNothing(dtg.SelectedItem) Then
                Return ""

            Else
                Try
                    Return dtg.SelectedItem(_LinkDB_value)

                Catch ex As Exception
                    Return ""

                End Try

            End If

        End Get

    End Property

    ''' <summary>
    ''' Loads the first table of an XML file as Table. A blank sFile lets the user pick the path,
    ''' and the file must exist. DTD processing is ignored and no resolver is used.
    ''' </summary>
    Public Sub XML_Read(ByVal sFile As String)
        Fichero(sFile, "XML")
        If String.IsNullOrEmpty(_FileTxt) = False AndAlso File.Exists(_FileTxt) Then
            Using theDataSet As New DataSet()
                Dim theSettings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
                Using theReader As XmlReader = XmlReader.Create(_FileTxt, theSettings)
                    theDataSet.ReadXml(theReader)

                End Using

                Me.Table = theDataSet.Tables(0)
                ' Removing the table from the DataSet lets it join another one later, as XML_Write
                ' needs, since a DataTable can belong to only one DataSet.
                theDataSet.Tables.Remove(_Table)

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Writes _Table as XML without a schema, but only when a row is selected and the table has
    ''' rows. The table is added to a temporary DataSet and removed again, so it remains free for
    ''' later writes.
    ''' </summary>
    Public Sub XML_Write(ByVal sFile As String)
        If Not (dtg.SelectedIndex = -1 Or _Table.Rows.Count = 0) Then
            Fichero(sFile, "XML")
            If String.IsNullOrEmpty(_FileTxt) = False Then
                Using theDataset As New DataSet()
                    theDataset.Tables.Add(_Table)
                    theDataset.WriteXml(_FileTxt, XmlWriteMode.IgnoreSchema)
                    theDataset.Tables.Remove(_Table)

                End Using

                Dim sXml As String = File.ReadAllText(_FileTxt)
                ' The written text is edited afterwards: standalone='yes' becomes
                ' encoding='UTF-8'. With DocumentXML set, NewDataSet is renamed Document and
                ' DocumentXML's text goes into the root start tag, so "v=""1""" gives <Document
                ' v="1">.
                sXml = sXml.Replace("standalone='yes'", "encoding='UTF-8'")
                If String.IsNullOrEmpty(_DocumentXML) = False Then
                    sXml = sXml.Replace("NewDataSet", "Document")
                    sXml = sXml.Replace("<Document>", "<Document " & _DocumentXML & ">")

                End If

                File.WriteAllText(_FileTxt, sXml)

            End If

        End If

    End Sub

End Class
