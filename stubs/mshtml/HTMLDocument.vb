' Stand-in for the mshtml interop assembly (Microsoft.mshtml): the document interfaces that m6Html reaches through the WPF WebBrowser.
Namespace mshtml
    Public Interface HTMLDocument
        Property designMode As String
        ReadOnly Property documentElement As IHTMLElement
        ReadOnly Property activeElement As IHTMLElement
        ReadOnly Property selection As IHTMLSelectionObject
        Function execCommand(cmdID As String, showUI As Boolean, value As Object) As Boolean
    End Interface

    Public Interface IHTMLElement
        ReadOnly Property outerHTML As String
        Sub focus()
    End Interface

    Public Interface IHTMLSelectionObject
        ''' <summary>A text range (IHTMLTxtRange) or, when a control such as an image is selected, a control range (IHTMLControlRange).</summary>
        Function createRange() As Object
        Sub empty()
    End Interface

    Public Interface IHTMLTxtRange
        Function execCommand(cmdID As String, showUI As Boolean, value As Object) As Boolean
        Function queryCommandValue(cmdID As String) As Object
    End Interface

    Public Interface IHTMLControlRange
        Function execCommand(cmdID As String, showUI As Boolean, value As Object) As Boolean
    End Interface
End Namespace
