' Builds a WPF control that shows a free grid of cells addressed by row and column header text
' instead of by index. Three grids work together: grH holds the column headers, grV holds the row
' headers and gr holds the body cells. The lists _Columns and _Rows map each header text to the
' Grid column or row index it was given when added. NewColumn and NewRow add a header, size the
' matching body definition from the header's measured size and create an m6FreeGridCell at every
' new row/column crossing. Scrolling the body moves both header viewers, and Suspender(False)
' aligns header and body sizes after bulk changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class m6FreeGrid
    Inherits UserControl

    ''' <summary>
    ''' The enum value is used as an index into _AParams, so Control selects the first "·"-separated
    ''' segment of Params.
    ''' </summary>
    Enum eParámetros
        Control
    End Enum

#Region "EVENTOS"

    '***************************************************************************************************
    '* DELEGADOS Y EVENTOS
    '*

    Event m6FreeGrid_Click(ByVal sender As Object, ByVal sColumna As String, ByVal sFila As String, ByVal sValue As String)
    ''' <summary>
    ''' Raised only while the control is editable, with the header texts of the edited cell and its
    ''' current text.
    ''' </summary>
    Event m6FreeGrid_ColEdited(ByVal sender As Object, ByVal sColumna As String, ByVal sFila As String, ByVal sValue As String)

#End Region

#Region "PROPIEDADES"

    '***************************************************************************************************
    '* PROPIEDADES
    '*
    Public AccionesClick As New Collection
    Public AccionesColEdited As New Collection

    ''' <summary>
    ''' Header texts in insertion order; the index of each entry is the column index used in both
    ''' grH and gr. NewColumn skips duplicates, so IndexOf lookups are unambiguous.
    ''' </summary>
    Private ReadOnly _Columns As New List(Of String)
    ''' <summary>
    ''' Row header texts; each index is the row index used in both grV and gr. NewRow keeps the
    ''' entries unique.
    ''' </summary>
    Private ReadOnly _Rows As New List(Of String)
    Private ReadOnly _Row As Int32 = -1
    Private _Descripción As String = ""
    Private _AParams As String()
    Private _Params As String
    Private _LinkDB As String = ""
    ''' <summary>
    ''' Starts as True, so the grid is read-only until Editable is set, and cell events are dropped
    ''' before then.
    ''' </summary>
    Private _SóloLectura As Boolean = True



    '*
    '* PARAMS
    '*
    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal sParam As String)
            _Params = sParam
            ' Splitting keeps empty segments. For the constructor's value, element 0 is
            ' "m6FreeGrid" and every later element is an empty string.
            _AParams = sParam.Split("·"c)
        End Set
    End Property

    '*
    '* LINKDB
    '*
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(ByVal sLinkDB As String)
            _LinkDB = sLinkDB
        End Set
    End Property

    '*
    '* PROPIEDAD ROW
    '*
    Public ReadOnly Property Row() As Int32
        Get
            Return _Row
        End Get
    End Property

    '*
    '* PROPIEDAD DESCRIPCIÓN
    '*
    Public Property Descripción() As String
        Get
            Return _Descripción
        End Get
        Set(ByVal sDescripción As String)
            _Descripción = sDescripción
        End Set
    End Property

    '*
    '* PROPIEDAD nAparams
    '*
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            ' Compares the array length with the enum's integer value, so an index past the last
            ' segment yields "" rather than an exception.
            If _AParams.GetLength(0) > Indice Then
                aParams = _AParams(Indice).Trim
            Else
                aParams = ""
            End If
        End Get
    End Property

    '*
    '* EDITABLE
    '*
    Public Property Editable As Boolean
        Get
            Return Not _SóloLectura
        End Get
        Set(ByVal value As Boolean)
            _SóloLectura = Not value
        End Set
    End Property

    Public Property BackgroundColor() As Color
        Get
            ' The cast expects a SolidColorBrush; the setter always assigns one, but a background
            ' set another way would make this cast fail.
            Return CType(Me.gr.Background, SolidColorBrush).Color
        End Get
        Set(ByVal value As Color)
            Me.gr.Background = New SolidColorBrush(value)
        End Set
    End Property

    Public ReadOnly Property Rows() As List(Of String)
        Get
            ' Returns the internal list itself. Adding to it creates no header, definition or
            ' cells, because only NewRow does that.
            Return _Rows
        End Get
    End Property

    Public Property TopLeft() As String
        Get
            Return Me.hcTL.Texto
        End Get
        Set(ByVal value As String)
            hcTL.Texto = value
        End Set
    End Property

    Public Property ToolTipC() As String
        Get
            ' The tooltip is reported only while the button is shown. The setter shows the button
            ' for any non-empty value and ignores empty or Nothing, so an earlier tooltip stays in
            ' place.
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If

        End Set
    End Property

