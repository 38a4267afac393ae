' A WPF control that shows a picture or a plain color in a square panel and lets the user replace
' it through a button. The "·"-separated Params string picks the mode. Color "S" opens a color
' picker. File "S" keeps the chosen path and loads the bitmap from it. Otherwise the file's bytes
' are held in a MemoryStream, and Size caps the file length in kB. The ColorImagen and Imagen
' setters, and FileImagen when given a path, raise m6Picture_Changed and set DataModificado.
' Editable and M6Enabled together gate the button, and DoDrag starts a drag that carries the
' control itself.
Imports System.Windows.Controls.Primitives
Imports System.IO
Public Class m6Picture

    ''' <summary>
    ''' Positions of the fields in the Params string after it is split on "·": Control is index 0,
    ''' Color 1, File 2 and Size 3.
    ''' </summary>
    Public Enum eParámetros
        Control
        Color
        File
        Size
    End Enum
    Public Event m6Picture_Changed(sender As Object)
    Public Event m6Picture_Click(sender As Object)
    Public AccionesChanged As New Collection
    Public AccionesClick As New Collection
    ''' <summary>
    ''' Set to True by the picture and color setters and by the color dialog; only the
    ''' DataModificado property clears it.
    ''' </summary>
    Private _DataModificado As Boolean = False
    Private _DataRW As m6DataRW = Nothing
    Private _Editable As Boolean = True
    Private _Imagen As MemoryStream = Nothing
    Private _LinkDB As String = ""
    Private _M6Enabled As Boolean = True
    Private _Params As String
    ''' <summary>
    ''' Rebuilt by the Params setter each time, so it always matches _Params.
    ''' </summary>
    Private _AParams() As String
    Private _Tamaño As Integer
    Private _VarSet As Boolean = False

    Default Public ReadOnly Property AParams(Indice As eParámetros) As String
        Get
            ' Indexes past the end of the split array give "" instead of throwing. For example,
            ' "m6Picture·S" splits into two items, so Color reads "S" while File and Size read ""
            ' and their options stay off.
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property ColorImagen() As Integer
        Get
            ' Relies on Background being a SolidColorBrush, which is the only brush type this
            ' class assigns to it.
            Return ToARGB(DirectCast(panPic.Background, SolidColorBrush).Color)
        End Get
        Set(value As Integer)
            If IsNothing(value) Then
                panPic.Background = New SolidColorBrush(Colors.Transparent)
            Else
                panPic.Background = New SolidColorBrush(ColorFromARGB(value))
            End If
            RaiseEvent m6Picture_Changed(Me)
            _DataModificado = True
        End Set
    End Property
    Public Property DataModificado() As Boolean
        Get
            Return _DataModificado
        End Get
        Set(value As Boolean)
            _DataModificado = value
        End Set
    End Property
    Public Property DataRW() As m6DataRW
        Get
            Return _DataRW
        End Get
        Set(value As m6DataRW)
            _DataRW = value
        End Set
    End Property
    Public Property Descripción As String
        Get
            Return lbl.Content.ToString
        End Get
        Set(value As String)
            lbl.Content = value
        End Set
    End Property
    Public Property Editable() As Boolean
        Get
            Return _Editable
        End Get
        Set(value As Boolean)
            _Editable = value
            ' The button and label are enabled only when both Editable and M6Enabled are True.
            btnLupa.IsEnabled = _Editable And _M6Enabled
            lbl.IsEnabled = _Editable And _M6Enabled
        End Set
    End Property
    Public Property FileImagen() As String
        Get
            ' Holds the path the FileImagen setter stored, or "" after a local file was not found.
            Return pic.ToolTip.ToString
        End Get
        Set(value As String)
            If IsNothing(value) Then
                pic.Source = Nothing
                pic.ToolTip = ""
                ' Clearing with Nothing raises no Changed event and leaves DataModificado
                ' unchanged, unlike the other branches.
                panPic.Background = New SolidColorBrush(ColorFromARGB(&H80000000))
            Else
                ' A file name, relative or absolute, is turned into a full path before building the URI.
                Dim uriSource As New Uri(If(value.ToLower.StartsWith("http"), value, IO.Path.GetFullPath(value)))
                Dim btmp As New BitmapImage
                ' http and https addresses skip the existence check. A missing local file clears the picture
                ' but still raises Changed and marks the data modified.
                If Not value.ToLower.StartsWith("http:") AndAlso Not value.ToLower.StartsWith("https:") Then
                    If Not IO.File.Exists(value) Then
                        pic.Source = Nothing
                        pic.ToolTip = ""
                        RaiseEvent m6Picture_Changed(Me)
                        _DataModificado = True

                        Exit Property
                    End If
                End If
                With btmp
                    ' UriSource must be set between BeginInit and EndInit so the bitmap is built
                    ' from it when EndInit runs.
                    .BeginInit()
                    .UriSource = uriSource
                    .EndInit()
                End With
                pic.Source = btmp
                pic.ToolTip = value
                panPic.Background = New SolidColorBrush(Colors.Transparent)
                RaiseEvent m6Picture_Changed(Me)
                _DataModificado = True
            End If
        End Set
    End Property
    Public Property Imagen() As MemoryStream
        Get
            Return _Imagen
        End Get
        Set(value As MemoryStream)
            _Imagen = value
            If IsNothing(_Imagen) Then
                pic.Source = Nothing
                panPic.Background = New SolidColorBrush(ColorFromARGB(&H80000000))
            Else
                ' The stream stays in _Imagen, so the getter and a drop target get back the same
                ' MemoryStream.
                pic.Source = BitmapFrame.Create(_Imagen)
                panPic.Background = New SolidColorBrush(Colors.Transparent)
            End If
            RaiseEvent m6Picture_Changed(Me)
            _DataModificado = True
        End Set
    End Property
    Public ReadOnly Property ImagenSource() As ImageSource
        Get
            Return pic.Source
        End Get
    End Property
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Public Property M6Enabled() As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value
            ' When disabled, the picture is drawn at half opacity and the button is removed from
            ' the layout.
            pic.Opacity = IIf(_M6Enabled, 1, 0.5)
            btnLupa.Visibility = IIf(_M6Enabled, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(value As String)
            _Params = value
            ' For example, "m6Picture·S··100" gives {"m6Picture", "S", "", "100"}, which turns on
            ' color mode with a Size of 100.
            _AParams = value.Split("·"c)
        End Set
    End Property
    Public Property Tamaño() As Integer
        Get
            Return _Tamaño
        End Get
        Set(value As Integer)
            ' Zero and negative values are ignored and the previous size stays; the panel is
            ' always kept square.
            If value > 0 Then
                _Tamaño = value
                panPic.Width = _Tamaño
                panPic.Height = _Tamaño
            End If
        End Set
    End Property
    Public Property VarSet() As Boolean
        Get
            Return _VarSet
        End Get
        Set(value As Boolean)
            _VarSet = value
        End Set
    End Property

    Public Property ToolTipC() As String
        Get
            ' The getter returns "" while the tooltip button is hidden. The setter ignores empty
            ' text, so once shown the button stays visible.
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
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

        ' Every field after "m6Picture" is empty, so by default the button opens a file dialog and
        ' stores the file's bytes with no size limit.
        Params = "m6Picture····················"

        ' This goes through the ColorImagen setter, so a new control already has DataModificado
        ' True and has raised Changed once.
        ColorImagen = &H80000000
        Tamaño = 32

    End Sub


    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        pic.Focus()
    End Sub
    Private Sub btnLupa_Click(sender As Object, e As RoutedEventArgs) Handles btnLupa.Click
        If _Editable Then
            If AParams(eParámetros.Color) = "S" Then
                Dim dlgc As New ColorPickerDialog With {
                .SelectedColor = ColorFromARGB(ColorImagen)
            }
                ' ShowDialog returns a nullable Boolean, and If treats Nothing the same as False.
                If dlgc.ShowDialog() Then
                    _DataModificado = True
                    If IsNothing(dlgc.SelectedColor) Then
                        ColorImagen = &H80000000
                    Else
                        ColorImagen = ToARGB(dlgc.SelectedColor)
                    End If
                End If
            Else
                Dim dlg As New Microsoft.Win32.OpenFileDialog With {
                    .Filter = "Image files|*.gif;*.jpg;*.png"
                }
                If dlg.ShowDialog Then
                    Dim _Ok As Boolean = True
                    ' The size check is skipped when the Size field is empty or "0".
                    If (Not String.IsNullOrEmpty(AParams(eParámetros.Size))) And AParams(eParámetros.Size) <> "0" Then
                        Dim _Fi As New FileInfo(dlg.FileName)
                        Dim _len As Integer = AParams(eParámetros.Size)
                        ' The file length in bytes is compared with the limit in kB times 1024.
                        If _Fi.Length > CLng(_len) * 1024 Then
                            ' For example, with Size "100" the limit is 102400 bytes, so a
                            ' 150000-byte file ends up here; the message is shown and the current
                            ' picture stays.
                            _Ok = False
                            MsgBox("Size > " & _len.ToString & " kB", vbExclamation, dlg.FileName)
                        End If
                    End If
                    If _Ok Then
                        If AParams(eParámetros.File) = "S" Then
                            FileImagen = dlg.FileName
                        Else
                            ' The whole file is copied into a byte array and wrapped in a new
                            ' MemoryStream, so the image no longer depends on the file once both
                            ' readers are closed.
                            Dim _Stream As Stream = dlg.OpenFile()
                            Dim br As New BinaryReader(_Stream)

                            Dim _img() As Byte = br.ReadBytes(_Stream.Length)
                            Imagen = New MemoryStream(_img)
                            br.Close()
                            _Stream.Close()
                        End If
                    End If
                Else
                    ' Cancelling the dialog clears the picture in the current mode; in file mode
                    ' this uses the Nothing branch of FileImagen, which raises no event.
                    If AParams(eParámetros.File) = "S" Then
                        FileImagen = Nothing
                    Else
                        Imagen = Nothing
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub lbl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonDown
        pic.Focus()
    End Sub
    Private Sub pic_MouseMove(sender As Object, e As MouseEventArgs) Handles pic.MouseMove
        ' The event fires on each mouse move while the left button is held, and only for a picture
        ' held as a stream, not one loaded through FileImagen.
        If e.LeftButton = MouseButtonState.Pressed Then
            If Not IsNothing(_Imagen) Then
                RaiseEvent m6Picture_Click(Me)
            End If
        End If
    End Sub
    Public Sub DoDrag(sDrag As String, ms As MemoryStream)
        ' The Tag gets two extra separators, and _Imagen is replaced without updating pic.Source
        ' or raising Changed, because the control itself is passed as the drag data.
        Me.Tag = sDrag & "··"
        _Imagen = ms
        DragDrop.DoDragDrop(Me, Me, DragDropEffects.Copy Or DragDropEffects.Move)
    End Sub

End Class
