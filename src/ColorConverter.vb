' Binding converter that also works as a markup extension, so XAML can name it inline and reuse
' one shared instance.
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Globalization


<MarkupExtensionReturnType(GetType(IValueConverter))> _
Public Class ColorConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Private Shared _converter As ColorConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsNothing(value) Then
            Return Nothing
        Else
            ' Any exception from ColorFrom is swallowed into Nothing, so a value it cannot handle
            ' leaves the target empty instead of breaking the binding.
            Try
                Return ColorFrom(value)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The reverse direction just hands back the value's text form.
        Return value.ToString()
    End Function

    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        ' The instance is created on first use and then shared by every XAML reference.
        If _converter Is Nothing Then
            _converter = New ColorConverter()
        End If
        Return _converter
    End Function

End Class
