' Stand-in for the small DevExpress enums that src/ uses: DevExpress.Data, DevExpress.Export, DevExpress.Utils, DevExpress.XtraGrid and DevExpress.XtraEditors.DXErrorProvider.
Namespace DevExpress.Data
    Public Enum SummaryItemType
        Sum
        Min
        Max
        Count
        Average
    End Enum

    Public Enum UnboundColumnType
        [Boolean]
    End Enum

    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
End Namespace

Namespace DevExpress.Export
    Public Enum ExportType
        WYSIWYG
    End Enum

    Public Enum LayoutMode
        Standard
    End Enum
End Namespace

Namespace DevExpress.Utils
    ''' <summary>
    ''' Only True and False here; the library's DefaultBoolean also has Default.
    ''' </summary>
    Public Enum DefaultBoolean
        [True]
        [False]
    End Enum
End Namespace

Namespace DevExpress.XtraGrid
    Public Enum ColumnSortMode
        Value
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.DXErrorProvider
    Public Enum ErrorType
        Critical
    End Enum
End Namespace
