Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class PaddingSLR810Series

        Const DefaultValue As Boolean = False

        Friend Shared Function CheckIsValid(ByVal padding As Boolean) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Active-low: a clear bit 1 means padding is on. Example: &amp;HFD gives True and &amp;HFF
        ''' gives False.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Boolean
            Dim rtnV As Boolean = DefaultValue
            If Not GetBit(eepromByte, 1) > 0 Then rtnV = True
            Return rtnV
        End Function

        ''' <summary>
        ''' Padding clears bit 1 and no padding sets it. Pass the current byte so that its other
        ''' bits keep their settings.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal padding As Boolean, ByVal originalByteValue As Byte) As Byte
            If padding Then
                SetBit(originalByteValue, 1, 0)
            Else
                SetBit(originalByteValue, 1, 1)
            End If
            Return originalByteValue
        End Function

    End Class
End Namespace
