' Declares gauge classes that share names with the XAML partial classes, and gives the indicator a
' State that maps Value's position between Mínimo and Máximo to an IndicatorState.
Imports DevExpress.Xpf.Gauges
Imports System.Math
Imports System.Windows.Controls
Public Class m6GaugeBullet

End Class
Public Class m6DGaugeRadial

End Class
Public Class m6DGaugeSemidonut

End Class
Public Class m6DGaugeTermometro

End Class
Public Class m6dGaugeLineal

End Class
Public Class m6DGaugeCilindro

End Class
Public Class m6DGaugeNumeric

End Class
Public Class m6DGaugeIndicator
    Public Property Máximo As Double = 0
    Public Property Mínimo As Double = 0
    Public Property Value As Double = 0

    Public ReadOnly Property State As Integer
        Get
            ' Out-of-range values and a zero-width range give Off before the division below is
            ' reached.
            If Value > Máximo Or Value < Mínimo Or Máximo - Mínimo = 0 Then
                Return IndicatorState.Off
            End If
            ' Scales to 0–2 and rounds to even; with range 0–100, Value 25 gives 0.5→0 (Normal),
            ' 30 gives Warning, 75 gives 1.5→2 (Alert).
            Select Case CInt(Round((Value - Mínimo) * 2 / (Máximo - Mínimo), 0)) + 1
                Case 1
                    Return IndicatorState.Normal
                Case 2
                    Return IndicatorState.Warning
                Case 3
                    Return IndicatorState.Alert
                Case Else
                    Return IndicatorState.Off
            End Select
        End Get
    End Property
End Class
