' Code-behind for the maintenance window, which switches between its main panel and a view of a
' DataSet's tables. AbrirDoc keeps the set in _Doc and either closes that view or lists the table
' names in cmbDoc. Picking a name then binds the matching table to dtgDoc.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Markup
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Charts.Themes


Public Class frmMantenimiento

    Dim _Doc As DataSet = Nothing
    Dim _FrmMultiform As cFrmMultiform = Nothing
    Friend Property Multiform As cFrmMultiform
            Get
                Return _FrmMultiform
            End Get
            Set(ByVal value As cFrmMultiform)
                _FrmMultiform = value
                If Not IsNothing(value) Then
                    panTitle.Visibility = System.Windows.Visibility.Visible
                End If
            End Set
    End Property
    Private Sub bt_Button1_Click(sender As Object) Handles bt.Button1_Click
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString)
    End Sub

    Private Sub cmbDoc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbDoc.SelectionChanged
        If e.AddedItems.Count > 0 Then
            ' Each item is a table name added by AbrirDoc, so it indexes _Doc.Tables directly. The
            ' count check skips selection changes that add nothing, such as when the items are
            ' cleared.
            dtgDoc.ItemsSource = _Doc.Tables(e.AddedItems(0).ToString).DefaultView
        End If
    End Sub

    Friend Sub AbrirDoc(ds As DataSet)
        _Doc = ds
        ' Calling this again while the view is open closes it, even though _Doc has already been
        ' replaced.
        If panDoc.Visibility = Visibility.Visible Then
            panDoc.Visibility = Visibility.Hidden
            cmbDoc.Items.Clear()
            dtgDoc.ItemsSource = Nothing
            pan.Visibility = Visibility.Visible
        Else
            pan.Visibility = Visibility.Hidden
            panDoc.Visibility = Visibility.Visible
            For Each t As DataTable In _Doc.Tables
                cmbDoc.Items.Add(t.TableName)
            Next
            ' Selecting the first name raises SelectionChanged, which binds that table to the
            ' grid.
            cmbDoc.SelectedIndex = 0
        End If
    End Sub

End Class
