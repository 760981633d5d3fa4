Namespace com.cyteren.Parameters.TS50
    ''' <summary>
    ''' Defines Decoded Data tags
    ''' </summary>
    Public Class TagDecodedData

        ''' <summary>
        ''' Each group is created once and exposed read-only, so callers change its settings in
        ''' place but cannot replace the object.
        ''' </summary>
        Public ReadOnly Property Priority1_SGTIN As New SGTIN
        Public ReadOnly Property Priority2_ADI As New ADI
        Public ReadOnly Property Priority3_RawData As New RawData

        Public Class SGTIN

            Property EnabledSGTIN96 As Boolean = True
            Property EnabledSGTIN198 As Boolean = True
            ''' <summary>
            ''' BarcodeType has no initializer, so it starts at its type's default value.
            ''' </summary>
            Property BarcodeType As BarcodeType

        End Class

        Public Class ADI
            Property Enabled As Boolean = True
        End Class

        Public Class RawData
            Property Enabled As Boolean = True

            Property PC As Boolean = True
            Property EPC As Boolean = True
            Property TID As Boolean = True
            ''' <summary>
            ''' By default the raw output includes PC, EPC and TID but leaves out the user bank.
            ''' </summary>
            Property UserBank As Boolean = False

            ''' <summary>
            ''' Sets all four item flags in one call and leaves Enabled unchanged.
            ''' </summary>
            Public Sub OutputItems(pc As Boolean, epc As Boolean, tid As Boolean, userBank As Boolean)
                Me.PC = pc
                Me.EPC = epc
                Me.TID = tid
                Me.UserBank = userBank
            End Sub
        End Class


    End Class
End Namespace
