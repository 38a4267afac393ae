Partial Public Class m6dGaugeLineal

End Class
