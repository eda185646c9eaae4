Namespace My

    Partial Friend Class MyApplication

        ''' <summary>The main window is the default instance of frmMain, which the program fills through My.Forms.</summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TorneVo.frmMain
        End Sub

    End Class

End Namespace
