' Stand-in for DevExpress WPF Core (DevExpress.Xpf.Core): the border, drag-and-drop event data, show modes and the floating dialog container that src/ uses; plain objects that show nothing.
Imports System.Windows
Imports System.Windows.Controls

Namespace DevExpress.Xpf.Core

    Public Enum BestFitMode
        VisibleRows
    End Enum

    Public Enum EditorShowMode
        MouseDown
    End Enum

    ' The grid's cells and row indicators are drawn inside these borders; the code recognises them by their type name.
    Public Class DXBorder
        Inherits Border
    End Class

    Public Class DragRecordOverEventArgs
        Inherits RoutedEventArgs
        Public Property Data As IDataObject
        Public Property Effects As DragDropEffects
        Public Property IsFromOutside As Boolean
    End Class

    Public Delegate Sub DragRecordOverEventHandler(sender As Object, e As DragRecordOverEventArgs)

    Public Class DropRecordEventArgs
        Inherits RoutedEventArgs
        Public Property Data As IDataObject
    End Class

    Public Delegate Sub DropRecordEventHandler(sender As Object, e As DropRecordEventArgs)

    Public Class CompleteRecordDragDropEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Delegate Sub CompleteRecordDragDropEventHandler(sender As Object, e As CompleteRecordDragDropEventArgs)

    Public Delegate Sub DialogClosedDelegate(dialogResult As Boolean?)

    Public Class FloatingContainerParameters
        Public Property ClosedDelegate As DialogClosedDelegate
        Public Property ContainerFocusable As Boolean
        Public Property Title As String
    End Class

    Public Class FloatingContainer
        ' Shows nothing: the stand-in has no floating window.
        Public Shared Sub ShowDialogContent(content As FrameworkElement, rootElement As FrameworkElement, size As Size, parameters As FloatingContainerParameters)
        End Sub
    End Class

End Namespace
