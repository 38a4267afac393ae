Imports System.Windows

''' <summary>
''' Keeps an integer attached property, Estado, that drives the picture shown in pic. Setting it
''' through SetEstado, or through XAML, runs EstadoChangedCallback, which shows the source of one of
''' picAfegir, picBorrar, picEdit or picLlegir in pic.
''' </summary>
Public Class m6GridEstatData

    Public Shared ReadOnly EstadoProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("Estado", GetType(Integer), GetType(m6GridEstatData),
      New FrameworkPropertyMetadata(AddressOf EstadoChangedCallback))

    Public Shared Sub SetEstado(ByVal element As DependencyObject, ByVal value As Integer)
        ' The change callback runs only when the stored value actually changes, so setting the
        ' same number again leaves pic as it is.
        element.SetValue(EstadoProperty, value)
    End Sub

    Public Shared Function GetEstado(ByVal element As DependencyObject) As Integer
        Return element.GetValue(EstadoProperty)
    End Function

    ''' <summary>
    ''' Only the exact values 1, 4, 8 and 16 pick an image. Because Case tests equality, not bits, 0
    ''' or a combined value such as 12 clears it.
    ''' </summary>
    Private Shared Sub EstadoChangedCallback(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The cast requires the target element to be an m6GridEstatData, so attaching Estado to
        ' any other element type throws InvalidCastException.
        Dim c As m6GridEstatData = CType(sender, m6GridEstatData)
        Select Case CType(e.NewValue, Integer)
            Case 4
                c.pic.Source = c.picAfegir.Source
            Case 8
                c.pic.Source = c.picBorrar.Source
            Case 16
                c.pic.Source = c.picEdit.Source
            Case 1
                c.pic.Source = c.picLlegir.Source
            Case Else
                c.pic.Source = Nothing

        End Select
    End Sub

End Class
