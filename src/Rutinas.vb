Imports System.Windows
Imports System.Windows.Media
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Module Rutinas
    ''' <summary>
    ''' TipoDoc returns these values by file extension, and it returns Ninguno for Nothing or an
    ''' unknown extension. TipoDoc never produces Multiples. TipoDoc also maps ".avi" to Video and
    ''' ".jpeg" to Imágen.
    ''' </summary>
    Friend Enum eDocumentos
        ''' <summary>Vario tipos</summary>
        Multiples = -1
        ''' <summary>No lo he definido</summary>
        Ninguno = 0
        ''' <summary>*.XLS, *.XLSX (Microsoft Office Excel)</summary>
        Excel = 1
        ''' <summary>*.DOC, *.DOCX (Microsoft Office Word)</summary>
        Word = 2
        ''' <summary>*.PDF</summary>
        Acrobat = 3
        ''' <summary>*.PPT, *.PPTX (Microsoft Office PowerPoint)</summary>
        PowerPoint = 4
        ''' <summary>*.VSD, *.VSDX (Microsoft Office Visio)</summary>
        Visio = 5
        ''' <summary>*.GIF, *.JPG, *.BMP, *.PNG, , *.EMF, *.WMF</summary>
        Imágen = 6
        ''' <summary>*.TXT, *.CSV, *.XML (Documentos de Texto)</summary>
        Texto = 7
        ''' <summary>*.HTM, *.HTML (Paginas Web)</summary>
        Htm = 8
        ''' <summary>*.MSG, *.MSGX (Mensajes de Outlook)</summary>
        Outlook = 9
        ''' <summary>*.WMV (Video)</summary>
        Video = 10
        ''' <summary>*.RAR</summary>
        Rar = 11
        ''' <summary>*.ZIP</summary>
        Zip = 12
        ''' <summary>*.ODT OpenOffice WRITTER</summary>
        OOWritter = 13
        ''' <summary>*.ODG OpenOffice IMPRESS</summary>
        OOImpressD = 14
        ''' <summary>*.ODS OpenOffice CALC LibreOffice</summary>
        OOCalc = 15
        ''' <summary>*.ODP OpenOffice IMPRESS</summary>
        OOImpressP = 16
    End Enum

    ''' <summary>
    ''' Several members share a value: Buit and Inactiu are both 0, and NoDefinit and Actiu are both
    ''' 2, so a comparison cannot tell those pairs apart. The remaining values 1, 4, 8, 16, 32 and
    ''' 64 are distinct powers of two.
    ''' </summary>
    Friend Enum eEstatData
        ''' <summary>
        ''' Acabada d'obrir
        ''' </summary>
        Buit = 0
        ''' <summary>
        ''' Pendent d'afegir
        ''' </summary>
        Afegir = 4
        ''' <summary>
        ''' Llegida l'estructura de dades
        ''' </summary>
        Llegir = 1
        ''' <summary>
        ''' Feta l'actualitzaciómanquen
        ''' </summary>
        Escriure = 16
        ''' <summary>
        ''' Feta la eliminació. Resta borrar-la
        ''' </summary>
        Borrar = 8
        ''' <summary>
        ''' No definit
        ''' </summary>
        NoDefinit = 2
        ''' <summary>
        ''' Fila seleccionada sense estat; com m6tGrid, que en aquest cas dóna 2
        ''' </summary>
        Actiu = 2
        ''' <summary>
        ''' Cap fila seleccionada; com m6tGrid, que en aquest cas dóna 0
        ''' </summary>
        Inactiu = 0
        ''' <summary>
        ''' Fila bloquejada: en borrar-la es treu de la taula
        ''' </summary>
        Bloquejat = 32
        ''' <summary>
        ''' Fila per desfer: en borrar-la torna a NoDefinit
        ''' </summary>
        Desfer = 64
    End Enum

    '************************* NORMALITZACION
    Private Const kNorm As String = "€çÇñÑüÜáàéèíìóòúùÁÀÉÈÍÌÓÒÚÙºª"
    ''' <summary>
    ''' This table runs parallel to kNorm, with 29 entries for its 29 characters. When Normaliza
    ''' runs with lUnicode True, the character at index k of kNorm is replaced by the entry at index
    ''' k here.
    ''' </summary>
    Private ReadOnly aMulU() As Char = {ChrW(64), ChrW(135), ChrW(128), ChrW(164), ChrW(165), ChrW(129), ChrW(154), ChrW(160), ChrW(133), ChrW(130), ChrW(138), ChrW(161), ChrW(141), ChrW(162), ChrW(149), ChrW(163), ChrW(151), ChrW(181), ChrW(183), ChrW(212), ChrW(210), ChrW(214), ChrW(222), ChrW(224), ChrW(227), ChrW(233), ChrW(235), ChrW(167), ChrW(166)}
    ''' <summary>
    ''' These are the same codes as aMulU, but built with Chr, which converts through the current
    ''' ANSI code page. For codes above 127 the resulting characters can therefore differ from those
    ''' in aMulU.
    ''' </summary>
    Private ReadOnly aMulA() As Char = {Chr(64), Chr(135), Chr(128), Chr(164), Chr(165), Chr(129), Chr(154), Chr(160), Chr(133), Chr(130), Chr(138), Chr(161), Chr(141), Chr(162), Chr(149), Chr(163), Chr(151), Chr(181), Chr(183), Chr(212), Chr(210), Chr(214), Chr(222), Chr(224), Chr(227), Chr(233), Chr(235), Chr(167), Chr(166)}

    '************************* CONTRAPUNTO
    Friend WCF As WCF.WCFClient = New WCF.WCFClient("BasicHttpBinding_IWCF")
    ''' <summary>
    ''' LOGOpen replaces this proxy once it is Faulted, Closed or Closing. Callers must therefore
    ''' reread LOG after calling LOGOpen rather than keep an old reference.
    ''' </summary>
    Friend LOG As LGIN.LoginClient = New LGIN.LoginClient("BasicHttpBinding_ILogin")

    '************************* COLORES
    Friend ColorB1 As New Color
    Friend ColorB2 As New Color
    Friend ColorB3 As New Color
    Friend ColorB4 As New Color
    Friend ColorF1 As New Color

    '************************* INFO CONEXIÓN
    Friend User As String = ""
    Friend Server As String = ""
    Friend BDD As String = ""
    Friend Standard As String = ""
    Friend Idioma As Integer = 1          '1: Catalá     2: Castellano    3: Inglés     4: Frances
    Friend TPV As String = " "
    ''' <summary>
    ''' InstanciaSQL sets the scheme. LOGOpen and WCFOpen then choose the secure or plain binding by
    ''' whether this value starts with "https:".
    ''' </summary>
    Friend ServerHttp As String = ""
    ''' <summary>
    ''' This holds Server, "Server\instance" or the full instance text returned by the service, as
    ''' decided in InstanciaSQL.
    ''' </summary>
    Friend ServerSQL As String = ""
    ''' <summary>
    ''' This is the address chosen by GetIP for the server host.
    ''' </summary>
    Friend ServerLic As String = ""
    ''' <summary>
    ''' Path builds the UNC folder from this field. InstanciaSQL falls back to Server when the
    ''' service gives no folder.
    ''' </summary>
    Friend CarpetaElvitor As String = ""
    ''' <summary>
    ''' This stays empty when the service returns nothing usable or when ServerSQL falls back to
    ''' Server. Otherwise it receives the same "\instance" suffix as ServerSQL.
    ''' </summary>
    Friend Failover As String = ""
    Friend Modelo As String = " "

    '************************* DATOS PARA CONEXIÓN
    Friend Perfil As String = ""
    Friend Empresa As String = ""
    Friend UserLogin As String = ""
    Friend PasswordLogin As String = ""

    '************************* MODOS
    Friend Cloud As Boolean = False
    Friend NoTáctil As Boolean = False
    Friend TV As Boolean = False

    '************************* COLOR
    Friend ColorF As String = ""

    '************************* IMPRIMIR
    Friend HV As Char = "H"c

    Friend Aplicación As String = ""

    Friend LogOutToken As Boolean = False
    Friend TF As Double = 1.2
    Friend CrossGridElementWidth As Integer = 120
    Friend CrossGridElementHeight As Integer = 60

    'Para no tener que utilizar CDbl(DBNULL.Value) que da error
    Friend Function ADoble(ByVal obj As Object) As Double
        ' Nothing, DBNull and non-numeric values all yield 0, so a caller cannot tell a real zero
        ' from a missing value. IsNumeric and CDbl both follow the current culture, so whether
        ' "3,5" counts as numeric depends on the machine settings.
        If IsNothing(obj) Then
            Return 0
        ElseIf IsDBNull(obj) Then
            Return 0
        ElseIf IsNumeric(obj) Then
            Return CDbl(obj)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads a decimal written with "." or "," as its separator, in any culture: "12.5" and "12,5"
    ''' both give 12.5.
    ''' </summary>
    Friend Function ADecimal(ByVal sValor As String) As Decimal
        ' Every "." is turned into ",", and NumberStyles.Float accepts no group separators. With
        ' both separators present, as in "1.234,5", Parse therefore throws FormatException. A
        ' Nothing argument throws at Replace.
        Return Decimal.Parse(sValor.Replace(".", ","), Globalization.NumberStyles.Float, New Globalization.NumberFormatInfo With {.NumberDecimalSeparator = ","})
    End Function

    'Para no tener que utilizar CStr(DBNULL.Value) que da error
    Friend Function AStr(ByVal obj As Object) As String
        ' Unlike DbToStrng, the result is trimmed. Non-string values go through CStr, which uses
        ' the current culture.
        If IsNothing(obj) OrElse IsDBNull(obj) Then
            Return ""
        Else
            Return (CStr(obj)).Trim
        End If
    End Function

    Friend Sub Colorear()
        If String.IsNullOrEmpty(ColorF) Then
            ' When ColorB4 equals ColorF1, nothing is written here. The brushes built at the end
            ' then come from whatever Back1..Fore1 the resources already hold.
            If ColorB4.Equals(ColorF1) = False Then
                'This is workaround for DevExpress WPF Theme bug
                Application.Current.Resources("Back1") = ColorB1
                Application.Current.Resources("Back2") = ColorB2
                Application.Current.Resources("Back3") = ColorB3
                Application.Current.Resources("Back4") = ColorB4
                Application.Current.Resources("Fore1") = ColorF1
                ' This reads the private static _colorCache array of SystemColors by reflection
                ' and overwrites its entries 14 and 15. Setting A on an array element changes the
                ' stored structure in place, so the alpha is forced to 255 and the stored colours
                ' are opaque.
                Dim systemcolors = CType(GetType(SystemColors).GetField("_colorCache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(GetType(SystemColors)), Color())
                systemcolors(14) = ColorB3
                systemcolors(14).A = 255
                systemcolors(15) = ColorF1
                systemcolors(15).A = 255
            End If
        Else
            Dim sCadena() As String
            ' ColorF must hold five "|"-separated groups, in the order Back1, Back2, Back3, Back4,
            ' Fore1, each written as "A,R,G,B". For example, "255,10,20,30" gives alpha 255, red
            ' 10, green 20, blue 30. A missing group or number throws IndexOutOfRangeException,
            ' and a number above 255 makes CByte throw OverflowException.
            sCadena = ColorF.Split("|"c)(0).Split(","c)
            Application.Current.Resources("Back1") = Color.FromArgb(CByte(sCadena(0)), CByte(sCadena(1)), CByte(sCadena(2)), CByte(sCadena(3)))
            sCadena = ColorF.Split("|"c)(1).Split(","c)
            Application.Current.Resources("Back2") = Color.FromArgb(CByte(sCadena(0)), CByte(sCadena(1)), CByte(sCadena(2)), CByte(sCadena(3)))
            sCadena = ColorF.Split("|"c)(2).Split(","c)
            Application.Current.Resources("Back3") = Color.FromArgb(CByte(sCadena(0)), CByte(sCadena(1)), CByte(sCadena(2)), CByte(sCadena(3)))
            sCadena = ColorF.Split("|"c)(3).Split(","c)
            Application.Current.Resources("Back4") = Color.FromArgb(CByte(sCadena(0)), CByte(sCadena(1)), CByte(sCadena(2)), CByte(sCadena(3)))
            sCadena = ColorF.Split("|"c)(4).Split(","c)
            Application.Current.Resources("Fore1") = Color.FromArgb(CByte(sCadena(0)), CByte(sCadena(1)), CByte(sCadena(2)), CByte(sCadena(3)))

            'This is workaround for DevExpress WPF Theme bug
            Dim systemcolors = CType(GetType(SystemColors).GetField("_colorCache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(GetType(SystemColors)), Color())
            ' The cache here takes the Back3 and Fore1 resources that were just parsed, not the
            ' ColorB3/ColorF1 fields.
            systemcolors(14) = CType(Application.Current.Resources("Back3"), Color)
            systemcolors(14).A = 255
            systemcolors(15) = CType(Application.Current.Resources("Fore1"), Color)
            systemcolors(15).A = 255
        End If
        ' Both branches end here, so after the call each devback/devfore brush matches the colour
        ' resource of the same number.
        Application.Current.Resources("devback1") = New SolidColorBrush(CType(Application.Current.Resources("Back1"), Color))
        Application.Current.Resources("devback2") = New SolidColorBrush(CType(Application.Current.Resources("Back2"), Color))
        Application.Current.Resources("devback3") = New SolidColorBrush(CType(Application.Current.Resources("Back3"), Color))
        Application.Current.Resources("devback4") = New SolidColorBrush(CType(Application.Current.Resources("Back4"), Color))
        Application.Current.Resources("devfore1") = New SolidColorBrush(CType(Application.Current.Resources("Fore1"), Color))
    End Sub

    Friend Function Color8to6(ByVal c As Windows.Media.Color) As String
        ' A colour built from ARGB bytes prints as "#AARRGGBB". Substring(3) drops "#AA" and the
        ' "#" is added back, so "#FF102030" becomes "#102030" and the alpha is lost.
        Dim s As String = c.ToString
        Return "#" & s.Substring(3)
    End Function

    'convert ARGB `value` to `Color`
    ' 1) convert single `Integer` value Or a `;`(semicolon) separated ARGB values as String To a `Color`
    ' 2) convert a `#`(hash) prefixed hex value to a `Color`
    ' 3) or convert a named/ knownColor like the English-US names Like "Green" to a `Color`
    Friend Function ColorFrom(ByVal value As Object) As Windows.Media.Color
        ' The numeric test comes first, so the string "16711680" (0x00FF0000) is read as packed
        ' ARGB. It gives red 255 with alpha 0, which is a fully transparent red.
        If IsNumeric(value) Then
            Return ColorFromARGB(CInt(value))
        Else
            Dim sColor As String = CStr(value)
            ' Only the first three ";" parts are read, as R, G and B, and the alpha is fixed at
            ' 255. Extra parts are ignored, and fewer than three throw IndexOutOfRangeException.
            If sColor.Contains(";") Then
                Return ColorFromARGB(CInt(sColor.Split(";"c)(0)),
                                     CInt(sColor.Split(";"c)(1)),
                                     CInt(sColor.Split(";"c)(2)))
            ElseIf sColor.StartsWith("#") Then
                Return ColorFromHex(sColor)
            Else
                Return ColorFromString(sColor)
            End If
        End If
    End Function

    Friend Function ColorFromARGB(ByVal c As Integer) As Windows.Media.Color
        ' The alpha is taken from bits 24 to 31, so negative integers carry an alpha of 128 or
        ' more. For example, -16777216 (0xFF000000) is opaque black.
        Dim dC As System.Drawing.Color = System.Drawing.Color.FromArgb(c)

        Return System.Windows.Media.Color.FromArgb(dC.A, dC.R, dC.G, dC.B)
    End Function

    Friend Function ColorFromARGB(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Windows.Media.Color
        ' Each component must be 0 to 255, or System.Drawing.Color.FromArgb throws
        ' ArgumentException.
        Dim dC As System.Drawing.Color = System.Drawing.Color.FromArgb(r, g, b)

        Return System.Windows.Media.Color.FromArgb(dC.A, dC.R, dC.G, dC.B)
    End Function

    Private Function ColorFromHex(ByVal hex As String) As Windows.Media.Color
        ' Malformed hex throws from the converter rather than returning Nothing. Returning Nothing
        ' from a Color function yields the default colour, with every channel 0.
        Dim c = System.Windows.Media.ColorConverter.ConvertFromString(hex)
        If c Is Nothing Then
            Return Nothing
        Else
            Return CType(c, Color)
        End If
    End Function

    Private Function ColorFromString(ByVal sColor As String) As Windows.Media.Color
        ' This accepts known colour names such as "Green", and also "#" forms. An unknown name
        ' throws.
        Return CType(System.Windows.Media.ColorConverter.ConvertFromString(sColor), Windows.Media.Color)
    End Function

    Friend Function DbToStrng(ByVal o As Object) As String
        ' Unlike AStr, the result is not trimmed and Nothing is not special-cased.
        If IsDBNull(o) Then
            Return ""
        Else
            Return CStr(o)
        End If
    End Function

    '************************* DesEncripta Clave
    Friend Function Decrypt(ByVal sToDecrypt As String, ByVal sIV As String) As String
        Dim sResult As String
        ' The IV text is doubled until it is at least 8 characters long, so "abc" becomes
        ' "abcabcabcabc". Encrypt applies the same rule, so both sides derive identical IV bytes
        ' from the same sIV.
        While sIV.Length < 8
            sIV &= sIV
        End While
        ' Any failure, such as bad Base64, a wrong sIV or corrupt padding, gives "". A caller
        ' cannot tell that from an empty plaintext.
        Try
            Dim m_key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}  'Clau Xifrat (8 Bytes)
            Dim iv() As Byte = Encoding.UTF8.GetBytes(sIV)          'Vector Inicialiator (8 Bytes)
            Dim des As New DESCryptoServiceProvider
            Dim inputByteArray() As Byte = Convert.FromBase64String(sToDecrypt)

            Using ms As New MemoryStream
                ' The decrypted bytes collect in ms as they are written through the CryptoStream.
                ' FlushFinalBlock must run before ms.ToArray, or the last block, with its padding
                ' removed, would be missing from the result.
                Using cs As New CryptoStream(ms, des.CreateDecryptor(m_key, iv), CryptoStreamMode.Write)
                    cs.Write(inputByteArray, 0, inputByteArray.Length)
                    cs.FlushFinalBlock()
                    sResult = Encoding.UTF8.GetString(ms.ToArray)
                End Using
            End Using
        Catch ex As Exception
            sResult = ""
        End Try
        Return sResult
    End Function

    '************************* Encripta Clave
    Friend Function Encrypt(ByVal sToEncrypt As String, ByVal sIV As String) As String
        Dim sResult As String
        ' This uses the same IV padding rule as Decrypt, so text encrypted here with a given sIV
        ' decrypts there with the same sIV.
        While sIV.Length < 8
            sIV &= sIV
        End While
        Try
            Dim m_key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}  'Clau Xifrat (8 Bytes)
            Dim iv() As Byte = Encoding.UTF8.GetBytes(sIV)          'Vector Inicialiator (8 Bytes)
            Dim des As New DESCryptoServiceProvider
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(sToEncrypt)
            Using ms As New IO.MemoryStream
                Using cs As New CryptoStream(ms, des.CreateEncryptor(m_key, iv), CryptoStreamMode.Write)
                    cs.Write(inputByteArray, 0, inputByteArray.Length)
                    cs.FlushFinalBlock()
                    ' The output is Base64 so it can travel as text; Decrypt reverses it with
                    ' FromBase64String.
                    sResult = Convert.ToBase64String(ms.ToArray)
                End Using
            End Using
        Catch ex As Exception
            ' Unlike Decrypt, a failure returns the exception's message in place of Base64 output.
            sResult = ex.Message
        End Try
        Return sResult
    End Function

    Friend Function FileSinPath(ByVal sFile As String) As String
        ' Only "/" counts as a separator. "docs/a.pdf" gives "a.pdf", while a backslash path comes
        ' back whole. A "/" at position 0 is kept because the test is nPos > 0.
        Dim nPos As Integer
        FileSinPath = sFile
        nPos = sFile.LastIndexOf("/"c)
        If nPos > 0 Then FileSinPath = sFile.Substring(nPos + 1)
    End Function

    Friend Function Firma(ByVal ms As MemoryStream, ByVal sCertificado As String) As Boolean
        If IsNothing(ms) Then Return False
        ' sCertificado must be "file,password". The file is read from a fixed folder under the
        ' Windows directory, and a missing comma throws IndexOutOfRangeException.
        Dim x509 As New X509Certificate2("C:\Windows\SysWOW64\inetsrv\" & sCertificado.Split(","c)(0), sCertificado.Split(","c)(1))
        If IsNothing(x509) Then Return False

        Dim Doc As New XmlDocument() With {.PreserveWhitespace = False}
        ' XmlDocument.Load reads from the stream's current position, so ms must be positioned at
        ' the start of the XML.
        Doc.Load(ms)
        Return VerifyXml(Doc, x509)
    End Function

    '************************* Formatar nombres
    Friend Function FormatarNúmero(ByVal nValor As Decimal, ByVal sMáscara As String) As String
        ' In the mask, the first character selects the mode, the second is a digit for the number
        ' of decimals, and the third is a suffix letter. CStr makes the default text, so its
        ' decimal separator follows the current culture.
        Dim nDecimales As Integer = -1
        Dim sLetra As String = ""
        Dim sResultado As String = CStr(nValor)
        If String.IsNullOrEmpty(sMáscara) Then Return sResultado
        Dim nLongitud As Integer = sMáscara.Length
        ' CInt runs for any mask longer than one character, so a mask like "9A" throws
        ' InvalidCastException even in modes that ignore the decimals.
        If sMáscara.Length > 1 Then nDecimales = CInt(sMáscara.Substring(1, 1))
        If sMáscara.Length > 2 Then sLetra = sMáscara.Substring(2, 1)
        Select Case sMáscara.Substring(0, 1)
            Case "9"    'Diez primeros dígitos (Números)
                ' Zeros are appended up to the mask length, so 12 with "9999" gives "1200".
                If sResultado.Length < sMáscara.Length Then sResultado &= StrDup(nLongitud - sResultado.Length, "0")
            Case "0"    'Completa con Cero a la izquierda
                ' 12 with "0000" gives "0012". A value needing more digits than the mask has, such
                ' as 12345, gives "".
                sResultado = Format(nValor, New String("0"c, nLongitud))
                If sResultado.Length > nLongitud Then sResultado = ""
            Case "Z"    'Completa con Cero a la derecha
                If sResultado.Length < nLongitud And Not String.IsNullOrEmpty(sResultado) Then sResultado = sResultado.PadRight(nLongitud, "0"c)
            Case "N"    'Separá miles y Decimales
                If nDecimales = -1 Then
                    ' Separators follow the current culture: 1234.5 with "N2" gives "1,234.50"
                    ' under en-US.
                    sResultado = nValor.ToString("N")
                Else
                    sResultado = nValor.ToString("N" & nDecimales)
                End If
            Case "M"    'Separá miles y Decimales y Letra
                If nDecimales = -1 Then
                    ' With "M2€", 1234.5 gives "1,234.50€" under en-US. There is no space before
                    ' the suffix.
                    sResultado = nValor.ToString("N") & sLetra
                Else
                    sResultado = nValor.ToString("N" & nDecimales) & sLetra
                End If
            Case "%"    'Formato Porcentaje con 2 decimales
                ' The value is not multiplied by 100, so 12.5 gives "12.50%".
                sResultado = (nValor).ToString("N2") & "%"
            Case Else
                sResultado = nValor.ToString
        End Select
        Return sResultado
    End Function

    Friend Function GetExt(ByVal sFichero As String) As String
        Dim nPos, nPosO As Integer
        GetExt = ""
        ' The loop advances to the last ".", so "x.tar.gz" gives "gz" and a name without a dot
        ' gives "". A dot in a folder name counts too, so "C:\a.b\file" gives "b\file".
        nPos = sFichero.IndexOf("."c)
        While nPos <> -1
            nPosO = nPos + 1
            GetExt = sFichero.Substring(nPosO)
            nPos = sFichero.IndexOf("."c, nPosO)
        End While
    End Function

    'Guarda un Fichero con la fecha y horas
    Friend Function GetFileNameNow(ByVal sFichero As String) As String
        Dim sNew As String
        Dim sExt As String = GetExt(sFichero)
        ' The stamp has the form yyyyMMdd_HHmmss, built from separate Now calls.
        sNew = Year(Now).ToString("0000") & Month(Now).ToString("00") & Day(Now).ToString("00") & "_" & Hour(Now).ToString("00") & Minute(Now).ToString("00") & Second(Now).ToString("00")
        ' Every occurrence of "." & ext is replaced, not just the last one. A name without a dot
        ' comes back unchanged, because "." is then not found.
        GetFileNameNow = sFichero.Replace("." & sExt, "_" & sNew & "." & sExt)
    End Function

    Friend Function GetHost() As String
        Return Dns.GetHostName
    End Function

    Friend Function GetIP(ByVal sHost As String) As String
        Dim sIP As String

        Dim sHn As String = sHost
        ' A ":port" suffix is removed before the DNS lookup. An unresolvable host throws from
        ' Dns.GetHostAddresses.
        If sHn.Contains(":") Then sHn = sHn.Split(":"c)(0)
        Dim myIPs() As Net.IPAddress = Dns.GetHostAddresses(sHn)
        sIP = ""
        For Each myIP As Net.IPAddress In myIPs
            sIP = myIP.ToString
            ' Like "#" matches exactly one digit, so only addresses whose four parts each have
            ' three digits stop the loop. Otherwise sIP ends as the last address listed, and ""
            ' when there are none.
            If sIP Like "###.###.###.###" Then Exit For
        Next
        Return sIP
    End Function

    Friend Sub InstanciaSQL(ByVal sServer As String, ByVal sBDD As String)
        Dim sResultado As String = ""
        Server = sServer
        ServerHttp = "http://" & Server
        ' This runs outside any Try, so a host that cannot be resolved aborts the method with only
        ' Server and ServerHttp assigned.
        ServerLic = GetIP(sServer)
        BDD = sBDD
        If Server Like "*.*.*" Then     'Si la dirección del servidor es una dirección internet
            ServerHttp = "https://" & Server
        Else
            ServerHttp = "http://" & Server
        End If
        Using ws As New WS(Server)
            Try
                ServerSQL = ws.SQL(BDD)
                ' A reply containing this fixed marker text is treated as no value, as are the
                ' matching checks for Failover and CarpetaElvitor below.
                If ServerSQL.Contains("http://sollarex.com/elvitor_ws/SQL") Then
                    ServerSQL = ""
                    Failover = ""
                Else
                    Failover = ws.Failover(BDD)
                    If Failover.Contains("http://sollarex.com/elvitor_ws/Failover") Then Failover = ""

                End If
                ' Standard is read only when the earlier calls succeed; after an exception it
                ' keeps its previous value.
                Standard = ws.Standard(BDD)
            Catch ex As Exception
                ServerSQL = ""
                Failover = ""
            End Try
        End Using
        ' With no usable SQL server from the service, the web server name is used and any failover
        ' is dropped.
        If String.IsNullOrEmpty(ServerSQL) Then
            ServerSQL = Server
            Failover = ""
        End If
        If Not String.IsNullOrEmpty(ServerSQL) Then
            Using ws As New WS(Server)
                Try
                    sResultado = ws.Instancia(BDD)  'Si hay instancia la coge
                Catch ex As Exception
                End Try
            End Using
            If Not String.IsNullOrEmpty(sResultado) Then
                ' A bare instance name is appended, so "srv" with "SQL1" becomes "srv\SQL1". Text
                ' containing "\" or "." replaces ServerSQL entirely and leaves Failover untouched.
                If sResultado.IndexOf("\"c) = -1 And sResultado.IndexOf("."c) = -1 Then  'Si en la instancia no viene la barra o el . es porque es el nombre del equipo
                    ServerSQL &= "\" & sResultado
                    If Not String.IsNullOrEmpty(Failover) Then Failover &= "\" & sResultado
                Else
                    ServerSQL = sResultado
                End If
            End If
        End If

        Using ws As New WS(Server)
            Try
                CarpetaElvitor = ws.CarpetaElvitor(BDD)
                If CarpetaElvitor.Contains("http://sollarex.com/elvitor_ws/CarpetaElvitor") Then CarpetaElvitor = ""
            Catch ex As Exception
                CarpetaElvitor = ""
            End Try
        End Using
        ' When the folder is empty, Path will point at a share on Server itself.
        If String.IsNullOrEmpty(CarpetaElvitor) Then
            CarpetaElvitor = Server
        End If
    End Sub

    ''' <summary>
    ''' This needs Server and BDD from InstanciaSQL. Any service failure returns "".
    ''' </summary>
    Friend Function LeerClaves() As String
        Dim sResultado As String = ""
        Using ws As New WS(Server)
            Try
                sResultado = ws.ClaveList(BDD)
            Catch ex As Exception
            End Try
        End Using
        Return sResultado
    End Function

    'Comprova que el proxy de login estiga obert per a poder usar-lo
    Friend Sub LOGOpen()
        ' A proxy in Created, Opening or Opened state is kept. Otherwise a new client is built
        ' from the old endpoint with its URI replaced, and the configuration entry is chosen by
        ' the scheme of ServerHttp. No Try surrounds this, so an invalid ServerHttp throws
        ' UriFormatException to the caller.
        If LOG.State.Equals(ServiceModel.CommunicationState.Faulted) Or LOG.State.Equals(ServiceModel.CommunicationState.Closed) Or LOG.State.Equals(ServiceModel.CommunicationState.Closing) Then
            Dim EP As ServiceModel.EndpointAddress = LOG.Endpoint.Address
            Dim epb As New ServiceModel.EndpointAddressBuilder(EP) With {.Uri = New Uri(ServerHttp & "/Elvitor/Dralefen_LOG/Login.svc")}
            If ServerHttp.StartsWith("https:") Then
                LOG = New LGIN.LoginClient("BasicHttpSBinding_ILogin", epb.ToEndpointAddress)
            Else
                LOG = New LGIN.LoginClient("BasicHttpBinding_ILogin", epb.ToEndpointAddress)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The second character of Value gives the number of decimals and the rest is the symbol. "M2€"
    ''' gives "#,##0.00 €" and "M0" gives "#,##0 ", with a trailing space. Value shorter than two
    ''' characters throws.
    ''' </summary>
    Friend Function MaskMoney(ByVal Value As String) As String
        Dim nDecimals As Integer
        nDecimals = CInt(Value.Substring(1, 1))
        Dim Simbolo As String = ""
        If Value.Length >= 3 Then Simbolo = Value.Substring(2)
        If nDecimals = 0 Then
            MaskMoney = "#,##0 " & Simbolo
        Else
            MaskMoney = "#,##0." & New String("0"c, nDecimals) & " " & Simbolo
        End If
    End Function

    ''' <summary>
    ''' The result is 32 lowercase hex characters from the UTF-8 bytes. PadLeft keeps single-digit
    ''' bytes two wide, so 0x0A gives "0a".
    ''' </summary>
    Friend Function MD5(ByVal sText As String) As String
        Dim sResultado As String = ""
        Dim md5Hash As New MD5CryptoServiceProvider
        Dim datos() As Byte = Encoding.UTF8.GetBytes(sText)
        Dim valores() As Byte = md5Hash.ComputeHash(datos)
        md5Hash.Clear()
        For n As Integer = 0 To valores.Length - 1
            sResultado &= valores(n).ToString("x").PadLeft(2, "0"c)
        Next n
        Return sResultado
    End Function

    ''' <summary>
    ''' Each character found in kNorm is swapped for the entry at the same index of aMulU or aMulA,
    ''' and other characters pass through unchanged.
    ''' </summary>
    Friend Function Normaliza(ByVal sTexto As String, Optional lUnicode As Boolean = True) As String      'YO USARÉ UNICODE
        Dim s As String = ""
        For Each c As Char In sTexto.ToCharArray
            Dim k As Integer = kNorm.IndexOf(c)
            If k = -1 Then
                s &= c
            Else
                If lUnicode Then
                    s &= aMulU(k)
                Else
                    s &= aMulA(k)
                End If
            End If
        Next
        ' String.Normalize with no argument applies form C, which composes base-plus-accent
        ' sequences into single characters.
        Return s.Normalize
    End Function

    ''' <summary>
    ''' Cloud mode returns a URL. Otherwise it returns a UNC path, so CarpetaElvitor "srv01" gives
    ''' "\\srv01\Elvitor".
    ''' </summary>
    Friend Function Path() As String
        If Cloud Then
            Path = ServerHttp & "/Elvitor"
        Else
            Path = "\\" & CarpetaElvitor & "\Elvitor"
        End If
    End Function

    ''' <summary>
    ''' The pixels per unit shrink as the size grows, plus a fixed 8. For example, 1 gives 35, 2
    ''' gives 46, 3 gives 47, 5 gives 68, 10 gives 108, 20 gives 188 and 40 gives 288. Zero gives 8,
    ''' and -1 falls into Case Else and gives 1.
    ''' </summary>
    Friend Function PixelsTamaño(nTamaño As Integer) As Integer
        Dim lBase As Integer = 11
        Select Case nTamaño
            Case 1 : Return (nTamaño * (lBase + 16)) + 8
            Case 2 : Return (nTamaño * (lBase + 8)) + 8
            Case 3 : Return (nTamaño * (lBase + 2)) + 8
            Case 4 To 6 : Return (nTamaño * (lBase + 1)) + 8
            Case 7 To 10 : Return (nTamaño * (lBase - 1)) + 8
            Case 11 To 30 : Return (nTamaño * (lBase - 2)) + 8
            Case Else : Return (nTamaño * (lBase - 4)) + 8
        End Select

    End Function

    ''' <summary>
    ''' This hashes the UTF-16 bytes, not UTF-8 as MD5 and SHA2 do. Each byte is appended in decimal
    ''' with no padding or separator, so the length varies between 20 and 60 digits and the bytes
    ''' cannot be split back out.
    ''' </summary>
    Friend Function SHA1(ByVal sText As String) As String
        Dim sResultado As String
        If String.IsNullOrEmpty(sText) Then
            sResultado = ""
        Else
            Dim s As New StringBuilder
            Dim Sha As New SHA1Managed
            Dim data() As Byte = Sha.ComputeHash(Encoding.Unicode.GetBytes(sText))
            For n As Integer = 0 To data.Length - 1
                s.Append(data(n).ToString)
            Next
            sResultado = s.ToString
        End If
        Return sResultado
    End Function

    ''' <summary>
    ''' ToArray takes the whole buffer, whatever the stream's Position. The output matches the
    ''' string overload only when the stream holds the UTF-16 bytes of that string.
    ''' </summary>
    Friend Function SHA1(ByVal ms As MemoryStream) As String
        Dim sResultado As String
        If IsNothing(ms) Then
            sResultado = ""
        Else
            Dim s As New StringBuilder
            Dim Sha As New SHA1Managed
            Dim data() As Byte = Sha.ComputeHash(ms.ToArray)
            For n As Integer = 0 To data.Length - 1
                s.Append(data(n).ToString)
            Next
            sResultado = s.ToString
        End If
        Return sResultado
    End Function

    ''' <summary>
    ''' This returns a SHA-512 hash of the UTF-8 bytes as Base64, which is always 88 characters for
    ''' non-empty input.
    ''' </summary>
    Friend Function SHA2(ByVal sText As String) As String
        If String.IsNullOrEmpty(sText) Then Return ""
        Dim Data() As Byte = Encoding.UTF8.GetBytes(sText)
        Dim Sha As New SHA512Managed
        Return Convert.ToBase64String(Sha.ComputeHash(Data))
    End Function

    ''' <summary>
    ''' Only ASCII letters and digits are kept, and the result is cut to 60 characters. Asc maps
    ''' accented letters and symbols above 127, so they are dropped: "Nº 15/B-2" gives "N15B2".
    ''' </summary>
    Friend Function StrToName(ByVal sStr As String) As String
        Dim sResultado As String = ""
        Dim N As Integer
        Dim S As Char
        If IsNothing(sStr) Then
            sResultado = ""
        Else
            For Each S In sStr.ToCharArray
                N = Asc(S)
                If (N >= 65 And N <= 90) Or (N >= 97 And N <= 122) Or (N >= 48 And N <= 57) Then
                    sResultado &= S
                Else
                    sResultado &= ""
                End If
            Next S
        End If
        If sResultado.Length > 60 Then sResultado = Left(sResultado, 60)
        Return sResultado
    End Function

    ''' <summary>
    ''' The comparison is case-insensitive through ToLower, and only the ending of the name is
    ''' tested. ".doc" and ".docx" are told apart because EndsWith needs the whole suffix.
    ''' </summary>
    Friend Function TipoDoc(ByVal sDocumento As String) As eDocumentos
        If IsNothing(sDocumento) Then
            Return eDocumentos.Ninguno
        ElseIf sDocumento.ToLower().EndsWith(".doc") Then
            Return eDocumentos.Word
        ElseIf sDocumento.ToLower().EndsWith(".docx") Then
            Return eDocumentos.Word
        ElseIf sDocumento.ToLower().EndsWith(".xls") Then
            Return eDocumentos.Excel
        ElseIf sDocumento.ToLower().EndsWith(".xlsx") Then
            Return eDocumentos.Excel
        ElseIf sDocumento.ToLower().EndsWith(".pdf") Then
            Return eDocumentos.Acrobat
        ElseIf sDocumento.ToLower().EndsWith(".ppt") Then
            Return eDocumentos.PowerPoint
        ElseIf sDocumento.ToLower().EndsWith(".pptx") Then
            Return eDocumentos.PowerPoint
        ElseIf sDocumento.ToLower().EndsWith(".vsd") Then
            Return eDocumentos.Visio
        ElseIf sDocumento.ToLower().EndsWith(".vsdx") Then
            Return eDocumentos.Visio
        ElseIf sDocumento.ToLower().EndsWith(".bmp") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".gif") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".jpg") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".jpeg") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".png") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".emf") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".wmf") Then
            Return eDocumentos.Imágen
        ElseIf sDocumento.ToLower().EndsWith(".txt") Then
            Return eDocumentos.Texto
        ElseIf sDocumento.ToLower().EndsWith(".csv") Then
            Return eDocumentos.Texto
        ElseIf sDocumento.ToLower().EndsWith(".xml") Then
            Return eDocumentos.Texto
        ElseIf sDocumento.ToLower().EndsWith(".htm") Then
            Return eDocumentos.Htm
        ElseIf sDocumento.ToLower().EndsWith(".html") Then
            Return eDocumentos.Htm
        ElseIf sDocumento.ToLower().EndsWith(".msg") Then
            Return eDocumentos.Outlook
        ElseIf sDocumento.ToLower().EndsWith(".msgx") Then
            Return eDocumentos.Outlook
        ElseIf sDocumento.ToLower().EndsWith(".wmv") Then
            Return eDocumentos.Video
        ElseIf sDocumento.ToLower().EndsWith(".avi") Then
            Return eDocumentos.Video
        ElseIf sDocumento.ToLower().EndsWith(".rar") Then
            Return eDocumentos.Rar
        ElseIf sDocumento.ToLower().EndsWith(".zip") Then
            Return eDocumentos.Zip
        ElseIf sDocumento.ToLower().EndsWith(".odt") Then
            Return eDocumentos.OOWritter
        ElseIf sDocumento.ToLower().EndsWith(".ods") Then
            Return eDocumentos.OOCalc
        ElseIf sDocumento.ToLower().EndsWith(".odg") Then
            Return eDocumentos.OOImpressD
        ElseIf sDocumento.ToLower().EndsWith(".odp") Then
            Return eDocumentos.OOImpressP
        Else
            Return eDocumentos.Ninguno
        End If
    End Function

    ''' <summary>
    ''' A fully transparent colour becomes opaque white, so Transparent gives -1. Other colours pack
    ''' alpha into the high byte, so opaque red gives -65536 (0xFFFF0000).
    ''' </summary>
    Friend Function ToARGB(ByVal c As Windows.Media.Color) As Integer
        Dim dC As System.Drawing.Color = System.Drawing.Color.FromArgb(c.A, c.R, c.G, c.B)
        If dC.A = 0 Then dC = System.Drawing.Color.White
        Return dC.ToArgb
    End Function

    ''' <summary>
    ''' Equals is used because NaN = NaN is False while Double.Equals treats NaN as equal to itself.
    ''' The Integer 0 returned for Nothing and NaN converts to the string "0".
    ''' </summary>
    Friend Function DoubleToString(ByVal obj As Object) As String
        If IsNothing(obj) Then
            Return 0
        ElseIf obj.Equals(Double.NaN) Then
            Return 0
        Else
            Return (CStr(obj))
        End If
    End Function

    'Para tocar Strings
    'Devuelve las x posiciones de una subcadena que hay entre caracteres
    Friend Function TreuVar(ByVal sCadena As String, ByVal nPosició As Integer, Optional ByVal sCaracter As Char = "·"c) As String
        ' This returns the 1-based field number nPosició of the text split on sCaracter. For
        ' example, "a·bb·c" with 2 gives "bb": the separators sit at 2 and 5, so Mid takes 2
        ' characters from position 3. A field past the end, position 0 or an empty field all give
        ' "".
        If String.IsNullOrEmpty(sCadena) Then
            Return ""
        Else
            Dim nInici As Integer = 0
            Dim nPos As Integer = 0

            While nPosició <> 0
                nInici = nPos
                nPos = InStr(nInici + 1, sCadena, sCaracter)
                If nPos = 0 Then nPos = Len(sCadena) + 1
                nPosició -= 1
            End While
            If nInici = nPos Then
                Return ""
            Else
                Return Mid(sCadena, nInici + 1, nPos - nInici - 1)
            End If
        End If
    End Function

    'Valida Variables
    Friend Function ValReg(ByVal value As Object, ByVal sDef As String) As String
        ' Only Nothing gets the default. DBNull or text that cannot be converted throws from CStr,
        ' CInt or CDbl. The overload is chosen by the default's type, so ValReg(x, 0) returns
        ' Integer and ValReg(x, 0.0) returns Double.
        If IsNothing(value) Then
            Return sDef
        Else
            Return CStr(value)
        End If
    End Function

    Friend Function ValReg(ByVal value As Object, ByVal nDef As Integer) As Integer
        If IsNothing(value) Then
            Return nDef
        Else
            ' CInt rounds to even, so "2.5" gives 2 and "3.5" gives 4.
            Return CInt(value)
        End If
    End Function

    Friend Function ValReg(ByVal value As Object, ByVal nDef As Double) As Double
        If IsNothing(value) Then
            Return nDef
        Else
            Return CDbl(value)
        End If
    End Function

    'Verifica Firma
    Private Function VerifyXml(ByVal Doc As XmlDocument, ByVal cer As X509Certificate2) As Boolean
        ' Exactly one element named "Signature" must exist anywhere in the document; none or
        ' several return False. The match is on the qualified name, so a prefixed "ds:Signature"
        ' is not found. The check uses the key object taken from cer.PrivateKey.
        Dim SignedXml As New SignedXml(Doc)
        Dim xmlNl As XmlNodeList = Doc.GetElementsByTagName("Signature")
        Dim nodeCount As Integer = xmlNl.Count
        If nodeCount <= 0 Then Return False
        If nodeCount >= 2 Then Return False
        SignedXml.LoadXml(CType(xmlNl(0), XmlElement))
        Return SignedXml.CheckSignature(cer.PrivateKey)
    End Function

    ''' <summary>
    ''' This returns the four-part version of the assembly containing this module, not that of the
    ''' calling one.
    ''' </summary>
    Friend Function Version() As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim name As String = asm.FullName
        Dim anAssemblyName As New Reflection.AssemblyName(name)
        Return anAssemblyName.Version.ToString
    End Function

    'Comprova que el proxy de serveis estiga obert per a poder usar-ho
    Friend Sub WCFOpen()
        ' This rebuilds the proxy the same way LOGOpen does, but any exception is swallowed, so on
        ' failure the old proxy stays in WCF.
        If IsNothing(WCF) Then Exit Sub
        Try
            If WCF.State.Equals(ServiceModel.CommunicationState.Faulted) Or WCF.State.Equals(ServiceModel.CommunicationState.Closed) Or WCF.State.Equals(ServiceModel.CommunicationState.Closing) Then
                Dim EP As ServiceModel.EndpointAddress = WCF.Endpoint.Address
                Dim epb As New ServiceModel.EndpointAddressBuilder(EP) With {.Uri = New Uri(ServerHttp & "/Elvitor/Dralefen_WCF/WCF.svc")}
                If ServerHttp.StartsWith("https:") Then
                    WCF = New WCF.WCFClient("BasicHttpSBinding_IWCF", epb.ToEndpointAddress)
                Else
                    WCF = New WCF.WCFClient("BasicHttpBinding_IWCF", epb.ToEndpointAddress)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' BitmapCacheOption.OnLoad decodes the whole image inside Create, so the stream can be
    ''' disposed at End Using. Without OnLoad, the bitmap would read later from a closed stream.
    ''' </summary>
    Friend Function byteArrayToImage(ByVal array As Byte()) As ImageSource
        Dim stream As MemoryStream = New MemoryStream(array)
        Using stream
            Return Windows.Media.Imaging.BitmapFrame.Create(stream, Windows.Media.Imaging.BitmapCreateOptions.None, Windows.Media.Imaging.BitmapCacheOption.OnLoad)
        End Using
    End Function

    ''' <summary>
    ''' Invalid Base64 throws FormatException. The resulting bytes can be passed to
    ''' byteArrayToImage.
    ''' </summary>
    Friend Function stringToByteArray(str As String) As Byte()
        Return Convert.FromBase64String(str)
    End Function

End Module
