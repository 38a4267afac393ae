''' <summary>
''' The store that m6Grid2's GridControl keeps among its resources under the key "fd5Store".
''' </summary>
Public Class fd5Store
End Class
