''' <summary>
''' A WPF card showing a title, text, colour swatch and image, which belongs to one m6DropColumn and
''' passes drag-and-drop and double-click actions on to that column and its panel. Moving the mouse
''' with the left button pressed starts a move drag that carries the element itself. On drop,
''' DevExpress grid record data is reported as a drop into this element's column. A dragged element
''' from the same column becomes an element-on-element drop, and one from another column is moved
''' into this column. Column must be set before any drop or double-click, because those handlers go
''' through it.
''' </summary>
Public Class m6DropElement
    Private _Column As m6DropColumn
    Public Property Column() As m6DropColumn
        Get
            Return _Column
        End Get
        Set(ByVal value As m6DropColumn)
            _Column = value
        End Set
    End Property
    Private _ID As String
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property
    Public Property Título() As String
        Get
            Return CStr(lblTítulo.Content)
        End Get
        Set(ByVal value As String)
            lblTítulo.Content = value
        End Set
    End Property
    Public Property Texto() As String
        Get
            Return tbTexto.Text
        End Get
        Set(ByVal value As String)
            tbTexto.Text = value
        End Set
    End Property
    Public Property Color() As Integer
        Get
            Return Rutinas.ToARGB(CType(bdColor.Background, SolidColorBrush).Color)
        End Get
        Set(value As Integer)
            If IsNothing(value) Then
                bdColor.Background = Application.Current.Resources("devback3")
            Else
                bdColor.Background = New SolidColorBrush(Rutinas.ColorFromARGB(value))
            End If
        End Set
    End Property
    Private _Imagen As System.IO.MemoryStream
    Public Property Imagen() As System.IO.MemoryStream
        Get
            Return _Imagen
        End Get
        Set(ByVal value As System.IO.MemoryStream)
            _Imagen = value
            If IsNothing(_Imagen) Then
                img.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/Punto.png", UriKind.Relative))
            Else
                img.Source = System.Windows.Media.Imaging.BitmapFrame.Create(_Imagen)
            End If
        End Set
    End Property
    ' ------------ FUNCIONES DE MOVIMIENTO ----------------------------
    Private Sub m6DropElement_DragEnter(sender As Object, e As DragEventArgs) Handles MyBase.DragEnter
        e.Effects = DragDropEffects.None
    End Sub

    Private Sub m6DropElement_DragOver(sender As Object, e As DragEventArgs) Handles MyBase.DragOver
        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then
            e.Effects = DragDropEffects.Move
        ElseIf e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            e.Effects = DragDropEffects.Move
        End If
    End Sub
    Private Sub m6DropElement_Drop(sender As Object, e As DragEventArgs) Handles MyBase.Drop
        If e.Data.GetDataPresent("DevExpress.Xpf.Core.RecordDragDropData") Then
            _Column.Panel.DropInColumn(Column)
        ElseIf e.Data.GetDataPresent("Dralefen.m6DropElement") Then
            Dim deOrigen As m6DropElement = e.Data.GetData("Dralefen.m6DropElement")
            If deOrigen.Column Is Column Then
                _Column.Panel.DropInElement(deOrigen, Me)
            Else
                _Column.Panel.DropInColumn(_Column, deOrigen)
            End If
        End If
        ' Handled, so the drop does not bubble on to the column, which would report it again.
        e.Handled = True
    End Sub
    ' -----------------------------------------------------------------
    Private Sub m6DropElement_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles MyBase.MouseDoubleClick
        _Column.ClickElement(Me)
    End Sub

    Private Sub m6DropElement_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles MyBase.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            DragDrop.DoDragDrop(Me, Me, DragDropEffects.Move)
        End If
    End Sub
End Class
