' A WPF gauge control that compares one numeric value with a red and a green threshold and lights
' segments in three grids, red, amber and green, whose columns 0 to 9 act as ten steps each.
' Value, VRojo, VVerde and Params take strings, parse them into Single fields and redraw through
' Mostrar when a number changes. Mostrar always calls Inicializa first, which writes the labels,
' hides every segment and places the value text in its band. Mostrar then calls Illuminar to
' relight whole grids or single columns. The scale runs the other way when the red threshold is
' above the green one.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls

#End Region

Public Class m6Gauge

#Region " Properties "

#Region " Para el valor "

    ''' <summary>
    ''' Raised only by the Value setter, and only when the parsed number differs from the stored
    ''' one.
    ''' </summary>
    Public Event m6Gauge_Changed(ByVal sender As Object)
    Public AccionesChanged As New Collection

#Region " Parámetros de Ubicación y formato general "

    Private _InFormat As Boolean
    Property InFormat() As Boolean
        Get
            Return _InFormat
        End Get
        Set(ByVal value As Boolean)
            _InFormat = value
        End Set
    End Property

#End Region

#Region " Datos "

    Private _Value As Single
    ''' <summary>
    ''' Any "." in the incoming text is replaced by the current culture's decimal separator before
    ''' conversion. With a comma culture, "12.5" becomes "12,5" and is stored as 12.5.
    ''' </summary>
    Property Value() As String
        Get
            Return _Value.ToString
        End Get
        Set(ByVal value As String)
            ' Text that is not numeric, or that parses to the stored value, is ignored: no event
            ' fires, no flag is set and there is no redraw.
            If IsNumeric(value) AndAlso CType(value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single) <> _Value Then
                _Value = CType(value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single)
                RaiseEvent m6Gauge_Changed(Me)
                ' The event fires before the modified flag is set and before the redraw, so
                ' handlers still see the old display.
                _DataModificado = True
                Mostrar()
            End If
        End Set
    End Property

    Private _AParams() As String
    Private _Params As String
    Private _LinkDB As String
    ''' <summary>
    ''' Zero or negative sizes are ignored and the width is left unchanged.
    ''' </summary>
    Public Property Tamaño As Double
        Get
            Return Me.Width
        End Get
        Set(value As Double)
            If value > 0 Then Me.Width = value
        End Set
    End Property
    Public Property Descripción As String
        Get
            Return Me.ToolTip
        End Get
        Set(value As String)
            Me.ToolTip = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the trimmed piece of Params at the enum position, or "" when the split produced
    ''' fewer pieces. The constructor sets Params, so the array exists after New.
    ''' </summary>
    Default ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Params is a "·"-separated list read by eParámetros position. For example, "m6Gauge·40·30"
    ''' gives Verde 40 and Rojo 30. A null or empty string leaves both the text and the array
    ''' untouched.
    ''' </summary>
    Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                _Params = Value
                _AParams = Value.Split("·")
                ' The all-empty default from the constructor is split but not applied, so the 30
                ' and 40 defaults survive.
                If Value <> "m6Gauge····················" Then
                    Me.VVerde = Me.aParams(eParámetros.Verde)
                    Me.VRojo = Me.aParams(eParámetros.Rojo)
                    Mostrar()
                End If
            End If
        End Set
    End Property
    Public Shadows Property LinkDB() As String
        Get
            Return Me._LinkDB
        End Get
        Set(ByVal Value As String)
            Me._LinkDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the Value setter sets this to True in this class. Clearing it is left to callers.
    ''' </summary>
    Private _DataModificado As Boolean = False
    Public Property DataModificado() As Boolean
        Get
            Return Me._DataModificado
        End Get
        Set(ByVal Value As Boolean)
            Me._DataModificado = Value
        End Set
    End Property

    Private _DataRW As m6DataRW
    Public Shadows Property DataRW() As m6DataRW
        Get
            Return Me._DataRW
        End Get
        Set(ByVal Value As m6DataRW)
            Me._DataRW = Value
        End Set
    End Property

#End Region

#End Region


#Region " Para el Rojo y Verde "
    Private _Rojo As Single
    ''' <summary>
    ''' Sets the red threshold with the same "." to separator rule as Value. Non-numeric or
    ''' unchanged input is ignored.
    ''' </summary>
    WriteOnly Property VRojo() As String
        Set(ByVal Value As String)
            If IsNumeric(Value) AndAlso CType(Value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single) <> _Rojo Then
                _Rojo = CType(Value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single)
                Me.Mostrar()
            End If
        End Set
    End Property
    Private _Verde As Single
    WriteOnly Property VVerde() As String
        Set(ByVal Value As String)
            If IsNumeric(Value) AndAlso CType(Value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single) <> _Verde Then
                _Verde = CType(Value.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), Single)
                Me.Mostrar()
            End If
        End Set
    End Property
#End Region

#Region " ToolTip "
    ''' <summary>
    ''' Returns "" while the button is hidden. The setter ignores empty text, so once shown the
    ''' button stays visible.
    ''' </summary>
    Property ToolTipC() As String
        Get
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

#End Region

#Region " New "
    ''' <summary>
    ''' Thresholds default to red 30 and green 40, so a new gauge has a rising scale.
    ''' </summary>
    Public Sub New()
        _DataModificado = False
        _DataRW = Nothing
        _InFormat = False
        _LinkDB = ""
        _Rojo = 30
        _Value = 0.0!
        _Verde = 40

        InitializeComponent()
        ' Fills the parameter array. InitializeComponent must run first because later redraws
        ' touch the named grids.
        Me.Params = "m6Gauge····················"
    End Sub
