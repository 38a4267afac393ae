' Stand-in for DevExpress WPF editors (DevExpress.Xpf.Editors): the editor controls, their popup events and mask types that src/ uses; plain controls that hold their values and draw nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace DevExpress.Xpf.Editors

    Public Enum MaskType
        None
        DateTime
        DateTimeAdvancingCaret
        Numeric
        RegEx
    End Enum

    Public Class OpenPopupEventArgs
        Inherits RoutedEventArgs
        Public Property Cancel As Boolean
    End Class

    Public Delegate Sub OpenPopupEventHandler(sender As Object, e As OpenPopupEventArgs)

    Public Class ClosePopupEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Delegate Sub ClosePopupEventHandler(sender As Object, e As ClosePopupEventArgs)

    Public Class ConvertEditValueEventArgs
        Inherits RoutedEventArgs
        Public Property EditValue As Object
        Public Property ImageSource As ImageSource
    End Class

    Public Delegate Sub ConvertEditValueEventHandler(sender As DependencyObject, e As ConvertEditValueEventArgs)

    Public Class BaseEdit
        Inherits Control

        Public Property EditValue As Object
    End Class

    Public Class TextEdit
        Inherits BaseEdit

        Public Property Text As String

        ''' <summary>
        ''' Does nothing here; the library selects all of the editor's text.
        ''' </summary>
        Public Sub SelectAll()
        End Sub
    End Class

    Public Class ButtonEdit
        Inherits TextEdit

        Public ReadOnly Property Buttons As New ObservableCollection(Of Object)
        Public Property ShowEditorButtons As Boolean
    End Class

    Public Class PopupBaseEdit
        Inherits ButtonEdit

        Public Event PopupOpening As OpenPopupEventHandler
        Public Event PopupOpened As RoutedEventHandler
        Public Event PopupClosed As ClosePopupEventHandler

        Public Property PopupElement As FrameworkElement

        Public Sub ClosePopup()
        End Sub
    End Class

    Public Class LookUpEditBase
        Inherits PopupBaseEdit

        ''' <summary>
        ''' Never raised here when SelectedIndex is set; the library raises it when the selected
        ''' index changes.
        ''' </summary>
        Public Event SelectedIndexChanged As RoutedEventHandler

        Public Property ItemsSource As Object
        ''' <summary>-1 while no item is selected.</summary>
        Public Property SelectedIndex As Integer = -1

        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public ReadOnly Property Items As New ObservableCollection(Of Object)
    End Class

    Public Class ComboBoxEdit
        Inherits LookUpEditBase
    End Class

    Public Class BaseEditStyleSettings
    End Class

    Public Class CheckedComboBoxStyleSettings
        Inherits BaseEditStyleSettings
    End Class

    Public Class PopupColorEdit
        Inherits PopupBaseEdit

        ''' <summary>
        ''' Never raised here when Color is set; the library raises it whenever the color changes.
        ''' </summary>
        Public Event ColorChanged As RoutedEventHandler

        Public Property Color As Color

        Public ReadOnly Property RecentColors As New ObservableCollection(Of Color)
    End Class

    Public Class PopupImageEdit
        Inherits PopupBaseEdit

        Public Event ConvertEditValue As ConvertEditValueEventHandler
    End Class

End Namespace
