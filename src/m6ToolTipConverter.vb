Imports System.Globalization

''' <summary>
''' Gives the text of a tooltip, or Nothing when the text is empty, so that an empty tooltip does
''' not show an empty box.
''' </summary>
Public Class m6ToolTipConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) OrElse String.IsNullOrEmpty(value.ToString) Then Return Nothing
        Return value.ToString
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

End Class
