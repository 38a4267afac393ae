' Event handlers for the form's grid, HTML, link, map, PDF, picture, serial-port and schedule
' controls. They copy a control's current values into connection variables
' (_m6.Conexión.VariableSet) and, where a control asks for it, into global variables
' (VariableSetGlobal), and only then run the control's m6Acción list, so the actions see the fresh
' values. In that list "M6CT" refreshes controls through ActualitzarControls, "M6EXE" runs
' ActualizarBDD and then checks m6LoginResult, "M6ACC" passes the ObtenerOutputSP output to Acció,
' and "M6LNK" is remembered and opens a form through Mdi.Opció after the loop. Shared form fields
' _CnLink, _CnLinkS, _CnFocusCT, _CT and _InColEdited carry the link source and edit state between
' these handlers.
Partial Class cFrmMantenimiento : Inherits cFrm

#Region "Generals"
#Region "m6Grid"
    ''' <summary>
    ''' Handles a row change in three grid types. m6Grid2 and m6Grid2Card read each column's value
    ''' from the current row through the grid's indexer keyed by LinkDB. m6TGrid takes its code
    ''' values from sCódigo instead. Any other sender type is ignored.
    ''' </summary>
    Private Sub m6Grid_Scroll(sender As Object, sCódigo As String)
        ' Counts code columns only in the m6TGrid branch, so the nth code column takes piece n of
        ' sCódigo. With columns code, non-code, code, the positions passed are 1 and 2.
        Dim nCódigoV As Integer
        If TypeOf sender Is m6Grid2 Then
            With CType(sender, m6Grid2)
                For Each c As System.Windows.Controls.UserControl In .Columns
                    If TypeOf c Is m6Check Then
                        With CType(c, m6Check)
                            Dim v As String
                            ' The value is read from the current row before the VarSet test, using
                            ' the column's LinkDB as the key.
                            v = CType(sender, m6Grid2)(.LinkDB)
                            ' Check columns are only published globally, with False as the third
                            ' argument. They are never written as connection variables here.
                            If .VarSet Then
                                VariableSetGlobal(.LinkDB, v, False)
                            End If
                        End With
                    ElseIf TypeOf c Is m6Picture Then
                        With CType(c, m6Picture)
                            If .VarSet Then
                                ' With the Color parameter "S", the picture's color value is
                                ' published. Otherwise the variable gets the "(Image)" marker and
                                ' the image itself goes to the global store through ImageSet.
                                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                    VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                Else
                                    VariableSetGlobal(.LinkDB, "(Image)", False)
                                    _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                End If
                            End If
                        End With
                    ElseIf TypeOf c Is m6Text Then
                        With CType(c, m6Text)
                            Dim v As String
                            v = CType(sender, m6Grid2)(.LinkDB)
                            ' Code columns go both to the connection variable and to the global
                            ' one with True. Because of ElseIf, a code column never also takes the
                            ' plain VarSet path.
                            If .Código Then
                                _m6.Conexión.VariableSet(.LinkDB, v, False)
                                VariableSetGlobal(.LinkDB, v, True)
                            ElseIf .VarSet Then
                                VariableSetGlobal(.LinkDB, v, False)
                            End If
                        End With
                    End If
                Next
                ' Scroll actions run only after every column is published, so each M6CT refresh
                ' and M6EXE statement sees the new row's values.
                For Each a As m6Acción In .AccionesScroll
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                            ' After each M6EXE, a global m6LoginResult other than "0" triggers
                            ' LogOutToken, and Exit For skips the remaining scroll actions.
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
            End With
        ElseIf TypeOf sender Is m6Grid2Card Then
            ' Mirrors the m6Grid2 branch step for step, so a change to one branch needs the same
            ' change in the other.
            With CType(sender, m6Grid2Card)
                For Each c As System.Windows.Controls.UserControl In .Columns
                    If TypeOf c Is m6Check Then
                        With CType(c, m6Check)
                            Dim v As String
                            v = CType(sender, m6Grid2Card)(.LinkDB)
                            If .VarSet Then
                                VariableSetGlobal(.LinkDB, v, False)
                            End If
                        End With
                    ElseIf TypeOf c Is m6Picture Then
                        With CType(c, m6Picture)
                            If .VarSet Then
                                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                    VariableSetGlobal(.LinkDB, .ColorImagen, False)
                                Else
                                    VariableSetGlobal(.LinkDB, "(Image)", False)
                                    _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                                End If
                            End If
                        End With
                    ElseIf TypeOf c Is m6Text Then
                        With CType(c, m6Text)
                            Dim v As String
                            v = CType(sender, m6Grid2Card)(.LinkDB)
                            If .Código Then
                                _m6.Conexión.VariableSet(.LinkDB, v, False)
                                VariableSetGlobal(.LinkDB, v, True)
                            ElseIf .VarSet Then
                                VariableSetGlobal(.LinkDB, v, False)
                            End If
                        End With
                    End If
                Next
                For Each a As m6Acción In .AccionesScroll
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
            End With
        ElseIf TypeOf sender Is m6TGrid Then
            ' In a tree grid only m6Text code columns are handled. Their values are taken from
            ' sCódigo rather than from the row.
            With CType(sender, m6TGrid)
                ' Reset on every scroll, so the first code column always takes piece 1.
                nCódigoV = 0
                For Each c As System.Windows.Controls.UserControl In .Columns
                    If TypeOf c Is m6Text Then
                        With CType(c, m6Text)
                            Dim v As String
                            v = CType(sender, m6TGrid)(.LinkDB)
                            If .Código Then
                                nCódigoV += 1
                                ' The same piece of sCódigo is written both to the connection
                                ' variable and to the global variable.
                                _m6.Conexión.VariableSet(.LinkDB, TreuVar(sCódigo, nCódigoV, "·"c), False)
                                VariableSetGlobal(.LinkDB, TreuVar(sCódigo, nCódigoV, "·"c), True)
                            End If
                        End With
                    End If
                Next
                For Each a As m6Acción In .AccionesScroll
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                        Case "M6EXE"
                            _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                Acció("LogOutToken")
                                Exit For
                            End If
                    End Select
                Next
            End With
        End If
    End Sub
    ''' <summary>
    ''' Runs after the scroll has finished and only handles M6CT refreshes. It writes no variables
    ''' and runs no statements.
    ''' </summary>
    Private Sub m6Grid_Scrolled(sender As Object)
        If TypeOf sender Is m6Grid2 Then
            With CType(sender, m6Grid2)
                For Each a As m6Acción In .AccionesScrolled
                    If a.TipoAcción = "M6CT" Then
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End If
                Next
            End With
        ElseIf TypeOf sender Is m6Grid2Card Then
            With CType(sender, m6Grid2Card)
                For Each a As m6Acción In .AccionesScrolled
                    If a.TipoAcción = "M6CT" Then
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End If
                Next
            End With
        ElseIf TypeOf sender Is m6TGrid Then
            With CType(sender, m6TGrid)
                For Each a As m6Acción In .AccionesScrolled
                    If a.TipoAcción = "M6CT" Then
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End If
                Next
            End With
        End If
    End Sub
    ''' <summary>
    ''' Hands the text column to the MDI help display. The grid sender itself is not used.
    ''' </summary>
    Private Sub m6Grid_ShowText(sender As Object, m6Text As m6Text)
        Mdi.Help(m6Text)
    End Sub
    ''' <summary>
    ''' Applies one update to a set of grid rows. It publishes the current row's columns as Scroll
    ''' does, passes the check flag and filter, runs the grid's UpdAll statement, and then refreshes
    ''' the grid. The cast assumes an m6Grid2; any other sender throws InvalidCastException.
    ''' </summary>
    Private Sub m6Grid_UpdAll(sender As Object, sFiltro As String, lCheck As Boolean)
        ' The flag is set before any variable is written and cleared before the refresh. Code that
        ' reads it in between sees the update in progress.
        _InColEdited = True
        With CType(sender, m6Grid2)
            For Each c As System.Windows.Controls.UserControl In .Columns
                If TypeOf c Is m6Check Then
                    With CType(c, m6Check)
                        Dim v As String
                        v = CType(sender, m6Grid2)(.LinkDB)
                        If .VarSet Then
                            VariableSetGlobal(.LinkDB, v, False)
                        End If
                    End With
                ElseIf TypeOf c Is m6Picture Then
                    With CType(c, m6Picture)
                        If .VarSet Then
                            If .AParams(m6Picture.eParámetros.Color) = "S" Then
                                VariableSetGlobal(.LinkDB, .ColorImagen, False)
                            Else
                                VariableSetGlobal(.LinkDB, "(Image)", False)
                                _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                            End If
                        End If
                    End With
                ElseIf TypeOf c Is m6Text Then
                    With CType(c, m6Text)
                        Dim v As String
                        v = CType(sender, m6Grid2)(.LinkDB)
                        If .Código Then
                            _m6.Conexión.VariableSet(.LinkDB, v, False)
                            VariableSetGlobal(.LinkDB, v, True)
                        ElseIf .VarSet Then
                            VariableSetGlobal(.LinkDB, v, False)
                        End If
                    End With
                End If
            Next
            ' The Boolean is stored as 1 or 0, so the UpdAll statement receives a numeric flag.
            ' The filter text is passed unchanged.
            _m6.Conexión.VariableSet("m6GridCheck", IIf(lCheck, 1, 0), False)
            _m6.Conexión.VariableSet("m6GridFilter", sFiltro, False)
            ' Runs only after the column values, check flag and filter are all set, because the
            ' statement reads them as variables.
            _m6.Conexión.ActualizarBDD(.AParams(m6Grid2.eParámetros.UpdAll))
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                Acció("LogOutToken")
            End If
        End With
        ' Cleared before m6Grid_Refresh, so the refresh runs as a normal refresh.
        _InColEdited = False
        m6Grid_Refresh(sender)
    End Sub
#End Region
#Region "m6Html"
    ''' <summary>
    ''' With an empty LinkDB nothing is stored and no action runs. The text goes to the connection
    ''' variable only, never to the globals.
    ''' </summary>
    Private Sub m6Html_Changed(sender As Object)
        With CType(sender, m6Html)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, .Texto, False)

                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End Select
                Next
            End If
        End With
    End Sub
#End Region
#Region "m6Link" 'formas de abrir forma en link desde grid
    ''' <summary>
    ''' Does nothing while the link is disabled. Focus first moves off the link to the TPV control
    ''' if there is one, else to the data panel or the form panel. DoEvents lets that focus change
    ''' be processed before any variable is written.
    ''' </summary>
    Private Sub m6Link_Click(sender As Object)
        With CType(sender, m6Link)
            If .M6Enabled Then
                If IsNothing(cnDefTPV) Then
                    If IsNothing(.DataRW) Then
                        _frm.pan.Focus()
                    Else
                        .DataRW.panData.Focus()
                    End If
                Else
                    cnDefTPV.Focus()
                End If
                Mdi.DoEvents()
                With CType(sender, m6Link)
                    Dim aAcciónLink As m6Acción = Nothing

                    ' m6Link holds the LinkDB name, or the Descripción when LinkDB is empty. It is
                    ' cleared after the loop with True.
                    _m6.Conexión.VariableSet("m6Link", IIf(String.IsNullOrEmpty(.LinkDB), .Descripción, .LinkDB), False)

                    ' Actions run in list order. An M6LNK is only recorded, and the last one in
                    ' the list wins, so the form opens after every other action.
                    For Each a As m6Acción In .AccionesClick
                        Select Case a.TipoAcción
                            Case "M6LNK"

                                aAcciónLink = a

                            Case "M6ACC"
                                ' When Tipus is found in "ZGW", the connection's M6 flag is False
                                ' while Acció runs and is set back to True afterwards.
                                If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                                ' Records the source control and its LinkDB before Acció runs, so
                                ' the called action can refer back to the link.
                                _CnLink = sender
                                _CnLinkS = .LinkDB
                                Acció(_m6.Conexión.ObtenerOutputSP(a.ObjetoAcción))
                                If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                            Case "M6CT"
                                ActualitzarControls(a.ObjetoAcción, .DataRW, False)
                            Case "M6EXE"
                                _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                                If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                                    ' On logout the pending link is dropped, so no form opens
                                    ' after the session ends.
                                    aAcciónLink = Nothing
                                    Acció("LogOutToken")
                                    Exit For
                                End If
                        End Select
                    Next

                    _m6.Conexión.VariableSet("m6Link", "", True)

                    ' Clears the focused-control reference, records the link source, and opens
                    ' LinkForm with the form type read by LeerTipoForm. _CT is reset to False
                    ' after the call returns.
                    If Not IsNothing(aAcciónLink) Then
                        _CnFocusCT = Nothing
                        _CnLink = sender
                        _CnLinkS = .LinkDB
                        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                        _CT = False
                    End If
                End With
            End If
        End With
    End Sub
