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

    ' The editor that the grid puts in its cells; the code recognises it by its type name.
    Public Class InplaceBaseEdit
        Inherits Control
    End Class

    Public Class BaseEdit
        Inherits Control

        Public Shared ReadOnly EditValueProperty As DependencyProperty =
            DependencyProperty.Register("EditValue", GetType(Object), GetType(BaseEdit))

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property
    End Class

    Public Class TextEdit
        Inherits BaseEdit

        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register("Text", GetType(String), GetType(TextEdit))

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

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

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
            DependencyProperty.Register("ItemsSource", GetType(Object), GetType(LookUpEditBase))
        Public Shared ReadOnly SelectedIndexProperty As DependencyProperty =
            DependencyProperty.Register("SelectedIndex", GetType(Integer), GetType(LookUpEditBase), New PropertyMetadata(-1))

        Public Event SelectedIndexChanged As RoutedEventHandler

        Public Property ItemsSource As Object
            Get
                Return GetValue(ItemsSourceProperty)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return CInt(GetValue(SelectedIndexProperty))
            End Get
            Set(value As Integer)
                SetValue(SelectedIndexProperty, value)
            End Set
        End Property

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

        Public Shared ReadOnly ColorProperty As DependencyProperty =
            DependencyProperty.Register("Color", GetType(Color), GetType(PopupColorEdit))

        Public Event ColorChanged As RoutedEventHandler

        Public Property Color As Color
            Get
                Return CType(GetValue(ColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(ColorProperty, value)
            End Set
        End Property

        Public ReadOnly Property RecentColors As New ObservableCollection(Of Color)
    End Class

    Public Class PopupImageEdit
        Inherits PopupBaseEdit

        Public Event ConvertEditValue As ConvertEditValueEventHandler
    End Class

End Namespace
