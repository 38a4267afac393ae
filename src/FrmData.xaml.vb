''' <summary>
''' Gives a data form a title panel that appears once a multiform host is assigned; clicking the
''' title button asks that host to activate the form whose title equals the label text.
''' </summary>
Public Class frmData
    Private _FrmMultiform As cFrmMultiform = Nothing
    Friend Property Multiform() As cFrmMultiform
        Get
            Return _FrmMultiform
        End Get
        Set(ByVal value As cFrmMultiform)
            _FrmMultiform = value
            If Not IsNothing(value) Then panTitle.Visibility = System.Windows.Visibility.Visible
        End Set
    End Property
    Public WriteOnly Property Táctil() As Boolean
        Set(ByVal value As Boolean)
            ' This only switches touch mode on; setting False leaves the data control's current
            ' mode unchanged.
            If value = True Then Me.m6DataRW.Táctil = True
        End Set
    End Property


    Private Sub bt_Button1_Click(ByVal sender As Object) Handles bt.Button1_Click
        ' Depends on Multiform having been set, since it calls the host directly.
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString)
    End Sub

End Class
