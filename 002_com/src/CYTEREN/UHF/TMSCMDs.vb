Namespace CYTEREN.UHF
    ''' <summary>
    ''' Function codes sent through TMSCMDs by UM800L. SET_GPIO_CONFIGt is the 0xDC "GP" command
    ''' that the other GPIO calls send; the radio test goes with the 0xF0 test command, whose first
    ''' data byte picks the test (0 device check, 1 radio test).
    ''' </summary>
    Public Enum TMSCMDs As Byte
        SET_EEPROM = &H22
        SET_GPIO_CONFIGt = &HDC
        SET_RADIO_TEST_CONFIG = &HF0
    End Enum
End Namespace
