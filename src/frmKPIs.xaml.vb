' Code-behind for the KPI window: on load it turns off AutoRefresh and Lista on the m6Grid and
' m6GridDatos controls, and once a cFrmMultiform host is assigned it shows the title panel, whose
' button asks that host to bring a form forward by the label's text.
Option Strict Off
Option Explicit On

Imports System
Imports System.Windows

Imports DevExpress.Xpf.Core
Imports DevExpress.Mvvm

Public Class frmKPIs
    Dim _FrmMultiform As cFrmMultiform = Nothing
    Friend Property Multiform As cFrmMultiform
            Get
                Return _FrmMultiform
            End Get
            Set(ByVal value As cFrmMultiform)
                _FrmMultiform = value
                ' Assigning Nothing leaves the panel's current visibility unchanged.
                If Not IsNothing(value) Then
                    panTitle.Visibility = System.Windows.Visibility.Visible
                End If
            End Set
    End Property
    Private Sub frmConsulta_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    With m6Grid
        .AutoRefresh = False
        .Lista = False
    End With
    With m6GridDatos
        .AutoRefresh = False
        .Lista = False
    End With

    End Sub

    Private Sub bt_Button1_Click(sender As Object) Handles bt.Button1_Click
        ' The label's current text is the title the host uses to pick which form to activate.
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString)
    End Sub
End Class
