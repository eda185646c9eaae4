' Part of the AccVbLib stand-in: the log. Every entry is kept in memory and appended to
' <program folder>/<program name>.log.
Imports System.IO

Public Enum eLogEntryType
    WARNING = 2
    [ERROR] = 3
    DEBUG_DETAIL_NETWD = 15
End Enum

Public Class cLogMgr
    Public Enum LOG_ENTRY_TYPE
        ET_ProgrammingError = 3
        ET_OutboundSmallControl = 13
        ET_OutboundInPacketData = 15
        ET_AesDecodingStatus = 16
    End Enum

    Public Enum E_EVENTTYPE
        INFO = 1
        WARNING = 2
        CRITICAL_ERROR = 3
    End Enum

    Private ReadOnly m_lsEntries As New List(Of String)

    ''' <summary>Raised with each new entry, on the thread that logged it.</summary>
    Public Event evNewEntry(sEntry As String)

    Public Property FileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                      Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) & ".log")

    Public Sub LogMsg(oSender As Object, sMsg As String, Optional eLogLevel As Integer = 1)
        Dim sEntry As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & eLogLevel & vbTab &
                               If(oSender Is Nothing, "-", oSender.GetType.Name) & vbTab & sMsg
        SyncLock m_lsEntries
            m_lsEntries.Add(sEntry)
            Try
                File.AppendAllText(FileName, sEntry & vbLf)
            Catch ex As Exception
            End Try
        End SyncLock
        RaiseEvent evNewEntry(sEntry)
    End Sub

    Public Function GetEntries() As String()
        SyncLock m_lsEntries
            Return m_lsEntries.ToArray
        End SyncLock
    End Function

    Public Function IsLogEntryTypeEnabled(e As LOG_ENTRY_TYPE) As Boolean
        Return e <> LOG_ENTRY_TYPE.ET_AesDecodingStatus
    End Function
End Class
