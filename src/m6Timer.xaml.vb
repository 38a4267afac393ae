' Wraps a DispatcherTimer in a user control that raises m6Timer_Tick on each tick and shows
' whether it is running by painting the os shape green or red. Settings arrive as a "·"-separated
' Params string whose second field is the interval in milliseconds. Unloading the control stops
' the timer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Partial Class m6Timer
	Inherits UserControl

	Public Event m6Timer_Tick(sender As Object)

	'Los controles asociados (clase Captar - Reaccionar)
	Public AccionesTick As New Collection

	Private WithEvents tm As New Windows.Threading.DispatcherTimer

	Private _AParams() As String
	Private _Params As String, _LinkDB As String = ""

	Public Enum eParámetros
		Control
		Interval
	End Enum

	Public Sub New()
		InitializeComponent()
		' The default string is all separators, so the setter skips the interval assignment and
		' the timer keeps the DispatcherTimer default interval.
		Params = "m6Timer····················"
	End Sub

	Private Sub m6Timer_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
		Activo = False
	End Sub

	Private Sub tm_Tick(sender As Object, e As EventArgs) Handles tm.Tick
		RaiseEvent m6Timer_Tick(Me)
	End Sub

	Public Property Interval As Integer
		Get
			Return CInt(tm.Interval.TotalMilliseconds)
		End Get
		Set(value As Integer)
			tm.Interval = New TimeSpan(0, 0, 0, 0, value)
		End Set
	End Property

	Public Property Activo As Boolean
		Get
			Return tm.IsEnabled
		End Get
		Set(value As Boolean)
			' Each change also repaints os, green when running and red when stopped.
			If value Then
				tm.Start()
				tm.IsEnabled = True
				os.Fill = New SolidColorBrush(Colors.Green)
			Else
				tm.Stop()
				tm.IsEnabled = False
				os.Fill = New SolidColorBrush(Colors.Red)
			End If
		End Set
	End Property

	Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
		Get
			' An index past the split fields returns an empty string instead of throwing, and
			' fields that are present are trimmed.
			If _AParams.GetLength(0) > Indice Then
				Return _AParams(Indice).Trim
			Else
				Return ""
			End If
		End Get
	End Property

	Public Property Params As String
		Get
			Return _Params
		End Get
		Set(value As String)
			_Params = value
			_AParams = value.Split("·")

			' For example "m6Timer·500" splits into two fields and sets Interval to 500 ms.
			If value <> "m6Timer····················" Then
				Interval = aParams(eParámetros.Interval)
			End If
		End Set
	End Property

	Public Property LinkDB As String
		Get
			Return _LinkDB
		End Get
		Set(value As String)
			_LinkDB = value
		End Set
	End Property

	Public Property ToolTipC As String
		Get
			If btnTT.Visibility = Windows.Visibility.Visible Then
				Return btnTT.ToolTip.ToString
			Else
				Return ""
			End If
		End Get
		Set(ByVal s As String)
			' Null or empty input is ignored, so once the tooltip button is shown it stays
			' visible.
			If Not String.IsNullOrEmpty(s) Then
				btnTT.ToolTip = s
				btnTT.Visibility = Windows.Visibility.Visible
			End If
		End Set
	End Property
End Class
