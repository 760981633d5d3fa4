Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class TrimSLR810Series

        Const DefaultValue As Boolean = False

        Friend Shared Function CheckIsValid(ByVal trim As Boolean) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Active-low: a clear bit 0 means trimming is on. Example: &amp;HFE gives True and
        ''' &amp;HFF gives False.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Boolean
            Dim rtnV As Boolean = DefaultValue
            If Not GetBit(eepromByte, 0) > 0 Then rtnV = True
            Return rtnV
        End Function

        ''' <summary>
        ''' Trim clears bit 0 and no trim sets it. Pass the current byte so that its other bits keep
        ''' their settings.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal trim As Boolean, ByVal originalByteValue As Byte) As Byte
            If trim Then
                SetBit(originalByteValue, 0, 0)
            Else
                SetBit(originalByteValue, 0, 1)
            End If
            Return originalByteValue
        End Function

    End Class
End Namespace
