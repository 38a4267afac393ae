' Stand-in for the DevExpress WPF office font pickers (DevExpress.Xpf.Office.UI): the font name and font size combo
' boxes as src/ uses them. Plain behaviour: the stand-in ComboBoxEdit, whose items are what the code adds.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevExpress.Xpf.Office.UI

    Public Class FontComboBoxEdit
        Inherits DevExpress.Xpf.Editors.ComboBoxEdit
    End Class

    Public Class FontSizeComboBoxEdit
        Inherits DevExpress.Xpf.Editors.ComboBoxEdit
    End Class

End Namespace
