' Lets the user tick form controls in a grid and saves the ticks either as mandatory or as not
' visible, depending on which radio button is selected. Checking rbO or rbNV loads the matching
' list from the m6Global object into the grid. Unchecking a radio button saves the list then bound
' to the grid through ActObligatorio or ActNoVisible, so the list shown is stored when the user
' switches mode. Inicial must be set before any radio button becomes checked, since every handler
' uses _Inicial.
Imports System.Windows
Imports DevExpress.Xpf.Grid

Public Class WndObligatorioNoVisible
    Private _Inicial As m6Global
    Friend WriteOnly Property Inicial As m6Global
        Set(ByVal value As m6Global)
            _Inicial = value
        End Set
    End Property
    ''' <summary>
    ''' When False, rbO is disabled, so the user cannot switch to the mandatory list.
    ''' </summary>
    Friend WriteOnly Property EsMantenimiento As Boolean
        Set(ByVal value As Boolean)
            rbO.IsEnabled = value
        End Set
    End Property

    Private Sub WndObligatorioNoVisible_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With dtg
            Dim Txt As New DevExpress.Xpf.Editors.Settings.TextEditSettings
            ' Columns are built by hand, so only these four appear whatever properties the row
            ' type has.
            .AutoGenerateColumns = AutoGenerateColumnsMode.None
            .Columns.Clear()
            With .Columns
                Dim ChkCol As New GridColumn
                With ChkCol
                    .Name = "Check"
                    ' Two-way binding with a PropertyChanged trigger pushes the tick into the row
                    ' object at once. Grid editing is turned off, and the view's CellValueChanging
                    ' handler changes the row's flags instead.
                    .Binding = New Data.Binding(.Name) With {.UpdateSourceTrigger = Data.UpdateSourceTrigger.PropertyChanged, .Mode = Data.BindingMode.TwoWay}
                    .AllowEditing = False
                    .UnboundType = DevExpress.Data.UnboundColumnType.Boolean
                    .Header = ""
                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                    .AllowSorting = False
                    .Width = 40
                    .MaxWidth = 40
                End With
                .Add(ChkCol)

                Dim NvaCol As New GridColumn
                With NvaCol
                    ' Hidden column that keeps the row's Control value bound without showing it.
                    .Name = "Control"
                    .Binding = New Data.Binding(.Name)
                    .Header = ""
                    .Visible = False
                    .ReadOnly = True
                    .Focusable = False
                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                    .AllowSorting = False
                End With
                .Add(NvaCol)

                Dim Col As New GridColumn
                With Col
                    .Name = "Titulo"
                    .Binding = New Data.Binding(.Name)
                    .Header = "Control"
                    .Visible = True
                    .ReadOnly = True
                    .Focusable = False
                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                    .AllowSorting = False
                End With
                .Add(Col)

                Col = New GridColumn
                With Col
                    .Name = "Tipo"
                    .Binding = New Data.Binding(.Name)
                    .Header = "Tipo"
                    .Visible = True
                    .ReadOnly = True
                    .Focusable = False
                    .SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
                    .AllowSorting = False
                End With
                .Add(Col)
            End With


        End With

    End Sub
    Private Sub view_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles view.CellValueChanging
        ' The row behind the changing cell is taken as FormControlsCheck, so the grid's source
        ' must hold that type.
        Dim Ctl As Datos.Datos.FormControlsCheck = e.Row
        '!!!! doble negación ( la primera para ser dos, la segunda para grabarlo en db, ver tabla vId_Forms_Controls)
        Ctl.Check = Not Ctl.Check
        ' Edit flips together with Check, so toggling the same row twice restores both flags.
        Ctl.Edit = Not Ctl.Edit
    End Sub

    Private Sub btn_Click(sender As Object, e As RoutedEventArgs) Handles btn.Click
        Dim Con As List(Of Datos.Datos.FormControlsCheck) = dtg.ItemsSource
        ' With no list loaded, nothing is saved, but the dialog still closes with DialogResult
        ' True.
        If Not IsNothing(Con) Then
            ' IsChecked is a nullable Boolean. Nothing counts as false here, so the list then goes
            ' to ActNoVisible.
            If rbO.IsChecked Then
                _Inicial.ActObligatorio(Con)
            Else
                _Inicial.ActNoVisible(Con)
            End If
        End If

        DialogResult = True
    End Sub

    Private Sub rbNV_Checked(sender As Object, e As RoutedEventArgs) Handles rbNV.Checked
        dtg.ItemsSource = _Inicial.NoVisible()
    End Sub

    Private Sub rbNV_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbNV.Unchecked
        Dim Con As List(Of Datos.Datos.FormControlsCheck) = dtg.ItemsSource
        If Not IsNothing(Con) Then
            _Inicial.ActNoVisible(Con)
        End If
    End Sub

    Private Sub rbO_Checked(sender As Object, e As RoutedEventArgs) Handles rbO.Checked
        dtg.ItemsSource = _Inicial.Obligatorios()
    End Sub

    Private Sub rbO_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbO.Unchecked
        Dim Con As List(Of Datos.Datos.FormControlsCheck) = dtg.ItemsSource
        If Not IsNothing(Con) Then
            _Inicial.ActObligatorio(Con)
        End If
    End Sub
End Class
