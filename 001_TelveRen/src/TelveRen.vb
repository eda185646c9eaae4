' Holds shared form instances, IPv4 address constants and a TCP port parser, and loads the
' multi-language text table f_ml. Creating m_oTelveRen runs cTelveRen's shared constructor, which
' loads the language file once without error messages and reloads it, with messages, whenever
' evLanguage fires.
Imports AccVbLib

Public Module TelveRenGlobal
#Region "Publized form instances"
	Public TcpMgr As New frmTcpMgr
	Public NetworkAdaptors As New frmNetworkAdaptors
	Public HostTab As New frmHostTab
#End Region
	Friend f_ml As cMultiLang

	Private m_oTelveRen As New cTelveRen

#Region "Global const"
	Public Const cnstIpV4AddressAny As String = "0.0.0.0"
	Public Const cnstIpV4AddressLocalHost As String = "127.0.0.1"
	Public Const cnstIpV4AddressLimitedBroadcast As String = "255.255.255.255"
#End Region

	'========================================================================================
	' Function: ParseIpPort 'verion 1.0.1.1 / 14.03.2019
	' 18.02.2019 / GIT 24
	'========================================================================================
	Public Function ParseIpPort(sPort As String, Optional ByRef sError As String = Nothing) As UInt16
		Dim iPort As Integer = Nothing

		Try
			sPort = Trim(sPort)
			If IsNumeric(sPort) Then
				' IsNumeric accepts text such as "99999999999" that CInt cannot hold, so the
				' overflow lands in the Catch.
				iPort = CInt(sPort)
			Else
				sError = "TCP-Port '" & sPort & "' is not numeric"
				Return Nothing
			End If
		Catch ex As Exception
			sError = "Invalid TCP-Port format '" & sPort & "'"
			Return Nothing
		End Try

		' Failure returns Nothing, which is 0 for UInt16, so 0 means invalid; "70000" passes the
		' numeric check, fails here and returns 0.
		If iPort < 1 Or iPort > 65535 Then
			sError = "Invalid TCP-Port number " & iPort
			Return Nothing
		End If

		Return Convert.ToUInt16(iPort)
	End Function

	Private Class cTelveRen
		Private Const MINVER_LANGUAGEFILE = "2.0.3.20"

		Public Sub New()
		End Sub

		Shared Sub New()
			' The parameterless overload is bound here, so reloads after a language change report
			' errors while the first load does not.
			AddHandler evLanguage, AddressOf LanguageHandler

			'this already could cause an exception........
			LanguageHandler(False)
		End Sub

		Private Shared Sub LanguageHandler()
			LanguageHandler(True)
		End Sub

		Private Shared Sub LanguageHandler(bErrMsg As Boolean)
			Dim sFilename As String

			' For example, language "en" gives "<base path>TelveRen.en.lang".
			sFilename = AccVb_BasePathLanguageFiles & "TelveRen." & AccVb_Language & ".lang"
			f_ml = New cMultiLang(sFilename, MINVER_LANGUAGEFILE, bErrMsg)
		End Sub
	End Class

End Module
