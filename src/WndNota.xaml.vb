''' <summary>
''' Shows a movable note window whose text is read and written through Texto. When either paste
''' button is clicked, the window passes itself to the owning MainWindow's Nota method, with True
''' from btnPegarA and False from btnPaste.
''' </summary>
Public Class WndNota

#Region " Campos "

    ' Campos
#Region " Campos "

#End Region

#End Region

#Region " Propiedades "

    Friend Property Texto As String

        Get

            Return txt.Text

        End Get

        Set(value As String)

            txt.Text = value

        End Set

    End Property

#End Region

#Region " Eventos del Formulario "

    Private Sub frmNota_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Establecimiento del foco
        Call txt.Focus()

    End Sub

    Private Sub btnPegarA_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPegarA.Click

        ' Owner must be a MainWindow, otherwise DirectCast throws InvalidCastException.
        Call DirectCast(Me.Owner, MainWindow).Nota(Me, True)

    End Sub

    Private Sub btnPaste_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPaste.Click

        Call DirectCast(Me.Owner, MainWindow).Nota(Me, False)

    End Sub

    Private Sub btnBorrar_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBorrar.Click

        txt.Text = ""

    End Sub

    Private Sub pan0_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles pan0.MouseLeftButtonDown

        ' DragMove needs the left button held down, which this handler guarantees, so pan0 acts as
        ' the window's drag handle.
        Call Me.DragMove()

    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCerrar.Click

        Me.Close()

    End Sub

#End Region

End Class
