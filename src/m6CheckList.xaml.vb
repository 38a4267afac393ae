' Shows a caption (lbl), a selector (cb), a search button (btnLupa) and a tooltip button (btnTT),
' and fills cb from a DataTable assigned to Elementos. Mostrar turns each row into an m6Dato,
' using column 0 as the code, column 1 as the second value and column 2 as the selection flag,
' then raises m6CheckList_Changed once. _InFormat is set around these rewrites so that cb's
' SelectionChanged does not raise the event for each step. Whether cb is enabled depends on
' Editable, M6Enabled and InMantenimiento together. btnLupa's visibility follows whether
' AccionesClick holds any entry, and LinkForm adds or removes the "M6LNK" entry there.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class m6CheckList
  Inherits UserControl

  ''' <summary>
  ''' Positions inside the "·"-separated Params string; the default AParams indexer reads the
  ''' trimmed piece at one of these positions.
  ''' </summary>
  Public Enum eParámetros
    Control = 0
    MultiSelección = 1
    LinkDBSel = 2
    LinkDBUpd = 3
  End Enum

    Public Event m6CheckList_Click(sender As Object)
    Public Event m6CheckList_Changed(sender As Object)
    Public Event m6CheckList_KeyDown(sender As UserControl, key As Key)

    ''' <summary>
    ''' Keyed collections; HabilitarClick checks only the count of AccionesClick, and LinkForm keeps
    ''' its "M6LNK" key.
    ''' </summary>
    Public AccionesClick As Collection = New Collection
    Public AccionesChanged As Collection = New Collection
    Public AccionesValidating As Collection = New Collection

    ''' <summary>
    ''' True while the control itself rewrites cb's items or selection, so that Change stays silent
    ''' during those rewrites.
    ''' </summary>
    Private _InFormat As Boolean
    Private _AParams() As String
    Private _Código As Boolean
    Private _Defecto As String
    Private _Editable As Boolean
    Private _Elementos As DataTable
    Private _InMantenimiento As Boolean
    Private _LinkDB As String
    Private _LinkForm As Integer
    Private _Log As Boolean
    Private _M6Enabled As Boolean
    Private _Params As String
    Private _Tamaño As Integer
    ''' <summary>
    ''' Keeps "|" until the parameterless Mostrar stores the value shown before a reload.
    ''' </summary>
    Private _ValueOld As String = "|"
    Private _VarSet As Boolean

    Public ReadOnly Property Ancho As Double
        Get
            ' A control that is not Visible reports width 0.
            If Visibility = Visibility.Visible Then
                lbl.UpdateLayout()
                ' Label width plus btnLupa's width when that button is visible, or cb's width if
                ' larger; for example, label 80 and button 20 against cb 90 gives 100.
                ' UpdateLayout refreshes ActualWidth first.
                Return Math.Max(lbl.ActualWidth + CDbl(IIf(btnLupa.Visibility = Visibility.Visible, btnLupa.Width, 0)), cb.Width)
            Else
                Return 0
            End If

        End Get
    End Property

    Default Public ReadOnly Property AParams(Indice As eParámetros) As String
        Get
            Dim sReturn As String = ""
            ' Yields "" when Params was never split or the index is past the last piece, instead
            ' of failing.
            If Not IsNothing(_AParams) AndAlso _AParams.GetLength(0) > Indice Then
                sReturn = _AParams(Indice).Trim
            End If
            Return sReturn
        End Get
    End Property

    Public Property Código As Boolean
        Get
            Return _Código
        End Get
        Set(ByVal Value As Boolean)
            _Código = Value
        End Set
    End Property

    Public Property Defecto As String
        Get
            Return _Defecto
        End Get
        Set(ByVal Value As String)
            _Defecto = Value
        End Set
    End Property

    Public Property Descripción As String
        Get
            If String.IsNullOrEmpty(lbl.Content.ToString) Then
                Return ""
            Else
                Return lbl.Content.ToString
            End If
        End Get
        Set(value As String)
            lbl.Content = value
        End Set
    End Property

    Public Property Editable As Boolean
        Get
            Return _Editable
        End Get
        Set(ByVal Value As Boolean)
            _Editable = Value
            ' Tab stop ignores InMantenimiento, while enabling needs all three flags.
            cb.IsTabStop = _M6Enabled And _Editable
            cb.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
            lbl.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
        End Set
    End Property

    Public Property Elementos As DataTable
        Get
            Return _Elementos
        End Get
        Set(Value As DataTable)

            ' With no previous table or no selection, the reload uses the row flags; otherwise the
            ' selected m6Dato is kept so that Mostrar(ud) can reselect the row with the same code.
            If IsNothing(_Elementos) Then
                _Elementos = Value
                Mostrar()
            Else
                If IsNothing(cb.SelectedItem) Then
                    _Elementos = Value
                    Mostrar()
                Else
                    Dim ud As m6Dato = cb.SelectedItem
                    _Elementos = Value
                    Mostrar(ud)
                End If
            End If
        End Set
    End Property

    Public Property InMantenimiento As Boolean
        Get
            Return _InMantenimiento
        End Get
        Set(ByVal Value As Boolean)
            _InMantenimiento = Value
            ' Same rule as in Editable, but lbl's enabled state is left as it was.
            cb.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
        End Set
    End Property

    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal Value As String)
            _LinkDB = Value
        End Set
    End Property

    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            ' Zero removes "M6LNK"; a new nonzero value adds it once; repeating the current value
            ' changes nothing. HabilitarClick then updates btnLupa.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                If value = _LinkForm Then
                Else
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                    End If
                End If
            End If
            HabilitarClick()
        End Set
    End Property

    Public Property Log As Boolean
        Get
            Return _Log
        End Get
        Set(ByVal Value As Boolean)
            _Log = Value
        End Set
    End Property

    Public Property M6Enabled As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(ByVal Value As Boolean)
            _M6Enabled = Value
            cb.IsEnabled = _Editable And _M6Enabled And _InMantenimiento
            ' Dims cb to half opacity while disabled.
            cb.Opacity = IIf(_M6Enabled, 1, 0.5)
            HabilitarClick()
            cb.IsTabStop = _M6Enabled And _Editable
        End Set
    End Property

    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal Value As String)
            _Params = Value
            ' AParams indexes the pieces from this split.
            _AParams = Value.Split("·")
        End Set
    End Property

    Public Property Tamaño As Integer
        Get
            Return _Tamaño
        End Get
        Set(ByVal Value As Integer)
            _Tamaño = Value
            ' GetWidth measures Value copies of "X"; a size of 0 sets cb's width to 0.
            Dim anchoCalc As Double = GetWidth(Value)
            cb.Width = anchoCalc
        End Set
    End Property

    Public Property Value As String
        Get
            ' The selected m6Dato's Código, or "" with no selection.
            If IsNothing(cb.SelectedItem) Then
                Return ""
            Else
                Dim sm6c As m6Dato = cb.SelectedItem
                Return sm6c.Código
            End If
        End Get
        Set(ByVal Value As String)
            ' Selects the first item whose Código matches; with no match the selection stays. This
            ' raises m6CheckList_Changed because _InFormat is false here.
            For Each d As m6Dato In cb.Items
                If d.Código = Value Then
                    cb.SelectedItem = d
                    Exit Property
                End If
            Next
        End Set
    End Property

    Public Property ValueOld As String
        Get
            Return _ValueOld
        End Get
        Set(value As String)
            _ValueOld = value
        End Set
    End Property

    Public Property VarSet As Boolean
        Get
            Return _VarSet
        End Get
        Set(value As Boolean)
            ' Setting False falls back to Código, so VarSet stays True whenever Código is True.
            If value Then
                _VarSet = True
            Else
                _VarSet = _Código
            End If
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' A null or empty value leaves the previous tooltip and visibility in place.
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        _InFormat = False
        _Código = False
        _Defecto = ""
        _Editable = True
        _Elementos = Nothing
        _InMantenimiento = True
        _LinkDB = ""
        _LinkForm = 0
        _Log = False
        _M6Enabled = True
        _VarSet = False

        InitializeComponent()

        ' Params must be set before anything reads AParams; its many separators leave a piece at
        ' every eParámetros position.
        Params = "m6CheckList····················"
        Tamaño = 0

    End Sub

    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        ' Moves focus to cb, as does a click on lbl.
        cb.Focus()

    End Sub

    Private Sub btnLupa_Click(sender As Object, e As RoutedEventArgs) Handles btnLupa.Click
        Dim sType As String = btnLupa.Tag
        ' Acts only when HabilitarClick has tagged the button "Busca".
        Select Case sType
            Case "Busca"
                cb.Focus()
                RaiseEvent m6CheckList_Click(Me)
        End Select
    End Sub

    Private Sub cb_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles cb.PreviewKeyDown
        Dim B As Boolean = False
        Dim pressedKey As Key = e.Key
        Select Case e.Key
            ' Back and Delete are marked handled and so never reach cb.
            Case Windows.Input.Key.Back
                e.Handled = True
            Case Windows.Input.Key.Delete
                e.Handled = True
            Case Windows.Input.Key.Space
                e.Handled = True
                ' Space opens or closes the drop-down instead of its default handling.
                cb.IsDropDownOpen = Not cb.IsDropDownOpen
            ' Up and Down are left unhandled and keep cb's own handling.
            Case Windows.Input.Key.Up
            Case Windows.Input.Key.Down

        End Select

        If B Then
            e.Handled = True
            RaiseEvent m6CheckList_KeyDown(Me, pressedKey)
        End If
    End Sub

    Private Sub cb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb.SelectionChanged
        Change()
    End Sub

    Private Sub lbl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonDown
        cb.Focus()

    End Sub

    Private Sub PreviewExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        If e.Command.Equals(ApplicationCommands.Paste) Or e.Command.Equals(ApplicationCommands.Cut) Then
            ' Cut and Paste are cancelled when the control is not editable.
            e.Handled = Not _Editable
        End If
    End Sub

    Private Sub Change()
        If Not _InFormat Then
            RaiseEvent m6CheckList_Changed(Me)
        End If
    End Sub

    Public Sub ClearSel()
        ' Clears the selection without raising m6CheckList_Changed.
        _InFormat = True
        cb.SelectedItem = Nothing
        _InFormat = False
    End Sub

    Private Function GetWidth(ByVal n As Integer) As Double
        Dim anchoCalc As Double = 0
        ' Saves tb's visibility and text, measures n "X" characters at unbounded size, then
        ' restores both. For example, n = 5 measures "XXXXX".
        Dim oldVisibility As Visibility = tb.Visibility
        Dim oldText As String = tb.Text

        _InFormat = True
        If n <> 0 Then

            tb.Visibility = Windows.Visibility.Visible
            tb.Text = New String("X", n)
            tb.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            anchoCalc = tb.DesiredSize.Width

        End If

        tb.Visibility = oldVisibility
        tb.Text = oldText
        _InFormat = False

        Return anchoCalc

    End Function

    Public Sub HabilitarClick()
        If AccionesClick.Count > 0 Then
            ' With actions, the button is visible only in maintenance and hidden otherwise.
            btnLupa.Tag = "Busca"
            btnLupa.Visibility = IIf(_InMantenimiento, Visibility.Visible, Visibility.Hidden)
        Else
            Dim s As String = btnLupa.Tag
            ' With no actions, only a button tagged "Busca" is hidden, so other uses of btnLupa
            ' are left as they are.
            If s = "Busca" Then
                btnLupa.Visibility = Visibility.Hidden
            End If
        End If
    End Sub

    Private Sub Mostrar()
        ' Stores the pre-reload value before the items are cleared; Mostrar(ud) does not update
        ' _ValueOld.
        _ValueOld = Value

        _InFormat = True
        cb.Items.Clear()
        If Not IsNothing(_Elementos) Then
            For Each dr As DataRow In _Elementos.Rows
                Dim ud As New m6Dato(dr(0), dr(1))
                cb.Items.Add(ud)
                ' Each flagged row overwrites the selection, so the last flagged row wins.
                If dr(2) Then cb.SelectedItem = ud
            Next

            If IsNothing(cb.SelectedItem) Then
                ' With no flagged row the first item is chosen. An empty table leaves no
                ' selection, so Value is "".
                If cb.Items.Count > 0 Then cb.SelectedIndex = 0
            End If
        End If
        _InFormat = False

        ' Raised once after the rebuild, whatever the number of rows.
        Change()
    End Sub

    Private Sub Mostrar(ud As m6Dato)
        Dim UD0 As m6Dato = Nothing
        _InFormat = True
        cb.Items.Clear()
        If Not IsNothing(_Elementos) Then
            For Each dr As DataRow In _Elementos.Rows
                Dim ud1 As New m6Dato(dr(0), dr(1))
                cb.Items.Add(ud1)
                If dr(2) Then
                    UD0 = ud1
                End If
                ' The code compares as text, and a match beats any flagged row. For example, with
                ' previous code "B" and rows A (flagged), B and C, B is selected; if B is absent,
                ' A is selected.
                If CStr(dr(0)) = ud.Código Then cb.SelectedItem = ud1
            Next
            If IsNothing(cb.SelectedItem) Then
                If Not IsNothing(UD0) Then
                    cb.SelectedItem = UD0
                End If

                ' Falls back to the first item when neither a match nor a flag exists.
                If IsNothing(cb.SelectedItem) Then
                    If cb.Items.Count > 0 Then cb.SelectedIndex = 0
                End If
            End If
        End If
        _InFormat = False

        Change()
    End Sub

    Public Sub Show()
        ' Only refreshes btnLupa from the current actions.
        HabilitarClick()

    End Sub

End Class
