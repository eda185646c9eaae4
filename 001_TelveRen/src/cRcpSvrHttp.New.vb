''' <summary>The part of the HTTP protocol server that creates it and attaches its handlers.</summary>
Partial Public Class cRcpSvrHttp
    Private Const cnstLocalEndpoint As String = "HTTP"
    Private Const cnstRcpName As String = "HTTP"

    Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
        m_oDefragLines = New AccVbLib.cDefragLines
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evDispose, AddressOf EventhandlerDispose
    End Sub
End Class
