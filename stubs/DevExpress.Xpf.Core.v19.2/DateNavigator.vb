' Stand-in for the DevExpress WPF date navigator (DevExpress.Xpf.Editors.DateNavigator): a plain control that holds its state provider and draws nothing.
Imports System.Windows.Controls

Namespace DevExpress.Xpf.Editors.DateNavigator

    Public Class DateNavigator
        Inherits Control

        ' The object that ties the navigator to another control (the scheduler in src/).
        Public Property StateProvider As Object
    End Class

End Namespace
