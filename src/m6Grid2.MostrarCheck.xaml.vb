' Sets the header template of the grid's first column from the m6GridCheck values in the loaded
' table.
Imports System.Data.SqlClient

Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

    Private Sub MostrarCheck()
      ' With no UpdAll parameter the header is left unchanged.
      If String.IsNullOrEmpty(_AParams(eParámetros.UpdAll)) Then Exit Sub
        If IsNothing(_Table) Then dtg.Columns(0).HeaderTemplate = Resources("NoAll") : Exit Sub
        Dim SinTodos As Boolean = True
        If _Table.Rows.Count = 0 Then dtg.Columns(0).HeaderTemplate = Resources("NoAll") : Exit Sub
        For Each r As DataRow In _Table.Rows
            ' The first unchecked row ends the scan, so "All" shows unless every row is checked.
            If CBool(r("m6GridCheck")) = False Then SinTodos = False : Exit For
        Next
        If SinTodos = True Then
            dtg.Columns(0).HeaderTemplate = Resources("AllTrue")
        Else
            dtg.Columns(0).HeaderTemplate = Resources("All")
        End If
    End Sub

End Class
