Namespace com.cyteren.Parameters.TS800_60
    ''' <summary>
    ''' Four decoded-data formats are nested settings classes, each exposed through a property whose
    ''' name carries its rank from Priority1 to Priority4.
    ''' </summary>
    Public Class TagDecodedData
        '' Since all variable length buffers are now in C-Shop we need to replicate the report structure because inside that structure multiple variable length buffers could 
        '' occur.

        ''' <summary>
        ''' Properties for Raw buffer:UDC
        ''' </summary>
		Public Class UDC
			Public Property Enabled As Boolean = True    '' this is always enabled
		End Class

		''' <summary>
		''' Properties for Raw buffer:EPC
		''' </summary>
		Public Class SGTIN_EAS
			Public Property Enabled As Boolean = True	'' This is always enabled
		End Class

		''' <summary>
		''' Properties for Raw buffer:GTIN
		''' </summary>
		Public Class SGTIN
			Public Property Enabled As Boolean = True    'This is the same as configuring GTIN in C-Shop
			''' <summary>
			''' BarcodeType has no initializer, so it holds its type's default value until it is
			''' set.
			''' </summary>
			Public Property BarcodeType As BarcodeType
		End Class

		''' <summary>
		''' Properties for Raw buffer:RawData
		''' </summary>
		Public Class RawData
			Public Property Enabled As Boolean = True	'' this is important to check if user has enabled RawData output custom selection from C-Shop
			Public Property PC As Boolean = True	'' Protocol Control
			Public Property EPC As Boolean = True	'' Electronic Product Code
			Public Property TID As Boolean = True	'' Tag Identifier code
			Public Property Ascii As Boolean = False

			''' <summary>
			''' Switches RawData to the single ASCII EPC mode: Ascii is set, and PC, EPC and TID are
			''' all cleared, so the two modes are not left mixed. Enabled is untouched.
			''' </summary>
			Public Sub OutputEpcAsciiString()
				Ascii = True
				PC = False
				EPC = False
				TID = False
			End Sub

			''' <summary>
			''' This is the opposite mode. It clears Ascii and takes the item flags as given; for
			''' example, OutputItems(True, True, False) sends PC and EPC but no TID. Me. is needed
			''' because VB matches the parameter names to the properties regardless of case.
			''' </summary>
			Public Sub OutputItems(pc As Boolean, epc As Boolean, tid As Boolean)
				Ascii = False
				Me.PC = pc
				Me.EPC = epc
				Me.TID = tid
			End Sub
		End Class

        ''' <summary>
        ''' Members and properties that are used to configure Decoded Data Settings from C-Shop
        ''' </summary>
        Public ReadOnly Property Priority1_UDC As New UDC()
		''' <summary>
		''' Like Priority1_UDC, these are ReadOnly and created with New. Each TagDecodedData
		''' therefore owns its own settings objects, which cannot be replaced, though their
		''' properties remain writable.
		''' </summary>
		Public ReadOnly Property Priority2_SGTIN_EAS As New SGTIN_EAS()
        Public ReadOnly Property Priority3_SGTIN As New SGTIN()
        Public ReadOnly Property Priority4_RawData As New RawData()
    End Class

End Namespace
