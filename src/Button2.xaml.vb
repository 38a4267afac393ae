' Uses the same inner-button pattern as Button1 but has no Tipo template switch. Clicks on bt and
' calls to PerformClick both raise Button2_Click, CanClick swaps cursor and style, and Texto is
' the button's visible content.
Imports System.Windows
Imports System.Windows.Input

Public Class Button2
  Public Event Button2_Click(sender As Object)
  Private _CanClick As Boolean = True
  Public Property CanClick As Boolean
    Get
      Return _CanClick
    End Get
    Set(value As Boolean)
      _CanClick = value
      ' This only restyles the button; a real click on bt still raises Button2_Click whatever this
      ' flag holds.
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
      Return bt.Content
    End Get
    Set(value As String)
      bt.Content = value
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
  Private _Enabled As Boolean = True
  Public Overloads Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Set(value As Boolean)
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

  Public Sub New()
    InitializeComponent()
  End Sub

  Private Sub bt_Click(sender As Object, e As RoutedEventArgs) Handles bt.Click
    RaiseEvent Button2_Click(Me)
  End Sub
  Private Sub bt_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles bt.PreviewMouseLeftButtonDown
    ' Handling presses with a ClickCount of 2 or more keeps a double-click from raising
    ' Button2_Click twice.
    e.Handled = e.ClickCount >= 2
  End Sub
  Public Sub PerformClick(Optional lSóloEnabled As Boolean = True)
    If lSóloEnabled Then
      ' The default path requires IsEnabled and CanClick; the Enabled property above plays no part
      ' in it.
      If Me.IsEnabled And _CanClick Then
        RaiseEvent Button2_Click(Me)
      End If
    Else
      RaiseEvent Button2_Click(Me)
    End If
  End Sub

End Class
