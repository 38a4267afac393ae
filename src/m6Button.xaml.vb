' An image button driven by a list of actions: a click on btn becomes m6Button_Click only while
' AccionesClick holds at least one entry and M6Enabled is true, and HabilitarClick keeps
' btn.IsEnabled matching that same condition. LinkForm adds or removes an M6LNK action, so a
' nonzero link alone is enough to make the button active. Params uses the same ·-separated field
' scheme as the other controls, and Imagen decodes a stream into the pic image. Code that changes
' AccionesClick directly must call HabilitarClick or Show afterwards to refresh btn.
Partial Public Class m6Button
    Public Enum eParámetros
        Control = 0
        OK = 1
        ESC = 2
        ShowLabel = 3
        Image2 = 4
    End Enum
    Public Event m6Button_Click(ByVal sender As Object)
    ''' <summary>
    ''' A keyed VB Collection; LinkForm adds and removes the entry keyed M6LNK.
    ''' </summary>
    Public AccionesClick As Collection = New Collection

    Private _Descripción As String = ""
    Public Property Descripción As String
        Get
            Return _Descripción
        End Get
        Set(value As String)
            _Descripción = value
            ' The description doubles as the control's tooltip.
            Me.ToolTip = _Descripción
        End Set
    End Property

    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Private _AParams() As String
    Private _Params As String

    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            _AParams = value.Split("·")

        End Set
    End Property
    Private _SubLinks As String = ""
    Public Property SubLinks() As String
        Get
            Return _SubLinks
        End Get
        Set(ByVal value As String)
            _SubLinks = value
        End Set
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property
    Private _LinkForm As Integer = 0
    Public Property LinkForm() As Integer
        Get
            Return _LinkForm
        End Get
        Set(ByVal value As Integer)
            ' Zero clears the link and drops the M6LNK action, while a new nonzero value adds it
            ' once. For example, on an empty collection LinkForm = 5 gives one action and enables
            ' btn, and a later LinkForm = 0 empties the collection and disables btn. Setting the
            ' same nonzero value again leaves the collection unchanged.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                If value <> _LinkForm Then
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                    End If
                End If
            End If

            Me.HabilitarClick()
        End Set
    End Property
    Private _Imagen As System.IO.MemoryStream = Nothing
    Public Property Imagen() As System.IO.MemoryStream
        Get
            Return _Imagen
        End Get
        Set(ByVal value As System.IO.MemoryStream)
            _Imagen = value
            If IsNothing(_Imagen) Then
                Me.pic.Source = Nothing
            Else
                Me.pic.Source = System.Windows.Media.Imaging.BitmapFrame.Create(_Imagen)
            End If
        End Set

    End Property
    Private _Imagen2 As System.IO.MemoryStream
    Public Property Imagen2() As System.IO.MemoryStream
        Get
            Return _Imagen2
        End Get
        Set(ByVal value As System.IO.MemoryStream)
            ' Imagen2 is only stored; unlike Imagen, it is not decoded into pic.
            _Imagen2 = value
        End Set
    End Property
    Private _DataRW As m6DataRW = Nothing

    Public Property DataRW() As m6DataRW
        Get
            Return _DataRW
        End Get
        Set(ByVal value As m6DataRW)

            _DataRW = value
        End Set
    End Property

    Private _M6Enabled As Boolean = True
    Public Property M6Enabled() As Boolean
        Get
            Return Me._M6Enabled
        End Get
        Set(ByVal value As Boolean)
            Me._M6Enabled = value
            Me.HabilitarClick()
        End Set
    End Property

    Private _ShowLabel As Boolean
    Public Property ShowLabel As Boolean
        Get
            Return Me._ShowLabel
        End Get
        Set(ByVal value As Boolean)
            ' Only stored; nothing in this class reads it.
            Me._ShowLabel = value
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            If Me.btnTT.Visibility = Windows.Visibility.Visible Then
                Return Me.btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Empty input is ignored, so this can show btnTT but never hide it.
            If Not String.IsNullOrEmpty(value) Then
                Me.btnTT.ToolTip = value
                Me.btnTT.Visibility = Windows.Visibility.Visible
            End If
        End Set

    End Property

    Private Sub btn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btn.Click
        Me.GenerarClick()
    End Sub

    Public Sub New()
        _LinkDB = ""
        _SubLinks = ""
        _LinkDB = ""
        _LinkForm = 0
        _Imagen = Nothing
        _DataRW = Nothing
        _Descripción = ""
        ' Llamada necesaria por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Params = "m6Button····················"
    End Sub

    Private Sub btn_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btn.PreviewMouseLeftButtonDown

        ' Presses with a ClickCount of 2 or more are marked handled, so btn does not act on the
        ' repeat press and a fast double-click yields one Click.
        e.Handled = e.ClickCount >= 2
    End Sub
    Public Sub GenerarClick()
        ' The check is repeated here even though btn is disabled in the same case, because
        ' GenerarClick is public and can be called without any click.
        If Me.AccionesClick.Count > 0 And _M6Enabled Then
            RaiseEvent m6Button_Click(Me)

        End If

    End Sub

    Public Sub HabilitarClick()

        If Me.AccionesClick.Count > 0 And _M6Enabled Then
            Me.btn.IsEnabled = True
        Else
            Me.btn.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Only refreshes the enabled state; it does not change visibility.
    ''' </summary>
    Public Sub Show()

        Me.HabilitarClick()

    End Sub


End Class
