Partial Public Class m6DGaugeRadial

End Class
