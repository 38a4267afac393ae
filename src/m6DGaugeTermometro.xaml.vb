Partial Public Class m6DGaugeTermometro

End Class
