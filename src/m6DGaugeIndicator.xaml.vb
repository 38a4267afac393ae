Partial Public Class m6DGaugeIndicator

End Class
