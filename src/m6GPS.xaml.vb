' A WPF control that takes one location reading on request. Actualizar starts the
' GeoCoordinateWatcher unless permission is denied. The first PositionChanged raises m6GPS_Changed
' with the location and stops the watcher. The pin colour shows the state: green while waiting,
' blue once a reading arrived, red when denied. _Activo lets Unloaded stop the watcher only while
' a reading is pending.
Imports System.Device.Location
Imports System.Windows
Imports System.Windows.Media

Public Class m6GPS
    Public Event m6GPS_Changed(sender As Object, e As System.Device.Location.GeoCoordinate)

    Public AccionesChanged As New Collection()

    Private _Activo As Boolean = False
    Private WithEvents _GPS As New GeoCoordinateWatcher

    Public Enum eParámetros
        Control = 0
    End Enum

    Private _AParams As String()
    Private _Params As String
    Private _LinkDB As String = ""

    Default ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            ' Indexes past the split array return "" instead of throwing; with the default Params,
            ' index 0 yields "m6GPS".
            Return If(_AParams.GetLength(0) > Indice, _AParams(Indice).Trim, "")
        End Get
    End Property

    Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal e As String)
            _Params = e
            ' Values are separated by the middle dot "·".
            _AParams = e.Split("·"c)
        End Set
    End Property


    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(e As String)
            _LinkDB = e
        End Set
    End Property

    Public Property ToolTipC() As String
        Get
            Return If(btnTT.Visibility = Visibility.Visible, btnTT.ToolTip.ToString, "")
        End Get
        Set(e As String)
            ' Null or empty text leaves the tooltip and visibility unchanged, so this setter never
            ' hides the button.
            If Not String.IsNullOrEmpty(e) Then
                btnTT.ToolTip = e
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Gives _AParams a value before the indexer can be used.
        Params = "m6GPS····················"
    End Sub

    Private Sub m6GPS_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If _Activo Then
            _GPS.Stop()
        End If
    End Sub

    Private Sub _GPS_PositionChanged(sender As Object, e As GeoPositionChangedEventArgs(Of GeoCoordinate)) Handles _GPS.PositionChanged
        RaiseEvent m6GPS_Changed(Me, e.Position.Location)
        ' Stopping after the first reading makes each Actualizar call produce one position.
        _GPS.Stop()
        _Activo = False
        pin.Fill = New SolidColorBrush(Colors.Blue)
    End Sub


    Public Sub Actualizar()
        If Not IsNothing(_GPS) Then
            ' When permission is denied the watcher never starts, and the pin turns red.
            If _GPS.Permission <> GeoPositionPermission.Denied Then
                _Activo = True
                _GPS.Start()
                pin.Fill = New SolidColorBrush(Colors.Green)
            Else
                pin.Fill = New SolidColorBrush(Colors.Red)
            End If
        End If
    End Sub
End Class
