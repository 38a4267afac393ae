' Models the markings for a calendar day. CalendarD holds a color, an id, tooltip text and an
' eFondoTexto choice. CalendarD_FT pairs two of them in the F and T slots. Color and Id can be set
' only through the constructors and cannot change afterwards, while ToolTip and FondoTexto stay
' writable. CalendarD_FT.ToolTip reads both slots to build one combined tooltip string.
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class CalendarD
    Private _ColorDía As Color = Colors.White
    Private ReadOnly _Id As String = ""
    Private _ToolTip As String = ""
    Private _FondoTexto As eFondoTexto = eFondoTexto.Fondo

    Public ReadOnly Property ColorDía As Color
        Get
            Return _ColorDía
        End Get
    End Property
    Public ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property
    Public Property ToolTip As String
        Get
            Return _ToolTip
        End Get
        Set(value As String)
            _ToolTip = value
        End Set
    End Property
    Public Property FondoTexto As eFondoTexto
        Get
            Return _FondoTexto
        End Get
        Set(value As eFondoTexto)
            _FondoTexto = value
        End Set
    End Property

    Public Enum eFondoTexto
        Fondo = 0
        Texto = 1
    End Enum

    ''' <summary>
    ''' When the optional arguments are omitted, both constructors leave the tooltip empty and
    ''' FondoTexto at Fondo.
    ''' </summary>
    Public Sub New(ByVal _ColorDía_value As Color, ByVal _Id_value As String, Optional ByVal _ToolTip_value As String = "", Optional ByVal _FondoTexto_value As eFondoTexto = eFondoTexto.Fondo)
        _ColorDía = _ColorDía_value
        _Id = _Id_value
        _ToolTip = _ToolTip_value
        _FondoTexto = _FondoTexto_value
    End Sub

    ''' <summary>
    ''' This overload gets its Color by passing the integer to Rutinas.ColorFromARGB, and sets every
    ''' other field as the Color overload does.
    ''' </summary>
    Public Sub New(ByVal nColorDía_value As Integer, ByVal _Id_value As String, Optional ByVal _ToolTip_value As String = "", Optional ByVal _FondoTexto_value As eFondoTexto = eFondoTexto.Fondo)
        _ColorDía = Rutinas.ColorFromARGB(nColorDía_value)
        _Id = _Id_value
        _ToolTip = _ToolTip_value
        _FondoTexto = _FondoTexto_value
    End Sub
End Class

Public Class CalendarD_FT
    Private _CalendarD_F As CalendarD
    Private _CalendarD_T As CalendarD
    Public Property CalendarD_F As CalendarD
        Get
            Return _CalendarD_F
        End Get
        Set(value As CalendarD)
            _CalendarD_F = value
        End Set
    End Property
    Public Property CalendarD_T As CalendarD
        Get
            Return _CalendarD_T
        End Get
        Set(value As CalendarD)
            _CalendarD_T = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Either slot may be Nothing, and a missing slot adds no text.
    ''' </summary>
    Public Function ToolTip() As String
        Dim sToolTipF As String = ""

        If Not IsNothing(_CalendarD_F) Then
            sToolTipF = _CalendarD_F.ToolTip
        End If

        ' The line break is appended whatever the slots hold. With only F set to "A", the result
        ' is "A" followed by CRLF. With both slots empty, it is a lone CRLF.
        sToolTipF &= vbCrLf

        If Not IsNothing(_CalendarD_T) Then
            sToolTipF &= _CalendarD_T.ToolTip
        End If

        Return sToolTipF
    End Function
End Class
