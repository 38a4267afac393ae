Partial Public Class m6FreeGrid

End Class
