' A positioned text block whose layout comes from its Params string. The default indexer reads
' fields split on ·, and on Loaded the X, Y, Width and Height fields place and size the control on
' a Canvas, while ColorLetra is passed to m6Text. Descripción and ToolTipC forward to m6Text and
' its btnTT button. Params must hold numeric layout fields before the control loads.
Partial Public Class m6Block
    Public Enum eParámetros
        Control = 0
        X = 1
        Y = 2
        Width = 3
        Height = 4
        ColorLetra = 5
        Máscara = 6
    End Enum

    Public Property ToolTipC As String
        Get
            If Me.m6Text.btnTT.Visibility = Windows.Visibility.Visible Then
                Return Me.m6Text.btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Null or empty input is ignored, so once shown, the tooltip button cannot be hidden
            ' through this property.
            If Not String.IsNullOrEmpty(value) Then
                Me.m6Text.btnTT.ToolTip = value
                Me.m6Text.btnTT.Visibility = Windows.Visibility.Visible
            End If
        End Set

    End Property

    Public Property Descripción As String
        Get
            Return m6Text.Descripción
        End Get

        Set(value As String)
            m6Text.Descripción = value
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
    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal value As String)
            _LinkDB = value
        End Set
    End Property

    Public Sub New()
        _LinkDB = ""
        ' Llamada necesaria por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Params = "m6Block····················"
    End Sub

    Private Sub m6Block_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' CInt fails on the empty fields of the default Params string. For example, Params
        ' "m6Block·10·20·100·30" places the control at left 10 and top 20 with a size of 100 by
        ' 30.
        System.Windows.Controls.Canvas.SetLeft(Me, CInt(Me.aParams(m6Block.eParámetros.X)))
        System.Windows.Controls.Canvas.SetTop(Me, CInt(Me.aParams(m6Block.eParámetros.Y)))
        Me.Width = CInt(Me.aParams(m6Block.eParámetros.Width))
        Me.Height = CInt(Me.aParams(m6Block.eParámetros.Height))

        m6Text.SetColor(Me.aParams(m6Block.eParámetros.ColorLetra))

    End Sub
End Class
