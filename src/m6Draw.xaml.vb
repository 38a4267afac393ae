' An ink drawing pad over a picture, whose content is exchanged as a PNG in a memory stream.
' Setting Imagen clears the strokes, shows the stream as the picture and raises m6Draw_Changed.
' When the pad loses focus, Save renders the pad to a new PNG stream and raises the same event.
' Params is a "·"-separated string whose Color and Fondo fields are applied when the control
' loads. Editable and M6Enabled must both be true before the pad and tools are enabled.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class m6Draw

    Event m6Draw_Changed(ByVal sender As Object)
    Public Enum eParámetros
        Control = 0
        Color = 1
        Fondo = 2
    End Enum
    Private _AParams() As String
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            ' An index past the split array yields "" instead of throwing. For example, Params
            ' "m6Draw·Red" gives Color "Red" and Fondo "".
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Private _Imagen As IO.MemoryStream = Nothing
    Public Property Imagen As IO.MemoryStream
        Get
            Return _Imagen
        End Get
        Set(value As IO.MemoryStream)
            _Imagen = value
            ' Old strokes and the old picture are cleared first, so they never mix with the new
            ' image. Nothing leaves an empty pad.
            img.Source = Nothing
            pan.Strokes.Clear()
            If Not IsNothing(_Imagen) Then
                img.Source = BitmapFrame.Create(_Imagen)
            End If
            RaiseEvent m6Draw_Changed(Me)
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
            Return lbl.Text.ToString
        End Get
        Set(value As String)
            lbl.Text = value
        End Set
    End Property

    Private _Editable As Boolean
    Public Property Editable As Boolean
        Get
            Return _Editable
        End Get
        Set(value As Boolean)
            _Editable = value
            ' Both flags are combined. For example, Editable True with M6Enabled False keeps the
            ' pad and tools disabled.
            pan.IsEnabled = _Editable And _M6Enabled
            spTools.IsEnabled = _Editable And _M6Enabled
        End Set
    End Property
    Private _M6Enabled As Boolean = True
    Public Property M6Enabled As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value
            pan.IsEnabled = _Editable And _M6Enabled
            spTools.IsEnabled = _Editable And _M6Enabled
        End Set
    End Property
    Private _Params As String = ""
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' Fields are read by position, following the enum order: 0 Control, 1 Color, 2 Fondo.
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

    Public Property ToolTipC As String
        Get
            ' The tooltip reads back only while the button is shown. An empty or null set leaves
            ' the existing tooltip and visibility untouched.
            If Me.btnTT.Visibility = Visibility.Visible Then Return Me.btnTT.ToolTip.ToString Else Return ""
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        InitializeComponent()

        ' The default sets Control to "m6Draw" and leaves every other field empty.
        Params = "m6Draw····················"

    End Sub

    Private Sub m6Draw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' These are applied once, on Loaded. Params changed after loading does not recolour the
        ' pad.
        pan.DefaultDrawingAttributes.Color = ColorFrom(aParams(eParámetros.Color))
        pan.Background = New SolidColorBrush(ColorFrom(aParams(eParámetros.Fondo)))
    End Sub

    Private Sub btnNet_Button1_Click(sender As Object) Handles btnNet.Button1_Click
        ' Only the display is wiped here. Imagen and the change event wait until Save runs when
        ' the pad loses focus.
        img.Source = Nothing
        pan.Strokes.Clear()
    End Sub

    Private Sub pan_LostFocus(sender As Object, e As RoutedEventArgs) Handles pan.LostFocus
        Save()
    End Sub

    Private Sub pan_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles pan.SizeChanged
        ' The picture is kept at the pad's actual size as the pad resizes.
        img.Width = pan.ActualWidth
        img.Height = pan.ActualHeight
    End Sub

    Private Sub Save()
        Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(pan)
        ' CInt rounds the size, so a width of 0.4 becomes 0 and counts as nothing to render.
        If bounds.IsEmpty OrElse CInt(bounds.Width) < 1 OrElse CInt(bounds.Height) < 1 Then
            ' An empty pad, as after the clear button, holds no picture.
            If Not IsNothing(_Imagen) Then
                ' The event fires only when there was an image to drop, so saving an already empty
                ' pad raises nothing.
                _Imagen = Nothing
                RaiseEvent m6Draw_Changed(Me)
            End If
            Exit Sub
        End If
        ' At 96 dpi one device-independent unit is one pixel. For example, bounds of 300.6×200
        ' give a 301×200 bitmap.
        Dim dpi As Double = 96
        Dim rtb As New RenderTargetBitmap(CInt(bounds.Width), CInt(bounds.Height), dpi, dpi, PixelFormats.Default)
        Dim dv As New DrawingVisual
        ' Painting the pad through a VisualBrush into a rectangle at the origin puts its content
        ' at the bitmap's top-left corner, whatever the offset of the bounds.
        Using ctx As DrawingContext = dv.RenderOpen()
            Dim vb As New VisualBrush(pan)
            ctx.DrawRectangle(vb, Nothing, New Rect(New Point(), bounds.Size))
        End Using
        rtb.Render(dv)
        Dim png As New PngBitmapEncoder()
        png.Frames.Add(BitmapFrame.Create(rtb))

        ' Each save creates a new stream rather than writing into the previous one. The event
        ' fires even if the drawing did not change.
        _Imagen = New IO.MemoryStream()
        png.Save(_Imagen)
        RaiseEvent m6Draw_Changed(Me)

    End Sub
End Class
