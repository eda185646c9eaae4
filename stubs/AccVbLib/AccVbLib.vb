' Stand-in for the maker's utility library (AccVbLib, also named RalvibexVbLib, MideViaLib and
' MellaVik by the callers). It holds only the members that TelveRen, LorvoRia and TorneVo call,
' each doing its work: logging, timers, key=value lists, line assembly, symmetric encoding,
' language texts, message windows, command-line arguments and the application status.
Imports System.IO
Imports System.Text

Public Module AccVbLib

    Public Enum MSGLEVEL
        ML_Warning = 1
        MSG8_WARN = 1
        ML_Error = 2
        MSGLEVEL_ERROR = 2
        [Err] = 2
        MSG_CRITICAL = 3
        ML_ERRLOG = 4
        MSG_FATAL = 4
        CatastrophicError = 5
        FATALERR = 5
    End Enum

    Public Enum MSG_ACCEPTSTAT
        MAS_NONE = 0
        MAS_OK_Cancel__Ok = 1
        KeepLatch = 2
        OK = 3
    End Enum

    Public Const accOkOnlyX As MSG_ACCEPTSTAT = MSG_ACCEPTSTAT.OK

    ''' <summary>Ordered: everything past AS_Working means the application is shutting down.</summary>
    Public Enum APPSTATUS
        AS_Working = 1
        RUNNING = 1
        AS_Closing = 2
        APPSTATUS_CLOSING = 2
        IsExiting = 2
    End Enum

    Public LogMgr As New cLogMgr
    Public TimerMgr As New frmTimerMgr

    ''' <summary>Command-line arguments given as key=value (a leading / or - is dropped).</summary>
    Public AccVb_CmdLineArgs As cStringList = ParseCmdLine(System.Environment.GetCommandLineArgs().Skip(1))

    ''' <summary>Called by AccVb_Terminate instead of ending the process, when set (test hook).</summary>
    Public AccVb_TerminateHandler As Action(Of String)

    Public Event evLanguage()

    Private m_eAppStatus As APPSTATUS = APPSTATUS.AS_Working
    Private m_sLanguage As String = "de"
    Private m_mlApp As cMultiLang

    Public Property AccVb_AppFamily As String = "EBÜS"
    Public Property AccVb_AppComponent As String = ""
    Public Property AccVb_SilentMode As Boolean

    Public Property AccVb_AppStatus As APPSTATUS
        Get
            Return m_eAppStatus
        End Get
        Set(value As APPSTATUS)
            m_eAppStatus = value
        End Set
    End Property

    ''' <summary>Setting another language reloads the texts: evLanguage is raised.</summary>
    Public Property AccVb_Language As String
        Get
            Return m_sLanguage
        End Get
        Set(value As String)
            If value = m_sLanguage Then Return
            m_sLanguage = value
            m_mlApp = Nothing
            RaiseEvent evLanguage()
        End Set
    End Property

    Public ReadOnly Property AccVb_BasePathLanguageFiles As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    ''' <summary>The encoding of all RCP text on the wire (Windows ANSI).</summary>
    Public ReadOnly Property AccVb_Encoding As Encoding
        Get
            Return Encoding.GetEncoding(1252)
        End Get
    End Property

    Public Function AccVb_GetAppName() As String
        Return Trim(AccVb_AppFamily & " " & AccVb_AppComponent)
    End Function

    Friend Function ParseCmdLine(asArgs As IEnumerable(Of String)) As cStringList
        Dim sl As New cStringList("", vbTab)
        For Each sArg As String In asArgs
            sl.sList &= sArg.TrimStart("/"c, "-"c) & vbTab
        Next
        Return sl
    End Function

#Region "Messages and windows"
    ''' <summary>Logs the message and shows it in a window that does not block the caller.</summary>
    Public Sub AccVb_Msg(oSender As Object, eLevel As MSGLEVEL, sTitle As String, sMsg As String,
                         Optional sHint As String = "", Optional oX As Object = Nothing,
                         Optional sDetails As String = "", Optional sMsgId As String = "",
                         Optional eAccept As MSG_ACCEPTSTAT = MSG_ACCEPTSTAT.MAS_NONE,
                         Optional b1 As Boolean = False, Optional b2 As Boolean = False)
        Dim sText As String = sMsg & If(Len(sHint) > 0, vbCrLf & vbCrLf & sHint, "") &
                              If(Len(sDetails) > 0, vbCrLf & vbCrLf & sDetails, "")
        LogMgr.LogMsg(oSender, eLevel.ToString & " " & sTitle & ": " & sText, If(eLevel >= MSGLEVEL.ML_Error, 3, 2))
        If AccVb_SilentMode OrElse Not Application.MessageLoop Then Return
        For Each frm As Form In Application.OpenForms
            Dim pop As frmPopupMsg = TryCast(frm, frmPopupMsg)
            If pop IsNot Nothing AndAlso Len(sMsgId) > 0 AndAlso pop.MsgId = sMsgId Then
                pop.rtb.Text = sText
                pop.Activate()
                Return
            End If
        Next
        AccVb_TextDisplay(sText, AccVb_AppFamily & " - " & sTitle, 10, -36, 500, 240, True, 0D).MsgId = sMsgId
    End Sub

    Public Sub AccVb_AppError(sModule As String, sMsg As String)
        LogMgr.LogMsg(Nothing, "Application error in " & sModule & ": " & sMsg, 3)
    End Sub

    ''' <summary>Shows a text window near the mouse pointer and returns it.</summary>
    Public Function AccVb_TextDisplay(sText As String, sTitle As String, iX As Integer, iY As Integer,
                                      iW As Integer, iH As Integer, bTopMost As Boolean, dTimeout As Decimal) As frmPopupMsg
        Dim frm As New frmPopupMsg
        frm.Text = sTitle
        frm.rtb.Text = sText
        frm.TopMost = bTopMost
        frm.StartPosition = FormStartPosition.Manual
        frm.Bounds = New Rectangle(Cursor.Position.X + iX, Cursor.Position.Y + iY, iW, iH)
        frm.Show()
        Return frm
    End Function

    Public Sub AccVb_Display(frm As Form, bActivate As Boolean, iX As Integer, iY As Integer, bTopMost As Boolean)
        frm.Show()
        If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
        frm.TopMost = bTopMost
        If bActivate Then frm.Activate()
    End Sub

    Public Sub AccVb_SelectListboxItem(lb As ListBox, sItem As String, Optional bScroll As Boolean = True)
        Dim i As Integer = lb.FindStringExact(sItem)
        If i >= 0 Then lb.SelectedIndex = i
    End Sub

    Public Sub AccVb_CheckKeyboardInput(ByRef cKey As Char, sAllowed As String)
        If InStr(sAllowed, cKey) = 0 Then cKey = Chr(0)
    End Sub

    ''' <summary>Logs the reason, marks the application as exiting and ends the process.</summary>
    Public Sub AccVb_Terminate(sReason As String)
        LogMgr.LogMsg(Nothing, "Terminate: " & sReason, 1)
        m_eAppStatus = APPSTATUS.AS_Closing
        If AccVb_TerminateHandler IsNot Nothing Then
            AccVb_TerminateHandler(sReason)
        Else
            System.Environment.Exit(0)
        End If
    End Sub
#End Region

#Region "Text and conversion"
    ''' <summary>Control characters become visible escapes, so the result holds no TAB, CR or LF.</summary>
    Public Function AccVb_Escaping(s As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In If(s, "")
            Select Case c
                Case vbCr(0) : sb.Append("\r")
                Case vbLf(0) : sb.Append("\n")
                Case vbTab(0) : sb.Append("\t")
                Case Is < " "c : sb.Append("\x" & AscW(c).ToString("X2"))
                Case Else : sb.Append(c)
            End Select
        Next
        Return sb.ToString
    End Function

    Public Function AccVb_ToString(ex As Exception, bStackTrace As Boolean) As String
        If bStackTrace Then Return ex.ToString
        Return ex.GetType.Name & ": " & ex.Message
    End Function

    Public Function AccVb_GetCurrentStacktrace() As String
        Return System.Environment.StackTrace
    End Function

    Public Function AccVb_NormalizeLineEndingsToLf(s As String) As String
        Return Replace(Replace(s, vbCrLf, vbLf), vbCr, vbLf)
    End Function

    Public Function AccVb_String2Int32(s As String) As Integer
        Dim i As Integer
        Integer.TryParse(Trim(s), i)
        Return i
    End Function

    Public Function AccVb_String2Boolean(s As String) As Boolean
        Select Case LCase(Trim(s))
            Case "1", "true", "yes", "y", "on", "ja", "j" : Return True
        End Select
        Return False
    End Function

    ''' <summary>Two hex digits per character (its code and 255); the inverse of AccVb_Hex2aByte.</summary>
    Public Function AccVb_String2Hex(s As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In s
            sb.Append((AscW(c) And &HFF).ToString("X2"))
        Next
        Return sb.ToString
    End Function

    Public Function AccVb_Hex2aByte(s As String, bIgnoreCase As Boolean) As Byte()
        Dim aby(Len(s) \ 2 - 1) As Byte
        For i As Integer = 0 To aby.Length - 1
            If Not Byte.TryParse(s.Substring(2 * i, 2), Globalization.NumberStyles.HexNumber, Nothing, aby(i)) Then Return New Byte() {}
        Next
        Return aby
    End Function

    ''' <summary>Four numeric parts, e.g. "1.12" gives "1.12.0.0".</summary>
    Public Function AccVb_UniformVersion(s As String) As String
        Dim asPart() As String = Split(If(s, ""), ".")
        Dim aiPart(3) As Integer
        For i As Integer = 0 To Math.Min(3, asPart.Length - 1)
            aiPart(i) = AccVb_String2Int32(asPart(i))
        Next
        Return String.Join(".", aiPart)
    End Function

    Public Function AccVb_CheckVersion(sVersion As String, sMinVersion As String, eLevel As MSGLEVEL) As Boolean
        Return New Version(AccVb_UniformVersion(sVersion)) >= New Version(AccVb_UniformVersion(sMinVersion))
    End Function

    ''' <summary>
    ''' Recognises the login line "connect X to Y[ params]" + CRLF, where Y is the local endpoint or the
    ''' protocol name. X goes to sRemoteEndpoint, the params to sAcryt, and the line is removed from
    ''' sData.
    ''' </summary>
    Public Function AccVb_IsThisForMe(ByRef sData As String, ByRef sRemoteEndpoint As String, sLocalEndpoint As String,
                                      sRcpName As String, ByRef sAcryt As String) As Boolean
        Dim iEnd As Integer = sData.IndexOf(vbCrLf)
        If iEnd < 0 OrElse Not sData.StartsWith("connect ") Then Return False
        Dim sLine As String = sData.Substring(8, iEnd - 8)
        For Each sName As String In New String() {sLocalEndpoint, sRcpName}
            If Len(sName) = 0 Then Continue For
            Dim iTo As Integer = sLine.IndexOf(" to " & sName)
            If iTo < 0 Then Continue For
            Dim sRest As String = sLine.Substring(iTo + 4 + sName.Length)
            If sRest.Length > 0 AndAlso Not sRest.StartsWith(" ") Then Continue For
            sRemoteEndpoint = sLine.Substring(0, iTo)
            sAcryt = sRest.Trim
            sData = sData.Substring(iEnd + 2)
            Return True
        Next
        Return False
    End Function
#End Region

#Region "Files"
    Public Function AccVb_LoadStringFromFile(sFile As String, bDetectEncoding As Boolean) As String
        Try
            Return File.ReadAllText(sFile, Encoding.GetEncoding(1252))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function AccVb_AddBackslash(ByRef sPath As String) As String
        If Not sPath.EndsWith("\") Then sPath &= "\"
        Return sPath
    End Function

    Public Function AccVb_FileRead(sFile As String, b1 As Boolean, b2 As Boolean, b3 As Boolean, s As String) As Byte()
        Try
            Return File.ReadAllBytes(sFile)
        Catch ex As Exception
            LogMgr.LogMsg(Nothing, "AccVb_FileRead(" & sFile & "): " & ex.Message, 2)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>A row of the application's own language file, or the default text.</summary>
    Public Function MultiLang_Row(iId As Integer, sDefault As String) As String
        If m_mlApp Is Nothing Then
            m_mlApp = New cMultiLang(AccVb_BasePathLanguageFiles & AccVb_AppFamily & "." & m_sLanguage & ".lang", "", False)
        End If
        Return m_mlApp.GetRow(iId, sDefault)
    End Function

End Module
