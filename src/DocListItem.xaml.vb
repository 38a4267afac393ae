' Shows one document as a row with a type icon and its name as text. The constructor stores the
' given bytes in Image, builds the XAML parts, asks TipoDoc for the document type and loads the
' matching icon from the Images folder, then writes the name into the text element. Document reads
' and writes that text element directly, so the name is never stored anywhere else.
Imports Dralefen.Datos.Datos
Imports Dralefen.Datos.Datos.TipusEntitat
Public Class DocListItem
    ''' <summary>
    ''' Es el Documento que se desea mostrar
    ''' </summary>
    Public Property Document() As String
        Get
            ' The value comes from the text element, so it always matches what is on screen,
            ' including the name set by the constructor.
            Return txt.Text
        End Get
        Set(ByVal value As String)
            txt.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Forzar el icono de tipo de documento
    ''' </summary>
    Property Image As Byte()
    ''' <summary>
    ''' The image bytes are only stored in Image; the icon shown is picked from the document string
    ''' alone.
    ''' </summary>
    Public Sub New(Doc_value As String, Image_value As Byte())
        _Image = Image_value
        ' Llamada necesaria para inicializar componentes
        InitializeComponent()

        ' InitializeComponent must already have run, because pic and txt only exist after it. A
        ' type with no Case here leaves pic.Source as the XAML set it.
        Select Case TipoDoc(Doc_value)
            Case eDocumentos.Acrobat
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/acroread.png", UriKind.Relative))
            Case eDocumentos.Excel
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Excel.png", UriKind.Relative))
            Case eDocumentos.Htm
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/ie.png", UriKind.Relative))
            Case eDocumentos.Imágen
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/generic_picture.png", UriKind.Relative))
            Case eDocumentos.Ninguno
                ' Ninguno clears the icon instead of showing a placeholder, so a document with no
                ' type appears as text only.
                pic.Source = Nothing
            Case eDocumentos.Outlook
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Outlook.png", UriKind.Relative))
            Case eDocumentos.PowerPoint
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/PowerPoint.png", UriKind.Relative))
            Case eDocumentos.Texto
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/NotePad.png", UriKind.Relative))
            Case eDocumentos.Video
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/VideoCamara.png", UriKind.Relative))
            Case eDocumentos.Visio
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Visio.png", UriKind.Relative))
            Case eDocumentos.Word
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Word.png", UriKind.Relative))
            Case eDocumentos.Rar
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Rar.png", UriKind.Relative))
            Case eDocumentos.Zip
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/Zip.png", UriKind.Relative))
            Case eDocumentos.OOWritter
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/OpenOffice writter.png", UriKind.Relative))
            Case eDocumentos.OOImpressD
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/OpenOffice impress d.png", UriKind.Relative))
            Case eDocumentos.OOCalc
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/OpenOffice calc.png", UriKind.Relative))
            Case eDocumentos.OOImpressP
                pic.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("../Images/OpenOffice impress p.png", UriKind.Relative))
        End Select

        ' The text is set after the icon, with the same effect as assigning Document.
        txt.Text = Doc_value
    End Sub
End Class
