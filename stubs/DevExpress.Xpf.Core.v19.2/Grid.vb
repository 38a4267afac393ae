' Stand-in for the DevExpress WPF grid and tree list (DevExpress.Xpf.Grid): the data controls, their views, event data and enums that src/ uses; plain controls that hold what is set and draw nothing.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.XtraEditors.DXErrorProvider

Namespace DevExpress.Xpf.Grid

#Region "Enums"
    Public Enum AutoGenerateColumnsMode
        None
        AddNew
        KeepOld
    End Enum

    Public Enum ColumnFilterPopupMode
        List
    End Enum

    Public Enum EditFormShowMode
        InlineHideRow
    End Enum

    Public Enum EditorButtonShowMode
        ShowOnlyInEditor
    End Enum

    Public Enum GridSummaryCalculationMode
        AllRows
        SelectedRows
    End Enum

    Public Enum GridViewNavigationStyle
        Row
        Cell
    End Enum

    Public Enum MultiSelectMode
        None
        Row
        Cell
    End Enum

    Public Enum NavigatorButtonType
        Navigation
    End Enum

    Public Enum ShowFixRowButton
        None
    End Enum

    Public Enum ShowSearchPanelMode
        Never
        Always
    End Enum

    Public Enum ShowUpdateRowButtons
        Never
    End Enum
#End Region

#Region "Event data"
    Public Class RowEventArgs
        Inherits RoutedEventArgs
        Public Property RowHandle As Integer
        Public Property Row As Object
    End Class

    Public Delegate Sub RowEventHandler(sender As Object, e As RowEventArgs)

    Public Class TreeListViewHitInfo
        Public Property RowHandle As Integer
    End Class

    Public Class CellValue
        Public Property Value As Object
    End Class

    Public Class CellValueChangedEventArgs
        Inherits RowEventArgs
        Public Property Cell As CellValue
        Public Property Column As GridColumn
        Public Property Value As Object
        Public Property OldValue As Object
    End Class

    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)

    Public Class InitNewRowEventArgs
        Inherits RowEventArgs
    End Class

    Public Delegate Sub InitNewRowEventHandler(sender As Object, e As InitNewRowEventArgs)

    Public Class GridRowValidationEventArgs
        Inherits RowEventArgs
        Public Property IsValid As Boolean
        Public Property ErrorContent As Object
        Public Property ErrorType As ErrorType
    End Class

    Public Delegate Sub GridRowValidationEventHandler(sender As Object, e As GridRowValidationEventArgs)

    Public Class GridCellValidationEventArgs
        Inherits GridRowValidationEventArgs
        Public Property Column As GridColumn
        Public Property Value As Object
    End Class

    Public Delegate Sub GridCellValidationEventHandler(sender As Object, e As GridCellValidationEventArgs)

    Public Class ColumnHeaderClickEventArgs
        Inherits RoutedEventArgs
        Public Property Column As ColumnBase
    End Class

    Public Delegate Sub ColumnHeaderClickEventHandler(sender As Object, e As ColumnHeaderClickEventArgs)

    Public Class CurrentColumnChangedEventArgs
        Inherits RoutedEventArgs
        Public ReadOnly Property NewColumn As GridColumn

        ''' <summary>
        ''' oldColumn is dropped here; the library's event data also exposes the previous column as
        ''' OldColumn.
        ''' </summary>
        Public Sub New(source As Object, oldColumn As GridColumn, newColumn As GridColumn)
            MyBase.New(Nothing, source)
            Me.NewColumn = newColumn
        End Sub
    End Class

    Public Delegate Sub CurrentColumnChangedEventHandler(sender As Object, e As CurrentColumnChangedEventArgs)

    Public Class CurrentItemChangedEventArgs
        Inherits RoutedEventArgs
        Public Property NewItem As Object
    End Class

    Public Delegate Sub CurrentItemChangedEventHandler(sender As Object, e As CurrentItemChangedEventArgs)

    Public Class SelectedItemChangedEventArgs
        Inherits RoutedEventArgs
        Public Property NewItem As Object
    End Class

    Public Delegate Sub SelectedItemChangedEventHandler(sender As Object, e As SelectedItemChangedEventArgs)

    Public Class CopyingToClipboardEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Delegate Sub CopyingToClipboardEventHandler(sender As Object, e As CopyingToClipboardEventArgs)
