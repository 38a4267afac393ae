' Stand-in for the DevExpress WPF lookup editor (DevExpress.Xpf.Grid.LookUp): the lookup editor and its column settings that src/ uses; they hold what is set and draw nothing.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Xpf.Grid.LookUp

    Public Class LookUpEdit
        Inherits LookUpEditBase
    End Class

    Public Class LookUpEditSettings
        Inherits LookUpEditSettingsBase
        Public Property StyleSettings As Object
    End Class

    Public Class SearchLookUpEditStyleSettings
    End Class

End Namespace
