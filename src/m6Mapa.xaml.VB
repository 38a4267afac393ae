Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Dralefen.Datos
Imports System.Data
Imports System.Windows.Ink
Imports System.Windows.Media

Public Class m6Mapa
    Public Event m6Mapa_Click(sender As Object, sPlano As String, sNombre As String, sComentario As String, msImage As System.Windows.Media.Imaging.BitmapFrame, lRefresh As Boolean, nProcesoWF As Integer)
    Public Event m6Mapa_Actualizar(sender As Object, cAcción As Char, sPlano As String, nFX As Single, nFY As Single, sNombre As String, sComentario As String, msImage As System.IO.MemoryStream, nTamaño As Integer)
    Public Event m6Mapa_Favorito(sender As Object, sNombre As String, sTexto As String, nFavorito As Integer)
    Public AccionesClick As New Collection
    Public Enum eParámetros
        Control = 0
        LinkDBLec = 1
        LinkDBUpd = 2
    End Enum
    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles MyBase.GotFocus
        pic.Focus
    End Sub
    Private _UltLocation As New Point
    Private _Estado As Char = " "  'Estado del Mapa (I: Insert, U: Update D: Delete)
    Private _EnProceso As Boolean

    Private _Activo As MapIcon = Nothing
    Public ReadOnly Property Activo As MapIcon
        Get
            Activo = _Activo
        End Get
    End Property
    Default Public ReadOnly Property AParams(Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                AParams = _AParams(Indice).Trim
            Else
                AParams = ""
            End If
        End Get
    End Property
    Private _AParams() As String
    Private _AutoMenú As Boolean
    Public Property AutoMenú As Boolean
        Get
            AutoMenú = _AutoMenú
        End Get
        Set(value As Boolean)
            _AutoMenú = value
        End Set
    End Property
    Public Shared ReadOnly Property Comentario() As String
        Get
            Comentario = ""
        End Get

    End Property

    Private _Descripción As String = ""
    Public Property Descripción As String
        Get
            Descripción = _Descripción
        End Get
        Set(value As String)
            _Descripción = value
        End Set
    End Property

    Private _Editable As Boolean = False
    Public Property Editable As Boolean
        Get
            Editable = _Editable
        End Get
        Set(value As Boolean)
            _Editable = value

            If String.IsNullOrEmpty(_AParams(2)) Then
                pic.ContextMenu = Nothing
                pic.Cursor = Cursors.Arrow
            Else
                pic.ContextMenu = cmOpciones
            End If
            Mostrar()
        End Set
    End Property

    Private ReadOnly _Icons As New System.Collections.Generic.List(Of MapIcon)
    Public ReadOnly Property Icons As System.Collections.Generic.List(Of MapIcon)
        Get
            Icons = _Icons
        End Get
    End Property
    Public ReadOnly Property ImagenPlano As MemoryStream
        Get
            ImagenPlano = pic.Tag
        End Get
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB As String
        Get
            LinkDB = _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property

    Private _LinkForm As Integer = 0
    Public Property LinkForm As Integer
        Get
            LinkForm = _LinkForm
        End Get
        Set(value As Integer)
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then AccionesClick.Remove("M6LNK")
            Else
                If value <> _LinkForm Then
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                    End If
                End If
            End If
        End Set
    End Property

    Private _M6Enabled As Boolean = True
    Public Property M6Enabled As Boolean
        Get
            M6Enabled = _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value
        End Set
    End Property

    Private _Params As String
    Public Property Params As String
        Get
            Params = _Params
        End Get
        Set(value As String)
            _Params = value
            _AParams = value.Split("·"c)
        End Set
    End Property
    Public ReadOnly Property Plano As String
        Get
            Plano = cmOpciones_Plano.Header.ToString
        End Get
    End Property
    Private _Table As DataTable
    Public Property Table As DataTable
        Get
            Table = _Table
        End Get
        Set(value As DataTable)
            If Not IsNothing(value) Then
                _Table = value
                Cargar()
            End If
        End Set
    End Property
    Public Property ToolTipC As String
        Get
            ToolTipC = If(btnTT.Visibility = Visibility.Visible, btnTT.ToolTip.ToString, "")
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Params = "m6Mapa····················"
    End Sub
    Private Sub cmOpciones_AñadirI_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_AñadirI.Click
        _Icons.Add(New MapIcon(_UltLocation.X / pic.ActualWidth, _UltLocation.Y / pic.ActualHeight, _Activo.Pic, _Activo.Tamaño, _Activo.Nombre, _Activo.ToolTip, 0, "I"c))
        If _Estado = " " Then _Estado = "U"
        _EnProceso = False
        Actualizar()
        Mostrar()
    End Sub
    Private Sub cmOpciones_EditarI_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_EditarI.Click
        _EnProceso = False
        Actualizar()
        Mostrar()
    End Sub
    Private Sub cmOpciones_EliminarI_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_EliminarI.Click
        _Activo.Estado = "D"
        _Activo = Nothing
        If _Estado = " " Then _Estado = "U"
        _EnProceso = False
        Actualizar()
        Mostrar()
    End Sub
    Private Sub cmOpciones_Imagen_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_Imagen.Click
        _EnProceso = False
        Actualizar()
        Mostrar()
    End Sub

    Private Sub cmOpciones_SalirI_Click(sender As Object, e As RoutedEventArgs) Handles cmOpciones_SalirI.Click
        _EnProceso = False
        cmOpciones.IsOpen = False
    End Sub
    Private Sub MapIcon_Activa(sender As Object)
        If pic.IsEnabled Then _Activo = sender
    End Sub
    Private Sub MapIcon_Click(sender As Object)
        Dim oIcon As MapIcon = sender
        RaiseEvent m6Mapa_Click(Me, Plano, oIcon.Nombre, oIcon.ToolTip, oIcon.Imagen, False, oIcon.ProcesoWF)
    End Sub
    Private Sub MapIcon_Favorito(sender As Object, nFavorito As Integer)
        Dim oIcon As MapIcon = sender
        RaiseEvent m6Mapa_Favorito(Me, oIcon.Nombre, oIcon.ToolTip, nFavorito)
    End Sub

    Private Sub m6Mapa_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        Mostrar()
    End Sub
    Private Sub pic_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles pic.ContextMenuOpening
        If IsNothing(_Activo) Or _EnProceso Then
            cmOpciones.IsOpen = False
            _EnProceso = False
            e.Handled = True
        Else
            Dim lIconoNulo As Boolean = IsNothing(_Activo)

            If _Editable Then
                cmOpciones_Imagen.IsEnabled = True
                cmOpciones_AñadirI.IsEnabled = lIconoNulo And Plano <> "..."
                cmOpciones_EditarI.IsEnabled = Not lIconoNulo
                cmOpciones_EliminarI.IsEnabled = Not lIconoNulo
            Else
                cmOpciones_Imagen.IsEnabled = False
                cmOpciones_AñadirI.IsEnabled = False
                cmOpciones_EditarI.IsEnabled = False
                cmOpciones_EliminarI.IsEnabled = Not lIconoNulo
            End If

            _EnProceso = True
        End If
    End Sub

    Private Sub pic_DragOver(sender As Object, e As DragEventArgs) Handles pic.DragOver

        If Plano = "..." Or String.IsNullOrEmpty(AParams(eParámetros.LinkDBUpd)) Then
            e.Effects = DragDropEffects.None
        Else
            Dim oImage As New m6Picture

            If e.Data.GetDataPresent(oImage.GetType) Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub pic_Drop(sender As Object, e As DragEventArgs) Handles pic.Drop
        Dim oImage As New m6Picture
        Dim pPosición As Point = e.GetPosition(pic)

        oImage = e.Data.GetData(oImage.GetType)
        Dim sComentario As String = CStr(oImage.Tag)
        _Icons.Add(New MapIcon(pPosición.X / pic.ActualWidth, pPosición.Y / pic.ActualHeight, oImage.Imagen, oImage.Tamaño, Rutinas.TreuVar(sComentario, 1, "·"c), Rutinas.TreuVar(sComentario, 3, "·"c), CInt(Rutinas.TreuVar(sComentario, 2, "·"c)), "I"c))
        If _Estado = " " Then _Estado = "U"
        Actualizar()
        Mostrar()
    End Sub
    Private Sub pic_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles pic.MouseDown
        If pic.IsEnabled Then
            If e.ChangedButton = MouseButton.Right Then
                _UltLocation = e.GetPosition(pic)
            Else
                If Not IsNothing(_Activo) AndAlso _Activo.IsEnabled Then
                    RaiseEvent m6Mapa_Click(Me, Plano, _Activo.Nombre, _Activo.ToolTip, _Activo.Imagen, False, _Activo.ProcesoWF)
                End If
            End If
        End If
    End Sub
    Private Sub pic_MouseMove(sender As Object, e As MouseEventArgs) Handles pic.MouseMove
        If Not IsNothing(_Activo) Then
            If pic.IsEnabled And Not _EnProceso Then
                cmOpciones.IsOpen = False
                _Activo = Nothing
            End If
        End If
    End Sub
    Public Sub Actualizar()
        If Not _Estado = " " Then
            Dim lDeleted As Boolean = True
            RaiseEvent m6Mapa_Actualizar(Me, _Estado, Plano, 0, 0, Plano, Comentario, pic.Tag, 0)
            _Estado = " "
            Do While lDeleted
                lDeleted = False
                For Each oIcon As MapIcon In _Icons
                    RaiseEvent m6Mapa_Actualizar(Me, oIcon.Estado, Plano, oIcon.FX, oIcon.FY, oIcon.Nombre, oIcon.ToolTip, oIcon.Pic, oIcon.ImageSize.Height)
                    If oIcon.Estado = "D" Then
                        lDeleted = True
                        _Icons.Remove(oIcon)
                        Exit For
                    Else
                        oIcon.Estado = " "
                    End If
                Next
            Loop
        End If
    End Sub
    Public Sub AddIcon(p As Point, nTamaño As Integer, sNombre As String, sComment As String, nProcesoWF As Integer, Optional nFavoritos As Integer = 0)
        _Icons.Add(New MapIcon(CInt(p.X + nTamaño / 2), CInt(p.Y + nTamaño / 2), nTamaño, sNombre, sComment, nProcesoWF, nFavoritos, Nothing, False))
    End Sub
    Public Sub AddIcon(p As Point, nTamaño As Integer, sNombre As String, sComment As String, nProcesoWF As Integer, msImagen As System.IO.MemoryStream, Optional nFavoritos As Integer = 0)
        _Icons.Add(New MapIcon(CInt(p.X + nTamaño / 2), CInt(p.Y + nTamaño / 2), nTamaño, sNombre, sComment, nProcesoWF, nFavoritos, msImagen, False))
    End Sub
    Public Sub AddIcon(p As Point, msImagen As System.IO.MemoryStream, nTamaño As Integer, sNombre As String, sComment As String, Optional nFavoritos As Integer = 0, Optional lMark As Boolean = False)
        If IsNothing(msImagen) Then
            _Icons.Add(New MapIcon(CInt(p.X + nTamaño / 2), CInt(p.Y + nTamaño / 2), nTamaño, sNombre, sComment, 0, nFavoritos, Nothing, lMark))
        Else
            _Icons.Add(New MapIcon(CInt(p.X + nTamaño / 2), CInt(p.Y + nTamaño / 2), msImagen, nTamaño, sNombre, sComment, lMark))
        End If
    End Sub
    Public Sub AddIcon(p As Point, msImagen As System.Windows.Media.Imaging.BitmapFrame, nTamaño As Integer, sNombre As String, sComment As String)
        _Icons.Add(New MapIcon(CInt(p.X + nTamaño / 2), CInt(p.Y + nTamaño / 2), msImagen, nTamaño, sNombre, sComment))
    End Sub
    Public Sub Cargar()
        Restablecer("...")
        pic.Source = Nothing
        pic.Tag = Nothing
        If Not IsNothing(_Table) Then
            For Each oRow As DataRow In _Table.Rows
                Dim msImgen As MemoryStream = Nothing
                Dim sComment As String = ""
                Dim nColor As Integer = 0

                If CSng(oRow!FX) = 0 And CSng(oRow!FY) = 0 Then
                    If Not IsDBNull(oRow!Plano) Then
                        cmOpciones_Plano.Header = CStr(oRow!Plano)
                        _Estado = " "
                    End If
                    If Not IsDBNull(oRow!Imagen) Then
                        Dim oBytes() As Byte = oRow!Imagen
                        msImgen = New System.IO.MemoryStream(oBytes)
                        pic.Source = System.Windows.Media.Imaging.BitmapFrame.Create(msImgen)
                        pic.Tag = msImgen
                        pic.UpdateLayout()
                    End If
                Else
                    If Not IsDBNull(oRow!Imagen) Then
                        Dim oBytes() As Byte = oRow!Imagen
                        msImgen = New System.IO.MemoryStream(oBytes)
                    End If
                    If _Table.Columns.Contains("Comentario") Then
                        If Not IsDBNull(oRow!Comentario) Then sComment = CStr(oRow!Comentario)
                    End If
                    If _Table.Columns.Contains("Color") Then
                        If Not IsDBNull(oRow!Color) Then
                            If IsNumeric(oRow!Color) Then nColor = CInt(oRow!Color)
                        End If
                    End If
                    _Icons.Add(New MapIcon(CSng(oRow!FX), CSng(oRow!FY), msImgen, CInt(oRow!Tamaño), CStr(oRow!Nombre), sComment, nColor, " "c))
                End If
            Next
        End If
        Mostrar()
    End Sub
    Public Sub Etiquetar(sEtiqueta As String, sValor As String)
        Select Case sEtiqueta
            Case "Mapa/N"
            Case "Mapa/B"
            Case "Mapa/I"
                cmOpciones_Imagen.Header = sValor
            Case "Mapa/A"
                cmOpciones_AñadirI.Header = sValor
            Case "Mapa/E"
                cmOpciones_EditarI.Header = sValor
            Case "Mapa/L"
                cmOpciones_EliminarI.Header = sValor
        End Select
    End Sub
    Public Function GetToolTipIcono(sIcono As String) As String
        GetToolTipIcono = ""
        For Each oIcono As MapIcon In _Icons
            If oIcono.Nombre = sIcono Then
                GetToolTipIcono = oIcono.ToolTip
                Exit For
            End If
        Next

    End Function
    Public Function GetImagenIcono(sIcono As String) As System.Windows.Media.Imaging.BitmapFrame
        GetImagenIcono = Nothing
        For Each oIcono As MapIcon In _Icons
            If oIcono.Nombre = sIcono Then
                GetImagenIcono = oIcono.Imagen
                Exit For
            End If
        Next

    End Function
    Public Sub ImagenFondo(sPlano As String, ByRef img As System.IO.MemoryStream)
        Restablecer(sPlano)
        If IsNothing(img) Then
            pic.Source = Nothing
            pic.Tag = Nothing
        Else
            If Not img Is pic.Tag Then
                pic.Source = System.Windows.Media.Imaging.BitmapFrame.Create(img)
                pic.Tag = img
                pic.UpdateLayout()
            End If
        End If
    End Sub
    Public Sub Mostrar()
        pan.Width = Double.NaN
        For Each oIcon As MapIcon In _Icons
            RemoveHandler oIcon.Activa, AddressOf MapIcon_Activa
            RemoveHandler oIcon.Click, AddressOf MapIcon_Click
            RemoveHandler oIcon.Favorito, AddressOf MapIcon_Favorito
            RemoveHandler oIcon.img.ContextMenuOpening, AddressOf pic_ContextMenuOpening
        Next
        pan.Children.Clear()
        For Each oIcon As MapIcon In _Icons
            If oIcon.Estado <> "D" Then
                Dim oP As System.Drawing.Point = oIcon.Location(pic.ActualWidth, pic.ActualHeight)
                If _AutoMenú Then
                    oIcon.txt.Visibility = Visibility.Visible
                    oIcon.img.RenderTransformOrigin = New Point(0.5, 0.2)
                    oIcon.img.RenderTransform = New ScaleTransform(0.8, 0.8)
                Else
                    oIcon.txt.Visibility = Visibility.Collapsed
                End If
                pan.Children.Add(oIcon)
                Canvas.SetLeft(oIcon, oP.X)
                Canvas.SetTop(oIcon, oP.Y)
                If oP.X + oIcon.ActualWidth + 10 > pan.ActualWidth Then pan.Width = oP.X + oIcon.ActualWidth + 10
                oIcon.ContextMenu = pic.ContextMenu
                AddHandler oIcon.Activa, AddressOf MapIcon_Activa
                AddHandler oIcon.Click, AddressOf MapIcon_Click
                AddHandler oIcon.Favorito, AddressOf MapIcon_Favorito
                AddHandler oIcon.img.ContextMenuOpening, AddressOf pic_ContextMenuOpening
                oIcon.Colorea(_AutoMenú)
            End If
        Next
    End Sub
    Public Sub PerformClick(sNombre As String, Optional lRefresh As Boolean = False)
        For Each oIcon As MapIcon In Icons
            If oIcon.Nombre = sNombre And oIcon.Estado <> "D" Then
                _Activo = oIcon
                RaiseEvent m6Mapa_Click(Me, Plano, oIcon.Nombre, oIcon.ToolTip, oIcon.Imagen, lRefresh, oIcon.ProcesoWF)
                Exit For
            End If
        Next
    End Sub
    Public Sub Restablecer(sPlano As String)
        For Each oIcon As MapIcon In _Icons
            RemoveHandler oIcon.Activa, AddressOf MapIcon_Activa
            RemoveHandler oIcon.Click, AddressOf MapIcon_Click
            RemoveHandler oIcon.Favorito, AddressOf MapIcon_Favorito
            RemoveHandler oIcon.img.ContextMenuOpening, AddressOf pic_ContextMenuOpening
        Next
        _Activo = Nothing
        _Icons.Clear()
        _Estado = " "
        pan.Children.Clear()
        cmOpciones_Plano.Header = sPlano
    End Sub
End Class
