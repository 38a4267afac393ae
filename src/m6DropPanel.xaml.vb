' Hosts a row of m6DropColumn controls built from a DataTable and turns the drops and clicks
' reported by its columns and elements into public events. Assigning Table rebuilds the columns
' through Cargar, and each column keeps a back-reference to this panel. Drops first take the moved
' element out of its old column, then raise the event so the host can place it. Params is a
' '·'-separated string read by position, and LinkForm keeps an "M6LNK" click action only while it
' is nonzero.
Imports System.Windows.Controls.Primitives

Public Class m6DropPanel

    Public AccionesClick As New Collection
    Public AccionesDrop As New Collection

    Public Enum eParámetros
        Control = 0
        LinkDBColumns = 1
        LinkDBElements = 2
        LinkElementClick = 3
    End Enum

    Private _Ancho As Integer = 0
    Private _M6Enabled As Boolean = True
    Private _AParams() As String
    Private _Params As String
    Public Property M6Enabled() As Boolean
        Get
            Return _M6Enabled
        End Get
        Set(value As Boolean)
            _M6Enabled = value
            gr.IsEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Reads one '·'-separated field by position and trims it; a position past the end gives "".
    ''' For example, with Params "a·b", LinkDBColumns gives "b" and LinkDBElements gives "".
    ''' </summary>
    Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
        Get
            If _AParams.GetLength(0) > Indice Then
                Return _AParams(Indice).Trim
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Params() As String
        Get
            Return _Params
        End Get
        Set(ByVal value As String)
            _Params = value
            _AParams = value.Split("·")
        End Set
    End Property
    Private _LinkDB As String = ""
    Public Property LinkDB() As String
        Get
            Return _LinkDB
        End Get
        Set(value As String)
            _LinkDB = value
        End Set
    End Property
    Private _LinkForm As Integer = 0
    Public Property LinkForm() As Integer
        Get
            Return _LinkForm
        End Get
        Set(value As Integer)
            ' Zero clears the link and removes the "M6LNK" action. A new nonzero value adds the
            ' action once, so 5 then 7 still leaves a single entry. Setting the same nonzero value
            ' again changes nothing.
            If value = 0 Then
                _LinkForm = value
                If AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Remove("M6LNK")
                End If
            ElseIf Not value = _LinkForm Then
                _LinkForm = value
                If Not AccionesClick.Contains("M6LNK") Then
                    AccionesClick.Add(New m6Acción("M6LNK", ""), "M6LNK")
                End If
            End If
        End Set
    End Property
    Private _Table As DataTable = Nothing
    Public Property Table() As DataTable
        Get
            Return _Table
        End Get
        Set(ByVal value As DataTable)
            ' Nothing is ignored, which keeps the previous table and its columns.
            If Not IsNothing(value) Then
                _Table = value
                Cargar()
            End If
        End Set
    End Property
    Private ReadOnly _Columns As New List(Of m6DropColumn)
    Public ReadOnly Property Columns() As List(Of m6DropColumn)
        Get
            Return _Columns
        End Get
    End Property
    Public Property ToolTipC() As String
        Get
            If btnTT.Visibility = Visibility.Visible Then
                Return btnTT.ToolTip.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' An empty value leaves the current tooltip and button visibility unchanged, and the
            ' getter returns "" while the button is hidden.
            If Not String.IsNullOrEmpty(value) Then
                btnTT.ToolTip = value
                btnTT.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Sub New()
        ' - Inicializa el control.
        InitializeComponent()
        ' - Los valores por defecto.
        Params = "m6DropPanel····················"
    End Sub
 
    Private Sub Cargar()
        ' - Eliminar todas las columnas actuales.
        _Columns.Clear()
        gr.Children.Clear()
        ' The grid's column count is reset here and raised by one per row added, so it always
        ' matches the number of columns built.
        gr.Columns = 0
        If IsNothing(_Table) = False Then
            ' - Recorrer cada línea de la tabla Columna.
            For Each iRow As DataRow In _Table.Rows
                Try
                    Dim dc As New m6DropColumn
                    dc.Panel = Me
                    ' Field 0 of the row gives the ID and field 1 gives the title; a row that
                    ' fails either conversion is skipped by the empty Catch.
                    dc.ID = iRow(0)
                    dc.Título = iRow(1)
                    gr.Columns += 1
                    gr.Children.Add(dc)
                    ' - Lo añade a la lista.
                    _Columns.Add(dc)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Event m6DropPanel_DropColumn(ByVal sender As Object, ByVal dc As m6DropColumn, ByVal de As m6DropElement)
    Friend Sub DropInColumn(ByVal dc As m6DropColumn)
        ' Used for grid-record drops, so no element is passed.
        RaiseEvent m6DropPanel_DropColumn(Me, dc, Nothing)
    End Sub
    Friend Sub DropInColumn(ByVal dc As m6DropColumn, ByVal de As m6DropElement)
        ' The element leaves its old column before the event fires, so the handler receives an
        ' element that no column holds.
        de.Column.Quitar(de)
        RaiseEvent m6DropPanel_DropColumn(Me, dc, de)
    End Sub
    Public Event m6DropPanel_DropElement(ByVal sender As Object, ByVal deO As m6DropElement, ByVal deD As m6DropElement)
    Friend Sub DropInElement(ByVal deO As m6DropElement, ByVal deD As m6DropElement)
        ' Only the first column that holds the dragged element gives it up.
        For Each dc As m6DropColumn In _Columns
            If dc.Elements.Contains(deO) Then
                dc.Quitar(deO)
                Exit For
            End If
        Next
        RaiseEvent m6DropPanel_DropElement(Me, deO, deD)
    End Sub
    Public Event m6DropPanel_Click(ByVal sender As Object, ByVal de As m6DropElement)
    Friend Sub ElementClick(ByVal de As m6DropElement)
        RaiseEvent m6DropPanel_Click(Me, de)
    End Sub

End Class
