''' <summary>
''' A protocol module that works on one TCP socket of TcpMgr (cRcpBase implements it).
''' </summary>
Public Interface IRcp
    Inherits IDisposable

    ''' <summary>Ties the module to the socket, whose events it then receives.</summary>
    Sub Init(oTCP As ctlTcpRcp)
    ReadOnly Property TCP As ctlTcpRcp
    ReadOnly Property Protocol As String
    ''' <summary>False lets Dispose drop the socket without closing it.</summary>
    WriteOnly Property DisconnectTcpAtDispose As Boolean
End Interface

''' <summary>
''' Offers the socket of an accepted connection to the candidate protocol modules. Each candidate sees
''' the received data; the one that recognises its protocol registers itself for the socket and the
''' others are disposed without closing it.
''' </summary>
Public Class cRcpDispatcher
    Private ReadOnly m_lstRcp As List(Of IRcp)

    Public Sub New(oTcp As ctlTcpRcp, lstRcp As List(Of IRcp))
        m_lstRcp = lstRcp
        For Each oRcp As IRcp In lstRcp
            oRcp.Init(oTcp)
        Next
    End Sub

    ''' <summary>Disposes every candidate but the winner (Nothing: all of them), leaving the socket open.</summary>
    Public Sub Dispose(oWinner As IRcp)
        For Each oRcp As IRcp In m_lstRcp
            If oRcp IsNot oWinner Then
                oRcp.DisconnectTcpAtDispose = False
                oRcp.Dispose()
            End If
        Next
        m_lstRcp.Clear()
    End Sub
End Class