#End Region

#Region "FUNCIONES PRIVADAS"

    '***************************************************************************************************
    '* FUNCIONES PRIVADAS
    '*

#End Region

#Region "FUNCIONES PÚBLICAS"

    '***************************************************************************************************
    '* FUNCIONES PÚBLICAS
    '*

    Public Sub New()

        Me.InitializeComponent()

        ' Sets Params at construction so _AParams is never Nothing when aParams is read.
        Params = "m6FreeGrid····················"

    End Sub

#End Region

#Region "CONTROLES"

    '***************************************************************************************************
    '* ENTER
    '* 
    Private Sub Me_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        ' Passes focus to the first child of the body grid, which is the first cell that was
        ' created.
        If Me.gr.Children.Count > 0 Then
            Me.gr.Children(0).Focus()
        End If
    End Sub

    '***************************************************************************************************
    '* CLICK
    '*
    Private Sub Cell_Click(ByVal sender As Object)
        ' The column and row come from the attached Grid properties set in CrearCell. They are
        ' mapped back to header texts through _Columns and _Rows.
        If _SóloLectura Then Exit Sub
        Dim cell As m6FreeGridCell = CType(sender, m6FreeGridCell)
        Dim n1 As Int32 = Grid.GetColumn(cell)
        Dim n2 As Int32 = Grid.GetRow(cell)
        RaiseEvent m6FreeGrid_Click(Me, Me._Columns(n1), Me._Rows(n2), cell.Texto)
    End Sub

    '***************************************************************************************************
    '* ColEdited
    '*
    Private Sub Cell_ColEdited(ByVal sender As Object)
        If _SóloLectura Then Exit Sub
        Dim cell As m6FreeGridCell = CType(sender, m6FreeGridCell)
        Dim n1 As Int32 = Grid.GetColumn(cell)
        Dim n2 As Int32 = Grid.GetRow(cell)
        RaiseEvent m6FreeGrid_ColEdited(Me, Me._Columns(n1), Me._Rows(n2), cell.Texto)
    End Sub

    '***************************************************************************************************
    '* LAS GRID CABECERA SE MUEVEN CUANDO ROTA LA REGLA GENERAL
    '*
    Private Sub sv_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles sv.ScrollChanged
        ' The header viewers follow the body viewer's offsets, so the headers stay lined up with
        ' the cells under them.
        Me.svH.ScrollToHorizontalOffset(e.HorizontalOffset)
        Me.svV.ScrollToVerticalOffset(e.VerticalOffset)

        ' While the body shows a horizontal scrollbar, the row-header viewer is made to show one
        ' too. This keeps its vertical viewport the same height as the body's.
        If Me.sv.ComputedHorizontalScrollBarVisibility = Visibility.Visible Then
            Me.svV.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        Else
            Me.svV.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        End If

    End Sub

#End Region

