' Stand-in for the WPF Toolkit charting (System.Windows.Controls.DataVisualization.Toolkit): plain controls that hold their series; they draw nothing.
Namespace System.Windows.Controls.DataVisualization.Charting
    Public Class Chart
        Inherits System.Windows.Controls.Control
    End Class
End Namespace
