Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Visible when the bound text equals the ConverterParameter, Collapsed otherwise.
''' </summary>
Public Class ConvertStringVisibility
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return IIf(CStr(value) = CStr(parameter), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' The sort order text as a figure: "A" an arrow up, "D" an arrow down, anything else none.
''' </summary>
Public Class ConvertStringFigure
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case CStr(value)
            Case "A"
                Return Geometry.Parse("M0,6 L4,0 L8,6 Z")
            Case "D"
                Return Geometry.Parse("M0,0 L8,0 L4,6 Z")
            Case Else
                Return Geometry.Empty
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
