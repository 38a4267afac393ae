' Lets the user edit a five-colour scheme, a horizontal or vertical choice (HV) and a scale value
' (TF), and stores the results in the shared settings HV, TF and ColorF. The five coloured
' TextBlocks act as swatches: clicking one opens a ColorPickerDialog. After each accepted pick,
' ColorF is rebuilt from all five swatch backgrounds. The OK, preset and standard buttons close
' the window with DialogResult True, and the cancel button closes it with False. Only the OK
' button writes HV and TF back; the preset buttons write only ColorF.
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports Colors = System.Windows.Media.Colors

Public Class WndColores

    ''' <summary>
    ''' Any HV value other than "H", including Nothing, selects the vertical radio button.
    ''' </summary>
    Private Sub WndColores_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If HV = "H" Then
            rbH.IsChecked = True
        Else
            rbV.IsChecked = True
        End If
        ' The preview height is set from the slider's initial value first. Assigning TF on the
        ' next line raises ValueChanged only if the value actually changes, so without this line
        ' the preview would keep its XAML height whenever TF equals the slider's starting value.
        vbTFD.Height = 12 * sldTF.Value
        ' The slider coerces TF into its Minimum to Maximum range, so an out-of-range TF is shown,
        ' and later saved, as the clamped value.
        sldTF.Value = TF
    End Sub

    ''' <summary>
    ''' Handles MouseLeftButtonDown on the five swatch TextBlocks, so the sender is always one of
    ''' them. Each swatch's Background must be a SolidColorBrush, or the casts here and in the
    ''' ColorF string throw.
    ''' </summary>
    Private Sub btns_Click(sender As Object, e As RoutedEventArgs) Handles btnFore1.MouseLeftButtonDown, btnBack1.MouseLeftButtonDown, btnBack3.MouseLeftButtonDown, btnBack2.MouseLeftButtonDown, btnBack4.MouseLeftButtonDown
        Dim txb As TextBlock = sender
        ' The picker opens on the swatch's current colour.
        Dim cpd As ColorPickerDialog = New ColorPickerDialog With {.SelectedColor = CType(txb.Background, SolidColorBrush).Color}
        ' ShowDialog returns a nullable Boolean, and a Nothing result is treated like False, so a
        ' cancelled picker changes nothing.
        If cpd.ShowDialog Then
            If Not IsNothing(cpd.SelectedColor) Then
                Dim cl As Color = cpd.SelectedColor
                ' The alpha chosen in the picker is discarded. The third background is always
                ' stored at 153 (60% of 255, translucent) and every other swatch at 255 (opaque),
                ' matching the presets below.
                If txb Is btnBack3 Then
                    cl.A = 153
                Else
                    cl.A = 255
                End If
                txb.Background = New SolidColorBrush(cl)
            End If
            ' ColorF lists the swatches in the order Back1, Back2, Back3, Back4, Fore1, as
            ' "A,R,G,B" groups joined by "|". For example, the first preset yields
            ' "255,108,182,158|255,0,0,0|153,189,211,204|255,255,255,255|255,0,0,0". The window
            ' stays open, but ColorF is already updated even if the user later cancels.
            ColorF = CType(btnBack1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.B.ToString() + "|" +
                     CType(btnBack2.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.B.ToString() + "|" +
                     CType(btnBack3.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.B.ToString() + "|" +
                     CType(btnBack4.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.B.ToString() + "|" +
                     CType(btnFore1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.B.ToString()
        End If
    End Sub

    ''' <summary>
    ''' OK commits the orientation and the slider value. ColorF is not rebuilt here; it keeps
    ''' whatever the last swatch pick set, or its value from before the window opened.
    ''' </summary>
    Private Sub btn_Click(sender As Object, e As RoutedEventArgs) Handles btn.Click
        If rbH.IsChecked Then
            HV = "H"
        Else
            HV = "V"
        End If
        TF = sldTF.Value
        ' Setting DialogResult on a window shown with ShowDialog closes it and returns True to the
        ' caller.
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The first preset replaces all five swatches and closes at once. HV and TF are not written,
    ''' so orientation or slider changes made before clicking it are not saved.
    ''' </summary>
    Private Sub btnDef_Click(sender As Object, e As RoutedEventArgs) Handles btnDef.Click
        ' Every preset keeps the same alpha pattern as the swatch picker: 153 for the third
        ' background and 255 for the rest.
        btnBack1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 108, 182, 158))
        btnBack2.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 0))
        btnBack3.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(153, 189, 211, 204))
        btnBack4.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
        btnFore1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 0))
        ' Uses the same five-group "A,R,G,B" format and order as the swatch handler, so a reader
        ' of ColorF sees presets and manual picks alike.
        ColorF = CType(btnBack1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack2.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack3.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack4.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnFore1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.B.ToString()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The second preset follows the first one's steps with a different palette; like every preset,
    ''' it leaves HV and TF untouched.
    ''' </summary>
    Private Sub btnDef1_Click(sender As Object, e As RoutedEventArgs) Handles btnDef1.Click
        btnBack1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 182, 108, 108))
        btnBack2.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 105, 28, 4))
        btnBack3.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(153, 230, 194, 194))
        btnBack4.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 252, 235, 213))
        btnFore1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 82, 50, 50))
        ColorF = CType(btnBack1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack2.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack3.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack4.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnFore1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.B.ToString()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The third preset follows the same pattern with a grey palette.
    ''' </summary>
    Private Sub btnDef2_Click(sender As Object, e As RoutedEventArgs) Handles btnDef2.Click
        btnBack1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 194, 192, 192))
        btnBack2.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 156, 152, 152))
        btnBack3.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(153, 232, 232, 232))
        btnBack4.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
        btnFore1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 0))
        ColorF = CType(btnBack1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack2.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack3.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack4.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnFore1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.B.ToString()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The fourth preset follows the same pattern with a blue palette.
    ''' </summary>
    Private Sub btnDef3_Click(sender As Object, e As RoutedEventArgs) Handles btnDef3.Click
        btnBack1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 75, 85, 138))
        btnBack2.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 34, 36, 74))
        btnBack3.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(153, 185, 203, 245))
        btnBack4.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 245, 244, 255))
        btnFore1.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 12, 5, 59))
        ColorF = CType(btnBack1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack1.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack2.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack2.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack3.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack3.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnBack4.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnBack4.Background, SolidColorBrush).Color.B.ToString() + "|" +
                 CType(btnFore1.Background, SolidColorBrush).Color.A.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.R.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.G.ToString() + "," + CType(btnFore1.Background, SolidColorBrush).Color.B.ToString()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Resetting the slider to 1.2 raises ValueChanged, which sets the preview height to 12 × 1.2 =
    ''' 14.4. TF itself only changes if OK is pressed afterwards.
    ''' </summary>
    Private Sub btnTFD_Click(sender As Object, e As RoutedEventArgs) Handles btnTFD.Click
        sldTF.Value = 1.2
    End Sub

    ''' <summary>
    ''' Cancel leaves HV and TF as they were, but any ColorF already rebuilt by swatch picks in this
    ''' window stays changed.
    ''' </summary>
    Private Sub btnFin_Click(sender As Object, e As RoutedEventArgs) Handles btnFin.Click
        DialogResult = False
    End Sub

    ''' <summary>
    ''' The standard button empties ColorF instead of encoding the swatches, then closes with True.
    ''' </summary>
    Private Sub btnStandard_Click(sender As Object, e As RoutedEventArgs) Handles btnStandard.Click
        ColorF = ""
        ' Only ColorB1 is tested; ColorB2 to ColorF1 are used on the assumption that they are set
        ' together with it. The swatches are refreshed only for display, since the window closes
        ' right after.
        If Not IsNothing(ColorB1) Then
            btnBack1.Background = New SolidColorBrush(ColorB1)
            btnBack2.Background = New SolidColorBrush(ColorB2)
            btnBack3.Background = New SolidColorBrush(ColorB3)
            btnBack4.Background = New SolidColorBrush(ColorB4)
            btnFore1.Background = New SolidColorBrush(ColorF1)
        End If
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The preview box height follows the slider linearly at 12 units per step, so a value of 2
    ''' gives 24. WndColores_Loaded and btnTFD_Click both rely on this handler.
    ''' </summary>
    Private Sub sldTF_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldTF.ValueChanged
        vbTFD.Height = 12 * sldTF.Value
    End Sub
End Class
