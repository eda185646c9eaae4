' Holds one I/O point's on/off state and its text, starting as UNDEFINED with empty text; the
' public fields and the unchecked properties give two ways to read and write them.
Option Explicit On
Option Strict On

Public Class IOItem

    Enum STATE
        ''' <summary>
        ''' Minus one stays apart from the ON and OFF values, marking a state never set.
        ''' </summary>
        UNDEFINED = -1
        ACTIVE = 1
        INACTIVE = 0
    End Enum

    Public m_IOState As STATE   ' active: ON/OFF
    Public m_IOText As String   ' I/O text (most probably name)

    Public Sub New()
        Me.m_IOState = STATE.UNDEFINED
        Me.m_IOText = ""
    End Sub

    Public Property IOState() As STATE
        Get
            Return Me.m_IOState
        End Get
        Set(value As STATE)
            Me.m_IOState = value
        End Set
    End Property

    Public Property IOText() As String
        Get
            Return Me.m_IOText
        End Get
        Set(value As String)
            Me.m_IOText = value
        End Set
    End Property

End Class
