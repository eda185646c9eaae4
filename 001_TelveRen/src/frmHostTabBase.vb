''' <summary>
''' Keeps a host table, which is a list of rows holding host name, IP address, comma-separated
''' service tokens, password and TCP port, and stores it to a file either encrypted or plain. Check
''' reads the service definitions once, saves the caller's parameters and starts
''' CheckHostTabStateMachine. That state machine loads and checks the table, picks this PC's IP
''' address, makes sure this PC has a row with its service tokens, and shows the form when something
''' needs fixing; Timer1 steps it from state to state, and evHostTabReady marks the end. The lookup
''' methods and the control handlers all share p_oHosts: each edit is written straight to the file
''' by StoreHostTab, which then rebuilds the list box through UpdateDisplay.
''' m_bDisableGuiEventHandler stops the handlers from writing back while the form fills its own
''' controls, and empty port or password cells fall back to evGetLocalPort and evGetLocalPwd.
''' </summary>
Public Class frmHostTabBase


  ''' <summary>
  ''' Key handed to SetKey for the encrypted form of the file: LoadHostTab tries it first, and
  ''' StoreHostTab uses it whenever chbEncryption is checked.
  ''' </summary>
  Private Const HOSTTABKEY As String = "<HOSTTAB-KEY-PLACEHOLDER>"
  ''' <summary>
  ''' Host rows are addressed from 1 and columns by HTCOLS, so row n is list box item n-1. Check
  ''' creates it anew in state 0; of the lookups, only GetColIndexBySearch copes with it still being
  ''' Nothing.
  ''' </summary>
  Protected p_oHosts As AccVbLib.cStringList

#Region " Member Variables"
  ''' <summary>
  ''' Set after the first Check, so the service definitions file is read and lbServices filled only
  ''' once, however often Check is called.
  ''' </summary>
  Private m_bInitialised As Boolean = False
  Private m_sHostTabFileName As String = ""
  Private m_sHostName As String = ""
  Private m_sHostIp As String = ""
  Private m_sTcpPort As String = ""
  Private m_sRcpPwd As String = ""
  ''' <summary>
  ''' Stored with a comma on each side, e.g. "A,B" becomes ",A,B,", so a token can be matched as
  ''' ",A," without hitting a longer token that contains it.
  ''' </summary>
  Private m_sMyServiceTokens As String = ""
  Private m_asServiceDefinitions() As String
  ''' <summary>
  ''' Element 0 is unused and element i holds the token of lbServices item i-1. Because it starts as
  ''' a one-element array, every loop from 1 to UBound runs zero times when no definitions were
  ''' loaded.
  ''' </summary>
  Private m_asServiceTokens() As String
  ''' <summary>
  ''' True while the code itself fills controls; the TextChanged and SelectedIndexChanged handlers
  ''' then leave p_oHosts and the file alone.
  ''' </summary>
  Private m_bDisableGuiEventHandler As Boolean = False
  ''' <summary>
  ''' Column numbers for GetSubItem and SetSubItem, i.e. the order of fields in each host row.
  ''' </summary>
  Private Enum HTCOLS
    HT_HOSTNAME = 1
    HT_IPADDRESS = 2
    HT_SERVICES = 3
    HT_RCPPWD = 4
    HT_TCPPORT = 5
  End Enum
  ''' <summary>
  ''' Step of CheckHostTabStateMachine: 0 tells Timer1_Tick to stop, 1 to 5 are run one per tick,
  ''' and 6 means finished.
  ''' </summary>
  Private m_lCheckHostTabState As Integer = 0
#End Region

#Region " p_evHostTabChecked Event"
  ''' <summary>
  ''' Protected, so only derived classes can handle it; Check raises it on return, which can be
  ''' before the later states have run on timer ticks.
  ''' </summary>
  Protected Event p_evHostTabChecked()
#End Region
#Region " evGetLocalPort Event"
  ''' <summary>
  ''' ByRef: a handler fills in a port when the host row has none; with no handler assigning it, the
  ''' caller gets an empty string.
  ''' </summary>
  Public Event evGetLocalPort(ByRef sPort As String)
#End Region
#Region " evGetLocalPwd Event"
  ''' <summary>
  ''' ByRef: a handler fills in a password when the host row has none; with no handler assigning it,
  ''' the caller gets an empty string.
  ''' </summary>
  Public Event evGetLocalPwd(ByRef sPwd As String)
#End Region
#Region " evHostTabReady Event"
  ''' <summary>
  ''' Raised when the state machine ends, either through state 6 or early in state 0 when there is
  ''' no usable network address.
  ''' </summary>
  Public Event evHostTabReady(ByVal sHostName As String, ByVal sHostIp As String)
#End Region
#Region " evTabFileChanged Event"
  ''' <summary>
  ''' Raised by LoadHostTab whenever the loaded text differs from the last load; the first
  ''' successful load always raises it, because the compared text then ends in CRLF and the stored
  ''' text starts empty.
  ''' </summary>
  Public Event evHostTabChanged()
#End Region

#Region " New"
  Public Sub New()

    '=================================================
    'Dieser Aufruf wird vom Windows Form-Designer benötigt.
    InitializeComponent()
    '=================================================

    'to prevent unassigned events:
    m_asServiceTokens = New String(0) {}

  End Sub
