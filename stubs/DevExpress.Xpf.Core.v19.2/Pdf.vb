' Stand-in for the DevExpress WPF PDF viewer (DevExpress.Xpf.PdfViewer): the viewer control as src/ uses it.
' Plain behaviour: properties hold what is set; no document is read or shown.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevExpress.Xpf.PdfViewer

    Public Class PdfViewerControl
        Inherits Control

        Public Property CurrentPageNumber As Integer
        Public Property DocumentSource As Object

        ''' <summary>No document is read, so there are no pages.</summary>
        Public ReadOnly Property PageCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Event CurrentPageNumberChanged As RoutedEventHandler
        Public Event DocumentLoaded As RoutedEventHandler
    End Class

End Namespace
