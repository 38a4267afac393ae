''' <summary>
''' Holds the settings for one message: recipient, text, delivery choice (Outlook or SMTP), SMTP
''' server, credentials and port, body, signature, start time, attachment and link. Most members are
''' plain properties. Params is the one with logic: it splits a "·"-separated string into fields
''' that the default indexer reads by position, and it copies the user, message and both delivery
''' flags into their own properties. The constructor assigns a fixed placeholder to Params, so the
''' field array exists before the indexer is used.
''' </summary>
Public Class m6MensajeM6

    Enum eParámetros
        Control
        User
        Message
        Outlook
        SMTP
    End Enum

    Public Property Server As String = ""
    Public Property From As String = ""
    Public Property CCO As String = ""
    Public Property User As String = ""
    Public Property Message As String = ""
    Public Property Outlook As Boolean = False
    Public Property SMTP As Boolean = False
    Public Property SMTP_Secure As Boolean


    Public Property Body As String = ""
    Public Property Firma As String = ""

    Public Property Start As DateTime = Now
    Public Property Duration As Integer = 0

    Public Property Alarm As Int64 = 0
    Public Property ReadRequested As Boolean = False

    Public Property UserSMTP As String = ""

    Public Property PasswordSMTP As String = ""
    Public Property Port As String = ""

    Private _AParams As String()
    ''' <summary>
    ''' Returns the trimmed field at the enum's position, or "" when the split gave fewer fields, so
    ''' a short Params string does not throw.
    ''' </summary>
    Default ReadOnly Property aParams(Indice As eParámetros) As String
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
            _Params = value

            _AParams = value.Split("·"c)

            ' The placeholder leaves the properties untouched. Any other string fills them:
            ' "x·ana·Hola·s·n" sets User "ana", Message "Hola", Outlook True ("s" matches after
            ' ToUpper) and SMTP False, and the Control field at position 0 is not copied.
            If value <> "m6MensajeM6····················" Then
                Me.User = Me.aParams(eParámetros.User)
                Me.Message = Me.aParams(eParámetros.Message)

                Me.Outlook = Me.aParams(eParámetros.Outlook).ToUpper = "S"
                Me.SMTP = Me.aParams(eParámetros.SMTP).ToUpper = "S"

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

    Private _Attachment As String = ""
    Public Property Attachment As String
        Get
            Return _Attachment
        End Get
        Set(value As String)
            _Attachment = value
        End Set
    End Property

    Private _HTMLBody As String
    Public Property HTMLBody As String
        Get
            Return _HTMLBody
        End Get
        Set(value As String)
            _HTMLBody = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Params here fills the field array that the indexer reads.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        Me.Params = "m6MensajeM6····················"

    End Sub
End Class
