' Stand-in for DevExpress WPF editor settings (DevExpress.Xpf.Editors.Settings): the settings that grid columns take for their cell editors; they hold what is set.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors

Namespace DevExpress.Xpf.Editors.Settings

    ''' <summary>
    ''' Properties in these settings classes are plain CLR properties, not dependency properties as
    ''' in the library, so XAML bindings and styles cannot set them.
    ''' </summary>
    Public Class BaseEditSettings
        Inherits DependencyObject
        Public Property DisplayFormat As String
        Public Property Focusable As Boolean
    End Class

    Public Class TextEditSettings
        Inherits BaseEditSettings
        Public Property Mask As String
        Public Property MaskType As MaskType
        Public Property MaskUseAsDisplayFormat As Boolean
        Public Property MaxLength As Integer
    End Class

    Public Class ButtonEditSettings
        Inherits TextEditSettings
        ''' <summary>
        ''' Never raised here; the library raises it when the editor's default button is clicked.
        ''' </summary>
        Public Event DefaultButtonClick As RoutedEventHandler
        Public Property IsTextEditable As Boolean
    End Class

    Public Class PopupBaseEditSettings
        Inherits ButtonEditSettings
    End Class

    Public Class LookUpEditSettingsBase
        Inherits PopupBaseEditSettings
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property ItemsSource As Object
    End Class

    Public Class ComboBoxEditSettings
        Inherits LookUpEditSettingsBase
        Public Property StyleSettings As BaseEditStyleSettings
    End Class

    Public Class DateEditSettings
        Inherits PopupBaseEditSettings
    End Class

    Public Class MemoEditSettings
        Inherits PopupBaseEditSettings
    End Class

    Public Class SpinEditSettings
        Inherits ButtonEditSettings
        Public Property AllowSpinOnMouseWheel As Boolean
        Public Property Increment As Decimal
        Public Property MaxValue As Decimal?
        Public Property MinValue As Decimal?
    End Class

    Public Class HyperlinkEditSettings
        Inherits TextEditSettings
        Public Property AllowAutoNavigate As Boolean
    End Class

    Public Class CheckEditSettings
        Inherits BaseEditSettings
        Public Property AllowNullInput As Boolean
        Public Property IsThreeState As Boolean
        Public Property NullValue As Object
    End Class

    Public Class ImageEditSettings
        Inherits BaseEditSettings
        Public Property MaxWidth As Double
        Public Property Stretch As Stretch
    End Class

    Public Class PasswordBoxEditSettings
        Inherits BaseEditSettings
        Public Property MaxLength As Integer
        Public Property PasswordChar As Char
    End Class

    Public Class RatingEditSettings
        Inherits BaseEditSettings
    End Class

    Public Class TrackBarEditSettings
        Inherits BaseEditSettings
        Public Property Maximum As Double
        Public Property Minimum As Double
        Public Property TickFrequency As Double
        Public Property TickPlacement As TickPlacement
    End Class

End Namespace
