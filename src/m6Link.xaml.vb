' A WPF user control shows a clickable text link. Whether it can be clicked depends on three
' things: the AccionesClick collection, the _M6Enabled flag and a colour-coded state.
' HabilitarClick and Estado(eEstados) recompute cursor, border and IsEnabled from these three.
' Estado() reads the current state back from the button's foreground colour. A click raises
' m6Link_Click only when actions exist. The "·"-separated Params string can make the link disable
' itself after a click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Dralefen.Datos

Public Class m6Link
	Inherits UserControl
	Public Event m6Link_Click(ByVal sender As Object)
	Public AccionesClick As New Collection
	Private EstadoCurs As eEstados
	Dim _M6Enabled As Boolean = True
	Private _AParams As String()
	Private _Params As String
	Dim _DataRW As m6DataRW = Nothing

	Public ReadOnly Property Ancho As Double
		Get
			If Visibility = Visibility.Visible Then
				btn.UpdateLayout()
				Return btn.ActualWidth
			Else
				Return 0
			End If
		End Get
	End Property
	Enum eEstados
		NoVisible = -1
		Normal = 0
		[NoOK] = 1
		[OK] = 2
		Gris = 3
		Blau = 4
	End Enum
	Public Property M6Enabled As Boolean
		Set(value As Boolean)
			' Reads the state from the colour before storing the flag, then reapplies that state,
			' so the colour stays while enablement follows the new flag.
			EstadoCurs = Estado()
			_M6Enabled = value
			HabilitarClick()
			Estado(EstadoCurs)
		End Set
		Get
			Return _M6Enabled
		End Get
	End Property
	Public Enum eParámetros
		[Control]
		[AutoDisabled]
	End Enum
	Public Property Descripción As String
		Set(value As String)
			tb.Text = value
		End Set
		Get
			Return tb.Text
		End Get
	End Property
	Public ReadOnly Property AParams(ByVal Indice As eParámetros) As String
		Get
			' Returns the trimmed segment at the enum's position, or an empty string when Params
			' has too few segments. For example, Params "m6Link·S" gives Control "m6Link" and
			' AutoDisabled "S".
			If CInt(_AParams.GetLength(0)) > CInt(Indice) Then
				Return _AParams(CInt(Indice)).Trim
			Else
				Return ""
			End If
		End Get
	End Property
	Public Property Params As String
		Set(value As String)
			_Params = value
			' Splitting keeps empty segments, so the constructor's default yields "m6Link"
			' followed by empty entries.
			_AParams = value.Split("·"c)
		End Set
		Get
			Return _Params
		End Get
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
	Private _SubLinks As String = ""
	Public Property SubLinks As String
		Get
			Return _SubLinks
		End Get
		Set(value As String)
			_SubLinks = value
		End Set
	End Property
	Private _LinkForm As Integer = 0
	Public Property LinkForm As Integer
		Get
			Return Me._LinkForm
		End Get
		Set(value As Integer)
			' Zero clears the form and removes the "M6LNK" action. A different nonzero value
			' registers that action once under its key. Repeating the same nonzero value changes
			' nothing, but enablement is still recomputed.
			If value = 0 Then
				Me._LinkForm = value
				If Me.AccionesClick.Contains("M6LNK") Then
					Me.AccionesClick.Remove("M6LNK")
				End If
			ElseIf value <> Me._LinkForm Then
				Me._LinkForm = value
				If Not Me.AccionesClick.Contains("M6LNK") Then
					Me.AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
				End If
			End If
			Me.HabilitarClick()
		End Set
	End Property
	Public Property DataRW As m6DataRW
		Get
			Return _DataRW
		End Get
		Set(value As m6DataRW)
			_DataRW = value
		End Set
	End Property
	Public Property ToolTipC As String
		Get
			If btnTT.Visibility = Visibility.Visible Then
				Return btnTT.ToolTip.ToString
			Else
				Return ""
			End If
		End Get
		Set(value As String)
			' Null or empty input is ignored, so the tooltip cannot be cleared or hidden through
			' this setter.
			If Not String.IsNullOrEmpty(value) Then
				btnTT.ToolTip = value
				btnTT.Visibility = Visibility.Visible
			End If
		End Set
	End Property
	Public Sub New()
		InitializeComponent()
		' Gives _AParams its segments before any caller sets Params.
		Params = "m6Link····················"
	End Sub

	Private Sub btn_Click(sender As Object, e As RoutedEventArgs) Handles btn.Click
		GenerarClick()
	End Sub

	Private Sub btn_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btn.PreviewMouseDown
		' Marking double-click presses as handled in the preview stage stops the second press from
		' producing another Click.
		e.Handled = (e.ClickCount >= 2)
	End Sub
	Public Sub Estado(ByVal eEstado As eEstados)
		' Enablement here uses the requested state rather than the current colour, so passing
		' NoVisible disables the button before it turns transparent.
		If AccionesClick.Count > 0 And _M6Enabled = True And eEstado <> eEstados.NoVisible Then
			btn.Cursor = Input.Cursors.Hand
			btn.BorderThickness = New Thickness(1)
			btn.IsEnabled = True
		Else
			btn.Cursor = Input.Cursors.Arrow
			btn.BorderThickness = New Thickness(0)
			btn.IsEnabled = False
		End If
		Select Case eEstado
			Case eEstados.[NoVisible]
				Me.btn.Foreground = New SolidColorBrush(Colors.Transparent)
			Case eEstados.[Normal]
				Me.btn.Foreground = New SolidColorBrush(Colors.Black)
			Case eEstados.[NoOK]
				Me.btn.Foreground = New SolidColorBrush(Colors.Red)
			Case eEstados.[OK]
				Me.btn.Foreground = New SolidColorBrush(Colors.Green)
			Case eEstados.[Gris]
				Me.btn.Foreground = New SolidColorBrush(Colors.LightGray)
			Case eEstados.[Blau]
				Me.btn.Foreground = New SolidColorBrush(Colors.Blue)
		End Select
		Me.EstadoCurs = eEstado
	End Sub
	Public Function Estado() As eEstados
		' Assumes Foreground is a SolidColorBrush. Any colour outside the table falls back to the
		' last stored state.
		Dim estat = CType(Me.btn.Foreground, SolidColorBrush).Color

		If estat = Colors.Transparent Then Return eEstados.NoVisible
		If estat = Colors.Black Then Return eEstados.Normal
		If estat = Colors.Red Then Return eEstados.NoOK
		If estat = Colors.Green Then Return eEstados.OK
		If estat = Colors.LightGray Then Return eEstados.Gris
		If estat = Colors.Blue Then Return eEstados.Blau

		Return EstadoCurs
	End Function
	Public Sub GenerarClick()
		If AccionesClick.Count > 0 Then
			RaiseEvent m6Link_Click(Me)
			' Self-disabling happens only after every m6Link_Click handler has run.
			If Me.AParams(eParámetros.[AutoDisabled]) = "S" Then Me.M6Enabled = False
		End If
	End Sub
	Public Sub HabilitarClick()
		' Same rule as in Estado, but it takes the state from the current foreground colour.
		If AccionesClick.Count > 0 And _M6Enabled = True And Estado() <> eEstados.NoVisible Then
			btn.Cursor = Input.Cursors.Hand
			btn.IsEnabled = True
			btn.BorderThickness = New Thickness(1)
		Else
			btn.Cursor = Input.Cursors.Arrow
			btn.IsEnabled = False
			btn.BorderThickness = New Thickness(0)
		End If
	End Sub
	Public Sub Show()
		' Only reapplies enablement; visibility is left unchanged.
		HabilitarClick()
	End Sub
End Class