#End Region
#Region " Dispose Event"
  ''' <summary>
  ''' The base class raises evDispose; the host list is released here through DisposeObj.
  ''' </summary>
  Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles MyBase.evDispose

    AccVbLib.cObjectMgr.DisposeObj(p_oHosts)

  End Sub
#End Region

  ''' <summary>
  ''' Entry point: sMyServiceTokens is a comma-separated token list, and empty sTcpPort or sRcpPwd
  ''' leave the row's values as they are. Only state 0 runs inside this call; later states run on
  ''' Timer1 ticks.
  ''' </summary>
  Public Sub Check(ByVal sHostTabFileName As String, _
                   Optional ByVal sHostServiceDefinitionFileName As String = "", _
                   Optional ByVal sMyServiceTokens As String = "", _
                   Optional ByVal sTcpPort As String = "", _
                   Optional ByVal sRcpPwd As String = "")

    Dim sFileData As String
    Dim i As Integer
    Dim sToken As String
    Dim asTmp() As String

    'first run: initialises form!
    If Not m_bInitialised Then

      'handle service definitions file first!
      If Len(sHostServiceDefinitionFileName) Then
        ' A missing or empty file only produces an error message: Check carries on with no service
        ' tokens, and because m_bInitialised is still set, later calls do not try again.
        If System.IO.File.Exists(sHostServiceDefinitionFileName) Then
          sFileData = AccVbLib.AccVb_LoadStringFromFile(sHostServiceDefinitionFileName, True)
          If Len(sFileData) Then
            sFileData = AccVbLib.AccVb_NormalizeLineEndingsToLf(sFileData)
            ' Element 0 is the header line with language tags, and each later element is one
            ' service line.
            m_asServiceDefinitions = Split(sFileData, vbLf)

            'm_asServiceTokens becomes the semaphore, that stands for initialising:
            ReDim Preserve m_asServiceTokens(0)

            'first line is empty to get index identical with line number (base 0)
            'but starting line with one to skip the headers line:
            For i = 1 To UBound(m_asServiceDefinitions)
              ' Column 0 is the token and column 1 the initial display name. Lines with fewer than
              ' two columns, such as an empty last line, add neither a token nor a list item.
              asTmp = Split(m_asServiceDefinitions(i), vbTab)
              If asTmp.Length > 1 Then
                sToken = asTmp(0)

                'fill service tokens array for later internal references
                ReDim Preserve m_asServiceTokens(UBound(m_asServiceTokens) + 1)
                ' The token is appended at the position that matches the list item added next, so
                ' m_asServiceTokens(k + 1) and lbServices item k describe the same service.
                m_asServiceTokens(UBound(m_asServiceTokens)) = sToken

                'fill services listbox with translated names
                lbServices.Items.Add(asTmp(1))
              End If
            Next
          Else
            'Datei ist leer
            AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, "HostTab", _
                        f_ml.GetText(54, "Die Datei\n\n\t'%0'\n\nmit den Dienst-Definitionen zur Host-Tabelle ist leer oder konnte nicht geladen werden.\nEventuell ist die Funktion dieser Software dadurch eingeschränkt.", _
                                     New String() {sHostServiceDefinitionFileName}), _
                        f_ml.GetText(55, "Bitte installieren Sie die fehlende Datei\nund starten Sie die Anwendung erneut"))
          End If
        Else
          'Datei nicht gefunden
          AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, "HostTab", _
                      f_ml.GetText(56, "Die Datei\n\n\t'%0'\n\nmit den Dienst-Definitionen zur Host-Tabelle wurde nicht gefunden.\nEventuell ist die Funktion dieser Software dadurch eingeschränkt.", _
                                   New String() {sHostServiceDefinitionFileName}), _
                      f_ml.GetText(55, "Bitte installieren Sie die fehlende Datei\nund starten Sie die Anwendung erneut"))
        End If
      End If

      ' Set even when the definitions file was missing, so the load is never retried.
      m_bInitialised = True
    End If

    'set new parameters:
    m_sHostTabFileName = sHostTabFileName
    ' Wrapped in commas for the ",token," matching in UpdateHostServiceList and state 3; Split in
    ' state 3 then yields empty first and last parts, which are skipped.
    m_sMyServiceTokens = "," & sMyServiceTokens & ","
    m_sTcpPort = sTcpPort
    ' These values are applied later, in state 2, and only when they are non-empty.
    m_sRcpPwd = sRcpPwd

    'prepare state machine:
    m_lCheckHostTabState = 0

    'and start:
    CheckHostTabStateMachine()

    'Raise event that host tab has been checked:
    RaiseEvent p_evHostTabChecked()

  End Sub

