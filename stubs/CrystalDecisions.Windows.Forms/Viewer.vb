' Stand-in for Crystal Reports' WinForms viewer (CrystalDecisions.Windows.Forms): a plain control that holds what it is given.
Namespace CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.Control
        Public Property ReportSource As Object
        Public Property ShowRefreshButton As Boolean = True
        Public Property ZoomFactor As Integer = 100
        Public Sub Zoom(ZoomFactor As Integer)
            Me.ZoomFactor = ZoomFactor
        End Sub
    End Class
End Namespace
