' Hosts a grid whose list of named filters, gl.Nodos, is managed by AddList, DefList and DelList.
' When a multiform host is assigned, the title panel is shown, and the title button activates the
' host form matching the label text. Deleting a filter refreshes the grid and reopens its list
' through programmatic button clicks.
Imports System.Windows


Public Class frmConsulta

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
            If value = True Then m6Grid.Táctil = True
        End Set
    End Property

    Private Sub frmConsulta_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        m6Grid.AutoRefresh = False
        m6Grid.btnLista.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub bt_Button1_Click(ByVal sender As Object) Handles bt.Button1_Click
        _FrmMultiform.ActivarFrmXTítulo(lbl.Content.ToString)
    End Sub

    Friend Function AddList(ByVal sNombre As String, ByVal sFiltro As String) As m6ListElement
        ' Every " *" is stripped from the stored name, and a trailing " *" sets the third
        ' argument; for example, "Ventas *" adds "Ventas" with True.
        Dim gln = New m6ListElement(sFiltro, sNombre.Replace(" *", ""), sNombre.EndsWith(" *"))
        Me.m6Grid.gl.Nodos.Add(gln)

        Return gln
    End Function
    Friend Function DefList(ByVal sNom As String) As m6ListElement 'Define el filtro activo, lo deselecciona y deja activo de nuevo.
        Dim gln As m6ListElement = Nothing
        ' Only the first element whose Text matches is toggled, re-added and returned; if none
        ' matches, the result is Nothing. The method returns right after changing the collection,
        ' so the enumeration never continues.
        For Each gln In Me.m6Grid.gl.Nodos
            If gln.Text = sNom Then
                Me.m6Grid.gl.Nodos.Remove(gln) 'lo elimino
                gln.Checked = Not gln.Checked.Value 'invierto el valor del check
                Me.m6Grid.gl.Nodos.Add(gln) 'Q no cambie(no cream y vuelva a llamar a setchecked,no va bien)
                Return gln
            End If
        Next
        Return Nothing
    End Function
    Friend Sub DelList(ByVal sNom As String) 'Borrar filtro
        ' Deletes only the first element whose Text matches; an unknown name changes nothing.
        For Each gln As m6ListElement In Me.m6Grid.gl.Nodos
            If gln.Text = sNom Then
                Me.DelList(gln)
                Return
            End If
        Next
    End Sub
    Friend Sub DelList(ByVal node As m6ListElement)
        ' After the removal, the grid's refresh and list buttons are clicked programmatically, in
        ' that order.
        Me.m6Grid.gl.Nodos.Remove(node)
        Me.m6Grid.btnRefresh.PerformClick(True)
        Me.m6Grid.btnLista.PerformClick(True)
    End Sub

    Friend Sub PerfornClickList(ByVal node As m6ListElement)
        Me.m6Grid.gl.SelectNode(node)
    End Sub

End Class
