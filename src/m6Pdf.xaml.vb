''' <summary>
''' Shows a PDF in the viewer and tracks which pages have been displayed. Setting Documento loads
''' the source. When the viewer reports a loaded document, a string of "0" characters is built, one
''' per page. Each later page change marks that page with "1", updates the page counter text and
''' raises m6Pdf_Changed with the whole string, so listeners receive the state of every page at
''' once. Params splits a "·"-separated string that the indexer reads by position.
''' </summary>
Public Class m6Pdf
    Public Event m6Pdf_Changed(sender As Object, sEvento As String)

    Public AccionesChanged As New Collection
    Enum eParámetros
        Control
        Documento
    End Enum

    Private _AParams As String()
    Default ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Private _Documento As String = ""

    Public Property Documento As String
        Get
            Return _Documento
        End Get
        Set(value As String)
            _Documento = value.Trim

            If String.IsNullOrEmpty(_Documento) Then
                viewer.DocumentSource = Nothing
            Else
                ' Both http and https addresses become a Uri. Other text, such as a file path, is
                ' passed to the viewer as a string.
                If _Documento.StartsWith("http") Then
                    Dim src = New Uri(_Documento)
                    viewer.DocumentSource = src
                Else
                    viewer.DocumentSource = _Documento
                End If
            End If
        End Set
    End Property

    Private _LinkDB As String = ""
    Public Property LinkDB As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property

    Public Property Descripción As String
        Get
            Return txt.Text.ToString
        End Get
        Set(value As String)
            txt.Text = value
        End Set
    End Property

    Private _Params As String = ""
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value

            _AParams = value.Split("·"c)

        End Set
    End Property

    Private _VarSet As Boolean
    Public Property VarSet As Boolean
        Get
            Return _VarSet
        End Get
        Set(value As Boolean)
            _VarSet = value
        End Set
    End Property

    ''' <summary>
    ''' One character per page, where "1" means the page has been shown. It stays empty until a
    ''' document loads.
    ''' </summary>
    Private _Pages As String = ""
    Public Property ToolTipC As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Null or empty input is ignored, so this setter can show the button but never hides
            ' it again.
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning the placeholder to Params creates the field array before any indexer call.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        Me.Params = "m6PDF····················"

    End Sub
    Private Sub viewer_CurrentPageNumberChanged(sender As Object, e As RoutedEventArgs) Handles viewer.CurrentPageNumberChanged
        ' Page changes that arrive before a document has loaded are ignored.
        If String.IsNullOrEmpty(_Pages) Then Return

        txt1.Text = viewer.CurrentPageNumber.ToString & " / " & viewer.PageCount.ToString
        If viewer.PageCount > 0 Then
            ' Overwrites only the current page's character. For example, with 4 pages, page 3 and
            ' "0100": "01" & "1" & "0" gives "0110".
            _Pages = _Pages.Substring(0, viewer.CurrentPageNumber - 1) & "1" & _Pages.Substring(viewer.CurrentPageNumber)
            RaiseEvent m6Pdf_Changed(Me, _Pages)
        End If
    End Sub

    Private Sub viewer_DocumentLoaded(sender As Object, e As RoutedEventArgs) Handles viewer.DocumentLoaded
        ' The handler is called directly so that the first page is marked and reported straight
        ' after loading. With zero pages the string stays empty, and the call returns at once.
        _Pages = StrDup(viewer.PageCount, "0"c)
        viewer_CurrentPageNumberChanged(viewer, Nothing)
    End Sub
End Class
