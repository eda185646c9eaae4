Option Strict On : Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Resolves a host name to one address of the requested family. Every request ends in exactly one
''' evGetIpaResult, either raised inside GetIpa or later on the GUI thread, unless the GUI control
''' is gone by then.
''' </summary>
Public Class cDnsAsync
  Inherits AccVbLib.cAccVbClass

  ''' <summary>
  ''' Shared by all instances, so request indices are unique across the process. It is only
  ''' incremented in GetIpa, on the caller's thread.
  ''' </summary>
  Private Shared sh_i64RequestCnt As Long = 0
  Private m_oGui As System.Windows.Forms.Control
  Private m_sModule As String

  Public Sub New(ByVal oGui As System.Windows.Forms.Control, ByVal sModule As String)
    m_oGui = oGui
    m_sModule = sModule
  End Sub

  Public Event evGetIpaResult(ByVal sender As Object, ByVal dnsdata As cDnsAsyncData)
  ''' <summary>
  ''' A return of 0 means the event was already raised before returning, so subscribe before
  ''' calling. A nonzero value equals m_i64RequestIdx of the later event.
  ''' </summary>
  Public Function GetIpa(ByRef sHostNameOrAddress As String, Optional ByVal adrfam As Sockets.AddressFamily = AddressFamily.InterNetwork) As Long
    ' Start request for getting IP address. Result is returned asynchronously
    ' via event evGetIpaResult in thread context of calling GUI. Because of asynchronous
    ' method, this routine returns immediately. The corresponding callback call
    ' is reported by unique call index value. Return 0 if the result was already
    ' reported immediately via the event.
    Dim sError As String
    Dim ipa As IPAddress
    Dim bIsIpa As Boolean
    Dim hwindHandle As IntPtr
    Dim dnsdata As New cDnsAsyncData(sHostNameOrAddress, adrfam)

    If Len(sHostNameOrAddress) = 0 Then
      dnsdata.m_sError = "cDnsAsync.GetIpa for '" & m_sModule & "': No hostname or address specified"
      ' immediate result
      RaiseEvent evGetIpaResult(Me, dnsdata)
      Return 0
    End If

    ipa = Nothing
    ' A literal address is returned as parsed, with no DNS query and no check against adrfam.
    bIsIpa = IPAddress.TryParse(sHostNameOrAddress, ipa)
    If bIsIpa = True Then
      dnsdata.m_ipa = ipa

      ' immediate result
      RaiseEvent evGetIpaResult(Me, dnsdata)
      Return 0
    End If

    If m_oGui Is Nothing Then
      dnsdata.m_sError = "cDnsAsync.GetIpa for '" & m_sModule & "': GUI-control reference is Nothing - no callback calls can be received in thread context of GUI"

      'immediate result
      RaiseEvent evGetIpaResult(Me, dnsdata)
      Return 0
    End If

    If m_oGui.IsDisposed = True Then
      dnsdata.m_sError = "cDnsAsync.GetIpa for " & m_sModule & ": GUI-control was disposed - no callback calls can be received in thread context of GUI"
      'immediate result
      RaiseEvent evGetIpaResult(Me, dnsdata)
      Return 0
    End If

    ' Reading Handle creates the handle if it does not exist yet, so the check below only fails if
    ' creation did not succeed.
    hwindHandle = m_oGui.Handle
    If m_oGui.IsHandleCreated = False Then
      dnsdata.m_sError = "cDnsAsync.GetIpa for '" & m_sModule & "': GUI-control has no handle - no callback calls can be received in thread context of GUI"
      ' immediate result
      RaiseEvent evGetIpaResult(Me, dnsdata)
      Return 0
    End If

    ' Only asynchronous requests get an index. Immediate results keep 0.
    sh_i64RequestCnt = sh_i64RequestCnt + 1
    dnsdata.m_i64RequestIdx = sh_i64RequestCnt
    System.Net.Dns.BeginGetHostAddresses(sHostNameOrAddress, AddressOf GetHostAddressesCallback, dnsdata)
    Return dnsdata.m_i64RequestIdx
  End Function
  Private Delegate Sub delegateGetHostAddress(ByVal dnsdata As cDnsAsyncData)
  Public Class cDnsAsyncData
    Public m_sHostNameOrAddress As String
    Public m_adrfam As AddressFamily
    Public m_ipa As IPAddress = Nothing
    Public m_sError As String = Nothing
    Public m_sWarning As String = Nothing
    Public m_i64RequestIdx As Long = 0
    Public Sub New(ByVal sHostNameOrAddress As String, Optional ByVal adrfam As Sockets.AddressFamily = AddressFamily.InterNetwork)
      m_sHostNameOrAddress = sHostNameOrAddress
      m_adrfam = adrfam
    End Sub
  End Class
  Private Sub GetHostAddressesCallback(ByVal ar As IAsyncResult)
    ' This method runs in context of the internal thread of
    ' the net framework. posting back the result using BeginInvoke
    ' to the main thread.
    Dim bEntryFound As Boolean
    Dim bSeveralAddressesAvailable As Boolean
    Dim ipa As IPAddress
    Dim dnsdata As cDnsAsyncData
    Dim sListOfAddresses As New StringBuilder
    Dim ipaReturned As IPAddress
    ' AsyncState is the dnsdata passed to BeginGetHostAddresses. Anything else is dropped without
    ' an event.
    dnsdata = TryCast(ar.AsyncState, cDnsAsyncData)
    If dnsdata Is Nothing Then Return
    bEntryFound = False
    bSeveralAddressesAvailable = False
    ipaReturned = Nothing
    Try
      Dim aheHostAddresses() As System.Net.IPAddress = System.Net.Dns.EndGetHostAddresses(ar)
      For Each ipa In aheHostAddresses
        If ipa.AddressFamily = dnsdata.m_adrfam Then
          If bEntryFound = True Then
            bSeveralAddressesAvailable = True
            sListOfAddresses.Append(";")
          Else
            bEntryFound = True
            ipaReturned = ipa
          End If
          sListOfAddresses.Append(ipa.ToString)
        End If
      Next
    Catch ex As Exception
      dnsdata.m_sError = "cDnsAsync.GetHostAddressesCallback for '" & m_sModule & "': Invalid hostname or IP address '" & dnsdata.m_sHostNameOrAddress & "': " & ex.ToString
    End Try

    If bEntryFound = False AndAlso dnsdata.m_sError Is Nothing Then ' a failed lookup keeps its own cause
      dnsdata.m_sError = "cDnsAsync.GetHostAddressesCallback for '" & m_sModule & "': No suitable " & dnsdata.m_adrfam.ToString & " address entry found in DNS for hostname '" & dnsdata.m_sHostNameOrAddress & "'"
    Else
      If bSeveralAddressesAvailable = True Then
        dnsdata.m_sWarning = "cDnsAsync.GetHostAddressesCallback for '" & m_sModule & "': Multiple " & dnsdata.m_adrfam.ToString & " addresses available for hostname '" & dnsdata.m_sHostNameOrAddress & "': " & sListOfAddresses.ToString & " - we are using the first one!"
      End If
    End If
    ' m_ipa stays Nothing whenever an error is set.
    If dnsdata.m_sError Is Nothing Then
      dnsdata.m_ipa = ipaReturned
    End If
    ' call the result handler in the thread of GUI control
    If m_oGui Is Nothing Then Return
    If m_oGui.IsDisposed = True Then Return
    If m_oGui.IsHandleCreated = False Then Return
    ' caller might use Invoke instead of BeginInvoke if the caller needs the result inside the calling state
    m_oGui.BeginInvoke(New delegateGetHostAddress(AddressOf GetHostAddressResultHandler), dnsdata)
  End Sub
  ''' <summary>
  ''' Runs on the GUI thread. m_ipa is set whenever m_sError is empty, so the ToString below has a
  ''' value.
  ''' </summary>
  Private Sub GetHostAddressResultHandler(ByVal dnsdata As cDnsAsyncData)

    If Len(dnsdata.m_sError) <> 0 Then
      AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "DNS hostname '" & dnsdata.m_sHostNameOrAddress & "' could not be resolved to " & dnsdata.m_adrfam.ToString & ": " & dnsdata.m_sError, AccVbLib.cLogMgr.E_EVENTTYPE.CRITICAL_ERROR)
    Else
      If Len(dnsdata.m_sWarning) <> 0 Then
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "DNS hostname '" & dnsdata.m_sHostNameOrAddress & "' has caused a warning message: " & dnsdata.m_sWarning, AccVbLib.cLogMgr.E_EVENTTYPE.WARNING)
      End If
      AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "DNS hostname '" & dnsdata.m_sHostNameOrAddress & "' resolved to " & dnsdata.m_adrfam.ToString & " address " & dnsdata.m_ipa.ToString, AccVbLib.cLogMgr.E_EVENTTYPE.INFO)
    End If
    ' no error expected here, but forward this to the app...
    RaiseEvent evGetIpaResult(Me, dnsdata)
  End Sub

End Class
