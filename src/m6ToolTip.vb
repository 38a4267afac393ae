Imports System.Windows.Markup

''' <summary>
''' The brush of the small marker that tells a control has a tooltip ({r:m6ToolTip} in XAML).
''' </summary>
<MarkupExtensionReturnType(GetType(Brush))>
Public Class m6ToolTip
    Inherits MarkupExtension

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return Brushes.SteelBlue
    End Function

End Class
