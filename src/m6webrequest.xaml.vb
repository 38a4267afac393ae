' Sends an HTTP request configured by a "·"-separated Params string and reports the reply or the
' error text through m6WebRequest_Changed, together with an error flag. Send chooses the path by
' the Tipo field. When Tipo is empty, SendAnterior fetches Command as a full address and cuts the
' reply using the Response pattern. Otherwise SendNou sends to URL plus Command, using the first
' TableBody row and adding any TableHeaders; without a body, m6WebRequest_Send is raised instead.
' Send clears TableBody afterwards, so it must be set again before each call.
Imports System.Windows.Controls

Public Partial Class m6WebRequest
	Inherits UserControl

	Public Event m6WebRequest_Changed(sender As Object, sMsg As String, lError As Boolean)

	Public Event m6WebRequest_Send(sender As Object)

	'Los controles asociados (clase Captar - Reaccionar)
	Public AccionesChanged As New Collection

	Private _TableHeaders As DataTable = Nothing
	Private _TableBody As DataTable = Nothing

	Public Property TableHeaders As DataTable
		Get
			Return _TableHeaders
		End Get
		Set(value As DataTable)
			' Nothing is ignored, so a table assigned earlier stays in place.
			If Not IsNothing(value) Then _TableHeaders = value
		End Set
	End Property

	Public Property TableBody As DataTable
		Get
			Return _TableBody
		End Get
		Set(value As DataTable)
			If Not IsNothing(value) Then _TableBody = value
		End Set
	End Property

	Public Property User As String = ""
	Public Property Password As String = ""

	Public Property Command As String = ""
	Public Property Response As String = ""

	Private _AParams() As String
	Private _Params As String, _LinkDB As String = "", _URL As String

	Public Enum eParámetros
		Control
		User
		Password
		Command
		Response
		Tipo
		URL
		LEC_Headers
		LEC_Body
		Timeout
	End Enum

	Public Sub New()
		InitializeComponent()
		Params = "m6WebRequest····················"
	End Sub

	Default Public ReadOnly Property aParams(ByVal Indice As eParámetros) As String
		Get
			If _AParams.GetLength(0) > Indice Then
				Return _AParams(Indice).Trim
			Else
				Return ""
			End If
		End Get
	End Property

	Public Property Params As String
		Get
			Return _Params
		End Get
		Set(value As String)
			_Params = value
			_AParams = value.Split("·")

			' The all-separator default from the constructor leaves User, Password, Command and
			' Response empty. URL is taken from Params only when Tipo is present.
			If value <> "m6WebRequest····················" Then
				User = aParams(eParámetros.User)
				Password = aParams(eParámetros.Password)
				Command = aParams(eParámetros.Command)
				Response = aParams(eParámetros.Response)
				If Not String.IsNullOrEmpty(aParams(eParámetros.Tipo)) Then URL = aParams(eParámetros.URL)
			End If
		End Set
	End Property

	Public Property LinkDB As String
		Get
			Return _LinkDB
		End Get
		Set(value As String)
			_LinkDB = value
		End Set
	End Property

	Public Property URL As String
		Get
			Return _URL
		End Get
		Set(value As String)
			_URL = value
		End Set
	End Property

	''' <summary>
	''' Replaces each {ColumnName} in s with that column's value from the first body row; for
	''' example, with column id = 7, "item/{id}" becomes "item/7". Send checks that the body has at
	''' least one row before SendNou runs.
	''' </summary>
	Private Function Desfer(ByVal s As String) As String
		Dim dr As DataRow

		dr = _TableBody.Rows(0)
		Desfer = s

		For Each dc As DataColumn In _TableBody.Columns
			Desfer = Desfer.Replace("{" & dc.ColumnName & "}", dr(dc))
		Next
	End Function

	Private Function Opera(ByVal sResp As String) As String
		Opera = ""

		' The first character of Response picks how the reply is cut. "s" splits the reply on the
		' second space-separated token and takes the piece at the index given by the third, "*"
		' keeps the whole reply, and "[a:b]" takes a substring. For example, "s ; 1" on "a;b;c"
		' gives "b", and "[3:8]" on "abcdefghij" starts at index 2 with length 8-3-1 = 4, giving
		' "cdef". Any other first character returns an empty string.
		Select Case _Response.Substring(0, 1)
			Case "s"
				Opera = sResp.Split(_Response.Split(" ")(1))(_Response.Split(" ")(2))
			Case "*"
				Opera = sResp
			Case "["
				Opera = sResp.Substring(CInt(_Response.Split(":")(0).Replace("[", "")) - 1, CInt(_Response.Split(":")(1).Replace("]", "")) - CInt(_Response.Split(":")(0).Replace("[", "")) - 1)
		End Select

	End Function

	Public Sub Send()
		If String.IsNullOrEmpty(aParams(eParámetros.Tipo)) Then
			SendAnterior()

		Else
			' With no body set, the request is not sent; the host is told through
			' m6WebRequest_Send.
			If IsNothing(_TableBody) Then
				RaiseEvent m6WebRequest_Send(Me)

			ElseIf _TableBody.Rows.Count = 0 Then
				RaiseEvent m6WebRequest_Changed(Me, "Body vacío", True)

			Else
				SendNou()

				'Original: Sólo se usará un registro
				' _TableHeaders, _TableBody, _User, _Password, _Command y _Response ya deben estar informadas

				' aParams(eParámetros.Tipo)
				'   GET
				'   POST

				' aParams(eParámetros.URL)
				'   URL http del WebServe. En su interior  _Command e _Response se calcularán en función del método a ejecutar si en Command figura "{.......}"
			End If

		End If

		_TableBody = Nothing
	End Sub

	Private Sub SendAnterior()
		Dim sResp, sError As String

		sResp = ""			'Si no lo borras, en la vuelta número 2 junto sResp a la respuesta anterior
		sError = "OK"

		' INICIO Envío
		Try
			' Command is used as the complete address here, and credentials are attached even when
			' they are empty.
			With CType(Net.WebRequest.Create(_Command), Net.HttpWebRequest)
				.Credentials = New Net.NetworkCredential(_User, _Password)

				With CType(.GetResponse, Net.HttpWebResponse)
					Using objReader As New IO.StreamReader(.GetResponseStream)
						sResp = objReader.ReadToEnd
						objReader.Close()
					End Using
				End With
			End With

			' Opera runs inside the Try, so a Response pattern that fails to parse is reported
			' through the error path, the same way as a network failure.
			sResp = Opera(sResp)

		Catch ex As Net.WebException
			sError = ex.Message

		Catch ex As Exception
			sError = ex.Message
		End Try
		' FIN Envío

		If sError = "OK" Then
			RaiseEvent m6WebRequest_Changed(Me, sResp, False)
		Else
			RaiseEvent m6WebRequest_Changed(Me, sError, True)
		End If
	End Sub

	Private Sub SendNou()
		Dim sResp, sError, sBody As String
		Dim WR As Net.HttpWebRequest
		Dim n1, n2, n3 As Integer

		sResp = ""			'Si no lo borras, en la vuelta número 2 junto sResp a la respuesta anterior
		sError = "OK"

		' INICIO Envío
		Try
			If aParams(eParámetros.Tipo) = "GET" Then
				' For GET, the address is URL, then a slash, then Command with its {column}
				' placeholders filled from the body row.
				WR = Net.WebRequest.Create(New Uri(_URL & "/" & Desfer(_Command)))

				If Not String.IsNullOrEmpty(_User) And Not String.IsNullOrEmpty(_Password) Then WR.Credentials = New Net.NetworkCredential(_User, _Password)
				WR.Method = "GET"

				' Timeout is given in seconds and is applied only when it is a positive number;
				' otherwise the request keeps its default.
				If IsNumeric(aParams(eParámetros.Timeout)) AndAlso CInt(aParams(eParámetros.Timeout)) > 0 Then WR.Timeout = CInt(aParams(eParámetros.Timeout)) * 1000

				If Not IsNothing(_TableHeaders) Then
					For Each dr As DataRow In _TableHeaders.Rows
						' Each header row gives the name in its first column and the value in its
						' second.
						WR.Headers.Add(dr(0), dr(1))
					Next
				End If

				Using stream As IO.Stream = WR.GetResponse.GetResponseStream
					Using rd As New IO.StreamReader(stream)
						sResp = rd.ReadToEnd
					End Using
				End Using

			Else
				WR = Net.WebRequest.Create(New Uri(_URL & "/" & _Command))

				' The request body is the text in the first column of the first body row.
				sBody = _TableBody.Rows(0)(0)

				' Each "#name#":"value" field is rewritten as "name":[bytes], where the bytes are
				' the UTF-8 bytes of value as a number array. For example, {"#img#":"ab","x":1}
				' gives n1 = 3, n2 = 10, n3 = 13 and value "ab", and becomes
				' {"img":[97,98],"x":1}. A last field ends at "}" instead of ",". The loop repeats
				' until no "# remains.
				Do While sBody.Contains("""#")
					n1 = sBody.IndexOf("""#") + 2
					n2 = sBody.IndexOf("#""") + 4
					n3 = sBody.IndexOf(",""", n2)
					If n3 = -1 Then n3 = sBody.IndexOf("}", n2)

					Dim s As String = sBody.Substring(n2, n3 - n2 - 1)
					Dim sName As String = sBody.Substring(n1).Split("#")(0) & """:"
					Dim ax As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
					Dim s2 As String = ""

					For Each num As Byte In ax
						If Not String.IsNullOrEmpty(s2) Then s2 &= ","
						s2 &= num.ToString
					Next

					sBody = sBody.Substring(0, n1 - 1) & sName & "[" & s2 & "]" & sBody.Substring(n3)
				Loop

				Dim dData() As Byte = System.Text.Encoding.UTF8.GetBytes(sBody)

				If Not String.IsNullOrEmpty(_User) And Not String.IsNullOrEmpty(_Password) Then WR.Credentials = New Net.NetworkCredential(_User, _Password)
				WR.Method = aParams(eParámetros.Tipo)
				WR.ContentType = "application/json"
				WR.ContentLength = dData.Length

				If IsNumeric(aParams(eParámetros.Timeout)) AndAlso CInt(aParams(eParámetros.Timeout)) > 0 Then WR.Timeout = CInt(aParams(eParámetros.Timeout)) * 1000

				If Not IsNothing(_TableHeaders) Then
					For Each dr As DataRow In _TableHeaders.Rows
						WR.Headers.Add(dr(0), dr(1))
					Next
				End If

				' The bytes are written before the response is requested, and ContentLength was
				' set to their count.
				Using postStream As IO.Stream = WR.GetRequestStream()
					postStream.Write(dData, 0, dData.Length)
					postStream.Close()

					Using stream As IO.Stream = WR.GetResponse().GetResponseStream()
						Using rd As New IO.StreamReader(stream)
							sResp = rd.ReadToEnd
						End Using
					End Using
				End Using
			End If

		Catch ex As Net.WebException
			' When the WebException carries a server response, its body is reported with the error
			' flag false. Only failures without a response report the exception message as an
			' error.
			If IsNothing(ex.Response) Then
				sError = ex.Message
			Else
				Dim sWebResp As String = ""

				Using stream As IO.Stream = ex.Response.GetResponseStream
					Using rd As New IO.StreamReader(stream)
						sWebResp = rd.ReadToEnd
					End Using
				End Using

				sResp = sWebResp
			End If

		Catch ex As Exception
			sError = ex.Message
		End Try
		' FIN Envío

		If sError = "OK" Then
			RaiseEvent m6WebRequest_Changed(Me, sResp, False)
		Else
			RaiseEvent m6WebRequest_Changed(Me, sError, True)
		End If
	End Sub

End Class
