' Declares the nested types of the partial m6Grid2 user control: two enumerations and fourteen
' delegate signatures, each of which takes the sender as its first parameter.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports Dralefen.Datos

Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Members get implicit Integer values from 0 (Defecto) to 5 (UTF32), so reordering them
    ''' changes any numeric value stored or compared elsewhere.
    ''' </summary>
    Public Enum eEncoding
        Defecto
        Ascii
        UTF7
        UTF8
        Unicode
        UTF32
    End Enum
    ''' <summary>
    ''' With no access modifier, this nested enum is Public; its values run from 0 (Control) to 13
    ''' (NoTitulos) and are not powers of two, so they cannot be combined as bit flags.
    ''' </summary>
    Enum eParámetros
        Control
        MultiSelección
        LinkDBCheck
        AutoRefresh
        Card
        OcultarToolbar
        UpdAll
        Groups
        Totals
        DragDrop
        ExpandGroups
        NoGroup
        NoTotal
        NoTitulos
    End Enum

    Public Delegate Sub m6Grid_ColChangedEventHandler(ByVal sender As Object, ByVal Colummn As GridColumn, ByVal ColText As Object)
    Public Delegate Sub m6Grid_CódigoChangedEventHandler(ByVal sender As Object, ByVal sCódigo As String, ByVal lCT As Boolean)
    Public Delegate Sub m6Grid_DefaultLayoutEventHandler(ByVal sender As Object, ByVal nod As m6ListElement)
    Public Delegate Sub m6Grid_DeleteLayoutEventHandler(ByVal sender As Object, ByVal sName As String)
    Public Delegate Sub m6Grid_DobleClickEventHandler(ByVal sender As Object, ByVal [button] As MouseButton)
    Public Delegate Sub m6Grid_DropEventHandler(ByVal sender As Object, ByVal de As m6DropElement)
    ''' <summary>
    ''' Unlike the other delegates, this one types its sender as UserControl, and its parameters are
    ''' implicitly ByVal.
    ''' </summary>
    Public Delegate Sub m6Grid_KeyDownEventHandler(sender As UserControl, key As Key)
    Public Delegate Sub m6Grid_PrintExportEventHandler(ByVal sender As Object, sFilters As String, nRegs As Integer, sObjetoDB As String)
    Public Delegate Sub m6Grid_RefreshEventHandler(ByVal sender As Object)
    Public Delegate Sub m6Grid_SaveLayoutEventHandler(ByVal sender As Object, ByVal sName As String, ByVal sLayout As String, ByVal sFiltro As String, ByVal lGroup As Boolean, ByVal lSum As Boolean)
    Public Delegate Sub m6Grid_ScrollEventHandler(ByVal sender As Object, ByVal sCódigo As String)
    Public Delegate Sub m6Grid_ScrolledEventHandler(ByVal sender As Object)
    Public Delegate Sub m6Grid_ShowTextEventHandler(ByVal sender As Object, ByVal m6Text As m6Text)
    Public Delegate Sub m6Grid_UpdAllEventHandler(ByVal sender As Object, ByVal sFiltro As String, ByVal lCheck As Boolean)

End Class
