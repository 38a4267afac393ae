' Stand-in for Microsoft.ReportViewer.WinForms: a plain control that holds what it is given; it renders nothing.
Namespace Microsoft.Reporting.WinForms
    Public Class ReportViewer
        Inherits System.Windows.Forms.Control
    End Class
End Namespace
