' Stand-in for Crystal Reports' WinForms viewer (CrystalDecisions.Windows.Forms): a plain control that holds the report it is given; it shows nothing.
Namespace CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.Control
        Public Property ReportSource As Object
        Public Property ShowRefreshButton As Boolean
        ''' <summary>Sets the zoom of the shown report; the stand-in shows none, so nothing changes.</summary>
        Public Sub Zoom(ZoomFactor As Integer)
        End Sub
    End Class
End Namespace
