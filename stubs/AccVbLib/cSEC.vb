' Part of the AccVbLib stand-in: symmetric, deterministic encoding under a key string (AES-256-CBC,
' key and IV derived from the key string), and the per-connection AES of an encrypted socket.
Imports System.Security.Cryptography
Imports System.Text

Public Class cSEC
    Implements IDisposable

    Private ReadOnly m_aes As Aes = Aes.Create()

    Public Sub New(sKey As String)
        Using sha As SHA256 = SHA256.Create()
            Dim abyKey() As Byte = sha.ComputeHash(Encoding.UTF8.GetBytes(sKey))
            m_aes.Key = abyKey
            m_aes.IV = sha.ComputeHash(abyKey).Take(16).ToArray
        End Using
    End Sub

    Public Function Encode(ByRef aby As Byte()) As Boolean
        Using enc As ICryptoTransform = m_aes.CreateEncryptor()
            aby = enc.TransformFinalBlock(aby, 0, aby.Length)
        End Using
        Return True
    End Function

    ''' <summary>The cp1252 bytes of s, encoded, as one character per byte.</summary>
    Public Function Encode(ByRef s As String) As Boolean
        Dim aby() As Byte = Encoding.GetEncoding(1252).GetBytes(s)
        Encode(aby)
        s = New String(aby.Select(Function(b) ChrW(b)).ToArray)
        Return True
    End Function

    ''' <summary>False when the bytes were not encoded under this key.</summary>
    Public Function Decode(ByRef aby As Byte(), bShowErrors As Boolean) As Boolean
        Try
            Using dec As ICryptoTransform = m_aes.CreateDecryptor()
                aby = dec.TransformFinalBlock(aby, 0, aby.Length)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_aes.Dispose()
    End Sub
End Class

''' <summary>AES for one connection: each packet is a fresh IV followed by the ciphertext.</summary>
Public Class cAesManager
    Implements IDisposable

    Private ReadOnly m_aes As Aes = Aes.Create()

    Public Property LastError As String = ""

    Public Sub New(abyKey As Byte())
        Using sha As SHA256 = SHA256.Create()
            m_aes.Key = sha.ComputeHash(abyKey)
        End Using
    End Sub

    Public Function Encrypt(aby As Byte()) As Byte()
        Try
            m_aes.GenerateIV()
            Using enc As ICryptoTransform = m_aes.CreateEncryptor()
                Return m_aes.IV.Concat(enc.TransformFinalBlock(aby, 0, aby.Length)).ToArray
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Decrypt(aby As Byte()) As Byte()
        Try
            Using dec As ICryptoTransform = m_aes.CreateDecryptor(m_aes.Key, aby.Take(16).ToArray)
                Return dec.TransformFinalBlock(aby, 16, aby.Length - 16)
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_aes.Dispose()
    End Sub
End Class
