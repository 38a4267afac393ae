' Shows one of six status pictures chosen by a string held in an attached property. Each change of
' the value runs KPIChangedCallback, which copies the Source of one of the control's named image
' elements into its visible image pic.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class m6GridKPI
    Inherits UserControl

#Region "s'ha de definir un integer a la propietat KPI"

    Public Shared ReadOnly KPIProperty As DependencyProperty = DependencyProperty.RegisterAttached("KPI", GetType(System.String), GetType(m6GridKPI), New FrameworkPropertyMetadata(AddressOf KPIChangedCallback))
    ''' <summary>
    ''' The integer is stored as its decimal text, because the property is registered with the
    ''' String type.
    ''' </summary>
    Public Shared Sub SetKPI(element As DependencyObject, value As Integer)
        element.SetValue(KPIProperty, value.ToString())
    End Sub
    Public Shared Function GetKPI(element As DependencyObject) As Integer
        ' CType turns the stored text back into an Integer, so the text must be numeric.
        Return CType(element.GetValue(KPIProperty), Integer)
    End Function

#End Region

    Private Shared Sub KPIChangedCallback(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim obj As m6GridKPI = CType(sender, m6GridKPI)
        Dim doc As String = Rutinas.TipoDoc(CType(e.NewValue, String))
        ' Matching is exact and case-sensitive. Any other value, including Nothing, leaves pic
        ' showing its previous picture.
        Select Case CType(e.NewValue, String)
            Case "Amunt"
                obj.pic.Source = obj.picAmunt.Source
            Case "Avall"
                obj.pic.Source = obj.picAvall.Source
            Case "Igual"
                obj.pic.Source = obj.picIgual.Source
            Case "Be"
                obj.pic.Source = obj.picBe.Source
            Case "Mal"
                obj.pic.Source = obj.picMal.Source
            Case "Regular"
                obj.pic.Source = obj.picRegular.Source
        End Select
    End Sub


End Class
