''' <summary>
''' Delivers a message or task to a user by one of several routes, and saves the selected Outlook
''' item to a temporary file. For messages, the flags are checked in order: Outlook automation, then
''' SMTP through System.Net.Mail, then the backend message call (through Rutinas.WCF when Cloud,
''' otherwise Datos.Datos). Each route ends with Exit Sub, so only one is ever tried. Signature and
''' template files come from a Firmas folder under Path(). Their relative image-folder references
''' are rewritten to absolute paths so the images resolve when the mail is built. When Cloud is set,
''' SMTP templates are fetched over HTTP after a HEAD check with RemoteFileExists.
''' </summary>
Module StrictOff

    ''' <summary>
    ''' Returns silently when the recipient or subject is empty. Because lOutlook defaults to True,
    ''' callers must pass False to reach SMTP or the backend. The backend route uses only recipient,
    ''' sender user and subject, so body, attachments, signature and account options affect only
    ''' Outlook and SMTP.
    ''' </summary>
    Friend Sub MensajeM6Enviar(_M6Global As m6Global, sUsuario As String, sTexto As String,
                                    Optional lOutlook As Boolean = True, Optional sBody As String = "",
                                    Optional sAttachment As String = "", Optional lReadRequested As Boolean = False,
                                    Optional lSMTP As Boolean = False, Optional sFrom As String = "",
                                    Optional sServer As String = "", Optional sCopiaOculta As String = "",
                                    Optional sUser As String = "",
                                    Optional sPassword As String = "", Optional sPort As String = "",
                                    Optional sFirma As String = "",
                                    Optional sHtmlBody As String = "", Optional lSMTP_Secure As Boolean = False)
        If String.IsNullOrEmpty(sUsuario) Or String.IsNullOrEmpty(sTexto) Then Exit Sub
        If lOutlook Then
            ' Declared outside the Try so the error message can name the attachment being added
            ' when Outlook failed.
            Dim sAttach As String = ""
            Try
                Dim _app As Object = CreateObject("Outlook.Application")
                ' CreateItem(0) creates an Outlook mail item. Its BodyFormat (2 means HTML)
                ' decides below whether HTML or plain text is built.
                Dim _Msg As Object = _app.CreateItem(0)

                ' Holds any HTML loaded from the template or signature. It is assigned to HTMLBody
                ' only when non-empty, so Outlook's default body is otherwise kept.
                Dim sHTML As String = ""
                If Not String.IsNullOrEmpty(sHtmlBody) Then
                    ' sHtmlBody is a template name, not content: a name T is read from
                    ' Path()\Firmas\T.htm, and only when the mail is in HTML format.
                    Dim sPath As String = Path() & "\Firmas\" & sHtmlBody & ".htm"
                    If IO.File.Exists(sPath) Then
                        If _Msg.BodyFormat = 2 Then
                            ' OpenAsTextStream(1, -2) opens for reading with the system default
                            ' encoding. References to the "<sFirma>_archivos/" and "_files/"
                            ' folders become absolute local folders named after the template, and
                            ' a trailing <br> separates what follows.
                            sHTML = CStr(CreateObject("Scripting.FileSystemObject").GetFile(sPath).OpenAsTextStream(1, -2).ReadAll).Replace(sFirma & "_archivos/",
                                Path() & "\Firmas\" & sHtmlBody & "_archivos\").Replace(sFirma & "_files/",
                                Path() & "\Firmas\" & sHtmlBody & "_files\") & "<br>"
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(sFirma) Then
                    Dim sFbody As String = ""
                    ' Signatures live in a per-user subfolder, and the extension follows the mail
                    ' format: .htm for HTML, .txt for plain text.
                    Dim sPath As String = Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & IIf(_Msg.BodyFormat = 2,
                                                                                    ".htm", ".txt")
                    If IO.File.Exists(sPath) Then
                        If _Msg.BodyFormat = 2 Then  'Html
                            sFbody = CreateObject("Scripting.FileSystemObject").GetFile(sPath).OpenAsTextStream(1, -2).ReadAll
                            sFbody = sFbody.Replace(sFirma & "_archivos/",
                                                    Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & "_archivos\")
                            sFbody = sFbody.Replace(sFirma & "_files/",
                                                    Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & "_files\")
                            sHTML = "<br>" & sFbody
                        Else
                            ' Plain-text signatures are decoded as windows-1252 and become the
                            ' whole Body at this point; later steps only prepend to it.
                            Using SR As New IO.StreamReader(sPath, System.Text.Encoding.GetEncoding("windows-1252"))
                                sFbody = SR.ReadToEnd
                            End Using
                            _Msg.Body = sFbody
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(sHTML) Then _Msg.HTMLBody = sHTML

                _Msg.Subject = sTexto
                _Msg.To = sUsuario

                If Not String.IsNullOrEmpty(sFrom) Then
                    ' Picks the first Outlook account whose display name equals sFrom exactly. If
                    ' none matches, Outlook's default sending account stays in place.
                    For Each account In _app.Session.Accounts
                        If account.DisplayName = sFrom Then
                            _Msg.SendUsingAccount = account
                            Exit For
                        End If
                    Next
                End If
                If Not String.IsNullOrEmpty(sCopiaOculta) Then _Msg.BCC = sCopiaOculta

                ' The caller's text always goes in front of the template or signature. In HTML,
                ' line breaks become <br>, so "A" & vbCrLf & "B" turns into "A<br>B<br>" followed
                ' by the existing HTML. Without text, a single blank line is still prepended.
                If Not String.IsNullOrEmpty(sBody) Then
                    If _Msg.BodyFormat = 2 Then  'Html
                        _Msg.HTMLBody = sBody.Replace(vbCrLf, "<br>") & "<br>" & _Msg.HTMLBody
                    Else
                        _Msg.Body = sBody & vbCrLf & _Msg.Body
                    End If
                Else
                    If _Msg.BodyFormat = 2 Then  'Html
                        _Msg.HTMLBody = "<br>" & _Msg.HTMLBody
                    Else
                        _Msg.Body = vbCrLf & _Msg.Body
                    End If
                End If
                If Not String.IsNullOrEmpty(sAttachment) Then
                    ' Attachments are separated by semicolons. An entry containing a backslash is
                    ' used as a full path, and a bare name is looked up in LocalApplicationData:
                    ' "C:\tmp\a.pdf;b.pdf" adds C:\tmp\a.pdf and <LocalAppData>\b.pdf. The loop
                    ' reuses the sAttachment parameter as its variable.
                    Dim aAttachment As String() = sAttachment.Split(";")
                    For Each sAttachment In aAttachment
                        sAttach = sAttachment
                        If sAttachment.Contains("\") Then
                            _Msg.Attachments.Add(sAttachment)
                        Else
                            _Msg.Attachments.Add(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
                                                 "\" & sAttachment)
                        End If
                    Next
                End If
                If lReadRequested Then
                    _Msg.ReadReceiptRequested = True
                End If
                ' Any COM error up to here is shown in a message box with the subject, the last
                ' attachment tried and the error text, and is not raised to the caller.
                _Msg.Send
            Catch ex As Exception
                MsgBox(sTexto & vbCrLf & sAttach & vbCrLf & ex.Message)
            End Try
            ' The Outlook route ends here whether or not sending succeeded, so SMTP and the
            ' backend are never tried as a fallback.
            Exit Sub
        End If
        If lSMTP Then
            ' SMTP needs both a sender and a server. Without either, nothing is sent and the Exit
            ' Sub below ends the call silently.
            If Not String.IsNullOrEmpty(sFrom) And Not String.IsNullOrEmpty(sServer) Then
                Dim SmtpMailServer As New System.Net.Mail.SmtpClient(sServer)
                Dim LoginInfo As New System.Net.Mail.MailMessage()

                LoginInfo.From = New System.Net.Mail.MailAddress(sFrom)
                ' Several recipients are split on semicolons, dropping empty entries, so
                ' "a@x;b@y;" adds two addresses. A string without a semicolon after its first
                ' character is added whole.
                If sUsuario.IndexOf(";") > 0 Then
                    Dim aUs As String() = sUsuario.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries), sCodUser As String
                        For Each sCodUser In aUs
                            LoginInfo.[To].Add(sCodUser)
                        Next
                Else
                    LoginInfo.[To].Add(sUsuario)
                End If

                With LoginInfo
                    Dim sBodyHTML As String = ""
                    ' Unlike the Outlook route, HTML mode depends only on whether a template name
                    ' was given. The signature extension and the <br> handling below follow this
                    ' choice.
                    If String.IsNullOrEmpty(sHtmlBody) Then
                        .IsBodyHtml = False
                    Else
                        .IsBodyHtml = True
                        ' With Cloud, Path() is used as a web base with forward slashes, and the
                        ' template is fetched only if a HEAD request returns 200.
                        If Cloud Then
                            Dim sPath As String = Path() & "/Firmas/" & sHtmlBody & ".htm"
                            If RemoteFileExists(sPath) Then
                                Using WC As New Net.WebClient()
                                    sBodyHTML = WC.DownloadString(sPath).Replace(sFirma & "_archivos/",
                                        Path() & "/Firmas/" & sHtmlBody & "_archivos\").Replace(sFirma & "_files/",
                                        Path() & "/Firmas/" & sHtmlBody & "_files\") & "<br>"
                                End Using
                            End If
                        Else
                            Dim sPath As String = Path() & "\Firmas\" & sHtmlBody & ".htm"
                            If IO.File.Exists(sPath) Then
                                sBodyHTML = CStr(CreateObject("Scripting.FileSystemObject").GetFile(sPath).OpenAsTextStream(1, -2).ReadAll).Replace(sFirma & "_archivos/",
                                        Path() & "\Firmas\" & sHtmlBody & "_archivos\").Replace(sFirma & "_files/",
                                        Path() & "\Firmas\" & sHtmlBody & "_files\") & "<br>"
                            End If
                        End If
                    End If

                    ' The signature is resolved like the template: per-user folder, .htm or .txt
                    ' by body mode, remote or local depending on Cloud.
                    If Not String.IsNullOrEmpty(sFirma) Then
                        If Cloud Then
                            Dim sFbody As String = ""
                            Dim sPath As String = Path() & "/Firmas/" & _M6Global.m6User & "/" & sFirma & IIf(.IsBodyHtml,
                                                                                            ".htm", ".txt")
                            If RemoteFileExists(sPath) Then
                                If .IsBodyHtml Then  'Html
                                    Using WC As New Net.WebClient()
                                        sFbody = WC.DownloadString(sPath)
                                    End Using
                                    sFbody = sFbody.Replace(sFirma & "_archivos/",
                                                            Path() & "/Firmas/" & _M6Global.m6User & "/" & sFirma & "_archivos\")
                                    sFbody = sFbody.Replace(sFirma & "_files/",
                                                            Path() & "/Firmas/" & _M6Global.m6User & "/" & sFirma & "_files\")
                                    sBodyHTML = "<br>" & sFbody
                                Else
                                    Using WC As New Net.WebClient()
                                        ' Remote plain-text signatures are decoded as
                                        ' windows-1252, matching the local StreamReader branch.
                                        WC.Encoding = System.Text.Encoding.GetEncoding("windows-1252")
                                        sFbody = WC.DownloadString(sPath)
                                    End Using
                                    .Body = sFbody
                                End If
                            End If
                        Else
                            Dim sFbody As String = ""
                            Dim sPath As String = Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & IIf(.IsBodyHtml,
                                                                                            ".htm", ".txt")
                            If IO.File.Exists(sPath) Then
                                If .IsBodyHtml Then  'Html
                                    sFbody = CreateObject("Scripting.FileSystemObject").GetFile(sPath).OpenAsTextStream(1, -2).ReadAll
                                    sFbody = sFbody.Replace(sFirma & "_archivos/",
                                                            Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & "_archivos\")
                                    sFbody = sFbody.Replace(sFirma & "_files/",
                                                            Path() & "\Firmas\" & _M6Global.m6User & "\" & sFirma & "_files\")
                                    sBodyHTML = "<br>" & sFbody
                                Else
                                    Using SR As New IO.StreamReader(sPath, System.Text.Encoding.GetEncoding("windows-1252"))
                                        sFbody = SR.ReadToEnd
                                    End Using
                                    .Body = sFbody
                                End If
                            End If
                        End If

                    End If

                    ' HTML from the template or signature replaces Body. In text mode, sBodyHTML
                    ' stays empty, so a plain-text signature set above is kept.
                    If Not String.IsNullOrEmpty(sBodyHTML) Then
                        .Body = sBodyHTML
                    End If

                    ' Same prepend rule as the Outlook route: caller text, with <br> for line
                    ' breaks in HTML mode, goes before the signature. Otherwise one blank line is
                    ' prepended.
                    If Not String.IsNullOrEmpty(sBody) Then
                        If .IsBodyHtml Then  'Html
                            .Body = sBody.Replace(vbCrLf, "<br>") & "<br>" & .Body
                        Else
                            .Body = sBody & vbCrLf & .Body
                        End If
                    Else
                        If .IsBodyHtml Then  'Html
                            .Body = "<br>" & .Body
                        Else
                            .Body = vbCrLf & .Body
                        End If
                    End If

                    ' Body and subject are sent as UTF-8, whatever encoding the signature files
                    ' were read with.
                    .BodyEncoding = System.Text.Encoding.UTF8
                    .Subject = sTexto
                    .SubjectEncoding = System.Text.Encoding.UTF8
                    If Not String.IsNullOrEmpty(sCopiaOculta) Then .Bcc.Add(sCopiaOculta)
                    ' Attachment paths follow the Outlook route's rule: with a backslash it is a
                    ' full path, otherwise the file is in LocalApplicationData.
                    If Not String.IsNullOrEmpty(sAttachment) Then
                        Dim aAttachment As String() = sAttachment.Split(";")
                        For Each sAttachment In aAttachment
                            If sAttachment.Contains("\") Then
                                .Attachments.Add(New System.Net.Mail.Attachment(sAttachment))
                            Else
                                .Attachments.Add(New System.Net.Mail.Attachment(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
                                      "\" & sAttachment))
                            End If
                        Next
                    End If
                End With
                ' Credentials are set only when both user and password are given. Otherwise the
                ' client keeps its default credentials.
                If Not String.IsNullOrEmpty(sUser) And Not String.IsNullOrEmpty(sPassword) Then
                    SmtpMailServer.Credentials = New System.Net.NetworkCredential(sUser, sPassword)
                End If
                ' sPort is converted implicitly to Integer, which works only because Option Strict
                ' is off. Non-numeric text raises InvalidCastException here.
                If Not String.IsNullOrEmpty(sPort) Then SmtpMailServer.Port = sPort
                SmtpMailServer.EnableSsl = lSMTP_Secure
                ' The Finally disposes the message and client even when Send throws, releasing
                ' attachment file handles. The exception itself still reaches the caller.
                Try
                    SmtpMailServer.Send(LoginInfo)
                Finally
                    LoginInfo.Dispose()
                    SmtpMailServer.Dispose()
                End Try
            End If
            Exit Sub
        End If
        ' The backend message goes through the web service when Cloud is set, opened by WCFOpen
        ' and closed after the call, and otherwise through Datos.Datos directly. Both receive the
        ' same session values from _M6Global.
        If Cloud Then
            WCFOpen()
            Rutinas.WCF.EnviarMensajeM6(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6Server, _M6Global.m6Failover,
                                    _M6Global.m6BDD, sUsuario, _M6Global.m6User, sTexto)
            Rutinas.WCF.Close()
            Exit Sub
        End If

        Datos.Datos.EnviarMensajeM6(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6Server, _M6Global.m6Failover,
                                    _M6Global.m6BDD, sUsuario, _M6Global.m6User, sTexto)
    End Sub

    ''' <summary>
    ''' Saves the first item selected in the active Outlook window as a .msg file in the temp folder
    ''' and returns its path. Returns "" if nothing is selected or an error occurs; the error is
    ''' also shown in a message box.
    ''' </summary>
    Friend Function MensajeM6LeerOutlook(_M6Global As m6Global) As String
        Dim sDir As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
        Dim sName As String = ""
        Try
            Dim _app As Object = CreateObject("Outlook.Application")
            If _app.ActiveExplorer.Selection.Count > 0 Then
                ' Outlook collections are 1-based, so Item(1) is the first selected item.
                Dim Item = _app.ActiveExplorer.Selection.Item(1)
                Dim sAsunto As String = Dralefen.Rutinas.StrToName(Item.Subject)
                ' The file name joins the subject made file-safe by StrToName, the current user
                ' and a yyMMdd_HHmmss timestamp. Saves in different seconds therefore get
                ' different files.
                Dim sTemp As String = sDir & sAsunto & "_" & _M6Global.m6User & "_" &
                  Format(Now, "yyMMdd_HHmmss") & ".msg"
                ' SaveAs type 3 writes the item in Outlook .msg format.
                Item.SaveAs(sTemp, 3)
                sName = sTemp
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Sends a HEAD request so the file's existence is checked without downloading it. Returns True
    ''' only for status 200. Any exception, such as an error status from GetResponse or a URL that
    ''' is not HTTP, returns False.
    ''' </summary>
    Private Function RemoteFileExists(url As String) As Boolean
        Try
            Dim request = TryCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
            request.Method = "HEAD"

            Dim response = TryCast(request.GetResponse(), Net.HttpWebResponse)
            Dim lOk As Boolean = (response.StatusCode = Net.HttpStatusCode.OK)
            ' Closing the response frees the connection for the download that follows.
            response.Close()
            Return lOk
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With Outlook, creates, shows and saves an appointment, and only sTexto is required. The
    ''' backend route also needs sUsuario and passes the start and alarm, but not sBody or
    ''' nDuration.
    ''' </summary>
    Friend Sub TareaM6Crear(_M6Global As m6Global, sUsuario As String, sTexto As String,
                                    Optional lOutlook As Boolean = True, Optional sBody As String = "",
                                    Optional dStart As Date = Nothing, Optional nDuration As Integer = 0,
                                    Optional nAlarm As Long = 0)
        If String.IsNullOrEmpty(sTexto) Then Exit Sub
        If lOutlook Then
            Try
                Dim oOutlook As Object = CreateObject("Outlook.Application")
                ' CreateItem(1) creates an Outlook appointment item.
                Dim objAppt As Object = oOutlook.CreateItem(1)
                ' The appointment form is displayed before its fields are filled, then saved. Any
                ' Outlook error is ignored without notice.
                objAppt.Display
                objAppt.Subject = sTexto
                objAppt.Body = sBody
                ' An omitted start equals the default Date value and falls back to the current
                ' time. The backend route receives dStart unchanged.
                If dStart = Nothing Then
                    objAppt.Start = Now()
                Else
                    objAppt.start = dStart
                End If
                ' Duration is in minutes, so the default 0 gives an appointment with no length.
                objAppt.Duration = nDuration
                ' A reminder is set only for a positive number of minutes before the start.
                If nAlarm > 0 Then
                    objAppt.ReminderMinutesBeforeStart = nAlarm
                    objAppt.ReminderSet = True
                End If
                objAppt.Save
            Catch ex As Exception

            End Try
            Exit Sub
        End If
        If String.IsNullOrEmpty(sUsuario) Then Exit Sub
        ' Mirrors the message route: the web service when Cloud is set, closed right after the
        ' call, otherwise Datos.Datos directly.
        If Cloud Then
            WCFOpen()
            Rutinas.WCF.CrearTareaM6(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6Server, _M6Global.m6Failover,
                               _M6Global.m6BDD, sUsuario, sTexto, dStart, nAlarm)
            Rutinas.WCF.Close()
            Exit Sub
        End If
        Datos.Datos.CrearTareaM6(_M6Global.m6Token, _M6Global.m6BDDLogin, _M6Global.m6Server, _M6Global.m6Failover,
                                    _M6Global.m6BDD, sUsuario, sTexto, dStart, nAlarm)
    End Sub
End Module
