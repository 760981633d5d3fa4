Namespace CYTEREN.UHF
    ''' <summary>
    ''' A tick-count timer: IsTimeout turns True once i milliseconds have passed since the last
    ''' Reset. Setting i restarts it.
    ''' </summary>
    Public Class Timeout
        Private m_iInterval As Integer
        Private m_iStart As Integer = Environment.TickCount

        Public Sub New()
        End Sub

        Public Sub New(ByVal iMilliseconds As Integer)
            m_iInterval = iMilliseconds
        End Sub

        Public Property i As Integer
            Get
                Return m_iInterval
            End Get
            Set(ByVal value As Integer)
                m_iInterval = value
                Reset()
            End Set
        End Property

        Public Sub Reset()
            m_iStart = Environment.TickCount
        End Sub

        Public ReadOnly Property IsTimeout As Boolean
            Get
                Return (CLng(Environment.TickCount) - m_iStart + &H100000000L) Mod &H100000000L >= m_iInterval
            End Get
        End Property
    End Class
End Namespace
