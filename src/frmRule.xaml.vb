''' <summary>
''' Declares the window class, which has no members or behaviour of its own here.
''' </summary>
Public Class frmRule

End Class
