' Tool bar control with two panels of buttons, sp1 holding Button1 items and sp2 holding Button2
' items, where each button is identified by its Tag string. Clicks from either panel are relayed
' through one Click event, carrying the button's tag and Login. Callers find buttons by name,
' matching the tag field before the first "·"; the sp1 panel is searched before sp2. Inicializar
' hides every button and clears the sp2 tags, so AddButton can claim those free slots and
' AccesoBotones can later read enable flags from their tags. Each place that sets Enabled or
' Visible also recomputes IsEnabled as Enabled And Visible.
Imports System.Windows.Controls

Public Class ToolBarV

    ''' <summary>
    ''' sButton receives the clicked button's whole Tag, so a handler gets any "·" fields after the
    ''' name as well.
    ''' </summary>
    Delegate Sub ClickEventHandler(sender As Object, sButton As String, Login As Login)
    Event Click As ClickEventHandler

    Public Property TagOK As String
        Get
            Return btnOK.Tag
        End Get
        Set
            btnOK.Tag = Value
        End Set
    End Property

    Public Property TagCancel As String
        Get
            Return btnCancel.Tag
        End Get
        Set
            btnCancel.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' DirectCast throws if the sender is not a Button1, so only Button1 controls can be listed in
    ''' this Handles clause.
    ''' </summary>
    Public Sub btn1_Click(sender As Object) Handles btnDoc.Button1_Click, btnDel.Button1_Click, btnNew.Button1_Click, btnEdit.Button1_Click, btnExp.Button1_Click, btnCon.Button1_Click, btnCancel.Button1_Click, btnOK.Button1_Click, btnDup.Button1_Click, btnCodigo.Button1_Click
        Dim btn As Button1 = DirectCast(sender, Button1)
        RaiseEvent Click(Me, btn.Tag, btn.Login)
    End Sub
    Public Sub btn2_Click(sender As Object) Handles btn1.Button2_Click, btn2.Button2_Click, btn3.Button2_Click, btn4.Button2_Click, btn5.Button2_Click, btn6.Button2_Click, btn7.Button2_Click, btn8.Button2_Click
        Dim btn As Button2 = DirectCast(sender, Button2)
        RaiseEvent Click(Me, btn.Tag, btn.Login)
    End Sub

    ''' <summary>
    ''' For each tagged Button2, nEstado picks which "·" field of the tag sets Enabled: 0 uses field
    ''' 8, 1 and 5 use field 6, and 2 uses field 7. With 5 and cTipo "M", the button is disabled
    ''' instead. Any other nEstado leaves Enabled as it is but still recomputes IsEnabled. The field
    ''' text is converted to Boolean by the assignment.
    ''' </summary>
    Public Sub AccesoBotones(nEstado As Integer, cTipo As Char)
        Dim btn As Button2
        For Each item In Me.sp2.Children
            btn = CType(item, Button2)
            Dim sVar As String = btn.Tag
            If Not String.IsNullOrEmpty(sVar) Then
                ' Buttons with an empty tag (free slots) or an empty field 6 are skipped and keep
                ' their current state.
                If Not String.IsNullOrEmpty(Rutinas.TreuVar(sVar, 6, "·"c)) Then
                    Select Case nEstado
                        Case 0      'pendent
                            btn.Enabled = Rutinas.TreuVar(sVar, 8, "·"c)
                        Case 1      'normal
                            btn.Enabled = Rutinas.TreuVar(sVar, 6, "·"c)
                        Case 2      'ninguna  
                            btn.Enabled = Rutinas.TreuVar(sVar, 7, "·"c)
                        Case 5  'resultado de busqueda                                                                
                            If cTipo = "M"c Then
                                btn.Enabled = False
                            Else
                                btn.Enabled = Rutinas.TreuVar(sVar, 6, "·"c)
                            End If
                    End Select
                    btn.IsEnabled = btn.Enabled And btn.Visible
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Claims the first Button2 whose Tag is empty and returns it, or Nothing when every slot is
    ''' taken. Enabled is not reset here, so the slot keeps whatever Enabled value it had before.
    ''' </summary>
    Public Function AddButton(sTag As String, sToolTip As String) As Button2
        Dim btn As Button2
        For Each item In Me.sp2.Children
            btn = CType(item, Button2)
            If String.IsNullOrEmpty(btn.Tag) Then
                btn.Tag = sTag
                btn.Texto = sToolTip
                btn.Visible = True
                btn.IsEnabled = btn.Enabled And btn.Visible
                Return btn
            End If
        Next
        Return Nothing
    End Function

    Public Sub ButtonEnabled(sButton As String, lEnabled As Boolean)
        Dim sTag As String
        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            ' Appending "·" to both the tag and the name makes the match whole-field. For example,
            ' name "Del" matches tag "Del" or "Del·x·y" but not "Delete".
            sTag = CStr(btn.Tag) & "·"
            If sTag.StartsWith(sButton & "·") Then
                btn.Enabled = lEnabled
                btn.IsEnabled = btn.Enabled And btn.Visible
                ' Returning here means a Button2 with the same name is never changed once a
                ' Button1 matches.
                Return
            End If
        Next

        Dim btn2 As Button2
        For Each item In Me.sp2.Children
            btn2 = CType(item, Button2)
            sTag = CStr(btn2.Tag) & "·"
            If sTag.StartsWith(sButton & "·") Then
                btn2.Enabled = lEnabled
                btn2.IsEnabled = btn2.Enabled And btn2.Visible
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The button's Login is replaced only when one is passed; Nothing keeps the current Login.
    ''' </summary>
    Public Sub ButtonVisible(sButton As String, lVisible As Boolean, Optional Login As Login = Nothing)
        Dim sTag As String
        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            sTag = CStr(btn.Tag) & "·"
            If sTag.StartsWith(sButton & "·") Then
                btn.Visible = lVisible
                btn.IsEnabled = btn.Enabled And btn.Visible
                If Not IsNothing(Login) Then
                    btn.Login = Login
                End If
                ' Exit For leaves only this loop, so when both panels hold a matching name, both
                ' buttons are updated.
                Exit For
            End If
        Next

        Dim btn2 As Button2
        For Each item In Me.sp2.Children
            btn2 = CType(item, Button2)
            sTag = CStr(btn2.Tag) & "·"
            If sTag.StartsWith(sButton & "·") Then
                btn2.Visible = lVisible
                btn2.IsEnabled = btn2.Enabled And btn2.Visible
                If Not IsNothing(Login) Then
                    btn2.Login = Login
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the sp2 tags and texts are cleared, which is what turns them into free slots for
    ''' AddButton. The sp1 tags are left as they are, apart from OK and Cancel, which are set above.
    ''' </summary>
    Public Sub Inicializar()
        TagOK = "OK"
        TagCancel = "Cancel"


        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            btn.CanClick = True
            btn.Enabled = True
            btn.Visible = False
            btn.IsEnabled = btn.Enabled And btn.Visible
        Next

        Dim btn2 As Button2
        For Each item In Me.sp2.Children
            btn2 = CType(item, Button2)
            btn2.Enabled = True
            btn2.Visible = False
            btn2.IsEnabled = btn2.Enabled And btn2.Visible
            btn2.Texto = ""
            btn2.Tag = ""
        Next
    End Sub

    Public Function IsButtonEnabled(sButton As String) As Boolean
        ' The result defaults to True, so a name matching no button in either panel reports
        ' enabled.
        Dim lRes As Boolean = True
        Dim lFound As Boolean = False
        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            If (CStr(btn.Tag) & "·").StartsWith(sButton & "·") Then
                lRes = btn.IsEnabled
                lFound = True
                Exit For
            End If
        Next

        If lFound = False Then
            Dim btn2 As Button2
            For Each item In Me.sp2.Children
                btn2 = CType(item, Button2)
                If (CStr(btn2.Tag) & "·").StartsWith(sButton & "·") Then
                    lRes = btn2.IsEnabled
                    Exit For
                End If
            Next
        End If

        Return lRes
    End Function

    ''' <summary>
    ''' Returns Nothing when no button matches. Only the first match is read, searching sp1 before
    ''' sp2.
    ''' </summary>
    Public Function LoginButton(sButton As String) As Login
        Dim oLogon As Login = Nothing
        Dim lFound As Boolean = False
        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            If (CStr(btn.Tag) & "·").StartsWith(sButton & "·") Then
                oLogon = btn.Login
                lFound = True
                Exit For
            End If
        Next

        If lFound = False Then
            Dim btn2 As Button2
            For Each item In Me.sp2.Children
                btn2 = CType(item, Button2)
                If (CStr(btn2.Tag) & "·").StartsWith(sButton & "·") Then
                    oLogon = btn2.Login
                    Exit For
                End If
            Next
        End If

        Return oLogon
    End Function


    ''' <summary>
    ''' Only sp1 buttons are searched here; text for sp2 buttons is set through AddButton.
    ''' </summary>
    Public Sub ToolTipButton(sButton As String, sToolTip As String)
        Dim sTag As String
        Dim btn As Button1
        For Each item In Me.sp1.Children
            btn = CType(item, Button1)
            sTag = CStr(btn.Tag) & "·"
            If sTag.StartsWith(sButton & "·") Then
                btn.Texto = sToolTip
                Exit For
            End If
        Next

    End Sub
End Class
