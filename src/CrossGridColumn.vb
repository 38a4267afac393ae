' DataGrid column whose display cells are m6CrossGridCell controls fed by the column's Binding; it
' produces no editing element.
Imports System.Windows
Imports System.Windows.Controls


Public Class CrossGridColumn


  Inherits DataGridBoundColumn



  Private ReadOnly _CC As m6CrossGridCell

  Public Sub New(ByVal m6CrossGridCell_value As m6CrossGridCell)

    _CC = m6CrossGridCell_value

  End Sub


#Region " Methods "



  Protected Overrides Function GenerateEditingElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement

    Return Nothing

  End Function

  Protected Overrides Function GenerateElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement
    Dim CC As New m6CrossGridCell
    ' Cells that are neither focusable nor tab stops let keyboard navigation skip their content
    ' and stay on the grid cell.
    CC.IsTabStop = False
    CC.Focusable = False
    CC.SetBinding(m6CrossGridCell.DataItemProperty, Me.Binding)
    Return CC
  End Function


#End Region


End Class
