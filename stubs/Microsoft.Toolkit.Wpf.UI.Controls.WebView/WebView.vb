' Stand-in for the Toolkit's WPF WebView (Microsoft.Toolkit.Wpf.UI.Controls.WebView): a plain control; it shows no page.
Namespace Microsoft.Toolkit.Wpf.UI.Controls
    Public Class WebView
        Inherits System.Windows.Controls.Control
    End Class
End Namespace
