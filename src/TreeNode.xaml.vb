' Exposes an image and a text as properties that pass straight through to the img and txt
' elements, keeping no state of their own.
Imports System.Windows.Media

Public Class TreeNode
    Public Property Image As ImageSource
        Get
            Return img.Source
        End Get
        Set(ByVal value As ImageSource)
            img.Source = value
        End Set
    End Property
    ''' <summary>
    ''' Reading returns whatever txt currently holds, so changes made directly on txt also show up
    ''' here.
    ''' </summary>
    Public Property Text As String
        Get
            Return txt.Text
        End Get
        Set(ByVal value As String)
            txt.Text = value
        End Set
    End Property
End Class