#End Region
#Region "m6Mapa"
    ''' <summary>
    ''' Saves a change to a map item. cAcción I, U or D becomes INSERT, UPDATE or DELETE in
    ''' m6Acción. Any other character returns before a single variable is written. The plan,
    ''' coordinates, name, comment, image and size are then stored, and the map's LinkDBUpd
    ''' statement runs.
    ''' </summary>
    Private Sub m6Mapa_Actualizar(sender As Object, cAcción As Char, sPlano As String, nFX As Single, nFY As Single, sNombre As String, sComentario As String, msImagen As IO.MemoryStream, nTamaño As Integer)

        With CType(sender, m6Mapa)

            Select Case cAcción
                Case "I"c
                    _m6.Conexión.VariableSet("m6Acción", "INSERT", False)
                Case "U"c
                    _m6.Conexión.VariableSet("m6Acción", "UPDATE", False)
                Case "D"c
                    _m6.Conexión.VariableSet("m6Acción", "DELETE", False)
                Case Else
                    Exit Sub
            End Select

            _m6.Conexión.VariableSet("m6Mapa_Plano", sPlano, False)
            _m6.Conexión.VariableSet("m6Mapa_FX", nFX, False)
            _m6.Conexión.VariableSet("m6Mapa_FY", nFY, False)
            _m6.Conexión.VariableSet("m6Mapa_Nombre", sNombre, False)
            _m6.Conexión.VariableSet("m6Mapa_Comentario", sComentario, False)

            ' The "(Image)" marker goes in the variable, and the stream is stored separately
            ' through the connection's ImageSet, not the global store.
            _m6.Conexión.VariableSet("m6Mapa_Imagen", "(Image)", False)
            _m6.Conexión.ImageSet("m6Mapa_Imagen", msImagen)

            _m6.Conexión.VariableSet("m6Mapa_Tamaño", nTamaño, False)

            _m6.Conexión.ActualizarBDD(.AParams(m6Mapa.eParámetros.LinkDBUpd))
            ' Any m6LoginResult other than "0" after the update ends the session through
            ' LogOutToken.
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                Acció("LogOutToken")
            End If

        End With
    End Sub
    ''' <summary>
    ''' Handles a click on a map. The plan, name and comment are stored both as connection variables
    ''' and as globals with True, and then the click actions run. There is no M6EXE case here, so a
    ''' map click makes no login check.
    ''' </summary>
    Private Sub m6Mapa_Click(sender As Object, sPlano As String, sNombre As String, sComentario As String, msImagen As System.Windows.Media.Imaging.BitmapFrame, lRefresh As Boolean, nProcesoWF As Integer)

        With CType(sender, m6Mapa)
            If IsNothing(cnDefTPV) Then
                .Focus()
            Else
                cnDefTPV.Focus()
            End If
        End With


        With CType(sender, m6Mapa)

            _m6.Conexión.VariableSet("m6Mapa_Plano", sPlano, False)
            _m6.Conexión.VariableSet("m6Mapa_Nombre", sNombre, False)
            _m6.Conexión.VariableSet("m6Mapa_Comentario", sComentario, False)

            VariableSetGlobal("m6Mapa_Plano", sPlano, True)
            VariableSetGlobal("m6Mapa_Nombre", sNombre, True)
            VariableSetGlobal("m6Mapa_Comentario", sComentario, True)

            ' The active item's name is written only when LinkDB is set and the plan is not "...".
            ' And evaluates both tests every time.
            If Not String.IsNullOrEmpty(.LinkDB) And .Plano <> "..." Then
                _m6.Conexión.VariableSet(.LinkDB, .Activo.Nombre, False)
                VariableSetGlobal(.LinkDB, .Activo.Nombre, True)
            End If

            Dim aAcciónLink As m6Acción = Nothing

            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6LNK"

                        aAcciónLink = a

                    Case "M6ACC"
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = False
                        _CnLink = sender
                        _CnLinkS = .LinkDB
                        Acció(_m6.Conexión.ObtenerOutputSP(a.ObjetoAcción))
                        If "ZGW".IndexOf(Tipus) <> -1 Then _m6.Conexión.M6 = True
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)
                End Select
            Next

            If Not IsNothing(aAcciónLink) Then
                _CnFocusCT = Nothing
                _CnLink = sender
                _CnLinkS = .LinkDB
                ' Same link opening as in the other handlers, but the third argument to Mdi.Opció
                ' is False here, while the link and schedule clicks pass True.
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, False, "", 0, "", 0, "", False)
                _CT = False
            End If
        End With
    End Sub
#End Region
#Region "m6Pdf"
    ''' <summary>
    ''' Stores the event text reported by the PDF control under LinkDB. When VarSet is on, the
    ''' Boolean returned by VariableSetGlobal is kept as lBloqueja.
    ''' </summary>
    Private Sub m6Pdf_Changed(sender As Object, sEvento As String)
        Dim lBloqueja As Boolean = False

        With CType(sender, m6Pdf)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, sEvento, False)
                If .VarSet Then lBloqueja = VariableSetGlobal(.LinkDB, sEvento, False)
                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End Select
                Next
            End If
        End With

        ' Código_Changed runs only after all M6CT refreshes, and only when the global write
        ' returned True.
        If lBloqueja Then Código_Changed(Me)

    End Sub
#End Region
#Region "m6Picture"
    ''' <summary>
    ''' Handles a picture change. A picture bound to a DataRW is put into write state unless
    ''' m6AcciónData is "OK" or "CANCEL" or the DataRW is Mostrant. Its value is then stored, the
    ''' change actions run, and last of all IgualarData and Código_Changed may run.
    ''' </summary>
    Private Sub m6Picture_Changed(sender As Object)
        Dim lBloqueja As Boolean = False
        Dim lIgualaData As Boolean = False


        With CType(sender, m6Picture)
            If Not IsNothing(.DataRW) Then
                ' "OK" and "CANCEL" fall into an empty case, so during those the data state and
                ' IgualarData are left alone.
                Select Case _m6.Conexión.VariableGet("m6AcciónData")
                    Case "OK", "CANCEL"
                    Case Else
                        If Not (.DataRW.Mostrant) Then
                            .DataRW.EstatData = eEstatData.Escriure
                            lIgualaData = True
                        End If
                End Select
            End If

            If Not String.IsNullOrEmpty(.LinkDB) Then
                ' Only the color path captures the VariableSetGlobal result. The image path
                ' ignores it, so lBloqueja stays False for images.
                If .AParams(m6Picture.eParámetros.Color) = "S" Then
                    _m6.Conexión.VariableSet(.LinkDB, .ColorImagen, False)
                    If .VarSet Then lBloqueja = VariableSetGlobal(.LinkDB, .ColorImagen, False)
                Else
                    _m6.Conexión.VariableSet(.LinkDB, "(Image)", False)
                    ' Image pictures store the "(Image)" marker and the stream in the connection.
                    ' Global copies are made only when VarSet is on.
                    _m6.Conexión.ImageSet(.LinkDB, .Imagen)
                    If .VarSet Then
                        VariableSetGlobal(.LinkDB, "(Image)", False)
                        _m6.Conexión.M6Global.ImageSet(.LinkDB, .Imagen)
                    End If
                End If

                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ' Passes the picture's DataRW, so the refresh is scoped to that data
                            ' block. It may be Nothing.
                            ActualitzarControls(a.ObjetoAcción, .DataRW, False)
                    End Select
                Next
            End If

            ' IgualarData runs after the change actions and only when this handler switched the
            ' DataRW to Escriure.
            If lIgualaData Then .DataRW.IgualarData()
        End With
        If lBloqueja Then Código_Changed(Me)
    End Sub
    ''' <summary>
    ''' Starts a drag from a picture. Focus moves to the TPV control or the picture, and then each
    ''' M6RV action supplies a link string from ObtenerOutputSP. Other action types are ignored.
    ''' </summary>
    Private Sub m6Picture_Drag(sender As Object)
        With CType(sender, m6Picture)
            If IsNothing(cnDefTPV) Then
                .Focus()
            Else
                cnDefTPV.Focus()
            End If



            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6RV"

                        Dim sLink As String = _m6.Conexión.ObtenerOutputSP(a.ObjetoAcción)

                        ' An empty or null output skips the drag, so a procedure can cancel it by
                        ' returning nothing.
                        If Not String.IsNullOrEmpty(sLink) Then .DoDrag(sLink, .Imagen)
                End Select
            Next

        End With
    End Sub
