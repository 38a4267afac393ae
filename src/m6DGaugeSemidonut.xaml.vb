Partial Public Class m6DGaugeSemidonut

End Class
