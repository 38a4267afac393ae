Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

''' <summary>
''' The cell editor with a drop-down list, kept in m6Grid2's grid resources as "ComboBoxEdit".
''' </summary>
Public Class GridEdit_ComboBoxEdit
    Inherits ComboBoxEditSettings
End Class

''' <summary>
''' The cell editor with a drop-down list of check boxes, kept in m6Grid2's grid resources as
''' "CheckedComboBoxEdit".
''' </summary>
Public Class GridEdit_CheckedComboBoxEdit
    Inherits ComboBoxEditSettings

    Public Sub New()
        StyleSettings = New CheckedComboBoxStyleSettings()
    End Sub
End Class

''' <summary>
''' The cell editor that drops down a free content, kept in m6Grid2's grid resources as
''' "PopupContainer".
''' </summary>
Public Class GridEdit_PopupContainer
    Inherits PopupBaseEditSettings
End Class
