Imports System.Globalization

''' <summary>
''' Shows a header without its key mark: the character given as parameter ("#" when none is
''' given, the mark that ends the headers of key columns) becomes a blank.
''' </summary>
Public Class ConvertCharWhite
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return Nothing
        Return value.ToString.Replace(If(IsNothing(parameter), "#", parameter.ToString), " ")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

End Class
