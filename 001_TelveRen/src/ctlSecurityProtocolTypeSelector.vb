' A ComboBox that lists every name of SecurityProtocolType and turns the chosen text back into
' that enum value. The list is rebuilt when the handle is created and each time the control
' becomes visible. The first entry is selected only when the control has no text. The tooltip text
' comes from a language-dependent row lookup, which the library's language event refreshes.
Imports System.Net
Imports System.Windows.Forms

Public Class ctlSecurityProtocolTypeSelector
    Inherits ComboBox
    Friend WithEvents ToolTip1 As ToolTip = New ToolTip

    ''' <summary>
    ''' Subscribing here and removing the handler in Disposed keeps the tooltip following the
    ''' application language while the control exists. A recreated handle replaces the subscription.
    ''' </summary>
    Private Sub ctlSecurityProtocolTypeSelector_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        RemoveHandler AccVbLib.evLanguage, AddressOf LanguageHandler
        AddHandler AccVbLib.evLanguage, AddressOf LanguageHandler
        LanguageHandler()

        PopulateList()
    End Sub

    Private Sub ctlSecurityProtocolTypeSelector_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Visible Then
            PopulateList()
        End If
    End Sub

    Private Sub ctlSecurityProtocolTypeSelector_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        RemoveHandler AccVbLib.evLanguage, AddressOf LanguageHandler
    End Sub

    Private Sub PopulateList()
        Items.Clear()

        For Each sName As String In System.Enum.GetNames(GetType(SecurityProtocolType))
            Items.Add(sName)
        Next
        ' The first enum name becomes the default only when Text is empty, so any existing text is
        ' left as it is after the rebuild.
        If Len(Text) = 0 Then
            SelectedIndex = 0
        End If
    End Sub

    Private Sub LanguageHandler()
        ToolTip1.SetToolTip(Me, f_ml.GetRow(71, "SecurityProtocolType"))
    End Sub


    Public Function GetSelectedSecurityProtcolType() As SecurityProtocolType
        GetSelectedSecurityProtcolType = SecurityProtocolType.SystemDefault

        ' Len(Text) is used as a Boolean here, so any non-empty text is parsed. Empty text, or
        ' text that Enum.Parse rejects, gives SystemDefault.
        If Len(Text) Then
            Try
                GetSelectedSecurityProtcolType = System.Enum.Parse(GetType(SecurityProtocolType), Text)
            Catch ex As Exception
                GetSelectedSecurityProtcolType = SecurityProtocolType.SystemDefault
            End Try
        End If
    End Function
End Class
