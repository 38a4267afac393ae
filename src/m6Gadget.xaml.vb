' Shows one numeric indicator: the first cell of the bound DataTable is formatted into a text
' block, and an ellipse is coloured either from a second column or from value ranges carried in a
' "·"-separated parameter string. Params should be set before Table, because assigning a non-null
' Table calls Mostrar at once, and Mostrar reads the ranges and the mask through the aParams
' indexer. Clicks raise m6Gadget_Click only while AccionesClick holds at least one entry. LinkForm
' adds or removes the "M6LNK" entry in that collection.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class m6Gadget
    ''' <summary>
    ''' Each member is a position in the split Params array. Rojo through Máscara continue
    ''' implicitly from 5 to 9.
    ''' </summary>
    Public Enum eParámetros As Integer
        Control = 0
        Tipo = 1
        Subtipo = 2
        BDD = 3
        Tamaño = 4
        Rojo
        Ambar
        Verde
        Azul
        Máscara
    End Enum

    Public Event m6Gadget_Click(sender As Object)
    ''' <summary>
    ''' A keyed collection. LinkForm uses the key "M6LNK". Its count decides both the cursor shape
    ''' in Mostrar and whether a left click raises the event.
    ''' </summary>
    Public AccionesClick As New Collection

#Region "Propiedades"
    Private _Table As DataTable
    Public Property Table As DataTable
        Get
            Return _Table
        End Get
        Set(value As DataTable)
            ' Nothing is ignored, so the previous table stays and nothing is redrawn. The
            ' constructor's assignment of Nothing therefore has no effect.
            If Not IsNothing(value) Then
                _Table = value
                Mostrar()
            End If
        End Set
    End Property

    Public Property Descripción As String
        Get
            Return tbTítulo.Text
        End Get
        Set(value As String)
            tbTítulo.Text = value
        End Set
    End Property

    Private _AParams As String()
    ''' <summary>
    ''' A default property, so the gadget itself can be indexed by eParámetros. Positions past the
    ''' end of the array return "", so a shorter Params string reads its missing trailing fields as
    ''' empty.
    ''' </summary>
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Private _Params As String
    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(value As String)
            ' Len of an empty string or Nothing is 0, which is False here. In that case the
            ' previous string and array are kept.
            If Len(value) Then
                _Params = value
                ' For example, "x··:10" splits into Control "x", Tipo "" and Subtipo ":10".
                _Aparams = value.Split("·")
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

    Private _LinkForm As Integer = 0
    Public Property LinkForm As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            ' Zero clears the link and removes its click action, so the gadget stops raising
            ' clicks if that was the only action.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            Else
                ' Setting the same nonzero value again does nothing. The Contains check keeps a
                ' single "M6LNK" entry.
                If value <> _LinkForm Then
                    _LinkForm = value
                    If Not AccionesClick.Contains("M6LNK") Then
                        AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                    End If
                End If
            End If
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            ' The getter reports "" while the button is hidden. The setter ignores empty text, so
            ' a tooltip, once shown, cannot be hidden through this property.
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Len(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

#End Region
    Private Sub m6Gadget_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If AccionesClick.Count Then
            RaiseEvent m6Gadget_Click(Me)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Default parameters: every indexed field reads as empty until the caller supplies real
        ' ones.
        Me.Params = "m6Gadget····················"
        Me.Table = Nothing
    End Sub

    ''' <summary>
    ''' Redraws from scratch. It blanks the value and hides the ellipse first, so any early exit
    ''' leaves an empty display.
    ''' </summary>
    Public Sub Mostrar()
        tbValor.Text = ""
        ell.Fill = Nothing
        ell.Visibility = Windows.Visibility.Collapsed

        ' The cursor is only refreshed here, so a LinkForm change after display shows on the next
        ' Mostrar call.
        If AccionesClick.Count > 0 Then
            Me.Cursor = Windows.Input.Cursors.Hand
        Else
            Me.Cursor = Windows.Input.Cursors.Arrow
        End If

        If Not IsNothing(_Table) AndAlso _Table.Rows.Count > 0 Then
            Dim sColores() As String = New String(3) {aParams(eParámetros.Rojo).Trim, aParams(eParámetros.Ambar).Trim, aParams(eParámetros.Verde).Trim, aParams(eParámetros.Azul).Trim}
            ' A DBNull first cell leaves the value blank and the ellipse hidden.
            If IsDBNull(_Table.AsEnumerable.ElementAtOrDefault(0)(0)) Then Exit Sub
            ' The first cell is converted implicitly to Decimal. This value is compared against
            ' every colour range below.
            Dim nValor As Decimal = _Table.AsEnumerable.ElementAtOrDefault(0)(0)
            tbValor.Text = Rutinas.FormatarNúmero(nValor, aParams(eParámetros.Máscara))

            ' A colour from the second column becomes the starting fill. Any matching range below
            ' replaces it.
            If _Table.Columns.Count > 1 AndAlso
                    Not IsNothing(_Table.AsEnumerable.ElementAtOrDefault(0)(1)) Then
                'En la Columna 2, las indicaciones de Color
                ell.Fill = New SolidColorBrush(Rutinas.ColorFrom(_Table.AsEnumerable.ElementAtOrDefault(0)(1)))
            End If

            'Si en Params está indicado el Color...
            If sColores(0).Contains(":") Then
                ' Range syntax: ":" alone always matches, ":b" matches a value at or below b, "a:"
                ' matches at or above a, and "a:b" matches inclusively between. The blocks run
                ' red, amber, blue, then green, each overwriting the fill, so the last match wins.
                ' For example, with Rojo ":10", Verde "10:" and a value of 10, red is set first
                ' and green replaces it.
                If sColores(0).StartsWith(":") Then
                    If sColores(0).EndsWith(":") Then
                        ell.Fill = New SolidColorBrush(Colors.Red)
                    Else
                        ' Points become commas before parsing, so bounds are parsed as if written
                        ' with a decimal comma.
                        If nValor <= ADecimal(sColores(0).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Red)
                        End If
                    End If
                Else
                    If sColores(0).EndsWith(":") Then
                        If nValor >= ADecimal(sColores(0).Split(":")(0)) Then
                            ell.Fill = New SolidColorBrush(Colors.Red)
                        End If
                    Else
                        If nValor >= ADecimal(sColores(0).Split(":")(0)) And nValor <= ADecimal(sColores(0).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Red)
                        End If
                    End If
                End If
            End If
            If sColores(1).Contains(":") Then
                If sColores(1).StartsWith(":") Then
                    If sColores(1).EndsWith(":") Then
                        ell.Fill = New SolidColorBrush(Colors.Orange)
                    Else
                        If nValor <= ADecimal(sColores(1).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Orange)
                        End If
                    End If
                Else
                    If sColores(1).EndsWith(":") Then
                        If nValor >= ADecimal(sColores(1).Split(":")(0)) Then
                            ell.Fill = New SolidColorBrush(Colors.Orange)
                        End If
                    Else
                        If nValor >= ADecimal(sColores(1).Split(":")(0)) And nValor <= ADecimal(sColores(1).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Orange)
                        End If
                    End If
                End If
            End If
            ' Blue is checked before green even though Verde precedes Azul in the enum, so green
            ' overrides blue when both ranges match.
            If sColores(3).Contains(":") Then
                If sColores(3).StartsWith(":") Then
                    If sColores(3).EndsWith(":") Then
                        ell.Fill = New SolidColorBrush(Colors.Blue)
                    Else
                        If nValor <= ADecimal(sColores(3).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Blue)
                        End If
                    End If
                Else
                    If sColores(3).EndsWith(":") Then
                        If nValor >= ADecimal(sColores(3).Split(":")(0)) Then
                            ell.Fill = New SolidColorBrush(Colors.Blue)
                        End If
                    Else
                        If nValor >= ADecimal(sColores(3).Split(":")(0)) And nValor <= ADecimal(sColores(3).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Blue)
                        End If
                    End If
                End If
            End If
            If sColores(2).Contains(":") Then
                If sColores(2).StartsWith(":") Then
                    If sColores(2).EndsWith(":") Then
                        ell.Fill = New SolidColorBrush(Colors.Green)
                    Else
                        If nValor <= ADecimal(sColores(2).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Green)
                        End If
                    End If
                Else
                    If sColores(2).EndsWith(":") Then
                        If nValor >= ADecimal(sColores(2).Split(":")(0)) Then
                            ell.Fill = New SolidColorBrush(Colors.Green)
                        End If
                    Else
                        If nValor >= ADecimal(sColores(2).Split(":")(0)) And nValor <= ADecimal(sColores(2).Split(":")(1)) Then
                            ell.Fill = New SolidColorBrush(Colors.Green)
                        End If
                    End If
                End If
            End If

            ' The ellipse appears only when the second column or a range supplied a fill.
            If Not IsNothing(ell.Fill) Then
                ell.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

End Class
