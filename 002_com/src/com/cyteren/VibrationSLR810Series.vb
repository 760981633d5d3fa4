Namespace com.cyteren
    Friend Class VibrationSLR810Series

        ''' <summary>
        ''' Every Boolean is accepted.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal value As Boolean) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Any nonzero byte means on; only &amp;H00 reads as off.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Boolean
            Dim vibration As Boolean = True

            If eepromByte = &H0 Then
                vibration = False
            End If

            Return vibration
        End Function

        ''' <summary>
        ''' On is written as &amp;HFF and off as &amp;H00, and ByteToValue reads both back to the
        ''' same Boolean.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal value As Boolean) As Byte
            If value Then
                Return &HFF
            Else
                Return &H0
            End If
        End Function

    End Class
End Namespace