#Region " Properties"
  ''' <summary>
  ''' GetSeparatorCount serves as the row count in every loop of this class.
  ''' </summary>
  Public Function GetHostCount() As Integer

    GetHostCount = p_oHosts.GetSeparatorCount()

  End Function

  ''' <summary>
  ''' Set by the state machine in state 0 (early exit), state 1 or state 5; empty until then.
  ''' </summary>
  Public Function GetHostName() As String

    GetHostName = m_sHostName

  End Function
  ''' <summary>
  ''' lIndex is the 1-based row number, the same numbering as list box index + 1.
  ''' </summary>
  Public Function GetHostName(ByVal lIndex As Integer) As String

    GetHostName = p_oHosts.GetSubItem(lIndex, HTCOLS.HT_HOSTNAME)

  End Function

  ''' <summary>
  ''' The IP chosen in state 0; empty before Check has run.
  ''' </summary>
  Public Function GetHostIp() As String

    GetHostIp = m_sHostIp

  End Function
  Public Function GetHostIp(ByVal lIndex As Integer) As String

    GetHostIp = p_oHosts.GetSubItem(lIndex, HTCOLS.HT_IPADDRESS)

  End Function

  ''' <summary>
  ''' When the row's port cell is empty, for example for a row made by cbNew, the return value
  ''' becomes whatever an evGetLocalPort handler writes.
  ''' </summary>
  Public Function GetHostTcpPort(ByVal lIndex As Integer) As String

    GetHostTcpPort = p_oHosts.GetSubItem(lIndex, HTCOLS.HT_TCPPORT)
    If Len(GetHostTcpPort) = 0 Then
      RaiseEvent evGetLocalPort(GetHostTcpPort)
    End If

  End Function
  ''' <summary>
  ''' When the row's password cell is empty, the return value becomes whatever an evGetLocalPwd
  ''' handler writes.
  ''' </summary>
  Public Function GetHostRcpPwd(ByVal lIndex As Integer) As String

    GetHostRcpPwd = p_oHosts.GetSubItem(lIndex, HTCOLS.HT_RCPPWD)
    If Len(GetHostRcpPwd) = 0 Then
      RaiseEvent evGetLocalPwd(GetHostRcpPwd)
    End If

  End Function

  'returns services from my hosts table
  Public Function GetHostServices() As String

    'IMPORTANT:
    'My host services can be defined by the users of this software and are 
    'therefore NOT a predefined host service type. These are tabbed data delimited
    'without the host service type token...

    Return GetColEntryBySearch(m_sHostIp, HTCOLS.HT_IPADDRESS, HTCOLS.HT_SERVICES)

  End Function
  ''' <summary>
  ''' Returns the row's raw comma-separated token list, without added commas.
  ''' </summary>
  Public Function GetHostServices(ByVal lIndex As Integer) As String

    GetHostServices = p_oHosts.GetSubItem(lIndex, HTCOLS.HT_SERVICES)

  End Function

  ''' <summary>
  ''' Example: a row with "A,AB" gives ",A,AB,"; asking for "B" looks for ",B," and returns False,
  ''' while "AB" returns True.
  ''' </summary>
  Public Function IsServiceAvailable(ByVal lIndex As Integer, ByVal sServiceType As String) As Boolean
    'checks if sServiceType token is in delimted tokens list

    Dim sList As String

    'make sure token is delimited by commas to avoid collisions after InStr:
    sList = "," & p_oHosts.GetSubItem(lIndex, HTCOLS.HT_SERVICES) & ","
    Return InStr(1, sList, "," & sServiceType & ",") <> 0

  End Function

  ''' <summary>
  ''' Calls UpdateHostServiceList with bOnlyAddServices False, so every known service is checked or
  ''' unchecked to match the list. The result is written to the row selected in lbHostNames, not
  ''' necessarily to this PC's row.
  ''' </summary>
  Public Sub SetHostServices(ByVal sMyServiceTypes As String)

    UpdateHostServiceList("," & sMyServiceTypes & ",")

  End Sub

  ''' <summary>
  ''' Example: current "A,B" plus "C" gives ",A,B," then ",A,B,C," and after trimming "A,B,C". With
  ''' an empty list the trimmed result is ",C", which still matches because lookups wrap it in
  ''' commas again.
  ''' </summary>
  Public Sub AddService(ByVal sServiceToken As String)

    Dim sMyServiceTypes As String

    sMyServiceTypes = "," & GetHostServices() & ","
    If InStr(sMyServiceTypes, "," & sServiceToken & ",") = 0 Then
      'add service...
      sMyServiceTypes = sMyServiceTypes & sServiceToken & ","
    End If
    ' Substring drops exactly one comma at each end; the shortest input is ",," (length 2), which
    ' yields Substring(1, 0) = "".
    SetHostServices(sMyServiceTypes.Substring(1, Math.Max(0, sMyServiceTypes.Length - 2)))

  End Sub
  ''' <summary>
  ''' Example: ",A,B,C," with "B" removed becomes ",A,C," and then "A,C"; a token that isn't present
  ''' leaves the list unchanged.
  ''' </summary>
  Public Sub RemoveService(ByVal sServiceToken As String)

    Dim sMyServiceTypes As String

    sMyServiceTypes = "," & GetHostServices() & ","
    sMyServiceTypes = Replace(sMyServiceTypes, "," & sServiceToken & ",", ",")
    SetHostServices(sMyServiceTypes.Substring(1, Math.Max(0, sMyServiceTypes.Length - 2)))

  End Sub

#End Region

#Region " Methods"
  ''' <summary>
  ''' Looks up the first row with this IP; when there is no row, or its password cell is empty,
  ''' evGetLocalPwd may supply the value.
  ''' </summary>
  Public Function GetRcpPwdByIpa(ByVal sIpa As String) As String

    Dim sPwd As String

    sPwd = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_RCPPWD)
    If Len(sPwd) = 0 Then
      RaiseEvent evGetLocalPwd(sPwd)
    End If
    Return sPwd

  End Function

  ''' <summary>
  ''' Looks up the first row with this IP; when there is no row, or its port cell is empty,
  ''' evGetLocalPort may supply the value.
  ''' </summary>
  Public Function GetTcpPortByIpa(ByVal sIpa As String) As String

    Dim sPort As String

    sPort = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_TCPPORT)
    If Len(sPort) = 0 Then
      RaiseEvent evGetLocalPort(sPort)
    End If
    Return sPort

  End Function

  ''' <summary>
  ''' True when some row's name equals sName. For an empty sName it is always True, because the "not
  ''' found" result "" equals the argument.
  ''' </summary>
  Public Function CheckHostName(ByVal sName As String) As Boolean

    Return GetColEntryBySearch(sName, HTCOLS.HT_HOSTNAME, HTCOLS.HT_HOSTNAME) = sName

  End Function
  ''' <summary>
  ''' The loopback address and "localhost" in any case count as known even without a row in the
  ''' table.
  ''' </summary>
  Public Function CheckIpAddress(ByVal sIpa As String) As Boolean

    If GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_IPADDRESS) = sIpa Then
      Return True
    ElseIf sIpa = "127.0.0.1" Or LCase(sIpa) = "localhost" Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Returns the names of all rows offering the token, each followed by vbCrLf, e.g. "PC1" &amp;
  ''' vbCrLf &amp; "PC2" &amp; vbCrLf; returns "" when no row does.
  ''' </summary>
  Public Function GetHostListByService(ByVal sServiceType As String) As String

    Dim oStr As New System.Text.StringBuilder
    Dim lIdx As Integer
    Dim sList As String

    'make sure token is delimited by commas to avoid collisions after InStr:
    sServiceType = "," & sServiceType & ","

    For lIdx = 1 To p_oHosts.GetSeparatorCount()
      sList = "," & p_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES) & ","
      If InStr(1, sList, sServiceType) Then
        oStr.Append(p_oHosts.GetSubItem(lIdx, HTCOLS.HT_HOSTNAME) & vbCrLf)
      End If
    Next

    GetHostListByService = oStr.ToString()

  End Function

  ''' <summary>
  ''' Same as GetHostListByService, but collects the IP column of the matching rows.
  ''' </summary>
  Public Function GetIpListByService(ByVal sServiceType As String) As String

    Dim oStr As New System.Text.StringBuilder
    Dim lIdx As Integer
    Dim sList As String

    'make sure token is delimited by commas to avoid collisions after InStr:
    sServiceType = "," & sServiceType & ","

    For lIdx = 1 To p_oHosts.GetSeparatorCount()
      sList = "," & p_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES) & ","
      If InStr(1, sList, sServiceType) Then
        oStr.Append(p_oHosts.GetSubItem(lIdx, HTCOLS.HT_IPADDRESS) & vbCrLf)
      End If
    Next

    GetIpListByService = oStr.ToString()

  End Function

  Public Function GetNameFromIpAddress(ByVal sIpa As String) As String

    GetNameFromIpAddress = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_HOSTNAME)
    If Len(GetNameFromIpAddress) = 0 And sIpa = "127.0.0.1" Then
      GetNameFromIpAddress = "localhost"
    End If

  End Function

  ''' <summary>
  ''' Uses the first row with this name; with no row, "localhost" in any case maps to 127.0.0.1.
  ''' </summary>
  Public Function GetIpAddressFromName(ByVal sName As String) As String

    GetIpAddressFromName = GetColEntryBySearch(sName, HTCOLS.HT_HOSTNAME, HTCOLS.HT_IPADDRESS)
    If Len(GetIpAddressFromName) = 0 And LCase(sName) = "localhost" Then
      GetIpAddressFromName = "127.0.0.1"
    End If

  End Function
#End Region

#Region " Login/Logout"
  ''' <summary>
  ''' The base class raises the login and logout events; they switch tbRcpPwd's AllowShow on and
  ''' off.
  ''' </summary>
  Private Sub Me_evLogin(ByRef sUsrName As String) Handles MyBase.evLogin

    tbRcpPwd.AllowShow = True

  End Sub
  Private Sub Me_evLogout(ByRef sUsrName As String) Handles MyBase.evLogout

    tbRcpPwd.AllowShow = False

  End Sub
#End Region

#Region " Language"
  ''' <summary>
  ''' Translates the form's controls and title, then chooses a language column from the service
  ''' definitions header and renames the service list items to it.
  ''' </summary>
  Private Sub Me_evLanguage() Handles MyBase.evLanguage

    Dim asLine() As String
    Dim sLanguageTag As String
    Dim lLangIdx As Integer
    Dim i As Integer
    Dim asColumns() As String
    Dim ex As Exception

    '---------------------------------------------------------------
    'The MultiLanguage object translates the corresponding controls
    'on this form together with the tooltip component:
    '---------------------------------------------------------------
    f_ml.Translate(Me.Controls, Me.ToolTip1)

    'Update window text:
    ' - application family and component name,
    ' - the translated form name after a dash,
    ' - 5 spaces and the host table file name.
    Me.Text = " " & AccVbLib.AccVb_AppFamily & " " & AccVbLib.AccVb_AppComponent & " - " & f_ml.GetRow(4, "Host-Tabelle bearbeiten") & Space(5) & m_sHostTabFileName

    ' Nothing is set here until Check has loaded a non-empty definitions file, so there are no
    ' service names to translate.
    If Me.m_asServiceDefinitions Is Nothing Then
      Exit Sub
    End If

    Try

      'Translate service choice:
      sLanguageTag = AccVbLib.AccVb_Language
      ' 0 means "no column found yet", because column 0 of the header is never a language column.
      lLangIdx = 0
      asLine = Split(m_asServiceDefinitions(0), vbTab)
      ' Exact tag match first, e.g. with header columns "", "de-DE", "en-US" and language "en-US",
      ' column 2 is chosen.
      For i = 1 To UBound(asLine)
        If asLine(i) = sLanguageTag Then
          lLangIdx = i
          Exit For
        End If
      Next

      'try by short abriviation also:
      If lLangIdx = 0 Then
        ' Next, the first two characters are compared, so "en-GB" would take the "en-US" column.
        For i = 1 To UBound(asLine)
          If asLine(i).Substring(0, 2) = sLanguageTag.Substring(0, 2) Then
            lLangIdx = i
            Exit For
          End If
        Next
      End If

      'if still no token found, take second (=1st couple) token:
      If lLangIdx = 0 Then
        ' Default: column 1, the same names Check put into the list at the start.
        lLangIdx = 1
      End If

      'translate service tokens:
      For i = 1 To UBound(m_asServiceDefinitions)
        ' Definition line i is written to list item i-1; lines with too few columns keep their
        ' current text.
        asColumns = Split(m_asServiceDefinitions(i), vbTab)
        If asColumns.Length > lLangIdx Then
          lbServices.Items(i - 1) = asColumns(lLangIdx)
        End If
      Next

    Catch ex

      'language error should not terminate GUI:
      AccVbLib.AccVb_AppError("HostTab.LanguageHandler", ex.ToString())

    End Try

  End Sub
#End Region

#Region " Timer Event"
  ''' <summary>
  ''' States 1 to 5 each stop the timer, do their work, then set the next state and start the timer
  ''' again, so every state runs on its own tick after Check has returned.
  ''' </summary>
  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    If m_lCheckHostTabState = 0 Then
      Timer1.Stop()
    Else
      CheckHostTabStateMachine()
    End If

  End Sub
#End Region
#Region " Form Events"
  Private Sub frmHostTab_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

    ' UpdateDisplay returns at once when the list text hasn't changed since the last rebuild, so
    ' frequent activation costs little.
    UpdateDisplay()

  End Sub
  Private Sub frmHostTab_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

    ' The timer subscription is removed only when the application as a whole is closing.
    Select Case AccVbLib.AccVb_AppStatus
      Case AccVbLib.APPSTATUS.APPSTATUS_CLOSING
        ' Unregister timer
        AccVbLib.TimerMgr.Unsubscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.TM_CHECK_HTAB_STATE)
    End Select

  End Sub
  Private Sub frmHostTab_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    ' Unless the application is closing, the close is cancelled and the form only hidden; the file
    ' is reloaded first so the form reflects the stored table and its check messages.
    Select Case AccVbLib.AccVb_AppStatus
      Case AccVbLib.APPSTATUS.APPSTATUS_CLOSING
      Case Else

        LoadHostTab()
        Me.Hide()
        e.Cancel = True
    End Select

  End Sub
#End Region

#Region " Control Events"
  Private Sub cbDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDelete.Click

    DeleteHost()

  End Sub
  ''' <summary>
  ''' Moves the selected row up; the top item (index 0) does nothing.
  ''' </summary>
  Private Sub cbUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbUp.Click

    Dim sItem As String = ""

    If lbHostNames.SelectedIndex < 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(31, _
                            "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder verschoben werden soll!"), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(32, "Hosteintrag verschieben"))
      End If
    ElseIf lbHostNames.SelectedIndex > 0 Then

      ' The item text is kept because StoreHostTab rebuilds the list box, and the item is
      ' reselected by that text.
      sItem = lbHostNames.SelectedItem
      ' SelectedIndex is 0-based and rows are 1-based, so row SelectedIndex is the one above and
      ' SelectedIndex + 1 the selected one; e.g. index 2 swaps rows 2 and 3.
      p_oHosts.SwapItems(lbHostNames.SelectedIndex, lbHostNames.SelectedIndex + 1)
      StoreHostTab()
      AccVbLib.AccVb_SelectListboxItem(lbHostNames, sItem, False)
    End If

  End Sub
  ''' <summary>
  ''' Moves the selected row down; the last item does nothing.
  ''' </summary>
  Private Sub cbDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDown.Click

    Dim sItem As String = ""

    If lbHostNames.SelectedIndex < 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(31, _
                            "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder verschoben werden soll!"), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(32, "Hosteintrag verschieben"))
      End If
    ElseIf lbHostNames.SelectedIndex < lbHostNames.Items.Count - 1 Then
      sItem = lbHostNames.SelectedItem
      ' Swaps the selected row (SelectedIndex + 1) with the one below it (SelectedIndex + 2); e.g.
      ' index 0 swaps rows 1 and 2.
      p_oHosts.SwapItems(lbHostNames.SelectedIndex + 1, lbHostNames.SelectedIndex + 2)
      StoreHostTab()
      AccVbLib.AccVb_SelectListboxItem(lbHostNames, sItem, False)
    End If

  End Sub

  ''' <summary>
  ''' Adds a host with only its name set; the name must be non-empty and not already used.
  ''' </summary>
  Private Sub cbNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbNew.Click

    Dim sItemToSelect As String = ""

    If Len(tbNewHostName.Text) = 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(33, _
                            "Bitte tragen Sie zuerst den neuen Namen\rin das Eingabefeld über der Schaltfläche\r'%0' ein!", _
                            New String() {cbNew.Text}), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(34, "Neuen Host anlegen"))
      End If
    ElseIf CheckHostName(tbNewHostName.Text) Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(35, _
                            "Der Host-Name '%0'\rwird bereits verwendet.\rBitte wählen Sie einen anderen Namen!", _
                            New String() {tbNewHostName.Text}), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(34, "Neuen Host anlegen"))
      End If
    Else
      sItemToSelect = tbNewHostName.Text

      'make sure to remove separators:
      sItemToSelect = Replace(sItemToSelect, "|", "_")
      ' The same replacements as in cbRename, so a name never contains "|", "," or ";".
      sItemToSelect = Replace(sItemToSelect, ",", "_")
      sItemToSelect = Replace(sItemToSelect, ";", "_")
      ' Items.Count + 1 addresses the row after the last listed one; the other columns of that row
      ' stay empty until they are edited.
      p_oHosts.SetSubItem(lbHostNames.Items.Count + 1, HTCOLS.HT_HOSTNAME, sItemToSelect)
      StoreHostTab()
      AccVbLib.AccVb_SelectListboxItem(lbHostNames, sItemToSelect, False)
    End If

  End Sub
  ''' <summary>
  ''' Renames the selected row: the new name must be non-empty and unused, and the other columns of
  ''' the row are kept.
  ''' </summary>
  Private Sub cbRename_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbRename.Click

    Dim sItemToSelect As String = ""

    If Len(tbNewHostName.Text) = 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(33, _
                            "Bitte tragen Sie zuerst den neuen Namen\rin das Eingabefeld über der Schaltfläche\r'%0' ein!", _
                            New String() {cbRename.Text}), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(38, "Host umbenennen"))
      End If
    ElseIf lbHostNames.SelectedIndex < 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(39, _
                            "Bitte wählen Sie zuerst den Hostnamen aus der Liste,\rder umbenannt werden soll!"), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(38, "Host umbenennen"))
      End If
    ElseIf CheckHostName(tbNewHostName.Text) Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(35, _
                            "Der Host-Name '%0'\rwird bereits verwendet.\rBitte wählen Sie einen anderen Namen!", _
                            New String() {tbNewHostName.Text}), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(38, "Host umbenennen"))
      End If
    Else
      sItemToSelect = tbNewHostName.Text

      'make sure to remove separators:
      sItemToSelect = Replace(sItemToSelect, "|", "_")
      sItemToSelect = Replace(sItemToSelect, ",", "_")
      sItemToSelect = Replace(sItemToSelect, ";", "_")
      ' Writes into the selected row, which is SelectedIndex + 1 in 1-based numbering.
      p_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_HOSTNAME, sItemToSelect)
      StoreHostTab()
      AccVbLib.AccVb_SelectListboxItem(lbHostNames, sItemToSelect, False)
    End If

  End Sub

  Private Sub tbIpAddress_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tbIpAddress.TextChanged

    ' Each user keystroke writes the IP to the selected row and rewrites the file; while the form
    ' fills the box itself, the guard skips both.
    If Not m_bDisableGuiEventHandler Then
      p_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_IPADDRESS, tbIpAddress.Text)
      StoreHostTab()
    End If

  End Sub
  Private Sub tbNewHostName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbNewHostName.KeyPress

    ' Letters, digits, "-", "_", space and backspace are allowed.
    AccVbLib.AccVb_CheckKeyboardInput(e.KeyChar, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_ " & vbBack)
    ' A KeyChar of Chr(0) after the check counts as rejected and is swallowed by setting Handled.
    If e.KeyChar = Chr(0) Then e.Handled = True

  End Sub
  Private Sub tbRcpPwd_TextChanged(ByVal Sender As Object, ByVal e As System.EventArgs) Handles tbRcpPwd.TextChanged

    If Not m_bDisableGuiEventHandler Then
      p_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_RCPPWD, tbRcpPwd.Text)
      StoreHostTab()
    End If

  End Sub
  Private Sub tbTcpPort_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tbTcpPort.TextChanged

    If Not m_bDisableGuiEventHandler Then
      p_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_TCPPORT, tbTcpPort.Text)
      StoreHostTab()
    End If

  End Sub
  Private Sub tbTcpPort_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbTcpPort.KeyPress

    ' Digits and backspace only; a rejected key leaves KeyChar as Chr(0), and that key is
    ' swallowed below.
    AccVbLib.AccVb_CheckKeyboardInput(e.KeyChar, "0123456789" & vbBack)
    If e.KeyChar = Chr(0) Then e.Handled = True

  End Sub

  ''' <summary>
  ''' Rebuilds the selected row's service cell from every checked item, e.g. items 0 and 2 checked
  ''' give tokens 1 and 3 as "A,C". UpdateHostServiceList also calls it directly to write its
  ''' changes back.
  ''' </summary>
  Private Sub lbServices_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lbServices.SelectedIndexChanged

    Dim bFirstChecked As Boolean = False
    Dim i As Integer
    Dim sList As New System.Text.StringBuilder

    If Not m_bDisableGuiEventHandler Then

      'create new list composed of all checked items
      'hereby regard delimiters:
      For i = 0 To lbServices.Items.Count - 1
        If lbServices.GetItemChecked(i) Then
          If bFirstChecked Then
            sList.Append(",")
          End If
          ' The i + 1 offset is there because element 0 of m_asServiceTokens is unused.
          sList.Append(m_asServiceTokens(i + 1))
          bFirstChecked = True
        End If
      Next

      'now set back the new list:
      p_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_SERVICES, sList.ToString())

      'and save imidiately:
      StoreHostTab()
    End If

  End Sub
  Private Sub lbHostNames_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbHostNames.KeyDown

    Select Case e.KeyCode

      Case Keys.Delete
        ' The Delete key behaves like cbDelete.
        DeleteHost()

    End Select

  End Sub
  ''' <summary>
  ''' Fills the detail controls from the selected row; their change handlers are switched off
  ''' meanwhile so they don't write the same values back and store the file.
  ''' </summary>
  Private Sub lbHostNames_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lbHostNames.SelectedIndexChanged

    Dim sHostServices As String
    Dim i As Integer

    ' Only a selection the user makes copies the name into tbNewHostName; a refill by
    ' UpdateDisplay leaves it alone.
    If Not m_bDisableGuiEventHandler Then
      'no reference back to ourself!!!
      tbNewHostName.Text = lbHostNames.SelectedItem
    End If

    ' The guard is on from here until the last control is filled.
    m_bDisableGuiEventHandler = True
    tbIpAddress.Text = p_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_IPADDRESS)
    tbTcpPort.Text = p_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_TCPPORT)
    tbRcpPwd.Text = p_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_RCPPWD)

    'reset checkbox list with respect to comma delimiters:
    sHostServices = "," & p_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_SERVICES) & ","
    For i = 0 To lbServices.Items.Count - 1
      ' Same comma wrapping as elsewhere, so each checkbox reflects exactly whether its token is
      ' in the row.
      If InStr(1, sHostServices, "," & m_asServiceTokens(i + 1) & ",") > 0 Then
        lbServices.SetItemChecked(i, True)
      Else
        lbServices.SetItemChecked(i, False)
      End If
    Next

    ' Clears the selection highlight; the guard is still on, so this doesn't trigger a write.
    lbServices.SelectedIndex = -1
    m_bDisableGuiEventHandler = False

  End Sub

  Private Sub chbEncryption_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles chbEncryption.MouseUp

    ' Storing rewrites the file with or without the key, following the checkbox as it stands after
    ' the click.
    StoreHostTab()

  End Sub

#End Region

#Region " Buttons"
  Private Sub cbAbort_Click()

    LoadHostTab()
    Me.Hide()

  End Sub
  ''' <summary>
  ''' Store, then reload so LoadHostTab runs its checks and change detection on the saved file
  ''' before the form is hidden.
  ''' </summary>
  Private Sub cbOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOK.Click

    StoreHostTab()
    LoadHostTab()
    Me.Hide()

  End Sub

#End Region

#Region " Host-Tabellen-Verwaltung"
  ''' <summary>
  ''' Runs one state per call: Check runs state 0, and Timer1_Tick runs states 1 to 5. Static values
  ''' carry the collected messages and the saved window state across ticks.
  ''' </summary>
  Private Sub CheckHostTabStateMachine()

    ' Collects the LoadHostTab messages plus the missing-service lines from state 3; state 0
    ' resets it.
    Static s_sHostTabInfo As String = ""
    Static s_sHintList As String = ""
    ' The window state from before the machine forced Normal; the state 6 termination restores it.
    Static s_oWindowState As System.Windows.Forms.FormWindowState = Windows.Forms.FormWindowState.Normal

    Dim oIpTable As AccVbLib.cStringList
    Dim bSomeWasAssigned As Boolean
    Dim sIp As String
    Dim i As Integer
    Dim ex As Exception
    Dim j As Integer
    Dim sTestNewHostName As String
    Dim asMyServices() As String
    Dim sHostServices As String
    Dim lIdx As Integer
    Dim bFound As Boolean

    Select Case m_lCheckHostTabState

      Case 0
        'CheckHostTabState = 0: check and load host table:

        'reset intermediate variables:
        s_sHintList = ""
        s_sHostTabInfo = ""
        Try

          'load hosts table:
          p_oHosts = New AccVbLib.cStringList()
          ' A fresh list for each Check, set up before LoadHostTab reads the file into it.
          p_oHosts.sOperator = vbTab
          ' Returns the validation messages, or "" when there were none.
          s_sHostTabInfo = LoadHostTab()
          ' With no data at all, the messages (e.g. "file not found") are dropped and a new table
          ' defaults to encrypted storage.
          If Len(p_oHosts.sList) = 0 Then
            s_sHostTabInfo = ""
            AccVbLib.LogMgr.LogMsg(Me, _
                                  "HostTab: No host data found in file '" & m_sHostTabFileName & "' -> create new HostTab...", _
                                  2)

            'set default to encrypted file!
            chbEncryption.CheckState = CheckState.Checked
          End If

          'now check which is my IP address
          m_sHostIp = ""
          ' One adapter address is taken directly; with none, m_sHostIp stays empty and the early
          ' exit below is taken.
          oIpTable = NetworkAdaptors.GetList()
          If oIpTable.GetSeparatorCount() = 1 Then
            'only one IP address
            m_sHostIp = oIpTable.GetItem(1)

          ElseIf oIpTable.GetSeparatorCount() > 1 Then
            'several IP addresses: check if we know the IP address for this PC
            'already according to entry in my host table:
            bSomeWasAssigned = False
            ' The first address that already has a row wins, so a known PC keeps the address it
            ' used before.
            For i = 1 To oIpTable.GetSeparatorCount()
              sIp = oIpTable.GetItem(i)
              If Len(GetNameFromIpAddress(sIp)) Then
                m_sHostIp = sIp
                bSomeWasAssigned = True
                Exit For
              End If
            Next

            If Not bSomeWasAssigned Then
              'several IP addresses and none of them is in the host table yet:
              'let user choose the appropriate IP address:
              NetworkAdaptors.labHint.Text = _
                    f_ml.GetText(100, _
                                 "Auf Ihrem PC sind mehrere IP-Adressen konfiguriert.\r" & _
                                 "Bitte wählen Sie aus der nachfolgenden Liste die IP-Adresse, die von %APPFAMILY% verwendet werden soll. " & _
                                 "Unter dieser IP-Adresse muss dieser PC von den anderen %APPFAMILY%-Komponenten erreichbar sein, und " & _
                                 "diese IP-Adresse wird dann auch in der Host-Tabelle von %APPFAMILY% verwendet") & ":"
              ' Modal choice of address; if nothing was selected, an error is shown and the first
              ' address is used.
              NetworkAdaptors.ShowDialog()
              m_sHostIp = NetworkAdaptors.GetSelectedIp()
              If Len(m_sHostIp) = 0 Then
                'if user did not select from list, consider first one:
                AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, f_ml.GetRow(43, "Auswahl IP-Adresse"), f_ml.GetRow(44, "Kein Eintrag gewählt!"))
                m_sHostIp = oIpTable.GetItem(1)
              End If
            End If
          End If

          'check network connection
          If Len(m_sHostIp) = 0 Or m_sHostIp = "127.0.0.1" Then
            'no network connection:
            AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, _
                        f_ml.GetRow(45, "Netzwerkeinstellungen prüfen"), _
                        f_ml.GetRow(46, "Hinweis: Dieser PC hat keine feste IP-Adresse bzw. verfügt aktuell über keine Netzwerkanbindung."), _
                        f_ml.GetRow(47, "Damit stehen die Funktionen dieser Software nur eingeschränkt zur Verfügung"))

            'set host name to computer name:
            m_sHostName = My.Computer.Name

            ' Early end: the state stays 0, the timer is never started, the form isn't shown, and
            ' ready is raised with the computer name.
            m_lCheckHostTabState = 0
            RaiseEvent evHostTabReady(m_sHostName, m_sHostIp)

            'and leave state machine here:
            Exit Sub
          End If

          '===========================================================================
          'HOST TABLE STATE machine must start with a GUI:
          s_oWindowState = Me.WindowState
          ' Later states fill controls and may prompt the user, so the form is shown in normal
          ' size first.
          Me.WindowState = FormWindowState.Normal
          Me.Show()
          '===========================================================================

        Catch ex
          ' An error in this state is only reported; the machine still moves on to state 1.
          AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, _
                      f_ml.GetRow(48, "Host-Tabellen-Editor"), _
                      ex.ToString())
        End Try

        m_lCheckHostTabState = 1
        Timer1.Start()

      Case 1
        'CheckHostTabState = 1: check for my host name according to my IP address:

        Timer1.Stop()

        ' State 1: the PC's name comes from the row holding its IP; "" means this PC has no row
        ' yet.
        m_sHostName = GetNameFromIpAddress(m_sHostIp)

        'check if current PC has already a host name:
        If Len(m_sHostName) = 0 Then
          'new PC to add:
          tbNewHostName.Text = My.Computer.Name
          ' Repeats until a name is given; InputBox returns "" on cancel, so cancelling asks
          ' again.
          While Len(tbNewHostName.Text) = 0
            tbNewHostName.Text = InputBox(f_ml.GetRow(49, "Bitte geben Sie einen Namen für Ihren PC-Arbeitsplatz ein") & ":")
          End While

          j = 0
          m_sHostName = tbNewHostName.Text
          ' Suffixes are built from the base name, so "PC1" taken gives "PC1_0", then "PC1_1", and
          ' so on, never "PC1_0_1".
          While CheckHostName(tbNewHostName.Text)
            'host name already in use
            'try with other name convention:
            sTestNewHostName = m_sHostName & "_" & j

            AccVbLib.LogMgr.LogMsg(Me, _
                                  "HostTab: Host name '" & tbNewHostName.Text & "' is already in use " & _
                                  "for IP address '" & m_sHostIp & "'. So '" & sTestNewHostName & "' " & _
                                  "will be used as name alternativly.", _
                                  2)

            tbNewHostName.Text = sTestNewHostName
            j = j + 1
          End While

          m_sHostName = tbNewHostName.Text
          ' A new row with only the name; its IP is filled in state 2 through tbIpAddress, whose
          ' handler writes into the selected row.
          p_oHosts.SetSubItem(lbHostNames.Items.Count + 1, HTCOLS.HT_HOSTNAME, tbNewHostName.Text)
          StoreHostTab()
        End If

        ' This selection matters: the control assignments in state 2 write into whichever row is
        ' selected.
        AccVbLib.AccVb_SelectListboxItem(lbHostNames, m_sHostName, False)

        m_lCheckHostTabState = 2
        Timer1.Start()

      ' State 2: setting tbIpAddress writes this PC's IP into its selected row.
      ' UpdateHostServiceList then only adds this program's tokens and never unchecks other
      ' services.
      Case 2
        'CheckHostTabState = 2: check for my services tokens and properties:

        Timer1.Stop()

        'show my IP address:
        tbIpAddress.Text = m_sHostIp

        'check if my services are all in my hosts table:
        UpdateHostServiceList(m_sMyServiceTokens, True)

        'set the RCP port and password if set by clients argument
        If Len(m_sTcpPort) > 0 Then
          ' Only a non-empty caller value replaces the row's port; the TextChanged handler then
          ' writes and stores it.
          tbTcpPort.Text = m_sTcpPort
        End If
        If Len(m_sRcpPwd) > 0 Then
          ' Only a non-empty caller value replaces the row's password; the TextChanged handler
          ' then writes and stores it.
          tbRcpPwd.Text = m_sRcpPwd
        End If

        '===========================================================================
        'HOST TABLE STATE machine must be changed for a GUI after last Timer activity:
        m_lCheckHostTabState = 3

        'start timer to enable loading form:
        Timer1.Start()
        'NOTE: As GUI has been loaded, the following code will not be immediatly interpreted 
        '      but when Timer fires another line!  
        '===========================================================================

      Case 3
        'CheckHostTabState = 3: check my host state (signal GUI if necessary)

        Timer1.Stop()

        ' State 3: each token must be both defined and present in this PC's row; the empty parts
        ' from the wrapping commas are skipped.
        asMyServices = Split(m_sMyServiceTokens, ",")

        'collect all available services of this host:
        sHostServices = "," & GetHostServices() & ","

        'check if all my service types were declared in host table:
        For lIdx = 0 To UBound(asMyServices)
          If Len(asMyServices(lIdx)) > 0 Then

            'first check if service token is within the service definitions:
            bFound = False
            ' A token missing from the definitions has no checkbox, so it can only be reported as
            ' an error, not added.
            For i = 1 To UBound(m_asServiceTokens)
              If m_asServiceTokens(i) = asMyServices(lIdx) Then
                'found!
                bFound = True
                Exit For
              End If
            Next

            If bFound Then
              If InStr(1, sHostServices, "," & asMyServices(lIdx) & ",") = 0 Then

                ' Each new line is put in front, so the latest finding comes first.
                s_sHostTabInfo = f_ml.GetText(51, _
                                           "Für diesen PC (%0:%1) ist noch nicht der Diensttyp %2 eingetragen.\n", _
                                           New String() {m_sHostName, _
                                                         m_sHostIp, _
                                                         asMyServices(lIdx)}) _
                            & s_sHostTabInfo
              End If
            Else
              'Service token is not listed in the service definitions:
              AccVbLib.AccVb_Msg(Me, AccVbLib.MSGLEVEL.MSGLEVEL_ERROR, _
                          f_ml.GetRow(48, "Host-Tabellen-Editor"), _
                          f_ml.GetText(57, _
                                       "Der von dieser Anwendung gewünschte Diensttyp '%0' ist in der Host-Tabelle nicht vorgesehen.", _
                                       New String() {asMyServices(lIdx)}), _
                                       "?")
            End If
          End If
        Next

        ' Any finding leads to states 4 and 5 with the form visible; otherwise state 6 is set and
        ' the termination below runs in this same call.
        If Len(s_sHostTabInfo) Then
          'Host table load error:
          s_sHintList = f_ml.GetText(59, _
                                     "HINWEIS:\n" & _
                                     "Fehler beim Laden der Host-Tabelle '%0' gefunden", _
                                     New String() {m_sHostTabFileName}) & ":" & vbLf & vbLf & _
                                     s_sHostTabInfo & vbLf & vbLf & _
                                     f_ml.GetText(61, _
                                                  "%APPFAMILY% hilft Ihnen mit dem folgenden Formular, die Host-Tabelle zu bearbeiten ...")

          ' The hint is logged even when silent mode suppresses the message box in state 5.
          AccVbLib.LogMgr.LogMsg(Me, s_sHintList, 2)

          '===========================================================================
          'HOST TABLE STATE machine must be changed for a GUI after last Timer activity:
          Me.WindowState = FormWindowState.Normal
          Me.Show()

          m_lCheckHostTabState = 4

          'start timer to enable loading form BEFORE MessageBox is shown:
          Timer1.Start()
          'NOTE: The following code will not be immediatly interpreted 
          '      but when Timer fires another line!  
          '===========================================================================

        Else
          ' No findings: the form is hidden at once and ready is raised below.
          m_lCheckHostTabState = 6
        End If

      Case 4
        'CheckHostTabState = 4: select my host name by default if existing:

        Timer1.Stop()

        ' Selects this PC's row again now that the form is visible.
        AccVbLib.AccVb_SelectListboxItem(lbHostNames, m_sHostName)

        m_lCheckHostTabState = 5
        Timer1.Start()

      Case 5
        'CheckHostTabState = 5: enable user to manually adjust host table:

        Timer1.Stop()

        ' State 5: after the hint, the form is hidden and reopened modally, so the user edits the
        ' table before the machine ends.
        If Not AccVbLib.AccVb_SilentMode Then
          MsgBox(s_sHintList, _
                 MsgBoxStyle.OkOnly, _
                 AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(62, "Hinweise zur Host-Tabelle"))
        End If
        Me.Hide()

        ' Returns once the form is hidden again, through OK or through the close handler, which
        ' cancels the close and hides the form.
        Me.ShowDialog()

        'get name as user may have changed it:
        m_sHostName = GetNameFromIpAddress(m_sHostIp)

        'reset this formatting indicator and leave:
        m_lCheckHostTabState = 6

    End Select

    'general termination:
    If m_lCheckHostTabState = 6 Then
      ' Reached from state 3 (no findings) and from state 5; it restores the window state saved in
      ' state 0.
      Me.Hide()
      Me.WindowState = s_oWindowState
      RaiseEvent evHostTabReady(m_sHostName, m_sHostIp)
    End If

  End Sub

  ''' <summary>
  ''' Fills p_oHosts from the file, raises evHostTabChanged when the text changed, checks every row
  ''' and returns the findings as lines ending in vbCr, or "" when there are none. Rows with neither
  ''' name nor IP are removed from the list but not written back here.
  ''' </summary>
  Protected Function LoadHostTab() As String

    ' Text of the last load, kept across calls for change detection.
    Static s_sStoredHostTabList As String = ""

    Dim sHostName As String
    Dim sHostServices As String
    Dim oIps As AccVbLib.cStringList
    Dim lIdx As Integer
    Dim i As Integer
    Dim oStr As System.Text.StringBuilder

    LoadHostTab = ""
    oStr = New System.Text.StringBuilder
    sHostName = ""
    sHostServices = ""

    'check for host table file
    If Len(m_sHostTabFileName) = 0 Then
      oStr.Append(f_ml.GetText(63, "Kein Dateiname für Host-Tabelle angegeben.") & vbCr)

    ElseIf Len(Dir(m_sHostTabFileName)) = 0 Then
      oStr.Append(f_ml.GetText(69, _
                              "Host-Tabellen-Datei '%0' nicht gefunden.", _
                              New String() {m_sHostTabFileName}) & vbCr)
    Else

      'ALL new Host-files will be encrypted.
      'loading a version of Host-files V1.0 might need to be tried unencrypted!

      'First try to load with encryption, then try unencrypted,    
      'then try again with the other type to avoid losing control (in case of file error):
      chbEncryption.CheckState = CheckState.Checked
      ' The encrypted load is tried first; if Load returns False, the file is read again without a
      ' key and the checkbox is cleared, so the next store keeps it plain.
      p_oHosts.SetKey(HOSTTABKEY)
      If Not p_oHosts.Load(m_sHostTabFileName, True) Then
        chbEncryption.CheckState = CheckState.Unchecked
        p_oHosts.SetKey("")
        p_oHosts.Load(m_sHostTabFileName, True)
      End If

      ' GetSeparatorCount serves as the row count, so a trailing CRLF makes the last row count
      ' too; the change check below compares this normalised text.
      If Strings.Right(p_oHosts.sList, 2) <> vbCrLf Then
        p_oHosts.sList = p_oHosts.sList & vbCrLf
      End If


      'Fire event if host table was changed, but at least initialise event classes:
      If s_sStoredHostTabList <> p_oHosts.sList Then
        s_sStoredHostTabList = p_oHosts.sList
        RaiseEvent evHostTabChanged()
      End If

      'now check each host entry:
      oIps = New AccVbLib.cStringList
      oIps.sSeparator = "."
      ' Walks backwards so RemoveItem doesn't shift rows that haven't been visited yet.
      For lIdx = p_oHosts.GetSeparatorCount() To 1 Step -1

        'empty line:
        sHostName = p_oHosts.GetSubItem(lIdx, HTCOLS.HT_HOSTNAME)
        oIps.sList = p_oHosts.GetSubItem(lIdx, HTCOLS.HT_IPADDRESS)
        sHostServices = p_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES)

        'host table error correction:
        If Len(sHostName) = 0 AndAlso Len(oIps.sList) = 0 Then
          'remove empty line:
          p_oHosts.RemoveItem(lIdx)

        ElseIf Len(sHostName) = 0 Then
          oStr.Append(f_ml.GetText(64, _
                                   "Kein Hostname für IP-Adresse '%0' eingetragen.", _
                                   New String() {oIps.sList}) & vbCr)
        ElseIf Len(oIps.sList) = 0 Then
          oStr.Append(f_ml.GetText(66, _
                                   "Keine IP-Adresse für Host '%0' eingetragen.", _
                                   New String() {sHostName}) & vbCr)
        ElseIf Len(sHostServices) = 0 Then
          oStr.Append(f_ml.GetText(67, _
                                   "Kein Diensttyp für Host '%0' eingetragen.", _
                                   New String() {sHostName}) & vbCr)
        ElseIf oIps.GetSeparatorCount() <> 3 Then
          oStr.Append(f_ml.GetText(68, _
                                   "Unzulässiges Format bei IP-Adresse für Host '%0'.", _
                                   New String() {sHostName}) & vbCr)
        Else
          ' Compares against every other row, so one duplicate pair is reported once from each
          ' side, e.g. two rows named "A" give two messages.
          For i = 1 To p_oHosts.GetSeparatorCount()
            If lIdx <> i Then
              'check if current host name(lIdx) occurs in another entry:
              If p_oHosts.GetSubItem(i, HTCOLS.HT_HOSTNAME) = sHostName Then
                oStr.Append(f_ml.GetText(70, _
                                         "Der Hostname '%0' kommt mehrfach vor.", _
                                         New String() {sHostName}) & vbCr)
              End If

              'and if related IP-Adress occurs in another entry:
              If p_oHosts.GetSubItem(i, HTCOLS.HT_IPADDRESS) = oIps.sList Then
                oStr.Append(f_ml.GetText(72, _
                                         "Die IP-Adresse '%0' kommt mehrfach vor.", _
                                         New String() {oIps.sList}) & vbCr)
              End If
            End If
          Next
        End If
      Next
      AccVbLib.cObjectMgr.DisposeObj(oIps)
    End If

    LoadHostTab = oStr.ToString()

  End Function

  ''' <summary>
  ''' The file is written with or without the key according to the checkbox, then the list box is
  ''' refreshed.
  ''' </summary>
  Private Sub StoreHostTab()

    If chbEncryption.CheckState = CheckState.Checked Then
      p_oHosts.SetKey(HOSTTABKEY)
    Else
      p_oHosts.SetKey("")
    End If
    p_oHosts.Store(m_sHostTabFileName)

    UpdateDisplay()

  End Sub
  ''' <summary>
  ''' Rebuilds lbHostNames only when the list text differs from the last rebuild, keeping the
  ''' selected item (by text) and the IP cursor.
  ''' </summary>
  Protected Sub UpdateDisplay()

    Static s_sStoredHostList As String = ""

    Dim lCursor As Integer
    Dim sSelectedItem As String
    Dim i As Integer

    ' When the list text is empty at the first call, it matches the initial "" and nothing is
    ' rebuilt.
    If s_sStoredHostList = p_oHosts.sList Then
      Exit Sub
    End If
    s_sStoredHostList = p_oHosts.sList

    m_bDisableGuiEventHandler = True
    sSelectedItem = lbHostNames.SelectedItem
    ' Each IP keystroke stores and rebuilds, and the refill resets tbIpAddress, so the cursor
    ' position is restored afterwards.
    lCursor = tbIpAddress.SelectionStart

    lbHostNames.Items.Clear()
    For i = 1 To p_oHosts.GetSeparatorCount()
      lbHostNames.Items.Add(p_oHosts.GetSubItem(i, HTCOLS.HT_HOSTNAME))
    Next
    If lbHostNames.Items.Count > 0 Then
      If Len(sSelectedItem) Then
        AccVbLib.AccVb_SelectListboxItem(lbHostNames, sSelectedItem)
      End If
      ' With no previous selection, or one that no longer exists, the first host is selected.
      If lbHostNames.SelectedIndex < 0 Then
        lbHostNames.SelectedIndex = 0
      End If
    End If

    tbIpAddress.SelectionStart = lCursor
    m_bDisableGuiEventHandler = False

  End Sub

  ''' <summary>
  ''' sMyServiceTypes must already be wrapped in commas. With bOnlyAddServices True, listed services
  ''' get checked and nothing is unchecked; e.g. ",A," with B checked leaves A and B checked.
  ''' </summary>
  Private Sub UpdateHostServiceList(ByVal sMyServiceTypes As String, Optional ByVal bOnlyAddServices As Boolean = False)

    Dim bServiceOfferedByThisHost As Boolean
    Dim bAnyUpdate As Boolean
    Dim i As Integer

    bAnyUpdate = False
    For i = 1 To UBound(m_asServiceTokens)
      bServiceOfferedByThisHost = InStr(1, _
                                        sMyServiceTypes, _
                                        "," & m_asServiceTokens(i) & ",") <> 0

      ' With bOnlyAddServices False, every service is set to match the list; with True, only the
      ' listed ones are touched.
      If Not bOnlyAddServices Or bServiceOfferedByThisHost Then
        'Preset or remove checkbox only if: 
        ' - used to add (and not reset automatically) OR
        ' - service is offered by current PC
        If bServiceOfferedByThisHost <> lbServices.GetItemChecked(i - 1) Then
          lbServices.SetItemChecked(i - 1, bServiceOfferedByThisHost)
          bAnyUpdate = True
        End If
      End If
    Next

    ' Checking items doesn't fire SelectedIndexChanged, so the handler is called directly to write
    ' the token list into the selected row and store it.
    If bAnyUpdate Then
      'update service tokens list for later internal acceptence of new services
      lbServices_SelectedIndexChanged(Me, EventArgs.Empty)
    End If

  End Sub
