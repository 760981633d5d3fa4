Namespace com.cyteren.Parameters.TS800_60

    ''' <summary>
    ''' The same codes as TS100's modes, without the two user-bank entries.
    ''' </summary>
    Public Enum ActiveMode As Int32
        READ = &H0
        [COMMAND] = &H1
        TAG_ANALYSIS = &H4
        CUSTOMIZED_READ = &H7
        DEACTIVATE = &H8
        REACTIVATE = &H9
    End Enum

    ''' <summary>
    ''' GTIN8 through GTIN14 map to codes 0 through 3.
    ''' </summary>
    Public Enum BarcodeType As Int32
        GTIN14 = &H3
        GTIN13 = &H2
        GTIN12 = &H1
        GTIN8 = &H0
    End Enum
End Namespace
