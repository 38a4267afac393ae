' Handles several tasks of the maintenance form: opening the code-entry dialog, grouping panels
' into tab sets, reapplying each control's enablement and form link from the stored form
' definition, toggling the layout rule, and writing changed documents back to the database. Panels
' and Rule walk the same tree, the grids under _frm.pan and the Panel children of each grid.
' ReLlegirControls and UpdateDocs work through _m6cns and the shared _m6.Conexión.
Imports DevExpress.Mvvm.Native
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports Dralefen.Datos
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Friend Class cFrmMantenimiento
    Inherits cFrm


    ''' <summary>
    ''' Opens a cFrmCodi dialog that gets only the m6Text controls flagged Código that also have a
    ''' LinkDB, plus the optional duplicate object name.
    ''' </summary>
    Private Sub NouCodi(Optional sObjetoDup As String = "")
        Dim frmCDg As New cFrmCodi
        For Each Ctrl As m6Text In _m6cns.Where(Function(f) TypeOf f Is m6Text)
            If Ctrl.Código And Not String.IsNullOrEmpty(Ctrl.LinkDB) Then frmCDg._Controls.Add(Ctrl)
        Next

        _CnLink = Nothing
        _CnLinkS = "picCodi"

        frmCDg._ObjetoDup = sObjetoDup
        frmCDg.Connexió = New m6ConexiónDB(_m6.Conexión.M6Global, False)
        frmCDg.Form = 0
        ' The dialog is given the MDI handle as its own Handle and this form's handle as
        ' HandleOrigen.
        frmCDg.Handle = Mdi._MdiHandle
        frmCDg.HandleOrigen = Me.Handle
        frmCDg.Mdi = Me.Mdi
        frmCDg.Tipus = "Y"c
        frmCDg.VariablesReset(Variables)
        Mdi.ShowFrm(frmCDg, True)
    End Sub

    ''' <summary>
    ''' Vertical panels that follow each other form one group whose members all show every member's
    ''' label. A non-vertical panel ends the group. ListPh is not reset between grids, so a group
    ''' can continue from one grid into the next.
    ''' </summary>
    Private Sub Panels()
        Dim ListPh As New List(Of Panel)

        For Each Ch As Grid In _frm.pan.Children
            For Each Ctrl As UIElement In Ch.Children
                If TypeOf Ctrl Is Panel Then
                    With CType(Ctrl, Panel)
                        ' A saved expansion state is applied once and then cleared, so a later
                        ' call leaves IsExpanded alone.
                        If Not IsNothing(.IsExpandedLast) Then
                            .IsExpanded = CBool(.IsExpandedLast)
                            .IsExpandedLast = Nothing
                        End If
                        .btP.Visibility = Visibility.Collapsed
                        If .IsVertical Then
                            ListPh.Add(CType(Ctrl, Panel))
                            ' Each time a panel joins, every member rebuilds its labels from the
                            ' whole group and activates its own index. With vertical A then B,
                            ' both end with labels [A, B]; A activates 0 and B activates 1.
                            For Each Ph As Panel In ListPh
                                Dim i As Integer = -1
                                Dim sTexto As String = Ph.Texto
                                Ph.ClearText()
                                For Each Ph2 As Panel In ListPh
                                    i += 1
                                    Ph.AdLabel(Ph2.Texto, Ph2.Label)
                                    If Ph2.Texto = sTexto Then Ph.Activar(i)
                                Next
                            Next
                        Else
                            ' Before the group is discarded, its first member is marked active.
                            .Activar(0)
                            If ListPh.Count > 0 Then ListPh.First.IsActivo = True
                            ListPh = New List(Of Panel)
                        End If
                    End With
                End If
            Next
        Next
        ' Closes a group that runs to the last panel, which no non-vertical panel ended.
        If ListPh.Count > 0 Then ListPh.First.IsActivo = True
        ActualitzarPanels()
    End Sub

    Friend Sub ReLlegirControls()
        _m6.Conexión.LeerForm(Me.Form)
        For Each Ctrl In _m6.Conexión.DatosForm.Controles
            ' The definition is matched to a control by name. LinkDB "Cli$Nom" becomes "CliçNom",
            ' and an empty LinkDB with ID 12 becomes "_12". Definitions with no matching control
            ' are ignored.
            Dim sLink As String = IIf(Ctrl.LinkDB = "", "_" & Ctrl.ID, Ctrl.LinkDB)
            sLink = sLink.Replace("$"c, "ç"c).Replace(" ", "")

            If _m6cns.Exists(Function(f) f.Name = sLink) Then
                Dim Cn As UserControl = _m6cns.First(Function(f) f.Name = sLink)
                If TypeOf Cn Is m6Text Then
                    With CType(Cn, m6Text)
                        ' When Tipus is "B", text, check, link and button controls keep their
                        ' current LinkForm. Check lists and the grid types always receive it.
                        If Tipus <> "B"c Then .LinkForm = Ctrl.FormD
                        .M6Enabled = Ctrl.Enabled
                    End With
                ElseIf TypeOf Cn Is Panel Then
                    CType(Cn, Panel).M6Enabled = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6CheckList Then
                    With CType(Cn, m6CheckList)
                        .LinkForm = Ctrl.FormD
                        .M6Enabled = Ctrl.Enabled
                    End With
                ElseIf TypeOf Cn Is m6Check Then
                    With CType(Cn, m6Check)
                        If Tipus <> "B"c Then .LinkForm = Ctrl.FormD
                        .M6Enabled = Ctrl.Enabled
                    End With
                ElseIf TypeOf Cn Is m6Picture Then
                    CType(Cn, m6Picture).M6Enabled = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6Doc Then
                    CType(Cn, m6Doc).M6Enabled = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6Grid Then
                    ' The grid types get only LinkForm. Their enablement is not changed here.
                    CType(Cn, m6Grid).LinkForm = Ctrl.FormD
                ElseIf TypeOf Cn Is m6TGrid Then
                    CType(Cn, m6TGrid).LinkForm = Ctrl.FormD
                ElseIf TypeOf Cn Is m6DataRW Then
                    CType(Cn, m6DataRW).LinkForm = Ctrl.FormD
                ElseIf TypeOf Cn Is m6Link Then
                    With CType(Cn, m6Link)
                        If Tipus <> "B"c Then .LinkForm = Ctrl.FormD
                        .M6Enabled = Ctrl.Enabled
                    End With
                ElseIf TypeOf Cn Is m6Button Then
                    With CType(Cn, m6Button)
                        If Tipus <> "B"c Then .LinkForm = Ctrl.FormD
                        .M6Enabled = Ctrl.Enabled
                    End With
                ElseIf TypeOf Cn Is m6Calendar Then
                    ' Calendars use IsEnabled, and CalendarA and FreeGrid use Editable instead of
                    ' M6Enabled.
                    CType(Cn, m6Calendar).IsEnabled = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6CalendarA Then
                    CType(Cn, m6CalendarA).Editable = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6Mapa Then
                    CType(Cn, m6Mapa).M6Enabled = Ctrl.Enabled
                ElseIf TypeOf Cn Is m6FreeGrid Then
                    CType(Cn, m6FreeGrid).Editable = Ctrl.Enabled
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' With the rule on, every block gets a 1-pixel border, and each panel shows frmRule with
    ''' Stretch None. Turning it off reverses both. The visibility checks mean repeated calls with
    ''' the same value do not reset Stretch.
    ''' </summary>
    Friend Overrides Sub Rule(lOn As Boolean)
        For Each Ch As Grid In _frm.pan.Children
            For Each Ctrl As UIElement In Ch.Children
                If TypeOf Ctrl Is Panel Then
                    With CType(Ctrl, Panel)
                        For Each Cns As m6Block In .panCanvas.Children
                            Cns.bdr.BorderThickness = New Thickness(CInt(IIf(lOn, 1, 0)))
                        Next
                        If lOn Then
                            If .frmRule.Visibility = Visibility.Collapsed Then
                                .vb.Stretch = Stretch.None
                                .frmRule.Visibility = Visibility.Visible
                            End If
                        Else
                            If .frmRule.Visibility = Visibility.Visible Then
                                .vb.Stretch = Stretch.Uniform
                                .frmRule.Visibility = Visibility.Collapsed
                            End If
                        End If
                    End With
                End If
            Next
        Next
    End Sub

    Private Sub UpdateDocs()
        If _Docs Then
            ' The form state is read once, so every document in this pass is judged against the
            ' same state.
            Dim ef As cFrm.eEstatForm = EstatForm
            For Each Cns As m6Doc In _m6cns.Where(Function(f) TypeOf f Is m6Doc)
                ' Only modified m6Doc controls with no DataRW are saved, and none are saved while
                ' the form is deleting.
                If IsNothing(Cns.DataRW) AndAlso Cns.DataModificado AndAlso ef <> eEstatForm.Borrar Then
                    For Each Doc As Document In Cns.Documents
                        If Not String.IsNullOrEmpty(Cns.LinkDB) Then
                            ' The name goes to the variable with "$" appended. The linked variable
                            ' holds the "(Image)" marker, and the content is passed separately
                            ' through ImageSet.
                            _m6.Conexión.VariableSet(Cns.LinkDB & "$", Doc.Name)
                            _m6.Conexión.VariableSet(Cns.LinkDB, "(Image)")
                            _m6.Conexión.ImageSet(Cns.LinkDB, Doc.nz)
                        End If
                        ' The update runs once per document, even when LinkDB is empty and no
                        ' variables were set.
                        _m6.Conexión.ActualizarBDD(Cns(m6Doc.eParámetros.LinkDBUpd))
                        ' Any login result other than "0" logs out and stops all remaining
                        ' documents, including those of later m6Doc controls.
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult") <> "0" Then
                            Acció("LogOutToken")
                            Exit Sub
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    Public Delegate Sub FocusDelegate()

End Class
