' Wraps a list box with add, delete, default and close buttons, and reports user actions to the
' host through events without changing the list itself. Selecting an item raises m6List_Click. The
' add button enters an entry mode that shows a text box and disables the action buttons. Pressing
' Enter there raises m6List_Add and leaves entry mode through the btnList click path, which raises
' m6List_Close and re-enables the buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Public Class GridList
    Inherits System.Windows.Controls.UserControl

#Region "Publicy"
#Region "Propiedades"

    ''' <summary>
    ''' Returns the list box's own item collection, so hosts add and remove nodes here; items must
    ''' be m6ListElement, since the handlers below cast the selection to that type.
    ''' </summary>
    Public ReadOnly Property Nodos() As ItemCollection
        Get
            Return lst.Items
        End Get
    End Property
    Public Property Añadir() As Boolean
        Get
            Return btnMas.Visibility = System.Windows.Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                btnMas.Visibility = System.Windows.Visibility.Visible
            Else
                btnMas.Visibility = System.Windows.Visibility.Collapsed
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting true shows both the add and delete buttons and false hides both, but the getter
    ''' reads only the delete button.
    ''' </summary>
    Public Property AñadirBorrar() As Boolean
        Get
            Return btnMenos.Visibility = System.Windows.Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                btnMenos.Visibility = System.Windows.Visibility.Visible
                btnMas.Visibility = System.Windows.Visibility.Visible
            Else
                btnMas.Visibility = System.Windows.Visibility.Collapsed
                btnMenos.Visibility = System.Windows.Visibility.Collapsed
            End If
        End Set
    End Property
    Public Property Defecto() As Boolean
        Get
            Return btnDef.Visibility = System.Windows.Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                btnDef.Visibility = System.Windows.Visibility.Visible
            Else
                btnDef.Visibility = System.Windows.Visibility.Collapsed
            End If
        End Set
    End Property

#End Region
#Region "Funciones"


#End Region
#Region "Eventos"
#Region "Eventos Públicos"
    Public Event m6List_Click(sender As Object, node As m6ListElement)
    Public Event m6List_Close(sender As Object)
    Public Event m6List_Add(sender As Object, sNombre As String)
    Public Event m6List_Del(sender As Object, node As m6ListElement)
    Public Event m6List_Default(sender As Object, node As m6ListElement)
#End Region
#Region "Eventos Privados"
#End Region
#End Region 

#End Region
#Region "Privados"

    ''' <summary>
    ''' Clearing the selection, as UnselectNode does, raises no click event because of this check.
    ''' </summary>
    Private Sub lst_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lst.SelectionChanged
        If IsNothing(lst.SelectedItem) = False Then
            Dim n = CType(lst.SelectedItem, m6ListElement)
            RaiseEvent m6List_Click(Me, n)
        End If
    End Sub
    ''' <summary>
    ''' Leaves entry mode: hides the text box, raises m6List_Close, then re-enables the buttons that
    ''' the add button disabled.
    ''' </summary>
    Private Sub btnList_Click(sender As Object) Handles btnList.Button1_Click
        txt.Visibility = System.Windows.Visibility.Collapsed
        RaiseEvent m6List_Close(Me)
        btnDef.IsEnabled = True
        btnMas.IsEnabled = True
        btnMenos.IsEnabled = True
    End Sub
    Private Sub btnMenos_Click(sender As Object) Handles btnMenos.Button1_Click
        If IsNothing(lst.SelectedItem) = False Then
            Dim n = CType(lst.SelectedItem, m6ListElement)
            If IsNothing(n) = False Then
                RaiseEvent m6List_Del(Me, n)
            End If

        End If
    End Sub
    ''' <summary>
    ''' With nothing selected the event still fires with Nothing, so handlers must accept a missing
    ''' node.
    ''' </summary>
    Private Sub btnDef_Click(sender As Object) Handles btnDef.Button1_Click
        If IsNothing(lst.SelectedItem) Then
            RaiseEvent m6List_Default(Me, Nothing)
        Else
            Dim n = CType(lst.SelectedItem, m6ListElement)
            RaiseEvent m6List_Default(Me, n)
        End If
    End Sub
    ''' <summary>
    ''' Enters entry mode; selecting the old text lets typing replace it, and the buttons stay
    ''' disabled until btnList is clicked.
    ''' </summary>
    Private Sub bntnMas_Click(sender As Object) Handles btnMas.Button1_Click
        txt.Visibility = System.Windows.Visibility.Visible
        txt.SelectAll()
        txt.Focus()
        btnDef.IsEnabled = False
        btnMas.IsEnabled = False
        btnMenos.IsEnabled = False

    End Sub
    Private Sub txt_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txt.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            ' Empty text adds nothing but still closes entry mode; otherwise the check mark suffix
            ' is stripped, so "Casa √" is reported as "Casa".
            If String.IsNullOrEmpty(txt.Text) = False Then
                RaiseEvent m6List_Add(Me, txt.Text.Replace(" √", ""))
                txt.Text = ""
            End If
            btnList.PerformClick(True)
        End If
    End Sub
#End Region
#Region "Publicos"

    ''' <summary>
    ''' Runs the same path as clicking btnList, so m6List_Close is raised and the buttons are
    ''' re-enabled.
    ''' </summary>
    Public Sub Close()
        btnList.PerformClick(True)
    End Sub
    Public Sub SelectNode(ByVal nodx As m6ListElement)
        lst.SelectedItem = nodx
    End Sub
    Public Sub UnselectNode()
        lst.SelectedItem = Nothing
    End Sub
#End Region
End Class
