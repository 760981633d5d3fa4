Namespace com.cyteren
    Friend Class InventoryRoundIntervalCommon

        ''' <summary>
        ''' Accepts 0 to 254 inclusive; 255 is left out because ByteToValue treats &amp;HFF as
        ''' unset.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal inventoryRoundInterval As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            If Not inventoryRoundInterval < 0 AndAlso Not inventoryRoundInterval > &HFE Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid("Inventory Round Interval must be within the range 0 ~ 254.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF reads as 0, and other bytes pass through, so 0 to 254 round-trip exactly.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Integer
            If value = &HFF Then
                value = 0
            End If

            Return value
        End Function

        ''' <summary>
        ''' Only the low 8 bits are kept; a checked value fits without loss.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal inventoryRoundInterval As Integer) As Byte
            Return CByte(inventoryRoundInterval And &HFF)
        End Function
    End Class
End Namespace
