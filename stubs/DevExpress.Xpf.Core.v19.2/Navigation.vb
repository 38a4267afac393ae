' Stand-in for the DevExpress WPF navigation panel (DevExpress.Xpf.Navigation): the attached bar background that src/*.xaml reads; it holds what is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace DevExpress.Xpf.Navigation

    Public Class NavigationPanel
        Inherits Control

        Public Shared ReadOnly BarBackgroundProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("BarBackground", GetType(Brush), GetType(NavigationPanel),
                                               New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Function GetBarBackground(element As DependencyObject) As Brush
            Return CType(element.GetValue(BarBackgroundProperty), Brush)
        End Function

        Public Shared Sub SetBarBackground(element As DependencyObject, value As Brush)
            element.SetValue(BarBackgroundProperty, value)
        End Sub
    End Class

End Namespace
