Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class BleEnabledTS100Series

        ''' <summary>
        ''' Every Boolean is accepted, so the check inside ByteToValue never rejects a value.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal bleEnabled As Boolean) As CheckValidResult
            Dim valid As CheckValidResult = Nothing
            valid = CheckValidResult.IsValidObject
            Return valid
        End Function

        Friend Shared Function ByteToValue(ByVal value As Byte) As Boolean
            ' A nonzero bit 1 means enabled. Example: &H02 gives True and &HFD gives False.
            Dim rtnValue As Boolean = GetBit(value, 1) <> 0
            If Not CheckIsValid(rtnValue).Valid Then
                Return False
            End If
            Return rtnValue
        End Function

        ''' <summary>
        ''' Starts from the current byte so that bits other than bit 1 keep their settings.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal bleEnabled As Boolean, ByVal originalByteValue As Byte) As Byte
            SetBit(originalByteValue, 1, If(bleEnabled, 1, 0))
            Return originalByteValue
        End Function

    End Class
End Namespace
