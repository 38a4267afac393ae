' Stand-in for the DevExpress WPF office font pickers (DevExpress.Xpf.Office.UI): the font name and font size combo
' boxes as src/ uses them. Plain behaviour: a WPF combo box whose items are what the code adds; the popup events are
' declared.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevExpress.Xpf.Office.UI

    Public Class FontComboBoxEdit
        Inherits ComboBox

        Public Event PopupClosed As EventHandler
        Public Event PopupOpening As EventHandler
        Public Event SelectedIndexChanged As RoutedEventHandler
    End Class

    Public Class FontSizeComboBoxEdit
        Inherits ComboBox

        Public Event PopupClosed As EventHandler
        Public Event PopupOpening As EventHandler
        Public Event SelectedIndexChanged As RoutedEventHandler
    End Class

End Namespace
