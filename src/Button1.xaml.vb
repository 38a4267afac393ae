' Wraps an inner button bt so that a real click on bt and a call to PerformClick both surface as
' Button1_Click, with the control itself as sender. CanClick restyles bt from the control's
' resources. Tipo swaps bt's content template and then raises Tipo_Change. The remaining
' properties mostly hold values for the hosting views.
Imports System.Windows
Imports System.Windows.Input

Public Class Button1
  Public Event Button1_Click(sender As Object)
  Public Event Tipo_Change(sender As Object, ByVal tipo As String)

  Private _CanClick As Boolean = True
  Public Property CanClick As Boolean
    Get
      Return _CanClick
    End Get
    Set(value As Boolean)
      _CanClick = value
      ' Only the look changes here: bt_Click still raises Button1_Click when CanClick is False,
      ' and only PerformClick with its default argument honours the flag.
      If _CanClick Then
        bt.Cursor = Cursors.Hand
        bt.Style = Resources("ButtonStyle1")
      Else
        bt.Cursor = Cursors.Arrow
        bt.Style = Resources("ButtonStyle2")
      End If
    End Set
  End Property
  Public Property Texto As String
    Get
      Return ToolTip
    End Get
    Set(value As String)
      ToolTip = value
    End Set
  End Property

  Private _Tipo As String
  Public Property Tipo As String
    Get
      Return _Tipo
    End Get
    Set(value As String)
      _Tipo = value
      ' The key is built by concatenation, so a Tipo of "Nuevo" looks up "DataTemplateNuevo".
      ' FindResource throws when no such key exists, after _Tipo has already changed and before
      ' Tipo_Change fires.
      bt.ContentTemplate = FindResource("DataTemplate" + _Tipo)
      RaiseEvent Tipo_Change(Me, _Tipo)
    End Set
  End Property

  Private _Login As Login
  Public Property Login As Login
    Get
      Return _Login
    End Get
    Set(value As Login)
      _Login = value
    End Set
  End Property

  Public Property CanFocus As Boolean
    Get
      Return bt.Focusable
    End Get
    Set(value As Boolean)
      bt.Focusable = value
    End Set
  End Property

  Private Sub bt_Click(sender As Object, e As RoutedEventArgs) Handles bt.Click
    RaiseEvent Button1_Click(Me)
  End Sub
  Private Sub bt_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles bt.PreviewMouseLeftButtonDown
    ' From the second press of a double-click on, the tunnelling event is marked handled, so bt
    ' never sees it and Click fires once, not twice.
    e.Handled = e.ClickCount >= 2
  End Sub
  Private _Enabled As Boolean = True
  Public Overloads Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Set(value As Boolean)
      ' Stored only: it changes neither bt nor the control's WPF IsEnabled.
      _Enabled = value
    End Set
  End Property
  Private _Visible As Boolean = True
  Public Overloads Property Visible As Boolean
    Get
      Return _Visible
    End Get
    Set(value As Boolean)
      _Visible = value
    End Set
  End Property
  ''' <summary>
  ''' Set by the views (m6Grid2, m6Gantt, frmPDS): the icon family and name, the style and the text key
  ''' the button was drawn with. They are held; the icon shown comes from Tipo.
  ''' </summary>
  Public Property Show_Actions As String
  Public Property Show_Branch As String
  Public Property Show_Cells As String
  Public Property Show_Filter As String
  Public Property Show_Office As String
  Public Property Show_Text As String
  Public Property Show_White As String
  Public Property ShowLikeUp As Boolean
  Public Property CornerRadius As CornerRadius
  Public Property Separador As Boolean
  Public Property TablaCampo As String
  Public Sub New()
    InitializeComponent()
  End Sub
  Public Sub PerformClick(Optional lSóloEnabled As Boolean = True)
    If lSóloEnabled Then
      ' With the default argument, WPF IsEnabled and CanClick must both be True; passing False
      ' raises the event regardless of either.
      If Me.IsEnabled And _CanClick Then
        RaiseEvent Button1_Click(Me)
      End If
    Else
      RaiseEvent Button1_Click(Me)
    End If
  End Sub

End Class
