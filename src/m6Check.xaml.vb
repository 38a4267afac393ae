' A WPF user control that wraps a check box (chk) with a caption label, a lookup button (btnLupa)
' and a tooltip button (btnTT). _Editable and _M6Enabled together decide the tab stop and the
' label state, and the preview handlers block key, mouse and clipboard input while the control is
' not editable. When the box is checked or unchecked, the control marks DataModificado and raises
' m6Check_Changed. Up and Down keys are passed to the host through m6Check_KeyDown. The lookup
' button is visible only while AccionesClick has entries, and LinkForm and HabilitarClick keep
' that in step.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class m6Check

    ''' <summary>
    ''' Indexes into the array that Params builds; Control is entry 0.
    ''' </summary>
    Enum eParámetros

        Control

    End Enum

    Public Event m6Check_Click(ByVal sender As Object)
    Public Event m6Check_Changed(sender As Object)
    Public Event m6Check_KeyDown(sender As UserControl, key As Key)
    Public Event m6Check_GotFocus(sender As Object)

    ''' <summary>
    ''' Keyed collection. Its Count alone decides whether btnLupa shows, so call HabilitarClick
    ''' after changing it directly.
    ''' </summary>
    Public AccionesClick As New Collection
    Public AccionesChanged As New Collection
    Public AccionesValidating As New Collection

    Private _InFormat As Boolean = False
    Private _M6Enabled As Boolean = True
    Private _Log As Boolean = False
    Private _VarSet As Boolean = False
    Private _AParams() As String
    Private _Params As String
    Private _LinkDB As String = ""
    Private _LinkForm As Integer = 0
    Private _Editable As Boolean = True
    Private _Defecto As String = ""

    Private _DataModificado As Boolean = False
    Private _DataRW As m6DataRW = Nothing

    Public Property InFormat As Boolean
        Get
            InFormat = _InFormat
        End Get

        Set(value As Boolean)
            _InFormat = value
        End Set
    End Property

    Public Property M6Enabled As Boolean
        Get
            M6Enabled = _M6Enabled
        End Get

        Set(value As Boolean)
            _M6Enabled = value
            chk.IsEnabled = _M6Enabled
            HabilitarClick()

            ' The box is a tab stop only when it is both enabled and editable; the Editable setter
            ' applies the same rule.
            chk.IsTabStop = _M6Enabled And _Editable
        End Set
    End Property

    Public Property Log As Boolean
        Get
            Log = _Log
        End Get

        Set(value As Boolean)
            _Log = value
        End Set
    End Property

    Public Property VarSet As Boolean
        Get
            VarSet = _VarSet
        End Get

        Set(value As Boolean)
            _VarSet = value
        End Set
    End Property

    Public Property Check As Boolean
        Get
            Check = chk.IsChecked
        End Get

        Set(value As Boolean)
            chk.IsChecked = value
        End Set
    End Property

    Public Property Descripción As String
        Get

            ' An empty or missing caption is returned as "" rather than Nothing.
            If String.IsNullOrEmpty(lbl.Content) Then
                Descripción = ""
            Else
                Descripción = lbl.Content.ToString()
            End If

        End Get

        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                lbl.Content = ""
            Else
                lbl.Content = value
            End If
        End Set
    End Property



    Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String

        Get
            ' Out-of-range indexes return "" instead of throwing. With the default Params from the
            ' constructor, entry 0 is "m6Check" and the later entries are empty strings.
            If _AParams.GetLength(0) > Indice Then
                aParams = _AParams(Indice).Trim
            Else
                aParams = ""
            End If
        End Get

    End Property

    Public Property Params As String

        Set(value As String)

            _Params = value
            ' Splits on the "·" character; aParams trims each piece when it is read.
            _AParams = value.Split("·")

        End Set

        Get
            Params = _Params

        End Get

    End Property

    Public Property LinkDB As String
        Get
            LinkDB = _LinkDB
        End Get

        Set(value As String)
            _LinkDB = value
        End Set
    End Property

    Public Property LinkForm As Integer
        Get
            LinkForm = _LinkForm
        End Get

        Set(value As Integer)

            ' Zero clears the link and drops the "M6LNK" action. A new nonzero value adds that
            ' action once, under the key "M6LNK". Setting the same nonzero value again changes
            ' nothing. For example, LinkForm = 5 gives Count 1 and shows btnLupa; LinkForm = 0
            ' then removes it, and the button collapses if no other actions remain.
            If value = 0 Then

                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If

            ElseIf value <> _LinkForm Then
                _LinkForm = value
                If Not AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                End If
            End If

            HabilitarClick()

        End Set
    End Property

    Public Sub New()

        InitializeComponent()
        ' Seeds _AParams so aParams never reads an unset array.
        Params = "m6Check····················"

    End Sub

    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

        ' Focus on the user control is passed on to the inner check box.
        chk.Focus()

    End Sub

    Private Sub chk_GotKeyboardFocus(sender As Object, e As RoutedEventArgs) Handles chk.GotKeyboardFocus
        ' Highlights the box while focused; the LostKeyboardFocus handler restores the "Back4"
        ' brush.
        chk.Background = New SolidColorBrush(Application.Current.Resources("Back3"))

        RaiseEvent m6Check_GotFocus(Me)
    End Sub

    Public Property Editable As Boolean
        Get
            Editable = _Editable
        End Get

        Set(value As Boolean)

            _Editable = value
            chk.IsTabStop = _M6Enabled And _Editable
            lbl.IsEnabled = _Editable And _M6Enabled

        End Set
    End Property

    Public Property Defecto As String
        Get
            Defecto = _Defecto
        End Get

        Set(value As String)
            _Defecto = value
        End Set
    End Property


    Public Property DataModificado As Boolean
        Get
            DataModificado = _DataModificado
        End Get

        Set(value As Boolean)
            _DataModificado = value
        End Set
    End Property

    Public Property DataRW As m6DataRW
        Get
            DataRW = _DataRW
        End Get

        Set(value As m6DataRW)
            _DataRW = value
        End Set
    End Property

    Private Sub chk_Checked(sender As Object, e As RoutedEventArgs) Handles chk.Checked, chk.Unchecked

        ' Both branches do the same thing. A toggle is recorded and reported unless the control is
        ' not editable and InFormat is True; only that case changes silently.
        If _Editable Then
            _DataModificado = True
            RaiseEvent m6Check_Changed(Me)

        ElseIf Not _InFormat Then
            _DataModificado = True
            RaiseEvent m6Check_Changed(Me)
        End If

    End Sub

    Private Sub chk_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles chk.PreviewKeyDown

        Dim Fin As Boolean = False

        ' Up and Down never reach the check box. Delete, Space and Back are swallowed only when
        ' not editable, which stops Space from toggling a read-only box.
        Select Case e.Key

            Case Key.Up, Key.Down
                Fin = True

            Case Key.Delete, Key.Space, Key.Back

                e.Handled = Not _Editable
        End Select

        If Fin Then

            e.Handled = True

            RaiseEvent m6Check_KeyDown(Me, e.Key)

            ' With a DataRW assigned, the highlight is reapplied or focus is taken back after the
            ' host has reacted to the arrow key.
            If Not IsNothing(_DataRW) And (e.Key = Key.Down Or e.Key = Key.Up) Then

                If chk.IsKeyboardFocused Then
                    chk_GotKeyboardFocus(chk, Nothing)
                Else
                    chk.Focus()
                End If

            End If

        End If

    End Sub


    Private Sub chk_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles chk.PreviewMouseDown

        ' Stops mouse clicks from toggling a read-only box.
        e.Handled = Not _Editable

    End Sub

    Private Sub lbl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonUp

        ' Clicking the caption only focuses the box; it does not toggle it.
        chk.Focus()

    End Sub

    Private Sub chk_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles chk.LostKeyboardFocus
        chk.Background = New SolidColorBrush(Application.Current.Resources("Back4"))
    End Sub

    Private Sub picLupa_Click(sender As Object, e As RoutedEventArgs) Handles btnLupa.Click

        RaiseEvent m6Check_Click(Me)

    End Sub

    Public Sub HabilitarClick()

        If AccionesClick.Count > 0 Then
            btnLupa.Visibility = Visibility.Visible
        Else
            btnLupa.Visibility = Visibility.Collapsed
        End If

    End Sub

    Public Sub Show()
        HabilitarClick()
    End Sub

    Private Sub PreviewExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Cancels Paste and Cut commands while not editable.
        If e.Command.Equals(ApplicationCommands.Paste) Or e.Command.Equals(ApplicationCommands.Cut) Then
            e.Handled = Not _Editable
        End If


    End Sub

    Public Property ToolTipC As String
        Get
            ToolTipC = ""
            ' Returns "" unless the tooltip button is visible.
            If btnTT.Visibility = Visibility.Visible Then
                ToolTipC = btnTT.ToolTip.ToString()
            End If
        End Get

        Set(value As String)
            ' Null or empty values are ignored, so once shown, the tooltip button cannot be hidden
            ' through this property.
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

End Class
