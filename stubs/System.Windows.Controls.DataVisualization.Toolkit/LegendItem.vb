' Stand-in for the WPF Toolkit's legend entry (System.Windows.Controls.DataVisualization.LegendItem): a plain content control.
Namespace System.Windows.Controls.DataVisualization
    Public Class LegendItem
        Inherits System.Windows.Controls.ContentControl
    End Class
End Namespace
