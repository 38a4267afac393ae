' A column of drop elements that belongs to an m6DropPanel. It keeps a stack panel's children and
' an element list in step. Drops of two recognised data formats are forwarded to the panel's
' DropInColumn, and element clicks go to its ElementClick. Panel must be assigned before any drop
' or click reaches this column, because the handlers call it directly.
Imports System.Windows

Partial Public Class m6DropColumn
    Inherits System.Windows.Controls.UserControl

    Private _Panel As m6DropPanel = Nothing
    Public Property Panel As m6DropPanel
        Get
            Return _Panel
        End Get
        Set(value As m6DropPanel)
            _Panel = value
        End Set
    End Property

    Private _ID As String = ""
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    Public Property Título As String
        Get
            Return tbTitle.Text
        End Get
        Set(value As String)
            tbTitle.Text = value
        End Set
    End Property

    Private ReadOnly _Elements As New List(Of m6DropElement)
    Public ReadOnly Property Elements As List(Of m6DropElement)
        Get
            Return _Elements
        End Get
    End Property

    Public Sub New()

        InitializeComponent()

        Título = ""

    End Sub

    Private Sub sv_DragEnter(sender As Object, e As DragEventArgs) Handles sv.DragEnter
        ' Entering starts with no effect. DragOver then allows Move only for the two recognised
        ' formats.
        e.Effects = DragDropEffects.None
    End Sub

    Private Sub sv_DragOver(sender As Object, e As DragEventArgs) Handles sv.DragOver
        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then
            e.Effects = DragDropEffects.Move
        ElseIf e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            e.Effects = DragDropEffects.Move
        End If
    End Sub

    Private Sub sv_Drop(sender As Object, e As DragEventArgs) Handles sv.Drop

        ' A grid record drag passes only the target column, while a dragged element also passes
        ' its data.
        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then
            _Panel.DropInColumn(Me)
        ElseIf e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            _Panel.DropInColumn(Me, e.Data.GetData("Dralefen.m6DropElement"))
        End If

    End Sub

    Friend Sub ClickElement(de As m6DropElement)
        _Panel.ElementClick(de)

    End Sub

    Public Sub Mostrar(de As m6DropElement)
        ' The element is added to both the visual children and the list, and gets a back-reference
        ' to this column.
        sp.Children.Add(de)
        _Elements.Add(de)
        de.Column = Me
    End Sub

    Public Sub Net()
        ' Both stores are cleared together, but the removed elements keep their Column reference.
        sp.Children.Clear()
        _Elements.Clear()
    End Sub

    Friend Function Orden(de As m6DropElement) As Integer
        ' The order is the element's position in the stack panel, or -1 when it is not a child of
        ' it.
        Return sp.Children.IndexOf(de)
    End Function

    Friend Sub Quitar(de As m6DropElement)
        ' The element is removed from both stores, and its Column reference is left as it was.
        sp.Children.Remove(de)
        _Elements.Remove(de)
    End Sub

End Class
