Partial Public Class frmDashboard

End Class
