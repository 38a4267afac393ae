' Shows a whole year as twelve month controls (m6CalendarM1 to m6CalendarM12) under a year text
' box, and keeps them in step. The year comes in through the Año property, the text box or the
' arrow buttons, and always passes through CambiarAño, which pushes it to every month and raises
' m6CalendarA_Changed. Day data arrives as a DataTable in ValoresDías, whose setter paints it at
' once, and LblN routes each row to its month control by name. Edits made inside a month come back
' as m6CalendarM_Changed and leave as m6CalendarA_DayChanged with a full date. Clicks on the
' weekday headers are passed on to all twelve months.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Drawing
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Public Class m6CalendarA
    Public AccionesChanged As New Collection
    Public AccionesDayChanged As New Collection

    Public Event m6CalendarA_Changed(sender As Object)
    ''' <summary>
    ''' Raised once for each day edited in a month; the date is rebuilt from that month's own year
    ''' and month, while nColor and nFondoTexto are passed through exactly as the month reported
    ''' them.
    ''' </summary>
    Public Event m6CalendarA_DayChanged(sender As Object, dFecha As Date, sKey As String, nColor As Integer, nFondoTexto As Integer)

    ''' <summary>
    ''' Starts True, so the control stays read-only until Editable is set; lblDiaSem_Click and
    ''' PreviewExecuted both test it.
    ''' </summary>
    Private _SóloLectura As Boolean = True

    Private _AParams As String()
    Private _Params As String = ""
    Private _LinkDB As String = ""
    Private _VarSet As Boolean = False
    Private _ValoresDías As DataTable
    Private _Defecto As String = ""

    Private _DataModificado As Boolean = False

    Private _CalendarDCurso As CalendarD = Nothing

    Public Property Año() As String
        Get
            Return txtAño.Text
        End Get
        Set(ByVal Value As String)
            CambiarAño(Value)
        End Set
    End Property
    ''' <summary>
    ''' Setting it also enables or disables the weekday header row and copies the value to each
    ''' month control found in pan.
    ''' </summary>
    Public Property Editable() As Boolean
        Get
            Editable = Not _SóloLectura
        End Get
        Set(ByVal Value As Boolean)
            _SóloLectura = Not Value
            panDiaSem.IsEnabled = Value
            For Each mCal As m6CalendarM In pan.Children
                mCal.Editable = Value
            Next
        End Set
    End Property

    Public Enum eParámetros
        Control
        LinkDBSel
        LinkDBUpd
    End Enum

    ''' <summary>
    ''' Picks one piece of Params by position: Control is 0, LinkDBSel is 1 and LinkDBUpd is 2. With
    ''' Params "a·b", LinkDBUpd gives "" because the array holds only two entries; each piece is
    ''' trimmed.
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

    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal Value As String)
            _Params = Value
            ' Splits on the middle dot and keeps empty pieces, so "a··c" yields three entries with
            ' an empty middle one.
            _AParams = Value.Split("·")
        End Set
    End Property

    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal Value As String)
            _LinkDB = Value
        End Set
    End Property
    Public Property VarSet() As Boolean
        Get
            Return _VarSet
        End Get
        Set(ByVal Value As Boolean)
            _VarSet = Value
        End Set
    End Property


    Public Property ValoresDías() As DataTable
        Get
            Return _ValoresDías
        End Get
        Set(ByVal Value As DataTable)
            ' Assigning the table repaints straight away, and Mostrar reads Fecha, Key, Color and
            ' ToolTip from every row.
            _ValoresDías = Value
            Mostrar()
        End Set
    End Property

    Public Property Defecto() As String
        Get
            Return _Defecto
        End Get
        Set(ByVal Value As String)
            _Defecto = Value
        End Set
    End Property

    Public Property DataModificado() As Boolean
        Get
            Return _DataModificado
        End Get
        Set(ByVal value As Boolean)
            _DataModificado = value
        End Set
    End Property
    Public Property CalendarDCurso() As CalendarD
        Get
            Return _CalendarDCurso
        End Get
        Set(ByVal Value As CalendarD)
            _CalendarDCurso = Value
            ' All twelve months receive the same CalendarD reference.
            m6CalendarM1.CalendarDCurso = Value
            m6CalendarM2.CalendarDCurso = Value
            m6CalendarM3.CalendarDCurso = Value
            m6CalendarM4.CalendarDCurso = Value
            m6CalendarM5.CalendarDCurso = Value
            m6CalendarM6.CalendarDCurso = Value
            m6CalendarM7.CalendarDCurso = Value
            m6CalendarM8.CalendarDCurso = Value
            m6CalendarM9.CalendarDCurso = Value
            m6CalendarM10.CalendarDCurso = Value
            m6CalendarM11.CalendarDCurso = Value
            m6CalendarM12.CalendarDCurso = Value
        End Set
    End Property

    Public Property ToolTipC As String
        Get
            ' Only a visible button counts; a hidden one reads as "".
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Null or empty is ignored rather than hiding the button, so once shown the tooltip
            ' can be replaced but not removed through this property.
            If Not String.IsNullOrEmpty(Value) Then
                btnTT.ToolTip = Value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Private Sub CalendarA_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Loaded
        ' Each header TextBlock's Tag holds its weekday number; with Monday as the first day, Tag
        ' 1 shows the abbreviated Monday name and Tag 7 shows Sunday.
        For Each TB As TextBlock In panDiaSem.Children
            TB.Text = WeekdayName(TB.Tag, True, FirstDayOfWeek.Monday)
            ' Both mouse buttons go to one handler, which passes e.ChangedButton on so each month
            ' can tell them apart.
            AddHandler TB.MouseLeftButtonDown, AddressOf lblDiaSem_Click
            AddHandler TB.MouseRightButtonDown, AddressOf lblDiaSem_Click
        Next

    End Sub

    Private Sub btnDreta_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDreta.Click
        ' A non-numeric or empty year makes the button do nothing; otherwise the new value goes
        ' through the Año setter and so through CambiarAño.
        If IsNumeric(Año) Then
            Año = CInt(Año) + 1
        End If
    End Sub

    Private Sub btnEsquerra_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEsquerra.Click
        ' From 1950 the step down to 1949 is ignored by CambiarAño, so the year shown stays 1950.
        If IsNumeric(Año) Then
            Año = CInt(Año) - 1
        End If
    End Sub

    Private Sub lblDiaSem_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Headers react only when the control is editable; the same Tag that gave the header its
        ' text identifies the weekday to paint.
        If Not _SóloLectura Then
            Dim tb As TextBlock = sender

            m6CalendarM1.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM2.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM3.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM4.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM5.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM6.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM7.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM8.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM9.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM10.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM11.PintaDiaSemana(e.ChangedButton, tb.Tag)
            m6CalendarM12.PintaDiaSemana(e.ChangedButton, tb.Tag)
        End If

    End Sub

    Private Sub M6CalendarM_m6CalendarM_Changed(sender As Object, nDía As Integer, sKey As String, nColor As Integer, nFondoTexto As Integer) Handles m6CalendarM1.m6CalendarM_Changed, m6CalendarM2.m6CalendarM_Changed, m6CalendarM3.m6CalendarM_Changed, m6CalendarM4.m6CalendarM_Changed, m6CalendarM5.m6CalendarM_Changed, m6CalendarM6.m6CalendarM_Changed, m6CalendarM7.m6CalendarM_Changed, m6CalendarM8.m6CalendarM_Changed, m6CalendarM9.m6CalendarM_Changed, m6CalendarM10.m6CalendarM_Changed, m6CalendarM11.m6CalendarM_Changed, m6CalendarM12.m6CalendarM_Changed
        ' sender is always one of the twelve month controls handled here, and nDía is its day of
        ' month, so day 15 from a control whose Año is 2024 and Mes is 3 becomes 15 March 2024.
        Dim oM6CalendarM As m6CalendarM = sender
        ' The year comes from the month that reports the day, not from the text box.
        RaiseEvent m6CalendarA_DayChanged(Me, DateSerial(oM6CalendarM.Año, oM6CalendarM.Mes, nDía), sKey, nColor, nFondoTexto)
    End Sub

    Private Sub txtAño_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAño.PreviewKeyDown
        ' Only top-row and keypad digit keys and editing/navigation keys reach the box; every other key is marked handled.
        If (e.Key < Key.D0 Or e.Key > Key.D9) AndAlso (e.Key < Key.NumPad0 Or e.Key > Key.NumPad9) AndAlso
           e.Key <> Key.Back AndAlso e.Key <> Key.Delete AndAlso e.Key <> Key.Left AndAlso e.Key <> Key.Right AndAlso
           e.Key <> Key.Tab AndAlso e.Key <> Key.Home AndAlso e.Key <> Key.End Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtAño_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtAño.TextChanged
        ' Skips calls made before the month controls are assigned, such as while the XAML is still
        ' loading. Typing 2024 digit by digit passes "2", "20" and "202", which CambiarAño ignores
        ' as below 1950, and only "2024" is applied; clearing the box resets every month to year
        ' 0.
        If Not IsNothing(m6CalendarM1) Then CambiarAño(txtAño.Text)
    End Sub
    Private Sub PreviewExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Paste and cut are blocked only while read-only. When editable they bypass the key
        ' filter, and pasted text that is not numeric clears the year through CambiarAño.
        If e.Command.Equals(ApplicationCommands.Paste) Or e.Command.Equals(ApplicationCommands.Cut) Then
            e.Handled = _SóloLectura
        End If
    End Sub

    ''' <summary>
    ''' Numeric values below 1950 change nothing and raise no event. A non-numeric value, including
    ''' "", sets every month to 0, empties the box and still raises m6CalendarA_Changed.
    ''' </summary>
    Private Sub CambiarAño(ByVal sAño As String)
        If IsNumeric(sAño) Then
            Dim nAño As Integer = sAño
            If nAño >= 1950 Then
                m6CalendarM1.Año = nAño
                m6CalendarM2.Año = nAño
                m6CalendarM3.Año = nAño
                m6CalendarM4.Año = nAño
                m6CalendarM5.Año = nAño
                m6CalendarM6.Año = nAño
                m6CalendarM7.Año = nAño
                m6CalendarM8.Año = nAño
                m6CalendarM9.Año = nAño
                m6CalendarM10.Año = nAño
                m6CalendarM11.Año = nAño
                m6CalendarM12.Año = nAño
                ' Writes the accepted string back, so the box matches what the months now show.
                txtAño.Text = sAño

                RaiseEvent m6CalendarA_Changed(Me)
            End If
        Else
            m6CalendarM1.Año = 0
            m6CalendarM2.Año = 0
            m6CalendarM3.Año = 0
            m6CalendarM4.Año = 0
            m6CalendarM5.Año = 0
            m6CalendarM6.Año = 0
            m6CalendarM7.Año = 0
            m6CalendarM8.Año = 0
            m6CalendarM9.Año = 0
            m6CalendarM10.Año = 0
            m6CalendarM11.Año = 0
            m6CalendarM12.Año = 0
            txtAño.Text = ""

            RaiseEvent m6CalendarA_Changed(Me)
        End If
    End Sub

    ''' <summary>
    ''' Repaints from _ValoresDías in row order, switching month control whenever the month of Fecha
    ''' differs from the previous row; the year of Fecha is never used. A month is cleared with
    ''' Limpia(False) when its first row arrives, so months without rows keep what they showed. A
    ''' month whose rows are not contiguous is cleared again when it reappears. Rows for 3 Jan, 5
    ''' Jan and 2 Feb clear January once, paint days 3 and 5, then clear February and paint day 2.
    ''' </summary>
    Private Sub Mostrar()
        Dim oM6CalendarM As m6CalendarM = Nothing
        Dim nMes As Integer = 0

        For Each rw As DataRow In _ValoresDías.Rows
            Dim dFecha As Date = rw("Fecha")
            Dim nMes2 As Integer = Month(dFecha)
            If nMes2 <> nMes Then
                nMes = nMes2
                oM6CalendarM = LblN(nMes)
                oM6CalendarM.Limpia(False)
            End If
            ' FondoTexto is optional; without it, every day is painted with 0 as its text
            ' background.
            If _ValoresDías.Columns.Contains("FondoTexto") Then
                oM6CalendarM.PintaDía(Day(dFecha), rw("Key"), rw("Color"), CStr(rw("ToolTip")), rw("FondoTexto"))
            Else
                oM6CalendarM.PintaDía(Day(dFecha), rw("Key"), rw("Color"), rw("ToolTip"), 0)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Repaints only the rows whose Fecha equals dFechaM, time included, and does not clear the
    ''' month first. The loop stops at the first non-matching row after a match, so matching rows
    ''' must be adjacent or later ones are skipped.
    ''' </summary>
    Public Sub Mostrar(ByVal dFechaM As Date)
        Dim bEncontrado As Boolean = False

        For Each rw As DataRow In _ValoresDías.Rows
            Dim dFecha As Date = rw("Fecha")
            If dFecha = dFechaM Then
                Dim nMes As Integer = Month(dFecha)
                Dim oM6CalendarM As m6CalendarM = LblN(nMes)
                If _ValoresDías.Columns.Contains("FondoTexto") Then
                    oM6CalendarM.PintaDía(Day(dFecha), rw("Key"), rw("Color"), rw("ToolTip"), rw("FondoTexto"))
                Else
                    oM6CalendarM.PintaDía(Day(dFecha), rw("Key"), rw("Color"), rw("ToolTip"), 0)
                End If
                bEncontrado = True
            ElseIf bEncontrado Then
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Finds the month control by its XAML name: 3 gives "m6CalendarM3", so n must be 1 to 12 for a
    ''' control to be found.
    ''' </summary>
    Private Function LblN(ByVal n As Integer) As m6CalendarM
        Return Me.FindName("m6CalendarM" & n.ToString)
    End Function

End Class
