' A WPF user control that wraps a serial port, configures it from one "·"-separated parameter
' string and, in modem mode, checks the link with AT commands, showing the state through the
' background colour of bdr. Setting Params splits the string, applies the line settings and then
' sets PortName, which calls Abrir to open the port and send "AT". Replies raised by DataReceived
' are passed to the UI thread through myDelegate, which is assigned on Loaded, into
' ComRespuestaMethod. That method compares each reply with _Msg, the last command sent, changes
' the colour, appends the reply to Texto and raises m6PortCom_Changed.
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Media

Public Class m6PortCom

    ''' <summary>
    ''' Positions of the fields in the Params string after splitting on "·"; Control is field 0. For
    ''' example, in "m6PortCom·9600·8·S·0·0·COM3·N·1·S" field 1 is the baud rate, field 6 is the
    ''' port name and field 9 is the modem flag.
    ''' </summary>
    Public Enum eParámetros
        Control = 0
        BaudRate
        DataBits
        DtrEnable
        Handshake
        Parity
        PorName
        RtsEnable
        StopBits
        Módem
    End Enum

    Public Event m6PortCom_Changed(sender As Object)
    Public Delegate Sub ComRespuesta(sRespuesta As String)
    ''' <summary>
    ''' Single-character replies that set the colour only when not in modem mode; kNACK is also fed
    ''' in locally when a write fails.
    ''' </summary>
    Const kACK = Chr(6)
    Const kNACK = Chr(&H15)

    Public myDelegate As ComRespuesta
    Public AccionesChanged As New Collection

    ''' <summary>
    ''' While closed, the port name may hold the marker "NULL" that Cerrar sets; PortName reports it
    ''' as "".
    ''' </summary>
    Private WithEvents com As SerialPort = New SerialPort()
    ''' <summary>
    ''' Last command sent; ComRespuestaMethod uses it to decide what an "OK" or an echoed line
    ''' means.
    ''' </summary>
    Private _Msg As String = ""
    Private _Módem As Boolean = True

    Private _PortNameTmp As String = ""
    Private _PortErrorTmp As Boolean = False

    Private _VarSet As Boolean = False
    Private _Defecto As String = ""
    Private _AParams() As String
    Private _Params As String
    Private _LinkDB As String = ""
    Private _Texto As String = ""
    Private _Form As Integer = -1

    Public Sub New()
        InitializeComponent()
        ' The default string has "m6PortCom" followed only by separators, so every other field is
        ' empty and the Params setter skips applying settings.
        Params = "m6PortCom····················"
    End Sub
    Private Sub m6PortCom_Loaded(sender As Object, e As EventArgs) Handles MyBase.Loaded
        myDelegate = New ComRespuesta(AddressOf ComRespuestaMethod)
    End Sub

    Private Sub com_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles com.DataReceived
        Try
            Dim sRespuesta As String = com.ReadExisting
            ' DataReceived fires on a worker thread, so the reply is passed to the UI thread. It
            ' is upper-cased, stripped of carriage returns and of line feeds at either end so that
            ' "ok\r\n" matches the "OK" case in ComRespuestaMethod.
            Me.Dispatcher.BeginInvoke(myDelegate, sRespuesta.ToUpper.Replace(vbCr, "").Trim(ControlChars.Lf))
        Catch ex As Exception
            ' An empty reply reaches the Case Else branch, where in modem mode it counts as a
            ' mismatch unless _Msg is empty, so the modem is reset with ATZ.
            Me.Dispatcher.Invoke(myDelegate, "")
        End Try
    End Sub

    Private WriteOnly Property BaudRate As Integer
        Set(ByVal value As Integer)
            com.BaudRate = value
        End Set
    End Property

    Private WriteOnly Property DataBits As Integer
        Set(ByVal value As Integer)
            com.DataBits = value
        End Set
    End Property

    Private WriteOnly Property DTREnable As String
        Set(ByVal value As String)
            ' Only "S" enables DTR; any other text disables it.
            com.DtrEnable = (value = "S")
        End Set
    End Property

    Private WriteOnly Property Handshake As Integer
        Set(ByVal value As Integer)
            ' Codes 0 to 3 map to the Handshake values; any other code leaves the current
            ' handshake.
            If value >= 0 And value <= 3 Then
                Select Case value
                    Case 0
                        com.Handshake = IO.Ports.Handshake.None
                    Case 1
                        com.Handshake = IO.Ports.Handshake.XOnXOff
                    Case 2
                        com.Handshake = IO.Ports.Handshake.RequestToSend
                    Case 3
                        com.Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
                End Select
            End If
        End Set
    End Property

    Private WriteOnly Property Parity As Integer
        Set(ByVal value As Integer)
            ' Codes 0 to 4 map to None, Odd, Even, Mark and Space; any other code leaves the
            ' current parity.
            If value >= 0 And value <= 4 Then
                Select Case value
                    Case 0
                        com.Parity = IO.Ports.Parity.None
                    Case 1
                        com.Parity = IO.Ports.Parity.Odd
                    Case 2
                        com.Parity = IO.Ports.Parity.Even
                    Case 3
                        com.Parity = IO.Ports.Parity.Mark
                    Case 4
                        com.Parity = IO.Ports.Parity.Space
                End Select
            End If
        End Set
    End Property

    Public Property PortName As String
        Get
            If com.PortName = "NULL" Then
                Return ""
            Else
                Return com.PortName
            End If
        End Get
        Set(ByVal value As String)
            ' An empty name closes the port unless it already carries the "NULL" marker. A
            ' non-empty name is stored in _PortNameTmp before opening, so PortNameTmp keeps the
            ' requested name even after Cerrar replaces com.PortName with "NULL".
            If String.IsNullOrEmpty(value) Then
                If com.PortName <> "NULL" Then
                    Cerrar()
                End If
            Else
                _PortNameTmp = value
                com.PortName = value
                Abrir()
            End If
        End Set
    End Property

    Public ReadOnly Property PortNameTmp As String
        Get
            Return _PortNameTmp
        End Get
    End Property

    ''' <summary>
    ''' Set to True when Abrir fails with anything other than UnauthorizedAccessException, and reset
    ''' to False after a successful open.
    ''' </summary>
    Public ReadOnly Property PortError As Boolean
        Get
            Return _PortErrorTmp
        End Get
    End Property

    Private WriteOnly Property RTSEnable As String
        Set(ByVal value As String)
            com.RtsEnable = (value = "S")
        End Set
    End Property

    Private WriteOnly Property StopBits As Integer
        Set(ByVal value As Integer)
            ' Values outside 1–3 leave the current stop bits unchanged. The port refuses None (0).
            If value >= 1 And value <= 3 Then
                Select Case value
                    Case 0
                        com.StopBits = IO.Ports.StopBits.None
                    Case 1
                        com.StopBits = IO.Ports.StopBits.One
                    Case 2
                        com.StopBits = IO.Ports.StopBits.Two
                    Case 3
                        com.StopBits = IO.Ports.StopBits.OnePointFive
                End Select
            End If
        End Set
    End Property

    Public Property VarSet As Boolean
        Get
            Return _VarSet
        End Get
        Set(ByVal value As Boolean)
            _VarSet = value
        End Set
    End Property

    Public Property Defecto As String
        Get
            Return _Defecto
        End Get
        Set(ByVal value As String)
            _Defecto = value
        End Set
    End Property

    Public ReadOnly Property aParams(Indice As eParámetros) As String
        Get
            ' Returns the trimmed field, or "" when the string has too few fields; for example
            ' "m6PortCom·9600" gives "" for DataBits.
            Return If(_AParams.GetLength(0) > Indice, _AParams(Indice).Trim, "")
        End Get
    End Property

    Public Property Params As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            _AParams = value.Split("·"c)
            ' The line settings and _Módem are applied before PortName because setting PortName
            ' opens the port, and Abrir reads _Módem to decide whether to send "AT".
            If value <> "m6PortCom····················" Then
                Me.BaudRate = Me.aParams(eParámetros.BaudRate)
                Me.DataBits = Me.aParams(eParámetros.DataBits)
                Me.DTREnable = Me.aParams(eParámetros.DtrEnable)
                Me.Handshake = Me.aParams(eParámetros.Handshake)
                Me.Parity = Me.aParams(eParámetros.Parity)
                Me.RTSEnable = Me.aParams(eParámetros.RtsEnable)
                Me.StopBits = Me.aParams(eParámetros.StopBits)
                _Módem = (Me.aParams(eParámetros.Módem) = "S")
                Me.PortName = Me.aParams(eParámetros.PorName)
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

    Public Property Texto As String
        Get
            Return _Texto
        End Get
        Set(ByVal value As String)
            _Texto = value
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return com.IsOpen
        End Get
    End Property

    Public Property Form As Integer
        Get
            Return _Form
        End Get
        Set(ByVal value As Integer)
            _Form = value
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            ' Returns "" while the button is hidden; the setter ignores empty text, so the tooltip
            ' cannot be cleared through this property.
            Return If(btnTT.Visibility = Visibility.Visible, btnTT.ToolTip.ToString, "")
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cerrar replaces the name with "NULL", so an open port's name is saved and restored before it
    ''' is opened again.
    ''' </summary>
    Private Sub Abrir()
        If com.IsOpen Then
            Dim Comm As String = com.PortName
            Cerrar()
            com.PortName = Comm
        End If
        If Not com.IsOpen Then
            Try
                com.Open()
                If com.IsOpen Then
                    ' Red means opened but not yet confirmed; in modem mode an "OK" to "AT" turns
                    ' it green.
                    bdr.Background = New SolidColorBrush(Colors.Red)
                    com.WriteTimeout = 1000
                    If _Módem Then
                        _Msg = "AT"
                        com.Write("AT" + vbCr)
                    End If
                End If
                _PortErrorTmp = False
            Catch ex As Exception
                ' UnauthorizedAccessException produces no message box, and PortError keeps its
                ' previous value.
                If Not TypeOf (ex) Is UnauthorizedAccessException Then
                    _PortErrorTmp = True
                    MsgBox(ex.Message)
                End If
            End Try
        End If
    End Sub

    Public Sub Cerrar()
        If com.IsOpen Then
            Try
                ' Buffers are discarded only in non-modem mode; in modem mode pending data is left
                ' to Close.
                If Not _Módem Then
                    com.DiscardInBuffer()
                    com.DiscardOutBuffer()
                End If
                com.Close()
                If Not com.IsOpen Then
                    ' After a successful close, the "NULL" marker makes PortName report "" and
                    ' lets the PortName setter skip closing again.
                    com.PortName = "NULL"
                    bdr.Background = New SolidColorBrush(Colors.White)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Public Sub Colgar()
        If com.IsOpen Then
            ' The "OK" to ATZ turns the border green.
            _Msg = "ATZ"
            com.Write("ATZ" + vbCr)
        End If
    End Sub

    Public Sub Llamar(sNúmero As String)
        If com.IsOpen Then
            _Msg = "ATD"
            ' When this gets "OK", ComRespuestaMethod sends ATH0 at once with _Msg = "ATH", and
            ' the "OK" to that turns the border orange.
            com.Write("ATD" + sNúmero + ";" + vbCr)
        End If
    End Sub

    Private Sub ComRespuestaMethod(ByVal sRespuesta As String)
        ' Replies build up in _Texto until SendCmd clears it; SendMsg does not clear it.
        _Texto += sRespuesta
        Select Case sRespuesta
            Case "OK"
                Select Case _Msg
                    Case "AT"
                        bdr.Background = New SolidColorBrush(Colors.Green)
                    Case "ATD"
                        _Msg = "ATH"
                        com.Write("ATH0" + vbCr)
                    Case "ATZ"
                        bdr.Background = New SolidColorBrush(Colors.Green)
                    Case "ATH"
                        bdr.Background = New SolidColorBrush(Colors.Orange)
                End Select
            Case kACK
                If Not _Módem Then
                    bdr.Background = New SolidColorBrush(Colors.Green)
                End If
            Case kNACK
                If Not _Módem Then
                    bdr.Background = New SolidColorBrush(Colors.Orange)
                End If
            ' In modem mode, a reply that starts with the last command, such as an echo, is
            ' accepted. Any other reply clears _Msg, turns the border red and resets the modem
            ' with ATZ.
            Case Else
                If _Módem Then
                    If Not sRespuesta.StartsWith(_Msg) Then
                        _Msg = ""
                        bdr.Background = New SolidColorBrush(Colors.Red)
                        com.Write("ATZ" + vbCr)
                    End If
                End If
        End Select
        ' The change event fires only once some reply text has built up.
        If Not String.IsNullOrEmpty(_Texto) Then
            RaiseEvent m6PortCom_Changed(Me)
        End If
    End Sub

    Sub SendCmd(sComando As String)
        ' Clearing here means Texto after the event holds only replies received since this
        ' command.
        _Texto = ""
        If com.IsOpen Then
            ' Busy-waits until the DataReceived reads have drained the input buffer, so earlier
            ' replies are not matched against the new _Msg.
            Do While Me.com.BytesToRead > 0
            Loop
            _Msg = sComando
            If com.IsOpen Then
                Try
                    com.Write(sComando)
                Catch ex As Exception
                    ' A failed write is reported as a local NACK, which turns the border orange in
                    ' non-modem mode.
                    ComRespuestaMethod(kNACK)
                End Try
            Else
                Cerrar()
            End If

        End If
    End Sub

    Sub SendMsg(sMensaje As String)
        If com.IsOpen Then
            Do While Me.com.BytesToRead > 0
            Loop
            _Msg = sMensaje
            If com.IsOpen Then
                Try
                    ' The message is written in Unicode, and ASCII is restored afterwards and also
                    ' in the Catch, so later commands go out as ASCII.
                    com.Encoding = System.Text.Encoding.Unicode
                    com.Write(Rutinas.Normaliza(sMensaje, True))
                    com.Encoding = System.Text.Encoding.ASCII
                Catch ex As Exception
                    com.Encoding = System.Text.Encoding.ASCII
                    ComRespuestaMethod(kNACK)
                End Try
            Else
                Cerrar()
            End If
        End If
    End Sub

End Class
