Imports System.Globalization

''' <summary>
''' Gives 10% of a size, as the thickness of a gauge bar that follows the gauge's height. The
''' XAML reaches the one instance through Current.
''' </summary>
Public Class Rad10PctSize_Converter
    Implements IValueConverter

    Public Shared ReadOnly Current As New Rad10PctSize_Converter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The result takes the target's type, so a thickness typed Integer gets a whole number.
        Return System.Convert.ChangeType(CDbl(value) * 0.1, targetType)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CDbl(value) / 0.1
    End Function

End Class

''' <summary>
''' Gives 15% of a size, like Rad10PctSize_Converter.
''' </summary>
Public Class Rad15PctSize_Converter
    Implements IValueConverter

    Public Shared ReadOnly Current As New Rad15PctSize_Converter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The result takes the target's type, so a thickness typed Integer gets a whole number.
        Return System.Convert.ChangeType(CDbl(value) * 0.15, targetType)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CDbl(value) / 0.15
    End Function

End Class
