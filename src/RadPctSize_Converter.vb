Imports System.Globalization

''' <summary>
''' Gives a share of a size, as the thickness of a gauge bar that follows the gauge's height.
''' </summary>
Public MustInherit Class RadPctSize_Converter
    Implements IValueConverter

    Private ReadOnly _Factor As Double

    Protected Sub New(nFactor As Double)
        _Factor = nFactor
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The result takes the target's type, so a thickness typed Integer gets a whole number.
        Return System.Convert.ChangeType(CDbl(value) * _Factor, targetType)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CDbl(value) / _Factor
    End Function

End Class

''' <summary>
''' Gives 10% of a size. The XAML reaches the one instance through Current.
''' </summary>
Public Class Rad10PctSize_Converter
    Inherits RadPctSize_Converter

    Public Shared ReadOnly Current As New Rad10PctSize_Converter

    Public Sub New()
        MyBase.New(0.1)
    End Sub

End Class

''' <summary>
''' Gives 15% of a size, like Rad10PctSize_Converter.
''' </summary>
Public Class Rad15PctSize_Converter
    Inherits RadPctSize_Converter

    Public Shared ReadOnly Current As New Rad15PctSize_Converter

    Public Sub New()
        MyBase.New(0.15)
    End Sub

End Class
