Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net.Security
Imports AccVbLib

'========================================================================================
' Class cClntHttp48 / 1.0.3.0
'
' 02.04.2019 / GIT 33 / debugging enhancement
' 1.0.2.0 / 24.07.2019 / GIT 42 / SSL v3 and earlier will be subject to a Man-in-the-Middle decryption attack, always now using SystemDefault
' 1.0.3.0 / 01.08.2019 / GIT 55 / The requesting protocol was parametrized as "ref byte" which leads to no errors but is invalid and does not change anything corrected the const value in the call event
'========================================================================================

Public Class cClntHttp48
	''' <summary>
	''' Must be created on a UI thread, because events are posted to this thread's message loop.
	''' </summary>
	Private m_WFSC As New WindowsFormsSynchronizationContext
	Private m_hwRequest As HttpWebRequest
	Private m_sPostData As String = ""
	Private m_ccCookie As New CookieContainer
	Private m_sCookie As String = ""

#Region "           Events"
	Public Event evDataReceived(abyHttpRsp() As Byte, ByRef sHttpRspHost As String, hHttpHeaders As WebHeaderCollection)
	Public Event evError(ByRef sErrMsg As String)
#End Region

	''' <summary>
	''' Non-empty sPostData sends a POST, otherwise a GET. SystemDefault leaves the TLS version
	''' choice to the operating system.
	''' </summary>
	Public Sub SendHttpReq(ByRef sUrl As String, Optional ByRef sPostData As String = "", Optional spt As SecurityProtocolType = SecurityProtocolType.SystemDefault)
		Dim iPort As Integer
		Dim uriSendUri As Uri
		Dim sIpa As String
		Dim sPath As String
		Dim sAuthority As String
		Dim sUsr As String = ""
		Dim sPwd As String = ""

		Try
			uriSendUri = New Uri(sUrl)

			sAuthority = uriSendUri.UserInfo
			Dim cSeps() As Char = {":"c}
			Dim saAuthority() As String = sAuthority.Split(cSeps)

			' Only "user:password" fills both credentials, otherwise both stay empty.
			If saAuthority.Length = 2 Then
				sUsr = saAuthority(0)
				sPwd = saAuthority(1)
			End If
			iPort = uriSendUri.Port

			sIpa = uriSendUri.Scheme & Uri.SchemeDelimiter & uriSendUri.Host & ":" & iPort.ToString

			sPath = uriSendUri.PathAndQuery
			' The three empty slots skip sUserAgent, sContentType and sReferer.
			SendHttpReq(sIpa, sPath, sPostData, sUsr, sPwd,,,, spt)
		Catch ex As Exception
			' A malformed URL is only logged, and evError is not raised.
			LogMgr.LogMsg(Me, "cClntHttp48.SendHttpReq(" & sUrl & ") results in " & ex.Message, eLogEntryType.WARNING)
		End Try
	End Sub

	Public Sub SendHttpReq(sIpa As String, sPath As String, Optional sPostData As String = "", Optional sUsr As String = "", Optional sPwd As String = "",
						   Optional sUserAgent As String = Nothing, Optional sContentType As String = Nothing, Optional sReferer As String = Nothing, Optional spt As SecurityProtocolType = SecurityProtocolType.SystemDefault)
		Dim uriBase As Uri
		Dim uriReq As Uri
		Dim ex As Exception

		' An empty address returns silently and raises no event.
		If Len(sIpa) = 0 Then Exit Sub

		Try
			' SecurityProtocol below is process-wide. Each call overwrites it for every later
			' connection in the application.
			LogMgr.LogMsg(Me, "HTTP --> " & sPath, eLogEntryType.DEBUG_DETAIL_NETWD)

			'Make sure we can connect........
			ServicePointManager.SecurityProtocol = spt

			'create the http request
			uriBase = New Uri(sIpa)
			uriReq = New Uri(uriBase, sPath)

			m_hwRequest = WebRequest.Create(uriReq)
			m_hwRequest.UserAgent = sUserAgent
			m_hwRequest.Accept = "*/*"
			m_hwRequest.ContentType = sContentType
			m_hwRequest.Referer = sReferer
			m_hwRequest.KeepAlive = True
			m_hwRequest.Proxy = New WebProxy
			m_hwRequest.AllowAutoRedirect = True
			' The check is set per request and does not touch the process-wide callback. Only
			' error-free certificates pass.
			m_hwRequest.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf RemoteCertificateValidationCallback)

			' Headers.Add(String) expects the "name:value" form.
			If Len(m_sCookie) <> 0 Then m_hwRequest.Headers.Add("Cookie:" & m_sCookie)

			m_hwRequest.PreAuthenticate = True
			m_hwRequest.Credentials = New NetworkCredential(sUsr, sPwd)

			If Len(sPostData) Then
				m_hwRequest.Method = "POST"
				m_sPostData = sPostData
				m_hwRequest.BeginGetRequestStream(AddressOf GetRequestStreamCallback, m_hwRequest)
			Else
				m_sPostData = ""
				m_hwRequest.Method = "GET"
				m_hwRequest.BeginGetResponse(AddressOf GetResponseCallback, m_hwRequest)
			End If
		Catch ex
			' Runs directly, so a synchronous failure raises evError on the calling thread.
			FireErrorOnCallThread(ex)
			LogMgr.LogMsg(Me, ex.ToString, eLogEntryType.ERROR)
		End Try
	End Sub

	'callback for get requeststream thread
	Private Sub GetRequestStreamCallback(asynchronousResult As IAsyncResult)
		Dim reqHttp As HttpWebRequest = asynchronousResult.AsyncState
		Try
			Dim reqStream As Stream = reqHttp.EndGetRequestStream(asynchronousResult)
			' Read at callback time, so this is the body from the most recent SendHttpReq call.
			Dim sData As String = m_sPostData

			'Convert the string into a byte array.
			Dim byteArray() As Byte = Encoding.UTF8.GetBytes(sData)

			'write the data p.d.
			reqStream.Write(byteArray, 0, byteArray.Length)
			reqStream.Close()

			' The response is requested only after closing the stream, which completes the body.
			reqHttp.BeginGetResponse(AddressOf GetResponseCallback, reqHttp)
		Catch ex As Exception
			' A refused or dropped connection is raised as evError, as in GetResponseCallback.
			If AccVb_AppStatus = APPSTATUS.RUNNING Then
				m_WFSC.Post(AddressOf FireErrorOnCallThread, ex)
			End If
		End Try
	End Sub

	'callback for get response thread
	Private Sub GetResponseCallback(asynchronousResult As IAsyncResult)
		Dim aStream As Stream
		Dim aMs As MemoryStream
		Dim aBytes As Byte()
		Dim aHttpReq As HttpWebRequest
		Dim aHttpRsp As HttpWebResponse
		Dim oAsync(1) As Object
		Dim sCookie As String

		Try
			aHttpReq = asynchronousResult.AsyncState
			aHttpRsp = aHttpReq.GetResponse
			sCookie = aHttpRsp.Headers.Get("Set-Cookie")
			' Several Set-Cookie headers come back joined by commas. A response without Set-Cookie
			' keeps the previous cookie.
			If Len(sCookie) Then m_sCookie = sCookie

			oAsync(0) = aHttpRsp
			aStream = aHttpRsp.GetResponseStream
			aMs = New MemoryStream
			aStream.CopyTo(aMs)
			aBytes = aMs.ToArray

			aStream.Close()
			aMs.Close()

			oAsync(1) = aBytes
			m_WFSC.Post(AddressOf FireEventOnCallThread, oAsync)
		Catch Wexc As System.Net.WebException
			' HTTP error statuses arrive here; their response is closed to release the connection.
			' Both handlers post only while the application is running.
			If Wexc.Response IsNot Nothing Then Wexc.Response.Close()
			If AccVb_AppStatus = APPSTATUS.RUNNING Then
				m_WFSC.Post(AddressOf FireErrorOnCallThread, Wexc)
			End If
		Catch ex As Exception
			If AccVb_AppStatus = APPSTATUS.RUNNING Then
				m_WFSC.Post(AddressOf FireErrorOnCallThread, ex)
			End If
		End Try
	End Sub

	'thread save fireing of the result event to the callers
	Private Sub FireEventOnCallThread(state As Object)
		Dim aHttpRsp As HttpWebResponse
		Dim oAsync(1) As Object
		Dim aBytes As Byte()
		' Holds the last step reached, so the error text shows where it failed. For example,
		' "step4" means both casts succeeded and logging threw.
		Dim iStep As Integer = 0

		Try
			iStep = 1
			oAsync = CType(state, Object())
			iStep = 2
			aHttpRsp = CType(oAsync(0), HttpWebResponse)
			iStep = 3
			aBytes = CType(oAsync(1), Byte())

			iStep = 4
			LogMgr.LogMsg(Me, "HTTP <-- " & aHttpRsp.ResponseUri.AbsolutePath & vbCrLf & aHttpRsp.Headers.ToString, eLogEntryType.DEBUG_DETAIL_NETWD)
			iStep = 5
			' ResponseUri is the final address after automatic redirects.
			RaiseEvent evDataReceived(aBytes, aHttpRsp.ResponseUri.AbsolutePath, aHttpRsp.Headers)
		Catch ex As Exception
			RaiseEvent evError(Me.GetType.Name & ".FireEventOnCallThread in step" & iStep & ": " & ex.ToString)
		End Try
	End Sub

	'thread save fireing of the error events to the callers
	Private Sub FireErrorOnCallThread(state As Object)
		Dim ex As Exception = CType(state, Exception)

		RaiseEvent evError(Me.GetType.Name & ".FireErrorOnCallThread: " & ex.ToString)
	End Sub

	'---------------------------------------------------------------------
	Private Function RemoteCertificateValidationCallback(
	   ByVal sender As Object,
	   ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
	   ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
	   ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors
   ) As Boolean
		' Returns True only when chain, name and availability checks all passed.
		Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
	End Function

End Class
