' Shows a header whose Texto property reads and writes the text of tbE directly, keeping no copy
' of its own.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class HeaderTn
    Inherits UserControl


#Region "Publicy"
#Region "Propiedaes"
    Public Property Texto() As String
        Get
            Return tbE.Text
        End Get
        Set(value As String)
            tbE.Text = value
        End Set
    End Property
#End Region
#Region "Funciones"
#End Region
#End Region
End Class