#End Region
#Region "m6PortCom"
    ''' <summary>
    ''' With an empty LinkDB nothing is stored and no action runs. The port text goes to the
    ''' connection variable only.
    ''' </summary>
    Private Sub m6PortCom_Changed(sender As Object)
        With CType(sender, m6PortCom)
            If Not String.IsNullOrEmpty(.LinkDB) Then
                _m6.Conexión.VariableSet(.LinkDB, .Texto, False)


                For Each a As m6Acción In .AccionesChanged
                    Select Case a.TipoAcción
                        Case "M6CT"
                            ActualitzarControls(a.ObjetoAcción, Nothing, False)
                    End Select
                Next
            End If
        End With
    End Sub
#End Region
#Region "m6Schedulle"
    ''' <summary>
    ''' Saves a change to a schedule entry. The ID, start, end, duration, resources and all-day flag
    ''' are stored as connection variables, then the LinkDBUpd statement runs and the login result
    ''' is checked.
    ''' </summary>
    Private Sub m6Schedulle_Actualizar(sender As Object, sID As String, dInicio As Date, dFin As Date, nDuración As Integer, sRecursos As String, lAllDay As Boolean)

        With CType(sender, m6Schedulle)

            _m6.Conexión.VariableSet("m6Schedulle_ID", sID, False)
            _m6.Conexión.VariableSet("m6Schedulle_Inicio", dInicio, False)
            ' Compared with Nothing, a Date means its default value and a String means null or "".
            ' Those values are stored as an empty variable. The duration is always stored, as a
            ' removal reports it as 0.
            If dFin <> Nothing Then _m6.Conexión.VariableSet("m6Schedulle_Fin", dFin, False) Else _m6.Conexión.VariableSet("m6Schedulle_Fin", "", False)
            _m6.Conexión.VariableSet("m6Schedulle_Duración", nDuración, False)
            If sRecursos <> Nothing Then _m6.Conexión.VariableSet("m6Schedulle_Recursos", sRecursos, False) Else _m6.Conexión.VariableSet("m6Schedulle_Recursos", "", False)
            ' Stored as 1 or 0, like the grid check flag.
            _m6.Conexión.VariableSet("m6Schedulle_AllDay", IIf(lAllDay, 1, 0), False)

            _m6.Conexión.ActualizarBDD(.AParams(m6Schedulle.eParámetros.LinkDBUpd))
            If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                Acció("LogOutToken")
            End If

        End With
    End Sub
    ''' <summary>
    ''' Handles a click on a schedule entry. m6Schedulle_Open records whether the entry is being
    ''' opened, and the ID is stored for the click actions.
    ''' </summary>
    Private Sub m6Schedulle_Click(sender As Object, sID As String, lOpen As Boolean)
        With CType(sender, m6Schedulle)

            _m6.Conexión.VariableSet("m6Schedulle_Open", IIf(lOpen, 1, 0), False)
            _m6.Conexión.VariableSet("m6Schedulle_ID", sID, False)
            ' The ID is published globally only when the entry is opened.
            If lOpen Then VariableSetGlobal("m6Schedulle_ID", sID, False)

            Dim aAcciónLink As m6Acción = Nothing

            For Each a As m6Acción In .AccionesClick
                Select Case a.TipoAcción
                    Case "M6LNK"
                        ' An M6LNK is remembered only when lOpen is True, so a plain click never
                        ' opens the linked form.
                        If lOpen Then
                            aAcciónLink = a
                        End If
                    Case "M6CT"
                        ActualitzarControls(a.ObjetoAcción, Nothing, False)


                    Case "M6EXE"
                        _m6.Conexión.ActualizarBDD(a.ObjetoAcción)
                        If _m6.Conexión.M6Global.VariableGet("m6LoginResult", False) <> "0" Then
                            ' On logout the pending link is dropped and the remaining actions are
                            ' skipped.
                            aAcciónLink = Nothing
                            Acció("LogOutToken")
                            Exit For
                        End If
                End Select
            Next

            ' Opens the linked form the same way the link control does, with True as the third
            ' argument to Mdi.Opció.
            If Not IsNothing(aAcciónLink) Then
                _CnFocusCT = Nothing
                _CnLink = sender
                _CnLinkS = .LinkDB
                Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
                _CT = False
            End If
        End With

    End Sub
#End Region
#End Region
End Class
