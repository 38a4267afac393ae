''' <summary>
''' PanelLabel is a mutable state record for a panel label made of integer position and count
''' fields, which start at 0, and a Visible flag that starts false. Heigh0 exposes the Boolean field
''' _Height0, which also starts false.
''' </summary>
Public Class PanelLabel

    Public Property ID() As Integer = 0
    Public Property Column() As Integer = 0
    Public Property Lines() As Integer = 0
    Public Property Lines0() As Integer = 0
    Public Property Estado() As Integer
    Public Property Visible() As Boolean = False
    Public Property Count() As Integer = 0
    Public Property Count0() As Integer = 0

    Private _Height0 As Boolean = False
    Public Property Heigh0() As Boolean
        Get
            Return _Height0
        End Get
        Set(ByVal value As Boolean)
            _Height0 = value
        End Set
    End Property

End Class
