''' <summary>
''' A menu entry control. The key, subkey, title, default flag and hidden-count values live in plain
''' fields, while Texto and Imagen read and write the tb text block and img image of the XAML layout
''' directly. The four-argument constructor stores the key and default flag first, builds the
''' layout, and then fills the text and the image from an optional stream. Mark is consulted only
''' when the control loads, where it decides whether the imgM marker is shown.
''' </summary>
Public Class ItemMenú
    Private _Key As String = ""
    Private _SubKey As Integer = 0
    Private _Título As String = ""
    Private _TítuloN As Integer = 0
    Private _Defecto As Boolean = False
    ''' <summary>
    ''' Starts at -1 rather than 0, and nothing in this class reads it.
    ''' </summary>
    Private _NumNoVisible As Integer = -1
    Public Property Mark As Boolean
        Get
            Return _Mark
        End Get
        Set(ByVal value As Boolean)
            _Mark = value
        End Set
    End Property
    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property
    Public Property Texto As String
        Get
            Return tb.Text
        End Get
        Set(ByVal value As String)
            tb.Text = value
        End Set
    End Property
    Public Property SubKey As Integer
        Get
            Return _SubKey
        End Get
        Set(ByVal value As Integer)
            _SubKey = value
        End Set
    End Property
    Public Property TítuloS As String
        Get
            Return _Título
        End Get
        Set(ByVal value As String)
            _Título = value
        End Set
    End Property
    Public Property TítuloN As Integer
        Get
            Return _TítuloN
        End Get
        Set(ByVal value As Integer)
            _TítuloN = value
        End Set
    End Property
    Public Property Defecto As Boolean
        Get
            Return _Defecto
        End Get
        Set(ByVal value As Boolean)
            _Defecto = value
        End Set
    End Property
    Public Property NumNoVisible As Integer
        Get
            Return _NumNoVisible
        End Get
        Set(ByVal value As Integer)
            _NumNoVisible = value
        End Set
    End Property

    Public Property Imagen As System.Windows.Media.Imaging.BitmapFrame
        Get
            Return img.Source
        End Get
        Set(ByVal value As System.Windows.Media.Imaging.BitmapFrame)
            img.Source = value
            ' Visibility is only ever switched on here; assigning Nothing clears the source but
            ' leaves img at whatever visibility it already had.
            If Not IsNothing(value) Then
                img.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property
    Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub
    Sub New(ByVal sKey As String, ByVal sTexto As String, ByVal lDefecto As Boolean, ByVal msImagen As System.IO.MemoryStream)
        _Key = sKey
        Me._Defecto = lDefecto
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Texto and Imagen go through tb and img, which exist only after InitializeComponent, so
        ' they are set after that call, while the plain fields can be set before it.
        Me.Texto = sTexto

        If IsNothing(msImagen) Then
            Me.Imagen = Nothing
        Else
            Me.Imagen = System.Windows.Media.Imaging.BitmapFrame.Create(msImagen)
        End If

    End Sub
    Private _Mark As Boolean = False
    Private Sub ItemMenú_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Mark is read once, at Loaded: setting it afterwards does not show imgM, and setting it
        ' to False never hides the marker.
        If _Mark Then
            imgM.Visibility = Windows.Visibility.Visible
        End If
    End Sub
End Class
