Imports AccVbLib
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Configuration
Imports System.Reflection

'========================================================================================
' Class cClntHttp / 1.0.1.1
'
' Connects to Http/Https servers
'========================================================================================
#Disable Warning BC40000 ' Typ oder Element ist veraltet.

''' <summary>
''' The request state is kept per instance, and the callbacks read the latest values. A second call
''' made before the first completes replaces the body and the request being tracked.
''' </summary>
<Obsolete("Use cClntHttp48 with modern security protocols instead")>
Public Class cClntHttp
	''' <summary>
	''' Captures the thread this object is created on. Result and error events are posted to that
	''' thread's message loop, so the instance must be created on a UI thread.
	''' </summary>
	Private m_WFSC As New WindowsFormsSynchronizationContext
	Private m_hwRequest As HttpWebRequest
	Private m_sPostData As String = ""
	Private m_ccCookie As New CookieContainer
	Private m_sCookie As String = ""

#Region "           Events"
	Public Event evDataReceived(ByRef sHTTPRsp() As Byte, ByRef sHTTPRspHost As String, hHttpHeaders As WebHeaderCollection)
	Public Event evError(ByRef sErrMsg As String)
#End Region

	'sending http/https requests via URI
	Public Sub SendHttpReq(ByRef sUrl As String)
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

			If saAuthority.Length = 2 Then
				sUsr = saAuthority(0)
				sPwd = saAuthority(1)
			End If
			iPort = uriSendUri.Port

			sIpa = uriSendUri.Scheme & Uri.SchemeDelimiter & uriSendUri.Host & ":" & iPort.ToString

			sPath = uriSendUri.PathAndQuery
			' No post data is passed, so URL requests are always GET.
			SendHttpReq(sIpa, sPath,, sUsr, sPwd)
		Catch ex As Exception
			' A malformed URL is only logged, and evError is not raised.
			LogMgr.LogMsg(Me, "cClntHttp.SendHttpReq(" & sUrl & ") results in " & ex.Message, eLogEntryType.WARNING)
		End Try
	End Sub

	'sending http/https requests via ip address and path
	Public Sub SendHttpReq(sIpa As String, sPath As String, Optional sPostData As String = "", Optional sUsr As String = "", Optional sPwd As String = "",
						   Optional sUserAgent As String = Nothing, Optional sContentType As String = Nothing, Optional sReferer As String = Nothing)
		Dim cso As CertificateOverride
		Dim uriBase As Uri
		Dim ex As Exception

		' An empty address returns silently and raises no event.
		If Len(sIpa) = 0 Then Exit Sub

		Try
			LogMgr.LogMsg(Me, "HTTP --> " & sPath, eLogEntryType.DEBUG_DETAIL_NETWD)

			'Make sure we can connect........
			cso = New CertificateOverride
			' This callback is process-wide, so it governs every HTTPS connection in the
			' application. It accepts a certificate only when there are no policy errors.
			ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf cso.RemoteCertificateValidationCallback)

			'create the http request
			uriBase = New Uri(sIpa)
			sIpa = New Uri(uriBase, sPath).AbsoluteUri

			' Reflection changes the shared internal settings section, so the setting lasts for
			' the whole process. If the internal type or field is not found, the exception lands
			' in the catch below and raises evError.
			SetAllowUnsafeHeaderParsing20()
			m_hwRequest = WebRequest.Create(sIpa)
			m_hwRequest.UserAgent = sUserAgent
			m_hwRequest.Accept = "*/*"
			m_hwRequest.ContentType = sContentType
			m_hwRequest.Referer = sReferer
			m_hwRequest.KeepAlive = True
			m_hwRequest.Proxy = New WebProxy
			m_hwRequest.AllowAutoRedirect = True

			' Headers.Add(String) expects the "name:value" form.
			If Len(m_sCookie) <> 0 Then m_hwRequest.Headers.Add("Cookie:" & m_sCookie)

			m_hwRequest.PreAuthenticate = True
			m_hwRequest.Credentials = New NetworkCredential(sUsr, sPwd)

			' Non-empty post data selects POST, and the body is written later in
			' GetRequestStreamCallback.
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
			' This runs directly, so a synchronous failure raises evError on the calling thread
			' before SendHttpReq returns.
			FireErrorOnCallThread(ex)
			LogMgr.LogMsg(Me, ex.ToString, eLogEntryType.ERROR)
		End Try
	End Sub

	'set the parsing option for the server to allow invalid server headers for http server < v2.0
	Private Sub SetAllowUnsafeHeaderParsing20()
		Dim setSettings As New SettingsSection()

		Dim assemblySystem As Assembly = Assembly.GetAssembly(setSettings.GetType())

		Dim miSettings = assemblySystem.[GetType]("System.Net.Configuration.SettingsSectionInternal")
		Dim oSettings = miSettings.InvokeMember("Section", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.GetProperty, Nothing, Nothing, Nothing)

		Dim fiUnsafeHeaderParsingSetting As FieldInfo = miSettings.GetField("useUnsafeHeaderParsing", BindingFlags.NonPublic Or BindingFlags.Instance)
		fiUnsafeHeaderParsingSetting?.SetValue(oSettings, True) ' Mono's settings have no such field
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
			' Several Set-Cookie headers come back joined by commas as one value. A response
			' without Set-Cookie keeps the previous cookie.
			If Len(sCookie) Then m_sCookie = sCookie

			' The response travels with the body so the UI thread can read ResponseUri and the
			' headers.
			oAsync(0) = aHttpRsp
			aStream = aHttpRsp.GetResponseStream
			aMs = New MemoryStream
			' The whole body is buffered in memory before it is handed over.
			aStream.CopyTo(aMs)
			aBytes = aMs.ToArray

			aStream.Close()
			aMs.Close()

			oAsync(1) = aBytes
			m_WFSC.Post(AddressOf FireEventOnCallThread, oAsync)
		Catch ex As Exception
			' HTTP error statuses arrive here as exceptions; their response is closed to release the
			' connection. Nothing is posted unless the application is running, so no event fires
			' during shutdown.
			If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then CType(ex, WebException).Response.Close()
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

		Try
			oAsync = CType(state, Object())
			aHttpRsp = CType(oAsync(0), HttpWebResponse)
			aBytes = CType(oAsync(1), Byte())

			LogMgr.LogMsg(Me, "HTTP <-- " & aHttpRsp.ResponseUri.AbsolutePath & vbCrLf & aHttpRsp.Headers.ToString, eLogEntryType.DEBUG_DETAIL_NETWD)
			' ResponseUri is the final address after automatic redirects.
			RaiseEvent evDataReceived(aBytes, aHttpRsp.ResponseUri.AbsolutePath, aHttpRsp.Headers)
		Catch ex As Exception
			RaiseEvent evError(Me.GetType.Name & ".FireEventOnCallThread: " & ex.ToString)
		End Try
	End Sub

	'thread save fireing of the error events to the callers
	Private Sub FireErrorOnCallThread(state As Object)
		' Takes Object so it matches the Post callback signature and can also be called directly.
		Dim ex As Exception = CType(state, Exception)

		RaiseEvent evError(Me.GetType.Name & ".FireErrorOnCallThread: " & ex.ToString)
	End Sub

End Class

'---------------------------------------------------------------------
Public Class CertificateOverride
	Public Function RemoteCertificateValidationCallback(sender As Object,
  certificate As X509Certificate,
  chain As X509Chain,
  sslPolicyErrors As SslPolicyErrors) As Boolean

		' Returns True only when chain, name and availability checks all passed.
		Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
	End Function
End Class
#Enable Warning BC40000 ' Typ oder Element ist veraltet.
