' Stand-in for the Toolkit's WinRT interop types (Microsoft.Toolkit.Win32.UI.Controls.Interop.WinRT): the arguments of the WebView's NavigationCompleted event.
Namespace Microsoft.Toolkit.Win32.UI.Controls.Interop.WinRT
    Public NotInheritable Class WebViewControlNavigationCompletedEventArgs
        Inherits EventArgs
        ''' <summary>The address of the page that loaded.</summary>
        Public ReadOnly Property Uri As Uri
    End Class
End Namespace
