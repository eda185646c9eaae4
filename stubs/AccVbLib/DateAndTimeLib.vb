' Part of the AccVbLib stand-in: time helpers. The canonic time is 17 characters of UTC,
' yyyyMMddHHmmssfff.
Imports System.Globalization

Public Module DateAndTimeLib
    Private Const CANONIC As String = "yyyyMMddHHmmssfff"

    ''' <summary>Monotonic whole seconds; only differences are meaningful.</summary>
    Public Function DAT_GetCurrentSecond() As Long
        Return Stopwatch.GetTimestamp() \ Stopwatch.Frequency
    End Function

    Public Function DAT_GetElapsedOperatingTime() As String
        Return (Date.Now - Process.GetCurrentProcess().StartTime).ToString("d\.hh\:mm\:ss")
    End Function

    Public Function DAT_GetCurrentTimeInCanonicFormat() As String
        Return Date.UtcNow.ToString(CANONIC, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The UTC time of a canonic text; Date.MinValue when it cannot be read.</summary>
    Public Function DAT_CanonicFormatToDateTime(s As String) As Date
        Dim d As Date
        If Date.TryParseExact(s, CANONIC, CultureInfo.InvariantCulture,
                              DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, d) Then Return d
        Return Date.MinValue
    End Function

    Public Function DAT_DateTimeToCanonicFormat(d As Date) As String
        If d.Kind = DateTimeKind.Local Then d = d.ToUniversalTime
        Return d.ToString(CANONIC, CultureInfo.InvariantCulture)
    End Function

    Public Function DAT_GetCurrentTimeInDisplayFormat() As String
        Return Date.Now.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function DAT_i64ToDateTime(i64 As Long) As Date
        Return New Date(i64)
    End Function
End Module

' Part of the AccVbLib stand-in.
Public Module cObjectMgr
    ''' <summary>Disposes the object when it can be disposed and sets the variable to Nothing.</summary>
    Public Sub DisposeObj(Of T As Class)(ByRef o As T)
        Dim d As IDisposable = TryCast(o, IDisposable)
        o = Nothing
        If d IsNot Nothing Then d.Dispose()
    End Sub
End Module