#End Region

#Region "Lokale Methoden "
  ''' <summary>
  ''' Removes the selected row without asking and stores the file at once.
  ''' </summary>
  Private Sub DeleteHost()

    If lbHostNames.SelectedIndex < 0 Then
      If Not AccVbLib.AccVb_SilentMode Then
        MsgBox(f_ml.GetText(29, _
                            "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder gelöscht werden soll!"), _
               MsgBoxStyle.OkOnly, _
               AccVbLib.AccVb_AppFamily & " - " & f_ml.GetRow(30, "Hosteintrag löschen"))
      End If
    Else

      p_oHosts.RemoveItem(lbHostNames.SelectedIndex + 1)
      StoreHostTab()
    End If

  End Sub

  ''' <summary>
  ''' Returns colFind of the first row whose colSearch equals sSearch; "" is returned both for no
  ''' match and for an empty cell.
  ''' </summary>
  Private Function GetColEntryBySearch(ByVal sSearch As String, _
                                       ByVal colSearch As HTCOLS, _
                                       ByVal colFind As HTCOLS) As String

    Dim i As Integer

    i = GetColIndexBySearch(sSearch, colSearch)
    If i > 0 Then
      Return p_oHosts.GetSubItem(i, colFind)
    Else
      Return ""
    End If

  End Function

  ''' <summary>
  ''' Returns the 1-based row number, or 0 for no match or while p_oHosts is still Nothing.
  ''' </summary>
  Private Function GetColIndexBySearch(ByVal sSearch As String, ByVal colSearch As HTCOLS) As Integer

    Dim i As Integer

    If p_oHosts Is Nothing Then
      Return 0
    End If

    'normal procedure:
    For i = 1 To p_oHosts.GetSeparatorCount()
      If p_oHosts.GetSubItem(i, colSearch) = sSearch Then
        Return i
      End If
    Next

    Return 0

  End Function

#End Region

End Class