#Region "FUNCIONES PÚBLICAS EXPUESTAS"

    Public Sub ClearColumns()
        Dim b As Boolean
        ' A child cannot be removed while For Each is enumerating the collection. Each pass
        ' therefore removes one cell, detaches its handlers and restarts, until a pass finds no
        ' children. Every child is cast to m6FreeGridCell, so gr must hold only cells.
        Do
            b = False
            For Each ctrl As UserControl In Me.gr.Children
                Dim cell = CType(ctrl, m6FreeGridCell)
                RemoveHandler cell.Cell_Click, AddressOf Cell_Click
                RemoveHandler cell.Cell_ColEdited, AddressOf Cell_ColEdited
                Me.gr.Children.Remove(cell)
                b = True
                Exit For
            Next
        Loop While b
        ' Every cell is removed, not only this column's. _Rows and the row definitions stay, so a
        ' later NewColumn builds cells again for each remaining row.
        Me._Columns.Clear()
        Me.grH.ColumnDefinitions.Clear()
        Me.grH.Children.Clear()
        Me.gr.ColumnDefinitions.Clear()
    End Sub

    Public Sub ClearRows()
        Dim b As Boolean
        Do
            b = False
            For Each ctrl As UserControl In Me.gr.Children
                Dim cell = CType(ctrl, m6FreeGridCell)
                RemoveHandler cell.Cell_Click, AddressOf Cell_Click
                RemoveHandler cell.Cell_ColEdited, AddressOf Cell_ColEdited
                Me.gr.Children.Remove(CType(cell, UserControl))
                b = True
                Exit For
            Next
        Loop While b
        ' Columns are kept, so a later NewRow recreates one cell for each existing column.
        Me._Rows.Clear()
        Me.grV.RowDefinitions.Clear()
        Me.gr.RowDefinitions.Clear()
        Me.grV.Children.Clear()
    End Sub

    Public Function Columna(ByVal sCabecera As String) As Int32
        ' Returns -1 for an unknown header, and the index overload of EstablecerCell ignores -1.
        Return Me._Columns.IndexOf(sCabecera)
    End Function

    Private Sub CrearCell(ByVal nFila As Int32, ByVal nColumna As Int32)
        ' Rejects the -1 that Fila or Columna return for an unknown header.
        If nFila > -1 And nColumna > -1 Then
            Dim cell As New m6FreeGridCell With {.FreeGrid = Me}
            Me.gr.Children.Add(cell)
            Grid.SetColumn(cell, nColumna)
            Grid.SetRow(cell, nFila)
            AddHandler cell.Cell_Click, AddressOf Cell_Click
            AddHandler cell.Cell_ColEdited, AddressOf Cell_ColEdited
        End If
    End Sub

    Public Function Fila(ByVal sFila As String) As Int32
        Return Me._Rows.IndexOf(sFila)
    End Function

    ''' <summary>
    ''' "*" acts as a wildcard for either coordinate. For example, ("*", "Total") applies the
    ''' settings to every row of the "Total" column, and ("*", "*") applies them to every cell. A
    ''' name that is not found resolves to -1 and changes nothing.
    ''' </summary>
    Public Sub EstablecerCell(ByVal sFila As String, ByVal sColumna As String, ByVal lEditable As Boolean, ByVal sColor As String, ByVal sMáscara As String, ByVal sValue As String, sToolTip As String)
        If sFila = "*" And sColumna = "*" Then
            For nFilas As Int32 = 0 To Me.gr.RowDefinitions.Count - 1
                For nColumnas As Int32 = 0 To Me.gr.ColumnDefinitions.Count - 1
                    Me.EstablecerCell(nFilas, nColumnas, lEditable, sColor, sMáscara, sValue, sToolTip)
                Next
            Next
        ElseIf sFila = "*" And sColumna <> "*" Then
            For nFilas As Int32 = 0 To Me.gr.RowDefinitions.Count - 1
                Me.EstablecerCell(nFilas, Me.Columna(sColumna), lEditable, sColor, sMáscara, sValue, sToolTip)
            Next
        ElseIf sFila <> "*" And sColumna = "*" Then
            For nColumnas As Int32 = 0 To Me.gr.ColumnDefinitions.Count - 1
                Me.EstablecerCell(Me.Fila(sFila), nColumnas, lEditable, sColor, sMáscara, sValue, sToolTip)
            Next
        Else
            Me.EstablecerCell(Me.Fila(sFila), Me.Columna(sColumna), lEditable, sColor, sMáscara, sValue, sToolTip)
        End If
    End Sub

    Private Sub EstablecerCell(ByVal nFila As Int32, ByVal nColumna As Int32, ByVal lEditable As Boolean, ByVal sColor As String, ByVal sMáscara As String, ByVal sValue As String, sToolTip As String)
        If nFila > -1 And nColumna > -1 Then
            ' Scans all cells linearly and stops at the first match, so the cost grows with the
            ' number of cells. The cast assumes gr holds only cells.
            For Each cell As m6FreeGridCell In gr.Children
                If Grid.GetRow(cell) = nFila And
                    Grid.GetColumn(cell) = nColumna Then
                    cell.SóloLectura = Not lEditable
                    cell.ColorFondo = sColor
                    cell.Máscara = sMáscara
                    ' An empty tooltip clears any earlier one instead of showing an empty popup.
                    cell.ToolTip = IIf(String.IsNullOrEmpty(sToolTip), Nothing, sToolTip)
                    cell.Texto = sValue
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub NewColumn(ByVal sCabecera As String)
        ' A header that already exists is ignored, which keeps _Columns unique.
        If Columna(sCabecera) = -1 Then
            Dim cdH As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)}
            Me.grH.ColumnDefinitions.Add(cdH)
            Dim hc As New m6FreeGridHeader With {
                .Align = TextAlignment.Center,
                .Texto = sCabecera
            }

            Me.grH.Children.Add(hc)
            Grid.SetColumn(hc, Me.grH.ColumnDefinitions.Count - 1)
            ' Forces a layout pass so the new Auto column has a real ActualWidth. For example, a
            ' header measured at 80 pixels gives the body column a fixed width of 80 pixels;
            ' without the update, the width would read 0.
            Me.grH.UpdateLayout()

            cdH = New ColumnDefinition With {.Width = New GridLength(Me.grH.ColumnDefinitions(Me.grH.ColumnDefinitions.Count - 1).ActualWidth, GridUnitType.Pixel)}
            Me.gr.ColumnDefinitions.Add(cdH)

            Me._Columns.Add(sCabecera)

            ' Creates one cell per existing row. Columna returns the last index here because the
            ' header was just appended.
            If Me._Rows.Count > 0 Then
                For nFilas As Int32 = 0 To Me._Rows.Count - 1
                    Me.CrearCell(nFilas, Me.Columna(sCabecera))
                Next
            End If
        End If
    End Sub

    Public Sub NewRow(ByVal sFila As String)
        If Fila(sFila) = -1 Then
            ' Mirrors NewColumn: the header row is sized Auto and measured, and that height then
            ' fixes the body row.
            Dim rdv As New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto)}
            Me.grV.RowDefinitions.Add(rdv)
            Dim hr As New m6FreeGridHeader With {.Align = TextAlignment.Left,
                .Texto = sFila}
            Me.grV.Children.Add(hr)
            Grid.SetRow(hr, Me.grV.RowDefinitions.Count - 1)
            ' Needed so ActualHeight is measured before it is copied into the pixel-height body
            ' row.
            Me.grV.UpdateLayout()

            rdv = New RowDefinition With {.Height = New GridLength(Me.grV.RowDefinitions(Me.grV.RowDefinitions.Count - 1).ActualHeight, GridUnitType.Pixel)}
            Me.gr.RowDefinitions.Add(rdv)

            Me._Rows.Add(sFila)

            If Me._Columns.Count > 0 Then
                For nColumnas As Int32 = 0 To Me._Columns.Count - 1
                    ' Fila(sFila) is the index just appended, so each existing column gets one new
                    ' cell in this row.
                    Me.CrearCell(Me.Fila(sFila), nColumnas)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Suspender(True) only shows the wait cursor. Suspender(False) realigns header and body sizes
    ''' and restores the arrow cursor, so the two calls bracket bulk additions.
    ''' </summary>
    Public Sub Suspender(ByVal l As Boolean)
        If l Then
            Me.Cursor = Cursors.Wait
            Exit Sub
        End If

        ' Resetting every definition to Auto lets each grid measure its own content. The larger
        ' size at each index is then fixed on both sides; for example, a header of 80 and body
        ' cells of 120 make the header column 120 pixels wide.
        For Each cd As ColumnDefinition In Me.grH.ColumnDefinitions
            cd.Width = New GridLength(1, GridUnitType.Auto)
        Next

        For Each cd As ColumnDefinition In Me.gr.ColumnDefinitions
            cd.Width = New GridLength(1, GridUnitType.Auto)
        Next

        For Each rd As RowDefinition In Me.grV.RowDefinitions
            rd.Height = New GridLength(1, GridUnitType.Auto)
        Next

        For Each rd As RowDefinition In Me.gr.RowDefinitions
            rd.Height = New GridLength(1, GridUnitType.Auto)
        Next

        gr.UpdateLayout()
        grV.UpdateLayout()
        grH.UpdateLayout()

        For nColumnas As Int32 = 0 To Me.grH.ColumnDefinitions.Count - 1
            Dim n1 As Double = 0
            Dim n2 As Double = 0

            ' If the header and body grids have different counts, the index error is swallowed and
            ' that index may be left without adjustment.
            Try
                n1 = Me.grH.ColumnDefinitions(nColumnas).ActualWidth
                n2 = Me.gr.ColumnDefinitions(nColumnas).ActualWidth
            Catch ex As Exception

            End Try

            Try
                If n1 > n2 Then
                    Me.gr.ColumnDefinitions(nColumnas).Width = New GridLength(n1)
                ElseIf n2 > n1 Then
                    Me.grH.ColumnDefinitions(nColumnas).Width = New GridLength(n2)
                End If
            Catch ex As Exception

            End Try

        Next

        ' Rows are matched the same way: the taller of the row header and the body row sets both
        ' heights.
        For nFilas As Int32 = 0 To Me.grV.RowDefinitions.Count - 1
            Dim n1 As Double = 0
            Dim n2 As Double = 0

            Try
                n1 = Me.grV.RowDefinitions(nFilas).ActualHeight()
                n2 = Me.gr.RowDefinitions(nFilas).ActualHeight()
            Catch ex As Exception

            End Try

            Try
                If n1 > n2 Then
                    Me.gr.RowDefinitions(nFilas).Height = New GridLength(n1)
                ElseIf n2 > n1 Then
                    Me.grV.RowDefinitions(nFilas).Height = New GridLength(n2)
                End If
            Catch ex As Exception

            End Try

        Next
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Returns "" when either name is unknown, because -1 matches no cell. Fila and Columna are
    ''' evaluated again for each child checked.
    ''' </summary>
    Public Function Valor(ByVal sFila As String, ByVal sColumna As String) As String
        Valor = ""
        With Me.gr
            For Each cell As m6FreeGridCell In .Children
                If Grid.GetRow(cell) = Me.Fila(sFila) And Grid.GetColumn(cell) = Me.Columna(sColumna) Then
                    Valor = cell.Texto
                    Exit For
                End If
            Next
        End With
    End Function

#End Region


End Class
