Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Holds one mode's EEPROM image and the contract for decoding it into properties and encoding
    ''' them back.
    ''' </summary>
    Public MustInherit Class SettingsBase

        Friend Const RegisterByteLength As Integer = 256

        ''' <summary>
        ''' The maximum length of profile in register byte.
        ''' 220 bytes.
        ''' </summary>
        Friend Const ProfileMaxByteLength As Integer = 220

        ''' <summary>
        ''' Set all the properities with with eepromBytes.
        ''' </summary>
        Protected MustOverride Sub SetAllPropertiesWithEEPROMBytes(ByVal eepromBytes As Byte())

        Friend MustOverride Sub WriteEEPROMBytesHereWithAllProperty(ByVal eepromBytes As Byte())


        Friend MustOverride Sub SetValueWithAnother(ByVal another As SettingsBase)

        Friend ReadOnly Property EEPROMBytes As Byte()

        ''' <summary>
        ''' ReDim to eepromLength - 1 gives exactly eepromLength bytes, so 256 gives indices 0 to
        ''' 255.
        ''' </summary>
        Friend Sub New(ByVal eepromLength As Integer)
            ReDim _EEPROMBytes(eepromLength - 1)
        End Sub

        ''' <summary>
        ''' Copies the input over the start of the image, then decodes from the input. Input longer
        ''' than the image makes Array.Copy throw; shorter input leaves the remaining bytes
        ''' unchanged.
        ''' </summary>
        Friend Sub SetAllPropertiesWithEEPROMBytesInternal(ByVal eepromBytes As Byte())
            System.Array.Copy(eepromBytes, EEPROMBytes, eepromBytes.Length)
            SetAllPropertiesWithEEPROMBytes(eepromBytes)
        End Sub
    End Class
End Namespace
