Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class GSensorEnableSRSeries
    Inherits AgentBase

    Friend Sub New(um800l As UM800L)
        MyBase.New(um800l)
    End Sub

    ''' <summary>
    ''' This agent holds no cached data, so there is nothing to clear.
    ''' </summary>
    Friend Overrides Sub ClearMemory()

    End Sub

    Friend Shared Function CheckIsValid(enable As Boolean) As CheckValidResult
        Dim result As New CheckValidResult()
        ' Every Boolean is accepted.
        result.SetValid()
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte()) As Boolean
        Dim result As Boolean = False
        ' Only a two-byte array is decoded; Nothing or any other length reads as disabled.
        If eepromByte IsNot Nothing AndAlso eepromByte.Length = 2 Then
            ' The two bytes form a big-endian value, and any nonzero value, such as 0x0100, counts
            ' as enabled.
            Dim value As Integer = (CInt(eepromByte(0)) << 8) Or eepromByte(1)
            If value = 0 Then
                result = False
            Else
                result = True
            End If
        End If

        Return result
    End Function

    Friend Shared Function ValueToByte(enable As Boolean) As Byte()
        If enable = False Then
            ' Written as the big-endian 16-bit value 0 or 1, which ByteToValue reads back as the
            ' same Boolean.
            Return {0, 0}
        Else
            Return {0, 1}
        End If
    End Function
End Class
End Namespace
