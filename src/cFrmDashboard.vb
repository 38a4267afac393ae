' Builds a dashboard from the form's control definitions: panels go on the form's grid, and time
' navigators, maps, charts, tree maps, gauges and series go inside the most recently read panel.
' Load creates the query object, notes which Mdi menus are open, reads the controls and activates
' the form. It then fills the charts driven by a time navigator first, and the other charts,
' gauges and maps after. Click and change handlers write the user's selection into connection and
' global variables, run "M6CT" procedures whose result cells are commands for ActualitzarControls,
' and open linked forms. _m6cns_name lets those commands find controls by name, and
' _m6cns_tabindex keeps the controls in read order for the fill passes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports DevExpress.Xpf.TreeMap
Imports Dralefen.Datos.Datos
''' <summary>
''' Its work starts in Load, and every other member depends on the state Load sets up.
''' </summary>
Friend Class cFrmDashboard
  Inherits cFrm

  ''' <summary>
  ''' Created in Load from Connexió, and every database and variable call goes through its Conexión,
  ''' so no handler can run before Load.
  ''' </summary>
  Private _m6 As Consulta
  ''' <summary>
  ''' Holds the controls in the order LlegirControls created them. MostrarTNs depends on this order,
  ''' because it pairs each chart with the last time navigator read before it.
  ''' </summary>
  Private ReadOnly _m6cns_tabindex As New List(Of Object)
  ''' <summary>
  ''' Holds the answer to the last "_m6Box" query; ShowInfo forces it to Yes.
  ''' </summary>
  Private _m6Box As MsgBoxResult
  ''' <summary>
  ''' Set by an "m6Opción=n" command in ActualitzarControls, which also passes n to OpcióSet.
  ''' </summary>
  Private _m6Opción As Integer = 0 'Codi de l'Opció que s'ha de executar quan hi hagi un canvi de MultiForm

  ''' <summary>
  ''' These three flags record the Mdi menu states at Load time, and Close clicks the matching menu
  ''' buttons only for the menus that were open then.
  ''' </summary>
  Private _MenuAbierto As Boolean = False
  Private _FormsAbierto As Boolean = False
  Private _RutaAbierta As Boolean = False

  ''' <summary>
  ''' Keys are the LinkDB name with "$" turned into "ç" and spaces removed, or "_" plus the ID when
  ''' LinkDB is empty. Dictionary.Add throws on a duplicate key, so two controls with the same
  ''' resulting name make LlegirControls fail.
  ''' </summary>
  Friend _m6cns_name As New Dictionary(Of String, Object) 'Controls del formulari (que s'utilitzen)

  Private WithEvents _frm As frmDashboard
  Friend ReadOnly Property frmM As frmDashboard
    Get
      Return _frm
    End Get
  End Property

  ''' <summary>
  ''' The clicked point is stored under LinkDB, in the connection and globally, before any action
  ''' runs, so the "M6CT" procedures can read the new value. Every "M6CT" action runs in list order;
  ''' of the "M6LNK" actions only whether one exists matters.
  ''' </summary>
  Private Sub m6DChart_Click(sender As Object, sPoint As String)
    Dim a As m6Acción = Nothing
    With CType(sender, m6DChart)
      If Not String.IsNullOrEmpty(.LinkDB) Then
        _m6.Conexión.VariableSet(.LinkDB, sPoint, False)
        VariableSetGlobal(.LinkDB, sPoint, False)
      End If
      For Each ac As m6Acción In .AccionesClick
        Select Case ac.TipoAcción
          Case "M6LNK" : a = ac
          Case "M6CT" : ActualitzarControls(ac.ObjetoAcción)
        End Select
      Next
      If Not IsNothing(a) Then
        ' The form opened is the control's own LinkForm, not the action's object, and it opens
        ' only once however many "M6LNK" actions there are.
        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
        _CT = False
      End If
    End With
  End Sub

  ''' <summary>
  ''' Works like the chart click but writes no variable, because the gauge event carries no point.
  ''' </summary>
  Private Sub m6DGauge_Click(sender As Object)
    Dim a As m6Acción = Nothing
    With CType(sender, m6DGauge)
      For Each ac As m6Acción In .AccionesClick
        Select Case ac.TipoAcción
          Case "M6LNK" : a = ac
          Case "M6CT" : ActualitzarControls(ac.ObjetoAcción)
        End Select
      Next
      If Not IsNothing(a) Then
        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
        _CT = False
      End If
    End With
  End Sub

  ''' <summary>
  ''' Same flow as m6DChart_Click: it stores the point under LinkDB, runs the "M6CT" actions, then
  ''' opens LinkForm if there is an "M6LNK" action.
  ''' </summary>
  Private Sub m6DMap_Click(sender As Object, sPoint As String)
    Dim a As m6Acción = Nothing
    With CType(sender, m6DMap)
      If Not String.IsNullOrEmpty(.LinkDB) Then
        _m6.Conexión.VariableSet(.LinkDB, sPoint, False)
        VariableSetGlobal(.LinkDB, sPoint, False)
      End If
      For Each ac As m6Acción In .AccionesClick
        Select Case ac.TipoAcción
          Case "M6LNK" : a = ac
          Case "M6CT" : ActualitzarControls(ac.ObjetoAcción)
        End Select
      Next
      If Not IsNothing(a) Then
        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
        _CT = False
      End If
    End With
  End Sub

  ''' <summary>
  ''' Panels react only to "M6LNK"; an "M6CT" action attached to a panel is ignored here.
  ''' </summary>
  Private Sub m6DPanel_Click(sender As Object)
    Dim a As m6Acción = Nothing
    With CType(sender, m6DPanel)
      For Each ac As m6Acción In .AccionesClick
        Select Case ac.TipoAcción
          Case "M6LNK" : a = ac
        End Select
      Next
      If Not IsNothing(a) Then
        Mdi.Opció(_m6.LeerTipoForm(.LinkForm), .LinkForm, True, "", 0, "", 0, "", False)
        _CT = False
      End If
    End With
  End Sub

  ''' <summary>
  ''' For LinkDB "Ventas" this sets Ventas_Change="Time", Ventas_Inicio, Ventas_Fin and
  ''' Ventas_Level, both in the connection and globally. CStr formats the dates with the current
  ''' culture. The "CHANGED" actions run only when LinkDB is set.
  ''' </summary>
  Private Sub m6DTimeN_Changed(sender As Object, dInicio As Date, dFin As Date, sLevel As String)
    With CType(sender, m6DTimeN)
      If Not String.IsNullOrEmpty(.LinkDB) Then
        _m6.Conexión.VariableSet(.LinkDB & "_Change", "Time", False)
        _m6.Conexión.VariableSet(.LinkDB & "_Inicio", CStr(dInicio), False)
        _m6.Conexión.VariableSet(.LinkDB & "_Fin", CStr(dFin), False)
        _m6.Conexión.VariableSet(.LinkDB & "_Level", sLevel, False)
        VariableSetGlobal(.LinkDB & "_Change", "Time", False)
        VariableSetGlobal(.LinkDB & "_Inicio", CStr(dInicio), False)
        VariableSetGlobal(.LinkDB & "_Fin", CStr(dFin), False)
        VariableSetGlobal(.LinkDB & "_Level", sLevel, False)
        For Each ac As m6Acción In .AccionesChanged
          Select Case ac.TipoAcción
            Case "M6CT" : ActualitzarControls(ac.ObjetoAcción)
          End Select
        Next
      End If
    End With
  End Sub

  ''' <summary>
  ''' Only _Change (set to "Level") and _Level are written, so _Inicio and _Fin keep the values from
  ''' the last time change.
  ''' </summary>
  Private Sub m6DTimeN_LevelChanged(sender As Object, sLevel As String)
    With CType(sender, m6DTimeN)
      If Not String.IsNullOrEmpty(.LinkDB) Then
        _m6.Conexión.VariableSet(.LinkDB & "_Change", "Level", False)
        _m6.Conexión.VariableSet(.LinkDB & "_Level", sLevel, False)
        VariableSetGlobal(.LinkDB & "_Change", "Level", False)
        VariableSetGlobal(.LinkDB & "_Level", sLevel, False)
        For Each ac As m6Acción In .AccionesChanged
          Select Case ac.TipoAcción
            Case "M6CT" : ActualitzarControls(ac.ObjetoAcción)
          End Select
        Next
      End If
    End With
  End Sub

  ''' <summary>
  ''' s holds fields separated by "·", and field 1 picks the command. "Cerrar" and the empty string
  ''' are handled directly; any other string is acted on only while the Mdi.tbh button named by the
  ''' whole string is enabled.
  ''' </summary>
  Friend Overrides Sub Acció(s As String)
    Select Case s
      Case "Cerrar" : Mdi.TancarForm()
      Case ""
      Case Else
        If Mdi.tbh.IsButtonEnabled(s) Then
          Select Case Rutinas.TreuVar(s, 1, "·").Trim
            Case "Aplicación"
              ' Field 2 becomes the current application and is also stored in the global
              ' "m6Aplicación" before the logos and colours are refreshed.
              Rutinas.Aplicación = Rutinas.TreuVar(s, 2, "·")
              _m6.Conexión.M6Global.VariableSet("m6Aplicación", Rutinas.Aplicación)
              Mdi.Logos()
              Mdi.Colores()
            Case "Execute"
              ' Field 2 is the file and field 3 its arguments. With UseShellExecute the file can
              ' also be a document, and any start error is shown in a message box instead of being
              ' raised.
              Dim p As New System.Diagnostics.ProcessStartInfo
              Try
                p.FileName = Rutinas.TreuVar(s, 2, "·")
                p.UseShellExecute = True
                p.Arguments = Rutinas.TreuVar(s, 3, "·")
                p.WindowStyle = ProcessWindowStyle.Normal
                p.ErrorDialog = True
                System.Diagnostics.Process.Start(p)
              Catch ex As Exception
                MsgBox(ex.Message)
              End Try
            Case "M6EXE"
              ' A condition starting with "(" goes straight to AcciónEnlace. Otherwise it runs
              ' through ActualizarBDD, and a result of -1 stops the link step.
              Dim wCond As String = Rutinas.TreuVar(s, 2, "·")
              If wCond.StartsWith("(") Then
                AcciónEnlace(s)
              ElseIf _m6.Conexión.ActualizarBDD(wCond) = -1 Then
              Else
                AcciónEnlace(s)
              End If
            Case "M6CT"
              ' With field 3 "M6CLS", field 2 is run only as a database statement. Otherwise field
              ' 2 is a procedure whose result cells are commands for ActualitzarControls.
              Dim wSP As String = Rutinas.TreuVar(s, 2, "·")
              If Rutinas.TreuVar(s, 3, "·") = "M6CLS" Then
                _m6.Conexión.ActualizarBDD(wSP)
              Else
                ActualitzarControls(Rutinas.TreuVar(s, 2, "·"))
              End If
            Case "M6LNK"
              ' Field 2 looks like "12^34^": the number before the first "^" is the form to open,
              ' and the rest is passed on to it as a new "M6LNK·" string. For example, "12^34^"
              ' opens form 12 with "M6LNK·34^". With no "^" no form is opened, although the
              ' current one may already be closed.
              Dim sExpresión As String = Rutinas.TreuVar(s, 2, "·")
              Dim nP As Integer = sExpresión.IndexOf("^"c)
              Dim tForm As Char = " "c
              If Not IsNothing(Mdi.BtnMotor) Then Mdi.TancarForm()
              While nP <> -1
                Dim nForm As Integer = CInt(sExpresión.Substring(0, nP))
                tForm = _m6.LeerTipoForm(nForm)
                sExpresión = sExpresión.Substring(nP + 1)
                nP = sExpresión.IndexOf("^"c)
                'Incloure variables de Multiforms sense referència
                If _VariablesM6LNK.Count > 0 Then
                  ' Copies the form's (or Multiform's) variables, the global variables and the
                  ' link variables. After the new form opens with _VariablesM6LNK in force, these
                  ' copies are put back.
                  Dim VariablesDeM6LNK As New List(Of m6Variables)
                  Dim VariablesGlobalsMotor As New List(Of m6Variables)
                  Dim VariablesGlobalsLink As New List(Of m6Variables)
                  If IsNothing(Multiform) Then
                    For Each v In Variables
                      VariablesDeM6LNK.Add(New m6Variables(v.Variable, v.Valor))
                    Next
                  Else
                    For Each v In Multiform.Variables
                      VariablesDeM6LNK.Add(New m6Variables(v.Variable, v.Valor))
                    Next
                  End If
                  For Each v In _m6.Conexión.M6Global.Variables
                    VariablesGlobalsMotor.Add(New m6Variables(v.Variable, v.Valor))
                  Next
                  For Each v In _m6.Conexión.M6Global.VariablesLink
                    VariablesGlobalsLink.Add(New m6Variables(v.Variable, v.Valor))
                  Next
                  ' Must come before Opció so that the opened form sees the _VariablesM6LNK
                  ' values.
                  VariablesReset(_VariablesM6LNK)
                  Mdi.Opció(tForm, nForm, True, IIf(String.IsNullOrEmpty(sExpresión), "", "M6LNK·" & sExpresión), 0, "", 0, "", False)
                  VariablesReset(VariablesDeM6LNK, VariablesGlobalsLink) 'primer restauro i desfinició d'VariablesM6LNK
                  ' The global variables are restored last, undoing any changes made while the
                  ' linked form opened.
                  _m6.Conexión.M6Global.VariablesReset(VariablesGlobalsMotor)
                Else
                  Mdi.Opció(tForm, nForm, True, IIf(String.IsNullOrEmpty(sExpresión), "", "M6LNK·" & sExpresión), 0, "", 0, "", False)
                End If
                ' The loop always ends after its first pass, so later forms in the chain are left
                ' to the opened form through its "M6LNK·" string.
                Exit While
              End While
            Case Else
          End Select
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Field 3 picks what happens after an action: "0" keeps the form open, "1" closes it and "2"
  ''' opens the form numbered in field 4. For "3", the output of the procedure in field 5 gives the
  ''' choice, and any error there counts as "0". A field 4 that is not a number makes CInt throw. A
  ''' form number of 0 or less passes "M6LEC" to Acció.
  ''' </summary>
  Private Sub AcciónEnlace(s As String)
    Dim nEnlace As String = Rutinas.TreuVar(s, 3, "·")
    If nEnlace = "3" Then
      Try
        nEnlace = _m6.Conexión.ObtenerOutputSP(Rutinas.TreuVar(s, 5, "·"))
      Catch ex As Exception
        nEnlace = "0"
      End Try
    End If
    Select Case nEnlace
      Case "0"  'Mantenir formulari
      Case "1"  'Tancar formulari
        Acció("Cerrar")
      Case "2"
        Dim nF As Integer = CInt(Rutinas.TreuVar(s, 4, "·"))    'Obrir un altre formulari
        If nF > 0 Then Mdi.Opció(_m6.LeerTipoForm(nF), nF, True, "", 0, "", 0, "", False) Else Acció("M6LEC")
    End Select
  End Sub

  ''' <summary>
  ''' Clears "m6ControlLink" and clicks the button of each Mdi menu that is open. Which options
  ''' button is clicked depends on Rutinas.HV being "H".
  ''' </summary>
  Protected Overrides Sub ActivarFrm()
    VariableSetGlobal("m6ControlLink", "", False)
    Mdi.IsWindow(True)
    If Mdi.mnOpciones.Abierto Then
      If Rutinas.HV = "H"c Then
        Mdi.btnOpciónH1.PerformClick(False)
      Else
        Mdi.btnOpciónV1.PerformClick(False)
      End If
    End If
    If Mdi.mnForms.Abierto Then
      Mdi.btnForm2.PerformClick(False)
    End If
    If Mdi.mnRuta.Abierto Then
      Mdi.btnForm1.PerformClick(False)
    End If
  End Sub

  ''' <summary>
  ''' Each non-null cell of the procedure result is one command of the form
  ''' "Control.Property=value": s1 is field 1 split by ".", Propietat is field 2 up to "=", and
  ''' Valor is everything after the first "=". For example, "m6Mapa.Actualizar" gives s1 "m6Mapa",
  ''' Propietat "Actualizar" and Valor "". n counts the "m6ACC" commands across all rows.
  ''' </summary>
  Private Sub ActualitzarControls(sProcedure As String)
    Dim t As DataTable = _m6.Conexión.DeSPaTable(sProcedure, False)
    Dim n As Integer = 0
    For Each r As DataRow In t.Rows
      For Each c As DataColumn In t.Columns
        If IsDBNull(r(c)) Then Continue For
        With CType(r(c), String)
          Dim s1 As String = Rutinas.TreuVar(.ToString, 1, ".") 'Control.Propietat=valor
          Dim i As Integer = .ToString.IndexOf("="c)
          Dim Propietat As String
          Dim Valor As String
          If i = -1 Then    'Sense valor
            Propietat = Rutinas.TreuVar(.ToString, 2, ".")
            Valor = ""
          Else
            Propietat = Rutinas.TreuVar(Rutinas.TreuVar(.ToString, 2, "."), 1, "=")
            Valor = .ToString.Remove(0, i + 1)
          End If
          Dim Executat As Boolean = False
          ' Names starting with "m6", and "_m6Box", are tried as built-in commands first. Any that
          ' stay unhandled fall through to the lookup by control name below.
          If s1.StartsWith("m6") Or s1 = "_m6Box" Then
            Dim tbButtonName As String = ""
            If s1.StartsWith("m6ToolBar(") Then
              ' "))" is protected during the replacements, so "m6ToolBar(Nuevo(2))" gives the
              ' button name "Nuevo(2)", and "m6ToolBar(Guardar)" gives "Guardar".
              tbButtonName = s1.Replace("m6ToolBar(", "").Replace("))", "^").Replace(")", "").Replace("^", ")")
              s1 = "m6ToolBar"
            End If
            ' In "m6Beep(text)" the text in the parentheses becomes Propietat and is shown after
            ' the beep when it is not empty.
            If s1.StartsWith("m6Beep(") Then Propietat = s1.Replace("m6Beep(", "").Replace(")", "") : s1 = "m6Beep"
            ' These commands take their value straight from the name part, as in "m6Opción=3",
            ' which gives Valor "3" and s1 "m6Opción".
            If s1.StartsWith("m6Opción=") Then Valor = s1.Split("="c)(1) : s1 = "m6Opción"
            If s1.StartsWith("m6LNK=") Then Valor = s1.Split("="c)(1) : s1 = "m6LNK"
            If s1.StartsWith("m6CanClose=") Then Valor = s1.Split("="c)(1) : s1 = "m6CanClose"
            If s1.StartsWith("m6ACC=") Then Valor = s1.Split("="c)(1) : s1 = "m6ACC" : n += 1
            If s1.StartsWith("m6Nota=") Then Valor = .Split("="c)(1) : s1 = "m6Nota"
            Select Case s1
              Case "m6ToolBar"
                Select Case Propietat
                  ' Buttons with no matching action are left alone, but the command still counts
                  ' as handled.
                  Case "Enabled"
                    If HiHaAcció(tbButtonName) Then
                      Mdi.tbh.ButtonEnabled(tbButtonName, CType(Valor, Boolean))
                      Mdi.tbv.ButtonEnabled(tbButtonName, CType(Valor, Boolean))
                    End If
                    Executat = True
                  Case "Visible"
                    If HiHaAcció(tbButtonName) Then
                      Mdi.tbh.ButtonVisible(tbButtonName, CType(Valor, Boolean), Nothing)
                      Mdi.tbv.ButtonVisible(tbButtonName, CType(Valor, Boolean), Nothing)
                    End If
                    Executat = True
                End Select
              Case "_m6Box"
                Select Case Propietat
                  Case "ShowInfo" : _m6Box = MsgBoxResult.Yes : If Not String.IsNullOrEmpty(Valor) Then MsgBox(Valor, vbInformation)
                    Executat = True
                  Case "ShowQuery", "ShowQueryYes"
                    ' The answer is also stored in the connection variable "_m6Box" as 1 or 0 for
                    ' later procedures. An empty Valor shows nothing and leaves _m6Box unchanged.
                    If Not String.IsNullOrEmpty(Valor) Then _m6Box = MsgBox(Valor, vbYesNo + vbQuestion) : _m6.Conexión.VariableSet("_m6Box", CStr(IIf(_m6Box = MsgBoxResult.Yes, 1, 0)), False)
                    Executat = True
                  ' Same as ShowQuery, but "No" is the default button.
                  Case "ShowQueryNo" : If Not String.IsNullOrEmpty(Valor) Then _m6Box = MsgBox(Valor, vbYesNo + vbQuestion + vbDefaultButton2) : _m6.Conexión.VariableSet("_m6Box", CStr(IIf(_m6Box = MsgBoxResult.Yes, 1, 0)), False)
                    Executat = True
                End Select
              Case "m6Beep" : Beep() : If Not String.IsNullOrEmpty(Propietat) Then MsgBox(Propietat, vbExclamation)
                Executat = True
              Case "m6Opción"
                ' A value that is not numeric is ignored, but the command still counts as handled.
                If IsNumeric(Valor) Then _m6Opción = CInt(Valor) : OpcióSet(Me, CInt(Valor))
                Executat = True
              Case "m6LNK"
                Select Case Valor.ToUpper
                  ' Only these words, in any case, mean true; anything else, including an empty
                  ' value, sets false.
                  Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                    Mdi.M6LNK = True
                  Case Else
                    Mdi.M6LNK = False
                End Select
                Executat = True
              Case "m6CanClose"
                Select Case Valor.ToUpper
                  Case "1", "S", "TRUE", "SI", "VERDADERO", "X", "V", "CHECK", "CHECKED"
                    CanClose = True
                  Case Else
                    CanClose = False
                End Select
                Executat = True
              Case "m6ACC" : Acció(Valor)
                Executat = True
              ' When more than one "m6ACC" command has been counted, a second passes before each
              ' note. The value is split on "·" into the two arguments for Mdi.Nota.
              Case "m6Nota" : If n > 1 Then System.Threading.Thread.Sleep(1000)
                Mdi.Nota(Rutinas.TreuVar(Valor, 1, "·"), Rutinas.TreuVar(Valor, 2, "·"))
                Executat = True
              Case "m6Multiform"
                ' Any property other than "Actualizar" stays unhandled and ends in the message box
                ' below.
                If Propietat = "Actualizar" Then
                  If Not IsNothing(Multiform) Then Multiform.Actualizar()
                  Executat = True
                End If
              Case Else
            End Select
          End If
          ' Looks the command up by control name. Charts, gauges and maps reload their Table from
          ' their LinkDBSel procedure on "Actualizar". Panels set their title from Tag on "Texto";
          ' for example, Tag "Ventas" and Valor "3" give "Ventas (3)", and an empty value gives
          ' back the bare "Ventas".
          If Not Executat Then
            If _m6cns_name.ContainsKey(s1) Then
              Dim c1 As Object = _m6cns_name(s1)
              If TypeOf c1 Is m6DChart Then
                Dim mCH As m6DChart = CType(c1, m6DChart)
                If Propietat = "Actualizar" Then
                  Dim t0 As DataTable = _m6.Conexión.DeSPaTable(mCH(m6DChart.eParámetros.LinkDBSel), False)
                  mCH.Table = t0
                  Executat = True
                End If
              ElseIf TypeOf c1 Is m6DGauge Then
                Dim mGA As m6DGauge = CType(c1, m6DGauge)
                If Propietat = "Actualizar" Then
                  mGA.Table = _m6.Conexión.DeSPaTable(mGA(m6DGauge.eParámetros.LinkDBSel), False)
                  Executat = True
                End If
              ElseIf TypeOf c1 Is m6DMap Then
                Dim mMP As m6DMap = CType(c1, m6DMap)
                If Propietat = "Actualizar" Then
                  mMP.Table = _m6.Conexión.DeSPaTable(mMP(m6DMap.eParámetros.LinkDBSel), False)
                  Executat = True
                End If
              ElseIf TypeOf c1 Is m6DPanel Then
                With CType(c1, m6DPanel)
                  If Propietat = "Texto" Then
                    If String.IsNullOrEmpty(Valor) Then
                      .Título = CType(.Tag, String)
                    Else
                      .Título = CType(.Tag, String) & " (" & Valor & ")"
                    End If
                    Executat = True
                  End If
                End With
              End If
            End If
          End If
          ' Any non-empty command still unhandled is shown to the user, with the procedure name as
          ' the title.
          If Not Executat And Not String.IsNullOrEmpty(.ToString) Then MsgBox(.ToString, vbQuestion, sProcedure)
        End With
      Next
    Next
  End Sub

  Friend Overrides Function CanCloseFrm() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Clicks the buttons of the menus that were open at Load time, then drops both form references.
  ''' </summary>
  Friend Overrides Function Close() As Boolean
    If _MenuAbierto Then If Rutinas.HV = "H"c Then Mdi.btnOpciónH1.PerformClick(False) Else Mdi.btnOpciónV1.PerformClick(False)
    If _FormsAbierto Then Mdi.btnForm2.PerformClick(False)
    If _RutaAbierta Then Mdi.btnForm1.PerformClick(False)
    frm = Nothing
    _frm = Nothing
    Return True
  End Function

  Friend Overrides Sub DesactivarFrm()
  End Sub

  Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
  End Sub

  Friend Sub Frm_Activado(cnx As cFrm)
  End Sub

  ''' <summary>
  ''' Reads the control definitions in order and relies on that order. Each non-panel control goes
  ''' into the last panel read (mPan), a type-"6" chart binds to the last time navigator (mTN), and
  ''' each series is added to the last chart (mCH).
  ''' </summary>
  Private Sub LlegirControls()
    Dim mPan As m6DPanel = Nothing
    Dim mTN As m6DTimeN = Nothing
    Dim mCH As m6DChart = Nothing
    Dim sTipoPadre As String = ""
    For Each ctl As Dralefen.Datos.Datos.Control In _m6.Conexión.DatosForm.Controles
      With ctl
        Dim wTipo As String = .Tipo
        ' For example, Tipo "m6DChart" with Parametros "1·X" gives "m6DChart·1·X", and with no
        ' Parametros just "m6DChart".
        Dim wParams As String = IIf(String.IsNullOrEmpty(.Parametros), wTipo, wTipo & "·" & .Parametros)
        ' For example, LinkDB "Mi Var$" gives "MiVarç", and a control with ID 7 and no LinkDB
        ' gives "_7".
        Dim wName As String = IIf(String.IsNullOrEmpty(.LinkDB), "_" & .ID, .LinkDB)
        wName = wName.Replace("$"c, "ç"c).Replace(" ", "")
        Select Case wTipo
          Case "m6DPanel"
            mPan = New m6DPanel
            AddHandler mPan.m6DPanel_Click, AddressOf m6DPanel_Click
            mPan.LinkForm = ctl.FormD
            _m6cns_name.Add(wName, mPan)
            _m6cns_tabindex.Add(mPan)
            LlegirPanel(mPan, ctl.ID, ctl.LinkDB)
            ' sTipoPadre records whether the last container read was a panel ("Pn") or a time
            ' navigator ("Tn"), and the chart branches below depend on it.
            sTipoPadre = "Pn"
          Case "m6DTimeN"
            Dim mTN0 As New m6DTimeN
            mPan.Panel.Children.Add(mTN0)
            With mTN0
              AddHandler .m6DTimeN_Changed, AddressOf m6DTimeN_Changed
              AddHandler .m6DTimeN_LevelChanged, AddressOf m6DTimeN_LevelChanged
              .HorizontalAlignment = HorizontalAlignment.Stretch
              .VerticalAlignment = VerticalAlignment.Stretch
              .Name = wName
              .Params = wParams
              .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
              .IsEnabled = ctl.Enabled
              .LinkDB = ctl.LinkDB
              .Focusable = True
              .IsTabStop = False
              .Texto = ctl.Label
              .IsTabStop = False
              For Each ca As Dralefen.Datos.Datos.ControlAccion In ctl.AccionesControl
                Select Case ca.Evento
                  Case "CHANGED"
                    .AccionesChanged.Add(New m6Acción(ca.Accion, ca.ObjetoDB))
                End Select
              Next
              _m6cns_name.Add(.Name, mTN0)
              _m6cns_tabindex.Add(mTN0)
            End With
            sTipoPadre = "Tn"
            mTN = mTN0
          Case "m6DMap"
            Dim mMap0 As New m6DMap
            mPan.Panel.Children.Add(mMap0)
            With mMap0
              AddHandler .m6DMap_Click, AddressOf m6DMap_Click
              .HorizontalAlignment = HorizontalAlignment.Stretch
              .VerticalAlignment = VerticalAlignment.Stretch
              .Name = wName
              .Params = wParams
              .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
              .IsEnabled = ctl.Enabled
              .LinkDB = ctl.LinkDB
              .Focusable = True
              .IsTabStop = False
              .VarSet = ctl.VarSet
              .LinkForm = ctl.FormD
              .Panel = mPan
              For Each ca As Dralefen.Datos.Datos.ControlAccion In ctl.AccionesControl
                Select Case ca.Evento
                  ' Each "CLICK" action adds one "*" to the subtitle of the owning panel.
                  Case "CLICK" : mMap0.AccionesClick.Add(New m6Acción(ca.Accion, ca.ObjetoDB)) : mPan.Subtítulo &= "*"
                End Select
              Next
              _m6cns_name.Add(.Name, mMap0)
              _m6cns_tabindex.Add(mMap0)
              .Show()
            End With
          Case "m6DChart"
            Dim mCH0 As New m6DChart
            With mCH0
              AddHandler .m6DChart_Click, AddressOf m6DChart_Click
              ' The rewrite happens before Params is set, so every value read from mCH0 below sees
              ' "·6·" in place of "·1·".
              If sTipoPadre = "Tn" Then wParams = wParams.Replace("·1·", "·6·")
              .Params = wParams
              .VarSet = ctl.VarSet
              .LinkDB = ctl.LinkDB
              .LinkForm = ctl.FormD
              .Panel = mPan
              For Each ca As Dralefen.Datos.Datos.ControlAccion In ctl.AccionesControl
                Select Case ca.Evento
                  Case "CLICK" : .AccionesClick.Add(New m6Acción(ca.Accion, ca.ObjetoDB)) : mPan.Subtítulo &= "*"
                End Select
              Next

              ' Tipo "1" builds the chart using the red and green target global variables, "5"
              ' builds a tree map, "6" binds to mTN, and other values build a plain chart. Only
              ' under a panel is the chart built and added to it; in every case it is registered
              ' under wName.
              Select Case mCH0(m6DChart.eParámetros.Tipo)
                Case "1"
                  If sTipoPadre = "Pn" Then
                    .Genera(_m6.Conexión.M6Global.VariableGet(mCH0(m6DChart.eParámetros.TargetRojoVar), False), _m6.Conexión.M6Global.VariableGet(mCH0(m6DChart.eParámetros.TargetVerdeVar), False))
                    mPan.Panel.Children.Add(.Chart)
                    mPan.UpdateLayout()
                  End If
                  With .Chart
                    .HorizontalAlignment = HorizontalAlignment.Stretch
                    .VerticalAlignment = VerticalAlignment.Stretch
                    .Name = wName
                    .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
                    .IsEnabled = ctl.Enabled
                    .Focusable = False
                    .IsTabStop = False
                    _m6cns_name.Add(.Name, mCH0)
                    _m6cns_tabindex.Add(mCH0)
                  End With
                Case "5"
                  If sTipoPadre = "Pn" Then
                    .Genera()
                    mPan.Panel.Children.Add(.TreeMap)
                    mPan.UpdateLayout()
                  End If
                  With .TreeMap
                    .HorizontalAlignment = HorizontalAlignment.Stretch
                    .VerticalAlignment = VerticalAlignment.Stretch
                    .Name = wName
                    .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
                    .IsEnabled = ctl.Enabled
                    .Focusable = False
                    .IsTabStop = False

                    ' Group colours run from the palette colour towards white, across the 0.3 to
                    ' 1.0 range.
                    Dim gc As New TreeMapGroupGradientColorizer
                    gc.Palette = New DevExpress.Xpf.Charts.PastelKitPalette
                    gc.GradientColor = Colors.White
                    gc.Min = 0.3
                    gc.Max = 1.0
                    .Colorizer = gc

                    _m6cns_name.Add(.Name, mCH0)
                    _m6cns_tabindex.Add(mCH0)
                  End With
                Case "6"
                  ' Bound charts are not added to the panel here. MostrarCHs skips charts that
                  ' have DTimeN set, and MostrarTNs fills them instead.
                  .Genera(mTN)
                  _m6cns_name.Add(wName, mCH0)
                  _m6cns_tabindex.Add(mCH0)
                Case Else
                  If sTipoPadre = "Pn" Then
                    .Genera()
                    mPan.Panel.Children.Add(.Chart)
                    mPan.UpdateLayout()
                  End If
                  With .Chart
                    .HorizontalAlignment = HorizontalAlignment.Stretch
                    .VerticalAlignment = VerticalAlignment.Stretch
                    .Name = wName
                    .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
                    .IsEnabled = ctl.Enabled
                    .Focusable = False
                    .IsTabStop = False
                    _m6cns_name.Add(.Name, mCH0)
                    _m6cns_tabindex.Add(mCH0)
                  End With
              End Select
              ' Remembered so that the m6DSerie definitions that follow attach to this chart.
              mCH = mCH0
            End With
          Case "m6DGauge"
            Dim mGA0 As New m6DGauge
            With mGA0
              AddHandler .m6DGauge_Click, AddressOf m6DGauge_Click
              .Params = wParams
              .LinkDB = ctl.LinkDB
              .Texto = ctl.Label
              .LinkForm = ctl.FormD
              For Each ca As Dralefen.Datos.Datos.ControlAccion In ctl.AccionesControl
                Select Case ca.Evento
                  Case "CLICK" : .AccionesClick.Add(New m6Acción(ca.Accion, ca.ObjetoDB)) : mPan.Subtítulo &= "*"
                End Select
              Next
              ' The gauge starts from the global variable named by its LinkDB.
              .Genera(_m6.Conexión.M6Global.VariableGet(ctl.LinkDB, False))
            End With
            ' Defecto is "column,row,columnSpan,rowSpan". For example, "1,0,2,1" grows the panel
            ' grid to at least 3 columns and 1 row, then places the gauge at column 1, row 0,
            ' spanning 2 columns. Fewer than four parts, or a part that is not a number, throws.
            Dim strDefecto As String = ctl.Defecto
            With mPan.Panel
              .Children.Add(mGA0.Graph)
              Dim nCol As Integer = .ColumnDefinitions.Count
              Dim nRow As Integer = .RowDefinitions.Count
              While nCol < CInt(strDefecto.Split(","c)(0)) + CInt(strDefecto.Split(","c)(2))
                .ColumnDefinitions.Add(New ColumnDefinition)
                nCol += 1
              End While
              While nRow < CInt(strDefecto.Split(","c)(1)) + CInt(strDefecto.Split(","c)(3))
                .RowDefinitions.Add(New RowDefinition)
                nRow += 1
              End While
              Grid.SetColumn(mGA0.Graph, CInt(strDefecto.Split(","c)(0)))
              Grid.SetColumnSpan(mGA0.Graph, CInt(strDefecto.Split(","c)(2)))
              Grid.SetRow(mGA0.Graph, CInt(strDefecto.Split(","c)(1)))
              Grid.SetRowSpan(mGA0.Graph, CInt(strDefecto.Split(","c)(3)))

              With mGA0.Graph
                .HorizontalAlignment = HorizontalAlignment.Stretch
                .VerticalAlignment = VerticalAlignment.Stretch
                .Name = wName
                .Visibility = IIf(ctl.Visible, Visibility.Visible, Visibility.Collapsed)
                .IsEnabled = ctl.Enabled
                .Focusable = False
                .IsTabStop = False
                _m6cns_name.Add(.Name, mGA0)
                _m6cns_tabindex.Add(mGA0)
                .UpdateLayout()
              End With
            End With
          ' Series are not added to _m6cns_name or _m6cns_tabindex, so commands cannot reach them
          ' and the fill passes skip them. A non-empty SeriePath replaces the chart's. Type "10"
          ' goes into the chart's tree map, and any other type is added as a chart series.
          Case "m6DSerie"
            Dim mSR As New m6DSerie
            With mSR
              .Name = IIf(String.IsNullOrEmpty(ctl.Label), wName, ctl.Label)
              .Params = wParams
              .LinkDB = ctl.LinkDB
              .M6Enabled = ctl.Enabled
              If Not String.IsNullOrEmpty(mSR(m6DSerie.eParámetros.SeriePath)) Then mCH.SeriePath = mSR(m6DSerie.eParámetros.SeriePath)
              Select Case mSR(m6DSerie.eParámetros.Tipo)
                Case "10" : .Genera(mCH.TreeMap, mCH)
                Case Else : mCH.AddSerie(.Genera(mCH))
              End Select
            End With
          Case Else
        End Select
      End With
    Next
  End Sub

  ''' <summary>
  ''' Uses only the first dashboard entry whose Panel matches nPanel. Tag keeps the bare label so
  ''' that "Texto" commands can rebuild the title. With no matching entry the panel is never added
  ''' to the form's grid, but Show is still called.
  ''' </summary>
  Private Sub LlegirPanel(cn As m6DPanel, nPanel As Integer, sLinkDb As String)
    For Each db In _m6.Conexión.DatosForm.Dashboards
      If db.Panel = nPanel Then
        Dim nCol As Integer = -1
        Dim nFil As Integer = -1
        Dim nCols As Integer = -1
        Dim nFils As Integer = -1
        With db
          cn.Título = .Label
          cn.Subtítulo = _m6.Conexión.M6Global.VariableGet(sLinkDb, False)
          cn.Tag = .Label
          nCol = .Columna
          nFil = .Fila
          nCols = .Columnas
          nFils = .Filas
        End With
        _frm.pan.Children.Add(cn)
        ' A Columna of -1 leaves the panel at the grid's default cell. The grid grows to fit the
        ' panel's cells, as a panel's own grid does for its gauges.
        If nCol <> -1 Then
          ' For example, Columna 2 with Columnas 3 makes sure the grid has at least 5 columns.
          While _frm.pan.ColumnDefinitions.Count < nCol + nCols
            _frm.pan.ColumnDefinitions.Add(New ColumnDefinition)
          End While
          While _frm.pan.RowDefinitions.Count < nFil + nFils
            _frm.pan.RowDefinitions.Add(New RowDefinition)
          End While
          Grid.SetColumn(cn, nCol)
          Grid.SetRow(cn, nFil)
          Grid.SetColumnSpan(cn, nCols)
          Grid.SetRowSpan(cn, nFils)
        End If
        Exit For
      End If
    Next
    cn.Show()
  End Sub

  ''' <summary>
  ''' _frm and _m6 must be set before LlegirControls, which uses both. The menu states are captured
  ''' before Activar, and the controls are filled with data only after they have all been created
  ''' and the form activated.
  ''' </summary>
  Protected Overrides Sub Load()
    _frm = CType(frm, frmDashboard)
    _m6 = New Consulta(Connexió)
    _MenuAbierto = Mdi.mnOpciones.Abierto
    _FormsAbierto = Mdi.mnForms.Abierto
    _RutaAbierta = Mdi.mnRuta.Abierto
    LlegirControls()
    Activar()
    MostrarTNs()
    MostrarCHs()
  End Sub

  ''' <summary>
  ''' Loads each unbound chart, and every gauge and map, from its LinkDBSel procedure, one call per
  ''' control.
  ''' </summary>
  Private Sub MostrarCHs()
    For nCtl As Integer = 0 To _m6cns_tabindex.Count - 1
      If TypeOf _m6cns_tabindex(nCtl) Is m6DChart Then
        Dim CH As m6DChart = CType(_m6cns_tabindex(nCtl), m6DChart)
        If IsNothing(CH.DTimeN) Then
          Dim dt As DataTable = _m6.Conexión.DeSPaTable(CH(m6DChart.eParámetros.LinkDBSel), False)
          CH.Table = dt
        End If
      ElseIf TypeOf _m6cns_tabindex(nCtl) Is m6DGauge Then
        Dim GA As m6DGauge = CType(_m6cns_tabindex(nCtl), m6DGauge)
        Dim dt As DataTable = _m6.Conexión.DeSPaTable(GA(m6DGauge.eParámetros.LinkDBSel), False)
        GA.Table = dt
      ElseIf TypeOf _m6cns_tabindex(nCtl) Is m6DMap Then
        Dim MP As m6DMap = CType(_m6cns_tabindex(nCtl), m6DMap)
        Dim dt As DataTable = _m6.Conexión.DeSPaTable(MP(m6DMap.eParámetros.LinkDBSel), False)
        MP.Table = dt
      End If
    Next
  End Sub

  ''' <summary>
  ''' Walks the controls in read order and remembers the last time navigator. A chart bound to that
  ''' navigator gets its data, and when there are rows the navigator is shown and its Inicio and Fin
  ''' come from the XPath column of the first and last row; XPath "[Fecha]" reads column "Fecha".
  ''' With no rows, Mostrar is not called and the dates are left unchanged.
  ''' </summary>
  Private Sub MostrarTNs()
    Dim rTN As m6DTimeN = Nothing
    For nCtl As Integer = 0 To _m6cns_tabindex.Count - 1
      If TypeOf _m6cns_tabindex(nCtl) Is m6DTimeN Then
        rTN = CType(_m6cns_tabindex(nCtl), m6DTimeN)
      ElseIf TypeOf _m6cns_tabindex(nCtl) Is m6DChart Then
        Dim cTC As m6DChart = CType(_m6cns_tabindex(nCtl), m6DChart)
        If Not IsNothing(rTN) Then
          If cTC.DTimeN Is rTN Then
            Dim dt As DataTable = _m6.Conexión.DeSPaTable(cTC(m6DChart.eParámetros.LinkDBSel), False)
            cTC.Table = dt
            If dt.Rows.Count > 0 Then
              rTN.Mostrar()
              If Not IsDBNull(dt.Rows(0)(cTC(m6DChart.eParámetros.XPath).Replace("[", "").Replace("]", ""))) Then
                rTN.Inicio = CType(dt.Rows(0)(cTC(m6DChart.eParámetros.XPath).Replace("[", "").Replace("]", "")), Date)
              End If
              If Not IsDBNull(dt.Rows(dt.Rows.Count - 1)(cTC(m6DChart.eParámetros.XPath).Replace("[", "").Replace("]", ""))) Then rTN.Fin = CType(dt.Rows(dt.Rows.Count - 1)(cTC(m6DChart.eParámetros.XPath).Replace("[", "").Replace("]", "")), Date)
            End If
          End If
        End If
      End If
    Next
  End Sub

  Friend Overrides Sub Rule(lOn As Boolean)
  End Sub

End Class