#End Region

#End Region

#Region " Iluminar "

    ''' <summary>
    ''' n = 0 shows every row-0 Border in the chosen grid. For n = 1 to 10 it shows only the Border
    ''' in column n - 1 and returns. Hiding is done in Inicializa, not here.
    ''' </summary>
    Private Sub Illuminar(ByVal sColor As String, ByVal n As Integer)

        Dim ctl As UIElement

        Select Case sColor
            Case "Vermell"
                For Each ctl In Me.grVermell.Children
                    If TypeOf (ctl) Is Border And Grid.GetRow(ctl) = 0 Then
                        If n = 0 Then
                            ctl.Visibility = Visibility.Visible
                        Else
                            If Grid.GetColumn(ctl) = n - 1 Then ctl.Visibility = Visibility.Visible : Return 'AL SALIR
                        End If
                    End If
                Next
            Case "Ambar"
                For Each ctl In Me.grAmbar.Children
                    If TypeOf (ctl) Is Border And Grid.GetRow(ctl) = 0 Then
                        If n = 0 Then
                            ctl.Visibility = Visibility.Visible
                        Else
                            If Grid.GetColumn(ctl) = n - 1 Then ctl.Visibility = Visibility.Visible : Return 'AL SALIR
                        End If
                    End If
                Next
            Case "Verd"
                For Each ctl In Me.grVerd.Children
                    If TypeOf (ctl) Is Border And Grid.GetRow(ctl) = 0 Then
                        If n = 0 Then
                            ctl.Visibility = Visibility.Visible
                        Else
                            If Grid.GetColumn(ctl) = n - 1 Then ctl.Visibility = Visibility.Visible : Return 'AL SALIR
                        End If
                    End If
                Next
        End Select

    End Sub

#End Region

#Region " Inicialización "

    ''' <summary>
    ''' Puts the value text in column 0, 1 or 2 by band and restores the amber column width that
    ''' Mostrar may have collapsed. It then hides every row-0 segment so each redraw starts blank.
    ''' </summary>
    Private Sub Inicializa()
        Me.txt.Text = Format(_Value, "N")
        Me.txtR.Text = Format(_Rojo, "N")
        Me.txtV.Text = Format(_Verde, "N")
        ' Red above green means high values are bad. Value at or above red goes left, at or above
        ' green goes centre, and anything lower goes right.
        If _Rojo > _Verde Then
            If _Value >= _Rojo Then
                Grid.SetColumn(Me.txt, 0)
                Me.txt.HorizontalAlignment = HorizontalAlignment.Left
            Else
                If _Value >= _Verde Then
                    Grid.SetColumn(Me.txt, 1)
                    Me.txt.HorizontalAlignment = HorizontalAlignment.Center
                Else
                    Grid.SetColumn(Me.txt, 2)
                    Me.txt.HorizontalAlignment = HorizontalAlignment.Right
                End If
            End If
        Else
            ' Red at or below green means low values are bad, so the comparisons flip to "at or
            ' below".
            If _Value <= _Rojo Then
                Grid.SetColumn(Me.txt, 0)
                Me.txt.HorizontalAlignment = HorizontalAlignment.Left
            Else
                If _Value <= _Verde Then
                    Grid.SetColumn(Me.txt, 1)
                    Me.txt.HorizontalAlignment = HorizontalAlignment.Center
                Else
                    Grid.SetColumn(Me.txt, 2)
                    Me.txt.HorizontalAlignment = HorizontalAlignment.Right
                End If
            End If
        End If
        LayoutRoot.ColumnDefinitions(1).Width = New GridLength(0.5, GridUnitType.Star)
        Dim ctl As UIElement
        For Each ctl In Me.grVermell.Children
            If Grid.GetRow(ctl) = 0 AndAlso TypeOf (ctl) Is Border Then
                ctl.Visibility = Visibility.Hidden
            End If
        Next
        For Each ctl In Me.grVerd.Children
            If Grid.GetRow(ctl) = 0 AndAlso TypeOf (ctl) Is Border Then
                ctl.Visibility = Visibility.Hidden
            End If
        Next
        For Each ctl In Me.grAmbar.Children
            If Grid.GetRow(ctl) = 0 AndAlso TypeOf (ctl) Is Border Then
                ctl.Visibility = Visibility.Hidden
            End If
        Next
    End Sub

