Partial Public Class m6DGaugeNumeric

End Class
