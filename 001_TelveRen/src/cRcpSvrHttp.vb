Imports AccVbLib.AccVbLib

''' <summary>Protokoll-Server für HTTP. Zuständig für Verbindungen via TCP/IP </summary>
Partial Public Class cRcpSvrHttp
    Inherits cRcpBase

#Region "Shared (static) members"
#Region "Konstanten"

    Private Const cnstHttpSvrName = "RalvibexHttpSvr"    ' wird vom Server zurückgemeldet
    Private Const cnstHttpSvrVersion = "1.0.0.0"    ' wird vom Server zurückgemeldet
    Private Const cnstGet As String = "GET "
    Private Const cnstHttp As String = " HTTP/"

#End Region

#End Region


#Region "Instance members"

    Private m_sRootDir As String                ' hier bitte OHNE \ am Ende!
    Private m_sHttpVer As String                ' Versionsangabe, wird beim Öffnen mitgelesen
    Private m_iMyStatusIdx As Integer           ' idx in p_losStatus(), in dem der Client immer seinen aktuellen Status reintut

    Sub New(ByVal sHttpRootDir As String)
        Me.New()
        AccVb_AddBackslash(sHttpRootDir)
        m_sRootDir = sHttpRootDir
    End Sub

#End Region

#Region "Internal/Overrides"


#Region "Eigene Funktionen"

    ''' <summary>Schickt einen HTTP-Status an die Gegenstelle (klassischerweise 200 OK oder 404 Not Found).</summary>
    ''' <param name="sHttpStatus">Der zu sendende Text. Format: xxx Yyy. Beispiele: 200 OK, 404 Not Found</param>
    ''' <param name="bClose">Wenn True, wird der Socket danach geschlossen</param>
    Public Sub SendHttpStatus(ByRef sHttpStatus As String, Optional ByVal bClose As Boolean = False)
        LogMgr.LogMsg(Me, "cRcpSvrHttp: SendHttpStatus '" & sHttpStatus & "'", 15)
        p_losStatus(m_iMyStatusIdx) = "HTTP Status " & sHttpStatus
        TcpSend("HTTP/" & m_sHttpVer & " " & sHttpStatus & vbCrLf)
        TcpSend("Server: " & cnstHttpSvrName & "/" & cnstHttpSvrVersion & " (Windows)" & vbCrLf)
        If bClose = True Then
            TcpSend("Connection: close" & vbCrLf & vbCrLf)
            ' The close header and the empty line that ends the header go out before Dispose.
            ' Nothing more can be sent on this connection afterwards.
            Me.Dispose()
        Else
            TcpSend("Connection: Keep-Alive" & vbCrLf)
        End If
    End Sub

#End Region

