Imports System.Web
Imports System.Net
Imports System.IO
Imports System.Text


''' <summary>
''' Form that hides the open MDI side panels on load, runs the report action straight away, and
''' reopens the same panels when it closes.
''' </summary>
Friend Class cFrmReportCloud
    Inherits cFrm

    Private _m6 As Consulta
    ''' <summary>
    ''' Record whether the options menu, forms list and route panel were open at load time. Load
    ''' clicks each open one to hide it, and Close clicks the same buttons to bring it back.
    ''' </summary>
    Private _MenuAbierto, _FormsAbierto, _RutaAbierta As Boolean
    ''' <summary>
    ''' Readonly and assigned only in the constructor, so DirectPrinter and Export both read False.
    ''' </summary>
    Private ReadOnly _DirectPrinter As Boolean
    Private ReadOnly _Export As Boolean

    Sub New()
        MyBase.New()

        _MenuAbierto = False
        _FormsAbierto = False
        _RutaAbierta = False
        _DirectPrinter = False
        _Export = False

    End Sub

    Friend ReadOnly Property DirectPrinter As Boolean
        Get
            Return _DirectPrinter
        End Get
    End Property
    Friend ReadOnly Property Export As Boolean
        Get
            Return _Export
        End Get
    End Property

    ''' <summary>
    ''' An empty action does nothing. "M6RPT" is both the action name and the key passed to ObjetoDB
    ''' to find the report procedure. The busy indicator wraps the run, and the form closes itself
    ''' afterwards.
    ''' </summary>
    Friend Overrides Sub Acció(
        ByVal s As String)
        Select Case s
            Case "Cerrar"
                Mdi.TancarForm()
            Case ""
            Case "M6RPT"
                Mdi.Esperar(True)
                ' Lanzar catches its own exceptions, so Esperar(False) and TancarForm still run
                ' after a failed report.
                Lanzar(_m6.Conexión.ObjetoDB(s))
                Mdi.Esperar(False)
                Mdi.TancarForm()
        End Select
    End Sub

    Protected Overrides Sub ActivarFrm()
        VariableSetGlobal("m6ControlLink", "", False)
    End Sub
    Friend Overrides Function CanCloseFrm() As Boolean
        Return True
    End Function
    Friend Overrides Function Close() As Boolean
        ' Runs the base form's closing statement, if one is set, before the panels are restored.
        If (Not String.IsNullOrEmpty(_AccióCLS)) Then _m6.Conexión.ActualizarBDD(_AccióCLS)

        ' Clicks the same buttons Load clicked, undoing the hide. The horizontal or vertical
        ' button is chosen by Rutinas.HV.
        If (_MenuAbierto) Then
            If (Rutinas.HV = "H"c) Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If
        If (_FormsAbierto) Then
            Mdi.btnForm2.PerformClick(False)
        End If
        If (_RutaAbierta) Then
            Mdi.btnForm1.PerformClick(False)
        End If
        GC.Collect()

        Return True
    End Function
    Friend Overrides Sub DesactivarFrm()
    End Sub
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)
    End Sub
    ''' <summary>
    ''' Each row returned by the procedure is one report request. ReportSource gives the report and
    ''' SPPost an optional follow-up procedure. All other columns are joined as name·value pairs
    ''' separated by "|", with nulls written as the text "Nothing". Example: columns A=1 and B=null
    ''' give "A·1|B·Nothing".
    ''' </summary>
    Private Sub Lanzar(ByVal sObjetoDb As String)
        Try

            Dim dt As DataTable = _m6.Conexión.DeSPaTable(sObjetoDb, False)

            For Each oDr As DataRow In dt.Rows

                Dim j As String = ""
                Dim Rpt As String = ""
                Dim SPPost As String = ""

                For Each oCh As DataColumn In dt.Columns

                    Dim NombreCampo As String = oCh.ColumnName
                    Dim ValorCampo As String = ""

                    If (IsDBNull(oDr.Item(NombreCampo))) Then
                        ValorCampo = "Nothing"
                    Else
                        ValorCampo = CStr(oDr.Item(NombreCampo))
                    End If

                    If (NombreCampo = "ReportSource") Then
                        Rpt = ValorCampo
                    ElseIf (NombreCampo = "SPPost") Then
                        SPPost = ValorCampo
                    Else
                        If (j.Length > 0) Then j &= "|"
                        j &= NombreCampo & "·" & ValorCampo
                    End If
                Next

                ' Every value is URL-encoded, so the "|", "·" and "&" inside Def cannot break the
                ' form body.
                Dim url As String = ""
                url &= "Server=" & HttpUtility.UrlEncode(Rutinas.Server)
                url &= "&"
                url &= "SQL=" & HttpUtility.UrlEncode(_m6.Conexión.ActualServer())
                url &= "&"
                url &= "BDD=" & HttpUtility.UrlEncode(Rutinas.BDD)
                url &= "&"
                url &= "Rpt=" & HttpUtility.UrlEncode(Rpt)
                url &= "&"
                url &= "Def=" & HttpUtility.UrlEncode(j)

                Dim RequestUri As String = Rutinas.Path() & "/Dralefen_WCF/Reporting.aspx"

                ' ASCII is enough here because UrlEncode has already turned non-ASCII characters
                ' into %XX escapes.
                Dim postData As Byte() = Encoding.ASCII.GetBytes(url)

                Dim request As HttpWebRequest = CType(WebRequest.Create(RequestUri), HttpWebRequest)
                ' 500000 milliseconds is 500 seconds.
                request.Timeout = 500000
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = postData.Length
                Dim RequestStream As Stream = request.GetRequestStream()
                RequestStream.Write(postData, 0, postData.Length)
                RequestStream.Close()

                ' A failure here is outside the inner Try, so the outer handler shows the message
                ' and any remaining rows are skipped.
                Dim myHttpWebResponse As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                Dim streamResponse As Stream = myHttpWebResponse.GetResponseStream
                Try
                    ' And binds tighter than Or. The response is saved when Def contains neither
                    ' "SMTP·True" nor "ExportDestination·1", or whenever SPPost is not "Nothing".
                    ' Example: "SMTP·True" with SPPost "Nothing" saves nothing.
                    If (j.Contains("SMTP·True") = False And j.Contains("ExportDestination·1") = False Or SPPost <> "Nothing") Then

                        ' Removes the "attachment; filename=" prefix and backslashes from
                        ' Content-Disposition, keeps only the file name, and places it in the temp
                        ' folder. A missing header throws and ends in the "Report not found"
                        ' message.
                        Dim FileReceived As String = Rutinas.GetFileNameNow(System.IO.Path.GetTempPath() & System.IO.Path.GetFileName(myHttpWebResponse.Headers("Content-Disposition").Replace("attachment; filename=", String.Empty).Replace("\", String.Empty)))

                        Using fs As New FileStream(FileReceived, FileMode.Create)
                            streamResponse.CopyTo(fs)
                            fs.Close()
                        End Using

                        streamResponse.Dispose()
                        RequestStream.Dispose()
                        myHttpWebResponse.Dispose()

                        ' With a follow-up procedure, the file name and the file bytes go into the
                        ' m6DocRpt variables before SPPost runs, so that procedure can read them.
                        ' Otherwise the file is opened with its associated application.
                        If (Not String.IsNullOrEmpty(SPPost) AndAlso SPPost <> "Nothing") Then
                            If (Not String.IsNullOrEmpty(FileReceived)) Then
                                Dim byteArray As Byte() = System.IO.File.ReadAllBytes(FileReceived)
                                Dim docStream As New MemoryStream()
                                docStream.Write(byteArray, 0, byteArray.Length)
                                _m6.Conexión.VariableSet("m6DocRpt$", Rutinas.FileSinPath(FileReceived), False)
                                _m6.Conexión.VariableSet("m6DocRpt", "(Image)", False)
                                _m6.Conexión.ImageSet("m6DocRpt", docStream)
                            End If
                            _m6.Conexión.ActualizarBDD(SPPost)
                        Else
                            Process.Start(FileReceived)
                        End If
                    End If
                Catch ex As Exception
                    RequestStream.Dispose()
                    myHttpWebResponse.Dispose()
                    ' An HResult whose decimal text ends in "672" shows "Report is open". Every
                    ' other exception shows "Report not found".
                    If (ex.HResult.ToString().EndsWith("672")) Then
                        MsgBox("Report is open", MsgBoxStyle.Exclamation)
                    Else
                        MsgBox("Report not found", MsgBoxStyle.Exclamation)
                    End If
                Finally
                    streamResponse.Dispose()
                    myHttpWebResponse.Dispose()
                End Try
            Next

            dt.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Protected Overrides Sub Load()
        ' _m6 must exist before Acció runs the report below.
        _m6 = New Consulta(Connexió)

        ' Read the panel states before clicking anything, so Close knows which ones to restore.
        _MenuAbierto = Mdi.mnOpciones.Abierto
        _FormsAbierto = Mdi.mnForms.Abierto
        _RutaAbierta = Mdi.mnRuta.Abierto

        If (_MenuAbierto) Then
            If (Rutinas.HV = "H"c) Then
                Mdi.btnOpciónH1.PerformClick(False)
            Else
                Mdi.btnOpciónV1.PerformClick(False)
            End If
        End If

        If (_FormsAbierto) Then
            Mdi.btnForm2.PerformClick(False)
        End If
        If (_RutaAbierta) Then
            Mdi.btnForm1.PerformClick(False)
        End If
        Activar()

        ' The report runs during Load, and the form closes once it finishes.
        Acció("M6RPT")

    End Sub
    Friend Overrides Sub Rule(
        ByVal lOn As Boolean)
    End Sub
End Class
