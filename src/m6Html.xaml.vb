' Hosts a WebBrowser (wb) that shows HTML and, when the Edit field of Params is "S", puts each
' loaded document into design mode so the toolbar can format it through MSHTML execCommand calls.
' Params is a "·"-separated string whose positions, named by eParámetros, set height, width and
' toolbar visibility. Content enters through Texto's setter via NavigateToString; wb_LoadCompleted
' then enables editing and queues focus, and Texto's getter reads the markup back. The font, size
' and color pickers copy the selection's current value when they open, with _InComboOpen set so
' their change handlers do not write it back. m6Html_Changed is raised when text is set and when
' the control loses focus.
Imports mshtml
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class m6Html

    Public Event m6Html_Changed(ByVal sender As Object)
    Public AccionesChanged As New Collection
    ''' <summary>
    ''' Set while this code assigns a picker's value itself, so the ColorChanged and
    ''' SelectedIndexChanged handlers return without changing the document.
    ''' </summary>
    Private _InComboOpen As Boolean= false
    ''' <summary>
    ''' Picker color taken right after construction; cmbColor_PopupClosed restores it each time the
    ''' popup closes.
    ''' </summary>
    Private _InitialColor As System.Windows.Media.Color

    ''' <summary>
    ''' Lets SetFocus queue FocusCN on the dispatcher.
    ''' </summary>
    Public Delegate Sub FocusDelegate()

    ''' <summary>
    ''' Fields of Params split on "·", read by eParámetros position.
    ''' </summary>
    Private _AParams() As String
    Private _Defecto As String = ""
    Private _LinkDB As String = ""
    Private _Params As String
    Private _Editable As Boolean = True
    Private _M6Enabled As Boolean = True
    ''' <summary>
    ''' Positions inside Params, e.g. "m6Html·300·200·S" gives Control "m6Html", Ancho "300", Alto
    ''' "200", Edit "S".
    ''' </summary>
    Public Enum eParámetros
        Control = 0
        Ancho = 1
        Alto = 2
        Edit = 3
    End Enum

    ''' <summary>
    ''' Returns the trimmed field, or "" when Params was never split or has fewer fields than the
    ''' index, so short parameter strings do not throw.
    ''' </summary>
    Default Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
        Get
            AParams = ""
            If Not IsNothing(_AParams) Then
                If _AParams.GetLength(0) > Indice Then AParams = _AParams(Indice).Trim
            End If
        End Get
    End Property

    Property Defecto As String
        Get
            Defecto = _Defecto
        End Get
        Set(ByVal value As String)
            _Defecto = value
        End Set
    End Property

    Property LinkDB As String
        Get
            LinkDB = _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    ''' <summary>
    ''' The field string is converted implicitly to Integer, so it must hold a number.
    ''' </summary>
    ReadOnly Property Ancho() As Integer
        Get
            Ancho = Me.AParams(eParámetros.Ancho)
        End Get
    End Property
    ReadOnly Property Alto() As Integer
        Get
            Alto = Me.AParams(eParámetros.Alto)
        End Get
    End Property

    Property Params() As String
        Get
            Params = _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            _AParams = value.Split("·"c)
            ' The constructor's placeholder has only empty fields, which CInt cannot convert, so
            ' sizing is skipped for it; any other value must carry numeric Alto and Ancho.
            If value <> "m6Html····················" Then
                Me.Height = CInt(Me.AParams(eParámetros.Alto))
                Me.Width = CInt(Me.AParams(eParámetros.Ancho))
                ' The toolbar shows only when the trimmed Edit field is exactly "S".
                panEdit.Visibility = IIf(Me.AParams(eParámetros.Edit) = "S", Visibility.Visible, Visibility.Collapsed)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Getter returns the whole documentElement outerHTML, including any wrapper the setter added,
    ''' or "" before a document exists.
    ''' </summary>
    Property Texto() As String
        Get
            Dim htDoc As mshtml.HTMLDocument = wb.Document
            Dim sTexto As String
            If IsNothing(htDoc) Then
                sTexto = ""
            Else
                If IsNothing(htDoc.documentElement) Then
                    sTexto = ""
                Else
                    sTexto = htDoc.documentElement.outerHTML
                End If
            End If

            Return sTexto
        End Get
        Set(value As String)
            ' A value beginning with "<html>" in any letter case is loaded as is; anything else
            ' gets a wrapper page first.
            If value.ToLower.StartsWith("<html>") Then
                wb.NavigateToString(value)
            Else
                ' Color.ToString gives "#AARRGGBB" and Substring(3) drops "#" and alpha, e.g.
                ' "#FFF0F0F0" becomes "F0F0F0", so the body matches pan; pan.Background must be a
                ' SolidColorBrush for the cast.
                wb.NavigateToString("<html><meta charset='utf-8'><body style='overflow: hidden; background-color: #" & CType(pan.Background, System.Windows.Media.SolidColorBrush).Color.ToString.Substring(3) & "'></body></html>" & value)
            End If
            ' Editing is turned on in wb_LoadCompleted, once the new document has loaded, and only
            ' when the Edit field is "S".
            RaiseEvent m6Html_Changed(Me)
        End Set
    End Property
    ''' <summary>
    ''' Getter gives "" while btnTT is hidden; the setter ignores null or empty values, so once
    ''' shown the button stays visible.
    ''' </summary>
    Property ToolTipC() As String
        Get
            Dim sToolTip As String
            If btnTT.Visibility = Visibility.Visible Then
                sToolTip = btnTT.ToolTip.ToString

            Else
                sToolTip = ""
            End If
            Return sToolTip
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Property Descripción() As String
        Get
            Dim sDescripcion As String
            If String.IsNullOrEmpty(lbl.Content) Then
                sDescripcion = ""
            Else
                sDescripcion = lbl.Content.ToString
            End If
            Return sDescripcion
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                lbl.Content = ""
            Else
                lbl.Content = value
            End If

        End Set
    End Property
    ''' <summary>
    ''' Each setter recomputes tab stop and enabled states from both flags; M6Enabled does not touch
    ''' lbl, so lbl follows both flags only as of the last Editable assignment.
    ''' </summary>
    Property Editable() As Boolean
        Get
            Editable = _Editable
        End Get
        Set(ByVal value As Boolean)
            _Editable = value
            Me.IsTabStop = _M6Enabled And _Editable
            lbl.IsEnabled = _Editable And _M6Enabled
            panEdit.IsEnabled = _Editable And _M6Enabled 'Botones
            wb.IsEnabled = _Editable And _M6Enabled

        End Set
    End Property
    Property M6Enabled() As Boolean
        Get
            M6Enabled = _M6Enabled
        End Get
        Set(ByVal value As Boolean)
            _M6Enabled = value
            Me.IsTabStop = _M6Enabled And _Editable
            panEdit.IsEnabled = _Editable And _M6Enabled 'Botones
            wb.IsEnabled = _Editable And _M6Enabled

        End Set
    End Property
    ''' <summary>
    ''' Params gets the empty placeholder so _AParams is filled before wb_LoadCompleted or FocusCN
    ''' index into it.
    ''' </summary>
    Public Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Params = "m6Html····················"

        ' Entries "1" to "7" match the numeric scale that the MSHTML fontSize command takes.
        For Index = 1 To 7
            cmbSize.Items.Add(CStr(Index))
        Next
        _InitialColor = cmbColor.Color
    End Sub

    ''' <summary>
    ''' Lets owners read Texto after the user leaves the editor.
    ''' </summary>
    Private Sub m6Html_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        RaiseEvent m6Html_Changed(Me)
    End Sub


    ''' <summary>
    ''' Each toolbar button passes an MSHTML command name to Comando; image and link pass True so
    ''' the browser shows its own prompt dialog.
    ''' </summary>
    Private Sub btBold_Button1_Click(sender As Object) Handles btBold.Button1_Click
        Comando("Bold")
    End Sub

    Private Sub btCenter_Button1_Click(sender As Object) Handles btCenter.Button1_Click
        Comando("justifyCenter")
    End Sub

    Private Sub btItalic_Button1_Click(sender As Object) Handles btItalic.Button1_Click
        Comando("italic")
    End Sub

    Private Sub btImage_Button1_Click(sender As Object) Handles btImage.Button1_Click
        Comando("insertImage", True)
    End Sub

    Private Sub btJust_Button1_Click(sender As Object) Handles btJust.Button1_Click
        Comando("justifyFull")
    End Sub

    Private Sub btLeft_Button1_Click(sender As Object) Handles btLeft.Button1_Click
        Comando("justifyLeft")
    End Sub

    Private Sub btLink_Button1_Click(sender As Object) Handles btLink.Button1_Click
        Comando("createLink", True)
    End Sub

    ''' <summary>
    ''' Redo and undo run on the document rather than a selection range, and skip Comando's
    ''' selection clearing and refocus.
    ''' </summary>
    Private Sub btRedo_Button1_Click(sender As Object) Handles btRedo.Button1_Click
        If IsNothing(wb.Document) Then Exit Sub
        CType(wb.Document, mshtml.HTMLDocument).execCommand("redo", False, Reflection.Missing.Value)
    End Sub

    Private Sub btRight_Button1_Click(sender As Object) Handles btRight.Button1_Click
        Comando("justifyRight")
    End Sub

    Private Sub btUnderline_Button1_Click(sender As Object) Handles btUnderline.Button1_Click
        Comando("underline")
    End Sub

    Private Sub btUndo_Button1_Click(sender As Object) Handles btUndo.Button1_Click
        If IsNothing(wb.Document) Then Exit Sub
        CType(wb.Document, mshtml.HTMLDocument).execCommand("undo", False, Reflection.Missing.Value)
    End Sub

    Private Sub cmbColor_ColorChanged(sender As Object, e As RoutedEventArgs) Handles cmbColor.ColorChanged
        ' Returns while the popup handlers are syncing or resetting the picker, so only user
        ' choices recolor text.
        If _InComboOpen Then Exit Sub

        Dim htDoc As HTMLDocument = wb.Document
        Dim htTR As IHTMLTxtRange

        Try


            htTR = htDoc.selection.createRange()
            Dim Color As System.Windows.Media.Color
            Color = cmbColor.Color
            htTR.execCommand("foreColor", True, Color8to6(Color))
            ' Adds the chosen color to the recent list once.
            If Not cmbColor.RecentColors.Contains(cmbColor.Color) Then
                Color.A = CByte(0)
                cmbColor.RecentColors.Add(cmbColor.Color)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The reset runs under _InComboOpen so it is not applied to the text.
    ''' </summary>
    Private Sub cmbColor_PopupClosed(sender As Object, e As ClosePopupEventArgs) Handles cmbColor.PopupClosed
        _InComboOpen = True
        cmbColor.Color = _InitialColor
        _InComboOpen = False
    End Sub

    ''' <summary>
    ''' Shows the selection's current foreColor in the picker before it opens.
    ''' </summary>
    Private Sub cmbColor_PopupOpening(sender As Object, e As OpenPopupEventArgs) Handles cmbColor.PopupOpening

        Dim Color As Object


        Dim htDoc As HTMLDocument = wb.Document
        Dim htTR As IHTMLTxtRange

        Try
            htTR = htDoc.selection.createRange()
            Color = htTR.queryCommandValue("foreColor")
            _InComboOpen = True
            cmbColor.Color = ColorFrom(Color)
            _InComboOpen = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the selection lets the same font be chosen again and still raise
    ''' SelectedIndexChanged; the handler ignores the -1 this sets.
    ''' </summary>
    Private Sub cmbFont_PopupClosed(sender As Object, e As ClosePopupEventArgs) Handles cmbFont.PopupClosed
        cmbFont.SelectedIndex = -1
    End Sub

    Private Sub cmbFont_PopupOpening(sender As Object, e As OpenPopupEventArgs) Handles cmbFont.PopupOpening
        Dim Font As String


        Dim htDoc As HTMLDocument = wb.Document
        Dim htTR As IHTMLTxtRange

        Try
            htTR = htDoc.selection.createRange()
            Font = htTR.queryCommandValue("fontName")
            _InComboOpen = True
            ' GetIndex gives -1 when the selection's font is not in the list, leaving nothing
            ' selected.
            cmbFont.SelectedIndex = GetIndex(sender, Font)
            _InComboOpen = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies cmbFont.Text as fontName only for user picks, skipping syncs and the -1 reset.
    ''' </summary>
    Private Sub cmbFont_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles cmbFont.SelectedIndexChanged
        If Not _InComboOpen And cmbFont.SelectedIndex >= 0 Then
            Dim htDoc As HTMLDocument = wb.Document
            Dim htTR As IHTMLTxtRange

            Try
                htTR = htDoc.selection.createRange()
                htTR.execCommand("fontName", True, cmbFont.Text)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub cmbSize_PopupOpening(sender As Object, e As OpenPopupEventArgs) Handles cmbSize.PopupOpening
        Dim Size As String
        Dim htDoc As HTMLDocument = wb.Document
        Dim htTR As IHTMLTxtRange

        Try
            htTR = htDoc.selection.createRange()
            Size = htTR.queryCommandValue("fontSize")
            _InComboOpen = True
            ' Any "pt" is removed so the value can match the "1" to "7" entries.
            cmbSize.SelectedIndex = GetIndex(sender, Size.Replace("pt", ""))
            _InComboOpen = False
        Catch ex As Exception
        End Try
    End Sub
    Private Sub cmbSize_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles cmbSize.SelectedIndexChanged
        If Not _InComboOpen And cmbSize.SelectedIndex >= 0 Then
            Dim htDoc As HTMLDocument = wb.Document
            Dim htTR As IHTMLTxtRange

            Try
                htTR = htDoc.selection.createRange()
                htTR.execCommand("fontSize", True, cmbSize.Text)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub cmbSize_PopupClosed(sender As Object, e As ClosePopupEventArgs) Handles cmbSize.PopupClosed
        cmbSize.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Clicking the caption moves focus into the browser.
    ''' </summary>
    Private Sub lbl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonUp
        wb.Focus()
    End Sub

    ''' <summary>
    ''' NavigateToString replaces the document, so design mode must be switched on again after every
    ''' load.
    ''' </summary>
    Private Sub wb_LoadCompleted(sender As Object, e As Navigation.NavigationEventArgs) Handles wb.LoadCompleted
        If Me._AParams(eParámetros.Edit) = "S" AndAlso Not IsNothing(wb.Document) Then DirectCast(wb.Document, mshtml.HTMLDocument).designMode = "on"
        SetFocus()
    End Sub

    ''' <summary>
    ''' Enter inserts a paragraph through Comando; in edit mode the key is marked handled so the
    ''' browser does not process it as well.
    ''' </summary>
    Private Sub wb_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles wb.PreviewKeyDown
        Select Case e.Key
            Case Key.Enter
                Comando("insertParagraph", False)
                If Me._AParams(eParámetros.Edit) = "S" Then e.Handled = True
        End Select
    End Sub

    Private Sub selectionchange(sender As Object, e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Tries a text range first; when the selection is a control such as an image, the assignment
    ''' to IHTMLTxtRange fails and a control range is used, and failures of both are ignored; the
    ''' selection is then emptied and focus queued.
    ''' </summary>
    Private Sub Comando(ByVal sComando As String, Optional ByVal lPrompt As Boolean = False)
        Dim htDoc As HTMLDocument = wb.Document
        Dim htTRT As IHTMLTxtRange
        If IsNothing(htDoc) Then Exit Sub

        Try


            htTRT = htDoc.selection.createRange()
            htTRT.execCommand(sComando, lPrompt, Reflection.Missing.Value)
        Catch ex As Exception
            Try
                Dim htTRC As IHTMLControlRange = htDoc.selection.createRange()
                htTRC.execCommand(sComando, lPrompt, Reflection.Missing.Value)
            Catch
            End Try
        End Try
        htDoc.selection.empty()
        SetFocus()
    End Sub
    ''' <summary>
    ''' Only in edit mode, focus returns to the document's active element.
    ''' </summary>
    Private Sub FocusCN()
        If Me._AParams(eParámetros.Edit) = "S" And Not IsNothing(wb.Document) Then
            Dim htDoc As HTMLDocument = wb.Document
            If Not IsNothing(htDoc.activeElement) Then htDoc.activeElement.focus()
        End If
    End Sub

    ''' <summary>
    ''' Linear search with exact string equality; returns the first match, or -1 when none matches.
    ''' </summary>
    Private Function GetIndex(ByVal cmb As ComboBoxEdit, ByVal s As String) As Integer
        GetIndex = -1
        For I As Integer = 0 To cmb.Items.Count - 1
            If cmb.Items.Item(I).ToString.Equals(s) Then
                GetIndex = I
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' BeginInvoke runs FocusCN after the current handler returns, letting the click or load finish
    ''' before focus moves back into the document.
    ''' </summary>
    Private Sub SetFocus()
        Me.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
    End Sub

End Class
