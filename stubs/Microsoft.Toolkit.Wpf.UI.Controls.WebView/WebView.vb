' Stand-in for the Toolkit's WPF WebView (Microsoft.Toolkit.Wpf.UI.Controls.WebView): a plain control; it loads and shows no page.
Imports Microsoft.Toolkit.Win32.UI.Controls.Interop.WinRT

Namespace Microsoft.Toolkit.Wpf.UI.Controls
    Public Class WebView
        Inherits System.Windows.Controls.Control

        ''' <summary>Raised when a page has loaded; the stand-in loads none, so it is never raised.</summary>
        Public Event NavigationCompleted As EventHandler(Of WebViewControlNavigationCompletedEventArgs)

        ''' <summary>Loads a page; the stand-in has no browser, so nothing is loaded.</summary>
        Public Sub Navigate(source As Uri)
        End Sub

        ''' <summary>The script's result is what the caller reads; the stand-in has no page to run it on.</summary>
        Public Function InvokeScript(scriptName As String, ParamArray arguments As String()) As String
            Throw New NotSupportedException("The WebView stand-in has no page to run a script on.")
        End Function
    End Class
End Namespace
