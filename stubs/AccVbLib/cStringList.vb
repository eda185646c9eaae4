' Part of the AccVbLib stand-in: a list of items joined by a separator. Items are key=value pairs
' (GetValue) or rows of fields split by sOperator (GetSubItem); a key makes Store encrypt the file.
Imports System.IO
Imports System.Text

Public Class cStringList
    Implements IDisposable

    Private Const MAGIC As String = "ACCVBSL1"
    Private m_sKey As String = ""

    Public Property sList As String = ""
    Public Property sSeparator As String = vbCrLf
    Public Property sOperator As String = "="

    Public Sub New()
    End Sub

    Public Sub New(sList As String, sSeparator As String)
        Me.sList = sList
        Me.sSeparator = sSeparator
    End Sub

    Private Function Items() As List(Of String)
        Dim lst As New List(Of String)
        If Len(sList) = 0 Then Return lst
        lst.AddRange(Split(sList, sSeparator))
        If sList.EndsWith(sSeparator) Then lst.RemoveAt(lst.Count - 1)
        Return lst
    End Function

    Private Sub SetItems(lst As List(Of String))
        Dim sb As New StringBuilder
        For Each s As String In lst
            sb.Append(s).Append(sSeparator)
        Next
        sList = sb.ToString
    End Sub

    ''' <summary>The value after the first operator of the first item with this key, else sDefault.</summary>
    Public Function GetValue(sKey As String, Optional sDefault As String = Nothing) As String
        For Each sItem As String In Split(sList, sSeparator)
            Dim i As Integer = sItem.IndexOf(sOperator)
            If i >= 0 AndAlso sItem.Substring(0, i) = sKey Then Return sItem.Substring(i + sOperator.Length)
        Next
        Return sDefault
    End Function

    Public Function ExistValue(sKey As String) As Boolean
        Return GetValue(sKey) IsNot Nothing
    End Function

    Public Function GetSeparatorCount() As Integer
        If Len(sList) = 0 Then Return 0
        Return Split(sList, sSeparator).Length - 1
    End Function

    ''' <summary>Item i, counted from 1; "" when there is none.</summary>
    Public Function GetItem(i As Integer) As String
        Dim asItem() As String = Split(sList, sSeparator)
        If i < 1 OrElse i > asItem.Length Then Return ""
        Return asItem(i - 1)
    End Function

    Public Function GetSubItem(iRow As Integer, iCol As Integer) As String
        Dim asField() As String = Split(GetItem(iRow), sOperator)
        If iCol < 1 OrElse iCol > asField.Length Then Return ""
        Return asField(iCol - 1)
    End Function

    ''' <summary>Row count + 1 appends a row; missing fields are added empty.</summary>
    Public Sub SetSubItem(iRow As Integer, iCol As Integer, s As String)
        If iRow < 1 OrElse iCol < 1 Then Return
        Dim lst As List(Of String) = Items()
        While lst.Count < iRow
            lst.Add("")
        End While
        Dim lsField As New List(Of String)(Split(lst(iRow - 1), sOperator))
        While lsField.Count < iCol
            lsField.Add("")
        End While
        lsField(iCol - 1) = s
        lst(iRow - 1) = String.Join(sOperator, lsField)
        SetItems(lst)
    End Sub

    Public Sub SwapItems(i As Integer, j As Integer)
        Dim lst As List(Of String) = Items()
        If i < 1 OrElse j < 1 OrElse i > lst.Count OrElse j > lst.Count Then Return
        Dim s As String = lst(i - 1)
        lst(i - 1) = lst(j - 1)
        lst(j - 1) = s
        SetItems(lst)
    End Sub

    Public Sub RemoveItem(i As Integer)
        Dim lst As List(Of String) = Items()
        If i < 1 OrElse i > lst.Count Then Return
        lst.RemoveAt(i - 1)
        SetItems(lst)
    End Sub

    ''' <summary>An empty key stores and loads plain text.</summary>
    Public Sub SetKey(sKey As String)
        m_sKey = If(sKey, "")
    End Sub

    ''' <summary>False when the file is missing or does not fit the key.</summary>
    Public Function Load(sFile As String, bShowErrors As Boolean) As Boolean
        Dim sText As String
        Try
            sText = File.ReadAllText(sFile, AccVb_Encoding)
        Catch ex As Exception
            Return False
        End Try
        If Len(m_sKey) = 0 Then
            If sText.StartsWith(MAGIC) Then Return False
            sList = sText
            Return True
        End If
        If Not sText.StartsWith(MAGIC & vbCrLf) Then Return False
        Try
            Dim aby() As Byte = Convert.FromBase64String(sText.Substring(MAGIC.Length + 2))
            Using sec As New cSEC(m_sKey)
                If Not sec.Decode(aby, False) Then Return False
            End Using
            sText = AccVb_Encoding.GetString(aby)
        Catch ex As Exception
            Return False
        End Try
        If Not sText.StartsWith(MAGIC) Then Return False
        sList = sText.Substring(MAGIC.Length)
        Return True
    End Function

    Public Sub Store(sFile As String)
        Dim sText As String = sList
        If Len(m_sKey) <> 0 Then
            Dim aby() As Byte = AccVb_Encoding.GetBytes(MAGIC & sList)
            Using sec As New cSEC(m_sKey)
                sec.Encode(aby)
            End Using
            sText = MAGIC & vbCrLf & Convert.ToBase64String(aby)
        End If
        File.WriteAllText(sFile, sText, AccVb_Encoding)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>Part of the AccVbLib stand-in: collects text fragments and raises each complete line without its separator.</summary>
Public Class cDefragLines
    Inherits cAccVbClass

    Private ReadOnly m_sSeparator As String = vbCrLf
    Private ReadOnly m_sb As New StringBuilder

    Public Event evLineComplete(ByRef sLine As String)

    Public Sub New()
    End Sub

    Public Sub New(sSeparator As String, b1 As Boolean, b2 As Boolean)
        m_sSeparator = sSeparator
    End Sub

    Public Sub Analyse(sData As String)
        m_sb.Append(sData)
        Do While Not IsDisposed()
            Dim s As String = m_sb.ToString
            Dim i As Integer = s.IndexOf(m_sSeparator)
            If i < 0 Then Exit Do
            m_sb.Remove(0, i + m_sSeparator.Length)
            Dim sLine As String = s.Substring(0, i)
            RaiseEvent evLineComplete(sLine)
        Loop
    End Sub
End Class
