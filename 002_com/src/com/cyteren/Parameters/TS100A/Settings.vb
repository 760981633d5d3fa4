Namespace com.cyteren.Parameters.TS100A
    ''' <summary>
    ''' UHF Reader TS100A setting abstraction class.
    ''' </summary>
    Public Class Settings
        Inherits TS100.Settings

#Region "Inventory Active Mode"

        ''' <summary>
        ''' Get/set the inventory active mode.
        ''' </summary>
        ''' <value>
        ''' This value is enum type <see cref="ActiveMode" />.
        ''' </value>
        Public Property InventoryActiveMode As ActiveMode

        ''' <summary>
        ''' The enum is narrowed to a byte and judged by InventoryActiveModeTS100A.CheckIsValid, so
        ''' only the check's rules decide which modes are accepted.
        ''' </summary>
        Friend Shared Function InventoryActiveModeValid(activeMode As ActiveMode) As CheckValidResult
            Return InventoryActiveModeTS100A.CheckIsValid(CByte(activeMode))
        End Function

        ''' <summary>
        ''' Masking with &amp;HFF keeps only the low eight bits before the narrowing, so a value of
        ''' &amp;H103 would be stored as &amp;H03.
        ''' </summary>
        Friend Shared Function InventoryActiveModeToByte(activeMode As ActiveMode) As Byte
            Return CByte(activeMode And &HFF)
        End Function

        ''' <summary>
        ''' This is the inverse used when reading byte 18; the byte is decoded by
        ''' InventoryActiveModeTS100A.ByteToValue and cast to ActiveMode.
        ''' </summary>
        Friend Shared Function ByteToInventoryActiveMode(eepromByte As Byte) As ActiveMode
            Return CType(InventoryActiveModeTS100A.ByteToValue(eepromByte), ActiveMode)
        End Function

#End Region     ' Inventory Active Mode

#Region "Encode Type"

        ''' <summary>
        ''' This value is enum type <see cref="EncodeType" />.
        ''' </summary>
        Public Property EncodeType As EncodeType

        ''' <summary>
        ''' Only named members of EncodeType pass; numeric values with no member fail.
        ''' </summary>
        Friend Shared Function EncodeTypeValid(encodeType As EncodeType) As Boolean
            Return [Enum].IsDefined(GetType(EncodeType), encodeType)
        End Function

        ''' <summary>
        ''' The encode type takes bits 7–5 of the byte, and the low five bits of the stored byte are
        ''' kept. Example: type 2 with stored byte &amp;HAB gives 2&lt;&lt;5 = &amp;H40, &amp;HAB
        ''' And &amp;H1F = &amp;H0B, so the result is &amp;H4B.
        ''' </summary>
        Friend Shared Function EncodeTypeToByte(encodeType As EncodeType, originalByteValue As Byte) As Byte
            Dim result As Byte = CByte(encodeType)
            result <<= 5
            originalByteValue = CByte(originalByteValue And &H1F)
            originalByteValue = originalByteValue Or result
            Return originalByteValue
        End Function

        ''' <summary>
        ''' Reads bits 7–5 back. Example: &amp;H4B &gt;&gt; 5 = 2, so the result is member 2. A
        ''' value in those bits that is not a member falls back to SGTIN96.
        ''' </summary>
        Friend Shared Function ByteToEncodeType(value As Byte) As EncodeType

            Dim result As EncodeType = EncodeType.SGTIN96
            value = CByte((value >> 5) And &H7)
            If [Enum].IsDefined(GetType(EncodeType), CInt(value)) Then
                result = CType(value, EncodeType)
            End If
            Return result
        End Function

#End Region     ' Encode Type

        Friend Sub New(eepromLength As Integer)
            MyBase.New(eepromLength)
        End Sub

        ''' <summary>
        ''' Base properties are read first. Then byte 18 holds the inventory active mode and the top
        ''' three bits of byte 12 hold the encode type. The array needs at least 19 bytes.
        ''' </summary>
        Protected Overrides Sub SetAllPropertiesWithEEPROMBytes(eepromBytes() As Byte)
            SetAllPropertiesWithEEPROMBytesInternal(eepromBytes)
            Me.InventoryActiveMode = ByteToInventoryActiveMode(eepromBytes(18))
            Me.EncodeType = ByteToEncodeType(eepromBytes(12))
        End Sub

        ''' <summary>
        ''' The base writes its fields first. The encode type is then merged into byte 12 as it
        ''' stands, so its low five bits are left as they were, while byte 18 is replaced whole.
        ''' </summary>
        Friend Overrides Sub WriteEEPROMBytesHereWithAllProperty(eepromBytes() As Byte)
            MyBase.WriteEEPROMBytesHereWithAllProperty(eepromBytes)
            eepromBytes(18) = InventoryActiveModeToByte(Me.InventoryActiveMode)
            eepromBytes(12) = EncodeTypeToByte(Me.EncodeType, eepromBytes(12))
        End Sub

        ''' <summary>
        ''' This function sets current settings object with the properties of other settings object.
        ''' </summary>
        ''' <param name="anotherSettings">
        ''' The other settings object that had been set before.
        ''' </param>
        Friend Overrides Sub SetValueWithAnother(anotherSettings As SettingsBase)
            ' Shared properties are copied by the base. The two TS100A values are copied only when
            ' the source is this Settings type; otherwise they keep their current values.
            MyBase.SetValueWithAnother(anotherSettings)
            If TypeOf anotherSettings Is Settings Then
                Dim _anotherSettings = DirectCast(anotherSettings, Settings)
                Me.InventoryActiveMode = _anotherSettings.InventoryActiveMode
                Me.EncodeType = _anotherSettings.EncodeType
            End If
        End Sub

    End Class
End Namespace