#End Region

    ' The data a cell editor gets as its DataContext.
    Public Class EditGridCellData
        Public Property Column As GridColumn
        Public Property Value As Object
    End Class

#Region "Data controls"
    Public Class DataControlBase
        Inherits Control

        Protected Const InvalidRowHandle As Integer = Integer.MinValue

        ''' <summary>
        ''' Neither event is raised here when CurrentItem or SelectedItem is set. The library raises
        ''' them when the current or selected row changes.
        ''' </summary>
        Public Event CurrentItemChanged As CurrentItemChangedEventHandler
        Public Event SelectedItemChanged As SelectedItemChangedEventHandler

        Public Property AutoGenerateColumns As AutoGenerateColumnsMode
        Public Property EnableSmartColumnsGeneration As Boolean
        Public Property ItemsSource As Object
        Public Property SelectedItem As Object
        Public Property CurrentItem As Object
        Public Property ShowLoadingPanel As Boolean

        ''' <summary>
        ''' Always InvalidRowHandle here, whether or not a row matches. The library returns the
        ''' handle of the row whose field equals the value.
        ''' </summary>
        Public Function FindRowByValue(fieldName As String, value As Object) As Integer
            Return InvalidRowHandle
        End Function

        ''' <summary>
        ''' Always Nothing here; the library returns the data item at the handle.
        ''' </summary>
        Public Function GetRow(rowHandle As Integer) As Object
            Return Nothing
        End Function
    End Class

    Public Class GridControl
        Inherits DataControlBase

        Public Event CurrentColumnChanged As CurrentColumnChangedEventHandler
        Public Event MasterRowExpanded As RowEventHandler
        Public Event StartSorting As RoutedEventHandler
        Public Event CopyingToClipboard As CopyingToClipboardEventHandler

        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property GroupSummary As New GridSummaryItemCollection
        Public ReadOnly Property TotalSummary As New GridSummaryItemCollection
        Public ReadOnly Property SortInfo As New ObservableCollection(Of GridSortInfo)
        Public Property View As DataViewBase
        Public Property CurrentColumn As GridColumn
        Public Property DetailDescriptor As DetailDescriptorBase
        Public Property FilterString As String
        Public Property ImplyNullLikeEmptyStringWhenFiltering As Boolean
        Public Property SelectionMode As MultiSelectMode
        Public Property ShowBorder As Boolean
        ''' <summary>
        ''' These are never set, so both are always 0 here. The library counts grouped columns and
        ''' visible rows.
        ''' </summary>
        Public ReadOnly Property GroupCount As Integer
        Public ReadOnly Property VisibleRowCount As Integer

        Public Sub ClearGrouping()
        End Sub

        Public Sub ClearMRUFilter()
        End Sub

        Public Sub ClearSorting()
        End Sub

        Public Sub CollapseAllGroups()
        End Sub

        Public Sub ExpandAllGroups()
        End Sub

        Public Sub CollapseMasterRow(rowHandle As Integer)
        End Sub

        Public Sub ExpandMasterRow(rowHandle As Integer)
        End Sub

        Public Sub GroupBy(fieldName As String)
        End Sub

        ''' <summary>
        ''' Always Nothing, and both SetCellValue overloads drop their value, so a cell set here is
        ''' not read back. The library reads and writes the row's field.
        ''' </summary>
        Public Function GetCellValue(rowHandle As Integer, fieldName As String) As Object
            Return Nothing
        End Function

        Public Sub SetCellValue(rowHandle As Integer, fieldName As String, value As Object)
        End Sub

        Public Sub SetCellValue(rowHandle As Integer, column As GridColumn, value As Object)
        End Sub

        Public Sub SetFocusedRowCellValue(fieldName As String, value As Object)
        End Sub

        Public Function GetFocusedValue() As Object
            Return Nothing
        End Function

        Public Function GetDetail(rowHandle As Integer) As DataControlBase
            Return Nothing
        End Function

        ''' <summary>
        ''' Always InvalidRowHandle here, and IsValidRowHandle always answers False. In the library,
        ''' visible indexes map to real rows and their handles are valid.
        ''' </summary>
        Public Function GetRowHandleByVisibleIndex(visibleIndex As Integer) As Integer
            Return InvalidRowHandle
        End Function

        Public Function IsValidRowHandle(rowHandle As Integer) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Writes nothing to the stream, and RestoreLayoutFromStream reads nothing. The library
        ''' saves and restores the grid's layout.
        ''' </summary>
        Public Sub SaveLayoutToStream(stream As Stream)
        End Sub

        Public Sub RestoreLayoutFromStream(stream As Stream)
        End Sub
    End Class

    Public Class TreeListControl
        Inherits DataControlBase

        Public ReadOnly Property Columns As New TreeListColumnCollection
        Public Property View As TreeListView
        Public Property KeyFieldName As String
        Public Property ParentFieldName As String
        Public Property ShowNodeImages As Boolean
        Public Property IncrementalSearch As Boolean

        Public Sub SortBy(fieldName As String)
        End Sub
    End Class
#End Region

#Region "Detail descriptors"
    Public MustInherit Class DetailDescriptorBase
        Inherits DependencyObject
    End Class

    Public Class DataControlDetailDescriptor
        Inherits DetailDescriptorBase
        Public Property DataControl As DataControlBase
        Public Property ItemsSourcePath As String
    End Class

    Public Class TabViewDetailDescriptor
        Inherits DetailDescriptorBase
        Public ReadOnly Property DetailDescriptors As New ObservableCollection(Of DetailDescriptorBase)
        Public Property ShowHeader As Boolean
    End Class
#End Region

#Region "Views"
    Public Class DataViewBase
        Inherits Control

        Public Property AllowEditing As Boolean
        ''' <summary>
        ''' A plain value that is not tied to the rows: setting it moves no focus and changes no
        ''' CurrentItem, unlike the library.
        ''' </summary>
        Public Property FocusedRowHandle As Integer
        Public Property ShowTotalSummary As Boolean
        Public Property ShowColumnHeaders As Boolean
        Public Property ShowHorizontalLines As Boolean
        Public Property ShowVerticalLines As Boolean
        Public Property IsColumnChooserVisible As Boolean
        Public Property IsSynchronizedWithCurrentItem As Boolean
        Public Property NavigationStyle As GridViewNavigationStyle
        Public Property EditorShowMode As EditorShowMode
        Public Property EditorButtonShowMode As EditorButtonShowMode
        Public Property ShowSearchPanelMode As ShowSearchPanelMode
        Public Property SearchString As String
        Public Property ColumnHeaderTemplate As DataTemplate
        ''' <summary>
        ''' Never set, so ActiveEditor is always Nothing and IsEditing is always False here, even
        ''' after ShowEditor.
        ''' </summary>
        Public ReadOnly Property ActiveEditor As BaseEdit
        Public ReadOnly Property IsEditing As Boolean

        Public Sub ScrollIntoView(row As Object)
        End Sub

        Public Sub ShowEditor()
        End Sub

        Public Sub CommitEditing()
        End Sub

        Public Sub ShowPrintPreview(owner As FrameworkElement)
        End Sub

        ''' <summary>
        ''' Creates no file here; the library writes the grid's data to an XLSX file at the path.
        ''' </summary>
        Public Sub ExportToXlsx(filePath As String)
        End Sub
    End Class

    Public Class GridViewBase
        Inherits DataViewBase

        Public Event CellValueChanging As CellValueChangedEventHandler
        Public Event CompleteRecordDragDrop As CompleteRecordDragDropEventHandler
        Public Event DragRecordOver As DragRecordOverEventHandler
        Public Event DropRecord As DropRecordEventHandler

        Public Property ShowGroupPanel As Boolean
        Public Property ShowGroupedColumns As Boolean
    End Class

    Public Class TableView
        Inherits GridViewBase

        ''' <summary>
        ''' None of these events is raised here. The library raises them while the user edits,
        ''' validates or adds rows.
        ''' </summary>
        Public Event CellValueChanged As CellValueChangedEventHandler
        Public Event ColumnHeaderClick As ColumnHeaderClickEventHandler
        Public Event InitNewRow As InitNewRowEventHandler
        Public Event ValidateCell As GridCellValidationEventHandler
        Public Event ValidateRow As GridRowValidationEventHandler

        Public Property AllowCountTotalSummary As Boolean
        Public Property AllowDragDrop As Boolean
        Public Property AllowFixedColumnMenu As Boolean
        Public Property AllowGrouping As Boolean
        Public Property AllowHorizontalScrollingVirtualization As Boolean
        Public Property AllowMasterDetail As Boolean
        Public Property AllowScrollAnimation As Boolean
        Public Property BestFitMode As BestFitMode
        Public Property ColumnFilterPopupMode As ColumnFilterPopupMode
        Public Property DataNavigatorButtons As NavigatorButtonType
        Public Property DetailHeaderContent As Object
        Public Property EditFormShowMode As EditFormShowMode
        Public Property HeaderPanelMinHeight As Double
        Public Property RowStyle As Style
        Public Property ShowAutoFilterRow As Boolean
        Public Property ShowDataNavigator As Boolean
        Public Property ShowDragDropHint As Boolean
        Public Property ShowFixedTotalSummary As Boolean
        Public Property ShowFixRowButton As ShowFixRowButton
        Public Property ShowGroupFooters As Boolean
        Public Property ShowSearchPanelFindButton As Boolean
        Public Property ShowUpdateRowButtons As ShowUpdateRowButtons
        Public Property SummaryCalculationMode As GridSummaryCalculationMode
        Public Property TotalSummaryItemTemplate As DataTemplate
        Public Property UseAnimationWhenExpanding As Boolean
        Public Property UseEvenRowBackground As Boolean

        ''' <summary>
        ''' Adds no row and raises no InitNewRow here, unlike the library.
        ''' </summary>
        Public Sub AddNewRow()
        End Sub

        Public Sub BestFitColumns()
        End Sub

        Public Sub CancelRowEdit()
        End Sub

        Public Sub UpdateRow()
        End Sub
    End Class

    Public Class CardView
        Inherits GridViewBase

        Public Property CardHeaderBinding As BindingBase

        Public Sub CollapseAllCards()
        End Sub

        Public Sub ExpandAllCards()
        End Sub
    End Class

    Public Class TreeListView
        Inherits DataViewBase

        Public Property AutoWidth As Boolean
        Public Property KeyFieldName As String
        Public Property ParentFieldName As String
        Public Property ImageFieldName As String
        Public Property ShowNodeImages As Boolean
        Public Property ShowIndicator As Boolean
        Public Property ShowResizeHelpLines As Boolean
        Public Property ShowCheckboxes As Boolean
        Public Property TreeColumnIndent As Double

        Public Sub CollapseAllNodes()
        End Sub

        ''' <summary>
        ''' The stand-in lays out no rows, so no element is over a row.
        ''' </summary>
        Public Function CalcHitInfo(d As DependencyObject) As TreeListViewHitInfo
            Return New TreeListViewHitInfo With {.RowHandle = Integer.MinValue}
        End Function

        Public Sub ExpandAllNodes()
        End Sub

        Public Sub ExpandNode(rowHandle As Integer)
        End Sub
    End Class
#End Region

End Namespace
