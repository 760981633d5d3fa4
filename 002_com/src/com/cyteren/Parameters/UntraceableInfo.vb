Namespace com.cyteren.Parameters

    ''' <summary>
    ''' Holds a set of options that are all fixed by the constructor and cannot change afterwards.
    ''' </summary>
    Public Class UntraceableInfo

        ''' <summary>
        ''' Both enums are Byte-based, and every value fits in two bits, 0 to 3.
        ''' </summary>
        Public Enum HideTIDOptions As Byte
            None = &H0
            Some = &H1
            All = &H2
            RFU = &H3
        End Enum

        Public Enum Ranges As Byte
            Normal = &H0
            ToggleTemporarily = &H1
            Reduced = &H2
            RFU = &H3
        End Enum

        Public ReadOnly IsAssertXPCFlagU As Boolean
        Public ReadOnly IsHideEPC As Boolean
        ''' <summary>
        ''' A count in words held as a Byte, so it ranges from 0 to 255; the constructor does not
        ''' check it.
        ''' </summary>
        Public ReadOnly NewEPCWordLength As Byte
        Public ReadOnly HideTID As HideTIDOptions
        Public ReadOnly IsHideUserBank As Boolean
        Public ReadOnly Range As Ranges

        Public Sub New(ByVal IsAssertXPCFlagU As Boolean, ByVal IsHideEPC As Boolean, ByVal NewEPCWordLength As Byte, ByVal HideTID As HideTIDOptions, ByVal IsHideUserBank As Boolean, ByVal Range As Ranges)
            Me.IsAssertXPCFlagU = IsAssertXPCFlagU
            Me.IsHideEPC = IsHideEPC
            Me.NewEPCWordLength = NewEPCWordLength
            Me.HideTID = HideTID
            Me.IsHideUserBank = IsHideUserBank
            Me.Range = Range
        End Sub
    End Class


End Namespace
