' Runs the reports listed by a database result set and, per row, shows, prints, exports or emails
' them through Crystal Reports (.rpt) or a Reporting Services server report (.rdl). Load takes a
' snapshot of the MDI menu states, builds the query object and calls Acció("M6RPT"), which feeds
' Mostrar and then closes the window when printing or exporting happened. Mostrar sets
' _DirectPrinter and _Export while walking the rows, and Acció reads them only after Mostrar
' returns. Close restores the menus recorded at Load and releases the report document and both
' viewers. Dispose covers the report document, _component and the native handle.
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Reporting.WinForms
Imports System.Net.Mail
Imports System.Reflection

Partial Friend Class cFrmReport
    Inherits cFrm
    Implements IDisposable

    ''' <summary>
    ''' Typed view of the base form's frm, assigned in Load; its cr viewer and panCr panel show
    ''' Crystal output, and its rv viewer and panRv panel show server reports; Close sets it to
    ''' Nothing.
    ''' </summary>
    Private WithEvents _frm As frmReport
    ''' <summary>
    ''' Disposed together with _Rpt when Dispose runs with disposing True; errors there are
    ''' swallowed.
    ''' </summary>
    Private ReadOnly _component As Component
    ''' <summary>
    ''' Built in Load over Connexió; every database call in this class goes through its Conexión.
    ''' </summary>
    Private _m6 As Consulta


    ''' <summary>
    ''' One document is reused for every .rpt row, and each row calls Load on it again, so the
    ''' viewer shows the definition loaded last; Close disposes it and sets it to Nothing.
    ''' </summary>
    Private _Rpt As New ReportDocument()
    ''' <summary>
    ''' Native handle passed to CloseHandle in Dispose(Boolean) and reset to zero afterwards.
    ''' </summary>
    Private _hde As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Win32 CloseHandle, called on both the managed and the finalizer disposal paths.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Kernel32", EntryPoint:="CloseHandle")>
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Makes Dispose(Boolean) do its work once; later calls find it True and return.
    ''' </summary>
    Private _disposed As Boolean = False
    ''' <summary>
    ''' Menu states recorded in Load; Close clicks the same buttons for each one that was open, so
    ''' the MDI returns to how it looked when the window opened.
    ''' </summary>
    Private _MenuAbierto As Boolean = False
    Private _FormsAbierto As Boolean = False
    Private _RutaAbierta As Boolean = False

    ''' <summary>
    ''' Set True in Mostrar whenever the rows carry a PrinterName column, even when this row's value
    ''' is null, and overwritten by a non-null VerPantalla; when True, .rpt reports print instead of
    ''' showing and Acció closes the window.
    ''' </summary>
    Private _DirectPrinter As Boolean = False
    Friend ReadOnly Property DirectPrinter As Boolean
        Get
            Return _DirectPrinter
        End Get
    End Property
    ''' <summary>
    ''' Set True by a .rpt row when an ExportDestination column exists, or by the first .rdl row
    ''' only when that value is non-null; Acció closes the window when it is True.
    ''' </summary>
    Private _Export As Boolean = False
    Friend ReadOnly Property Export As Boolean
        Get
            Return _Export
        End Get
    End Property

#Region " IDisposable "
    ''' <summary>
    ''' Raises the connection's M6 flag only around one query and returns the first column of the
    ''' first row, or an empty string when no row comes back; Mostrar signs an exported PDF only
    ''' when this value is non-empty.
    ''' </summary>
    Private Function ObtenerCertificadoNumeroSerie() As String

        _m6.Conexión.M6 = True
        Dim DtTaulaMig As DataTable = _m6.Conexión.DeSQLaTable("Select CertificadoPDF From m6LogInParams")
        _m6.Conexión.M6 = False

        If DtTaulaMig.Rows.Count > 0 Then
            Return DtTaulaMig.Rows(0)(0).ToString()
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Disposes the report document first, with errors ignored, then runs the shared cleanup and
    ''' stops the finalizer from running it again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _Rpt.Dispose()
        Catch ex As Exception

        End Try
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub


    ' Dispose(bool disposing) executes in two distinct scenarios.
    ' If disposing equals true, the method has been called directly
    ' or indirectly by a user's code. Managed and unmanaged resources
    ' can be disposed.
    ' If disposing equals false, the method has been called by the 
    ' runtime from inside the finalizer and you should not reference 
    ' other objects. Only unmanaged resources can be disposed.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me._disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                Try
                    _Rpt.Dispose()
                    ' Failures in either disposal are ignored, so the handle below is still closed
                    ' and _disposed is still set.
                    _component.Dispose()
                Catch ex As Exception

                End Try
            End If

            ' Release unmanaged resources. If disposing is false,
            ' only the following code is executed.

            ' Note that this is not thread safe.
            CloseHandle(_hde)
            _hde = IntPtr.Zero

            ' Note disposing has been done.
            _disposed = True

        End If
    End Sub

#End Region
    ''' <summary>
    ''' Dispatches MDI command strings: "Cerrar" closes the window, an empty string does nothing,
    ''' "M6RPT" runs the reports, and unknown commands are ignored.
    ''' </summary>
    Friend Overrides Sub Acció(ByVal s As String)
        Select Case s
            Case "Cerrar"
                Call Mdi.TancarForm()
            Case ""
            Case "M6RPT"
                Call Mdi.Esperar(True)
                ' The value ObjetoDB returns for the command goes to Mostrar, which reads the
                ' report rows with DeSPaTable; the wait indicator stays on until Mostrar returns,
                ' including rows that fail and show a message.
                Call Mostrar(_m6.Conexión.ObjetoDB(s))
                Call Mdi.Esperar(False)
                ' After printing or exporting the window has nothing to show, so it closes at
                ' once; a window in view mode (both flags False) stays open.
                If _DirectPrinter Or _Export Then
                    Call Mdi.TancarForm()
                End If

        End Select
    End Sub
    ''' <summary>
    ''' Clears the global link variable, tells the MDI a window is active, and clicks the button of
    ''' each MDI menu that is open at this moment; HV picks the horizontal or vertical option
    ''' button.
    ''' </summary>
    Protected Overrides Sub ActivarFrm()

        Call VariableSetGlobal("m6ControlLink", "", False)

        Call Mdi.IsWindow(True)

        If Mdi.mnOpciones.Abierto Then
            If HV = "H"c Then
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
    ''' Closing is never refused.
    ''' </summary>
    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs _AccióCLS on the database if it is set, releases the report, clicks the menu buttons
    ''' recorded at Load and disposes both viewers before dropping the form references.
    ''' </summary>
    Friend Overrides Function Close() As Boolean

        _Rpt.Close()

        Mdi.IsWindow(False)
        ' Runs only when _AccióCLS is neither Nothing nor empty.
        If Not String.IsNullOrEmpty(_AccióCLS) Then _m6.Conexión.ActualizarBDD(_AccióCLS)

        If Not IsNothing(_Rpt) Then
            Try
                _Rpt.Close()
                _Rpt.Dispose()
            Catch Ex As Exception

            End Try
            _Rpt = Nothing
        End If

        ' Uses the states recorded in Load, not the current ones, so menus that were open when the
        ' window opened get the same click.
        If _MenuAbierto Then
            If HV = "H"c Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If

        If _FormsAbierto Then
            Mdi.btnForm2.PerformClick(False)
        End If
        If _RutaAbierta Then
            Mdi.btnForm1.PerformClick(False)
        End If

        ' Each viewer is disposed in its own Try, so a failure on rv does not stop cr from being
        ' disposed.
        Try
            _frm.rv.Dispose()
            GC.SuppressFinalize(_frm.rv)
        Catch ex As Exception

        End Try
        Try
            _frm.cr.Dispose()
            GC.SuppressFinalize(_frm.cr)
        Catch ex As Exception

        End Try

        ' Forces a collection once both viewers and the report document have been released.
        GC.Collect()

        frm = Nothing
        _frm = Nothing
        Return True
    End Function
    Friend Overrides Sub DesactivarFrm()

    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)

    End Sub
    ''' <summary>
    ''' Reads the file as windows-1252, one line at a time, applies every key/value replacement in
    ''' list order, and joins the lines with CRLF, including after the last one; for example, the
    ''' pair ("#Total#", "12") turns "Sum: #Total#" into "Sum: 12". A later pair can act on text an
    ''' earlier pair produced.
    ''' </summary>
    Private Shared Function LlegirHtml(ByVal sFichero As String, ByVal cShars As List(Of KeyValuePair(Of String, String))) As String
        Dim sStream As String = ""
        Dim sLinea As String
        Using file As TextReader = New StreamReader(sFichero, Encoding.GetEncoding("windows-1252"))
            Do
                sLinea = file.ReadLine
                ' ReadLine returns Nothing at end of file, which ends the loop; an empty line
                ' comes back as "" and is kept.
                If IsNothing(sLinea) Then Exit Do
                For Each Shar As KeyValuePair(Of String, String) In cShars
                    sLinea = sLinea.Replace(Shar.Key, Shar.Value)
                Next
                sLinea = sLinea.Replace("#A#", "prova")

                sStream = sStream & sLinea & vbCrLf
            Loop
            file.Close()
        End Using

        Return sStream

    End Function
    ''' <summary>
    ''' The menu states are recorded before Activar, so Close restores them as they were when the
    ''' window opened.
    ''' </summary>
    Protected Overrides Sub Load()
        _frm = CType(frm, frmReport)
        _m6 = New Consulta(Connexió)
        _MenuAbierto = Mdi.mnOpciones.Abierto
        _FormsAbierto = Mdi.mnForms.Abierto
        _RutaAbierta = Mdi.mnRuta.Abierto

        Activar()
        Acció("M6RPT")
    End Sub
    ''' <summary>
    ''' Each row of the result set is one report; the column set is shared by all rows, so
    ''' Columns.Contains checks apply to the whole set while values are read per row.
    ''' </summary>
    Private Sub Mostrar(ByVal sObjetoDb As String)

        Dim DtReports As DataTable = _m6.Conexión.DeSPaTable(sObjetoDb, False)
        ' These locals are declared outside the loop, so a value read for one row carries over to
        ' later rows unless that row overwrites it; only nCopies is reset each row.
        Dim sSelection As String = ""
        ' Holds a label of the current step, shown together with any error in the Catch; an .rdl
        ' row also reuses it for its Text column.
        Dim s As String = ""
        Dim sExportFileName As String = ""
        Dim sExportPath As String = ""
        Dim nExportDestination As Integer = 0
        Dim sExportTo As String = ""
        Dim sExportTitle As String = ""
        Dim sExportCC As String = ""
        Dim sExportSubj As String = ""
        Dim sExportMssg As String = ""
        Dim nPaperSize As Single = 0
        Dim nPaperAlto As Single = 0
        Dim nPaperKind As Integer = 0
        Dim nPaperOri As Integer = 0
        Dim lReadRequested As Boolean = False
        Dim lSMTP As Boolean = False
        Dim sFrom As String = ""
        Dim sBody As String = ""
        Dim sServer As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        Dim sPort As String = ""
        Dim sFirma As String = ""
        Dim lSMTP_Secure As Boolean = False
        Dim lFirmarPDF As Boolean = False
        Dim nCopies As Integer
        Dim sPostSP As String = ""


        ' Each row has its own Try, so a failing row shows its error and the loop goes on with the
        ' next row.
        For Each drRpt As DataRow In DtReports.Rows
            nCopies = 1
            Try
                Dim sNom As String = CStr(drRpt!ReportSource)
                ' The extension is the second dot-separated segment: "Inv.rpt" gives "rpt", but
                ' "Inv.v2.rpt" gives "v2" and matches neither branch; a name without a dot throws,
                ' and the row's Catch reports it.
                Dim sExt As String = sNom.Split("."c)(1).ToLower
                If sExt = "rpt" Then

                    Dim sVersion As String = Connexió.M6Global.VersiónStd()

                    ' Codi takes the report file name for both .rpt and .rdl rows.
                    Codi = sNom

                    With _Rpt
                        ' Only the Case Else branch exists, so every report name takes the same
                        ' path.
                        Select Case sNom
                            Case Else
                                s = "Report " & sNom
                                Dim dtServerSQLName As New DataTable
                                Dim sServerName As String = _m6.Conexión.M6Global.m6ServerSQL
                                ' The server name SQL Server reports for itself replaces the
                                ' configured m6ServerSQL when the two differ, and that name is
                                ' used for every connection below.
                                dtServerSQLName = _m6.Conexión.DeSQLaTable("SELECT @@servername")

                                If dtServerSQLName.Rows(0)(0).ToString <> sServerName Then
                                    sServerName = dtServerSQLName.Rows(0)(0).ToString
                                End If
                                dtServerSQLName.Dispose()

                                ' In the cloud, the file comes from Reports with forward slashes;
                                ' otherwise the versioned folder wins when the file exists there.
                                ' For example, version "5" and "Inv.rpt" try Reports\5\Inv.rpt and
                                ' fall back to Reports\Inv.rpt.
                                If (Cloud) Then
                                    .Load(Path() & "/Reports/" & sNom)
                                Else
                                    If IO.File.Exists(Path() & "\Reports\" & sVersion & "\" & sNom) Then
                                        .Load(Path() & "\Reports\" & sVersion & "\" & sNom)

                                    Else
                                        .Load(Path() & "\Reports\" & sNom)
                                    End If
                                End If

                                s = "ConectionString"
                                ' Subreports get their server, database and logon first, then the
                                ' main report; each connection info is set, and then
                                ' SetDatabaseLogon is applied to the whole document.
                                For Each subR As ReportDocument In .Subreports
                                    For Each conex As CrystalDecisions.Shared.IConnectionInfo In subR.DataSourceConnections
                                        conex.SetConnection(sServerName, _m6.Conexión.M6Global.m6BDD, False)
                                        conex.SetLogon("Elvitor6", CnM6_OP)
                                    Next
                                    subR.SetDatabaseLogon("Elvitor6", CnM6_OP, sServerName, _m6.Conexión.M6Global.m6BDD, True)
                                Next
                                For Each conex As CrystalDecisions.Shared.IConnectionInfo In .DataSourceConnections
                                    conex.SetConnection(sServerName, _m6.Conexión.M6Global.m6BDD, False)
                                    conex.SetLogon("Elvitor6", CnM6_OP)
                                Next
                                .SetDatabaseLogon("Elvitor6", CnM6_OP, sServerName, _m6.Conexión.M6Global.m6BDD, True)

                                If DtReports.Columns.Contains("SelectionFormula") Then
                                    If Not IsDBNull(drRpt.Item("SelectionFormula")) Then
                                        sSelection = CStr(drRpt.Item("SelectionFormula"))
                                        s = "SelectionFormula " & sSelection
                                        ' A row formula is ANDed onto any formula already stored
                                        ' in the report: an existing "{a}=1" and a row value
                                        ' "{b}=2" give "{a}=1 AND {b}=2".
                                        If Not String.IsNullOrEmpty(.DataDefinition.RecordSelectionFormula) Then
                                            .DataDefinition.RecordSelectionFormula &= " AND " & sSelection
                                        Else
                                            .DataDefinition.RecordSelectionFormula = sSelection
                                        End If

                                    End If
                                End If

                                ' Starts from the default printer, which a non-null PrinterName
                                ' replaces.
                                .PrintOptions.PrinterName = ImpresoraDefecte()

                                If DtReports.Columns.Contains("PrinterName") Then
                                    ' The column's presence alone switches to direct printing,
                                    ' even when this row's value is null.
                                    _DirectPrinter = True
                                    If Not IsDBNull(drRpt("PrinterName")) Then
                                        Dim sImpresora As String = ObtenirImpresora(CStr(drRpt("PrinterName")))
                                        s = "PrinterName " & sImpresora
                                        .PrintOptions.PrinterName = sImpresora
                                    End If
                                End If

                                If DtReports.Columns.Contains("ExportDestination") Then
                                    ' The column's presence alone turns on export mode; the
                                    ' destination details are read only when the value is
                                    ' non-null.
                                    _Export = True
                                    If Not IsDBNull(drRpt("ExportDestination")) Then
                                        nExportDestination = (CInt(drRpt("ExportDestination").ToString))
                                        sExportFileName = drRpt.Item("FileDestination").ToString
                                        sExportPath = drRpt.Item("PathDestination").ToString
                                        If DtReports.Columns.Contains("Email") Then sExportTo = drRpt.Item("Email").ToString
                                        If DtReports.Columns.Contains("CCO") Then sExportCC = drRpt.Item("CCO").ToString
                                        If DtReports.Columns.Contains("Subject") Then sExportSubj = drRpt.Item("Subject").ToString
                                        If DtReports.Columns.Contains("Message") Then sExportMssg = drRpt.Item("Message").ToString
                                        ' A null in a column read with CBool makes the conversion
                                        ' throw, and the row's Catch reports it; FirmarPDF is the
                                        ' only flag checked for null first.
                                        If DtReports.Columns.Contains("ReadRequested") Then lReadRequested = CBool(drRpt.Item("ReadRequested"))
                                        If DtReports.Columns.Contains("SMTP") Then lSMTP = CBool(drRpt.Item("SMTP"))
                                        If DtReports.Columns.Contains("SMTP_Secure") Then lSMTP_Secure = CBool(drRpt.Item("SMTP_Secure"))

                                        If DtReports.Columns.Contains("From") Then sFrom = drRpt.Item("From").ToString
                                        If DtReports.Columns.Contains("Server") Then sServer = drRpt.Item("Server").ToString
                                        If DtReports.Columns.Contains("User") Then sUser = drRpt.Item("User").ToString
                                        If DtReports.Columns.Contains("Password") Then sPass = drRpt.Item("Password").ToString
                                        If DtReports.Columns.Contains("Port") Then sPort = drRpt.Item("Port").ToString
                                        If DtReports.Columns.Contains("Firma") Then sFirma = drRpt.Item("Firma").ToString

                                        If DtReports.Columns.Contains("HtmlBody") Then sBody = drRpt.Item("HtmlBody").ToString
                                        If DtReports.Columns.Contains("FirmarPDF") Then
                                            If Not IsDBNull(drRpt.Item("FirmarPDF")) Then lFirmarPDF = CBool(drRpt.Item("FirmarPDF"))
                                        End If

                                    End If
                                End If

                                If DtReports.Columns.Contains("Copias") Then
                                    If Not IsDBNull(drRpt("Copias")) Then
                                        If IsNumeric(drRpt("Copias")) Then
                                            ' Only a numeric Copias changes the count; null or
                                            ' non-numeric values keep 1.
                                            nCopies = CInt(drRpt("Copias"))
                                        End If
                                    End If
                                End If

                                If DtReports.Columns.Contains("AltoReport") Then
                                    If Not IsDBNull(drRpt("AltoReport")) Then
                                        ' AltoReport is the height and AnchoReport the width;
                                        ' paper lookup below runs only when both end up non-zero.
                                        If IsNumeric(drRpt("AltoReport")) Then nPaperAlto = CInt(drRpt("AltoReport"))
                                    End If
                                End If
                                If DtReports.Columns.Contains("AnchoReport") Then
                                    If Not IsDBNull(drRpt("AnchoReport")) Then
                                        If IsNumeric(drRpt("AnchoReport")) Then nPaperSize = CInt(drRpt("AnchoReport"))
                                    End If
                                End If
                                If DtReports.Columns.Contains("VerPantalla") Then
                                    If Not IsDBNull(drRpt("VerPantalla")) Then
                                        ' "1" means show on screen and sets _DirectPrinter False;
                                        ' any other non-null value, such as "0", forces printing,
                                        ' overriding the PrinterName column.
                                        _DirectPrinter = CBool(drRpt("VerPantalla").ToString <> "1")
                                    End If
                                End If
                                If DtReports.Columns.Contains("Orientación") Then
                                    If Not IsDBNull(drRpt("Orientación")) Then
                                        ' 1 means portrait and 2 means landscape; any other value
                                        ' keeps the report's own orientation.
                                        If IsNumeric(drRpt("Orientación")) Then nPaperOri = CInt(drRpt("Orientación"))
                                    End If
                                End If
                                If DtReports.Columns.Contains("SPPost") Then
                                    If Not IsDBNull(drRpt("SPPost")) Then
                                        ' Procedure run after export, once the exported file has
                                        ' been stored in connection variables.
                                        sPostSP = CStr(drRpt("SPPost"))
                                    End If
                                End If


                                ' Every column outside this reserved list becomes a report
                                ' parameter with the same name, and DBNull passes Nothing; a
                                ' column name the report has no parameter for makes
                                ' SetParameterValue throw, and the row's Catch reports it.
                                For Each c As DataColumn In DtReports.Columns
                                    Dim S1 As String = c.ColumnName
                                    If S1 <> "ReportSource" And S1 <> "SelectionFormula" And S1 <> "PrinterName" And
                                    S1 <> "Copias" And S1 <> "ExportDestination" And S1 <> "FileDestination" And S1 <> "PathDestination" And
                                    S1 <> "Email" And S1 <> "Subject" And S1 <> "Message" And S1 <> "AnchoReport" And S1 <> "AltoReport" And
                                    S1 <> "CCO" And S1 <> "Server" And S1 <> "Password" And S1 <> "From" And S1 <> "SMTP" And
                                    S1 <> "ReadRequest" And S1 <> "ReadRequested" And S1 <> "User" And S1 <> "Text" And S1 <> "Port" And S1 <> "Firma" And S1 <> "HtmlBody" And
                                    S1 <> "VerPantalla" And S1 <> "Orientación" And S1 <> "SMTP_Secure" And S1 <> "FirmarPDF" And S1 <> "SPPost" Then
                                        If IsDBNull(drRpt.Item(S1)) Then
                                            s = "Parameter " & S1 & " = Nothing"
                                            .SetParameterValue(S1, Nothing)
                                        Else
                                            s = "Parameter " & S1 & " = " & CStr(drRpt.Item(c))
                                            .SetParameterValue(S1, drRpt.Item(c))
                                        End If
                                    End If
                                Next
                        End Select

                    End With
                    If Not (nPaperAlto = 0) And Not (nPaperSize = 0) Then
                        ' ObtenirPaper returns 0 when the printer has no size with exactly this
                        ' width and height, and then the report's own paper size is kept.
                        nPaperKind = ObtenirPaper(nPaperSize, nPaperAlto, _Rpt.PrintOptions.PrinterName)
                        If nPaperKind <> 0 Then _Rpt.PrintOptions.PaperSize = CType(nPaperKind, CrystalDecisions.Shared.PaperSize)
                    End If
                    If nPaperOri = 1 Then
                        _Rpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
                    ElseIf nPaperOri = 2 Then
                        _Rpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
                    End If
                    s = ""
                    ' Priority is print, then export, then show on screen.
                    If _DirectPrinter Then
                        With _Rpt
                            ' Start and end page 0 print every page; collation is off.
                            .PrintToPrinter(nCopies, False, 0, 0)
                        End With
                    ElseIf _Export Then
                        ' The file name is appended to the path with nothing in between, so a path
                        ' such as "C:\Out\" needs its trailing separator.
                        If Not String.IsNullOrEmpty(sExportPath) Then
                            If Not Directory.Exists(sExportPath) Then
                                Directory.CreateDirectory(sExportPath)
                            End If
                        End If
                        ' Codes 1 to 9 choose the format; any other code writes no file, but the
                        ' signing, email and SPPost steps below still run.
                        Select Case nExportDestination
                            Case 1
                                _Rpt.ExportToDisk(ExportFormatType.PortableDocFormat, sExportPath & sExportFileName)
                            Case 2
                                _Rpt.ExportToDisk(ExportFormatType.RichText, sExportPath & sExportFileName)
                            Case 3
                                _Rpt.ExportToDisk(ExportFormatType.WordForWindows, sExportPath & sExportFileName)
                            Case 4
                                _Rpt.ExportToDisk(ExportFormatType.Excel, sExportPath & sExportFileName)
                            Case 5
                                _Rpt.ExportToDisk(ExportFormatType.CharacterSeparatedValues, sExportPath & sExportFileName)
                            Case 6
                                _Rpt.ExportToDisk(ExportFormatType.Xml, sExportPath & sExportFileName)
                            Case 7
                                _Rpt.ExportToDisk(ExportFormatType.Text, sExportPath & sExportFileName)
                            Case 8
                                _Rpt.ExportToDisk(ExportFormatType.TabSeperatedText, sExportPath & sExportFileName)
                            Case 9
                                _Rpt.ExportToDisk(ExportFormatType.CrystalReport, sExportPath & sExportFileName)

                        End Select
                        ' Only PDF exports (code 1) are signed, and only when a certificate value
                        ' is found.
                        If lFirmarPDF And nExportDestination = 1 Then
                            Dim sNumCer As String = ObtenerCertificadoNumeroSerie()
                            If Not sNumCer = "" Then
                                FirmarPDF.FirmarPDF.FirmaPDF(sExportPath & sExportFileName, sNumCer)
                            End If
                        End If

                        ' Mail goes out only when a recipient is set, with the file name as
                        ' subject when Subject is empty; without the SMTP flag the fourth argument
                        ' is True and the server, user, password and port are passed blank.
                        If Not String.IsNullOrEmpty(sExportTo) Then

                            If lSMTP Then
                                Call StrictOff.MensajeM6Enviar(_m6.Conexión.M6Global, sExportTo, IIf(String.IsNullOrEmpty(sExportSubj), sExportFileName, sExportSubj).ToString, False, sExportMssg, sExportPath & sExportFileName, lReadRequested, lSMTP, sFrom, sServer, sExportCC, sUser, sPass, sPort, sFirma, sBody, lSMTP_Secure)
                            Else
                                Call StrictOff.MensajeM6Enviar(_m6.Conexión.M6Global, sExportTo, IIf(String.IsNullOrEmpty(sExportSubj), sExportFileName, sExportSubj).ToString, True, sExportMssg, sExportPath & sExportFileName, lReadRequested, False, sFrom, "", sExportCC, "", "", "", sFirma, sBody, False)
                            End If

                        End If
                        If Not String.IsNullOrEmpty(sPostSP) Then
                            If Not String.IsNullOrEmpty(sExportPath & sExportFileName) Then
                                ' The exported file must exist here, or ReadAllBytes throws and
                                ' the row's Catch reports it before SPPost runs.
                                Dim bData As Byte() = File.ReadAllBytes(sExportPath & sExportFileName)
                                Dim m As New MemoryStream
                                m.Write(bData, 0, bData.Length)
                                ' The file name and its bytes are stored as connection variables
                                ' before the procedure runs.
                                _m6.Conexión.VariableSet("m6DocRpt$", sExportFileName, False)
                                _m6.Conexión.VariableSet("m6DocRpt", "(Image)", False)
                                _m6.Conexión.ImageSet("m6DocRpt", m)
                            End If
                            _m6.Conexión.ActualizarBDD(sPostSP)
                        End If
                    Else
                        ' View mode: the Crystal viewer shows the loaded document at 100% and its
                        ' panel is made visible.
                        _frm.cr.ReportSource = _Rpt
                        _frm.cr.Zoom(100)
                        _frm.panCr.Visibility = System.Windows.Visibility.Visible
                    End If

                ElseIf sExt = "rdl" Then  'Reporting Services
                    Codi = sNom
                    ' Only the first row configures and renders a server report; later .rdl rows
                    ' only set Codi.
                    If drRpt Is DtReports.Rows(0) Then

                        Dim fp As New List(Of ReportParameter)
                        Dim fsh As New List(Of KeyValuePair(Of String, String))
                        If DtReports.Columns.Contains("ExportDestination") Then
                            If Not IsDBNull(drRpt("ExportDestination")) Then
                                _Export = True
                                nExportDestination = drRpt("ExportDestination")
                                sExportFileName = drRpt("FileDestination")

                                ' Maps the code to the format name passed to Render; codes without
                                ' a title here leave sExportTitle as it was, initially empty.
                                Select Case nExportDestination
                                    Case 1
                                        sExportTitle = "PDF"
                                    Case 3
                                        sExportTitle = "Word"
                                    Case 4
                                        sExportTitle = "Excel"
                                    Case 5
                                        sExportTitle = "CSV"
                                    Case 6
                                        sExportTitle = "XML"
                                    Case 7
                                        sExportTitle = "TXT"
                                    Case 8


                                End Select
                                If DtReports.Columns.Contains("Email") Then sExportTo = drRpt("Email")
                                If DtReports.Columns.Contains("CCO") Then sExportCC = drRpt("CCO")
                                If DtReports.Columns.Contains("Message") Then sExportMssg = drRpt("Message")
                                If DtReports.Columns.Contains("Subject") Then sExportSubj = drRpt("Subject")
                                If DtReports.Columns.Contains("ReadRequested") Then lReadRequested = CBool(drRpt("ReadRequested"))
                                If DtReports.Columns.Contains("From") Then sFrom = drRpt("From")
                                If DtReports.Columns.Contains("Server") Then sServer = drRpt("Server")
                                If DtReports.Columns.Contains("User") Then sUser = drRpt("User")
                                If DtReports.Columns.Contains("Password") Then sPass = drRpt("Password")
                                If DtReports.Columns.Contains("Port") Then sPort = drRpt("Port")

                                ' The Text value is kept in s and shown in a message box after the
                                ' mail is sent.
                                If DtReports.Columns.Contains("Text") Then s = drRpt("Text")
                                If DtReports.Columns.Contains("HtmlBody") Then sBody = drRpt("HtmlBody").ToString
                                If DtReports.Columns.Contains("SMTP_Secure") Then lSMTP_Secure = CBool(drRpt("SMTP_Secure"))


                            End If
                        End If

                        With _frm.rv.ServerReport
                            Dim cRpt As New List(Of Microsoft.Reporting.WinForms.DataSourceCredentials)
                            ' The report server URL is built over plain http from CarpetaElvitor.
                            .ReportServerUrl = New Uri("http://" & CarpetaElvitor & "/ReportServer")
                            ' The report is looked up in the Elvitor6 folder under its name
                            ' without the extension.
                            .ReportPath = "/Elvitor6/" & sNom.Split("."c)(0)

                            ' Every data source of the server report gets a credential with the
                            ' same user and password.
                            For Each rptDs As ReportDataSourceInfo In .GetDataSources
                                Dim rptCr As New Microsoft.Reporting.WinForms.DataSourceCredentials
                                rptCr.Name = rptDs.Name
                                rptCr.UserId = "Elvitor6"
                                rptCr.Password = CnM6_OP
                                cRpt.Add(rptCr)
                            Next
                            .SetDataSourceCredentials(cRpt)

                            ' Non-reserved columns whose names start and end with "#", such as
                            ' "#Total#", become placeholder replacements for the HTML template,
                            ' with null as ""; other columns become report parameters with "@"
                            ' removed, so "@Year" becomes "Year".
                            For Each c As DataColumn In DtReports.Columns
                                If c.ColumnName <> "ReportSource" And c.ColumnName <> "SelectionFormula" And c.ColumnName <> "PrinterName" And
                                    c.ColumnName <> "Copias" And c.ColumnName <> "ExportDestination" And c.ColumnName <> "FileDestination" And c.ColumnName <> "PathDestination" And
                                    c.ColumnName <> "Email" And c.ColumnName <> "Subject" And c.ColumnName <> "Message" And c.ColumnName <> "AnchoReport" And c.ColumnName <> "AltoReport" And
                                    c.ColumnName <> "CCO" And c.ColumnName <> "Server" And c.ColumnName <> "Password" And c.ColumnName <> "From" And c.ColumnName <> "SMTP" And
                                    c.ColumnName <> "ReadRequest" And c.ColumnName <> "ReadRequested" And c.ColumnName <> "User" And c.ColumnName <> "Text" And c.ColumnName <> "Port" And c.ColumnName <> "HtmlBody" And
                                    c.ColumnName <> "SMTP_Secure" Then

                                    If c.ColumnName.StartsWith("#") And c.ColumnName.EndsWith("#") Then
                                        If IsDBNull(drRpt.Item(c.ColumnName)) Then
                                            fsh.Add(New KeyValuePair(Of String, String)(c.ColumnName, ""))
                                        Else
                                            fsh.Add(New KeyValuePair(Of String, String)(c.ColumnName, CStr(drRpt.Item(c.ColumnName))))
                                        End If

                                    Else
                                        If IsDBNull(drRpt.Item(c.ColumnName)) Then
                                            fp.Add(New Microsoft.Reporting.WinForms.ReportParameter(c.ColumnName.Replace("@", ""), "", False))
                                        Else
                                            fp.Add(New Microsoft.Reporting.WinForms.ReportParameter(c.ColumnName.Replace("@", ""), CStr(drRpt.Item(c.ColumnName)), False))
                                        End If
                                    End If
                                End If
                            Next

                            .SetParameters(fp)
                        End With
                        _frm.panRv.Visibility = System.Windows.Visibility.Visible
                        _frm.rv.BorderStyle = System.Windows.Forms.BorderStyle.None

                        ' Renders only when export mode is on and a file name was given; otherwise
                        ' the viewer shows the report.
                        If _Export And Not String.IsNullOrEmpty(sExportFileName) Then

                            Dim warnings() As Warning = New Warning() {}
                            Dim streamIds() As String = New String(-1) {}
                            Dim mimeType As String = ""
                            Dim sEncoding As String = ""
                            Dim filenameExtension As String = ""

                            ' Renders the whole report as bytes in the format named by
                            ' sExportTitle, with no device info.
                            Dim bytes As Byte() = _frm.rv.ServerReport.Render(sExportTitle, Nothing, mimeType, sEncoding, filenameExtension, streamIds, warnings)
                            ' Mail needs a sender, a server and a recipient; without all three,
                            ' the bytes are written to sExportFileName as given, so a relative
                            ' name resolves against the current directory.
                            If Not String.IsNullOrEmpty(sFrom) And Not String.IsNullOrEmpty(sServer) And Not String.IsNullOrEmpty(sExportTo) Then
                                Using stream As New MemoryStream(bytes)
                                    ' The attachment reads from this stream, so it is rewound and
                                    ' kept open until Send finishes.
                                    stream.Seek(0, SeekOrigin.Begin)
                                    Using SmtpMail As New SmtpClient(sServer)
                                    Dim mailFrom As New MailAddress(sFrom)
                                    Using Message As New MailMessage()

                                    With Message
                                        ' With no HtmlBody the body is the message wrapped in
                                        ' newlines; otherwise the named template from the Docs
                                        ' folder becomes an HTML body with the placeholder pairs
                                        ' applied.
                                        If String.IsNullOrEmpty(sBody) Then
                                            .Body &= System.Environment.NewLine
                                            .Body &= sExportMssg
                                            .Body &= System.Environment.NewLine
                                            .BodyEncoding = Encoding.UTF8
                                        Else
                                            .Body = LlegirHtml(Path() & "\Docs\" & sBody, fsh)
                                            .IsBodyHtml = True
                                        End If
                                        .From = mailFrom
                                        ' Addresses are split on ";" with empty entries dropped,
                                        ' so "a@x;;b@x;" yields two recipients; the CCO list goes
                                        ' to Bcc.
                                        Dim PCorreus() As String = sExportTo.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                        For iC As Integer = 0 To PCorreus.Count - 1
                                            .To.Add(PCorreus(iC))
                                        Next
                                        If Not String.IsNullOrEmpty(sExportCC) Then
                                            Dim PCorreusCC() As String = sExportCC.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                            For iC As Integer = 0 To PCorreusCC.Count - 1
                                                .Bcc.Add(PCorreusCC(iC))
                                            Next
                                        End If
                                        .Subject = sExportSubj
                                        .SubjectEncoding = Encoding.UTF8
                                        .Attachments.Add(New Attachment(stream, sExportFileName))

                                    End With
                                    ' Credentials are set only when both user and password are
                                    ' present.
                                    If Not String.IsNullOrEmpty(sPass) And Not String.IsNullOrEmpty(sUser) Then
                                        SmtpMail.Credentials = New System.Net.NetworkCredential(sUser, sPass)
                                    End If
                                    If Not String.IsNullOrEmpty(sPort) Then
                                        ' A non-numeric port makes CInt throw, and the row's Catch
                                        ' reports it.
                                        SmtpMail.Port = CInt(sPort)
                                    End If

                                    SmtpMail.EnableSsl = lSMTP_Secure
                                    ' Waits one second before sending.
                                    Threading.Thread.Sleep(1000)
                                    SmtpMail.Send(Message)

                                    End Using
                                    End Using
                                End Using
                                If Not String.IsNullOrEmpty(s) Then
                                    MsgBox(s, MsgBoxStyle.Information)
                                End If

                            Else
                                ' FileMode.Create overwrites an existing file.
                                Using fs As New FileStream(sExportFileName, FileMode.Create)
                                    fs.Write(bytes, 0, bytes.Length)
                                    fs.Close()
                                End Using
                            End If


                        Else
                            ' Server report not exported: the viewer shows it in normal mode at
                            ' 100%.
                            _frm.rv.SetDisplayMode(DisplayMode.Normal)
                            _frm.rv.ZoomMode = ZoomMode.Percent
                            _frm.rv.ZoomPercent = 100
                        End If


                    End If

                End If


            Catch ex As Exception
                ' Adds the last step label to the error, such as "Parameter Year = 2", so the
                ' failing stage can be found.
                MsgBox(ex.Message & vbCrLf & s, MsgBoxStyle.Exclamation)
            End Try
        Next

        ' The table is disposed after every row has been handled, whether or not rows failed.
        DtReports.Dispose()


    End Sub
    ''' <summary>
    ''' A new PrinterSettings carries the system default printer's name; on failure this shows a
    ''' message and returns "".
    ''' </summary>
    Private Shared Function ImpresoraDefecte() As String
        Dim printDoc As New System.Drawing.Printing.PrinterSettings
        Try
            Return printDoc.PrinterName
        Catch ex As Exception
            MsgBox("No se puede obtener la impresora por defecto.", MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Compares the name case-insensitively with each installed printer cut at its first "(" and
    ''' trimmed, and returns the installed name: "Laser A" matches "Laser A (Copy 2)" and returns
    ''' the full name. With no match, the input comes back unchanged.
    ''' </summary>
    Private Shared Function ObtenirImpresora(ByVal sImpresora As String) As String
        For i As Integer = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
            'Puede ser que el nombre de la impresora salga formateado como en el Windows, pero lo contrario no?
            'Por ejemplo, puede ser que salga "Ricoh Aficio MP C301 PCL 6", pero nunca "Ricoh Aficio MP C301 PCL 6(Copy 3)"?
            If sImpresora.ToUpper = System.Drawing.Printing.PrinterSettings.InstalledPrinters(i).Split("("c)(0).TrimEnd.ToUpper Then
                Return System.Drawing.Printing.PrinterSettings.InstalledPrinters(i)
            End If
        Next
        Return sImpresora
    End Function
    ''' <summary>
    ''' Uses the named printer, or the default one when the name is empty, and returns the private
    ''' kind field of the first paper size whose width and height exactly equal the given values.
    ''' Mostrar treats the function's default 0, returned when no size matches, as not found.
    ''' </summary>
    Private Shared Function ObtenirPaper(ByVal nAncho As Single, ByVal nAlto As Single, ByVal sImpresora As String) As Integer
        Using pd As New System.Drawing.Printing.PrintDocument()
            If Not String.IsNullOrEmpty(sImpresora) Then
                pd.PrinterSettings.PrinterName = sImpresora
            End If
            Dim i As Integer
            For i = 0 To pd.PrinterSettings.PaperSizes.Count - 1
                If pd.PrinterSettings.PaperSizes(i).Width = nAncho And pd.PrinterSettings.PaperSizes(i).Height = nAlto Then
                    Return CInt(pd.PrinterSettings.PaperSizes(i).GetType().GetField("kind", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(pd.PrinterSettings.PaperSizes(i)))
                End If
            Next
        End Using
    End Function
    ''' <summary>
    ''' Rule has no behaviour in this window.
    ''' </summary>
    Friend Overrides Sub Rule(ByVal lOn As Boolean)
    End Sub

End Class
