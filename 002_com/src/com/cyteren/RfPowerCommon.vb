Namespace com.cyteren
Friend Class RfPowerCommon

    Friend Shared Function CheckIsValid(rfPower As Integer) As CheckValidResult
        Dim result As New CheckValidResult()
        If rfPower >= 1 AndAlso rfPower <= 27 Then
            result = CheckValidResult.IsValidObject
        Else
            result.SetInValid("RF Power must be within the range 1 ~ 27.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads the byte as signed, adds 27 to zero or negative values, then clamps the result to
    ''' 1–27. For example, 0x00 gives 27, 0xFE (−2) gives 25, and 0x1E (30) gives 27.
    ''' </summary>
    Friend Shared Function ByteToValue(value As Byte) As Integer
        Dim result As Integer = SByteToInteger(value And &HFF)
        If result <= 0 Then
            result += 27
        End If
        If result > 27 Then
            result = 27
        ElseIf result < 1 Then
            result = 1
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(RfPower As Integer) As Byte
        ' Stored as a two's-complement byte, so 20 becomes 0x14. A value that passed CheckIsValid
        ' is positive and is stored as is.
        Return IntegerToSByte(RfPower)
    End Function

#Region "Private Method"

    ''' <summary>
    ''' Maps 128–255 onto −128 to −1; for example, 200 becomes −56.
    ''' </summary>
    Private Shared Function SByteToInteger(bValue As Byte) As Integer
        Dim iValue As Integer = bValue
        If iValue > 127 Then
            iValue = iValue - 256
        End If
        Return iValue
    End Function

    ''' <summary>
    ''' The inverse of SByteToInteger: −56 becomes 200.
    ''' </summary>
    Private Shared Function IntegerToSByte(iValue As Integer) As Byte
        If iValue < 0 Then
            iValue = iValue + 256
        End If

        Dim bValue As Byte = Nothing
        Try
            bValue = CByte(iValue And &HFF)
        Catch ex As Exception

        End Try
        Return bValue
    End Function

#End Region

End Class
End Namespace
