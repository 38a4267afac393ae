' A WPF collapsible panel whose title bar carries eight item labels, lbl0 to lbl7, used as
' clickable slots. AdLabel fills the first slot still holding the single-space placeholder and
' stores the caller's item number in its Tag. A mouse-down on a slot that has a cursor raises
' Panel_Activate with the slot index and that Tag. Activar then repaints the slots and marks one
' as current. Ocultar shows or hides a slot by item number and, while IsActivo is set, re-raises
' activation or moves it to the first visible slot. Setting IsIn suppresses the expand and
' visibility change events.
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Panel

    Event Panel_IsExpandedChange(sender As Object)
    Event Panel_IsVisibleChange(sender As Object)
    Event Panel_NextLabel(sender As Object)
    ''' <summary>
    ''' nPanel is the slot index 0 to 7, or -1 when raised from Ocultar; nLabel is the item number
    ''' the slot carries in its Tag.
    ''' </summary>
    Event Panel_Activate(sender As Object, nPanel As Integer, nLabel As Integer)

    Enum eEstados
        Ninguno = -1
        Change = 0
        Save = 1
        Reset = 2
    End Enum

    Public AccionesContracted As New Microsoft.VisualBasic.Collection
    Public AccionesExpanded As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Starts True, so a new panel is expanded; the setter below applies every visual change tied
    ''' to this flag.
    ''' </summary>
    Private _IsExpanded As Boolean = True
    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            ' Returning on an unchanged value skips the layout pass and keeps the change event
            ' from firing twice for one real change.
            If value = _IsExpanded Then Exit Property
            _IsExpanded = value
            ' ActualizarEnabledPanels reads _IsExpanded, so it must run after the assignment above
            ' or the child panels would get the old state.
            Me.ActualizarEnabledPanels()
            bt.Tipo = IIf(_IsExpanded, "Up", "Down")
            If _IsExpanded Then
                ' NaN lets the content size the panel; when collapsed, the height equals the title
                ' bar, so only the title stays visible, and it is 0 if the title was collapsed by
                ' Label = -1.
                panPanel.Height = Double.NaN
                Me.VerticalAlignment = Windows.VerticalAlignment.Stretch
                ' btOK is shown only when Patrón is set and the panel is expanded; without Patrón
                ' its visibility is left as it was.
                If _Patrón Then btOK.Visibility = Windows.Visibility.Visible
            Else
                panPanel.Height = panTitle.ActualHeight
                Me.VerticalAlignment = Windows.VerticalAlignment.Top
                If _Patrón Then btOK.Visibility = Windows.Visibility.Collapsed
            End If
            ' The layout pass runs synchronously, so handlers of the event below already see the
            ' new sizes.
            Me.UpdateLayout()
            ' While IsIn is True the state changes silently, which lets an owner set several
            ' panels without receiving an event for each one.
            If Not _IsIn Then RaiseEvent Panel_IsExpandedChange(Me)
        End Set
    End Property

    Private _IsExpandedLast As Boolean?
    Public Property IsExpandedLast() As Boolean?
        Get
            Return _IsExpandedLast
        End Get
        Set(ByVal value As Boolean?)
            _IsExpandedLast = value
        End Set
    End Property

    Private _IsHight0 As Boolean = False
    Public Property IsHight0() As Boolean
        Get
            Return _IsHight0
        End Get
        Set(ByVal value As Boolean)
            _IsHight0 = value
        End Set
    End Property

    Private _Hight0 As Boolean = False
    Public Property Hight0() As Boolean
        Get
            Return _Hight0
        End Get
        Set(ByVal value As Boolean)
            _Hight0 = value
        End Set
    End Property


    Private _IsIn As Boolean = False
    Public Property IsIn() As Boolean
        Get
            Return _IsIn
        End Get
        Set(ByVal value As Boolean)
            _IsIn = value
        End Set
    End Property

    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    ''' <summary>
    ''' -1 is the sentinel for no title; the setter collapses panTitle for -1 and shows it for any
    ''' other value, e.g. 0 or 5.
    ''' </summary>
    Private _Label As Integer = -1
    Public Property Label() As Integer
        Get
            Return _Label
        End Get
        Set(ByVal value As Integer)
            _Label = value
            panTitle.Visibility = IIf(_Label = -1, Windows.Visibility.Collapsed, Windows.Visibility.Visible)
        End Set
    End Property

    ''' <summary>
    ''' Has no backing field; it reads and writes the enabled state of the toggle button bt
    ''' directly.
    ''' </summary>
    Public Property M6Enabled() As Boolean
        Get
            Return bt.IsEnabled
        End Get
        Set(ByVal value As Boolean)
            bt.IsEnabled = value
        End Set
    End Property

    Private _PanelS As PanelS = Nothing
    Public Property PanelS() As PanelS
        Get
            Return _PanelS
        End Get
        Set(ByVal value As PanelS)
            _PanelS = value
        End Set
    End Property

    Private _Patrón As Boolean = False
    Public Property Patrón() As Boolean
        Get
            Return _Patrón
        End Get
        Set(ByVal value As Boolean)
            _Patrón = value
        End Set
    End Property

    Private _Rows As Integer = 0
    Public Property Rows() As Integer
        Get
            Return _Rows
        End Get
        Set(ByVal value As Integer)
            _Rows = value
        End Set
    End Property

    Private _Rows0 As Integer = 0
    Public Property Rows0() As Integer
        Get
            Return _Rows0
        End Get
        Set(ByVal value As Integer)
            _Rows0 = value
        End Set
    End Property

    Private _Estado As Integer = 0
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(ByVal value As Integer)
            _Estado = value
        End Set
    End Property

    Private _Texto As String
    Public Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(ByVal value As String)
            _Texto = value
            lbl0.Content = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this only stores the flag and raises the event, guarded by IsIn like IsExpanded; the
    ''' child panels pick it up the next time ActualizarEnabledPanels runs.
    ''' </summary>
    Private _Visible As Boolean = True
    Public Property Visible() As Boolean
        Get
            Return _Visible
        End Get
        Set(ByVal value As Boolean)
            _Visible = value
            If Not _IsIn Then RaiseEvent Panel_IsVisibleChange(Me)
        End Set
    End Property

    Private _IsActivo As Boolean
    Public Property IsActivo() As Boolean
        Get
            Return _IsActivo
        End Get
        Set(ByVal value As Boolean)
            _IsActivo = value
        End Set
    End Property

    Private _IsVertical As Boolean
    Public Property IsVertical() As Boolean
        Get
            Return _IsVertical
        End Get
        Set(ByVal value As Boolean)
            _IsVertical = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns "" while btnTT is hidden; the setter ignores null or empty text, so once
    ''' shown the button is never hidden here.
    ''' </summary>
    Public Property ToolTipC() As String
        Get
            If btnTT.Visibility = Windows.Visibility.Visible Then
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

    '-------------------------------------------------------
    Public Sub New()

        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' The toggle goes through the property so the layout, button and event side effects all run.
    ''' </summary>
    Private Sub bt_Click(sender As Object) Handles bt.Button1_Click
        IsExpanded = Not IsExpanded
    End Sub

    Private Sub btOK_Button1_Click(sender As Object) Handles btOK.Button1_Click
        RaiseEvent Panel_NextLabel(Me)
    End Sub

    Private Sub lbl_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbl0.MouseDoubleClick
        ' Only when lbl1 still holds the placeholder, so with at most one filled slot a
        ' double-click on the first label toggles the panel.
        If lbl1.Content.ToString = " " Then bt.PerformClick(True)
    End Sub

    ''' <summary>
    ''' A non-Nothing cursor marks a slot as clickable; Activar and ClearText clear it for empty and
    ''' current slots, so clicks there raise nothing.
    ''' </summary>
    Private Sub lbl0_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl0.MouseDown
        If Not IsNothing(lbl0.Cursor) Then RaiseEvent Panel_Activate(Me, 0, lbl0.Tag)
    End Sub

    Private Sub lbl1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl1.MouseDown
        If Not IsNothing(lbl1.Cursor) Then RaiseEvent Panel_Activate(Me, 1, lbl1.Tag)
    End Sub

    Private Sub lbl2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl2.MouseDown
        If Not IsNothing(lbl2.Cursor) Then RaiseEvent Panel_Activate(Me, 2, lbl2.Tag)
    End Sub

    Private Sub lbl3_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl3.MouseDown
        If Not IsNothing(lbl3.Cursor) Then RaiseEvent Panel_Activate(Me, 3, lbl3.Tag)
    End Sub

    Private Sub lbl4_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl4.MouseDown
        If Not IsNothing(lbl4.Cursor) Then RaiseEvent Panel_Activate(Me, 4, lbl4.Tag)
    End Sub

    Private Sub lbl5_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl5.MouseDown
        If Not IsNothing(lbl5.Cursor) Then RaiseEvent Panel_Activate(Me, 5, lbl5.Tag)
    End Sub

    Private Sub lbl6_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl6.MouseDown
        If Not IsNothing(lbl6.Cursor) Then RaiseEvent Panel_Activate(Me, 6, lbl6.Tag)
    End Sub

    Private Sub lbl7_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbl7.MouseDown
        If Not IsNothing(lbl7.Cursor) Then RaiseEvent Panel_Activate(Me, 7, lbl7.Tag)
    End Sub

    ''' <summary>
    ''' Every slot is first reset to ColorB3, getting a hand cursor if it has text and none
    ''' otherwise, then slot n is recolored; for lbl0 a missing Tag also removes the cursor.
    ''' </summary>
    Public Sub Activar(n As Integer)
        lbl0.Foreground = New SolidColorBrush(ColorB3)
        If lbl0.Content.ToString = " " OrElse IsNothing(lbl0.Tag) Then lbl0.Cursor = Nothing Else lbl0.Cursor = Cursors.Hand
        lbl1.Foreground = New SolidColorBrush(ColorB3)
        If lbl1.Content.ToString = " " Then lbl1.Cursor = Nothing Else lbl1.Cursor = Cursors.Hand
        lbl2.Foreground = New SolidColorBrush(ColorB3)
        If lbl2.Content.ToString = " " Then lbl2.Cursor = Nothing Else lbl2.Cursor = Cursors.Hand
        lbl3.Foreground = New SolidColorBrush(ColorB3)
        If lbl3.Content.ToString = " " Then lbl3.Cursor = Nothing Else lbl3.Cursor = Cursors.Hand
        lbl4.Foreground = New SolidColorBrush(ColorB3)
        If lbl4.Content.ToString = " " Then lbl4.Cursor = Nothing Else lbl4.Cursor = Cursors.Hand
        lbl5.Foreground = New SolidColorBrush(ColorB3)
        If lbl5.Content.ToString = " " Then lbl5.Cursor = Nothing Else lbl5.Cursor = Cursors.Hand
        lbl6.Foreground = New SolidColorBrush(ColorB3)
        If lbl6.Content.ToString = " " Then lbl6.Cursor = Nothing Else lbl6.Cursor = Cursors.Hand
        lbl7.Foreground = New SolidColorBrush(ColorB3)
        If lbl7.Content.ToString = " " Then lbl7.Cursor = Nothing Else lbl7.Cursor = Cursors.Hand
        ' For example Activar(2) paints lbl2 in ColorB4 and removes its cursor, so it can't be
        ' reactivated by clicking; any n outside 0 to 7, such as -1, leaves no slot highlighted.
        Select Case n
            Case 0
                lbl0.Foreground = New SolidColorBrush(ColorB4)
                lbl0.Cursor = Nothing
            Case 1
                lbl1.Foreground = New SolidColorBrush(ColorB4)
                lbl1.Cursor = Nothing
            Case 2
                lbl2.Foreground = New SolidColorBrush(ColorB4)
                lbl2.Cursor = Nothing
            Case 3
                lbl3.Foreground = New SolidColorBrush(ColorB4)
                lbl3.Cursor = Nothing
            Case 4
                lbl4.Foreground = New SolidColorBrush(ColorB4)
                lbl4.Cursor = Nothing
            Case 5
                lbl5.Foreground = New SolidColorBrush(ColorB4)
                lbl5.Cursor = Nothing
            Case 6
                lbl6.Foreground = New SolidColorBrush(ColorB4)
                lbl6.Cursor = Nothing
            Case 7
                lbl7.Foreground = New SolidColorBrush(ColorB4)
                lbl7.Cursor = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Each child of pan is cast to StackPanel, so a child of another type throws; a child is
    ''' enabled only when the panel is both expanded and Visible, e.g. expanded with Visible False
    ''' gives disabled.
    ''' </summary>
    Public Sub ActualizarEnabledPanels()
        For Each pan1 As StackPanel In pan.Children
            pan1.IsEnabled = _IsExpanded And _Visible
        Next
    End Sub

    ''' <summary>
    ''' Slots are tried in order 0 to 7; a slot qualifies only with a Tag, WPF IsVisible True and
    ''' text other than the placeholder, and only the first match raises Panel_Activate.
    ''' </summary>
    Private Sub ActivarFirstVisible()
        If Not IsNothing(lbl0.Tag) AndAlso lbl0.IsVisible AndAlso lbl0.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 0, lbl0.Tag)
        ElseIf Not IsNothing(lbl1.Tag) AndAlso lbl1.IsVisible AndAlso lbl1.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 1, lbl1.Tag)
        ElseIf Not IsNothing(lbl2.Tag) AndAlso lbl2.IsVisible AndAlso lbl2.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 2, lbl2.Tag)
        ElseIf Not IsNothing(lbl3.Tag) AndAlso lbl3.IsVisible AndAlso lbl3.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 3, lbl3.Tag)
        ElseIf Not IsNothing(lbl4.Tag) AndAlso lbl4.IsVisible AndAlso lbl4.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 4, lbl4.Tag)
        ElseIf Not IsNothing(lbl5.Tag) AndAlso lbl5.IsVisible AndAlso lbl5.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 5, lbl5.Tag)
        ElseIf Not IsNothing(lbl6.Tag) AndAlso lbl6.IsVisible AndAlso lbl6.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 6, lbl6.Tag)
        ElseIf Not IsNothing(lbl7.Tag) AndAlso lbl7.IsVisible AndAlso lbl7.Content.ToString <> " " Then
            RaiseEvent Panel_Activate(Me, 7, lbl7.Tag)
        Else
            ' With no slot left the whole panel is collapsed; a later Ocultar that shows a label
            ' on an active panel makes it visible again.
            Me.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The eight slots are filled in order, so the first placeholder found is the next free slot;
    ''' when all are filled the value is dropped without notice.
    ''' </summary>
    Public Sub AdLabel(value As String, nLabel As Integer)
        ' Every slot's Content must be non-Nothing, as ClearText leaves it, because ToString on
        ' Nothing throws NullReferenceException.
        If lbl0.Content.ToString = " " Then
            lbl0.Content = value
            lbl0.Cursor = Cursors.Hand
            lbl0.Tag = nLabel
        ElseIf lbl1.Content.ToString = " " Then
            lbl1.Content = value
            lbl1.Cursor = Cursors.Hand
            lbl1.Tag = nLabel
        ElseIf lbl2.Content.ToString = " " Then
            lbl2.Content = value
            lbl2.Cursor = Cursors.Hand
            lbl2.Tag = nLabel
        ElseIf lbl3.Content.ToString = " " Then
            lbl3.Content = value
            lbl3.Cursor = Cursors.Hand
            lbl3.Tag = nLabel
        ElseIf lbl4.Content.ToString = " " Then
            lbl4.Content = value
            lbl4.Cursor = Cursors.Hand
            lbl4.Tag = nLabel
        ElseIf lbl5.Content.ToString = " " Then
            lbl5.Content = value
            lbl5.Cursor = Cursors.Hand
            lbl5.Tag = nLabel
        ElseIf lbl6.Content.ToString = " " Then
            lbl6.Content = value
            lbl6.Cursor = Cursors.Hand
            lbl6.Tag = nLabel
        ElseIf lbl7.Content.ToString = " " Then
            lbl7.Content = value
            lbl7.Cursor = Cursors.Hand
            lbl7.Tag = nLabel
        End If
    End Sub

    ''' <summary>
    ''' Every slot returns to the placeholder, base color and no cursor, but Tags are kept, so
    ''' GetLabel can still find a cleared slot by its old item number.
    ''' </summary>
    Public Sub ClearText()
        lbl0.Content = " " : lbl0.Foreground = New SolidColorBrush(ColorB3) : lbl0.Cursor = Nothing
        lbl1.Content = " " : lbl1.Foreground = New SolidColorBrush(ColorB3) : lbl1.Cursor = Nothing
        lbl2.Content = " " : lbl2.Foreground = New SolidColorBrush(ColorB3) : lbl2.Cursor = Nothing
        lbl3.Content = " " : lbl3.Foreground = New SolidColorBrush(ColorB3) : lbl3.Cursor = Nothing
        lbl4.Content = " " : lbl4.Foreground = New SolidColorBrush(ColorB3) : lbl4.Cursor = Nothing
        lbl5.Content = " " : lbl5.Foreground = New SolidColorBrush(ColorB3) : lbl5.Cursor = Nothing
        lbl6.Content = " " : lbl6.Foreground = New SolidColorBrush(ColorB3) : lbl6.Cursor = Nothing
        lbl7.Content = " " : lbl7.Foreground = New SolidColorBrush(ColorB3) : lbl7.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Contraer and Expandir only change the state through the property, so the usual events and
    ''' layout updates follow.
    ''' </summary>
    Public Sub Contraer()
        If _IsExpanded Then IsExpanded = False
    End Sub

    Public Sub Expandir()
        If Not _IsExpanded Then IsExpanded = True
    End Sub

    ''' <summary>
    ''' Each Tag is converted with CInt and compared; with duplicate item numbers the lowest slot
    ''' wins, and Nothing comes back when no slot carries nLabel.
    ''' </summary>
    Private Function GetLabel(nLabel As Integer) As System.Windows.Controls.Label
        If Not IsNothing(lbl0.Tag) AndAlso CInt(lbl0.Tag) = nLabel Then
            Return lbl0
        ElseIf Not IsNothing(lbl1.Tag) AndAlso CInt(lbl1.Tag) = nLabel Then
            Return lbl1
        ElseIf Not IsNothing(lbl2.Tag) AndAlso CInt(lbl2.Tag) = nLabel Then
            Return lbl2
        ElseIf Not IsNothing(lbl3.Tag) AndAlso CInt(lbl3.Tag) = nLabel Then
            Return lbl3
        ElseIf Not IsNothing(lbl4.Tag) AndAlso CInt(lbl4.Tag) = nLabel Then
            Return lbl4
        ElseIf Not IsNothing(lbl5.Tag) AndAlso CInt(lbl5.Tag) = nLabel Then
            Return lbl5
        ElseIf Not IsNothing(lbl6.Tag) AndAlso CInt(lbl6.Tag) = nLabel Then
            Return lbl6
        ElseIf Not IsNothing(lbl7.Tag) AndAlso CInt(lbl7.Tag) = nLabel Then
            Return lbl7
        Else
            Return Nothing
        End If
    End Function
    '-----------------------------------------------------------------------------------------
    Public Sub Ocultar(nLabel As Integer, lVisible As Boolean)
        ' An item number no slot carries makes the whole call a no-op.
        Dim lbl As System.Windows.Controls.Label = GetLabel(nLabel)
        If Not IsNothing(lbl) Then
            If lVisible Then
                lbl.Visibility = Windows.Visibility.Visible
                ' Showing a label on an active panel that is currently hidden, e.g. after
                ' ActivarFirstVisible collapsed it, shows the panel again and raises activation
                ' with slot -1.
                If _IsActivo And Not Me.IsVisible Then
                    Me.Visibility = Windows.Visibility.Visible

                    RaiseEvent Panel_Activate(Me, -1, nLabel)

                End If

            Else
                lbl.Visibility = Windows.Visibility.Collapsed
                ' Hiding a label on an active panel moves activation to the first slot still
                ' visible, or collapses the panel when none remains.
                If _IsActivo Then ActivarFirstVisible()
            End If
        End If
    End Sub
End Class
