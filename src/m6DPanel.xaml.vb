' A user control that shows a title and subtitle, plus a link button that is visible only while
' click actions are registered. Setting LinkForm adds, replaces or removes the keyed "M6LNK"
' action and then calls Show to update the button. Clicking the button raises m6DPanel_Click with
' the panel as sender.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class m6DPanel
    Inherits System.Windows.Controls.UserControl

    Event m6DPanel_Click(ByVal sender As Object)
    ''' <summary>
    ''' Actions are stored under a string key, so Contains and Remove can find the "M6LNK" entry by
    ''' that key.
    ''' </summary>
    Public AccionesClick As New Collection
    Private _LinkForm As Integer
#Region "Property Panel, Title, SubTitle"
    Public Property Título As String
        Get
            Return lblTítulo.Content
        End Get
        Set(value As String)
            lblTítulo.Content = value
        End Set
    End Property
    Public Property Subtítulo As String
        Get
            Return lblSubTítulo.Content
        End Get
        Set(value As String)
            lblSubTítulo.Content = value
        End Set
    End Property
    Public ReadOnly Property Panel As Grid
        Get
            Return pan
        End Get
    End Property

    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            ' Zero removes the link action. A different nonzero value replaces it, so the key is
            ' never added twice. Setting the same nonzero value again leaves the collection
            ' unchanged.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
            ElseIf value <> _LinkForm Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
                AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
            End If
            ' Show runs on every set, even when nothing changed, so the button always matches the
            ' collection.
            Show()
        End Set
    End Property
#End Region

    Private Sub btnLink_Button1_Click(sender As Object) Handles btnLink.Button1_Click
        RaiseEvent m6DPanel_Click(Me)
    End Sub

    Public Sub Show()
        ' Any action in the collection makes the button visible, not only "M6LNK".
        If AccionesClick.Count > 0 Then
            btnLink.Visibility = Visibility.Visible
        Else
            btnLink.Visibility = Visibility.Collapsed
        End If
    End Sub

End Class
