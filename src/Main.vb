Imports System.ComponentModel
Imports System.Windows.Threading
Imports Dralefen.Datos.Datos
Imports Dralefen.Datos.Datos.TipusEntitat
Imports Dralefen.Datos.Datos.Clases
Public Class DataItem
    Property A1Text As String
    Property A1ColorLetra As String
    Property A1ColorFondo As String
    Property A2Text As String
    Property A2ColorLetra As String
    Property A2ColorFondo As String
    Property B1Text As String
    Property B1Color As String
    Property B2Text As String
    Property B2Color As String
    Property B3Text As String
    Property B3Color As String
    Property A1Image As String
    Property ToolTip As String
    Property Vars As String
    ''' <summary>
    ''' Fields are caret-separated in this order: five texts, the image, seven colours, the tooltip
    ''' and the vars. This differs from the order of the property declarations.
    ''' </summary>
    Sub New(Item_value As String)
        ' Null is treated like an empty string, which gives fifteen empty fields.
        If String.IsNullOrEmpty(Item_value) Then
            Item_value = ""
        End If
        'Sino falta algo lo pone vacío
        Item_value &= StrDup(14, "^"c)
        ' The fourteen appended carets ensure at least fifteen fields exist, so indexes 0 to 14
        ' never fail. For example, "a^b" gives A1Text "a", A2Text "b" and leaves the rest empty.
        ' Fields after the fifteenth are ignored.
        A1Text = Item_value.Split("^"c)(0)
        A2Text = Item_value.Split("^"c)(1)
        B1Text = Item_value.Split("^"c)(2)
        B2Text = Item_value.Split("^"c)(3)
        B3Text = Item_value.Split("^"c)(4)
        A1Image = Item_value.Split("^"c)(5)
        A1ColorLetra = Item_value.Split("^"c)(6)
        A1ColorFondo = Item_value.Split("^"c)(7)
        A2ColorLetra = Item_value.Split("^"c)(8)
        A2ColorFondo = Item_value.Split("^"c)(9)
        B1Color = Item_value.Split("^"c)(10)
        B2Color = Item_value.Split("^"c)(11)
        B3Color = Item_value.Split("^"c)(12)
        ToolTip = Item_value.Split("^"c)(13)
        Vars = Item_value.Split("^"c)(14)
    End Sub
End Class
''' <summary>
''' Se usa para todos los elementos de tipo tabla de base de datos, sean los que sean
''' </summary>
Public Class m6DataColumn
    Private _Máscara As String

    ''' <summary>
    ''' Parametros must hold at least seven "·"-separated fields or indexing throws. The third and
    ''' fourth fields must convert to Integer.
    ''' </summary>
    Sub New(Control_value As Control)
        ' The control is stored first because RevisarMáscara writes its Tamano.
        _Control = Control_value
        With _Control
            _Tipo = .Parametros.Split("·"c)(0)
            _Máscara = .Parametros.Split("·"c)(1)
            _Mínimo = .Parametros.Split("·"c)(2)
            _Máximo = .Parametros.Split("·"c)(3)
            _BDD = .Parametros.Split("·"c)(4)
            _Value = .Parametros.Split("·"c)(5)
            _Display = .Parametros.Split("·"c)(6)
        End With
        RevisarMáscara()
    End Sub

    Property Control As Control
    Property Tipo As String
    ''' <summary>
    ''' Si contiene una T después contiene el tamaño del campo de texto que tiene que salir
    ''' </summary>
    Property Máscara As String
        Get
            Return _Máscara
        End Get
        Set(ByVal value As String)
            ' Setting a mask with a size suffix also updates the control's Tamano.
            _Máscara = value
            RevisarMáscara()
        End Set
    End Property
    Property Mínimo As Integer
    Property Máximo As Integer
    Property BDD As String
    ''' <summary>
    ''' Es el valor interno de control (si el control tiene valor), en el caso de tiendas es la tienda/almacen
    ''' El valor viene en formato de la Base de dato, sin máscaras y puede ser distinto de <see cref="Display" />
    ''' </summary>
    Property Value As String
    ''' <summary>
    ''' Es el valor formateado mostrado en pantalla si es que el control tiene valor
    ''' En el caso de tiendas es el Código - Nombre de Tienda
    ''' </summary>
    Property Display As String

    ''' <summary>
    ''' Moves the text after the first "T" into Control.Tamano and keeps only what precedes it. For
    ''' example, "N2T10" leaves the mask "N2" and Tamano "10". A mask without "T" is left unchanged.
    ''' </summary>
    Private Sub RevisarMáscara()
        Dim p As Integer = _Máscara.IndexOf("T"c)
        If p <> -1 Then
            _Control.Tamano = _Máscara.Substring(p + 1)
            _Máscara = _Máscara.Substring(0, p)
        End If
    End Sub

    ReadOnly Property TipoMáscara As String
        Get
            ' An empty or one-character mask is returned whole. Otherwise only its first character
            ' is returned, so "N2" gives "N".
            If _Máscara.Length <= 1 Then
                Return _Máscara
            Else
                Return _Máscara.Substring(0, 1)
            End If
        End Get
    End Property
    ReadOnly Property DecimalesMáscara As Integer
        Get
            ' With one character or fewer there are no decimals, so the result is 0.
            If _Máscara.Length <= 1 Then
                Return 0
            Else
                Return _Máscara.Substring(1, 1)
            End If
        End Get
    End Property
End Class

Public Class TemplateSelector
    Inherits System.Windows.Controls.DataTemplateSelector
    Private ReadOnly _Tipo As String
    Sub New(Tipo_value As String)
        _Tipo = Tipo_value

    End Sub
End Class
