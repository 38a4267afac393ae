' Window whose title panel is shown once a cFrmMultiform is assigned; its button asks that object
' to activate the form whose title matches the label text, so Multiform must be set first.
Imports System.Windows

Public Class frmArbol
    Private _FrmMultiform As cFrmMultiform = Nothing

    Friend Property Multiform As cFrmMultiform
        Get
            Return _FrmMultiform
        End Get
        Set(ByVal value As cFrmMultiform)
            _FrmMultiform = value
            If Not IsNothing(value) Then
                panTitle.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Private Sub bt_Button1_Click(sender As Object) Handles bt.Button1_Click
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString())
    End Sub
End Class
