' Provides the shared base for child forms hosted in the MainWindow. Setting Tipus creates the
' matching WPF UserControl, and Show(True) or a "?" Form assignment loads the form definition
' through the m6ConexiónDB connection. That definition's actions become buttons on both toolbars
' (tbh and tbv). EstatForm decides which buttons are visible or enabled, and a real state change
' repaints them through ButtonsTbr. Variables are kept in per-form lists, or in the owning
' cFrmMultiform's lists when one is set, and every write is mirrored into the connection's
' M6Global store. Subclasses supply Acció, Load, ActivarFrm and the other MustOverride members;
' Tipus must be set before Show, which returns early while frm is Nothing.
Imports System.Windows
Imports System.Windows.Input

Friend MustInherit Class cFrm
    ''' <summary>
    ''' The hosted view, built by the Tipus setter. It stays Nothing for a report form ("R") in
    ''' cloud mode; Show lets only that case through without a view.
    ''' </summary>
    Friend frm As System.Windows.Controls.UserControl
    ''' <summary>
    ''' When set, Tab on a form whose type has no grid of its own sends focus here instead of moving
    ''' to the next element (see KeyData).
    ''' </summary>
    Friend cnDefTPV As m6Text = Nothing
    ''' <summary>
    ''' Rebuilt from scratch each time VariableSetGlobal receives an m6VarSet list with lLink True;
    ''' entries named m6NavList are left out.
    ''' </summary>
    Protected _VariablesM6LNK As New List(Of m6Variables)

    ''' <summary>
    ''' ObjetoDB of the form's M6ACT action, captured while the toolbars are built; ButtonsTbr runs
    ''' it through Acció on activation when no other action is pending.
    ''' </summary>
    Protected _AccióACT As String = ""
    Protected _AccióSCR As String = ""
    Protected _CT As Boolean = False
    ''' <summary>
    ''' Action in progress. While it is empty, ButtonsTbr rebuilds the toolbars first and may fire
    ''' the M6ACT command, and GravarLog(sLinkDB, …) queues nothing.
    ''' </summary>
    Protected _Acció As String = ""
    ''' <summary>
    ''' ObjetoDB of the M6CLS action, captured in LlegirForm.
    ''' </summary>
    Protected _AccióCLS As String = ""
    ''' <summary>
    ''' Set by Activar; Show(False) does nothing until this is True.
    ''' </summary>
    Protected _Activado As Boolean = False
    ''' <summary>
    ''' Set in place of an Editar button when a tree form ("A") has an M6UPD action, during the
    ''' first toolbar's pass in EstablirButtonsTbr.
    ''' </summary>
    Protected _HasDrop As Boolean = False

    ''' <summary>
    ''' ObjetoDB of the M6OPN action; LlegirForm passes it to ActualizarBDD as soon as it is read.
    ''' </summary>
    Private _AccióOPN As String = ""
    Private ReadOnly _CódigoLCK As String = ""

    ''' <summary>
    ''' Entries queued by GravarLog(sLinkDB, sValor, sAcción) and written, then emptied, by
    ''' GravarLog().
    ''' </summary>
    Private ReadOnly _Logs As New List(Of LogC)

    ''' <summary>
    ''' The member order matters. ButtonsTbr passes the state as its integer to AccesoBotones:
    ''' Afegir 0, Llegir 1, Escriure 2, Borrar 3, Duplicar 4, NoDefinit 5. Código_Changed also
    ''' compares the state with 0, which is Afegir.
    ''' </summary>
    Friend Enum eEstatForm
        Afegir
        Llegir
        Escriure
        Borrar
        Duplicar
        NoDefinit
    End Enum
    Private _Doc As DataSet = Nothing
    ''' <summary>
    ''' Workflow data. LlegirForm fills it from the definition's first WorkFlows entry; Show(True)
    ''' may instead copy it from the origin form.
    ''' </summary>
    Private _AccesoWF As Boolean = False, _AcciónWF As String = ""
    Private _Codi As String = ""
    ''' <summary>
    ''' Declared WithEvents so that _Connexió_Esperar can handle the connection's Esperar event.
    ''' </summary>
    Private WithEvents _Connexió As m6ConexiónDB

    ' Variables
    Private _EstatForm As eEstatForm = eEstatForm.NoDefinit
    ''' <summary>
    ''' Id of the form definition passed to LeerForm and published as the global m6Form. A value of
    ''' 0 switches workflow off in LlegirForm.
    ''' </summary>
    Private _Form As Integer = 0
    ''' <summary>
    ''' Stays -1 until assigned. Its text tags link variables, and the variables set from an
    ''' m6VarSet list.
    ''' </summary>
    Private _Handle As Integer = -1
    ''' <summary>
    ''' Handle of the form this one was opened from. Show(True) looks it up through Mdi.GetForm to
    ''' inherit that form's workflow.
    ''' </summary>
    Private _HandleOrigen As Integer = -1
    Private _HasCodi As Boolean = False
    Private _Labels As Boolean = False
    Private _Mdi As MainWindow
    Private _OpcióDef As Boolean = True
    Private _ProcesoWF As Integer = 0
    Private _CnM6_OP As String = ""
    Private _TextEnCurs As IInputElement
    ''' <summary>
    ''' One-letter form type. The Tipus setter maps it to a view, and many branches below test it.
    ''' Blank selects the menu view.
    ''' </summary>
    Private _Tipus As Char = " "
    Private _Variables As New List(Of m6Variables),
            _VariablesLink As New List(Of m6Variables)
    Private _WorkFlow As Boolean = False

    ''' <summary>
    ''' When a multiform is set, variable writes go to its lists, and option changes reload its
    ''' controls.
    ''' </summary>
    Private _FrmMultiform As cFrmMultiform = Nothing,
            _OpciónSet As Boolean = False

    ''' <summary>
    ''' Setting the DataSet also enables or disables the DOC button on both toolbars, so _Mdi must
    ''' already be set.
    ''' </summary>
    Protected Property Doc() As DataSet
        Get
            Return _Doc
        End Get
        Set(ByVal Value As DataSet)
            _Doc = Value
            _Mdi.tbh.ButtonEnabled("DOC", Not IsNothing(_Doc))
            _Mdi.tbv.ButtonEnabled("DOC", Not IsNothing(_Doc))
        End Set
    End Property
    Protected Property AccesoWF() As Boolean
        Get
            Return _AccesoWF
        End Get
        Set(ByVal Value As Boolean)
            _AccesoWF = Value
        End Set
    End Property
    Protected ReadOnly Property AcciónWF() As String
        Get
            Return _AcciónWF
        End Get
    End Property
    ''' <summary>
    ''' Setting the code refreshes the title button to the form title, a space and the code. On a
    ''' workflow form it also reruns EstatWF. Both _Mdi and the connection's form data must be
    ''' loaded first.
    ''' </summary>
    Friend Property Codi() As String
        Get
            Return _Codi
        End Get
        Set(ByVal Value As String)
            _Codi = Value
            _Mdi.btnForm.Content = _Connexió.DatosForm.Form.Titulo + " " + Codi
            If _WorkFlow Then
                EstatWF()
            End If
        End Set
    End Property
    Friend Property Connexió() As m6ConexiónDB
        Get
            Return _Connexió
        End Get
        Set(value As m6ConexiónDB)
            _Connexió = value
        End Set
    End Property
    ''' <summary>
    ''' Repaints the toolbars only on a real change, and only while the view exists and is enabled.
    ''' Assigning the current value again does nothing.
    ''' </summary>
    Protected Property EstatForm() As eEstatForm
        Get
            Return _EstatForm
        End Get
        Set(ByVal Value As eEstatForm)
            If Value <> _EstatForm Then
                _EstatForm = Value
                If Not IsNothing(frm) AndAlso frm.IsEnabled Then
                    ButtonsTbr(False)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only a "?" form reads its definition here, so Tipus must be set before Form for that to
    ''' happen. Other types wait for Show(True) to call LlegirForm.
    ''' </summary>
    Friend Property Form() As Integer
        Get
            Return _Form
        End Get
        Set(ByVal Value As Integer)
            _Form = Value
            If _Tipus = "?" Then
                LlegirForm()
            End If
        End Set
    End Property
    Friend Property Handle() As Integer
        Get
            Return _Handle
        End Get
        Set(value As Integer)
            _Handle = value
        End Set
    End Property
    Friend Property HandleOrigen() As Integer
        Get
            Return _HandleOrigen
        End Get
        Set(value As Integer)
            _HandleOrigen = value
        End Set
    End Property
    Protected Property HasCodi() As Boolean
        Get
            Return _HasCodi
        End Get
        Set(value As Boolean)
            _HasCodi = value
        End Set
    End Property
    Protected Property Labels() As Boolean
        Get
            Return _Labels
        End Get
        Set(value As Boolean)
            _Labels = value
        End Set
    End Property
    Friend Property Mdi() As MainWindow
        Get
            Return _Mdi
        End Get
        Set(ByVal Value As MainWindow)
            _Mdi = Value
        End Set
    End Property
    Friend Property OpcióDef() As Boolean
        Get
            Return _OpcióDef
        End Get
        Set(ByVal Value As Boolean)
            _OpcióDef = Value
        End Set
    End Property
    Protected ReadOnly Property ProcesoWF() As Integer
        Get
            Return _ProcesoWF
        End Get
    End Property
    Friend Property CnM6_OP() As String
        Get
            Return _CnM6_OP
        End Get
        Set(ByVal Value As String)
            _CnM6_OP = Value
        End Set
    End Property
    Public Property TextEnCurs() As IInputElement
        Get
            Return _TextEnCurs
        End Get
        Set(ByVal Value As IInputElement)
            _TextEnCurs = Value
        End Set
    End Property
    ''' <summary>
    ''' Each assignment builds a new view and replaces the old one. Letters without a case of their
    ''' own get the maintenance view. When Rutinas.TPV is set, the query and data views get Táctil
    ''' as the opposite of Rutinas.NoTáctil.
    ''' </summary>
    Friend Property Tipus() As Char
        Get
            Return _Tipus
        End Get
        Set(ByVal Value As Char)
            _Tipus = Value
            Select Case _Tipus
                Case " "
                    frm = New frmMenú
                Case "A"
                    frm = New frmArbol
                Case "C"
                    frm = New frmConsulta
                    If Not String.IsNullOrEmpty(Rutinas.TPV) Then CType(frm, frmConsulta).Táctil = Not Rutinas.NoTáctil
                Case "D"
                    frm = New frmData
                    If Not String.IsNullOrEmpty(Rutinas.TPV) Then CType(frm, frmData).Táctil = Not Rutinas.NoTáctil
                Case "K"
                    frm = New frmKPIs
                Case "F"
                    frm = New frmMultiform
                Case "H"
                    frm = New frmDashboard
                Case "O"
                    frm = New frmOLA
                Case "N"
                    frm = New frmMantenimiento
                Case "R"
                    ' In cloud mode a report form gets no view. Show's cloud branch accepts this
                    ' "R" case with frm still Nothing.
                    If Cloud Then
                        frm = Nothing
                    Else
                        frm = New frmReport
                    End If
                Case "T"
                    frm = New frmTabla
                Case "?", "X"
                    frm = New frmBrowser
                Case Else
                    frm = New frmMantenimiento
            End Select
        End Set

    End Property
    Friend Property Variables() As List(Of m6Variables)
        Get
            Return _Variables
        End Get
        Set(ByVal Value As List(Of m6Variables))
            _Variables = Value
        End Set
    End Property
    Friend Property VariablesLink() As List(Of m6Variables)
        Get
            Return _VariablesLink
        End Get
        Set(ByVal Value As List(Of m6Variables))
            _VariablesLink = Value
        End Set
    End Property
    Protected ReadOnly Property WorkFlow() As Boolean
        Get
            Return _WorkFlow
        End Get
    End Property
    Friend Property Multiform() As cFrmMultiform
        Get
            Return _FrmMultiform
        End Get
        Set(ByVal Value As cFrmMultiform)
            _FrmMultiform = Value
        End Set
    End Property
    Friend Property OpciónSet() As Boolean
        Get
            Return _OpciónSet
        End Get
        Set(Value As Boolean)
            _OpciónSet = Value
        End Set
    End Property
    ''' <summary>
    ''' Finds the position of _Tipus in the letter list and takes the digit at the same position in
    ''' the digit string. Unless Value equals the code paired with that digit, the type falls back
    ''' to blank. Only the field changes: the Tipus setter is bypassed, so no new view is built.
    ''' _Tipus must be one of the listed letters, because Substring rejects the -1 that IndexOf
    ''' returns for anything else.
    ''' </summary>
    Friend WriteOnly Property sx() As String
        Set(ByVal Value As String)
            Dim lIndex As Integer, lSX As String

            lIndex = "ABCDFKLMNOPRTVWXSH".IndexOf(_Tipus)
            lSX = "101123002303110001".Substring(lIndex, 1)

            If lSX = "0" And Value <> "33" Then _Tipus = " "
            If lSX = "1" And Value <> "89" Then _Tipus = " "
            If lSX = "2" And Value <> "26" Then _Tipus = " "
            If lSX = "3" And Value <> "37" Then _Tipus = " "
        End Set
    End Property
    ''' <summary>
    ''' Reads straight from the loaded definition, so the connection's form data must exist.
    ''' </summary>
    Friend ReadOnly Property Título() As String
        Get
            Return _Connexió.DatosForm.Form.Titulo
        End Get
    End Property

    Friend Property MenúTítulo() As String
        Get
            Return _MenúTítulo
        End Get
        Set(ByVal value As String)
            _MenúTítulo = value
        End Set
    End Property
    Private _MenúTítulo As String = ""
    Friend Property MenúTítuloPerfil() As Integer
        Get
            Return _MenúTítuloPerfil
        End Get
        Set(ByVal value As Integer)
            _MenúTítuloPerfil = value
        End Set
    End Property
    Private _MenúTítuloPerfil As Integer = 0
    ''' <summary>
    ''' Also enables or disables the left and close buttons and shows or hides option item 0 in the
    ''' options menu. ButtonsTbr keeps respecting this value afterwards.
    ''' </summary>
    Friend Property CanClose() As Boolean
        Get
            Return _CanClose
        End Get
        Set(ByVal value As Boolean)
            _CanClose = value
            _Mdi.btnLeft.IsEnabled = value
            _Mdi.btnClose.IsEnabled = value

            _Mdi.mnOpciones.Visible(0, _CanClose)
            ' The option buttons follow CanClose only while item 0 is the default option.
            If _Mdi.mnOpciones.Defecto Is _Mdi.mnOpciones.Items(0) Then
                _Mdi.btnOpciónH.IsEnabled = _CanClose
                _Mdi.btnOpciónV.IsEnabled = _CanClose
            End If
        End Set
    End Property
    Private _CanClose As Boolean = True
    Friend Property DataRW() As m6DataRW
        Get
            Return _DataRW
        End Get
        Set(ByVal Value As m6DataRW)
            _DataRW = Value
        End Set
    End Property
    Private _DataRW As m6DataRW = Nothing

    ''' <summary>
    ''' Re-reads the multiform's data only outside Afegir (0) and Escriure. For example, a code
    ''' change in Llegir triggers Releer, while one made while adding or writing does not.
    ''' </summary>
    Protected Sub Código_Changed(ByVal cnx As cFrm)
        If Not IsNothing(_FrmMultiform) Then
            If _EstatForm <> 0 And _EstatForm <> cFrm.eEstatForm.Escriure Then _FrmMultiform.Releer(cnx)
        End If
    End Sub
    ''' <summary>
    ''' Relays the connection's wait signal to the main window.
    ''' </summary>
    Private Sub _Connexió_Esperar(l As Boolean) Handles _Connexió.Esperar
        Mdi.Esperar(l)
    End Sub
    ''' <summary>
    ''' Returns True when the main window has no login variables. Otherwise it resolves the user id
    ''' and mail variable names through VariableGet and passes them, with the action and the
    ''' password, to the connection; the connection's answer becomes the result.
    ''' </summary>
    Protected Function AccióLogin() As Boolean
        Dim lOk As Boolean = True

        If Not IsNothing(_Mdi.VarsLogin) Then
            lOk = _Connexió.AcciónLogin(_Mdi.VarsLogin.Acción,
                                        VariableGet(_Mdi.VarsLogin.UserID),
                                        VariableGet(_Mdi.VarsLogin.Mail),
                                        _Mdi.VarsLogin.Password)
        End If
        Return lOk
    End Function
    ''' <summary>
    ''' Makes this form the active child, republishes its globals and rebuilds the toolbars, then
    ''' lets the subclass activate its view before repainting the button states.
    ''' </summary>
    Public Sub Activar()
        With _Mdi
            .ActiveMdiChild = Me

            ' A "B" form leaves m6BoxResult and the title button as they were.
            If _Tipus <> "B" Then
                VariableSetGlobal("m6BoxResult", .m6BoxResult)
                .btnForm.Content = _Connexió.DatosForm.Form.Titulo + " " + Codi
            End If
        End With

        ' The toolbars are built before ActivarFrm so that the subclass works with fresh buttons.
        EstablirButtonsTbr()
        VariableSetGlobal("m6Form", _Form.ToString)

        ActivarFrm()

        ' Multiform views ("F") skip the repaint. The ActiveMdiChild check skips it too if another
        ' form became active during ActivarFrm.
        If _Tipus <> "F" Then
            If Me Is _Mdi.ActiveMdiChild Then ButtonsTbr(True)
        End If

        _Activado = True
        ' The owning multiform is marked active as well, so its own Show(False) calls are not
        ' ignored.
        If Not IsNothing(_FrmMultiform) Then _FrmMultiform._Activado = True
    End Sub

    ''' <summary>
    ''' Clears both toolbars and adds one button for each action code without a built-in meaning.
    ''' These buttons carry no Login object, unlike the ones EstablirButtonsTbr adds.
    ''' </summary>
    Private Sub ButtonsEspecials()
        With _Mdi
            .tbh.Inicializar()
            .tbv.Inicializar()
            For Each aAcción As Datos.Datos.Accion In _Connexió.DatosForm.Acciones
                ' The built-in codes are listed only to keep them out of Case Else. Of these, only
                ' M6SCR and M6ACT store anything.
                Select Case aAcción.Accion
                    Case "M6LEA", "M6LEC"
                    Case "M6SEL"
                    Case "M6INS"
                    Case "M6DEL"
                    Case "M6UPD"
                    Case "M6DUP"
                    Case "M6OK", "M6OK2"
                    Case "M6ESC"
                    Case "M6RPT"
                    Case "M6CTI"
                    Case "M6CTU"
                    Case "M6OLA"
                    Case "M6LCK"
                    Case "M6WEB"
                    Case "M6VAX"
                    Case "M6VVI"
                    Case "M6OPN"
                    Case "M6CLS"
                    Case "M6SCR"
                        _AccióSCR = aAcción.ObjetoDB
                    Case "M6ACT"
                        _AccióACT = aAcción.ObjetoDB
                    Case Else
                        ' The button key is the action code padded to five characters, then
                        ' ObjetoDB, Final, FormLink and ObjetoDBFinal, then the Sel, Upd and Ins
                        ' flags as 1 or 0, all joined by "·". For example, code "AB" with ObjetoDB
                        ' "X" gives a key starting "AB   ·X·". HiHaAcció splits such keys back
                        ' apart.
                        .tbh.AddButton(aAcción.Accion.PadRight(5, " ") & "·" &
                                       aAcción.ObjetoDB & "·" &
                                       aAcción.Final & "·" &
                                       aAcción.FormLink & "·" &
                                       aAcción.ObjetoDBFinal & "·" &
                                       IIf(aAcción.EnableSel, 1, 0) & "·" &
                                       IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                       IIf(aAcción.EnableIns, 1, 0), aAcción.ToolTip)
                        .tbv.AddButton(aAcción.Accion.PadRight(5, " ") & "·" &
                                       aAcción.ObjetoDB & "·" &
                                       aAcción.Final & "·" &
                                       aAcción.FormLink & "·" &
                                       aAcción.ObjetoDBFinal & "·" &
                                       IIf(aAcción.EnableSel, 1, 0) & "·" &
                                       IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                       IIf(aAcción.EnableIns, 1, 0), aAcción.ToolTip)
                End Select
            Next
        End With
    End Sub
    ''' <summary>
    ''' Repaints both toolbars for the current EstatForm and _Tipus. lAct is True when the call
    ''' comes from Activar; only then can the M6ACT command run.
    ''' </summary>
    Private Sub ButtonsTbr(ByVal lAct As Boolean)
        Dim nEF As eEstatForm

        With _Mdi
            ' These buttons can only be switched off here, never on, so CanClose False keeps them
            ' disabled.
            .btnLeft.IsEnabled = .btnLeft.IsEnabled And _CanClose
            .btnClose.IsEnabled = .btnClose.IsEnabled And _CanClose
        End With

        ' With no action in progress, the toolbars are first rebuilt from the definition.
        If String.IsNullOrEmpty(_Acció) Then EstablirButtonsTbr()
        ' The state badge is reset to "None" first; NoDefinit has no case and keeps that value.
        With _Mdi.btnForm0
            .Tipo = "None"
            Select Case EstatForm
                Case eEstatForm.Afegir
                    .Tipo = "New"
                Case eEstatForm.Borrar
                    .Tipo = "Del"
                Case eEstatForm.Duplicar
                    .Tipo = "Dup"
                Case eEstatForm.Escriure
                    .Tipo = "Edit"
                Case eEstatForm.Llegir
                    .Tipo = "Codigo"
            End Select
        End With

        ' The integer form of the state goes to AccesoBotones; for example, Escriure passes 2.
        nEF = CInt(EstatForm)
        With _Mdi.tbh
            .AccesoBotones(nEF, Tipus)
            Select Case _Tipus
                Case "M"
                    ' For "M" forms, OK and Cancel appear only while adding or writing. During
                    ' those states NouCodi and Afegir are disabled.
                    Dim lÉsBuscar As Boolean

                    nEF = CInt(EstatForm)
                    lÉsBuscar = (EstatForm = eEstatForm.Afegir Or EstatForm = eEstatForm.Escriure)
                    .ButtonVisible("OK", lÉsBuscar, Nothing)
                    .ButtonVisible("Cancel", lÉsBuscar, Nothing)

                    .ButtonEnabled("NouCodi", _HasCodi And Not lÉsBuscar)
                    .ButtonEnabled("Afegir", Not lÉsBuscar)
                    ' The same flag is reused. It is now True only when the form is neither adding
                    ' nor writing and the state is defined. For example, Llegir enables Editar,
                    ' Borrar and Duplicar, while NoDefinit disables all three.
                    lÉsBuscar = Not lÉsBuscar And (EstatForm <> eEstatForm.NoDefinit)
                    .ButtonEnabled("Editar", lÉsBuscar)
                    .ButtonEnabled("Borrar", lÉsBuscar)
                    .ButtonEnabled("Duplicar", lÉsBuscar)
                Case "L", "P"
                    ' For "L" and "P" forms, OK and Cancel show once EstablirButtonsTbr has stored
                    ' action data in TagOK or TagCancel, that is, once the tag differs from the
                    ' bare word.
                    .ButtonVisible("OK", (.TagOK <> "OK"), Nothing)
                    .ButtonVisible("Cancel", (.TagCancel <> "Cancel"), Nothing)
                Case "T"
                    .ButtonVisible("OK", True, Nothing)
                    .ButtonVisible("Cancel", True, Nothing)
                Case "Y"
                    .ButtonVisible("OK", True, Nothing)
                    .ButtonVisible("Cancel", True, Nothing)
                Case "C"
            End Select

            .ButtonVisible("Expandir", _Labels, Nothing)
            .ButtonVisible("Contraer", _Labels, Nothing)
            .ButtonVisible("DOC", Not IsNothing(_Doc), Nothing)
        End With

        ' The same rules are applied to the second toolbar so that both stay in step.
        With _Mdi.tbv
            .AccesoBotones(nEF, Tipus)
            Select Case _Tipus
                Case "M"
                    Dim lÉsBuscar As Boolean

                    lÉsBuscar = (EstatForm = eEstatForm.Afegir Or EstatForm = eEstatForm.Escriure)
                    .ButtonVisible("OK", lÉsBuscar, Nothing)
                    .ButtonVisible("Cancel", lÉsBuscar, Nothing)

                    .ButtonEnabled("NouCodi", _HasCodi And Not lÉsBuscar)
                    .ButtonEnabled("Afegir", Not lÉsBuscar)
                    lÉsBuscar = Not lÉsBuscar And (EstatForm <> eEstatForm.NoDefinit)
                    .ButtonEnabled("Editar", lÉsBuscar)
                    .ButtonEnabled("Borrar", lÉsBuscar)
                    .ButtonEnabled("Duplicar", lÉsBuscar)
                Case "L", "P"
                    .ButtonVisible("OK", (.TagOK <> "OK"), Nothing)
                    .ButtonVisible("Cancel", (.TagCancel <> "Cancel"), Nothing)
                Case "T"
                    .ButtonVisible("OK", True, Nothing)
                    .ButtonVisible("Cancel", True, Nothing)
                Case "Y"
                    .ButtonVisible("OK", True, Nothing)
                    .ButtonVisible("Cancel", True, Nothing)
                Case "C"
            End Select

            .ButtonVisible("Expandir", _Labels, Nothing)
            .ButtonVisible("Contraer", _Labels, Nothing)
            .ButtonVisible("DOC", Not IsNothing(_Doc), Nothing)
        End With

        ' Runs the M6ACT object through Acció using the same key layout ("M6CT" padded to five
        ' characters, then "·"). This happens only on activation and only with no action pending.
        If lAct And String.IsNullOrEmpty(_Acció) Then
            If Not String.IsNullOrEmpty(_AccióACT) Then Call Acció("M6CT ·" + _AccióACT)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds both toolbars from the form's action list. Each shown or added button gets a Login
    ''' built from its action's login fields. Built-in codes toggle the standard buttons, and other
    ''' codes become custom buttons. For "?" forms both toolbars stay empty after Inicializar.
    ''' </summary>
    Private Sub EstablirButtonsTbr()
        Dim aAcción As Datos.Datos.Accion,
            aLogin As Login,
            sAcción As String

        ' PerfilK(True) runs first, and only when M6Global holds keys and the form has actions.
        If Connexió.M6Global.Claves.Count > 0 And Connexió.DatosForm.Acciones.Count > 0 Then Connexió.PerfilK(True)

        With _Mdi.tbh
            .Inicializar()
            If _Tipus <> "?" Then
                .ButtonVisible("Expandir", _Labels, Nothing)
                .ButtonVisible("Contraer", _Labels, Nothing)
                .ButtonVisible("DOC", Not IsNothing(_Doc), Nothing)
                For Each aAcción In _Connexió.DatosForm.Acciones

                    aLogin = New Login(aAcción.m6LoginAcción, aAcción.m6LoginUserID, aAcción.m6LoginPassword, aAcción.m6LoginMail, aAcción.m6LoginActivo)
                    sAcción = aAcción.Accion
                    Select Case sAcción
                        Case "M6LEA", "M6LEC", "M6SEL"
                            ' Reading or selecting actions make NouCodi visible only on "M" forms.
                            .ButtonVisible("NouCodi", (_Tipus = "M"), aLogin)

                        Case "M6INS"
                            ' Add, delete and edit buttons stay hidden on data forms ("D").
                            .ButtonVisible("Afegir", (_Tipus <> "D"), aLogin)
                        Case "M6DEL"
                            .ButtonVisible("Borrar", (_Tipus <> "D"), aLogin)
                        Case "M6UPD"
                            ' On this toolbar only, a tree form sets _HasDrop for M6UPD instead of
                            ' showing Editar.
                            If Tipus = "A" Then
                                _HasDrop = True
                            Else
                                .ButtonVisible("Editar", (_Tipus <> "D"), aLogin)
                            End If
                        Case "M6DUP"
                            .ButtonVisible("Duplicar", True, aLogin)

                        Case "M6OK", "M6OK2"
                            ' Types M, D, T, P, N and L keep the OK action's data in TagOK instead
                            ' of showing the button. ButtonsTbr later uses TagOK to decide OK
                            ' visibility for "L" and "P".
                            If "MDTPNL".IndexOf(_Tipus) = -1 Then
                                .ButtonVisible("OK", True, aLogin)
                            Else
                                .TagOK = "OK·" &
                                          aAcción.ObjetoDB & "·" &
                                          aAcción.Final & "·" &
                                          aAcción.FormLink & "·" &
                                          aAcción.ObjetoDBFinal & "·" &
                                          IIf(aAcción.EnableSel, 1, 0) & "·" &
                                          IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                          IIf(aAcción.EnableIns, 1, 0)
                            End If
                        Case "M6ESC"
                            If "MDTPNL".IndexOf(_Tipus) = -1 Then
                                .ButtonVisible("Cancel", True, aLogin)
                            Else
                                .TagCancel = "Cancel·" &
                                              aAcción.ObjetoDB & "·" &
                                              aAcción.Final & "·" &
                                              aAcción.FormLink & "·" &
                                              aAcción.ObjetoDBFinal & "·" &
                                              IIf(aAcción.EnableSel, 1, 0) & "·" &
                                              IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                              IIf(aAcción.EnableIns, 1, 0)
                            End If

                        ' These codes produce no button on either toolbar.
                        Case "M6RPT"
                        Case "M6CTI"
                        Case "M6CTU"
                        Case "M6OLA"
                        Case "M6LCK"
                        Case "M6WEB"
                        Case "M6VAX"
                        Case "M6VVI"

                        Case "M6OPN"
                        Case "M6CLS"

                        Case "M6SCR"
                            _AccióSCR = aAcción.ObjetoDB
                        Case "M6ACT"
                            _AccióACT = aAcción.ObjetoDB
                        Case Else
                            ' Custom buttons carry the action's Login so that access to them can
                            ' be checked.
                            With .AddButton(aAcción.Accion.PadRight(5, " ") & "·" &
                                            aAcción.ObjetoDB & "·" &
                                            aAcción.Final & "·" &
                                            aAcción.FormLink & "·" &
                                            aAcción.ObjetoDBFinal & "·" &
                                            IIf(aAcción.EnableSel, 1, 0) & "·" &
                                            IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                            IIf(aAcción.EnableIns, 1, 0), aAcción.ToolTip)
                                .Login = aLogin
                            End With
                    End Select
                Next
            End If
        End With

        With _Mdi.tbv
            .Inicializar()
            If _Tipus <> "?" Then
                .ButtonVisible("Expandir", _Labels, Nothing)
                .ButtonVisible("Contraer", _Labels, Nothing)
                .ButtonVisible("DOC", Not IsNothing(_Doc), Nothing)

                For Each aAcción In _Connexió.DatosForm.Acciones
                    aLogin = New Login(aAcción.m6LoginAcción, aAcción.m6LoginUserID, aAcción.m6LoginPassword, aAcción.m6LoginMail, aAcción.m6LoginActivo)
                    sAcción = aAcción.Accion
                    Select Case sAcción
                        Case "M6LEA", "M6LEC", "M6SEL"
                            .ButtonVisible("NouCodi", (_Tipus = "M"), aLogin)
                        Case "M6INS"
                            .ButtonVisible("Afegir", (_Tipus <> "D"), aLogin)
                        Case "M6DEL"
                            .ButtonVisible("Borrar", (_Tipus <> "D"), aLogin)
                        Case "M6UPD"
                            ' This toolbar shows Editar on tree forms too, because _HasDrop is
                            ' handled only in the first toolbar's pass.
                            .ButtonVisible("Editar", (_Tipus <> "D"), aLogin)
                        Case "M6DUP"
                            .ButtonVisible("Duplicar", True, aLogin)
                        Case "M6OK", "M6OK2"
                            If "MDTPNL".IndexOf(_Tipus) = -1 Then
                                .ButtonVisible("OK", True, aLogin)
                            Else
                                .TagOK = "OK·" &
                                          aAcción.ObjetoDB & "·" &
                                          aAcción.Final & "·" &
                                          aAcción.FormLink & "·" &
                                          aAcción.ObjetoDBFinal & "·" &
                                          IIf(aAcción.EnableSel, 1, 0) & "·" &
                                          IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                          IIf(aAcción.EnableIns, 1, 0)
                            End If
                        Case "M6ESC"
                            If "MDTPNL".IndexOf(_Tipus) = -1 Then
                                .ButtonVisible("Cancel", True, aLogin)
                            Else
                                .TagCancel = "Cancel·" &
                                              aAcción.ObjetoDB & "·" &
                                              aAcción.Final & "·" &
                                              aAcción.FormLink & "·" &
                                              aAcción.ObjetoDBFinal & "·" &
                                              IIf(aAcción.EnableSel, 1, 0) & "·" &
                                              IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                              IIf(aAcción.EnableIns, 1, 0)
                            End If

                        Case "M6RPT"
                        Case "M6CTI"
                        Case "M6CTU"
                        Case "M6OLA"
                        Case "M6LCK"
                        Case "M6WEB"
                        Case "M6VAX"
                        Case "M6VVI"

                        Case "M6OPN"
                        Case "M6CLS"

                        Case "M6SCR"
                            _AccióSCR = aAcción.ObjetoDB
                        Case "M6ACT"
                            _AccióACT = aAcción.ObjetoDB
                        Case Else
                            With .AddButton(aAcción.Accion.PadRight(5, " ") & "·" &
                                            aAcción.ObjetoDB & "·" &
                                            aAcción.Final & "·" &
                                            aAcción.FormLink & "·" &
                                            aAcción.ObjetoDBFinal & "·" &
                                            IIf(aAcción.EnableSel, 1, 0) & "·" &
                                            IIf(aAcción.EnableUpd, 1, 0) & "·" &
                                            IIf(aAcción.EnableIns, 1, 0), aAcción.ToolTip)
                                .Login = aLogin
                            End With
                    End Select
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Queues an entry holding the value the connection currently has for sLinkDB (cValorA), the
    ''' new value, the variable set text, the navigation list and the code. Nothing is queued while
    ''' Codi or _Acció is blank.
    ''' </summary>
    Protected Overloads Sub GravarLog(ByVal sLinkDB As String, ByVal sValor As String, ByVal sAcción As String)
        Dim cValorA As String = _Connexió.VariableGet(sLinkDB)

        If Not String.IsNullOrEmpty(Codi.Trim) And Not String.IsNullOrEmpty(_Acció.Trim) Then _Logs.Add(New LogC(sLinkDB, sValor, cValorA, VarSetsToText(), _Mdi.NavListToText(), Codi, sAcción))
    End Sub
    ''' <summary>
    ''' Writes every queued entry through M6Global under this form's id, in queue order.
    ''' </summary>
    Protected Overloads Sub GravarLog()
        If _Logs.Count > 0 Then
            For Each aLog As LogC In _Logs
                _Connexió.M6Global.LogM6Gravar(_Form, aLog.LinkDB, aLog.ValorA, aLog.Valor, aLog.VarSet, aLog.NavList, aLog.Codi, aLog.Acción)
            Next
        End If
        ' Clears even when nothing was queued, so the next batch starts empty.
        _Logs.Clear()
    End Sub
    ''' <summary>
    ''' Print or export records are written at once, not queued.
    ''' </summary>
    Protected Sub GravarLogPrintExport(ByVal sObjetoDB As String, ByVal sFilter As String, ByVal nRegs As Integer)
        _Connexió.M6Global.GrabarPrintExport(_Form, sObjetoDB, nRegs, VarSetsToText(), sFilter, _Mdi.NavListToText())
    End Sub
    ''' <summary>
    ''' Tells whether the button named by a toolbar key exists for this form. Standard buttons map
    ''' to their action codes or count as present. Any other code must appear in the definition's
    ''' actions.
    ''' </summary>
    Protected Function HiHaAcció(ByVal sButó As String) As Boolean
        Dim cElement As String, sObjetoDB As String, lAcción As Boolean = False

        ' Piece 1 is the padded action code and piece 2 the ObjetoDB. TrimEnd drops the padding,
        ' so "M6CT ·P" gives "M6CT" and "P".
        cElement = Rutinas.TreuVar(sButó, 1, "·").TrimEnd()
        sObjetoDB = Rutinas.TreuVar(sButó, 2, "·")
        Select Case cElement
            Case "Afegir"
                cElement = "M6INS"
            Case "Borrar"
                cElement = "M6DEL"
            Case "Duplicar"
                cElement = "M6DUP"
            Case "Editar"
                cElement = "M6UPD"
            ' These standard buttons always count as available.
            Case "OK", "Cancel", "Contraer", "DOC", "Expandir", "NouCodi"
                lAcción = True
        End Select
        If Not lAcción Then
            For Each aAcción As Datos.Datos.Accion In _Connexió.DatosForm.Acciones
                If aAcción.Accion = cElement And
                   (sObjetoDB = aAcción.ObjetoDB Or String.IsNullOrEmpty(sObjetoDB)) Then
                    lAcción = True
                    Exit For
                End If
            Next
        End If

        Return lAcción
    End Function

    Friend MustOverride Sub Acció(ByVal sAcció As String)
    Protected MustOverride Sub ActivarFrm()
    Friend MustOverride Function CanCloseFrm() As Boolean
    Friend MustOverride Function Close() As Boolean
    Friend MustOverride Sub DesactivarFrm()
    Friend MustOverride Sub EstatWF(Optional ByVal lActAcceso As Boolean = True)
    ''' <summary>
    ''' Handles a key for the form. The result is True only when the key was consumed here; Return
    ''' and Escape dispatch BoxOK and BoxESC through Acció but still return False.
    ''' </summary>
    Friend Function KeyData(ByVal sender As Object, ByVal e As System.Windows.Input.Key) As Boolean
        Dim lHandled As Boolean = False, aDataRW As m6DataRW = Nothing

        ' On a data form ("D") an m6DataRW sender is not taken here, so its panel is not
        ' refocused. Up and Down drive it directly below.
        If TypeOf sender Is m6DataRW And _Tipus <> "D" Then
            aDataRW = CType(sender, m6DataRW)
        ElseIf TypeOf sender Is m6Text Then
            aDataRW = CType(sender, m6Text).DataRW
        ElseIf TypeOf sender Is m6Picture Then
            aDataRW = CType(sender, m6Picture).DataRW
        ElseIf TypeOf sender Is m6Check Then
            aDataRW = CType(sender, m6Check).DataRW
        End If
        ' Focus moves to the record panel before the key is processed.
        If Not IsNothing(aDataRW) Then aDataRW.panData.Focus()

        Select Case e
            Case System.Windows.Input.Key.Return
                Acció("BoxOK")

            Case System.Windows.Input.Key.Escape
                Acció("BoxESC")

            Case System.Windows.Input.Key.Up
                ' On data forms, Up and Down move the m6DataRW that raised the key.
                If TypeOf sender Is m6DataRW And _Tipus = "D" Then
                    CType(sender, m6DataRW).Anterior()
                    lHandled = True
                Else
                    If Not IsNothing(aDataRW) Then
                        aDataRW.Anterior()
                        lHandled = True
                    End If
                End If
            Case System.Windows.Input.Key.Down
                If TypeOf sender Is m6DataRW And _Tipus = "D" Then
                    CType(sender, m6DataRW).Posterior()
                    lHandled = True
                Else
                    If Not IsNothing(aDataRW) Then
                        aDataRW.Posterior()
                        lHandled = True
                    End If
                End If

            ' Page Up and Page Down click the left and right buttons, but only while the menu is
            ' shown.
            Case System.Windows.Input.Key.Prior
                If _Mdi.MenuShow Then
                    lHandled = True
                    _Mdi.btnLeft.PerformClick(True)
                End If

            Case System.Windows.Input.Key.[Next]
                If _Mdi.MenuShow Then
                    lHandled = True
                    _Mdi.btnRight.PerformClick(True)
                End If

            Case System.Windows.Input.Key.Tab
                Select Case _Tipus
                    Case "C"
                        ' Forms with a grid or data control send Tab to it.
                        If Not IsNothing(frm) Then CType(frm, frmConsulta).m6Grid.MakeFocus()
                    Case "D"
                        If Not IsNothing(frm) Then CType(frm, frmData).m6DataRW.MakeFocus()
                    Case "T"
                        If Not IsNothing(frm) Then CType(frm, frmTabla).m6Grid.MakeFocus()
                    Case Else
                        If IsNothing(cnDefTPV) Then
                            ' Only an exact Shift modifier moves focus backwards; for example,
                            ' Ctrl+Shift+Tab moves forward. The sender must be a UIElement for
                            ' MoveFocus.
                            If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Shift Then
                                lHandled = CType(sender, UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Previous))
                            Else
                                lHandled = CType(sender, UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
                            End If
                        Else
                            cnDefTPV.Focus()
                        End If
                End Select
        End Select

        Return lHandled
    End Function
    Protected MustOverride Sub Load()
    Friend MustOverride Sub Rule(ByVal lOn As Boolean)
    ''' <summary>
    ''' Reads the definition for _Form and derives the open and close actions and the workflow
    ''' settings from it.
    ''' </summary>
    Private Sub LlegirForm()
        Dim sAcción As String

        _Connexió.LeerForm(_Form)
        ' End stops the whole application when the definition comes back without an action list.
        If IsNothing(_Connexió.DatosForm.Acciones) Then End

        If _Form = 0 Then
            _WorkFlow = False
            _ProcesoWF = 0
            _AcciónWF = ""
        Else
            ' "X" forms get no workflow and capture no M6OPN or M6CLS action.
            If _Tipus = "X" Then
                _WorkFlow = False
            Else
                For Each aAcción As Datos.Datos.Accion In _Connexió.DatosForm.Acciones
                    sAcción = aAcción.Accion
                    Select Case sAcción
                        Case "M6OPN"
                            _AccióOPN = aAcción.ObjetoDB
                            ' ActualizarBDD runs at read time, once for each M6OPN entry.
                            _Connexió.ActualizarBDD(_AccióOPN)
                        Case "M6CLS"
                            _AccióCLS = aAcción.ObjetoDB
                    End Select
                Next
                ' These types never take part in a workflow, even when the definition lists some.
                If "BGIWYZNF".IndexOf(_Tipus) <> -1 Then
                    _WorkFlow = False
                Else
                    If _Connexió.DatosForm.WorkFlows.Count > 0 Then
                        _WorkFlow = True

                        ' Only the first WorkFlows entry is used.
                        _ProcesoWF = _Connexió.DatosForm.WorkFlows(0).Proceso
                        _AcciónWF = _Connexió.DatosForm.WorkFlows(0).ObjetoDB
                    Else
                        _WorkFlow = False
                        _ProcesoWF = 0
                        _AcciónWF = ""
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Makes nOpció the default option for cn and reloads the multiform's controls when the option
    ''' state changes. The form that was active before is restored at the end.
    ''' </summary>
    Protected Sub OpcióSet(ByVal cn As cFrm, ByVal nOpció As Integer)
        Dim aFrmAct As cFrm = _Mdi.ActiveMdiChild

        ' A Static local in an instance method keeps its value per instance between calls.
        ' Repeating the same option therefore reloads nothing.
        Static sSelect As String = ""

        Dim sEstado As String

        ' cn is activated first so that SetDefecto works on its options.
        If cn IsNot _Mdi.ActiveMdiChild Then cn.Activar()
        sEstado = _Mdi.mnOpciones.SetDefecto(nOpció)
        If sEstado <> sSelect Then
            sSelect = sEstado

            If Not IsNothing(_FrmMultiform) Then
                _FrmMultiform.BorrarControls(cn)
                ' The first character of the state is dropped and the rest read as a number; for
                ' example, "A3" gives 3. An empty state only clears the controls.
                If Not String.IsNullOrEmpty(sEstado) Then _FrmMultiform.LlegirControls(cn, CInt(sEstado.Substring(1)))
            End If
        End If

        ' Restores the form that was active on entry.
        If aFrmAct IsNot _Mdi.ActiveMdiChild Then aFrmAct.Activar()
    End Sub
    ''' <summary>
    ''' Puts sTexto into the text box that had focus, only if it is an editable, enabled m6Text.
    ''' lAñadir appends instead of replacing, and focus returns to the box afterwards.
    ''' </summary>
    Friend Sub PegarNota(ByVal sTexto As String, ByVal lAñadir As Boolean)
        If Not IsNothing(_TextEnCurs) Then
            If TypeOf _TextEnCurs Is m6Text Then
                With CType(_TextEnCurs, m6Text)
                    If .Editable And .M6Enabled Then
                        If lAñadir Then
                            .Texto += sTexto
                        Else
                            .Texto = sTexto
                        End If
                        _TextEnCurs.Focus()
                    End If
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' lNew True loads and shows a new form. False reactivates one that was already activated.
    ''' </summary>
    Friend Sub Show(ByVal lNew As Boolean)
        If Cloud Then
            ' In cloud mode a report form ("R") may go on without a view.
            If (Not lNew And Not _Activado) Or (IsNothing(frm) And _Tipus <> "R") Then Exit Sub
        Else
            If (Not lNew And Not _Activado) Or IsNothing(frm) Then Exit Sub
        End If

        VariableSetGlobal("m6Form", _Form.ToString)
        If lNew Then
            ' The steps run in order: read the definition, add the custom buttons, let the
            ' subclass load, then tell the multiform.
            LlegirForm()
            ButtonsEspecials()
            Load()
            If Not IsNothing(_FrmMultiform) Then _FrmMultiform.Frm_Activado(Me)
            If _Tipus <> "Y" Then
                ' Except for "Y" forms, a form opened from a workflow form inherits that
                ' workflow's access, process and action. EstatWF(False) is then called.
                Dim aFrmOrigen As cFrm = _Mdi.GetForm(_HandleOrigen)
                If Not IsNothing(aFrmOrigen) Then
                    With aFrmOrigen
                        If .WorkFlow Then
                            _WorkFlow = True
                            _AccesoWF = .AccesoWF
                            _ProcesoWF = .ProcesoWF
                            _AcciónWF = .AcciónWF

                            EstatWF(False)
                        End If
                    End With
                End If
            End If
            ' m6Path is published after loading, from the main window's navigation list.
            VariableSetGlobal("m6Path", _Mdi.NavListPath())
        Else
            ' On reactivation the global store is reset from this form's variables, or the
            ' multiform's, before the buttons and activation are redone.
            If IsNothing(_FrmMultiform) Then
                _Connexió.M6Global.VariablesReset(_Variables)
            Else
                _Connexió.M6Global.VariablesReset(_FrmMultiform.Variables)
            End If
            ButtonsEspecials()
            Activar()
        End If
    End Sub
    ''' <summary>
    ''' The connection's own value wins. M6Global is asked only when that value is Nothing or empty.
    ''' </summary>
    Protected Function VariableGet(ByVal sVariable As String) As String
        Dim Valor As String

        Valor = _Connexió.VariableGet(sVariable)

        If String.IsNullOrEmpty(Valor) Then
            Valor = _Connexió.M6Global.VariableGet(sVariable, False)
        End If

        Return Valor
    End Function
    ''' <summary>
    ''' Clears the local link list and the global link variables.
    ''' </summary>
    Friend Sub VariablesLinkReset()
        _VariablesLink.Clear()
        _Connexió.M6Global.VariablesLinkReset(Nothing, "")
    End Sub
    ''' <summary>
    ''' Copies each entry into a new m6Variables, so later changes to aVars do not reach _Variables,
    ''' then resets the global store from the copy.
    ''' </summary>
    Friend Sub VariablesReset(ByVal aVars As List(Of m6Variables))
        _Variables.Clear()
        For Each aVar As m6Variables In aVars
            _Variables.Add(New m6Variables(aVar.Variable, aVar.Valor))
        Next
        _Connexió.M6Global.VariablesReset(_Variables)
    End Sub
    ''' <summary>
    ''' Same as the single-list overload, plus the link list, which is copied the same way and
    ''' passed to VariablesLinkReset.
    ''' </summary>
    Friend Sub VariablesReset(ByVal aVars As List(Of m6Variables), ByVal aVarsLink As List(Of m6Variables))
        Dim aVar As m6Variables

        _Variables.Clear()
        For Each aVar In aVars
            _Variables.Add(New m6Variables(aVar.Variable, aVar.Valor))
        Next
        _Connexió.M6Global.VariablesReset(_Variables)

        _VariablesLink.Clear()
        For Each aVar In aVarsLink
            _VariablesLink.Add(New m6Variables(aVar.Variable, aVar.Valor))
        Next
        _Connexió.M6Global.VariablesLinkReset(_VariablesLink, "")
    End Sub
    ''' <summary>
    ''' Sets one variable, or a whole m6VarSet list, in this form's lists, or the multiform's when
    ''' set, and in M6Global. lLink selects the link lists. Returns True when a stored value was
    ''' added, changed or removed. An m6VarSet list with lLink True always counts as a change.
    ''' </summary>
    Friend Overloads Function VariableSetGlobal(ByVal sVariable As String, ByVal sValor As String, Optional ByVal lLink As Boolean = False) As Boolean
        Dim lEncontrada As Boolean = False, lCanviada As Boolean = False

        ' Nothing becomes an empty string, and other values are trimmed before any comparison.
        If IsNothing(sValor) Then
            sValor = ""
        Else
            sValor = sValor.Trim
        End If
        If IsNothing(_FrmMultiform) Then
            If lLink Then
                ' A link m6VarSet only refills _VariablesM6LNK. Each "^" piece is split at "¨"
                ' into name and value.
                If sVariable = "m6VarSet" Then
                    Dim nVar As Integer = 1,
                        cBuffer As String = Rutinas.TreuVar(sValor, nVar, "^")

                    lCanviada = True
                    _VariablesM6LNK.Clear()
                    ' After a piece named m6NavList, sVariable stays "m6NavList", so the loop
                    ' keeps going even past an empty piece. Following pieces are skipped until one
                    ' has an empty second "¨" part; that piece and the next are passed over, and
                    ' normal parsing resumes.
                    While Not String.IsNullOrEmpty(cBuffer) Or sVariable = "m6NavList"
                        If sVariable <> "m6NavList" Then
                            sVariable = Rutinas.TreuVar(cBuffer, 1, "¨")
                            If sVariable <> "m6NavList" Then
                                _VariablesM6LNK.Add(New m6Variables(sVariable, Rutinas.TreuVar(cBuffer, 2, "¨")))
                            End If
                        Else
                            If String.IsNullOrEmpty(Rutinas.TreuVar(cBuffer, 2, "¨")) Then
                                sVariable = ""
                                nVar += 1
                            End If
                        End If
                        nVar += 1
                        cBuffer = Rutinas.TreuVar(sValor, nVar, "^")
                    End While
                Else
                    ' For a single link variable, an empty value removes the entry, and any other
                    ' value updates it in place.
                    For Each aVar As m6Variables In _VariablesLink
                        If aVar.Variable = sVariable Then
                            lCanviada = (aVar.Valor <> sValor)
                            If String.IsNullOrEmpty(sValor) Then
                                ' Exit For follows at once, so the loop never steps on after the
                                ' list changes.
                                _VariablesLink.Remove(aVar)
                            Else
                                aVar.Valor = sValor
                            End If
                            lEncontrada = True
                            Exit For
                        End If
                    Next
                    If Not lEncontrada Then
                        If Not String.IsNullOrEmpty(sValor) Then
                            ' New link entries are tagged with this form's handle.
                            _VariablesLink.Add(New m6Variables(sVariable, sValor, _Handle.ToString))
                            lCanviada = True
                        End If
                    End If

                    ' M6Global is always written, even when nothing changed or the value is empty.
                    _Connexió.M6Global.VariableSet(sVariable, sValor, _Handle.ToString)
                End If
            Else
                ' Each pair in the m6VarSet list is applied in turn, and lCanviada collects
                ' changes across pairs. For example, "a¨1^b¨^" sets a to 1 and removes b.
                If sVariable = "m6VarSet" Then
                    Dim nVar As Integer = 1,
                        cVarSet As String = sValor,
                        cBuffer As String = Rutinas.TreuVar(cVarSet, nVar, "^")

                    While Not String.IsNullOrEmpty(cBuffer) Or sVariable = "m6NavList"
                        If sVariable <> "m6NavList" Then
                            sVariable = Rutinas.TreuVar(cBuffer, 1, "¨")
                            sValor = Rutinas.TreuVar(cBuffer, 2, "¨")
                            If sVariable <> "m6NavList" Then
                                lEncontrada = False
                                ' lEncontrada is reset for every pair, so each name is looked up
                                ' separately.
                                For Each aVar As m6Variables In _Variables
                                    If aVar.Variable = sVariable Then
                                        lCanviada = lCanviada Or (aVar.Valor <> sValor)
                                        If String.IsNullOrEmpty(sValor) Then
                                            _Variables.Remove(aVar)
                                        Else
                                            aVar.Valor = sValor
                                        End If
                                        lEncontrada = True
                                        Exit For
                                    End If
                                Next
                                If Not lEncontrada Then
                                    If Not String.IsNullOrEmpty(sValor) Then
                                        _Variables.Add(New m6Variables(sVariable, sValor, _Handle.ToString))
                                        lCanviada = True
                                    End If
                                End If

                                ' Each pair is mirrored to M6Global with this form's handle.
                                _Connexió.M6Global.VariableSet(sVariable, sValor, _Handle.ToString)
                            End If
                        Else
                            If String.IsNullOrEmpty(Rutinas.TreuVar(cBuffer, 2, "¨")) Then
                                sVariable = ""
                                nVar += 1
                            End If
                        End If
                        nVar += 1
                        cBuffer = Rutinas.TreuVar(cVarSet, nVar, "^")
                    End While
                Else
                    ' A plain variable is stored without a handle tag, and an empty value removes
                    ' it.
                    For Each aVar As m6Variables In _Variables
                        If aVar.Variable = sVariable Then
                            lCanviada = (aVar.Valor <> sValor)
                            If String.IsNullOrEmpty(sValor) Then
                                _Variables.Remove(aVar)
                            Else
                                aVar.Valor = sValor
                            End If
                            lEncontrada = True
                            Exit For
                        End If
                    Next
                    If Not lEncontrada Then
                        If Not String.IsNullOrEmpty(sValor) Then
                            _Variables.Add(New m6Variables(sVariable, sValor))
                            lCanviada = True
                        End If
                    End If

                    ' This write to M6Global passes no handle, unlike the link and m6VarSet
                    ' writes.
                    _Connexió.M6Global.VariableSet(sVariable, sValor)
                End If
            End If
        Else
            If lLink Then
                ' Same parsing as the single-form branch; only _VariablesM6LNK is filled.
                If sVariable = "m6VarSet" Then
                    Dim nVar As Integer = 1,
                        cBuffer As String = Rutinas.TreuVar(sValor, nVar, "^")

                    lCanviada = True
                    _VariablesM6LNK.Clear()
                    While Not String.IsNullOrEmpty(cBuffer) Or sVariable = "m6NavList"
                        If sVariable <> "m6NavList" Then
                            sVariable = Rutinas.TreuVar(cBuffer, 1, "¨")
                            If sVariable <> "m6NavList" Then
                                _VariablesM6LNK.Add(New m6Variables(sVariable, Rutinas.TreuVar(cBuffer, 2, "¨")))
                            End If
                        Else
                            If String.IsNullOrEmpty(Rutinas.TreuVar(cBuffer, 2, "¨")) Then
                                sVariable = ""
                                nVar += 1
                            End If
                        End If
                        nVar += 1
                        cBuffer = Rutinas.TreuVar(sValor, nVar, "^")
                    End While
                Else
                    ' In the multiform's link list an empty value is stored, not removed.
                    For Each aVar As m6Variables In _FrmMultiform.VariablesLink
                        If aVar.Variable = sVariable Then
                            lCanviada = (aVar.Valor <> sValor)
                            aVar.Valor = sValor
                            lEncontrada = True
                            Exit For
                        End If
                    Next
                    If Not lEncontrada Then
                        If Not String.IsNullOrEmpty(sValor) Then
                            _FrmMultiform.VariablesLink.Add(New m6Variables(sVariable, sValor, _Handle.ToString))
                            lCanviada = True
                        End If
                    End If

                    _Connexió.M6Global.VariableSet(sVariable, sValor, _Handle.ToString)
                End If
            Else
                If sVariable = "m6VarSet" Then
                    Dim nVar As Integer = 1,
                        cVarSet As String = sValor,
                        cBuffer As String = Rutinas.TreuVar(cVarSet, nVar, "^")

                    ' Each pair goes to the multiform's variables, to this form's connection and
                    ' to the multiform's connection.
                    While Not String.IsNullOrEmpty(cBuffer) Or sVariable = "m6NavList"
                        If sVariable <> "m6NavList" Then
                            sVariable = Rutinas.TreuVar(cBuffer, 1, "¨")
                            sValor = Rutinas.TreuVar(cBuffer, 2, "¨")
                            If sVariable <> "m6NavList" Then
                                lEncontrada = False
                                For Each aVar As m6Variables In _FrmMultiform.Variables
                                    If aVar.Variable = sVariable Then
                                        ' Removing an entry always counts as a change here, even
                                        ' when the old value was already empty.
                                        If String.IsNullOrEmpty(sValor) Then
                                            lCanviada = True
                                            _FrmMultiform.Variables.Remove(aVar)
                                        Else
                                            lCanviada = lCanviada Or (aVar.Valor <> sValor)
                                            aVar.Valor = sValor
                                        End If
                                        lEncontrada = True
                                        Exit For
                                    End If
                                Next
                                If Not lEncontrada Then
                                    If Not String.IsNullOrEmpty(sValor) Then
                                        _FrmMultiform.Variables.Add(New m6Variables(sVariable, sValor, _Handle.ToString))
                                        lCanviada = True
                                    End If
                                End If

                                _Connexió.M6Global.VariableSet(sVariable, sValor, _Handle.ToString)
                                _FrmMultiform.Connexió.M6Global.VariableSet(sVariable, sValor, _Handle.ToString)
                            End If
                        Else
                            If String.IsNullOrEmpty(Rutinas.TreuVar(cBuffer, 2, "¨")) Then
                                sVariable = ""
                                nVar += 1
                            End If
                        End If
                        nVar += 1
                        cBuffer = Rutinas.TreuVar(cVarSet, nVar, "^")
                    End While
                Else
                    ' In the multiform's plain list an empty value is stored, not removed. A
                    ' missing name is added even with an empty value and counts as a change.
                    For Each aVar As m6Variables In _FrmMultiform.Variables
                        If aVar.Variable = sVariable Then
                            lCanviada = (aVar.Valor <> sValor)
                            aVar.Valor = sValor
                            lEncontrada = True
                            Exit For
                        End If
                    Next
                    If Not lEncontrada Then
                        _FrmMultiform.Variables.Add(New m6Variables(sVariable, sValor))
                        lCanviada = True
                    End If

                    _Connexió.M6Global.VariableSet(sVariable, sValor)
                End If
            End If
        End If

        Return lCanviada
    End Function
    ''' <summary>
    ''' Joins this form's variables as name "¨" value "^", so a=1 and b=2 give "a¨1^b¨2^". The
    ''' m6VarSet branches above parse the same layout.
    ''' </summary>
    Friend Function VarSetsToText() As String
        Dim sBuffer As String = ""
        For Each aVar As m6Variables In _Variables
            sBuffer += aVar.Variable + "¨" + aVar.Valor + "^"
        Next
        Return sBuffer
    End Function
End Class
