' Holds one or more attached files as in-memory bytes, shows an icon for the current file's type,
' and lets the user load files by drop, file dialog or clipboard paste and open a temporary copy
' with the shell. Each load path clears Documents, sets _InFormat so the Documento setter raises
' no per-file event, reads each accepted file through LeerDoc into Documento and Imagen, appends a
' Document entry, and then raises m6Doc_Changed once. Params is split on '·' and read through the
' default property for the Multi and Size options. Opening and saving back are paired: Abrir
' writes the bytes to the local application data folder and records the copy's write time, and
' Grabar later reads the copy back if that time changed and then deletes it.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO

Public Class m6Doc
    ''' <summary>
    ''' Positions of the '·'-separated parts of Params; the values serve as indexes into _AParams,
    ''' from Control at 0 to Size at 4.
    ''' </summary>
    Enum eParámetros
        Control
        LinkDBSel
        LinkDBUpd
        Multi
        Size
    End Enum

    Public Event m6Doc_Changed(sender As Object)
    Public Event m6Doc_Click(sender As Object, ByVal button As MouseButton)
    Public Event m6Doc_Close(sender As Object)
    Public Event m6Doc_Open(sender As Object)

    Public AccionesChanged As New Collection
    Public AccionesClick As New Collection

    ''' <summary>
    ''' Write time of the temporary copy, set by Abrir on an editable open; until then it holds
    ''' Date.MinValue.
    ''' </summary>
    Private _Grab As Date = Nothing
    ''' <summary>
    ''' Whether the last click on pic was the right button; Abrir opens read-only while it is set,
    ''' however long ago that click was.
    ''' </summary>
    Private _Right As Boolean = False
    Private _Params As String = ""
    Private ReadOnly _Documents As New List(Of Document)

    Private _AParams As String()
    Private _DataModificado As Boolean = False
    Private _DataRW As m6DataRW = Nothing
    Private _Descripción As String = ""
    Private _Editable As Boolean = True
    Private _Imagen As MemoryStream = Nothing
    ''' <summary>
    ''' While True, the Documento setter neither raises m6Doc_Changed nor marks the data modified,
    ''' so a batch load raises the event once at its end.
    ''' </summary>
    Private _InFormat As Boolean = False
    Private _LinkDB As String = ""
    Private _m6 As Mantenimiento = Nothing
    Private _M6Enabled As Boolean = True

    Public ReadOnly Property Documents As List(Of Document)
        Get
            Return _Documents
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed part at Indice, or "" when Params has fewer parts. For example Params
    ''' "m6Doc···S·500" splits into five parts, giving "S" for Multi and "500" for Size.
    ''' </summary>
    Default Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property DataModificado As Boolean
        Get
            Return _DataModificado
        End Get
        Set(value As Boolean)
            _DataModificado = value
        End Set
    End Property

    Public Property DataRW As m6DataRW
        Get
            Return _DataRW
        End Get
        Set(value As m6DataRW)
            _DataRW = value
        End Set
    End Property

    Public Property Descripción As String
        Get
            Return _Descripción
        End Get
        Set(value As String)
            _Descripción = value
            lbl.Content = _Descripción
        End Set
    End Property

    ''' <summary>
    ''' The current file name lives in pic's tooltip, so an unset tooltip reads as an empty name.
    ''' </summary>
    Public Property Documento As String
        Get
            Dim sDoc = ""
            If Not IsNothing(pic.ToolTip) Then
                sDoc = pic.ToolTip.ToString
            End If

            Return sDoc
        End Get
        Set(value As String)
            ' Equal values are ignored, so callers that must force the setter to run assign "|"
            ' first, as LeerDoc does.
            If value = Documento Then Exit Property

            ' The count is of entries the caller has already added; the file being read is not
            ' counted yet. Any count above one forces -1 instead of the type TipoDoc reports.
            Dim vDoc As eDocumentos = IIf(_Documents.Count > 1, -1, TipoDoc(value))

            pic.ToolTip = value
            ' Types at or below zero get the arrow cursor; the others get a hand cursor.
            If vDoc <= 0 Then
                pic.Cursor = Cursors.Arrow
                ' A list of several files keeps the bytes LeerDoc has just read for the new entry.
                If vDoc = eDocumentos.Ninguno Then _Imagen = Nothing
            Else
                pic.Cursor = Cursors.Hand
            End If

            ' A type with no matching case leaves pic.Source as it was.
            Select Case vDoc
                Case eDocumentos.Multiples
                    pic.Source = New BitmapImage(New Uri("../../Images/Docs.png", UriKind.Relative))
                Case eDocumentos.Acrobat
                    pic.Source = New BitmapImage(New Uri("../../Images/acroread.png", UriKind.Relative))
                Case eDocumentos.Excel
                    pic.Source = New BitmapImage(New Uri("../../Images/Excel.png", UriKind.Relative))
                Case eDocumentos.Htm
                    pic.Source = New BitmapImage(New Uri("../../Images/ie.png", UriKind.Relative))
                Case eDocumentos.Imágen
                    pic.Source = New BitmapImage(New Uri("../../Images/generic_picture.png", UriKind.Relative))
                Case eDocumentos.Ninguno
                    pic.Source = Nothing
                Case eDocumentos.Outlook
                    pic.Source = New BitmapImage(New Uri("../../Images/Outlook.png", UriKind.Relative))
                Case eDocumentos.PowerPoint
                    pic.Source = New BitmapImage(New Uri("../../Images/PowerPoint.png", UriKind.Relative))
                Case eDocumentos.Texto
                    pic.Source = New BitmapImage(New Uri("../../Images/NotePad.png", UriKind.Relative))
                Case eDocumentos.Video
                    pic.Source = New BitmapImage(New Uri("../../Images/VideoCamara.png", UriKind.Relative))
                Case eDocumentos.Visio
                    pic.Source = New BitmapImage(New Uri("../../Images/Visio.png", UriKind.Relative))
                Case eDocumentos.Word
                    pic.Source = New BitmapImage(New Uri("../../Images/Word.png", UriKind.Relative))
                Case eDocumentos.Rar
                    pic.Source = New BitmapImage(New Uri("../../Images/Rar.png", UriKind.Relative))
                Case eDocumentos.Zip
                    pic.Source = New BitmapImage(New Uri("../../Images/Zip.png", UriKind.Relative))
                Case eDocumentos.OOWritter
                    pic.Source = New BitmapImage(New Uri("../../Images/OpenOffice writter.png", UriKind.Relative))
                Case eDocumentos.OOImpressD
                    pic.Source = New BitmapImage(New Uri("../../Images/OpenOffice impress d.png", UriKind.Relative))
                Case eDocumentos.OOCalc
                    pic.Source = New BitmapImage(New Uri("../../Images/OpenOffice calc.png", UriKind.Relative))
                Case eDocumentos.OOImpressP
                    pic.Source = New BitmapImage(New Uri("../../Images/OpenOffice impress p.png", UriKind.Relative))
            End Select

            ' Outside a batch load each change counts as an edit at once.
            If Not _InFormat Then
                RaiseEvent m6Doc_Changed(Me)
                _DataModificado = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Buttons and drop targets follow Editable only while pic is enabled; the buttons are shown
    ''' only when both Editable and M6Enabled are set.
    ''' </summary>
    Public Property Editable As Boolean
        Get
            Return _Editable
        End Get
        Set(value As Boolean)
            _Editable = value
            If pic.IsEnabled Then
                btnLupa.IsEnabled = _Editable
                btnPaste.IsEnabled = _Editable
                pic.AllowDrop = _Editable
                pan.AllowDrop = _Editable
            Else
                btnLupa.IsEnabled = False
                btnPaste.IsEnabled = False
                pic.AllowDrop = False
                pan.AllowDrop = False
            End If

            btnLupa.Visibility = IIf(_M6Enabled And _Editable, Visibility.Visible, Visibility.Collapsed)
            btnPaste.Visibility = btnLupa.Visibility
            lbl.IsEnabled = _Editable And _M6Enabled
        End Set
    End Property

    Public Property Imagen As MemoryStream
        Get
            Return _Imagen
        End Get
        Set(value As MemoryStream)
            _Imagen = value
        End Set
    End Property

    Public WriteOnly Property InFormat As Boolean
        Set(value As Boolean)
            _InFormat = value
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

    Friend WriteOnly Property m6 As Mantenimiento
        Set(value As Mantenimiento)
            _m6 = value
        End Set
    End Property

    ''' <summary>
    ''' Turning this off dims pic to half opacity and disables buttons and drops whatever Editable
    ''' says; turning it on restores them from Editable.
    ''' </summary>
    Public Property M6Enabled As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value

            pic.IsEnabled = _M6Enabled
            pic.Opacity = IIf(_M6Enabled, 1, 0.5)

            If pic.IsEnabled Then
                btnLupa.IsEnabled = _Editable
                btnPaste.IsEnabled = _Editable
                pic.AllowDrop = _Editable
                pan.AllowDrop = _Editable
            Else
                btnLupa.IsEnabled = False
                btnPaste.IsEnabled = False
                pic.AllowDrop = False
                pan.AllowDrop = False
            End If
        End Set
    End Property

    Public Property Params As String
        Get
            Return _Params
        End Get

        Set(value As String)
            ' Split keeps empty parts, so each option stays at its fixed position when an earlier
            ' one is blank.
            _Params = value
            _AParams = value.Split(New Char() {"·"c})
        End Set
    End Property

    ''' <summary>
    ''' Reads "" while btnTT is hidden. An empty value leaves the tooltip and visibility as they
    ''' are, so this setter cannot hide the button.
    ''' </summary>
    Public Property ToolTipC As String
        Get
            Dim Tip As String
            If btnTT.Visibility = Visibility.Visible Then
                Tip = btnTT.ToolTip.ToString
            Else
                Tip = ""
            End If
            Return Tip
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' The default has enough separators that every eParámetros index exists and reads as "",
        ' which means a single file and no size limit.
        Params = "m6Doc····················"
        Documento = ""
    End Sub

    ''' <summary>
    ''' Accepts only drags that carry files, offering copy or move.
    ''' </summary>
    Private Sub pic_DragOver(sender As Object, e As DragEventArgs) Handles pan.DragOver, pic.DragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy Or DragDropEffects.Move
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub

    Private Sub pic_Drop(ByVal sender As Object, ByVal e As DragEventArgs) Handles pan.Drop, pic.Drop
        Dim oLista As New List(Of String)

        _InFormat = True
        ' Multi is read from the raw part without trimming, so only an exact "S" admits every
        ' dropped file; otherwise only the first file is taken.
        If _AParams(eParámetros.Multi) = "S" Then
            oLista.AddRange(e.Data.GetData(DataFormats.FileDrop))
        Else
            oLista.Add(e.Data.GetData(DataFormats.FileDrop)(0))
        End If

        ' Cleared before filtering, so a drop in which every file is refused still empties the
        ' list.
        _Documents.Clear()
        For Each Fichero As String In oLista
            ' A file is accepted when its lower-cased extension, dot included, is found in this
            ' pipe-joined list by substring search.
            If ".xls|.xlsx|.doc|.docx|.pdf|.txt|.ppt|.pptx|.vsd|.vsdx|.bmp|.emf|.gif|.jpg|.jpeg|.png|.tif|.wmf|.htm|.html|.msg|.msgx|.wmv|.avi|.zip|.rar|.csv|.xml|.odg|.ods|.odp|.odt".IndexOf(System.IO.Path.GetExtension(Fichero).ToLower) <> -1 Then
                Dim gPermitir = True
                ' Size is a limit in kB, and Size must parse as an integer. Empty or "0" means no
                ' limit. With Size "500", a file over 512,000 bytes is refused.
                If Not String.IsNullOrEmpty(aParams(eParámetros.Size)) And aParams(eParámetros.Size) <> "0" Then
                    Dim oFile As New IO.FileInfo(Fichero)
                    Dim iSize = CInt(aParams(eParámetros.Size))
                    If oFile.Length > CLng(iSize) * 1024 Then
                        gPermitir = False
                        MsgBox("Size > " & iSize.ToString & " kB", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Fichero)
                    End If
                End If
                If gPermitir Then
                    LeerDoc(Fichero)
                    ' Comparing KeyStates with Nothing tests for DragDropKeyStates.None: when no
                    ' key or button is held at the drop, the source file is deleted after its
                    ' bytes are read, so a plain drop acts as a move.
                    If (e.KeyStates = Nothing) Then
                        File.Delete(Fichero)
                    End If

                    ' Documento and Imagen now hold the file LeerDoc just read.
                    _Documents.Add(New Document(Documento, Imagen))
                End If
            End If
        Next

        ' The single event is raised even when no file was accepted.
        _InFormat = False
        _DataModificado = True
        RaiseEvent m6Doc_Changed(Me)
    End Sub

    ''' <summary>
    ''' Single clicks on either button are forwarded as m6Doc_Click; _Right is set first so a
    ''' handler that calls Abrir sees which button it was.
    ''' </summary>
    Private Sub pic_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles pic.MouseLeftButtonDown
        _Right = False
        RaiseEvent m6Doc_Click(Me, e.ChangedButton)
    End Sub

    Private Sub pic_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles pic.PreviewMouseLeftButtonDown
        ' Marking the second press of a double click handled keeps MouseLeftButtonDown from
        ' running for it, so a double click raises m6Doc_Click once.
        e.Handled = e.ClickCount >= 2
    End Sub

    Private Sub pic_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles pic.PreviewMouseRightButtonDown
        ' Same as for the left button.
        e.Handled = e.ClickCount >= 2
    End Sub

    Private Sub pic_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles pic.MouseRightButtonDown
        _Right = True
        RaiseEvent m6Doc_Click(Me, e.ChangedButton)
    End Sub

    Private Sub btnLupa_Click(sender As Object, e As EventArgs) Handles btnLupa.Click
        ' Nothing happens when the control is not editable, even if the button is enabled.
        If _Editable Then
            Dim oLista As List(Of String)
            Dim oOpenFileDialog As New OpenFileDialog()
            With oOpenFileDialog
                If _AParams(eParámetros.Multi) = "S" Then
                    .Multiselect = True
                    .Filter = "Documento|*.xls;*.xlsx;*.doc;*.docx;*.pdf;*.txt;*.csv;*.xml;*.ppt;*.pptx;*.vsd;*.vsdx;*.bmp;*.emf;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.wmf;*.htm;*.html;*.msg;*.msgx;*.wmv;*.avi;*.rar;*.zip;*.odt;*.ods;*.odg;*.odp"
                    .FilterIndex = 1
                Else
                    .Multiselect = False
                    .Filter = "Excel (*.xls;*.xlsx)|*.xls;*.xlsx|Word (*.doc;*.docx)|*.doc;*.docx|Acrobat (*.pdf)|*.pdf|Texto (*.txt;*.csv;*.xml)|*.txt;*.csv;*.xml|PowerPoint (*.ppt;*.pptx)|*.ppt;*.pptx|Visio (*.vsd;*.vsdx)|*.vsd;*.vsdx|Images (*.bmp;*.emf;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.wmf)|*.bmp;*.emf;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.wmf|Internet (*.htm;*.html)|*.htm;*.html|Outlook (*.msg;*.msgx)|*.msg;*.msgx|Video (*.wmv;*.avi)|*.wmv;*.avi|Rar (*.rar)|*.rar|Zip (*.zip)|*.zip|OpenOffice Writter (*.odt)|*.odt|OpenOffice Calc (*.ods)|*.ods|OpenOffice Impress (*.odg;*.odp)|*.odg;*.odp"
                    ' FilterIndex is one-based, so the single-file dialog opens with the Word
                    ' filter selected.
                    .FilterIndex = 2
                End If
            End With

            _InFormat = True
            ' Cleared before the dialog shows, so cancelling also drops the current entries.
            _Documents.Clear()
            ' ShowDialog returns a nullable Boolean; a cancelled or closed dialog takes the Else
            ' branch.
            If oOpenFileDialog.ShowDialog() Then
                oLista = New List(Of String)
                If _AParams(eParámetros.Multi) = "S" Then
                    oLista.AddRange(oOpenFileDialog.FileNames)
                Else
                    oLista.Add(oOpenFileDialog.FileName)
                End If
                ' Files from the dialog are not checked against the extension list and never
                ' deleted; the kB limit is the same as for a drop.
                For Each Fichero As String In oLista
                    Dim gPermitir = True
                    If Not String.IsNullOrEmpty(aParams(eParámetros.Size)) And aParams(eParámetros.Size) <> "0" Then
                        Dim oFile As New IO.FileInfo(Fichero)
                        Dim iSize = CInt(aParams(eParámetros.Size))
                        If oFile.Length > CLng(iSize) * 1024 Then
                            gPermitir = False
                            MsgBox("Size > " & iSize.ToString & " kB", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Fichero)
                        End If
                    End If
                    If gPermitir Then
                        LeerDoc(Fichero)
                        _Documents.Add(New Document(Documento, Imagen))
                    End If
                Next
            Else
                ' Cancelling resets the control to a single entry named "|" with no bytes, and
                ' still marks the data modified.
                Imagen = Nothing
                Documento = "|"
                _Documents.Add(New Document(Documento, Imagen))
            End If
            _InFormat = False
            _DataModificado = True
            RaiseEvent m6Doc_Changed(Me)
        End If
    End Sub

    Private Sub btnPaste_Click(sender As Object, e As RoutedEventArgs) Handles btnPaste.Click
        _InFormat = True
        _Documents.Clear()
        ' Only a file drop list is used; any other clipboard content resets the control as a
        ' cancelled dialog does.
        If Clipboard.ContainsFileDropList Then
            Dim oLista As New List(Of String)
            Dim oSE As System.Collections.Specialized.StringEnumerator
            If _AParams(eParámetros.Multi) = "S" Then
                oSE = Clipboard.GetFileDropList.GetEnumerator
                Do While oSE.MoveNext
                    oLista.Add(oSE.Current)
                Loop
            Else
                oLista.Add(Clipboard.GetFileDropList()(0))
            End If

            For Each Fichero As String In oLista
                ' Same extension test as for a drop.
                If ".xls|.xlsx|.doc|.docx|.odt|.pdf|.txt|.ppt|.pptx|.vsd|.vsdx|.bmp|.emf|.gif|.jpg|.jpeg|.png|.tif|.wmf|.htm|.html|.msg|.msgx|.wmv|.avi|.rar|.zip|.csv|.xml|.odg|.ods|.odp|.odt".IndexOf(System.IO.Path.GetExtension(Fichero).ToLower) <> -1 Then
                    Dim gPermitir = True
                    If Not String.IsNullOrEmpty(aParams(eParámetros.Size)) And aParams(eParámetros.Size) <> "0" Then
                        Dim oFile As New IO.FileInfo(Fichero)
                        Dim iSize = CInt(aParams(eParámetros.Size))
                        If oFile.Length > CLng(iSize) * 1024 Then
                            gPermitir = False
                            MsgBox("Size > " & iSize.ToString & " kB", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Fichero)
                        End If
                    End If
                    If gPermitir Then
                        LeerDoc(Fichero)
                        ' Only Ctrl alone counts: with it held the clipboard is emptied and the
                        ' source file deleted, so a Ctrl paste acts as a move. The list was built
                        ' beforehand, so clearing the clipboard does not stop later files.
                        If Keyboard.Modifiers = ModifierKeys.Control Then
                            Clipboard.Clear()
                            File.Delete(Fichero)
                        End If

                        _Documents.Add(New Document(Documento, Imagen))
                    End If
                End If
            Next
        Else
            Imagen = Nothing
            Documento = "|"
            _Documents.Add(New Document(Documento, Imagen))
        End If
        _InFormat = False
        _DataModificado = True

        RaiseEvent m6Doc_Changed(Me)
    End Sub

    ''' <summary>
    ''' Writes the bytes to a copy named after Documento in the local application data folder and
    ''' opens it with its associated program; for example Documento "a\Plan.xlsx" becomes Plan.xlsx
    ''' in that folder.
    ''' </summary>
    Public Sub Abrir(Optional lRO As Boolean = False)
        If Not String.IsNullOrEmpty(Documento) Then
            Dim Tmp As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\"
            Dim sFile As String = Tmp & System.IO.Path.GetFileName(Documento)

            Dim oDir As New IO.DirectoryInfo(Tmp)
            If Not oDir.Exists Then
                oDir.Create()
            End If

            ' OpenDoc returns False when an existing copy cannot be removed, such as while it is
            ' still open elsewhere, and then nothing is opened.
            If OpenDoc(sFile, _Imagen, lRO) Then
                ' Read-only after a right click, for read-only types or on request; only an
                ' editable open records the write time and raises m6Doc_Open, and Grabar relies on
                ' that time.
                If _Right Or TipoDocRO() Or lRO Then
                    AbrirDoc(True)
                Else
                    AbrirDoc(False)
                    ' Grabar compares the copy's write time with this value to decide whether it
                    ' was saved. AbrirDoc rewrites the copy, so the time is read after it.
                    _Grab = IO.File.GetLastWriteTime(sFile)

                    RaiseEvent m6Doc_Open(Me)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recreates the copy from _Imagen, sets its read-only flag and starts it through the shell. If
    ''' an existing copy cannot be deleted it returns without a message; write and start errors are
    ''' shown in message boxes.
    ''' </summary>
    Private Sub AbrirDoc(lRO As Boolean)
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & System.IO.Path.GetFileName(Documento)
        Dim lDelete As Boolean = True

        If File.Exists(sFile) Then
            Dim oFile As New IO.FileInfo(sFile)
            Try
                oFile.IsReadOnly = False
                oFile.Delete()
            Catch ex As Exception
                lDelete = False
            End Try
        End If

        If lDelete Then
            Try
                Dim oPSI As New ProcessStartInfo()
                Using Stream = New FileStream(sFile, FileMode.CreateNew, FileAccess.Write)
                    ' WriteTo copies the whole buffer whatever the stream's Position is.
                    _Imagen.WriteTo(Stream)
                    Stream.Close()
                End Using
                Dim oFile As New IO.FileInfo(sFile)
                oFile.IsReadOnly = lRO
                Try
                    oPSI.FileName = sFile
                    ' With UseShellExecute the program associated with the file's extension opens
                    ' it; ErrorDialog shows the system error dialog if that fails.
                    oPSI.UseShellExecute = True
                    oPSI.WindowStyle = ProcessWindowStyle.Normal
                    oPSI.ErrorDialog = True
                    Process.Start(oPSI)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the bytes to sFile, replacing an existing file after clearing its read-only flag, and
    ''' returns False without writing when that file cannot be deleted. Errors while writing are not
    ''' caught here and reach the caller. The parameter _Imagen shadows the field of the same name.
    ''' </summary>
    Private Shared Function OpenDoc(sFile As String, _Imagen As System.IO.MemoryStream, lRO As Boolean) As Boolean
        Dim lDelete = True
        Dim oFile As New IO.FileInfo(sFile)

        If File.Exists(sFile) Then
            oFile = New IO.FileInfo(sFile)
            Try
                oFile.IsReadOnly = False
                oFile.Delete()
            Catch ex As Exception
                lDelete = False
            End Try
        End If

        If lDelete Then
            Using Stream = New FileStream(sFile, FileMode.CreateNew, FileAccess.Write)
                _Imagen.WriteTo(Stream)
                Stream.Close()
            End Using
            ' oFile was created before the write, but setting IsReadOnly acts on the file now on
            ' disk.
            If lRO Then oFile.IsReadOnly = True
        End If

        Return lDelete
    End Function

    ''' <summary>
    ''' Raises m6Doc_Close first, then takes the copy back only when its write time differs from the
    ''' one Abrir recorded. Without a prior editable Abrir, _Grab is Date.MinValue, so any existing
    ''' copy counts as changed; a missing copy also differs, since GetLastWriteTime then reports a
    ''' fixed 1601 date, and its read fails.
    ''' </summary>
    Public Sub Grabar()
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & System.IO.Path.GetFileName(Documento)

        RaiseEvent m6Doc_Close(Me)

        If _Grab <> IO.File.GetLastWriteTime(sFile) Then
            Try
                Dim b As Byte() = File.ReadAllBytes(sFile)
                ' Same "|" step as LeerDoc; unless _InFormat was left True, each Documento
                ' assignment here raises m6Doc_Changed as well.
                Documento = "|"

                _Imagen = New MemoryStream
                _Imagen.Write(b, 0, b.Length)
                Documento = System.IO.Path.GetFileName(sFile)
            Catch ex As Exception
            End Try
            ' Documents is reduced to this one entry, even if several files were loaded before.
            _Documents.Clear()
            _Documents.Add(New Document(Documento, Imagen))
            _InFormat = False
            _DataModificado = True

            RaiseEvent m6Doc_Changed(Me)
        End If

        ' The copy is removed in every case; a failure such as a lock is ignored and leaves the
        ' file in place.
        Dim oFile As New IO.FileInfo(sFile)
        Try
            oFile.IsReadOnly = False
            oFile.Delete()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads a file's bytes into a new _Imagen and sets Documento to the bare file name; an empty
    ''' path changes nothing. Read errors are not caught here.
    ''' </summary>
    Private Sub LeerDoc(sFile As String)
        If Not String.IsNullOrEmpty(sFile) Then
            Dim b As Byte() = File.ReadAllBytes(sFile)
            ' Assigning "|" first makes the next assignment differ from the current name so the
            ' setter always runs, and whatever the setter does to _Imagen for "|" happens before
            ' the new stream replaces it.
            Documento = "|"

            _Imagen = New MemoryStream
            _Imagen.Write(b, 0, b.Length)
            Documento = System.IO.Path.GetFileName(sFile)
        End If
    End Sub

    ''' <summary>
    ''' Writes a read-only copy of the current bytes into sPath, or into the local application data
    ''' folder when sPath is blank.
    ''' </summary>
    Public Sub Save(sPath As String)
        If String.IsNullOrEmpty(sPath.Trim) Then sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If Not String.IsNullOrEmpty(Documento) Then
            Dim sFile As String = sPath & "\" & System.IO.Path.GetFileName(Documento)
            Dim oDir As New DirectoryInfo(sPath)
            If Not oDir.Exists Then
                oDir.Create()
            End If

            ' The result is not checked: if an existing file there cannot be removed, it stays
            ' unchanged without notice.
            OpenDoc(sFile, _Imagen, True)
        End If
    End Sub

    ''' <summary>
    ''' Loads one file from code with the same kB limit as the interactive paths, but with no
    ''' extension check and no deletion; Documents is emptied even when the file is refused.
    ''' </summary>
    Public Sub SaveFile(sFile As String)
        Dim gPermitir = True
        _InFormat = True

        _Documents.Clear()
        If Not String.IsNullOrEmpty(aParams(eParámetros.Size)) And aParams(eParámetros.Size) <> "0" Then
            Dim oFile As New IO.FileInfo(sFile)
            Dim iSize = CInt(aParams(eParámetros.Size))
            If oFile.Length > CLng(iSize) * 1024 Then
                gPermitir = False
                MsgBox("Size > " & iSize.ToString & " kB", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, sFile)
            End If
        End If
        If gPermitir Then
            LeerDoc(sFile)
            _Documents.Add(New Document(Documento, Imagen))
        End If

        _InFormat = False
        _DataModificado = True
        RaiseEvent m6Doc_Changed(Me)
    End Sub

    ''' <summary>
    ''' Returns True when the control is not editable; otherwise decides by the lower-cased ending
    ''' of Documento.
    ''' </summary>
    Public Function TipoDocRO() As Boolean
        Dim bTipo As Boolean

        If Not _Editable Then
            Return True
        End If

        ' ".xls" is tested before ".xlsx" without harm, since EndsWith(".xls") does not match
        ' "book.xlsx".
        If Documento.ToLower.EndsWith(".xls") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".xlsx") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".doc") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".docx") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".pdf") Then
            ' PDF, web pages, Outlook messages, .wmv video and archives open read-only, while
            ' Office, text, image, .avi and OpenOffice files open editable. For example
            ' "Informe.PDF" lowercases to end in ".pdf" and gives True.
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".txt") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".ppt") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".pptx") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".vsd") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".vsdx") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".bmp") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".emf") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".gif") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".jpg") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".jpeg") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".png") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".tif") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".wmf") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".htm") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".html") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".msg") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".wmv") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".avi") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".rar") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".zip") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".csv") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".xml") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".msgx") Then
            bTipo = True
        ElseIf Documento.ToLower.EndsWith(".odt") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".ods") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".odg") Then
            bTipo = False
        ElseIf Documento.ToLower.EndsWith(".odp") Then
            bTipo = False
        Else
            ' Any other ending, including a name with no extension, is treated as read-only.
            bTipo = True
        End If

        Return bTipo
    End Function
End Class
