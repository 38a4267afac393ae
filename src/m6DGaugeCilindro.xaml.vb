Partial Public Class m6DGaugeCilindro

End Class