#Region "cRcpBase"

    ''' <summary>Event-Handler für eingehende TCP-Daten</summary>
    ''' <param name="sData">Die eingehenden Daten</param>
    ''' <param name="bThisIsForMe">Wird mit True zurückgegeben, wenn die eingehenden Daten für dieses Protokoll bestimmt sind und von ihm angenommen wurden.
    ''' In diesem Modus (mehrere Protokolle werden vom Tcp-Modul identifiziert) Protokoll identifizieren lassen!</param>
    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        ' Static locals in an instance method live once per object, so each connection keeps its
        ' own flag. Once it is set, all later data skip identification.
        Static bIdentified As Boolean = False

        If bIdentified = True Then
            ' Without a line assembler, data arriving after identification are dropped.
            If m_oDefragLines Is Nothing Then Exit Sub
            m_oDefragLines.Analyse(sData)
            Exit Sub
        End If

        ' Collects TCP fragments until a complete "GET ... HTTP/x" line can be recognised.
        Static sbData As New Text.StringBuilder
        sbData.Append(sData)
        ' GetPathFromUrl returns Nothing until the request line is complete, and Len(Nothing) is
        ' 0.
        If Len(GetPathFromUrl(sbData.ToString)) Then
            bThisIsForMe = True
            bIdentified = True
            p_sRemoteHostName = TelveRen.HostTab.GetNameFromIpAddress(Tcp.RemoteIP)
            ' Feeds the collected text back in through the identified branch, so the first request
            ' line also reaches the line assembler. The ByRef flag passed here is a throwaway.
            EventhandlerTcpIncomingData(sbData.ToString, False) ' dann die letzte: die ist von derselben Verbindung, Annahme abgeschlossen!
            ' Must come after the re-feed, which has already taken its own copy of the buffer.
            sbData.Clear()
        End If
    End Sub

    ''' <summary>
    ''' (Protokoll-bzw.) Objekt löschen - bin fertig (oder cTcp will aufräumen) 
    ''' </summary>
    Private Sub EventhandlerDispose()
        AccVbLib.cObjectMgr.DisposeObj(Of AccVbLib.cDefragLines)(m_oDefragLines)
    End Sub

#End Region


#End Region

#Region "Protected/Privates"


#Region "m_oDefragLines"
    Private WithEvents m_oDefragLines As AccVbLib.cDefragLines

    ''' <summary>Mach was Sinnvolles mit einer Zeile</summary>
    ''' <param name="sLine">Die gesammelte Zeile</param>
    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
        Dim sPath As String
        Dim osPath() As String
        Dim sQuery As String

        ' The CR is appended because GetPathFromUrl only accepts a version that ends at a CR.
        sPath = GetPathFromUrl(sLine & vbCr)

        ' Evtl. ist das kein Kommando? Dann gleich wieder weg hier...
        If Len(sPath) = 0 Then Exit Sub

        ' Pfad berechnen
        osPath = Split(sPath, "?")    ' Pfad von Query abtrennen
        ' For "a.html?x=1&y=2" the path is "a.html" and the query is "x=1&y=2". Anything after a
        ' second "?" is ignored.
        sPath = osPath(0)
        If Len(sPath) = 0 Then Exit Sub

        ' URL fand ich gut! Query sichern
        sQuery = ""
        If osPath.Length > 1 Then sQuery = osPath(1)
        LogMgr.LogMsg(Me, "cRcpSvrHttp: navigating to '" & sPath & "'" & sQuery, 15)
        p_losStatus(m_iMyStatusIdx) = "navigating '" & sPath & "'" & sQuery

        ' Die Hauptarbeit bitte machen
        Dim bData() As Byte = Nothing
        Dim bDataIsHandled As Boolean = False
        ' A subscriber may supply the bytes itself, or set the handled flag and answer completely
        ' on its own. In that case nothing more is sent here.
        TcpMgr.TelveRen_AnnounceHttpRequest(Me, sPath, sQuery, bData, bDataIsHandled)
        If bDataIsHandled = True Then Exit Sub

        If bData Is Nothing Then
            ' hier habe ich wirklich nichts 

            If Len(m_sRootDir) = 0 Then
                ' eigentlich brauche ich jetzt mehr Infos...
                SendHttpStatus("423 Locked", True)
                Exit Sub
            End If

            ' Ist das ein Dateiname so vom Feinsten?
            sPath = Replace(sPath, "/", "\")
            ' This runs after "/" becomes "\" and after percent-decoding, so "../" and "%2e%2e/"
            ' are caught too. Drive-letter paths and UNC paths are rejected as well.
            If sPath.Contains("..\") _
            OrElse sPath.Contains(":\") _
            OrElse sPath.StartsWith("\\") _
            Then
                ' da will jemand irgendwas Böses? Vergiss es!
                SendHttpStatus("403 Forbidden", True)
                Exit Sub
            End If

            '#2.0.1a 18.03.2017: Bisher wurde die Datei aufgemacht, dann geprüft ob es ein Verzeichnis ist. Ist ja blöd...
            ' Sauberer ist es jetzt, die Datei aufzumachen, wenn wir wissen, dass es eine Datei ist!

            ' Ist der Pfad ein Verzeichnis?
            ' zuerst Pfadstruktur anlegen, wird sonst geschluckt!

            '#2.1.4b 28.02.2023 inkl. F81.0 #257 Exceptions melden wenn unbehebbar...
            Try
                '#2.0.2_1 12.09.2017 wenn d:\Tmp z.B. schon existiert, aber nicht offen für den Aufrufer (IIS Apppool usw.) kommt hier ein Ausnahmefehler - Try/Catch einbauen
                If Not System.IO.Directory.Exists(m_sRootDir) Then System.IO.Directory.CreateDirectory(m_sRootDir)
            Catch ex As Exception
                ' If the root folder cannot be created or accessed, the client gets a 403 and the
                ' connection is closed.
                SendHttpStatus("403 Forbidden", True)
                Exit Sub
            End Try

            ' now add rootdir
            sPath = m_sRootDir & sPath

            ' File.Exists is False for folders, so a folder name gets a 404.
            If Not System.IO.File.Exists(sPath) Then
                SendHttpStatus("404 Not Found", True)
                Exit Sub
            End If

            ' passen wir die Datei schon mal als Byteformat ein, das macht es einfacher!
            bData = AccVb_FileRead(sPath, False, True, False, "")
        End If
        '---------------------------------------------------------------

        ' Preloaded data, vorbereitet, absenden
        SendHttpStatus("200 OK")
        ' Content-Length is the length of bData, so bData must be set on every path that gets
        ' here.
        TcpSend("Content-Length: " & bData.Length & vbCrLf)
        TcpSend("Content-Language: de" & vbCrLf)
        ' The extension comes from the request path or the full file path. Unknown or missing
        ' extensions default to text/html.
        Dim sExtension As String = LCase(IO.Path.GetExtension(sPath))
        Select Case sExtension
            Case ".jpg", ".jpeg", ".jpe"
                TcpSend("Content-Type: image/jpeg" & vbCrLf)
            Case ".bmp"
                TcpSend("Content-Type: image/bmp" & vbCrLf)
            Case ".gif"
                TcpSend("Content-Type: image/gif" & vbCrLf)
            Case ".png"
                TcpSend("Content-Type: image/png" & vbCrLf)
            Case Else
                TcpSend("Content-Type: text/html" & vbCrLf)
        End Select
        ' The empty line ends the header. The body must follow it.
        TcpSend(vbCrLf)
        TcpSend(bData)
        LogMgr.LogMsg(Me, "cRcpSvrHttp: data sent!", 15)
    End Sub


#End Region

#Region "Local functions"

    ''' <summary>Extrahiert was verwendbares aus einem String, der irgendeine Art von HTTP-Befehl enthält</summary>
    ''' <param name="sData">Enthält die Http-Anforderung</param>
    ''' <returns>Der gefundene Pfad oder "" wenn nicht vollständig oder keiner gefunden</returns>
    Private Function GetPathFromUrl(ByRef sData As String) As String
        Dim iOfsStart As Integer
        Dim iOfsEnd As Integer
        Dim iOfsHTTP As Integer
        Dim iLen As Integer
        Dim sTmp As String

        ' InStr is 1-based, and the request must start with "GET " at position 1.
        iOfsStart = InStr(sData, cnstGet)
        If iOfsStart <> 1 Then Exit Function
        iOfsHTTP = InStr(iOfsStart, sData, cnstHttp)
        If iOfsHTTP <= iOfsStart Then Exit Function
        iOfsEnd = InStr(iOfsHTTP, sData, vbCr)
        If iOfsEnd <= iOfsHTTP Then Exit Function
        ' Example "GET /a.html HTTP/1.1"+CR: iOfsHTTP=12, the CR is at 21, so iLen=21-12-6=3 and
        ' the version is "1.1". Only versions 2 to 5 characters long pass.
        iLen = iOfsEnd - iOfsHTTP - Len(cnstHttp)  ' leg mal vorsichtshalber > 1 fest, könnte z.B 1.0, mehr nicht...
        If iLen <= 1 Or iLen >= 6 Then Exit Function
        ' Side effect: SendHttpStatus echoes this version in its status line.
        m_sHttpVer = sData.Substring(iOfsHTTP + Len(cnstHttp) - 1, iLen)
        ' Drops the leading "/": in the same example iLen=12-1-4-1=6 and the path is "a.html".
        ' "GET / HTTP/1.1" yields "", which becomes "index.html".
        iLen = iOfsHTTP - iOfsStart - Len(cnstGet) - 1
        sTmp = sData.Substring(iOfsStart + Len(cnstGet), iLen)
        ' A CR or LF inside the path means the match spans lines, so it is rejected.
        If InStr(sTmp, vbCr) = 0 And InStr(sTmp, vbLf) = 0 Then
            ' ist noch keine Zeile (CrLf) drin - wieder weg...
            sTmp = Uri.UnescapeDataString(sTmp)
            If Len(sTmp) = 0 Then sTmp = "index.html"
            GetPathFromUrl = sTmp
        End If
    End Function

#End Region


#End Region

End Class
