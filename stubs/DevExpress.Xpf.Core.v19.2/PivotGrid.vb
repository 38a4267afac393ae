' Stand-in for the DevExpress WPF pivot grid (DevExpress.Xpf.PivotGrid): the OLAP pivot grid, its fields, field list and
' export options as src/ uses them. Plain behaviour: properties hold what is set; no cube is queried, nothing is drawn,
' exported or printed.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace DevExpress.Xpf.PivotGrid

    Public Enum FieldArea
        RowArea
        ColumnArea
        FilterArea
        DataArea
    End Enum

    Public Enum FieldFilterType
        Excluded
        Included
    End Enum

    Public Enum OlapDataProvider
        [Default]
        Adomd
        OleDb
        Xmla
    End Enum

    Public Class PivotGridControl
        Inherits Control

        Public ReadOnly Property Fields As New Collection(Of PivotGridField)
        Public Property OlapConnectionString As String
        Public Property OlapDataProvider As OlapDataProvider
        Public Property Selection As System.Drawing.Rectangle
        Public Property ShowColumnGrandTotals As Boolean
        Public Property ShowRowGrandTotals As Boolean

        ''' <summary>No cube is read, so there is no chart data.</summary>
        Public ReadOnly Property ChartDataSource As Object
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' This is fixed at 0 here, and so is RowCount, so loops over the cells run no times; the
        ''' DevExpress grid counts the cells it shows.
        ''' </summary>
        Public ReadOnly Property ColumnCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Event FieldAreaChanged As EventHandler(Of PivotFieldEventArgs)

        Public Sub BeginUpdate()
        End Sub

        Public Sub EndUpdate()
        End Sub

        Public Sub BestFit()
        End Sub

        Public Sub RetrieveFields(area As FieldArea, visible As Boolean)
        End Sub

        Public Sub RestoreLayoutFromStream(stream As Stream)
        End Sub

        ''' <summary>
        ''' This writes nothing, and RestoreLayoutFromStream reads nothing, so no field layout
        ''' survives a save and restore, unlike in the DevExpress grid.
        ''' </summary>
        Public Sub SaveLayoutToStream(stream As Stream)
        End Sub

        ''' <summary>
        ''' Neither export writes a file here, unlike in DevExpress.
        ''' </summary>
        Public Sub ExportToXls(filePath As String, options As PivotGridXlsExportOptions)
        End Sub

        Public Sub ExportToXlsx(filePath As String, options As PivotGridXlsxExportOptions)
        End Sub

        Public Sub ShowPrintPreview(owner As Window, documentName As String, title As String)
        End Sub
    End Class

    Public Class PivotGridField
        Inherits DependencyObject

        Public Property AllowFilter As Boolean
        Public Property Area As FieldArea
        Public Property CellFormat As String
        Public Property FieldName As String
        Public Property FilterType As FieldFilterType
        Public ReadOnly Property FilterValues As New PivotGridFieldFilterValues
        Public Property Visible As Boolean

        ''' <summary>No cube is read, so no value is available.</summary>
        Public Function GetAvailableValues() As Object()
            Return New Object() {}
        End Function
    End Class

    Public Class PivotGridFieldFilterValues
        Inherits Collection(Of Object)

        Public Property FilterType As FieldFilterType
    End Class

    Public Class PivotFieldEventArgs
        Inherits EventArgs

        Public ReadOnly Property Field As PivotGridField
    End Class

    Public Class PivotExcelFieldListControl
        Inherits Control

        Public Shared ReadOnly OwnerProperty As DependencyProperty =
            DependencyProperty.Register("Owner", GetType(PivotGridControl), GetType(PivotExcelFieldListControl))

        Public Property Owner As PivotGridControl
            Get
                Return GetValue(OwnerProperty)
            End Get
            Set(value As PivotGridControl)
                SetValue(OwnerProperty, value)
            End Set
        End Property
    End Class

    ' ExportType and LayoutMode take the DevExpress.Export enum values.

    Public Class PivotGridXlsExportOptions
        Public Property ExportType As Object
        Public Property LayoutMode As Object
        Public Property ShowGridLines As Boolean
    End Class

    Public Class PivotGridXlsxExportOptions
        Public Property ExportType As Object
        Public Property LayoutMode As Object
        Public Property ShowGridLines As Boolean
    End Class

End Namespace
