' Shows the DNS host name for an IP address in a label, resolving it in the background through a
' reverse lookup with Dns.BeginGetHostEntry. Each SetIpAddress call takes fresh numbers from a
' per-control call counter and tags its immediate status and its pending lookup with them. The
' framework callback posts its result back to the GUI thread with BeginInvoke. ResultHandler
' applies a result only if its number is higher than the last one applied, so a lookup that
' finishes after a newer request is dropped. Only applied results recolour the label, store the
' address in its Tag and raise evDnsHostNameResult.
Option Strict On : Option Explicit On
Imports System.Net

Public Class ctlDnsHostName
  Public Enum GETHOSTNAMESTAT
    HNS_Idle
    HNS_Busy
    HNS_HostNameValid
    HNS_InvalidIpAddress
    HNS_UnknownHost
    HNS_AnErrorOccured
    HNS_Undefined
    HNS_NoAddressSpecified
    HNS_ZeroAddress
    HNS_LocalHost
    HNS_LocalBroadcast
  End Enum
  ''' <summary>
  ''' Carries the requested address text and its call number through the lookup as its AsyncState,
  ''' so the callback can report which request it answers.
  ''' </summary>
  Private Class MyAsyncCallData
    Private m_sIpa As String
    Private m_i64CallIdx As Long
    Public Sub New(ByVal sIpa As String, ByVal i64CallIdx As Long)
      m_sIpa = sIpa
      m_i64CallIdx = i64CallIdx
    End Sub
    Public Function GetCallIdx() As Long
      Return m_i64CallIdx
    End Function
    Public Function GetRequestedIpa() As String
      Return m_sIpa
    End Function
  End Class
  Private m_ipa As System.Net.IPAddress
  Private m_i64CallCtr As Long = 0 ' call counter is only used within the GUI context - no multithreading expected there.
  Private m_eStatus As GETHOSTNAMESTAT = GETHOSTNAMESTAT.HNS_Idle
  Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String)
  ''' <summary>
  ''' The address is stored even without a window handle, and the HandleCreated handler replays it
  ''' later; without a handle BeginInvoke could not deliver the result.
  ''' </summary>
  Public Function SetIpAddress(ByVal ipa As System.Net.IPAddress) As Boolean
    m_ipa = ipa
    If Me.IsHandleCreated = False Then Return False
    If ipa Is Nothing Then
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler("-", "No IP address specified", m_i64CallCtr, GETHOSTNAMESTAT.HNS_NoAddressSpecified)
      Return False
    End If
    ' Special addresses are matched by their text against the named constants and reported at once
    ' with a fixed label text, without a lookup.
    If ipa.ToString = cnstIpV4AddressAny Then
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler(ipa.ToString, "any", m_i64CallCtr, GETHOSTNAMESTAT.HNS_ZeroAddress)
      Return False
    End If
    If ipa.ToString = cnstIpV4AddressLocalHost Then
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler(ipa.ToString, "localhost", m_i64CallCtr, GETHOSTNAMESTAT.HNS_LocalHost)
      Return False
    End If
    If ipa.ToString = cnstIpV4AddressLimitedBroadcast Then
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler(ipa.ToString, "broadcast", m_i64CallCtr, GETHOSTNAMESTAT.HNS_LocalBroadcast)
      Return False
    End If
    ' Two numbers are taken: the first for the "searching..." status, the second for the lookup.
    ' With a counter at 4, the busy status gets 5 and the lookup 6; a later call would take 7 and
    ' 8 and make result 6 stale.
    m_i64CallCtr = m_i64CallCtr + 1
    Me.ResultHandler(ipa.ToString, "searching...", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Busy)
    m_i64CallCtr = m_i64CallCtr + 1
    Try
      ' call back when ready!
      System.Net.Dns.BeginGetHostEntry(ipa, AddressOf GetHostEntryCallback, New MyAsyncCallData(ipa.ToString, m_i64CallCtr))
      Return True
    Catch ex As Exception
      ' Uses the number reserved for the lookup, because no callback will arrive for it.
      Me.ResultHandler(ipa.ToString, "Exception in SetIpAddress(IPAddress): " & ex.ToString, m_i64CallCtr, GETHOSTNAMESTAT.HNS_AnErrorOccured)
    End Try
    Return False
  End Function
  Public Function SetIpAddress(ByRef sIpa As String) As Boolean
    ' An empty string clears the display to idle and counts as success.
    If Len(sIpa) = 0 Then
      ' this not an error but shows the program is idle...
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler(sIpa, "", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Idle)
      Return True ' no error 
    End If
    Try
      ' The initial value is only a placeholder that TryParse overwrites.
      Dim ipa As New System.Net.IPAddress(0)
      If System.Net.IPAddress.TryParse(sIpa, ipa) Then
        Return Me.SetIpAddress(ipa)
      Else
        ' invalid ip address
        m_i64CallCtr = m_i64CallCtr + 1
        Me.ResultHandler(sIpa, "invalid ip address", m_i64CallCtr, GETHOSTNAMESTAT.HNS_InvalidIpAddress)
        Return False
      End If
    Catch ex As Exception
      m_i64CallCtr = m_i64CallCtr + 1
      Me.ResultHandler(sIpa, "Exception in SetIpAddress(String): " & ex.ToString, m_i64CallCtr, GETHOSTNAMESTAT.HNS_AnErrorOccured)
    End Try
    Return False
  End Function
  Public Function GetHostName() As String
    Return Me.labDnsHostName.Text
  End Function
  Public Function GetHostNameStatus() As GETHOSTNAMESTAT
    Return m_eStatus
  End Function
  Public ReadOnly Property IPAddress() As System.Net.IPAddress
    Get
      Return m_ipa
    End Get
  End Property
  Private Delegate Sub delegateNewResult(ByRef sIpa As String, ByRef sHostName As String, ByVal i64ResultIdx As Long, ByVal stat As GETHOSTNAMESTAT)
  Private Sub labDnsHostName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles labDnsHostName.Click

    Dim sLocalization As String
    Dim sFullInfo As String
    ' some information about what this controls is doing...
    sLocalization = "Hostname from DNS"
    If labDnsHostName.Tag IsNot Nothing Then
      sLocalization &= " for " & labDnsHostName.Tag.ToString
    End If
    ' Substring(4) drops the four-character HNS_ prefix that every enum name has.
    sFullInfo = sLocalization & ": " & labDnsHostName.Text & vbCrLf & "Status of DNS query: " & Me.m_eStatus.ToString.Substring(4) ' skip the HNS_ prefix
    AccVbLib.AccVbLib.AccVb_TextDisplay(sFullInfo, sLocalization, 10, -36, 500, 100, True, 0D)
  End Sub
  Private Sub ctlDnsHostName_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
    If m_ipa Is Nothing Then Return
    Me.SetIpAddress(m_ipa)
  End Sub
  ''' <summary>
  ''' Runs on a framework thread, so it must not touch the label; it only collects the text and
  ''' status for ResultHandler.
  ''' </summary>
  Private Sub GetHostEntryCallback(ByVal ar As IAsyncResult)
    ' this method is running in the callback thread in context of the NET-framework
    ' For Gui-calls, we will callback via BeginInvoke()
    Dim sHostName As String
    Dim sRequestedHostNameOrIpa As String
    Dim i64ResultIdx As Long
    Dim stat As GETHOSTNAMESTAT = GETHOSTNAMESTAT.HNS_Undefined
    sRequestedHostNameOrIpa = "undefined"
    ' Stays 0 if AsyncState cannot be read, and ResultHandler discards results numbered 0.
    i64ResultIdx = 0
    Try
      Dim oCallData As MyAsyncCallData = CType(ar.AsyncState, MyAsyncCallData)
      sRequestedHostNameOrIpa = oCallData.GetRequestedIpa
      i64ResultIdx = oCallData.GetCallIdx
      sHostName = System.Net.Dns.EndGetHostEntry(ar).HostName
      stat = GETHOSTNAMESTAT.HNS_HostNameValid
    Catch socketExceptionErr As System.Net.Sockets.SocketException
      ' Error code 11001 is treated as an unknown host rather than as a failure.
      If socketExceptionErr.ErrorCode = 11001 Then
        sHostName = "unknown host"
        stat = GETHOSTNAMESTAT.HNS_UnknownHost
      Else
        Dim sEx As String
        sEx = socketExceptionErr.ToString
        ' Line breaks and tabs are flattened so the exception text fits on the single-line label.
        sEx = Replace(sEx, vbCr, " ")
        sEx = Replace(sEx, vbLf, " ")
        sEx = Replace(sEx, vbTab, " ")
        sHostName = "SocketException " & socketExceptionErr.ErrorCode.ToString & " in GetHostEntryCallback: " & sEx
        stat = GETHOSTNAMESTAT.HNS_AnErrorOccured
      End If
    Catch ex As Exception
      Dim sEx As String
      sEx = ex.ToString
      sEx = Replace(sEx, vbCr, " ")
      sEx = Replace(sEx, vbLf, " ")
      sEx = Replace(sEx, vbTab, " ")
      sHostName = "Exception in GetHostEntryCallback: " & sEx
      stat = GETHOSTNAMESTAT.HNS_AnErrorOccured
    End Try
    ' Without a handle the result is dropped, since BeginInvoke needs one.
    If Me.IsHandleCreated Then
      ' BeginInvoke() runs this code in the context of the GUI thread
      Me.BeginInvoke(New delegateNewResult(AddressOf ResultHandler), sRequestedHostNameOrIpa, sHostName, i64ResultIdx, stat)
    End If
  End Sub
  ''' <summary>
  ''' Runs only on the GUI thread, both from direct calls and through BeginInvoke, which keeps the
  ''' ordering check free of races.
  ''' </summary>
  Private Sub ResultHandler(ByRef sIpa As String, ByRef sHostName As String, ByVal i64ResultIdx As Long, ByVal status As GETHOSTNAMESTAT)
    ' ignore invalid result indices (0)
    ' Do not accept old events which arrived out of order
    ' this only works if only one thread is modifying data in this instance - this routine is runing always in the context of the GUI-thread, so okay.
    If i64ResultIdx = 0 Then Return
    ' A Static local in an instance method is kept per control instance, so each control tracks
    ' its own last applied number.
    Static i64LastCallIdx As Long = 0
    ' Equal or lower numbers belong to superseded requests; for example, after status 7 is
    ' applied, a late lookup result 6 is ignored here.
    If i64ResultIdx <= i64LastCallIdx Then Return
    i64LastCallIdx = i64ResultIdx
    m_eStatus = status

    Select Case m_eStatus
      Case GETHOSTNAMESTAT.HNS_HostNameValid
        labDnsHostName.BackColor = Color.Lime
      Case GETHOSTNAMESTAT.HNS_Busy
        labDnsHostName.BackColor = Color.Yellow
      Case GETHOSTNAMESTAT.HNS_Idle
        labDnsHostName.BackColor = Color.Gray
      Case GETHOSTNAMESTAT.HNS_ZeroAddress, GETHOSTNAMESTAT.HNS_LocalHost, GETHOSTNAMESTAT.HNS_LocalBroadcast
        labDnsHostName.BackColor = SystemColors.Info
      Case GETHOSTNAMESTAT.HNS_UnknownHost
        labDnsHostName.BackColor = Color.White
      Case GETHOSTNAMESTAT.HNS_Undefined
        labDnsHostName.BackColor = Color.BlueViolet
      ' Covers an invalid address, an unspecified address and errors.
      Case Else
        labDnsHostName.BackColor = Color.LightSalmon
        ' should only happen for exception errors
    End Select
    labDnsHostName.Text = sHostName
    ' The Tag keeps the address text so the click handler can name it in the info window's title.
    labDnsHostName.Tag = sIpa
    RaiseEvent evDnsHostNameResult(Me, m_eStatus, sIpa, sHostName)
  End Sub
End Class
