' Defines small data holders for the UI. They cover Gantt chart rows with their time spans,
' checkable list entries, menu entries that show their text through a ListBoxItem, and pairs of
' path strings that carry a numeric value. An m6GanttElement owns a Times list that callers fill
' with m6GanttTime objects pointing back to it. Its Area rectangle is set from outside the class.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class m6GanttElement
    Public ReadOnly Property Key As String = ""
    Public ReadOnly Property Text As String = ""
    Public ReadOnly Property Color As Color = Nothing
    ''' <summary>
    ''' The list reference is fixed but its contents are not, so callers append spans here. The
    ''' m6GanttTime constructor only stores Parent and does not add itself to this list.
    ''' </summary>
    Public ReadOnly Property Times As New List(Of m6GanttTime)
    Public Property Area As Rect
    ''' <summary>
    ''' This overload leaves Color at the default Color value, while the second overload sets it
    ''' from its argument.
    ''' </summary>
    Public Sub New(ByVal Key_value As String, Text_value As String)
        Key = Key_value
        Text = Text_value
    End Sub
    Public Sub New(ByVal Key_value As String, Text_value As String, Color_value As Color)
        Key = Key_value
        Text = Text_value
        Color = Color_value
    End Sub
End Class
Public Class m6GanttTime
    Public ReadOnly Property Parent As m6GanttElement
    Public Property Inicio As Date
    Public Property Fin As Date
    Public ReadOnly Property Id As String
    Public ReadOnly Property Color As Color
    Public Property ToolTip As String
    Public Sub New(ByVal _Element_value As m6GanttElement, ByVal _Inicio_value As Date, ByVal _Fin_value As Date, _Id_value As String, _Color_value As Color, Optional sTooTip_value As String = "")
        Parent = _Element_value
        ' Swaps reversed bounds so that a span starts no later than it ends at creation. For
        ' example, Inicio 10:00 and Fin 09:00 are stored as 09:00 to 10:00. The public Inicio and
        ' Fin setters do not recheck this afterwards.
        If _Inicio_value > _Fin_value Then
            Inicio = _Fin_value
            Fin = _Inicio_value
        Else
            Inicio = _Inicio_value
            Fin = _Fin_value
        End If
        Id = _Id_value
        Color = _Color_value
        ToolTip = sTooTip_value
    End Sub
End Class
Public Class m6ListElement
    Private ReadOnly sKey As String
    Private sText As String
    Private lChecked As Boolean?
    Public ReadOnly Property Key As String
        Get
            Return sKey
        End Get
    End Property
    Public Property Text As String
        Get
            Return sText
        End Get
        Set(ByVal value As String)
            sText = value
        End Set
    End Property
    Public Property Checked As Boolean?
        Get
            Return lChecked
        End Get
        Set(ByVal value As Boolean?)
            lChecked = value
        End Set
    End Property
    Public Sub New(ByVal sKey_value As String, ByVal sText_value As String, ByVal lChecked_value As Boolean?)
        sKey = sKey_value
        sText = sText_value
        lChecked = lChecked_value
    End Sub
    Public Overrides Function ToString() As String
        Dim resultado As String = ""
        ' Appends the check mark only when Checked is True. False and Nothing both yield the bare
        ' text, so Text "Item" with Checked Nothing gives "Item", and with True gives "Item √".
        resultado = sText & CStr(IIf(lChecked.GetValueOrDefault(), " √", ""))
        Return resultado
    End Function
End Class

Public Class MenúItem
    Inherits ListBoxItem

    Private _Título As String

    Property Key As String
    Property Texto As String
        Set(ByVal Value As String)
            Content = Value
        End Set
        Get
            ' The text lives in the inherited Content, so what the list shows and Texto stay in
            ' step. The cast requires Content to hold a value convertible to String.
            Dim resultado As String = ""
            resultado = CType(Content, String)
            Return resultado
        End Get
    End Property
    Property SubKey As Integer
    Property TítuloS As String
        Get
            Return _Título
        End Get
        Set(ByVal value As String)
            _Título = value
        End Set
    End Property
    Property TítuloN As Integer
    Property Defecto As Boolean
    Property NumNoVisible As Integer

    Public Sub New()
        Texto = ""
        _Key = ""
        _SubKey = 0
        _Título = ""
        _TítuloN = 0
        _Defecto = False
        _NumNoVisible = -1
    End Sub

    ''' <summary>
    ''' Sets the same defaults as the parameterless constructor, except that key, text and Defecto
    ''' come from the arguments. NumNoVisible starts at -1 in both constructors.
    ''' </summary>
    Public Sub New(ByVal sKey As String, ByVal sTexto As String, ByVal lDefecto As Boolean)
        Texto = sTexto
        _Key = sKey
        _SubKey = 0
        _Título = ""
        _TítuloN = 0
        _Defecto = lDefecto
        _NumNoVisible = -1
    End Sub

End Class

Public Class YPathValue
    Public ReadOnly Property YPath As String
    Public ReadOnly Property ColorPath As String
    Public Property Value As Double
    ''' <summary>
    ''' Value starts at 0 and is the only member that can change after construction.
    ''' </summary>
    Public Sub New(ByVal YPath_value As String, ByVal ColorPath_value As String)
        YPath = YPath_value
        ColorPath = ColorPath_value
        Value = 0
    End Sub
End Class
