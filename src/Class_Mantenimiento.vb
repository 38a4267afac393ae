''' <summary>
''' Wraps one database connection and provides login, password, two-factor and mail lookups, a
''' form-lock protocol and the expansion of default-value expressions; the derived Patrón adds label
''' tables and a small formula evaluator. Each login-related call runs LOGOpen, makes one LOG call
''' with token, server, failover and database settings taken from the connection's global object,
''' then closes LOG. Locking reads the lock key and codes once and saves them as connection
''' variables, so that Lock(False) later releases the same values, guarded by the lLocked flag. In
''' Patrón, ActualizarCampoLabel writes values into label rows and into a variable table that
''' Evaluar reads by uppercase name.
''' </summary>
Friend Class Mantenimiento
    ''' <summary>
    ''' Set only by Lock() or Lock(True) after a successful request, cleared only by Lock(False);
    ''' the three-argument overload never touches it.
    ''' </summary>
    Private lLocked As Boolean
    Private ReadOnly _Conexión As m6ConexiónDB

    Friend ReadOnly Property Conexión As m6ConexiónDB
        Get
            Return _Conexión
        End Get
    End Property
    Friend Sub New(oConexiónDB As m6ConexiónDB)
        lLocked = False
        _Conexión = oConexiónDB
    End Sub

    ''' <summary>
    ''' Uses m6TokenLogin, as MailLogin and ValidarLogin do, whereas DFA passes m6Token plus the
    ''' language setting.
    ''' </summary>
    Friend Function CrearPassword(sUsuario As String, sPassword As String) As Integer
        LOGOpen()
        CrearPassword = LOG.CrearPassword(_Conexión.M6Global.m6TokenLogin, _Conexión.M6Global.m6ServerSQL, _Conexión.M6Global.m6Failover, _Conexión.M6Global.m6BDD, sUsuario, sPassword)
        LOG.Close()
    End Function
    Friend Function DFA() As Integer
        LOGOpen()
        DFA = LOG.Crear2FA(_Conexión.M6Global.m6Token, _Conexión.M6Global.m6ServerSQL, _Conexión.M6Global.m6Failover, _Conexión.M6Global.m6BDD, _Conexión.M6Global.m6Idioma)
        LOG.Close()
    End Function

    Friend Function LeerTipoForm(nForm As Integer) As Char
        Return _Conexión.M6Global.LeerForm(nForm).Tipo
    End Function
    ''' <summary>
    ''' Reads the first row returned for M6LCK: column 0 is the lock key and the other columns are
    ''' joined with "·" into the codes, e.g. columns U1, 7, 9 give key "U1" and codes "7·9". Both
    ''' are saved as connection variables for a later Lock(False). Unlike Lock(True), it requests
    ''' the lock even when one is already held. An empty result returns "" without locking.
    ''' </summary>
    Friend Function Lock() As String
        Dim sError = ""
        Dim sUsuario = ""
        Dim sLocks = ""

        With _Conexión
            Dim myTable = .DeSPaTable(.ObjetoDB("M6LCK"), False)

            If myTable.Rows.Count > 0 Then
                ' An exception here is returned as the error text.
                Try
                    Dim oRow = myTable.Rows(0)

                    For Each myColumn As DataColumn In myTable.Columns
                        If myColumn.Ordinal = 0 Then
                            sUsuario = oRow(0)
                        Else
                            sLocks += IIf(String.IsNullOrEmpty(sLocks), "", "·") & oRow(myColumn.Ordinal)
                        End If
                    Next
                    .VariableSet("m6LockClave", sUsuario, False)
                    .VariableSet("m6LockCódigo", sLocks, False)

                    sError = .M6Global.LockM6Form(True, sUsuario, sLocks)
                    ' The flag only moves from False to True here, so a failed relock while
                    ' already locked leaves it set.
                    If Not lLocked Then lLocked = String.IsNullOrEmpty(sError)
                Catch ex As Exception
                    sError = ex.Message

                End Try
            End If
        End With

        Return sError
    End Function
    ''' <summary>
    ''' With True, acts like Lock() but only when no lock is held, and then sets the flag from the
    ''' outcome. With False and a lock held, releases the key and codes saved at lock time; the
    ''' release result is ignored and the flag is cleared regardless, so this path always returns
    ''' "".
    ''' </summary>
    Friend Function Lock(lLock As Boolean) As String
        Dim sError = ""
        Dim sUsuario = ""
        Dim sLocks = ""

        With _Conexión
            If lLock Then
                If Not lLocked Then
                    Dim myTable = .DeSPaTable(.ObjetoDB("M6LCK"), False)

                    If myTable.Rows.Count > 0 Then
                        Try
                            Dim oRow = myTable.Rows(0)

                            For Each myColumn As DataColumn In myTable.Columns
                                If myColumn.Ordinal = 0 Then
                                    sUsuario = oRow(0)
                                Else
                                    sLocks += IIf(String.IsNullOrEmpty(sLocks), "", "·") & oRow(myColumn.Ordinal)
                                End If
                            Next
                            .VariableSet("m6LockClave", sUsuario, False)
                            .VariableSet("m6LockCódigo", sLocks, False)

                            sError = .M6Global.LockM6Form(True, sUsuario, sLocks)
                            lLocked = String.IsNullOrEmpty(sError)
                        Catch ex As Exception
                            sError = ex.Message

                        End Try
                    End If
                End If
            ElseIf lLocked Then
                sUsuario = .VariableGet("m6LockClave")
                sLocks = .VariableGet("m6LockCódigo")

                ' Empty codes mean none were recorded at lock time, so only the flag is reset.
                If Not String.IsNullOrEmpty(sLocks) Then .M6Global.LockM6Form(False, sUsuario, sLocks)
                lLocked = False
            End If
        End With

        Return sError
    End Function
    ''' <summary>
    ''' Passes the given key and codes straight through: M6LCK is not read, no variables are saved
    ''' and lLocked is unchanged. Only the lock request's error text is returned, and a release with
    ''' empty codes does nothing.
    ''' </summary>
    Friend Function Lock(lLock As Boolean, sClave As String, sCódigo As String) As String
        Dim sError = ""

        With _Conexión
            If lLock Then
                sError = .M6Global.LockM6Form(True, sClave, sCódigo)
            ElseIf Not String.IsNullOrEmpty(sCódigo) Then
                .M6Global.LockM6Form(False, sClave, sCódigo)
            End If
        End With

        Return sError
    End Function

    Friend Function MailLogin(sUsuario As String) As String
        LOGOpen()
        MailLogin = LOG.GetMailUsuario(_Conexión.M6Global.m6TokenLogin, _Conexión.M6Global.m6ServerSQL, _Conexión.M6Global.m6Failover, _Conexión.M6Global.m6BDD, sUsuario)
        LOG.Close()
    End Function

    Friend Function ValidarLogin(sUsuario As String, sPassword As String) As Integer
        LOGOpen()
        ValidarLogin = LOG.ValidarLogin(_Conexión.M6Global.m6TokenLogin, _Conexión.M6Global.m6ServerSQL, _Conexión.M6Global.m6Failover, _Conexión.M6Global.m6BDD, sUsuario, sPassword)
        LOG.Close()
    End Function

    Friend Function ValorDefecto(sDefecto As String) As String
        If Len(sDefecto) > 3 Then
            Dim sxDefecto = sDefecto.ToUpper.Substring(3)

            Select Case Left(sDefecto.ToUpper, 3)
                Case "FN "
                    Select Case sxDefecto
                        Case "DIA"
                            ValorDefecto = Format(Now, "General Date")
                        Case "HORA"
                            ValorDefecto = Format(Now, "Short Time")
                        Case "USUARIO"
                            ValorDefecto = _Conexión.M6Global.m6User
                        Case "PERFIL"
                            ValorDefecto = _Conexión.M6Global.m6Perfil
                        Case "IDIOMA"
                            ValorDefecto = _Conexión.M6Global.m6Idioma
                        Case "PRIMER_DIA_AÑO"
                            ValorDefecto = Format(CDate("01/01/" & Year(Now)), "General Date")
                        Case "ULTIMO_DIA_AÑO"
                            ' The date is built from its parts, independent of the current culture.
                            ValorDefecto = Format(New Date(Year(Now), 12, 31), "General Date")
                        Case "AÑO"
                            ValorDefecto = Year(Now)
                        Case Else
                            ValorDefecto = sDefecto
                    End Select
                Case "SP "
                    ValorDefecto = _Conexión.ObtenerOutputSP(sxDefecto)
                Case Else
                    If sDefecto.StartsWith("@") Then
                        Dim xValor = _Conexión.VariableGet(Mid(sDefecto, 2))
                        If String.IsNullOrEmpty(xValor) Then
                            xValor = _Conexión.M6Global.VariableGet(Mid(sDefecto, 2), False)
                        End If
                        ValorDefecto = xValor
                    Else
                        ValorDefecto = sDefecto
                    End If
            End Select
        Else
            ValorDefecto = sDefecto
        End If
    End Function

End Class
''' <summary>
''' Label tables pair a key in column 0 with a "·"-separated text in column 1 holding value,
''' formula, variable name and initial value in that order. Rows are grouped by their Línea column;
''' TableLabel and RowLabel choose the current table and group, which BuscarRow, ComentarioPatrón
''' and ActualizarCampoLabel work on.
''' </summary>
Friend Class Patrón
Inherits Mantenimiento

    ''' <summary>
    ''' The numbers are the field positions inside the packed column-1 text as ActualizarCampoLabel
    ''' writes it.
    ''' </summary>
    Public Enum eTipoValor
        Valor = 1
        Fórmula = 2
        Variable = 3
        ValorInicial = 4
    End Enum
    ''' <summary>
    ''' Operand stack shared by Evaluar and Opera; values stay strings and are converted with
    ''' Word2Dec only when combined.
    ''' </summary>
    Private ReadOnly _Words As New ArrayList
    ''' <summary>
    ''' Operator stack holding "(" markers and the characters + - * / &lt; &gt; |.
    ''' </summary>
    Private ReadOnly _Opers As New ArrayList
    ''' <summary>
    ''' Uppercase variable name to latest value, filled by ActualizarCampoLabel and read through
    ''' ValorVar.
    ''' </summary>
    Private ReadOnly _Vars As New Hashtable
    Private ReadOnly _Label As New DataSet
    Private _TableLabel As String = ""
    ''' <summary>
    ''' One-based ordinal of a Línea group, not a Línea value; BuscarLínea translates it.
    ''' </summary>
    Private _RowLabel As Integer = 1
    Private _InInsert As Boolean = False

    ReadOnly Property Label() As DataSet
        Get
            Return _Label
        End Get
    End Property
    ''' <summary>
    ''' Changing the table resets the group to the first; an empty name also drops every table from
    ''' the data set.
    ''' </summary>
    Property TableLabel() As String
        Get
            Return _TableLabel
        End Get
        Set(ByVal Value As String)
            _TableLabel = Value
            _RowLabel = 1
            If String.IsNullOrEmpty(Value) Then _Label.Tables.Clear()
        End Set
    End Property
    ReadOnly Property LabelTable() As DataTable
        Get
            If _Label.Tables.Contains(_TableLabel) Then
                Return _Label.Tables(_TableLabel)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Property RowLabel() As Integer
        Get
            Return _RowLabel
        End Get
        Set(ByVal Value As Integer)
            _RowLabel = Value
        End Set
    End Property
    ''' <summary>
    ''' Selects every row of the current group, or Nothing without a current table; an ordinal past
    ''' the last group selects Línea=0.
    ''' </summary>
    ReadOnly Property LabelRow() As DataRow()
        Get
            If Not IsNothing(LabelTable) Then
                Return _Label.Tables(_TableLabel).Select("Línea=" & BuscarLínea(_RowLabel))
            Else
                Return Nothing
            End If
        End Get
    End Property
    WriteOnly Property InInsert() As Boolean
        Set(ByVal Value As Boolean)
            _InInsert = Value
        End Set
    End Property

    Sub New(oConexiónDB As m6ConexiónDB)
        MyBase.New(oConexiónDB)
    End Sub

    ''' <summary>
    ''' Ignored while InInsert is True and when the key is not in the current group.
    ''' </summary>
    Public Sub ActualizarCampoLabel(sLinkDB As String, sValor As String, Optional lAct As Boolean = False)
        If _InInsert Then Exit Sub

        Dim oRow = BuscarRow(sLinkDB)

        If Not IsNothing(oRow) Then
            With oRow
                Dim sFórmula = ValorRow(oRow, eTipoValor.Fórmula).Trim
                Dim sVariable = ValorRow(oRow, eTipoValor.Variable).ToUpper
                Dim sValorInicial = ValorRow(oRow, eTipoValor.ValorInicial)

                ' A formula starting with "?" is dropped by any non-empty value unless it is
                ' exactly "?"; any other formula is dropped by a non-empty value unless lAct is
                ' True. E.g. "A+B" with value "5" loses the formula, but keeps it when lAct is
                ' set; an empty value keeps any formula.
                If sFórmula.StartsWith("?") Then
                    If sFórmula <> "?" And Not String.IsNullOrEmpty(sValor) Then sFórmula = ""
                Else
                    If Not String.IsNullOrEmpty(sValor) And Not lAct Then sFórmula = ""
                End If

                .BeginEdit()
                ' Rewritten in the same field order, with the variable name now uppercased.
                .Item(1) = sValor & "·" & sFórmula & "·" & sVariable & "·" & sValorInicial
                .EndEdit()

                ' The uppercase key matches the uppercasing in ValorVar, so formulas find the
                ' value whatever case they use.
                If Not String.IsNullOrEmpty(sVariable) Then
                    If _Vars.Contains(sVariable) Then
                        _Vars.Item(sVariable) = sValor
                    Else
                        _Vars.Add(sVariable, sValor)
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' The parameter shadows the field, so the decrement only changes the local copy. Each change
    ''' of Línea starts a new group: values 10,10,20,30 with ordinal 2 count 10 as the first and 20
    ''' as the second, returning 20.
    ''' </summary>
    Private Function BuscarLínea(_RowLabel As Integer) As Integer
        Dim i As Integer = 0

        For Each oRow As DataRow In LabelTable.Rows
            If oRow.Item("Línea") <> i Then
                i = oRow.Item("Línea")
                _RowLabel -= 1
                If _RowLabel = 0 Then Exit For
            End If
        Next

        ' 0 signals that the ordinal exceeds the number of groups.
        Return IIf(_RowLabel = 0, i, 0)
    End Function
    ''' <summary>
    ''' Compares column 0 within the current group only; the first match wins.
    ''' </summary>
    Public Function BuscarRow(sLinkDB As String) As DataRow
        BuscarRow = Nothing
        If Not IsNothing(LabelRow) Then
            For Each oRow As DataRow In LabelRow
                If oRow.Item(0) = sLinkDB Then
                    Return oRow
                End If
            Next
        End If
    End Function
    Public Function ComentarioPatrón() As String
        Return ValorRow(BuscarRow("//"), eTipoValor.Valor)
    End Function
    ''' <summary>
    ''' Returns the result as text, or "!" for an empty, "?" or "//" formula, a parse or arithmetic
    ''' failure, or an empty result. Operators have no precedence and are reduced from the right, so
    ''' "2*3+4" gives 2*(3+4) = 14.
    ''' </summary>
    Public Function Evaluar(sFórmula As String) As String
        Dim bError = False
        Select Case sFórmula
            Case "", "?", "//"
                bError = True
            Case Else
                ' Wrapping in parentheses lets the final ")" reduce the whole expression through
                ' Opera.
                Dim myEnumerator = ("(" & sFórmula & ")").GetEnumerator
                Dim sWord = ""
                ' A space means no operator is waiting to be pushed.
                Dim cOper As Char = Chr(32)
                Dim lOperando As Boolean = False

                _Words.Clear()
                _Opers.Clear()

                ' Any other character joins the current word, and spaces and "?" are skipped, so
                ' "A B" reads as the name "AB".
                Do While myEnumerator.MoveNext
                    Select Case myEnumerator.Current
                        Case "("
                            cOper = myEnumerator.Current
                        Case ")"
                            If cOper <> Chr(32) Then
                                bError = True
                                Exit Do
                            End If
                            If Not Opera(sWord) Then
                                bError = True
                                Exit Do
                            End If
                            ' Marks that a group value was just pushed, so a following "-"
                            ' subtracts instead of negating.
                            lOperando = True
                        Case "+", "-"
                            cOper = myEnumerator.Current
                        Case "*", "/"
                            cOper = myEnumerator.Current
                        Case "<", ">"
                            cOper = myEnumerator.Current
                        Case "|"
                            cOper = myEnumerator.Current
                        Case Chr(32), "?"
                        Case Else
                            sWord += myEnumerator.Current
                    End Select

                    If cOper <> Chr(32) Then
                        ' A "-" right after another operator, or after a "(" with operands before it,
                        ' negates what follows: it is pushed as "-1" and "*".
                        If cOper = "-" AndAlso String.IsNullOrEmpty(sWord) AndAlso Not lOperando AndAlso (_Opers(_Opers.Count - 1) <> "(" OrElse _Words.Count > 0) Then
                            sWord = "-1"
                            cOper = "*"
                        End If
                        _Opers.Add(cOper)
                        ' Names resolve at push time; an unknown non-numeric name becomes "",
                        ' which counts as 0 in arithmetic.
                        If Not String.IsNullOrEmpty(sWord) Then _Words.Add(ValorVar(sWord))
                        cOper = Chr(32)
                        sWord = ""
                        lOperando = False
                    End If
                Loop
        End Select

        If bError Then
            Evaluar = "!"
        Else
            If _Words.Count = 0 Then
                Evaluar = "!"
            Else
                ' A lone unknown name leaves "" here and yields "!".
                If String.IsNullOrEmpty(_Words(0)) Then
                    Evaluar = "!"
                Else
                    Evaluar = _Words(0)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Pushes the pending word, then pops operators and combines the top two operands until it
    ''' removes a "(". Returns False on an unmatched ")" or an exception.
    ''' </summary>
    Private Function Opera(ByRef sWord As String) As Boolean
        Opera = True

        Dim decResult As Decimal = 0
        If Not String.IsNullOrEmpty(sWord) Then
            _Words.Add(ValorVar(sWord))
            sWord = ""
        End If

        Do
            Dim i = _Opers.Count - 1
            Dim j = _Words.Count - 2

            If i >= 0 Then
                Dim cOper As Char = _Opers(i)
                _Opers.RemoveAt(i)
                ' Stopping at the first "(" closes exactly one group.
                If cOper = "(" Then Exit Do
                ' Subtraction becomes addition of a negated operand. The inner loop also negates
                ' operands of earlier "-" in a chain and flips them to "+", so "a-b-c", though
                ' reduced from the right, gives a+(-b)+(-c) rather than a-(b-c).
                If cOper = "-" Then
                    Dim p = i - 1
                    Dim q = j + 1
                    cOper = "+"
                    _Words(q) = CStr(-Word2Dec(_Words(q)))

                    If p >= 0 Then
                        Do While _Opers(p) = "-"
                            q -= 1
                            _Words(q) = CStr(-Word2Dec(_Words(q)))
                            _Opers(p) = "+"
                            p -= 1
                            If p < 0 Then Exit Do
                        Loop
                    End If
                End If

                ' With one operand left, j is negative and the operator is dropped after any
                ' negation, so a leading "-5" ends as -5.
                If j >= 0 Then
                    Dim sWord1 As String = _Words(j)
                    Dim sWord2 As String = _Words(j + 1)

                    _Words.RemoveRange(j, 2)

                    Try
                        Select Case cOper
                            Case "+"
                                decResult = Word2Dec(sWord1) + Word2Dec(sWord2)
                            Case "*"
                                decResult = Word2Dec(sWord1) * Word2Dec(sWord2)
                            Case "/"
                                decResult = Word2Dec(sWord1) / Word2Dec(sWord2)
                            Case ">"
                                ' ">" keeps the left operand when it is larger, otherwise 0; "<"
                                ' likewise when it is smaller; "|" rounds the left operand to the
                                ' right operand's number of decimals, e.g. 2.346|2 gives 2.35.
                                decResult = Word2Dec(IIf(Word2Dec(sWord1) > Word2Dec(sWord2), sWord1, "0"))
                            Case "<"
                                decResult = Word2Dec(IIf(Word2Dec(sWord1) < Word2Dec(sWord2), sWord1, "0"))
                            Case "|"
                                decResult = Math.Round(Word2Dec(sWord1), CInt(Word2Dec(sWord2)))
                        End Select
                    Catch ex As Exception
                        Opera = False
                    End Try

                    _Words.Add(CStr(decResult))
                End If
            Else
                ' No operators left before a "(" means an unmatched ")".
                Opera = False
            End If
        Loop While Opera

        ' "-" operators just below the closed group are applied now to the value on top and those
        ' beneath it, each becoming "+".
        If Opera Then
            Dim i = _Opers.Count - 1
            Dim j = _Words.Count - 1

            If i >= 0 Then
                Do While _Opers(i) = "-"
                    Try
                        _Words(j) = CStr(-Word2Dec(_Words(j)))
                        _Opers(i) = "+"
                        i -= 1
                        j -= 1
                        If i < 0 Then Exit Do
                    Catch ex As Exception
                        Opera = False
                        Exit Do
                    End Try
                Loop
            End If
        End If
    End Function
    ''' <summary>
    ''' Drops the formula, variable and initial-value parts from every row of every table, leaving
    ''' only the value in column 1.
    ''' </summary>
    Public Sub LabelNet()
        For Each oDT As DataTable In _Label.Tables
            For Each oRow As DataRow In oDT.Rows
                With oRow
                    .BeginEdit()
                    .Item(1) = ValorRow(oRow, eTipoValor.Valor)
                    .EndEdit()
                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' Passes column 1, the field number and "·" to TreuVar and trims the result; a missing row or
    ''' null column gives "".
    ''' </summary>
    Public Function ValorRow(drx As DataRow, eTipoValor As eTipoValor) As String
        ValorRow = ""
        If Not IsNothing(drx) AndAlso Not IsDBNull(drx.Item(1)) Then
            ValorRow = TreuVar(drx.Item(1), eTipoValor, "·"c).Trim
        End If
    End Function
    ''' <summary>
    ''' Lookup is case-insensitive, and a variable whose name is numeric text takes precedence over
    ''' that literal.
    ''' </summary>
    Private Function ValorVar(sVar As String) As String
        sVar = sVar.ToUpper
        If _Vars.Contains(sVar) Then
            Return _Vars(sVar)
        Else
            If IsNumeric(sVar) Then
                Return sVar
            Else
                Return ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Non-numeric text, including "", counts as 0.
    ''' </summary>
    Private Shared Function Word2Dec(sWord As String) As Decimal
        If IsNumeric(sWord) Then
            Return CDec(sWord)
        Else
            Return 0
        End If
    End Function
End Class
