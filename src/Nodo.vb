' Nodo wraps one DataTable row as a WPF TreeViewItem. The constructor builds a TreeNode labelled
' from column 1, places it in the item's Header, and points the item's Tag back at the Nodo. Code
' holding only the TreeViewItem can therefore reach the row. Column 0 is read as the code and
' column 2 as the path.
Imports System.Windows
Imports System.Windows.Controls
Friend Class Nodo

    Private ReadOnly drRow As DataRow   'Fila DataTable usado para construir la pareja de nodos
    Private ReadOnly nodNode As TreeViewItem 'Nodo creado

    Friend ReadOnly Property Row() As DataRow
        Get
            Return drRow
        End Get
    End Property

    Friend ReadOnly Property Node() As TreeViewItem
        Get
            Return nodNode
        End Get
    End Property

    Friend ReadOnly Property Path() As String
        Get
            Return drRow(2)
        End Get
    End Property

    Friend ReadOnly Property Código() As String
        Get
            Return drRow(0)
        End Get
    End Property

    Friend Property Item() As TreeNode
        Get
            Return nodNode.Header
        End Get
        Set(ByVal value As TreeNode)
            nodNode.Header = value
        End Set
    End Property

    Friend Sub New(ByVal drx As DataRow)


        Dim tnNodo = New TreeNode
        ' A DBNull label is shown as (na), which avoids assigning DBNull to a string property.
        If IsDBNull(drx.Item(1)) Then
            tnNodo.Text = "(na)"
        Else
            tnNodo.Text = drx.Item(1)
        End If

        nodNode = New TreeViewItem
        With nodNode
            .DataContext = tnNodo.Text
            .Header = tnNodo
            .Margin = New Thickness(0, 1, 0, 1)
            .Tag = Me
        End With


        drRow = drx

    End Sub

End Class