#End Region

#Region " Mostrar "

    Public Sub Mostrar()

        Dim i As Integer

        Dim v As Single

        ' Reset comes first. Without it, segments lit by an earlier value would stay visible.
        Inicializa()

        ' Equal thresholds collapse the amber column and use ten steps of Rojo/10. When Value also
        ' equals them, control falls through to the final branch, where the step is 0.
        If (_Verde = _Rojo And _Value <> _Verde) Then
            LayoutRoot.ColumnDefinitions(1).Width = New GridLength(0, GridUnitType.Star)
            Dim d As Single = _Rojo / 10
            If _Value <= _Rojo Then
                v = _Rojo
                ' Lights each column whose step mark the value reaches. With both thresholds at 30
                ' (step 3) and value 25, marks 30 and 27 fail and 24 passes, so red columns 0 to 7
                ' light.
                For i = 10 To 1 Step -1
                    If _Value >= v Then
                        Me.Illuminar("Vermell", i)
                    End If
                    v -= d
                Next
            Else
                Me.Illuminar("Vermell", 0)
                v = _Verde
                For i = 1 To 10
                    If _Value > v Then
                        Me.Illuminar("Verd", i)
                    End If
                    v += d
                Next
            End If
            Exit Sub
        End If


        If _Rojo < _Verde Then

            ' Rising scale, one tenth of the gap per step. With the defaults, the step is 1.
            Dim d As Single = (_Verde - _Rojo) / 10
            If _Value <= _Rojo Then
                v = _Rojo
                For i = 10 To 1 Step -1
                    If _Value >= v Then
                        Me.Illuminar("Vermell", i)
                    End If
                    v -= d
                Next
            Else
                ' Between the thresholds, all red lights and amber columns fill from the low end.
                ' For value 35, marks 40 down to 36 fail and 35 passes at i = 5, so amber columns
                ' 0 to 4 light.
                If _Value <= _Verde Then
                    Me.Illuminar("Vermell", 0)
                    v = _Verde
                    For i = 10 To 1 Step -1
                        If _Value >= v Then
                            Me.Illuminar("Ambar", i)
                        End If
                        v -= d
                    Next
                Else
                    ' Above green, red and amber are full and green grows upward. For value 42.5,
                    ' marks 40, 41 and 42 are exceeded, so green columns 0 to 2 light.
                    Me.Illuminar("Vermell", 0)
                    Me.Illuminar("Ambar", 0)
                    v = _Verde
                    For i = 1 To 10
                        If _Value > v Then
                            Me.Illuminar("Verd", i)
                        End If
                        v += d
                    Next
                End If
            End If

        Else 'Possiblement hi ha el mateix valor en Verd i Rojo

            ' Falling scale, one tenth of the gap per step. When both thresholds and Value are
            ' equal, the step is 0, every mark equals Verde, and all ten green columns light.
            Dim d As Single = (_Rojo - _Verde) / 10

            If _Value <= _Verde Then
                ' Marks start ten steps below green and rise. With green 30, red 40 and value 25,
                ' marks 20 to 25 pass for i = 10 down to 5, lighting green columns 4 to 9.
                v = _Verde - d * 10
                For i = 10 To 1 Step -1
                    If _Value >= v Then
                        Me.Illuminar("Verd", i)
                    End If
                    v += d
                Next
            Else
                ' Between the thresholds, green is full and amber fills from column 9 downward.
                ' For value 35, marks fall from 40 and first pass at i = 6, lighting amber columns
                ' 5 to 9.
                If _Value <= _Rojo Then
                    Me.Illuminar("Verd", 0)
                    v = _Rojo
                    For i = 1 To 10
                        If _Value >= v Then
                            Me.Illuminar("Ambar", i)
                        End If
                        v -= d
                    Next
                Else
                    Me.Illuminar("Verd", 0)
                    Me.Illuminar("Ambar", 0)
                    v = _Rojo
                    For i = 10 To 1 Step -1
                        If _Value > v Then
                            Me.Illuminar("Vermell", i)
                        End If
                        v += d
                    Next
                End If
            End If
        End If

    End Sub

#End Region

#Region " Params "
    ''' <summary>
    ''' Positions inside the Params split. Position 0 holds the control name and is not read here.
    ''' </summary>
    Public Enum eParámetros
        Control
        Verde
        Rojo
    End Enum
#End Region

End Class
