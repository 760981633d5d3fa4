Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class GSensorThresholdSRSeries
    Inherits AgentBase

    Friend Sub New(um800l As UM800L)
        MyBase.New(um800l)
    End Sub

    ''' <summary>
    ''' This agent holds no cached data, so there is nothing to clear.
    ''' </summary>
    Friend Overrides Sub ClearMemory()

    End Sub

    Friend Shared Function CheckIsValid(threshold As Integer) As CheckValidResult
        Dim result As New CheckValidResult()
        ' Any integer passes.
        result.SetValid()
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte()) As Integer
        If eepromByte Is Nothing Then
            ' A missing buffer reads as threshold 0.
            Return 0
        Else
            Return eepromByte.GetMsbInt(0, 2)
        End If
    End Function

    Friend Shared Function ValueToByte(threshold As Integer) As Byte()
        Dim result As Byte() = New Byte(1) {}
        ' High byte first, so 300 becomes 0x01, 0x2C, matching the two-byte read in ByteToValue.
        result(0) = (threshold >> 8) And &HFF
        result(1) = threshold And &HFF
        Return result
    End Function
End Class
End Namespace
