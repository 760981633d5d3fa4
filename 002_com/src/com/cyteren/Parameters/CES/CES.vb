Namespace com.cyteren.Parameters.CES
    ''' <summary>
    ''' A subset of the common Address values with the same numbers, such as Profile at &amp;H1E in
    ''' both.
    ''' </summary>
    Friend Enum CESAddress
        RfPower = &H0
        EventType = &HE
        InventoryActiveMode = &H12
        TagRemovedThreshold = &H13
        TagPresentedRepeatInterval = &H14
        Profile = &H1E
    End Enum

    Public Enum ActiveMode
        READ = &H0
        [COMMAND] = &H1
    End Enum


    ''' <summary>
    ''' Declared Friend here, unlike the Public copy with the same values in SR5.
    ''' </summary>
    Friend Enum EventTypePlainTextFeild1Options
        Disabled = &H0
        EPC = &H1
        PCandEPC = &H2
        PCandEPCwithTagRemoveNotify = &H3
    End Enum
End Namespace
