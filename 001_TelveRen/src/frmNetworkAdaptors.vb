Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' Lists this PC's network adapters with their IPv4 addresses and lets the user pick the address
''' the application family uses (shown by HostTab when several addresses come into question).
''' </summary>
Public Class frmNetworkAdaptors
    Inherits AccVbLib.AccVbForm

    Public labHint As New Label With {.Dock = DockStyle.Top, .Height = 80}
    Private WithEvents lbAdaptors As New ListBox With {.Dock = DockStyle.Fill}
    Private WithEvents cbOK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
    Private m_lsIps As New List(Of String)

    Public Sub New()
        Text = "Netzwerkadapter"
        ClientSize = New Size(480, 300)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(lbAdaptors)
        Controls.Add(labHint)
        Controls.Add(cbOK)
        AcceptButton = cbOK
    End Sub

    ''' <summary>The IPv4 addresses of the adapters that are up, loopback left out, one per line.</summary>
    Public Function GetList() As AccVbLib.cStringList
        Dim oList As New AccVbLib.cStringList
        lbAdaptors.Items.Clear()
        m_lsIps.Clear()
        For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If nic.OperationalStatus <> OperationalStatus.Up OrElse nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            For Each uni As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                If uni.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                oList.sList &= uni.Address.ToString & oList.sSeparator
                m_lsIps.Add(uni.Address.ToString)
                lbAdaptors.Items.Add(uni.Address.ToString & "  -  " & nic.Name & " (" & nic.Description & ")")
            Next
        Next
        Return oList
    End Function

    ''' <summary>The address picked in the dialog, or "" when none was picked.</summary>
    Public Function GetSelectedIp() As String
        If DialogResult <> DialogResult.OK OrElse lbAdaptors.SelectedIndex < 0 Then Return ""
        Return m_lsIps(lbAdaptors.SelectedIndex)
    End Function

    Private Sub lbAdaptors_DoubleClick(sender As Object, e As EventArgs) Handles lbAdaptors.DoubleClick
        cbOK.PerformClick()
    End Sub
End Class
