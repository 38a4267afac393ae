' Stand-in for the mshtml interop assembly: the document interface that m6Html reaches through the WPF WebBrowser.
Namespace mshtml
    Public Interface HTMLDocument
    End Interface
End Namespace
