' Stand-in for the columns of the DevExpress WPF grid and tree list (DevExpress.Xpf.Grid): column objects and collections that hold what is set.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.XtraGrid

Namespace DevExpress.Xpf.Grid

    ' A column width in pixels, or a share of the free space when written with a star ("100*").
    <TypeConverter(GetType(GridColumnWidthConverter))>
    Public Structure GridColumnWidth
        Public ReadOnly Property Value As Double
        Public ReadOnly Property IsStar As Boolean

        Public Sub New(value As Double, isStar As Boolean)
            Me.Value = value
            Me.IsStar = isStar
        End Sub

        Public Shared Widening Operator CType(value As Double) As GridColumnWidth
            Return New GridColumnWidth(value, False)
        End Operator
    End Structure

    Public Class GridColumnWidthConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
            s = s.Trim()
            If s.EndsWith("*") Then
                Dim n = s.Substring(0, s.Length - 1)
                Return New GridColumnWidth(If(n = "", 1, Double.Parse(n, CultureInfo.InvariantCulture)), True)
            End If
            Return New GridColumnWidth(Double.Parse(s, CultureInfo.InvariantCulture), False)
        End Function
    End Class

    Public Class ColumnBase
        Inherits FrameworkContentElement

        ''' <summary>
        ''' These are plain properties rather than the dependency properties of the DevExpress
        ''' column, so a XAML binding set on FieldName, Header, Width, Visible or the others throws
        ''' when the markup loads. Visible also starts as False here, where a DevExpress column
        ''' starts visible.
        ''' </summary>
        Public Property FieldName As String
        Public Property Header As Object
        Public Property HeaderTemplate As DataTemplate
        Public Property CellTemplate As DataTemplate
        Public Property CellTemplateSelector As DataTemplateSelector
        Public Property Binding As BindingBase
        Public Property EditSettings As BaseEditSettings
        Public Property Width As GridColumnWidth
        Public Property MinWidth As Double
        Public Property MaxWidth As Double
        Public Property [ReadOnly] As Boolean
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer
        Public Property AllowBestFit As DefaultBoolean
        Public Property AllowEditing As DefaultBoolean
        Public Property AllowResizing As DefaultBoolean
        Public Property AllowSorting As DefaultBoolean
        Public Property SortMode As ColumnSortMode
        Public Property SortOrder As ColumnSortOrder
        Public Property SortFieldName As String
        Public Property UnboundType As UnboundColumnType
    End Class

    Public Class GridColumn
        Inherits ColumnBase
    End Class

    Public Class TreeListColumn
        Inherits ColumnBase

        Public Property ShowWithGroups As Boolean
    End Class

    Public Class GridColumnCollection
        Inherits ObservableCollection(Of GridColumn)

        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property

        Public Function GetColumnByName(name As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) c.Name = name)
        End Function
    End Class

    Public Class TreeListColumnCollection
        Inherits ObservableCollection(Of TreeListColumn)
    End Class

    Public Class GridSortInfo
        Public Property FieldName As String
        Public Property SortOrder As ListSortDirection
    End Class

    Public Class GridSummaryItem
        Public Property FieldName As String
        Public Property SummaryType As SummaryItemType
        Public Property ShowInGroupColumnFooter As String
    End Class

    Public Class GridSummaryItemCollection
        Inherits ObservableCollection(Of GridSummaryItem)

        Public Overloads Function Add(summaryType As SummaryItemType, fieldName As String) As GridSummaryItem
            Dim item As New GridSummaryItem With {.SummaryType = summaryType, .FieldName = fieldName}
            Add(item)
            Return item
        End Function
    End Class

End Namespace
