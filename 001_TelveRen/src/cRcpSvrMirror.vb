Imports AccVbLib.AccVbLib

''' <summary>Spiegelserverprotokoll.</summary>
Public Class cRcpSvrMirror
    Inherits cRcpBase

#Region "Shared (static) members"
#Region "Konstanten"

    Private Const cnstLocalEndpoint = "Mirror"      ' hier immer so sein lassen!
    Private Const cnstRcpName = "Mirror"      ' hier immer so sein lassen!

#End Region

#End Region


#Region "Instance members"

    Private m_iMyStatusIdx As Integer                   ' idx in p_losStatus(), in dem der Client immer seinen aktuellen Status reintut
    Private m_i64Bytes As Long                            ' wieviele Bytes habe ich schon gemirrort?

    Public Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpError, AddressOf EventhandlerTcpError
    End Sub


#End Region

#Region "Internal/Overrides"

#Region "cRcpBase"

    ''' <summary>Event-Handler für eingehende TCP-Daten</summary>
    ''' <param name="sData">Die eingehenden Daten</param>
    ''' <param name="bThisIsForMe">Wird mit True zurückgegeben, wenn die eingehenden Daten für dieses Protokoll bestimmt sind und von ihm angenommen wurden.
    ''' In diesem Modus (mehrere Protokolle werden vom Tcp-Modul identifiziert) Protokoll identifizieren lassen!</param>
    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        ' Kept per object, so each connection identifies itself only once.
        Static bTcpIdentified As Boolean = False

        If Not bTcpIdentified Then
            ' Fragments pile up here until the identification check accepts the whole text.
            Static sCache As String = ""
            ' Ich brauche eine vollständige Zeile, um zu sehen, ob das eins für mich ist
            sCache &= sData
            bTcpIdentified = AccVb_IsThisForMe(sCache, p_sRemoteRcpEndpoint, p_sLocalRcpEndpoint, p_sLocalRcpEndpoint, "")
            If bTcpIdentified Then
                ' fein, das ist für mich
                bThisIsForMe = True
                ' The confirmation goes out before any echoing. If it fails, the flag stays set,
                ' the error is reported, and later data are still echoed.
                If TcpSend("connect OK" & vbCrLf) Then
                    p_losStatus(m_iMyStatusIdx) = "OK"
                    TcpDisableLogging()
                    ' Re-fed text takes the identified path, so the collected text is echoed as
                    ' well.
                    EventhandlerTcpIncomingData(sCache, False)
                    sCache = ""
                Else
                    ErrorHandler("", f_ml.GetRow(98, "Konnte keine Protokolbestätigung schicken"))
                End If
            End If
            Exit Sub
        End If

        AnalyseData(sData)
    End Sub

    Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
        bProcessed = True
        ErrorHandler(sModule, sMsg)
    End Sub


#End Region

#End Region

#Region "Protected/Privates"

    Private Sub AnalyseData(ByVal sData As String)
        ' Empty input sends nothing and leaves the counter unchanged.
        If Len(sData) = 0 Then Exit Sub
        If TcpSend(sData) Then
            ' Alles fein, einbuchen, aber nicht anzeigen...
            m_i64Bytes += Len(sData)
            p_losStatus(m_iMyStatusIdx) = "OK - " & m_i64Bytes & " bytes mirrored!"
        Else
            p_losStatus(m_iMyStatusIdx) = "Error - could not send data via TCP!"
        End If
    End Sub

    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
        If Len(sModule) Then sModule &= ": "
        p_losStatus(m_iMyStatusIdx) = "Error: " & sModule & sMsg

        ' The remote endpoint is added only to the message box text. The status line above gets
        ' the message without it.
        sMsg &= f_ml.GetRow(97, ", Gegenstelle: ") & RemoteRcpEndpointDescription
        AccVb_Msg(Me, MSGLEVEL.Err, f_ml.GetRow(99, "Protokoll-Modul") & " " & p_sLocalRcpEndpoint, sModule & sMsg, "", Nothing, "", "RcpErrSvrMirror", MSG_ACCEPTSTAT.OK, True, True)
    End Sub

#End Region

End Class
