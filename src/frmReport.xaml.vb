' When the window loads, this code hides the refresh button of the viewer named cr and sets up the
' report viewer rv for remote processing.
Imports CrystalDecisions.CrystalReports.Engine
Imports Dralefen.Datos

Public Class frmReport

    Private Sub frmReport_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        cr.ShowRefreshButton = False

        '    ''declaro el reportViewer
        With rv
            .BackColor = System.Drawing.Color.White
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            ' Remote mode makes rv get its reports from a report server rather than processing
            ' them locally.
            .ProcessingMode = Microsoft.Reporting.WinForms.ProcessingMode.Remote

        End With
    End Sub

End Class
