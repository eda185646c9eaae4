' Part of the AccVbLib stand-in: language texts. A language file holds lines "id<TAB>text" and may
' start with "version<TAB>x.y.z.w"; without a usable file the callers' default texts are used.
Imports System.IO

Public Class cMultiLang
    Private ReadOnly m_dicRows As New Dictionary(Of Integer, String)

    Public Sub New(sFile As String, sMinVer As String, bErrMsg As Boolean)
        If Not File.Exists(sFile) Then Return
        Try
            For Each sLine As String In File.ReadAllLines(sFile, AccVb_Encoding)
                Dim asPart() As String = Split(sLine, vbTab, 2)
                If asPart.Length < 2 Then Continue For
                If asPart(0) = "version" Then
                    If Len(sMinVer) > 0 AndAlso Not AccVb_CheckVersion(asPart(1), sMinVer, MSGLEVEL.ML_Warning) Then
                        If bErrMsg Then AccVb_Msg(Me, MSGLEVEL.ML_Warning, "Sprachdatei", sFile & " ist älter als " & sMinVer)
                        Return
                    End If
                ElseIf IsNumeric(asPart(0)) Then
                    m_dicRows(CInt(asPart(0))) = asPart(1)
                End If
            Next
        Catch ex As Exception
            m_dicRows.Clear()
            If bErrMsg Then AccVb_Msg(Me, MSGLEVEL.ML_Warning, "Sprachdatei", ex.Message)
        End Try
    End Sub

    Public Function GetRow(iId As Integer, sDefault As String) As String
        Dim s As String = Nothing
        If m_dicRows.TryGetValue(iId, s) Then Return s
        Return sDefault
    End Function

    ''' <summary>The row with %0, %1... replaced by the arguments, %APPFAMILY%, and \n, \t, \r as line breaks and tabs.</summary>
    Public Function GetText(iId As Integer, sDefault As String, ParamArray aArgs() As Object) As String
        Dim s As String = GetRow(iId, sDefault)
        For i As Integer = aArgs.Length - 1 To 0 Step -1
            s = s.Replace("%" & i, CStr(aArgs(i)))
        Next
        Return s.Replace("%APPFAMILY%", AccVb_AppFamily).Replace("\n", vbLf).Replace("\t", vbTab).Replace("\r", vbCrLf)
    End Function

    ''' <summary>Sets text and tooltip of each control whose Tag is "#textId#;#tooltipId#" (either part may be empty).</summary>
    Public Sub Translate(ctls As Control.ControlCollection, tt As ToolTip)
        For Each ctl As Control In ctls
            Dim asTag() As String = Split(If(TryCast(ctl.Tag, String), ""), ";")
            If asTag(0).Length > 2 AndAlso asTag(0).StartsWith("#") Then
                ctl.Text = GetRow(CInt(asTag(0).Trim("#"c)), ctl.Text)
            End If
            If asTag.Length > 1 AndAlso asTag(1).Length > 2 AndAlso tt IsNot Nothing Then
                tt.SetToolTip(ctl, GetRow(CInt(asTag(1).Trim("#"c)), tt.GetToolTip(ctl)))
            End If
            Translate(ctl.Controls, tt)
        Next
    End Sub
End Class
