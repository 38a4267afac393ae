' Defines WPF DataGrid columns that each turn a cell into a display control. Every column derives
' from DataGridBoundColumn, builds its control in GenerateElement and returns Nothing from
' GenerateEditingElement. Most bind the control to the column's own Binding. The doc and gauge
' columns instead build a path from the LinkDB of the object passed to their constructor, and the
' state column always binds to one fixed path. The picture and text columns read size, mode and
' mask settings from their constructor argument.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid

Module m6GridColumns
    '+++++++++++++++++++++++++++++++
    Public Class m6GridCheckColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Check As m6Check

        Public Sub New(m6Check_value As m6Check)
            MyBase.New()
            m6Check = m6Check_value
        End Sub

        ''' <summary>
        ''' No editing element is supplied, so the disabled CheckBox from GenerateElement is what
        ''' the cell shows.
        ''' </summary>
        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim chk As New CheckBox
            With chk
                .HorizontalAlignment = HorizontalAlignment.Center
                .VerticalAlignment = VerticalAlignment.Center
                .Foreground = New SolidColorBrush(Colors.Black)
                .FontSize = 11
                ' Disabled, unfocusable and out of the tab order, so the box only shows the bound
                ' value and cannot be toggled from the grid.
                .IsEnabled = False
                .IsTabStop = False
                .Focusable = False
            End With
            ' Me.Binding is the column's Binding property; the same Binding is applied to the
            ' CheckBox of every generated cell.
            chk.SetBinding(CheckBox.IsCheckedProperty, Me.Binding)

            Return chk
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
    Public Class m6GridDocColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Doc As m6Doc

        Public Sub New(m6Doc_value As m6Doc)
            MyBase.New()
            m6Doc = m6Doc_value
        End Sub

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim ctr As New m6GridDoc()
            ' The path is LinkDB with "$" appended: a LinkDB of "Doc" binds to "Doc$", so this
            ' column reads a different property than the one LinkDB names.
            Dim bnd As New System.Windows.Data.Binding(m6Doc.LinkDB + "$")

            ' Uses a fixed 16 by 16 icon, unlike the picture column, whose size comes from its
            ' settings.
            ctr.Width = 16 : ctr.Height = 16
            ctr.IsTabStop = False
            ctr.Focusable = False
            ctr.SetBinding(m6GridDoc.DocProperty, bnd)

            Return ctr
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
    Public Class m6GridGaugeColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Gauge As m6Gauge

        Public Sub New(m6Gauge_value As m6Gauge)
            MyBase.New()
            m6Gauge = m6Gauge_value
        End Sub
        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim ctr As New m6GridKPI()
            ' Binds straight to LinkDB with no suffix, unlike the doc column.
            Dim bnd As New System.Windows.Data.Binding(m6Gauge.LinkDB)

            ctr.Width = 16 : ctr.Height = 16
            ctr.IsTabStop = False
            ctr.Focusable = False
            ctr.SetBinding(m6GridKPI.KPIProperty, bnd)

            Return ctr
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
    Public Class m6GridEstatColumn
        Inherits DataGridBoundColumn

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim ctr As New m6GridEstatData()
            ' Ignores the column's Binding and always binds to the fixed path m6DataRWEstado; this
            ' column takes no settings object.
            Dim bnd As New System.Windows.Data.Binding("m6DataRWEstado")

            ctr.Width = 16 : ctr.Height = 16
            ctr.IsTabStop = False
            ctr.Focusable = False
            ctr.SetBinding(m6GridEstatData.EstadoProperty, bnd)

            Return ctr
        End Function
    End Class
    Public Class m6GridImageColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Picture As m6Picture

        Public Sub New(m6Picture_value As m6Picture)
            MyBase.New()
            m6Picture = m6Picture_value
        End Sub

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            ' The Color flag is tested first, so when both Color and File are "S" a color control
            ' is built. A plain Image appears only when neither flag is "S". All three controls
            ' are square, with side Tamaño.
            If m6Picture(Dralefen.m6Picture.eParámetros.Color) = "S" Then
                Dim ctr As New m6GridColor
                With ctr
                    .Width = m6Picture.Tamaño : .Height = m6Picture.Tamaño
                    .IsTabStop = False
                    .Focusable = False
                End With
                ctr.SetBinding(m6GridColor.ColorProperty, Me.Binding)

                Return ctr

            ElseIf m6Picture(Dralefen.m6Picture.eParámetros.File) = "S" Then
                Dim ctr As New m6GridImageFile
                With ctr
                    .Width = m6Picture.Tamaño : .Height = m6Picture.Tamaño
                    .IsTabStop = False
                    .Focusable = False
                End With
                ctr.SetBinding(m6GridImageFile.FileProperty, Me.Binding)

                Return ctr
            Else

                Dim ctr As New Image
                With ctr
                    .Width = m6Picture.Tamaño : .Height = m6Picture.Tamaño
                    ' Uniform keeps the picture's aspect ratio inside the square.
                    .Stretch = Stretch.Uniform
                    ' Without a column Binding, the Image is returned with no source.
                    If IsNothing(Me.Binding) = False Then
                        .SetBinding(Image.SourceProperty, Me.Binding)
                    End If
                End With
                Return ctr
            End If
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
    Public Class m6GridLinkColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Link As m6Link

        Public Sub New(m6Link_value As m6Link)
            MyBase.New()
            m6Link = m6Link_value
        End Sub

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim ctr As New m6GridLink
            With ctr
                .VerticalAlignment = VerticalAlignment.Center
                .HorizontalAlignment = HorizontalAlignment.Center
                .IsTabStop = False
                .Focusable = False
            End With
            ' The link control is centered in the cell and bound to the column's Binding.
            ctr.SetBinding(m6GridLink.LinkProperty, Me.Binding)

            Return ctr
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
    Public Class m6GridTextColumn
        Inherits DataGridBoundColumn
        Private ReadOnly m6Text As m6Text

        Public Sub New(m6Text_value As m6Text)
            MyBase.New()
            m6Text = m6Text_value
        End Sub

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Nothing
        End Function
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim txtBox As New TextBox
            With txtBox
                .Foreground = New SolidColorBrush(Colors.Black)
                .FontSize = 11
                ' Background and border are cleared so the TextBox reads as plain cell text;
                ' Nothing for the Thickness structure gives its default, a zero thickness.
                .Background = Nothing
                .BorderBrush = Nothing
                .BorderThickness = Nothing
                ' Read-only, unfocusable and out of the tab order, so the text cannot be edited
                ' from the grid.
                .IsReadOnly = True
                .IsTabStop = False
                .Focusable = False
                .VerticalAlignment = VerticalAlignment.Center
                ' The mask type sets alignment: D and G are centered, while N, M and % align
                ' right. Any other code keeps the TextBox's default alignment.
                Select Case m6Text.MáscaraTipo
                    Case "D", "G"
                        .HorizontalAlignment = HorizontalAlignment.Center
                    Case "N", "M"
                        .HorizontalAlignment = HorizontalAlignment.Right
                    Case "%"
                        .HorizontalAlignment = HorizontalAlignment.Right
                End Select
                ' The text follows the column's Binding, the same Binding for every generated
                ' cell.
                .SetBinding(TextBox.TextProperty, Me.Binding)
            End With
            Return txtBox
        End Function
    End Class
    '+++++++++++++++++++++++++++++++++++++++++
End Module
