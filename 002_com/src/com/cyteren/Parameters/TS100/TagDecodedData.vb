Namespace com.cyteren.Parameters.TS100

    ''' <summary>
    ''' The four decoders are numbered by priority 1–4 and each starts enabled. The instances are
    ''' fixed because the properties are read-only, but their settings can change.
    ''' </summary>
    Public Class TagDecodedData

        Public ReadOnly Property Priority1_UDC As UDC = New UDC()
        Public ReadOnly Property Priority2_SGTIN_EAS As SGTIN_EAS = New SGTIN_EAS()
        Public ReadOnly Property Priority3_SGTIN As SGTIN = New SGTIN()
        Public ReadOnly Property Priority4_RawData As RawData = New RawData()

        Public Class UDC
            Public Property Enabled As Boolean = True
        End Class
        Public Class SGTIN_EAS
            Public Property Enabled As Boolean = True
        End Class
        Public Class SGTIN
            Public Property Enabled As Boolean = True
            ''' <summary>
            ''' BarcodeType is not initialised, so it keeps its type's default value.
            ''' </summary>
            Public Property BarcodeType As BarcodeType
        End Class
        Public Class RawData
            Public Property Enabled As Boolean = True
            Public Property PC As Boolean = True
            Public Property EPC As Boolean = True
            Public Property TID As Boolean = True
            Public Property Ascii As Boolean = False
            ''' <summary>
            ''' ASCII output and item output exclude each other: this mode sets Ascii and clears PC,
            ''' EPC and TID.
            ''' </summary>
            Public Sub OutputEpcAsciiString()
                Ascii = True
                PC = False
                EPC = False
                TID = False
            End Sub
            ''' <summary>
            ''' Leaves ASCII mode and sets each item as given; passing False for all three selects
            ''' no items.
            ''' </summary>
            Public Sub OutputItems(pc As Boolean, epc As Boolean, tid As Boolean)
                Ascii = False
                Me.PC = pc
                Me.EPC = epc
                Me.TID = tid
            End Sub
        End Class
    End Class

End Namespace
