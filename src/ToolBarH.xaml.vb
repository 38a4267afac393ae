' Hosts a two-panel toolbar whose buttons are identified only by their Tag strings: fixed Button1
' controls sit in sp1, and reusable Button2 slots in sp2 are filled at run time. Every click on
' either kind is re-raised as one Click event carrying the button's tag and Login, so listeners
' tell buttons apart by tag. Inicializar hides everything and clears the sp2 tags, so it should
' run before AddButton claims free slots. The other methods find a button by the first segment of
' its tag, taken up to the "·" separator, and then change or read it.
Imports System.Windows.Controls.Primitives

Public Class ToolBarH
    Event Click(sender As Object, sButton As String, Login As Login)

    ''' <summary>
    ''' Read and write the tags of the OK and Cancel buttons, so callers can rename the tags that
    ''' their Click handlers will receive.
    ''' </summary>
    Public Property TagOK As String
        Get
            Return btnOK.Tag
        End Get
        Set(value As String)
            btnOK.Tag = value
        End Set
    End Property
    Public Property TagCancel As String
        Get
            Return btnCancel.Tag
        End Get
        Set(value As String)
            btnCancel.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Each fixed sp1 button is routed here, and the handler forwards the clicked button's own Tag
    ''' and Login instead of a fixed name.
    ''' </summary>
    Public Sub btn1_Click(sender As Object) Handles btnDup.Button1_Click, btnDoc.Button1_Click, btnCodigo.Button1_Click,
                                                    btnCon.Button1_Click, btnExp.Button1_Click, btnOK.Button1_Click, btnCancel.Button1_Click,
                                                    btnNew.Button1_Click, btnDel.Button1_Click, btnEdit.Button1_Click
        Dim btn As Button1 = sender

        RaiseEvent Click(Me, btn.Tag, btn.Login)
    End Sub

    Public Sub btn2_Click(sender As Object) Handles btn1.Button2_Click, btn2.Button2_Click, btn3.Button2_Click, btn4.Button2_Click,
                        btn5.Button2_Click, btn6.Button2_Click, btn7.Button2_Click, btn8.Button2_Click
        Dim btn As Button2 = sender
        RaiseEvent Click(Me, btn.Tag, btn.Login)
    End Sub
    Public Sub AccesoBotones(nEstado As Integer, cTipo As Char)  '0-Browse   1-Nuevo   2-Editar   5-Espere
        ' Only sp2 buttons are checked here; fixed sp1 buttons keep their state. Other nEstado
        ' values leave Enabled unchanged, but IsEnabled is still recomputed.
        For Each buttonObject As Button2 In sp2.Children
            Dim button As String = buttonObject.Tag

            If String.IsNullOrEmpty(button) Then
                Continue For
            End If
            ' Buttons whose tag gives an empty result for position 6 are left untouched. Otherwise
            ' the result for position 6, 7 or 8 goes through CBool, so it must convert to a
            ' Boolean or CBool throws.
            Dim Acceso As String = TreuVar(button, 6, "·")

            If String.IsNullOrEmpty(Acceso) Then
                Continue For
            End If
            Select Case nEstado
                Case 0
                    buttonObject.Enabled = CBool(TreuVar(button, 8, "·"))
                Case 1
                    buttonObject.Enabled = CBool(TreuVar(button, 6, "·"))
                Case 2
                    buttonObject.Enabled = CBool(TreuVar(button, 7, "·"))
                Case 5
                    ' When waiting in mode "M", every qualifying button is disabled whatever its
                    ' tag says.
                    If cTipo = "M" Then
                        buttonObject.Enabled = False
                    Else
                        buttonObject.Enabled = CBool(TreuVar(button, 6, "·"))
                    End If
            End Select
            ' The clickable state is Enabled And Visible, so a hidden button stays unclickable
            ' even when its access flag allows it.
            buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
        Next
    End Sub
    ''' <summary>
    ''' Claims the first sp2 slot with an empty tag. It returns Nothing when every slot is taken, so
    ''' callers must check the result.
    ''' </summary>
    Public Function AddButton(sTag As String, sToolTip As String) As Button2
        AddButton = Nothing

        For Each buttonObject As Button2 In sp2.Children
            If String.IsNullOrEmpty(buttonObject.Tag) Then
                buttonObject.Tag = sTag
                buttonObject.Texto = sToolTip
                buttonObject.Visible = True
                buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
                Return buttonObject
            End If
        Next
    End Function
    ''' <summary>
    ''' Matching appends "·" to both strings, so "NEW" matches the tags "NEW" and "NEW·x" but not
    ''' "NEWS". Only the first match is changed, and sp1 is searched before sp2.
    ''' </summary>
    Public Sub ButtonEnabled(sButton As String, lEnabled As Boolean)
        For Each buttonObject As Button1 In sp1.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                buttonObject.Enabled = lEnabled
                buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
                Exit Sub
            End If
        Next

        For Each buttonObject As Button2 In sp2.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                buttonObject.Enabled = lEnabled
                buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike ButtonEnabled, this uses Exit For, so a matching button in each panel is updated.
    ''' Passing no Login keeps the button's current Login instead of clearing it.
    ''' </summary>
    Public Sub ButtonVisible(sButton As String, lVisible As Boolean, Optional Login As Login = Nothing)
        For Each buttonObject As Button1 In sp1.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                buttonObject.Visible = lVisible
                buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
                If IsNothing(Login) Then
                    Exit For
                End If
                buttonObject.Login = Login
                Exit For
            End If
        Next

        For Each buttonObject As Button2 In sp2.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                buttonObject.Visible = lVisible
                buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
                If IsNothing(Login) Then
                    Exit For
                End If
                buttonObject.Login = Login
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Restores the OK and Cancel tag names, then hides all buttons and leaves them enabled. Only
    ''' the sp2 tags and texts are cleared, which frees those slots for AddButton while the fixed
    ''' sp1 tags stay.
    ''' </summary>
    Public Sub Inicializar()
        TagOK = "OK"
        TagCancel = "Cancel"

        For Each buttonObject As Button1 In sp1.Children
            buttonObject.CanClick = True
            buttonObject.Enabled = True
            buttonObject.Visible = False
            buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
        Next
        For Each buttonObject As Button2 In sp2.Children
            buttonObject.Enabled = True
            buttonObject.Visible = False
            buttonObject.IsEnabled = buttonObject.Enabled And buttonObject.Visible
            buttonObject.Texto = ""
            buttonObject.Tag = ""
        Next
    End Sub
    ''' <summary>
    ''' Returns True when no button matches, so an unknown name counts as enabled. sp2 is searched
    ''' only if sp1 had no match.
    ''' </summary>
    Public Function IsButtonEnabled(sButton As String) As Boolean
        IsButtonEnabled = True
        Dim lok As Boolean = False

        For Each buttonObject As Button1 In sp1.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                IsButtonEnabled = buttonObject.IsEnabled
                lok = True
                Exit For
            End If
        Next
        If lok = False Then
            For Each buttonObject As Button2 In sp2.Children
                Dim button As String = buttonObject.Tag
                If (button + "·").StartsWith(sButton + "·") Then
                    IsButtonEnabled = buttonObject.IsEnabled
                    Exit For
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing when no button matches, and also when the matching button has no Login.
    ''' </summary>
    Public Function LoginButton(sButton As String) As Login
        LoginButton = Nothing
        Dim lok As Boolean = False

        For Each buttonObject As Button1 In sp1.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                LoginButton = buttonObject.Login
                lok = True
                Exit For
            End If
        Next
        If lok = False Then
            For Each buttonObject As Button2 In sp2.Children
                Dim button As String = buttonObject.Tag
                If (button + "·").StartsWith(sButton + "·") Then
                    LoginButton = buttonObject.Login
                    Exit For
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Only fixed sp1 buttons are searched; sp2 texts are set through AddButton.
    ''' </summary>
    Public Sub ToolTipButton(sButton As String, sToolTip As String)
        For Each buttonObject As Button1 In sp1.Children
            Dim button As String = buttonObject.Tag
            If (button + "·").StartsWith(sButton + "·") Then
                buttonObject.Texto = sToolTip
                Exit Sub
            End If
        Next
    End Sub

End Class
