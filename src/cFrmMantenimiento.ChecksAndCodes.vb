' Validates and synchronises the fields of a maintenance form before its data is used.
' ComprovarCamps and ComprovarDataR check required fields, server-side validation actions and
' pending row changes. The Igualar and Establir helpers move the record code, field values and row
' values between the controls, the Mdi window and the connection's named variables. Whenever a
' check fails, the offending control is stored in _CnFocus and FocusCN is queued on the form's
' dispatcher, so the caret lands on it once the current event handling has finished.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Friend Class cFrmMantenimiento
    Inherits cFrm

#Region "Mètodes internos"

    ''' <summary>
    ''' Switches the form's pin button to its off state, but only when both Multiform and _frm
    ''' exist.
    ''' </summary>
    Friend Overrides Sub DesactivarFrm()
        If Not IsNothing(Multiform) And Not IsNothing(_frm) Then _frm.bt.Tipo = "PinOff"
    End Sub
    Friend Overrides Sub EstatWF(Optional ByVal lActAcceso As Boolean = True)
    End Sub

#End Region

#Region "Mètodes privats"

    ''' <summary>
    ''' Walks _m6cns in order and stops at the first control that fails, so at most one message is
    ''' shown. A control inside a Panel (its Tag) is checked only while that panel is visible and is
    ''' either enabled or expanded; a control with no Tag is always checked. On failure the panel is
    ''' expanded, the message goes to Mdi.tbMissage and focus is queued. Returns True only when
    ''' every control passes.
    ''' </summary>
    Private Function ComprovarCamps() As Boolean
        Dim sTxt As String = ""
        ' The "*" message is appended to a field's description to build the "required field" text,
        ' e.g. "Name*" becomes "Name " followed by this message.
        Dim sMsg As String = _m6.Conexión.M6Global.LeerMensaje("*")

        ' The function name serves as the result flag and starts as success; the per-type blocks
        ' below only ever set it to False.
        ComprovarCamps = True
        For Each c1 As UserControl In _m6cns
            If TypeOf c1 Is m6Text Then
                Dim m6 As m6Text = c1
                Dim x1 As Panel = Nothing
                Dim lEn As Boolean = True

                If Not IsNothing(m6.Tag) Then
                    x1 = m6.Tag
                    lEn = (x1.M6Enabled Or x1.IsExpanded) And x1.Visible
                End If
                If lEn Then
                    ' A text field is required either when its description ends with "*" or when
                    ' it is part of the record code.
                    If m6.Descripción.EndsWith("*") Or m6.Código Then
                        If String.IsNullOrEmpty(m6.Texto) Then
                            If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                            sTxt = m6.Descripción.Replace("*"c, " "c) & sMsg
                            ComprovarCamps = False
                            _CnFocus = m6
                            _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                            Exit For
                        End If
                    End If
                    ' Each "M6VD" action runs a stored procedure through the connection; any
                    ' non-empty output is treated as the error text to show.
                    For Each cVD As m6Acción In m6.AccionesValidating
                        If cVD.TipoAcción = "M6VD" Then
                            Dim sError As String = _m6.Conexión.ObtenerOutputSP(cVD.ObjetoAcción)

                            If Not String.IsNullOrEmpty(sError) Then
                                If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                                sTxt = sError
                                ComprovarCamps = False
                                _CnFocus = m6
                                _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                                ' This Exit For leaves only the inner action loop; the result
                                ' check just below is what stops the outer control loop.
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not ComprovarCamps Then
                    Exit For
                End If
                ' Continue For makes each control be handled by the first type block that matches
                ' it.
                Continue For
            End If
            If TypeOf c1 Is m6CheckList Then
                Dim m6 As m6CheckList = c1
                Dim x1 As Panel = Nothing
                Dim lEn As Boolean = True

                If Not IsNothing(m6.Tag) Then
                    x1 = m6.Tag
                    lEn = (x1.M6Enabled Or x1.IsExpanded) And x1.Visible
                End If
                If lEn Then
                    ' Check lists have no code flag, so only the "*" suffix makes them required,
                    ' and they are tested on Value rather than Texto.
                    If m6.Descripción.EndsWith("*") Then
                        If String.IsNullOrEmpty(m6.Value) Then
                            If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                            sTxt = m6.Descripción.Replace("*"c, " "c) & sMsg
                            ComprovarCamps = False
                            _CnFocus = m6
                            _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                            Exit For
                        End If
                    End If
                    For Each cVD As m6Acción In m6.AccionesValidating
                        If cVD.TipoAcción = "M6VD" Then
                            Dim sError As String = _m6.Conexión.ObtenerOutputSP(cVD.ObjetoAcción)

                            If Not String.IsNullOrEmpty(sError) Then
                                If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                                sTxt = sError
                                ComprovarCamps = False
                                _CnFocus = m6
                                _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not ComprovarCamps Then
                    Exit For
                End If
                Continue For
            End If
            ' Calendars and checks have no required-field test; only their "M6VD" validation
            ' actions can fail them.
            If TypeOf c1 Is m6Calendar Then
                Dim m6 As m6Calendar = c1
                Dim x1 As Panel = Nothing
                Dim lEn As Boolean = True

                If Not IsNothing(m6.Tag) Then
                    x1 = m6.Tag
                    lEn = (x1.M6Enabled Or x1.IsExpanded) And x1.Visible
                End If
                If lEn Then
                    For Each cVD As m6Acción In m6.AccionesValidating
                        If cVD.TipoAcción = "M6VD" Then
                            Dim sError As String = _m6.Conexión.ObtenerOutputSP(cVD.ObjetoAcción)

                            If Not String.IsNullOrEmpty(sError) Then
                                If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                                sTxt = sError
                                ComprovarCamps = False
                                _CnFocus = m6
                                _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not ComprovarCamps Then
                    Exit For
                End If
                Continue For
            End If
            If TypeOf c1 Is m6Check Then
                Dim m6 As m6Check = c1
                Dim x1 As Panel = Nothing
                Dim lEn As Boolean = True

                If Not IsNothing(m6.Tag) Then
                    x1 = m6.Tag
                    lEn = (x1.M6Enabled Or x1.IsExpanded) And x1.Visible
                End If
                If lEn Then
                    For Each cVD As m6Acción In m6.AccionesValidating
                        If cVD.TipoAcción = "M6VD" Then
                            Dim sError As String = _m6.Conexión.ObtenerOutputSP(cVD.ObjetoAcción)

                            If Not String.IsNullOrEmpty(sError) Then
                                If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                                sTxt = sError
                                ComprovarCamps = False
                                _CnFocus = m6
                                _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not ComprovarCamps Then
                    Exit For
                End If
                Continue For
            End If
            ' A data reader control fails when its table still holds rows whose m6DataRWEstado is
            ' 4, 16 or 8; it ignores panel visibility and shows the "NotClose" message instead of
            ' a field message.
            If TypeOf c1 Is m6DataRW Then
                Dim m6 As m6DataRW = c1
                ' A data reader with no table yet has nothing pending and is skipped.
                If IsNothing(m6.Table) Then Continue For
                Dim drs As DataRow() = m6.Table.Select("m6DataRWEstado In (4,16,8)")

                If drs.Length > 0 Then
                    sTxt = _m6.Conexión.M6Global.LeerMensaje("NotClose")
                    ComprovarCamps = False
                    _CnFocus = m6
                    _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                    System.Windows.Forms.Application.DoEvents()
                    Exit For
                End If
                Continue For
            End If
            ' HTML fields get only the required check on Texto and run no validation actions.
            If TypeOf c1 Is m6Html Then
                Dim m6 As m6Html = c1
                Dim x1 As Panel = Nothing
                Dim lEn As Boolean = True

                If Not IsNothing(m6.Tag) Then
                    x1 = m6.Tag
                    lEn = (x1.M6Enabled Or x1.IsExpanded) And x1.Visible
                End If
                If lEn Then
                    If m6.Descripción.EndsWith("*") Then
                        If String.IsNullOrEmpty(m6.Texto) Then
                            If Not IsNothing(x1) AndAlso Not x1.IsExpanded Then x1.Expandir()
                            sTxt = m6.Descripción.Replace("*"c, " "c) & sMsg
                            ComprovarCamps = False
                            _CnFocus = m6
                            _frm.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New FocusDelegate(AddressOf FocusCN))
                            Exit For
                        End If
                    End If
                End If
                If Not ComprovarCamps Then
                    Exit For
                End If
                Continue For
            End If
        Next
        If Not ComprovarCamps Then
            Beep()
        End If
        ' Written on success too, so an empty string clears any earlier message.
        Mdi.tbMissage.Text = sTxt
    End Function
    ''' <summary>
    ''' Assigns each code field, in _m6cns order, its part of Mdi.Codi by passing the 1-based index
    ''' of that field and the "·" separator to Rutinas.TreuVar. Mirrors EstablirCodi, which joins
    ''' the same fields with that separator.
    ''' </summary>
    Private Sub IgualarCodi()
        Dim nNum As Integer = 0

        For Each m6 As m6Text In _m6cns.Where(Function(f) TypeOf f Is m6Text)
            If m6.Código Then
                nNum += 1
                m6.Texto = Rutinas.TreuVar(Mdi.Codi, nNum, "·"c)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same walk as IgualarCodi but over a data reader's own controls, and it stores each code part
    ''' in the connection variable named by the field's LinkDB instead of in the field's text.
    ''' </summary>
    Private Sub IgualarCodiData(ByVal m6DataRW As m6DataRW, ByVal sCodi As String)
        Dim nNum As Integer = 0

        For Each m6 As m6Text In m6DataRW._m6cns.Where(Function(f) TypeOf f Is m6Text)
            If m6.Código Then
                nNum += 1
                _m6.Conexión.VariableSet(m6.LinkDB, Rutinas.TreuVar(sCodi, nNum, "·"c), True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds the record code by joining the texts of all code fields with "·", e.g. fields "12"
    ''' and "A" give "12·A". The code is built only for forms of Tipus "M" whose state is defined;
    ''' otherwise Codi ends up empty and the title shows only the form name.
    ''' </summary>
    Private Sub EstablirCodi()
        Dim sCodi As String = ""

        If Tipus = "M"c AndAlso EstatForm <> cFrm.eEstatForm.NoDefinit Then
            For Each m6 As m6Text In _m6cns.Where(Function(f) TypeOf f Is m6Text)
                If m6.Código Then
                    sCodi &= (IIf(String.IsNullOrEmpty(sCodi), "", "·")) & m6.Texto
                End If
            Next
        End If
        Codi = sCodi
        Mdi.Codi = sCodi
        ' The form button reads as the form title plus the code, so a code change is reflected
        ' immediately in the Mdi.
        Mdi.btnForm.Content = Connexió.DatosForm.Form.Titulo & " " & Codi
    End Sub
    Private Sub LlegirColumnsDropPanel(ByVal m6x As m6DropPanel)
        For Each dc As m6DropColumn In m6x.Columns
            LlegirColumnDropPanel(m6x, dc)
        Next
    End Sub
    ''' <summary>
    ''' Loads one drop panel column. The column ID is stored in the panel's LinkDB variable before
    ''' the element procedure runs, so the procedure can read which column it is filling.
    ''' </summary>
    Private Sub LlegirColumnDropPanel(ByVal m6x As m6DropPanel, ByVal dc As m6DropColumn)
        _m6.Conexión.VariableSet(m6x.LinkDB, dc.ID, False)
        Dim dt1 As DataTable = _m6.Conexión.DeSPaTable(m6x(m6DropPanel.eParámetros.LinkDBElements), False)
        ' A login result other than "0" means the session is not valid, so instead of filling the
        ' column the form runs its "LogOutToken" action.
        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) = "0" Then
            dc.Net()
            ' Result columns are read by position: 0 ID, 1 title, 2 colour, 3 image bytes, 4 text.
            ' Null colour and image become Nothing and null text becomes "".
            For Each dr1 As DataRow In dt1.Rows
                Dim dElement As New m6DropElement
                With dElement
                    .ID = dr1(0)
                    .Título = dr1(1)
                    If IsDBNull(dr1(2)) Then
                        .Color = Nothing
                    Else
                        .Color = dr1(2)
                    End If
                    If IsDBNull(dr1(3)) Then
                        .Imagen = Nothing
                    Else
                        Dim bImage As Byte() = dr1(3)
                        .Imagen = New MemoryStream(bImage)
                    End If
                    If IsDBNull(dr1(4)) Then
                        .Texto = ""
                    Else
                        .Texto = dr1(4)
                    End If
                End With
                dc.Mostrar(dElement)
            Next
        Else
            Me.Acció("LogOutToken")
        End If
    End Sub
    ''' <summary>
    ''' Copies one row of a data reader into the connection variables named by the LinkDB of each
    ''' control on the reader's linked form, converting the value by control type. With nState 8 the
    ''' Original row version is read throughout; other states read the current version, except for
    ''' documents.
    ''' </summary>
    Private Sub EstablirVarsDataR(ByVal m6DataRW As m6DataRW, ByVal dr As DataRow, ByVal nState As Integer)
        For Each dc As Datos.Datos.Control In _m6.Conexión.LeerFormControls(m6DataRW.LinkForm)
            ' An exception on one control is caught and left empty, so the remaining controls are
            ' still copied.
            Try
                ' The anonymous object only provides a short .LinkDB for the column name used
                ' throughout the With block.
                With New With {.LinkDB = dc.LinkDB}
                    Select Case dc.Tipo
                        Case "m6Picture"
                            Dim nNum As Integer = 0

                            ' A picture bound to an Int32 column is passed as a number, with null
                            ' read as 0; any other column is treated as image bytes.
                            If dr.Table.Columns(.LinkDB).DataType.Equals(GetType(System.Int32)) Then
                                If nState = 8 Then
                                    If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                        nNum = 0
                                    Else
                                        nNum = dr(.LinkDB, DataRowVersion.Original)
                                    End If
                                Else
                                    If IsDBNull(dr(.LinkDB)) Then
                                        nNum = 0
                                    Else
                                        nNum = dr(.LinkDB)
                                    End If
                                End If
                                _m6.Conexión.VariableSet(.LinkDB, nNum, False)
                            Else
                                Dim bImage As Byte()
                                Dim ImageS As MemoryStream

                                If nState = 8 Then
                                    If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                        ImageS = Nothing
                                    Else
                                        bImage = dr(.LinkDB, DataRowVersion.Original)
                                        ImageS = New MemoryStream(bImage)
                                    End If
                                Else
                                    If IsDBNull(dr(.LinkDB)) Then
                                        ImageS = Nothing
                                    Else
                                        bImage = dr(.LinkDB)
                                        ImageS = New MemoryStream(bImage)
                                    End If
                                End If
                                ' Image values go through two calls: the variable receives the
                                ' "(Image)" marker text and the stream itself is registered with
                                ' ImageSet, Nothing when the column is null.
                                _m6.Conexión.VariableSet(.LinkDB, "(Image)", False)
                                _m6.Conexión.ImageSet(.LinkDB, ImageS)
                            End If
                        Case "m6Doc"
                            ' The m6Doc control with the same LinkDB must exist among the reader's
                            ' controls; its document list is rebuilt from the chosen stream below.
                            Dim cDoc = CType(m6DataRW._m6cns.First(Function(f) TypeOf f Is m6Doc AndAlso CType(f, m6Doc).LinkDB = .LinkDB), m6Doc)
                            Dim ImageS As MemoryStream = Nothing

                            ' State 8 never passes a document, state 4 uses the original bytes,
                            ' and any other state leaves the stream as Nothing. In state 16 a
                            ' companion column named LinkDB plus "$" decides whether there is a
                            ' document. If the bytes are null but the companion has a value, they
                            ' are fetched from the doc's LinkDBSel procedure, and a null result
                            ' from that call also gives Nothing.
                            Select Case nState
                                Case 8
                                    ImageS = Nothing
                                Case 4
                                    If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                        ImageS = Nothing
                                    Else
                                        Dim bImage As Byte() = dr(.LinkDB, DataRowVersion.Original)
                                        ImageS = New MemoryStream(bImage)
                                    End If
                                Case 16
                                    If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                        If IsDBNull(dr(.LinkDB & "$", DataRowVersion.Original)) Then
                                            ImageS = Nothing
                                        Else
                                            Dim bImage As Byte() = _m6.Conexión.ObtenerOutputImageSP(cDoc(m6Doc.eParámetros.LinkDBSel))
                                            ImageS = If(IsNothing(bImage), Nothing, New MemoryStream(bImage))
                                        End If
                                    Else
                                        If IsDBNull(dr(.LinkDB & "$", DataRowVersion.Original)) Then
                                            ImageS = Nothing
                                        Else
                                            Dim bImage As Byte() = dr(.LinkDB, DataRowVersion.Original)
                                            ImageS = New MemoryStream(bImage)
                                        End If
                                    End If
                            End Select
                            ' Clearing before adding keeps exactly one Document, holding the
                            ' control's Documento value and the chosen stream.
                            cDoc.Documents.Clear()
                            cDoc.Documents.Add(New Document(cDoc.Documento, ImageS))
                            _m6.Conexión.VariableSet(.LinkDB, "(Image)", False)
                            _m6.Conexión.ImageSet(.LinkDB, ImageS)
                        Case "m6Check"
                            ' Any non-zero byte becomes "1" and null or zero becomes "0", so the
                            ' variable always holds one of these two texts.
                            Dim nNum As Byte = 0

                            If nState = 8 Then
                                If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                    nNum = 0
                                Else
                                    nNum = dr(.LinkDB, DataRowVersion.Original)
                                End If
                            Else
                                If IsDBNull(dr(.LinkDB)) Then
                                    nNum = 0
                                Else
                                    nNum = dr(.LinkDB)
                                End If
                            End If
                            _m6.Conexión.VariableSet(.LinkDB, IIf(nNum = 0, "0", "1"), False)
                        Case Else
                            ' Other control types are passed as text, with null read as "".
                            Dim sTxt As String

                            If nState = 8 Then
                                If IsDBNull(dr(.LinkDB, DataRowVersion.Original)) Then
                                    sTxt = ""
                                Else
                                    sTxt = dr(.LinkDB, DataRowVersion.Original)
                                End If
                            Else
                                If IsDBNull(dr(.LinkDB)) Then
                                    sTxt = ""
                                Else
                                    sTxt = dr(.LinkDB)
                                End If
                            End If
                            _m6.Conexión.VariableSet(.LinkDB, sTxt, False)
                    End Select
                End With
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Returns a column description not already in lDescs by appending "_" until it is unique, e.g.
    ''' "Total" with "Total" and "Total_" taken gives "Total__". The list is only read, so the
    ''' caller must add the result itself.
    ''' </summary>
    Private Function GridColumnDesc(ByVal sDesc As String, lDescs As List(Of String)) As String
        GridColumnDesc = sDesc

        If lDescs.Contains(sDesc) Then
            GridColumnDesc = GridColumnDesc(sDesc & "_", lDescs)
        End If
    End Function
    ''' <summary>
    ''' Silent check for unsaved changes: returns False when any data reader table has rows with
    ''' status 4, 16 or 8, or any edit grid reports IsEdited. Unlike ComprovarCamps it sets no
    ''' message or focus, and with no such controls it returns True.
    ''' </summary>
    Private Function ComprovarDataR() As Boolean
        For Each field1 As m6DataRW In _m6cns.Where(Function(f) TypeOf f Is m6DataRW)
            If Not IsNothing(field1.Table) Then
                If field1.Table.Select("m6DataRWEstado In (4,16,8)").Length > 0 Then
                    Return False
                End If
            End If
        Next
        For Each field1 As m6EditGrid In _m6cns.Where(Function(f) TypeOf f Is m6EditGrid)
            If field1.IsEdited Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Runs from the dispatcher after a failed check. A cnDefTPV control always takes the focus
    ''' first. Otherwise _CnFocus is focused, and grid-like controls and data readers get their own
    ''' MakeFocus. With no _CnFocus, focus falls back to TextEnCurs when that is set.
    ''' </summary>
    Private Sub FocusCN()
        If IsNothing(cnDefTPV) Then
            If IsNothing(_CnFocus) Then
                If Not IsNothing(TextEnCurs) Then TextEnCurs.Focus()
            Else
                If TypeOf _CnFocus Is m6Grid2 Then
                    CType(_CnFocus, m6Grid2).MakeFocus()
                ElseIf TypeOf _CnFocus Is m6EditGrid Then
                    CType(_CnFocus, m6EditGrid).MakeFocus()
                ElseIf TypeOf _CnFocus Is m6Grid2Card Then
                    CType(_CnFocus, m6Grid2Card).MakeFocus()
                ElseIf TypeOf _CnFocus Is m6DataRW Then
                    CType(_CnFocus, m6DataRW).MakeFocus()
                Else
                    _CnFocus.Focus()
                End If
            End If
        Else
            cnDefTPV.Focus()
        End If
    End Sub

#End Region

End Class
