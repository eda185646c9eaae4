Imports AccVbLib

''' <summary>
''' Base form of a BQA client program. With the command-line keys ebuesipa (EBÜS address),
''' bqarcpport, rcppwd, bqaidx and eitpport it connects to the EBÜS control system over BQA_RCP,
''' whose remote commands it raises as evBqaClntUrl and to which SendStatus reports, and over
''' EITP2, through which SendImg sends images as source so / image source bq.
''' </summary>
Public Class cMainBqaClnt
    Inherits AccVbForm

    Public Event evTerminate()
    Public Event evBqaClntUrl(sUrl As String)
    Public Event evEitpImgSent(sSo As String, sBq As String, sTc As String, eType As VIDEOWINTYP)

    Private WithEvents m_oBqa As cRcpClntBqa
    Private WithEvents m_oEitp As EitpImageClient
    Private ReadOnly m_sSo As String = AccVb_CmdLineArgs.GetValue("so", "")
    Private ReadOnly m_sBq As String = AccVb_CmdLineArgs.GetValue("bq", "")

    ''' <summary>For the designer.</summary>
    Public Sub New()
    End Sub

    ''' <summary>The end of the session (e.g. logout or a lost BQA_RCP link) is raised as evTerminate.</summary>
    Public Sub New(oApp As cAppBqaClient)
        AccVb_TerminateHandler = AddressOf Terminate
        Dim sIpa As String = AccVb_CmdLineArgs.GetValue("ebuesipa", "")
        If Len(sIpa) = 0 Then Return
        Dim sBqaIdx As String = AccVb_CmdLineArgs.GetValue("bqaidx", "1")
        m_oBqa = New cRcpClntBqa(AccVb_AppComponent, Environment.MachineName)
        m_oBqa.Connect(sIpa, AccVb_CmdLineArgs.GetValue("bqarcpport", ""), AccVb_CmdLineArgs.GetValue("rcppwd", ""), sBqaIdx)
        m_oEitp = New EitpImageClient
        m_oEitp.Connect(sIpa, AccVb_CmdLineArgs.GetValue("eitpport", ""), sBqaIdx)
    End Sub

    Private Sub Terminate(sReason As String)
        RaiseEvent evTerminate()
    End Sub

    ''' <summary>Sends a status text to EBÜS as a status event over BQA_RCP.</summary>
    Public Sub SendStatus(sStatus As String)
        If m_oBqa IsNot Nothing Then m_oBqa.RcpSendEvent("status", 1, sStatus)
    End Sub

    ''' <summary>Sends an image over EITP2; bSuccess tells whether it went out.</summary>
    Public Sub SendImg(sTc As String, iWidth As Integer, iHeight As Integer, eType As VIDEOWINTYP, abImg() As Byte, ByRef bSuccess As Boolean)
        bSuccess = m_oEitp IsNot Nothing AndAlso m_oEitp.SendImg(m_sSo, m_sBq, sTc, iWidth, iHeight, eType, abImg)
    End Sub

    Private Sub m_oBqa_evBqaClntUrl(lIdx As Integer, sUrl As String) Handles m_oBqa.evBqaClntUrl
        RaiseEvent evBqaClntUrl(sUrl)
    End Sub

    Private Sub m_oEitp_evImgSent(sSo As String, sBq As String, sTc As String, eType As VIDEOWINTYP) Handles m_oEitp.evImgSent
        RaiseEvent evEitpImgSent(sSo, sBq, sTc, eType)
    End Sub
End Class
