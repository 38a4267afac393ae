' Dialog with an editable title whose optional first control is brought back into use each time
' the window is activated.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmBox
    Public Property Título As String
        Get
            Return tb.Text
        End Get
        Set(ByVal value As String)
            tb.Text = value
        End Set
    End Property

    Private _Primer As UserControl = Nothing
    Public WriteOnly Property Primer() As UserControl
        Set(ByVal value As UserControl)
            _Primer = value
        End Set
    End Property
    Private Sub frmBox_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Not IsNothing(_Primer) Then
            ' An m6Text has SelectAll called on it instead of receiving plain focus; any other
            ' control is simply focused.
            If TypeOf _Primer Is m6Text Then
                CType(_Primer, m6Text).SelectAll()
            Else
                _Primer.Focus()
            End If
        End If
    End Sub
End Class
