' On load, this code sets the grid up for editing with a new m6DataRW. When a cFrmMultiform is
' attached, it shows the title panel, and that panel's button passes the label's text to the
' multiform.
Imports DevExpress.Data.Filtering
Imports Dralefen.Datos


Partial Public Class frmTabla

    Private _FrmMultiform As cFrmMultiform = Nothing

    Friend Property Multiform As cFrmMultiform
        Get
            Return _FrmMultiform
        End Get
        Set(value As cFrmMultiform)
            _FrmMultiform = value
            ' Only a non-Nothing value makes the title panel visible, and setting Nothing later
            ' does not hide it again.
            If Not IsNothing(value) Then
                panTitle.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        Me.InitializeComponent()

    End Sub

    Private Sub frmTabla_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        With m6Grid
            .AutoRefresh = False
            .Editable = True
            .DataRW = New m6DataRW

        End With

    End Sub

    Private Sub bt_Button1_Click(sender As Object) Handles bt.Button1_Click
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString)

    End Sub

End Class
