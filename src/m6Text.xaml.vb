Imports System.ComponentModel
Imports System.Globalization
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32
Imports System.Windows.Media

''' <summary>
''' A composite input field that shows a label, a TextBox (tb) or a PasswordBox (pb), an optional
''' DevExpress lookup editor (tbkD) for a description, and search, calendar, file and tooltip
''' buttons. The Params string is split on "·" and its mask field goes to Máscara. Máscara parses a
''' type letter plus decimals, symbol or structure, and the Texto property uses these to normalise
''' values on write and return their stored form on read. The focus handlers strip display
''' formatting when the field is entered and reformat it when the field is left. _InFormat keeps the
''' code's own rewrites from counting as user edits, and _EventPdte defers m6Text_Changed until
''' focus leaves. Clicks, calendar requests, lookup popups and navigation keys are passed to the
''' host through events.
''' </summary>
Public Class m6Text
  ''' <summary>
  ''' Indexes into the "·"-separated fields of Params, read through the default AParams property.
  ''' Within this class only the Máscara and LinkDBDesc fields are read.
  ''' </summary>
  Public Enum eParámetros As Integer
    Control
    Máscara
    LinkDBDesc
    TamañoDesc
    Función
  End Enum
  Public Event m6Text_Click(ByVal sender As Object)
  Public Event m6Text_Changed(ByVal sender As Object)
  Public Event m6Text_DescChanged(ByVal sender As Object, ByVal sDesc As String)
  Public Event m6Text_GotFocus(ByVal sender As Object)
  Public Event m6Text_ShowText(ByVal sender As Object)
  Public Event m6Text_ShowCalendar(ByVal sender As Object)
  Public Event m6Text_HideCalendar(ByVal sender As Object)
  Public Event m6Text_KeyDown(ByVal sender As Windows.Controls.UserControl, ByVal key As Key)
  ''' <summary>
  ''' Keyed collection of click actions. LinkForm adds or removes the "M6LNK" entry, and any
  ''' non-empty count makes HabilitarClick turn btnLupa into the search ("Busca") button.
  ''' </summary>
  Public AccionesClick As New Collection
  Public AccionesChanged As New Collection
  Public AccionesValidating As New Collection
  ''' <summary>
  ''' Set by txt_TextChanged when the user edits while the field has focus. The m6Text_Changed event
  ''' for that edit is then raised by _LostKeyboardFocus. The Texto setter clears the flag when it
  ''' raises the event itself.
  ''' </summary>
  Private _EventPdte As Boolean = False
  ''' <summary>
  ''' Set by a right mouse press in tb and cleared when the control gets focus. While it is set,
  ''' focus entry and SelectAll leave the current selection alone instead of selecting all text.
  ''' </summary>
  Private _Down As Boolean = False
  Private _ShowCalendar As Boolean = False
  Private _TextDesc As String = ""
  ''' <summary>
  ''' True only inside AsignarText. It stops tbkD_SelectedIndexChanged from copying the lookup value
  ''' back into tb, and stops the TableDesc setter from clearing tbkD's buttons.
  ''' </summary>
  Private _AsignandoDesc As Boolean = False
  ''' <summary>
  ''' Process started by OpenTabTip when the label is clicked with _TV set; CloseTabTip kills it.
  ''' </summary>
  Private _TabInProcess As Process = Nothing
  Private _InB As Boolean
  Private _AParams As String()
  Private _Código As Boolean = False
  Private _DataModificado As Boolean = False
  Private _DataRW As m6DataRW = Nothing
  Private _Defecto As String = ""
  Private _DefTPV As Boolean
  Private _Descripción As String = ""
  Private _Editable As Boolean = True
  Private _InFocus As Boolean = False
  ''' <summary>
  ''' True while the code itself rewrites tb.Text, so txt_TextChanged ignores those changes. Máscara
  ''' also skips re-running the current value through the new mask while it is set.
  ''' </summary>
  Private _InFormat As Boolean = False
  Private _InMantenimiento As Boolean = True
  Private _LinkDB As String = ""
  Private _LinkForm As Integer = 0
  Private _Log As Boolean
  Private _M6Enabled As Boolean = True
  ''' <summary>
  ''' Máscara is parsed into the fields below. The first character is the type. For "C" the rest is
  ''' a structure, and for "@" the rest goes to _MáscaraLinkDB. Otherwise the second character is
  ''' the number of decimals and the rest is the symbol, so "M2€" gives type M, 2 decimals and
  ''' symbol "€".
  ''' </summary>
  Private _Máscara As String
  Private _MáscaraDecimales As Integer = 0
  Private _MáscaraEstructura As String = ""
  Private _MáscaraLinkDB As String = ""
  Private _MáscaraSímbolo As String = ""
  Private _MáscaraTipo As String = ""
  Private _Params As String
  Private _Patrón As Boolean = False
  ''' <summary>
  ''' Last value in Texto's read form. It is snapshotted when focus enters and compared when focus
  ''' leaves to decide whether to raise m6Text_Changed. Most masks also restore it on focus loss
  ''' when no edit is pending.
  ''' </summary>
  Private _Texto As String = ""
  Private _VarSet As Boolean = False
  Private _TableDesc As DataTable
  Private _TV As Boolean
  ''' <summary>
  ''' The placeholder Params value is recognised by the Params setter, so no mask is applied and
  ''' every AParams field reads as "".
  ''' </summary>
  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    Params = "m6Text····················"
  End Sub
  ''' <summary>
  ''' Sends focus to the inner editor: pb for the password mask "*", otherwise tb unless the lookup
  ''' editor already has focus.
  ''' </summary>
  Private Sub Me_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.GotFocus
    _Down = False
    Select Case _MáscaraTipo
      Case "*"
        pb.Focus()
      Case Else
        If Not tbkD.IsFocused Then tb.Focus()
    End Select
  End Sub

  ''' <summary>
  ''' Set by m6Gantt's date fields: arrows to step the date, and its format. They are held.
  ''' </summary>
  Public Property VisualizaFlechasCambioFechas As Boolean
  Public Property FormatoFecha As String
  Public Property InB As Boolean
    Get
      Return _InB
    End Get
    Set(ByVal value As Boolean)
      _InB = value
    End Set
  End Property
  ''' <summary>
  ''' Reading returns the tooltip only while btnTT is visible. Writing null or "" does nothing, so
  ''' this property cannot clear an existing tooltip.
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
      If Not String.IsNullOrEmpty(value) Then
        btnTT.ToolTip = value
        btnTT.Visibility = Windows.Visibility.Visible
      End If
    End Set
  End Property
  Public Property TextDesc As String
    Get
      Return _TextDesc
    End Get
    Set(ByVal value As String)
      _TextDesc = value
    End Set
  End Property
  ''' <summary>
  ''' Estimated total width. It starts from the label width, which in InB mode comes from
  ''' Rutinas.PixelsTamaño of the label text length and otherwise from the measured ActualWidth.
  ''' Each visible button adds its width plus 5, and the result is the larger of that sum and the
  ''' editor's width. Example: label 80 and a visible 20-wide btnLupa give 105, so a 150-wide tb
  ''' returns 150. UpdateLayout runs first so ActualWidth is current. A field that is not Visible
  ''' returns 0.
  ''' </summary>
  Public ReadOnly Property Ancho As Double
    Get
      If Visibility = Visibility.Visible Then
        pan.UpdateLayout()
        Dim sAncho = CDbl(IIf(_InB, Rutinas.PixelsTamaño(lbl.Content.ToString.Length), lbl.ActualWidth)) + CDbl(IIf(btnLupa.Visibility = Windows.Visibility.Visible, btnLupa.Width + 5, 0)) + CDbl(IIf(btnCalendario.Visibility = Windows.Visibility.Visible, btnCalendario.Width + 5, 0)) + CDbl(IIf(btnFile.Visibility = Windows.Visibility.Visible, btnFile.Width + 5, 0))
        Select Case _MáscaraTipo
          Case "*"
            Return Math.Max(sAncho, pb.Width)
          Case Else
            Return Math.Max(sAncho, tb.Width)
        End Select
      Else
        Return 0
      End If
    End Get
  End Property
  ''' <summary>
  ''' Returns the trimmed field at Indice. When Params has not been split or has fewer fields, it
  ''' returns "" instead of raising an index error.
  ''' </summary>
  Default Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
    Get
      Dim sParam = ""
      If Not IsNothing(_AParams) AndAlso _AParams.GetLength(0) > Indice Then
        sParam = _AParams(Indice).Trim
      End If
      Return sParam
    End Get
  End Property
  Public Property Código As Boolean
    Get
      Return _Código
    End Get
    Set(ByVal value As Boolean)
      _Código = value
    End Set
  End Property
  Public Property DataModificado As Boolean
    Get
      Return _DataModificado
    End Get
    Set(ByVal value As Boolean)
      _DataModificado = value
    End Set
  End Property
  Public Property DataRW As m6DataRW
    Get
      Return _DataRW
    End Get
    Set(ByVal value As m6DataRW)
      _DataRW = value
    End Set
  End Property
  Public Property Defecto As String
    Get
      Return _Defecto
    End Get
    Set(ByVal value As String)
      _Defecto = value
    End Set
  End Property
  Public Property DefTPV As Boolean
    Get
      Return _DefTPV
    End Get
    Set(ByVal value As Boolean)
      _DefTPV = value
    End Set
  End Property
  ''' <summary>
  ''' A null or empty description leaves the label content as "".
  ''' </summary>
  Public Property Descripción As String
    Get
      Return _Descripción
    End Get
    Set(ByVal value As String)
      _Descripción = value
      If String.IsNullOrEmpty(_Descripción) Then
        lbl.Content = ""
      Else
        lbl.Content = _Descripción
      End If
    End Set
  End Property
  ''' <summary>
  ''' Tab stop and lookup buttons need both Editable and M6Enabled; calendar, file and label also
  ''' need InMantenimiento. tb itself stays enabled. Typing, deleting and clipboard edits are
  ''' blocked by tb_KeyDown and txt_PreviewKeyDown, and also by PreviewExecuted once it is hooked
  ''' up.
  ''' </summary>
  Public Property Editable As Boolean
    Get
      Return _Editable
    End Get
    Set(ByVal value As Boolean)
      _Editable = value
      tb.IsTabStop = _M6Enabled And _Editable
      tbkD.ShowEditorButtons = _M6Enabled And _Editable
      btnCalendario.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
      btnFile.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
      lbl.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
    End Set
  End Property
  Public Property InFocus As Boolean
    Get
      Return _InFocus
    End Get
    Set(ByVal value As Boolean)
      _InFocus = value
    End Set
  End Property
  Public Property InFormat As Boolean
    Get
      Return _InFormat
    End Get
    Set(ByVal value As Boolean)
      _InFormat = value
    End Set
  End Property
  Public Property InMantenimiento As Boolean
    Get
      Return _InMantenimiento
    End Get
    Set(ByVal value As Boolean)
      _InMantenimiento = value
      btnCalendario.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
      btnFile.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
    End Set
  End Property
  Public Property LinkDB As String
    Get
      Return _LinkDB
    End Get
    Set(ByVal value As String)
      _LinkDB = value
    End Set
  End Property
  ''' <summary>
  ''' Reading returns the trimmed lookup text. Writing goes through AsignarText, which first drops
  ''' any TableDesc binding.
  ''' </summary>
  Public Property LinkDesc As String
    Get
      Return Trim(tbkD.Text)
    End Get
    Set(ByVal value As String)
      AsignarText(value)
    End Set
  End Property
  ''' <summary>
  ''' 0 removes the "M6LNK" action. A new non-zero value adds it if it is absent, and re-setting the
  ''' same non-zero value leaves the collection unchanged. HabilitarClick then refreshes btnLupa.
  ''' </summary>
  Public Property LinkForm As Integer
    Get
      Return _LinkForm
    End Get
    Set(ByVal value As Integer)
      If value = 0 Then
        _LinkForm = value
        If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
      ElseIf value <> _LinkForm Then
        _LinkForm = value
        If Not AccionesClick.Contains("M6LNK") Then AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
      End If
      HabilitarClick()
    End Set
  End Property
  Public Property Log As Boolean
    Get
      Return _Log
    End Get
    Set(ByVal value As Boolean)
      _Log = value
    End Set
  End Property
  ''' <summary>
  ''' Disabling dims tb and pb to half opacity and clears their tab stops.
  ''' </summary>
  Public Property M6Enabled As Boolean
    Get
      Return _M6Enabled
    End Get
    Set(ByVal value As Boolean)
      _M6Enabled = value
      tb.IsEnabled = _M6Enabled
      pb.IsEnabled = _M6Enabled
      tb.Opacity = IIf(_M6Enabled, 1, 0.5)
      pb.Opacity = IIf(_M6Enabled, 1, 0.5)
      HabilitarClick()
      tb.IsTabStop = _M6Enabled And _Editable
      pb.IsTabStop = _M6Enabled And _Editable
      btnCalendario.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
      btnFile.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
      tbkD.IsEnabled = _M6Enabled
      If value Then
        tb.IsReadOnly = False
      Else
        ' Multiline fields (Tamaño > 75) are re-enabled as read-only, so their text can still be
        ' scrolled and selected while editing is off.
        If Tamaño > 75 Then
          tb.IsEnabled = True
          tb.IsReadOnly = True
        End If
      End If
    End Set
  End Property
  ''' <summary>
  ''' The current value is first read in raw form under the old type: password text, numbers without
  ''' group separator, symbol or " %", and times with ":" turned into ".". Then the parsed parts are
  ''' reset and re-read. Finally the value goes back through Texto so it is reformatted under the
  ''' new mask.
  ''' </summary>
  Public Property Máscara As String
    Get
      Return _Máscara
    End Get
    Set(ByVal value As String)
      ' A "T" splits off a size, so "N2T10" sets Tamaño to 10 and keeps "N2" as the mask.
      Dim nTamaño As String = tb.Text, iPos As Integer = value.IndexOf("T"c)
      If iPos <> -1 Then
        Tamaño = CInt(value.Substring(iPos + 1))
        value = value.Substring(0, iPos)
      End If
      Select Case _MáscaraTipo
        Case "*"
          nTamaño = pb.Password
        Case "N"
          nTamaño = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
        Case "M"
          nTamaño = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" " & _MáscaraSímbolo, "")
        Case "%"
          nTamaño = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" %", "")
        Case "H", "K"
          nTamaño = tb.Text.Replace(":", ".")
      End Select
      _Máscara = value
      _MáscaraTipo = ""
      _MáscaraDecimales = 0
      _MáscaraSímbolo = ""
      _MáscaraEstructura = ""
      If value.Length >= 1 Then
        _MáscaraTipo = value.Substring(0, 1).ToUpper
        ' Hour, number, money and percent masks are right-aligned; all other masks are
        ' left-aligned.
        tb.TextAlignment = CInt(IIf("HNM%".IndexOf(_MáscaraTipo) = -1, TextAlignment.Left, TextAlignment.Right))
        If value.Length >= 2 Then
          Select Case _MáscaraTipo
            Case "C"
              _MáscaraEstructura = value.Substring(1)
            Case "@"
              _MáscaraLinkDB = value.Substring(1)
            Case Else
              ' The second character must be a digit here, or CInt raises; "N2" gives 2 decimals.
              _MáscaraDecimales = CInt(value.Substring(1, 1))
              If value.Length >= 3 Then _MáscaraSímbolo = value.Substring(2)
          End Select
        Else
          ' The password box, calendar button and file button are only switched on for
          ' one-character masks, and the buttons only in maintenance mode.
          Select Case _MáscaraTipo
            Case "*"
              tb.Visibility = Visibility.Collapsed
              pb.Visibility = Visibility.Visible
            Case "D", "G"
              If _InMantenimiento Then btnCalendario.Visibility = Visibility.Visible
            Case "\"
              If _InMantenimiento Then btnFile.Visibility = Visibility.Visible
          End Select
        End If
        If Not _InFormat Then Texto = nTamaño
      End If
    End Set
  End Property
  Public ReadOnly Property MáscaraDecimales As Integer
    Get
      Return _MáscaraDecimales
    End Get
  End Property
  Public ReadOnly Property MáscaraEstructura As String
    Get
      Return _MáscaraEstructura
    End Get
  End Property
  Public Property MáscaraLinkDB As String
    Get
      Return _MáscaraLinkDB
    End Get
    Set(ByVal value As String)
      _MáscaraLinkDB = value
    End Set
  End Property
  Public ReadOnly Property MáscaraSímbolo As String
    Get
      Return _MáscaraSímbolo
    End Get
  End Property
  Public ReadOnly Property MáscaraTipo As String
    Get
      Return _MáscaraTipo
    End Get
  End Property
  ''' <summary>
  ''' Stores the raw string and splits it on "·". For anything but the constructor's placeholder, it
  ''' applies the mask field and shows tbkD and its separator line only when a LinkDBDesc field is
  ''' given.
  ''' </summary>
  Public Property Params As String
    Get
      Return _Params
    End Get
    Set(ByVal value As String)
      _Params = value
      _AParams = value.Split("·"c)
      If value <> "m6Text····················" Then
        Máscara = AParams(eParámetros.Máscara)
        tbkD.Visibility = CByte(IIf(String.IsNullOrEmpty(AParams(eParámetros.LinkDBDesc)), Visibility.Collapsed, Visibility.Visible))
        line.Visibility = CByte(IIf(String.IsNullOrEmpty(AParams(eParámetros.LinkDBDesc)), Visibility.Collapsed, Visibility.Visible))
      End If
    End Set
  End Property
  Public Property Patrón As Boolean
    Get
      Return _Patrón
    End Get
    Set(ByVal value As Boolean)
      _Patrón = value
    End Set
  End Property
  ''' <summary>
  ''' The size is held as tb.MaxLength, and values of 0 or below are ignored. Above 128, with no
  ''' file button, btnLupa becomes the "Lupa" text-view button. Above 75 the field becomes
  ''' multiline: width measured for 50 characters, grid height 78, wrapping, a vertical scrollbar
  ''' and Enter accepted. Otherwise the width is measured for exactly value characters.
  ''' </summary>
  Public Property Tamaño As Integer
    Get
      Return tb.MaxLength
    End Get
    Set(ByVal value As Integer)
      If value > 0 Then
        If value > 128 And btnFile.Visibility <> Visibility.Visible Then
          btnLupa.Tag = "Lupa"
          btnLupa.Visibility = CByte(IIf(_InMantenimiento, Visibility.Visible, Visibility.Hidden))
        End If
        pb.MaxLength = value
        tb.MaxLength = value
        If value > 75 Then
          Dim nAncho = GetWidth(50)
          tb.AcceptsReturn = True
          tb.Width = nAncho
          pb.Width = nAncho
          grd.Height = 78
          tb.TextWrapping = TextWrapping.Wrap
          tb.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
          tb.AcceptsReturn = True
          If Not tb.IsEnabled Then
            tb.IsEnabled = True
            tb.IsReadOnly = True
          End If
        Else
          Dim nAncho = GetWidth(value)
          tb.AcceptsReturn = False
          pb.MaxLength = value
          tb.MaxLength = value
          tb.Width = nAncho
          pb.Width = nAncho
        End If
      End If
    End Set
  End Property
  ''' <summary>
  ''' Returns the stored form of the value rather than the displayed text. On any exception the "5",
  ''' "E" and "I" masks return "".
  ''' </summary>
  Public Property Texto As String
    Get
      Dim sTexto = tb.Text
      Select Case _MáscaraTipo
        ' "5" passes the text through Rutinas.MD5, and "E" through Rutinas.Encrypt with "m6Text".
        Case "5"
          Try
            sTexto = Rutinas.MD5(sTexto)
          Catch ex As Exception
            sTexto = ""
          End Try
        Case "E"
          Try
            sTexto = Rutinas.Encrypt(sTexto, "m6Text")
          Catch ex As Exception
            sTexto = ""
          End Try
        Case "I"
          Try
            sTexto = IPAddress.Parse(sTexto).ToString
          Catch ex As Exception
            sTexto = ""
          End Try
        Case "*"
          sTexto = pb.Password
        ' Numeric text is padded on the right: "12" with Tamaño 5 reads as "12000". Non-numeric
        ' text reads as "".
        Case "9"
          If IsNumeric(sTexto) Then
            sTexto = sTexto.Trim
            If sTexto.Length < Tamaño Then
              sTexto &= StrDup(Tamaño - sTexto.Length, "0")
            End If
          Else
            sTexto = ""
          End If
        ' Numeric text is zero-padded on the left by Format: "12" with Tamaño 5 reads as "00012".
        Case "0"
          If IsNumeric(sTexto) Then
            sTexto = Format(Val(sTexto), New String("0", Tamaño))
          Else
            sTexto = ""
          End If
        ' Non-blank text shorter than Tamaño is trimmed and padded on the right with zeros; blank
        ' text is returned unchanged.
        Case "Z"
          If sTexto.Trim.Length < Tamaño And Not String.IsNullOrEmpty(sTexto.Trim) Then
            sTexto = sTexto.Trim.PadRight(Tamaño, "0"c)
          End If
        ' Display formatting is removed for N, M and % ("1,234.50 €" becomes "1234.50"), and an
        ' empty field reads as "0".
        Case "N"
          If String.IsNullOrEmpty(sTexto) Then
            sTexto = "0"
          Else
            sTexto = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
          End If
        Case "M"
          If String.IsNullOrEmpty(sTexto) Then
            sTexto = "0"
          Else
            sTexto = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" " & _MáscaraSímbolo, "")
          End If
        Case "%"
          If String.IsNullOrEmpty(sTexto) Then
            sTexto = "0"
          Else
            sTexto = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" %", "")
          End If
      End Select
      Return sTexto
    End Get
    Set(ByVal value As String)
      Dim nTamaño As String = value.TrimEnd().TrimStart(), nAnterior = _Texto, bPatrón = False
      Select Case _MáscaraTipo
        Case "E"
          Try
            ' Incoming text is decrypted, because reading encrypts it again; a failed decrypt
            ' becomes "".
            nTamaño = Rutinas.Decrypt(nTamaño, "m6Text")
          Catch ex As Exception
            nTamaño = ""
          End Try
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "5"
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "I"
          Try
            ' Parses the untrimmed input, and an invalid address becomes "".
            nTamaño = IPAddress.Parse(value).ToString
          Catch ex As Exception
            nTamaño = ""
          End Try
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "9"
          If IsNumeric(value) Then
            nTamaño = value.Trim
            If nTamaño.Length < Tamaño Then
              nTamaño &= StrDup(Tamaño - nTamaño.Length, "0")
            End If
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "0"
          If IsNumeric(value) Then
            ' A number wider than Tamaño is rejected: Tamaño 3 with 12345 formats as "12345",
            ' which is 5 characters, so the field becomes "".
            nTamaño = Format(Val(value), New String("0", Tamaño))
            If nTamaño.Length > Tamaño Then
              nTamaño = ""
            End If
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "Z"
          If nTamaño.Trim.Length < Tamaño And Not String.IsNullOrEmpty(nTamaño.Trim) Then
            nTamaño = nTamaño.Trim.PadRight(Tamaño, "0"c)
          End If
        Case "N"
          ' A "." is treated as the decimal separator of the current culture, so "3.5" is read as
          ' 3.5 where the separator is a comma. The value is formatted with grouping. If its
          ' length without group separators exceeds Tamaño, it becomes zero: N2 with Tamaño 6
          ' turns "1234.5" into "1,234.50", which is 7 characters once ungrouped, so it becomes
          ' "0.00".
          value = value.Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
          If _MáscaraDecimales = 0 Then
            If IsNumeric(value) Then
              nTamaño = Format(CDec(value), "#,##0")
              If nTamaño.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Length > Tamaño Then
                nTamaño = Format(0, "#,##0")
              End If
            Else
              nTamaño = Format(0, "#,##0")
            End If
            ' nAnterior holds the read form, which has no grouping, so it is compared against "0"
            ' formatted with "#0".
            If _Patrón Then bPatrón = nTamaño = Format(0, "#,##0") And nAnterior <> Format(0, "#0")
          Else
            If IsNumeric(value) Then
              nTamaño = Format(CDec(value), "#,##0." & New String("0", _MáscaraDecimales))
              If nTamaño.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Length > Tamaño Then
                nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales))
              End If
            Else
              nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales))
            End If
            If _Patrón Then bPatrón = nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales)) And nAnterior <> Format(0, "#0." & New String("0", _MáscaraDecimales))
          End If
        Case "M"
          value = value.Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
          If _MáscaraDecimales = 0 Then
            If IsNumeric(value) Then
              nTamaño = Format(CDec(value), "#,##0 " & _MáscaraSímbolo)
              ' The space and the symbol are left out of the length check. Example: "M0€" with
              ' Tamaño 4 turns 12345 into "12,345 €", which is 7 characters ungrouped; minus 1 for
              ' the space and 1 for the symbol leaves 5, which is over 4, so it becomes "0 €".
              If nTamaño.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Length - 1 - _MáscaraSímbolo.Length > Tamaño Then
                nTamaño = Format(0, "#,##0 ") & _MáscaraSímbolo
              End If
            Else
              nTamaño = Format(0, "#,##0 " & _MáscaraSímbolo)
            End If
            If _Patrón Then bPatrón = nTamaño = Format(0, "#,##0 " & _MáscaraSímbolo) And nAnterior <> Format(0, "#0")
          Else
            If IsNumeric(value) Then
              nTamaño = Format(CDec(value), "#,##0." & New String("0", _MáscaraDecimales) & " " & _MáscaraSímbolo)
              If nTamaño.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Length - 1 - _MáscaraSímbolo.Length > Tamaño Then
                nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales) & " " & _MáscaraSímbolo)
              End If
            Else
              nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales) & " " & _MáscaraSímbolo)
            End If
            If _Patrón Then bPatrón = nTamaño = Format(0, "#,##0." & New String("0", _MáscaraDecimales) & " " & _MáscaraSímbolo) And nAnterior <> Format(0, "#0." & New String("0", _MáscaraDecimales))
          End If
        Case "C"
          If Len(_MáscaraEstructura) >= Len(value) Then
            ' Each "." is expanded into enough zeros to reach the structure length. A structure of
            ' length 6 turns "12.5" into "120005". Input longer than the structure is kept as
            ' trimmed.
            nTamaño = value.Replace(".", New String("0", Len(_MáscaraEstructura) - Len(value) + 1))
          End If
        Case "D"
          ' Dates before 1950 are rejected to "" like non-dates; D uses Short Date and G uses
          ' General Date.
          If IsDate(value) Then
            If Year(value) >= 1950 Then
              nTamaño = Format(value, "Short Date")
            Else
              nTamaño = ""
            End If
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "G"
          If IsDate(value) Then
            If Year(value) >= 1950 Then
              nTamaño = Format(value, "General Date")
            Else
              nTamaño = ""
            End If
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "H"
          If IsDate(value) Then
            nTamaño = Format(value, "Short Time")
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "K"
          ' "8.30" becomes "8:30", which is kept only if IsHoras accepts it.
          value = value.Replace(".", ":")
          If IsHoras(value) Then
            nTamaño = value
          Else
            nTamaño = ""
          End If
          If _Patrón Then bPatrón = String.IsNullOrEmpty(nTamaño) And Not String.IsNullOrEmpty(nAnterior)
        Case "%"
          value = value.Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
          If IsNumeric(value) Then
            nTamaño = Format(CDec(value), "#,##0.00") & " %"
            ' The 2 characters of " %" are left out of the length check against Tamaño.
            If nTamaño.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Length - 2 > Tamaño Then
              nTamaño = Format(0, "#,##0.00") & " %"
            End If
          Else
            nTamaño = Format(0, "#,##0.00") & " %"
          End If
          If _Patrón Then bPatrón = nTamaño = Format(0, "#,##0.00") & " %" And nAnterior <> Format(0, "#0.00") & " %"
        Case Else
          ' Unmasked text is cut to Tamaño characters; a Tamaño of 0 means no limit.
          If nTamaño.Length > Tamaño And Tamaño <> 0 Then nTamaño = nTamaño.Substring(0, Tamaño)
      End Select
      Select Case _MáscaraTipo
        Case "*"
          ' For passwords the raw input is compared with the current password. With _Patrón set,
          ' an empty input also forces the write and the event.
          If pb.Password <> value Or (_Patrón And String.IsNullOrEmpty(value)) Then
            pb.Password = nTamaño
            _DataModificado = True
            RaiseEvent m6Text_Changed(Me)
            _EventPdte = False
          End If
        Case Else
          ' With _Patrón set, tb is rewritten even if the text is the same. The event fires only
          ' when the read form differs from the previous value or bPatrón is true, and _Texto is
          ' updated in that case.
          If tb.Text <> nTamaño Or _Patrón Then
            _InFormat = True
            tb.Text = nTamaño
            If Texto <> nAnterior Or bPatrón Then
              _DataModificado = True
              _Texto = Texto
              RaiseEvent m6Text_Changed(Me)
            End If
            _InFormat = False
            _EventPdte = False
          End If
      End Select
    End Set
  End Property
  ''' <summary>
  ''' Writing False falls back to the Código flag instead of clearing.
  ''' </summary>
  Public Property VarSet As Boolean
    Get
      Return _VarSet
    End Get
    Set(ByVal value As Boolean)
      If value Then
        _VarSet = True
      Else
        _VarSet = _Código
      End If
    End Set
  End Property
  ''' <summary>
  ''' The first column is shown and the second is the value, so a bound table needs at least two
  ''' columns. Nothing unbinds the lookup and clears its buttons, except during AsignarText.
  ''' </summary>
  Public Property TableDesc As DataTable
    Get
      Return _TableDesc
    End Get
    Set(ByVal value As DataTable)
      _TableDesc = value
      If IsNothing(_TableDesc) Then
        If Not _AsignandoDesc Then tbkD.Buttons.Clear()
        tbkD.DisplayMember = ""
        tbkD.ValueMember = ""
        tbkD.ItemsSource = Nothing
      Else
        tbkD.DisplayMember = _TableDesc.Columns(0).ColumnName
        tbkD.ValueMember = _TableDesc.Columns(1).ColumnName
        tbkD.ItemsSource = _TableDesc.DefaultView
      End If
    End Set
  End Property
  Public Property TV As Boolean
    Get
      Return _TV
    End Get
    Set(ByVal value As Boolean)
      _TV = value
    End Set
  End Property
  ''' <summary>
  ''' If the field already has focus, this only reselects, and multiline fields are not selected. On
  ''' first entry it snapshots _Texto, sets _InFocus and raises m6Text_GotFocus. For right-aligned
  ''' masks it strips formatting for editing, so "1,234.50" becomes "1234.50" and "8:30" becomes
  ''' "8.30". A non-editable field only selects.
  ''' </summary>
  Private Sub _GotKeyboardFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _
    tb.GotKeyboardFocus, pb.GotKeyboardFocus
    If _Editable Then
      If _InFocus Then
        If _MáscaraTipo = "*" Then
          pb.SelectAll()
        Else
          If Tamaño <= 75 Then tb.SelectAll()
        End If
      Else
        _Texto = Texto
        _InFocus = True
        Select Case _MáscaraTipo
          Case "*"
            pb.SelectAll()
          Case "D", "G"
            If Tamaño <= 75 Then
              tb.SelectAll()
            End If
          Case Else
            If tb.TextAlignment = TextAlignment.Right Then
              _InFormat = True
              Select Case _MáscaraTipo
                Case "H", "K"
                  tb.Text = tb.Text.Replace(":", ".")
                Case "N"
                  tb.Text = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                Case "M"
                  tb.Text = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" " & _MáscaraSímbolo, "")
                Case "%"
                  tb.Text = tb.Text.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(" %", "")
              End Select
              _InFormat = False
            End If
            If Not _Down And Tamaño <= 75 Then tb.SelectAll()
        End Select
        RaiseEvent m6Text_GotFocus(Me)
      End If
    Else
      Select Case _MáscaraTipo
        Case "*"
          pb.SelectAll()
        Case "D", "G"
          tb.SelectAll()
        Case Else
          If Tamaño <= 75 Then tb.SelectAll()
      End Select
    End If
  End Sub
  ''' <summary>
  ''' Date masks hide the calendar. With a pending edit, the raw editor text goes back through Texto
  ''' to be reformatted, and m6Text_Changed is raised if the result differs from the entry snapshot.
  ''' Without one, the value is reformatted and most masks restore the snapshot. tb_KeyDown also
  ''' calls this directly with e = Nothing. That happens only with _DefTPV set, so e.NewFocus is
  ''' never read on that path.
  ''' </summary>
  Private Sub _LostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles _
    tb.LostKeyboardFocus, pb.LostKeyboardFocus
    If _InFocus Then
      Select Case _MáscaraTipo
        Case "D", "G"
          HideCalendar()
      End Select
      _InFocus = False
    End If
    If _EventPdte Then
      _InFormat = True
      Select Case _MáscaraTipo
        Case "*"
          Texto = pb.Password
        Case "E"
          Texto = Rutinas.Encrypt(tb.Text, "m6Text")
        ' Time shorthand: "8" becomes "8:00", "830" becomes "8:30", "0830" becomes "08:30", and
        ' "8.30" becomes "8:30".
        Case "H", "K"
          Dim sTmp = tb.Text.Trim
          If sTmp.Contains(".") Then
            Texto = sTmp.Replace(".", ":")
          ElseIf sTmp.Length < 3 Then
            Texto = sTmp & ":00"
          ElseIf sTmp.Length = 3 Then
            Texto = sTmp.Substring(0, 1) & ":" & sTmp.Substring(1, 2)
          ElseIf sTmp.Length = 4 Then
            Texto = sTmp.Substring(0, 2) & ":" & sTmp.Substring(2, 2)
          Else
            Texto = sTmp
          End If
        Case Else
          Texto = tb.Text
      End Select
      _InFormat = False
      If Texto <> _Texto Then
        _Texto = Texto
        RaiseEvent m6Text_Changed(Me)
      End If
      _EventPdte = False
    Else
      _InFormat = True
      Select Case _MáscaraTipo
        Case "*"
          If Texto <> pb.Password Then Texto = pb.Password
        Case "E"
          ' Encrypts so that the Texto setter's decrypt gives back the typed text.
          Texto = Rutinas.Encrypt(tb.Text, "m6Text")
        Case "H", "K"
          Dim sTmp = tb.Text.Trim
          If sTmp.Contains(".") Then
            Texto = sTmp.Replace(".", ":")
          ElseIf sTmp.Length < 3 Then
            Texto = sTmp & ":00"
          ElseIf sTmp.Length = 3 Then
            Texto = sTmp.Substring(0, 1) & ":" & sTmp.Substring(1, 2)
          ElseIf sTmp.Length = 4 Then
            Texto = sTmp.Substring(0, 2) & ":" & sTmp.Substring(2, 2)
          Else
            Texto = sTmp
          End If
        Case "5"
        Case Else
          Texto = _Texto
      End Select
      _InFormat = False
    End If
    If _DefTPV Then
      tb.Text = ""
    ElseIf _TV And Not IsNothing(e.NewFocus) Then
      CloseTabTip()
    End If
  End Sub
  ''' <summary>
  ''' The "Lupa" tag only asks the host to show the text. The "Busca" tag strips the trailing "."
  ''' that SelectAll may have added to a pattern C field, refocuses tb and raises m6Text_Click. Any
  ''' other tag does nothing.
  ''' </summary>
  Private Sub btnLupa_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnLupa.Click
    Select Case CStr(btnLupa.Tag)
      Case "Lupa"
        RaiseEvent m6Text_ShowText(Me)
        Exit Sub
      Case "Busca"
      Case Else
        Exit Sub
    End Select
    If _Patrón And _MáscaraTipo = "C" And tb.Text.EndsWith(".") Then tb.Text = tb.Text.Replace(".", "")
    If tb.IsTabStop Then tb.Focus()
    RaiseEvent m6Text_Click(Me)
  End Sub
  ''' <summary>
  ''' Toggles the calendar. The host shows it on m6Text_ShowCalendar and hides it on
  ''' m6Text_HideCalendar.
  ''' </summary>
  Private Sub btnCalendario_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCalendario.Click
    tb.Focus()
    If _ShowCalendar Then
      HideCalendar()
    Else
      RaiseEvent m6Text_ShowCalendar(Me)
      _ShowCalendar = True
    End If
  End Sub
  ''' <summary>
  ''' The chosen path goes into tb, and cancelling the dialog clears the field.
  ''' </summary>
  Private Sub btnFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnFile.Click
    tb.Focus()
    Dim f As New OpenFileDialog() With {.Filter = "Todos |*.*", .FilterIndex = 1}
    If f.ShowDialog = True Then
      tb.Text = f.FileName
    Else
      tb.Text = ""
    End If
  End Sub
  ''' <summary>
  ''' A label click moves focus into the editor and, with _TV set, opens the osk.exe process.
  ''' </summary>
  Private Sub lbl_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonDown
    If _MáscaraTipo = "*" Then
      pb.Focus()
    Else
      tb.Focus()
    End If
    If _TV Then OpenTabTip()
  End Sub
  ''' <summary>
  ''' The calendar button follows tb's enabled state, combined with Editable and InMantenimiento.
  ''' </summary>
  Private Sub tb_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles tb.IsEnabledChanged
    If e.NewValue Then
      btnCalendario.IsEnabled = _Editable And _InMantenimiento
    Else
      btnCalendario.IsEnabled = False
    End If
  End Sub
  ''' <summary>
  ''' When editable, F5 acts as the search button, or opens the calendar if that button is visible
  ''' and enabled. With _DefTPV set, Tab is swallowed, focus loss is run by hand, and focus moves to
  ''' the control itself. When not editable, function and navigation keys pass through, Tab moves to
  ''' the lookup editor, and all other keys are swallowed.
  ''' </summary>
  Private Sub tb_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tb.KeyDown
    If _Editable Then
      Select Case e.Key
        Case Key.F5
          If btnLupa.Visibility = Visibility.Visible Then
            RaiseEvent m6Text_Click(Me)
            e.Handled = True
          ElseIf btnCalendario.Visibility = Visibility.Visible And btnCalendario.IsEnabled Then
            RaiseEvent m6Text_ShowCalendar(Me)
            _ShowCalendar = True
          End If
        Case Key.Tab
          If _DefTPV Then
            e.Handled = True
            If _InFocus Then
              _LostKeyboardFocus(Me, Nothing)
              Me.Focus()
            End If
          End If
      End Select
    Else
      Select Case e.Key
        Case Key.Enter, Key.Escape, Key.Up, Key.Down, Key.F1, Key.F2, Key.F3, Key.F4, Key.F5, Key.F10, Key.F11, Key.F12
          'nada
        Case Key.Tab
          tbkD.SelectAll()
          tbkD.Focus()
          e.Handled = True
        Case Else
          e.Handled = True
      End Select
    End If
  End Sub
  ''' <summary>
  ''' With no table bound, the popup closes at once; otherwise the grid's columns are sized to fit.
  ''' The popup element must be a GridControl with a TableView.
  ''' </summary>
  Private Sub tbkD_PopupOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbkD.PopupOpened
    Dim gctrl = CType(CType(sender, DevExpress.Xpf.Grid.LookUp.LookUpEdit).PopupElement, GridControl)
    If IsNothing(_TableDesc) Then
      tbkD.ClosePopup()
    Else
      CType(gctrl.View, TableView).BestFitColumns()
    End If
  End Sub
  ''' <summary>
  ''' A handler of m6Text_DescChanged can set TableDesc before PopupOpened checks it. The popup is
  ''' cancelled when the lookup buttons are hidden.
  ''' </summary>
  Private Sub tbkD_PopupOpening(ByVal sender As Object, ByVal e As OpenPopupEventArgs) Handles tbkD.PopupOpening
    If tbkD.ShowEditorButtons Then
      Me.Focus()
      RaiseEvent m6Text_DescChanged(Me, AParams(eParámetros.LinkDBDesc))
    Else
      e.Cancel = True
    End If
  End Sub
  ''' <summary>
  ''' Copies the chosen lookup value into tb when it differs ignoring case and spaces, and updates
  ''' the _Texto snapshot to match.
  ''' </summary>
  Private Sub tbkD_SelectedIndexChanged(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbkD.SelectedIndexChanged
    If Not _AsignandoDesc Then
      If Not IsNothing(tbkD.EditValue) Then
        If tb.Text.Trim.ToUpper <> CStr(tbkD.EditValue).Trim.ToUpper Then
          tb.Text = CStr(tbkD.EditValue)
          _Texto = tb.Text
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Outside maintenance, Enter and Escape are forwarded to the host; in _DefTPV mode they are
  ''' forwarded as Tab. Space, Delete and Backspace are blocked when not editable. Up and Down are
  ''' forwarded for single-line fields. After forwarding an arrow with DataRW set, or any forwarded
  ''' key in _DefTPV mode, focus entry is re-run or tb is refocused.
  ''' </summary>
  Private Sub txt_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tb.PreviewKeyDown
    Dim bKeyR = False, nKey = e.Key
    Select Case e.Key
      Case Key.Enter, Key.Escape
        If Not _InMantenimiento Then
          bKeyR = True
        ElseIf _DefTPV Then
          nKey = Key.Tab
          bKeyR = True
        End If
      Case Key.Space, Key.Delete, Key.Back
        e.Handled = Not _Editable
      Case Key.Up, Key.Down
        If tb.TextWrapping <> TextWrapping.Wrap Then
          bKeyR = True
        End If
    End Select
    If bKeyR Then
      e.Handled = True
      RaiseEvent m6Text_KeyDown(Me, nKey)
      If Not IsNothing(_DataRW) And (e.Key = Key.Down Or e.Key = Key.Up) Or _DefTPV Then
        If tb.IsKeyboardFocused Then
          _GotKeyboardFocus(tb, Nothing)
        Else
          tb.Focus()
        End If
      End If
    End If
  End Sub
  Private Sub txt_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _
    tb.PreviewMouseRightButtonDown
    _Down = True
  End Sub
  ''' <summary>
  ''' Code-driven changes (_InFormat) are ignored. A user edit clears the lookup text when a
  ''' description link exists. A LightGray editor background counts as focused. Unfocused changes
  ''' raise m6Text_Changed at once; focused changes are deferred through _EventPdte.
  ''' </summary>
  Private Sub txt_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tb.TextChanged, pb.PasswordChanged
    If Not _InFormat Then
      If Not String.IsNullOrEmpty(AParams(eParámetros.LinkDBDesc)) Then tbkD.Text = ""
      If Not IsNothing(CType(sender, Windows.Controls.Control).Background) AndAlso CType(sender, Windows.Controls.Control).Background.Equals(System.Windows.Media.Brushes.LightGray) Then _InFocus = True
      If Not _InFocus Then
        _DataModificado = True
        RaiseEvent m6Text_Changed(Me)
      End If
      _DataModificado = True
      _EventPdte = _InFocus
    End If
  End Sub
  ''' <summary>
  ''' Paste and Cut are swallowed when the field is not editable.
  ''' </summary>
  Private Sub PreviewExecuted(sender As Object, e As ExecutedRoutedEventArgs)
    If e.Command.Equals(ApplicationCommands.Paste) Or e.Command.Equals(ApplicationCommands.Cut) Then
      e.Handled = Not _Editable
    End If
  End Sub
  ''' <summary>
  ''' The flag brackets both the unbinding and the text write, so neither triggers its side effects.
  ''' </summary>
  Private Sub AsignarText(ByVal sDesc As String)
    _AsignandoDesc = True
    If Not IsNothing(_TableDesc) Then TableDesc = Nothing
    tbkD.Text = sDesc
    _AsignandoDesc = False
  End Sub
  ''' <summary>
  ''' The process is killed only while it is still running, and only then is the reference dropped.
  ''' </summary>
  Private Sub CloseTabTip()
    If Not IsNothing(_TabInProcess) Then
      If Not _TabInProcess.HasExited Then
        _TabInProcess.Kill()
        _TabInProcess = Nothing
      End If
    End If
  End Sub
  ''' <summary>
  ''' Measures tb holding n copies of "H" (below 10) or "X", then restores its visibility, text and
  ''' _InFormat. The flag keeps the sample text from counting as an edit. n = 0 returns 0.
  ''' </summary>
  Private Function GetWidth(ByVal n As Integer) As Double
    Dim nAncho = 0.0, vVis = tb.Visibility, sTexto = tb.Text, iInFormat = _InFormat
    _InFormat = True
    If n <> 0 Then
      tb.Visibility = Visibility.Visible
      If n < 10 Then
        tb.Text = New String("H", n)
      Else
        tb.Text = New String("X", n)
      End If
      tb.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
      nAncho = tb.DesiredSize.Width
    End If
    tb.Visibility = vVis
    tb.Text = sTexto
    _InFormat = iInFormat
    Return nAncho
  End Function
  ''' <summary>
  ''' Any click action makes btnLupa the search button, hidden outside maintenance. With no actions,
  ''' only a "Busca" button is collapsed, and a "Lupa" button is left as it is.
  ''' </summary>
  Public Sub HabilitarClick()
    If AccionesClick.Count > 0 Then
      btnLupa.Tag = "Busca"
      btnLupa.Visibility = CByte(IIf(_InMantenimiento, Visibility.Visible, Visibility.Hidden))
    ElseIf CStr(btnLupa.Tag) = "Busca" Then
      btnLupa.Visibility = Visibility.Collapsed
    End If
  End Sub
  Public Sub HideCalendar()
    RaiseEvent m6Text_HideCalendar(Me)
    _ShowCalendar = False
  End Sub
  ''' <summary>
  ''' Needs a ":" with numeric hour and minute parts and minutes from 0 to 59. The hour is not
  ''' bounded, so "25:30" passes and "8:75" fails. Text after a second ":" is ignored.
  ''' </summary>
  Private Shared Function IsHoras(ByVal s As String) As Boolean
    Dim bResultado As Boolean
    If s.Contains(":") Then
      bResultado = IsNumeric(s.Split(":"c)(0)) And IsNumeric(s.Split(":"c)(1))
    Else
      bResultado = False
    End If
    If bResultado Then
      bResultado = Val(s.Split(":"c)(1)) >= 0 And Val(s.Split(":"c)(1)) < 60
    End If
    Return bResultado
  End Function
  Private Sub OpenTabTip()
    If IsNothing(_TabInProcess) Then
      _TabInProcess = Process.Start("osk.exe")
    Else
      _TabInProcess.Start()
    End If
  End Sub
  ''' <summary>
  ''' For an incomplete pattern C field without a ".", this appends "." and puts the caret at the
  ''' end, so further digits follow the dot that the Texto setter expands to zeros. A structure of
  ''' length 6 turns "12" into "12.". Otherwise it selects all unless _Down is set. A password box
  ''' already focused is left alone.
  ''' </summary>
  Public Sub SelectAll()
    Select Case _MáscaraTipo
      Case "*"
        If Not pb.IsFocused Then
          pb.Focus()
          pb.SelectAll()
        End If
      Case Else
        If tb.IsFocused Then
          If _Patrón And _MáscaraTipo = "C" And tb.Text.Length < _MáscaraEstructura.Length And Not tb.Text.Contains(".") And tb.Text.Trim.Length > 0 Then
            tb.Text &= "."
            tb.Select(tb.Text.Length, 0)
          ElseIf Not _Down Then
            tb.SelectAll()
          End If
        Else
          If _Patrón And _MáscaraTipo = "C" And tb.Text.Length < _MáscaraEstructura.Length And Not tb.Text.Contains(".") And tb.Text.Trim.Length > 0 Then
            tb.Focus()
            tb.Text &= "."
            tb.Select(tb.Text.Length, 0)
          Else
            tb.Focus()
            If Not _Down Then tb.SelectAll()
          End If
        End If
    End Select
  End Sub
  ''' <summary>
  ''' Applies the same Rutinas.ColorFrom colour to the label and both editors.
  ''' </summary>
  Public Sub SetColor(ByVal sColor As String)
    lbl.Foreground = New SolidColorBrush(Rutinas.ColorFrom(sColor))
    tb.Foreground = New SolidColorBrush(Rutinas.ColorFrom(sColor))
    pb.Foreground = New SolidColorBrush(Rutinas.ColorFrom(sColor))
  End Sub
  ''' <summary>
  ''' Only refreshes the search button state.
  ''' </summary>
  Public Sub Show()
    HabilitarClick()
  End Sub
End Class
