' A WPF map icon that shows an image, caption and optional favourite button at either a fixed
' pixel position or a position given as fractions of the map size. The constructors pick the
' positioning mode and load the picture, then set Tamaño and ToolTip, which lay out the image and
' caption. Mouse handlers change the background shade and raise Activa on hover, raise Click only
' when press and release both happen inside the control, and the favourite button raises Favorito.
' Colorea can later tint the stored picture and replace the displayed image.
Imports System.IO
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows

Public Class MapIcon

    ''' <summary>
    ''' Values 0 to 4 in declaration order; the first constructor accepts an integer colour only
    ''' inside that range.
    ''' </summary>
    Public Enum eColores
        kNormal
        KRojo
        kVerde
        kAmbar
        kAzul
    End Enum
    Public Event Click(sender As Object)
    Public Event Activa(sender As Object)
    ''' <summary>
    ''' nFavorito is 1 when the favourite is switched off and 2 when switched on, the same codes the
    ''' last constructor takes for its initial state.
    ''' </summary>
    Public Event Favorito(sender As Object, nFavorito As Integer)


    ''' <summary>
    ''' True for the three constructors taking pixel X and Y; False for the first one, which takes
    ''' fractional FX and FY; Location and FX/FY branch on it.
    ''' </summary>
    Private ReadOnly _Fix As Boolean
    ''' <summary>
    ''' Set on left button down, cleared on mouse leave, so a release only counts as a click if the
    ''' pointer stayed over the control.
    ''' </summary>
    Private _Pressed As Boolean

    Private _X As Integer
    Private _Y As Integer
    Private _Color As eColores
    Private _Estado As Char
    Private ReadOnly _FX As Single
    Private ReadOnly _FY As Single
    Private _Imagen As BitmapFrame
    Private _Nombre As String
    ''' <summary>
    ''' Encoded picture bytes that Colorea reads back to build a tinted bitmap; Nothing when the
    ''' last constructor is used, which turns tinting off.
    ''' </summary>
    Private ReadOnly _Pic As MemoryStream
    Private _ProcesoWF As Integer = 0

    Public Property X As Integer
        Get
            Return _X
        End Get
        Set(value As Integer)
            _X = value
        End Set
    End Property
    Public Property Y As Integer
        Get
            Return _Y
        End Get
        Set(value As Integer)
            _Y = value
        End Set
    End Property
    Public Property Color As eColores
        Get
            Return _Color
        End Get
        Set(value As eColores)
            _Color = value
        End Set
    End Property
    Public Property Estado As Char
        Get
            Return _Estado
        End Get
        Set(value As Char)
            _Estado = value
        End Set
    End Property
    Public ReadOnly Property FX As Single
        Get
            ' In fixed mode this returns the pixel X, not a fraction, so callers must know the
            ' mode before using it as a ratio.
            Return IIf(_Fix, _X, _FX)
        End Get
    End Property
    Public ReadOnly Property FY As Single
        Get
            Return IIf(_Fix, _Y, _FY)
        End Get
    End Property
    Public Property Imagen As BitmapFrame
        Get
            Return _Imagen
        End Get
        Set(value As BitmapFrame)
            _Imagen = value
            ' Assigning Nothing keeps the previous image on screen while clearing the stored
            ' frame.
            If Not IsNothing(value) Then
                img.Source = _Imagen
                img.Opacity = 1
            End If
        End Set
    End Property
    Public Property ImagenL As BitmapFrame
        Get
            Return imgL.Source
        End Get
        Set(value As BitmapFrame)
            ' The small side image only becomes visible once a frame is set, and Tamaño reads that
            ' visibility, so it must be set before Tamaño.
            If Not IsNothing(value) Then
                imgL.Source = value
                imgL.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public ReadOnly Property ImageSize As System.Drawing.Size
        Get
            Return New System.Drawing.Size(_Tamaño, _Tamaño)
        End Get
    End Property
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public ReadOnly Property Pic As MemoryStream
        Get
            Return _Pic
        End Get
    End Property
    Public Property ProcesoWF As Integer
        Get
            Return _ProcesoWF
        End Get
        Set(value As Integer)
            _ProcesoWF = value
        End Set
    End Property


    Private _Tamaño As Integer
    Public Property Tamaño As Integer
        Get
            Return _Tamaño
        End Get
        Set(value As Integer)
            _Tamaño = value
            img.Width = _Tamaño
            img.Height = _Tamaño
            ' Leaves 30 units for the side image when it is visible; for example Tamaño 120 gives
            ' a caption width of 90, otherwise 120.
            txt.Width = _Tamaño - CInt(IIf(imgL.Visibility = Visibility.Visible, 30, 0))
        End Set
    End Property

    Private _ToolTip As String
    Public Property ToolTip As String
        Get
            Return _ToolTip
        End Get
        Set(value As String)
            _ToolTip = value
            ' This single character switches the caption to the Wingdings font and empties its
            ' text instead of showing the string.
            If _ToolTip = "«" Then
                txt.FontFamily = New Media.FontFamily("Wingdings")
                txt.FontSize = 14
                txt.FontWeight = FontWeights.Bold
                txt.Text = ""
                ' Centring the caption vertically only happens when there is no main image, so an
                ' icon with a picture keeps its XAML alignment.
                If IsNothing(_Imagen) Then
                    txt.VerticalAlignment = VerticalAlignment.Center
                End If
            Else
                txt.Text = _ToolTip
                If IsNothing(_Imagen) Then
                    txt.FontFamily = New Media.FontFamily("Segoe UI")
                    txt.FontSize = 14
                    txt.FontWeight = FontWeights.Bold
                    txt.VerticalAlignment = VerticalAlignment.Center
                End If
            End If
        End Set
    End Property

    Public Sub New(ByVal nFX_value As Single, ByVal nFY_value As Single, ByVal msImagen_value As MemoryStream, ByVal nTamaño_value As Integer, ByVal sNombre_value As String, ByVal sToolTip_value As String, Optional ByVal nColor_value As Integer = eColores.kNormal, Optional ByVal cEstado_value As Char = " "c)
        _Fix = False
        _X = 0
        _Y = 0
        _FX = nFX_value
        _FY = nFY_value
        _Nombre = sNombre_value
        _Estado = cEstado_value
        _Pic = msImagen_value
        ' An out-of-range value leaves _Color at its default kNormal, so no tint is applied later.
        If nColor_value >= 0 And nColor_value <= 4 Then
            _Color = nColor_value
        End If
        InitializeComponent()
        Imagen = BitmapFrame.Create(msImagen_value)
        Tamaño = nTamaño_value
        ToolTip = sToolTip_value
    End Sub

    Public Sub New(ByVal nX_value As Integer, ByVal nY_value As Integer, ByVal msImagen_value As MemoryStream, ByVal nTamaño_value As Integer, ByVal sNombre_value As String, ByVal sToolTip_value As String, Optional ByVal lMark As Boolean = False)
        _Fix = True
        _Color = eColores.kNormal
        _Pressed = False
        _X = nX_value
        _Y = nY_value
        _Nombre = sNombre_value
        _Estado = " "c
        _Pic = msImagen_value
        InitializeComponent()
        Imagen = BitmapFrame.Create(msImagen_value)
        Tamaño = nTamaño_value
        ToolTip = sToolTip_value
        If lMark Then
            imgM.Visibility = Visibility.Visible
        End If
    End Sub

    Public Sub New(ByVal nX_value As Integer, ByVal nY_value As Integer, ByVal msImagen_value As BitmapFrame, ByVal nTamaño_value As Integer, ByVal sNombre_value As String, ByVal sToolTip_value As String)
        _Fix = True
        _Color = eColores.kNormal
        _Pressed = False
        _X = nX_value
        _Y = nY_value
        _Nombre = sNombre_value
        _Estado = " "c
        ' A fresh stream is filled below with a PNG encoding of the frame so Pic and Colorea work
        ' as they do for stream-based icons.
        _Pic = New MemoryStream
        InitializeComponent()
        Imagen = msImagen_value
        Tamaño = nTamaño_value
        ToolTip = sToolTip_value
        If Not IsNothing(msImagen_value) Then

            Dim eEncoder As New PngBitmapEncoder
            eEncoder.Frames.Add(msImagen_value)
            eEncoder.Save(_Pic)
            ' Rewound so a later reader, such as the Bitmap in Colorea, starts from the PNG
            ' header.
            _Pic.Position = 0

        End If
    End Sub

    Public Sub New(ByVal nX_value As Integer, ByVal nY_value As Integer, ByVal nTamaño_value As Integer, ByVal sNombre_value As String, ByVal sToolTip_value As String, ByVal nProcesoWF_value As Integer, nFavoritos As Integer, Optional ByVal msImagen_value As MemoryStream = Nothing, Optional ByVal lMark As Boolean = False)
        _Fix = True
        _Color = eColores.kNormal
        _Pressed = False
        _X = nX_value
        _Y = nY_value
        _Nombre = sNombre_value
        _Estado = " "c
        _Pic = Nothing
        _ProcesoWF = nProcesoWF_value

        InitializeComponent()

        ' ImagenL is assigned before Tamaño so the caption width already allows for the side
        ' image.
        If Not IsNothing(msImagen_value) Then ImagenL = BitmapFrame.Create(msImagen_value)
        Tamaño = nTamaño_value
        ToolTip = sToolTip_value

        ' 0 hides the favourite button, 1 shows it off, 2 shows it on; any other value leaves the
        ' XAML default visibility.
        Select Case nFavoritos
            Case 0
                btnFavorito.Visibility = Visibility.Hidden
            Case 1
                btnFavorito.Tipo = "FavoritoOff"
                btnFavorito.Visibility = Visibility.Visible
            Case 2
                btnFavorito.Tipo = "FavoritoOn"
                btnFavorito.Visibility = Visibility.Visible
        End Select

        If lMark Then imgM.Visibility = Visibility.Visible

    End Sub

    Private Sub btnFavorito_Button1_Click(sender As Object) Handles btnFavorito.Button1_Click

        ' Toggles the button state and reports the new state with the same 1/2 codes used at
        ' construction.
        If btnFavorito.Tipo = "FavoritoOn" Then
            btnFavorito.Tipo = "FavoritoOff"
            RaiseEvent Favorito(Me, 1)
        Else
            btnFavorito.Tipo = "FavoritoOn"
            RaiseEvent Favorito(Me, 2)
        End If

    End Sub

    Private Sub m6MapIcon_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        ' The brush colour comes from an application resource, so the key Back3 must exist in the
        ' application resources.
        bd.Background = New Media.SolidColorBrush(Application.Current.Resources("Back3"))
        RaiseEvent Activa(Me)
    End Sub

    Private Sub m6MapIcon_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        bd.Background = New Media.SolidColorBrush(Media.Colors.Transparent)
        ' Dragging out of the control cancels a pending click.
        _Pressed = False
    End Sub

    Private Sub m6MapIcon_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        bd.Background = New Media.SolidColorBrush(Application.Current.Resources("Back1"))
        _Pressed = True
    End Sub

    Private Sub m6MapIcon_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp

        ' Static here is per instance and blocks re-entry while the Click handlers run, so a
        ' nested button-up during RaiseEvent is ignored.
        Static Cerrojo As Boolean = False
        If Not Cerrojo Then
            Cerrojo = True
            bd.Background = New Media.SolidColorBrush(Application.Current.Resources("Back3"))
            ' A release that was not preceded by a press on this control, for example a drag
            ' started elsewhere, only restores the hover shade.
            If _Pressed Then
                _Pressed = False
                RaiseEvent Click(Me)
            End If
            Cerrojo = False
        End If
    End Sub

    <System.Runtime.InteropServices.DllImport("gdi32", EntryPoint:="DeleteObject")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    Private Shared Function BitmapToBitmapSource(ByVal bmp As Bitmap) As BitmapSource
        Dim hBitmap As IntPtr = bmp.GetHbitmap()
        Dim options As BitmapSizeOptions = BitmapSizeOptions.FromEmptyOptions()
        Dim bmpSource As BitmapSource = Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, options)
        ' The source holds its own copy of the pixels, so the GDI bitmap is released here.
        DeleteObject(hBitmap)
        ' Freezing makes the source immutable so WPF can use it without further change tracking
        ' and from any thread.
        bmpSource.Freeze()
        Return bmpSource
    End Function

    ''' <summary>
    ''' When lAutomenú is False the border is removed and the image tooltip is set to the name, a
    ''' line break and the caption text.
    ''' </summary>
    Public Sub Colorea(ByVal lAutomenú As Boolean)
        If Not lAutomenú Then
            bd.BorderBrush = Nothing
            img.ToolTip = _Nombre & vbCrLf & _ToolTip
        End If

        ' Needs both a non-normal colour and stored picture bytes; icons built by the last
        ' constructor have no bytes and are never tinted.
        If _Color <> eColores.kNormal And Not IsNothing(_Pic) Then
            ' Reads the stored bytes into a GDI+ bitmap, which is changed in place pixel by pixel
            ' and then converted for WPF.
            Dim bmp As New Bitmap(_Pic)
            With bmp
                For NX = 0 To .Width - 1
                    For NY = 0 To .Height - 1
                        Dim Color As System.Drawing.Color = .GetPixel(NX, NY)
                        ' Only fully transparent black pixels are skipped; every other pixel is
                        ' blended.
                        If Not (Color.A = 0 And Color.R = 0 And Color.G = 0 And Color.B = 0) Then
                            Select Case _Color
                                Case eColores.kAmbar
                                    ' Each channel is bitwise ORed with the named colour; with
                                    ' Orange (255,165,0), a pixel (10,20,30) becomes (255,181,30),
                                    ' and alpha is kept.
                                    .SetPixel(NX, NY, System.Drawing.Color.FromArgb(Color.A, Color.R Or System.Drawing.Color.Orange.R, Color.G Or System.Drawing.Color.Orange.G, Color.B Or System.Drawing.Color.Orange.B))
                                Case eColores.kAzul
                                    .SetPixel(NX, NY, System.Drawing.Color.FromArgb(Color.A, Color.R Or System.Drawing.Color.Blue.R, Color.G Or System.Drawing.Color.Blue.G, Color.B Or System.Drawing.Color.Blue.B))
                                Case eColores.KRojo
                                    .SetPixel(NX, NY, System.Drawing.Color.FromArgb(Color.A, Color.R Or System.Drawing.Color.Red.R, Color.G Or System.Drawing.Color.Red.G, Color.B Or System.Drawing.Color.Red.B))
                                Case eColores.kVerde
                                    .SetPixel(NX, NY, System.Drawing.Color.FromArgb(Color.A, Color.R Or System.Drawing.Color.Green.R, Color.G Or System.Drawing.Color.Green.G, Color.B Or System.Drawing.Color.Green.B))
                            End Select
                        End If
                    Next NY
                Next NX
            End With
            ' Replaces only the displayed source; _Imagen still holds the untinted frame.
            img.Source = BitmapToBitmapSource(bmp)
        End If
    End Sub

    ''' <summary>
    ''' Returns the top-left corner that centres the icon on its point; in fixed mode X 100 and
    ''' Tamaño 32 give 84, otherwise FX 0.5 on width 800 gives 400 - 16 = 384.
    ''' </summary>
    Public Function Location(ByVal nWidth As Double, ByVal nHeight As Double) As System.Drawing.Point
        If _Fix Then
            ' The halved size is a Double, so the result is converted to Integer with rounding
            ' when the Point is built.
            Return New System.Drawing.Point(_X - _Tamaño / 2, _Y - _Tamaño / 2)
        Else
            Return New System.Drawing.Point((_FX * nWidth) - _Tamaño / 2, (_FY * nHeight) - _Tamaño / 2)
        End If
    End Function

    Public Function Size() As System.Windows.Size
        Dim nImage As New Controls.Image
        ' Measures a new frame built from the stored image, so the result is the picture's own
        ' width and height in WPF units, not the on-screen Tamaño.
        nImage.Source = BitmapFrame.Create(_Imagen)
        Return New System.Windows.Size(nImage.Source.Width, nImage.Source.Height)
    End Function

End Class
