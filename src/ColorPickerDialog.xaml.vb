''' <summary>
''' Picks one colour with A, R, G and B sliders. SelectedColor is read when ShowDialog returns
''' True; "Sin color" returns True with SelectedColor = Nothing.
''' </summary>
Public Class ColorPickerDialog

    Private _SelectedColor As Color?

    ''' <summary>
    ''' Set before ShowDialog to start from that colour; Nothing starts from opaque black.
    ''' </summary>
    Public Property SelectedColor As Color?
        Get
            Return _SelectedColor
        End Get
        Set(value As Color?)
            _SelectedColor = value
            Dim cl As Color = If(value, Colors.Black)
            sldA.Value = cl.A
            sldR.Value = cl.R
            sldG.Value = cl.G
            sldB.Value = cl.B
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        SelectedColor = Nothing
    End Sub

    Private Sub sld_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldA.ValueChanged, sldR.ValueChanged, sldG.ValueChanged, sldB.ValueChanged
        ' The preview follows the sliders; SelectedColor changes only on Aceptar.
        bdrMuestra.Background = New SolidColorBrush(Color.FromArgb(CByte(sldA.Value), CByte(sldR.Value), CByte(sldG.Value), CByte(sldB.Value)))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        _SelectedColor = Color.FromArgb(CByte(sldA.Value), CByte(sldR.Value), CByte(sldG.Value), CByte(sldB.Value))
        DialogResult = True
    End Sub

    Private Sub btnNinguno_Click(sender As Object, e As RoutedEventArgs) Handles btnNinguno.Click
        _SelectedColor = Nothing
        DialogResult = True
    End Sub

End Class
