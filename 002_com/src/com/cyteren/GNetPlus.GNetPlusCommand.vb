Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Describes one binary command so that several can be sent in a single write through the
	''' command-list QueryEx.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Friend Class GNetPlusCommand
		Public Const ANY_ADDRESS As Integer = 0

		Public Address As Byte
		Public Code As Byte
		Public ParameterDatas As Byte()

		Private Const GNETPLUS_MIN_LENGTH As Integer = 6
		Public Sub New(ByVal bAddress As Byte, ByVal bCode As Byte, ByVal ParamArray bParameterDatas As Byte())
			Me.Address = bAddress
			Me.Code = bCode
			Me.ParameterDatas = bParameterDatas
		End Sub
		Public Sub New(ByVal bCode As Byte, ByVal ParamArray bParameterDatas As Byte())
			MyClass.New(ANY_ADDRESS, bCode, bParameterDatas)
		End Sub

		''' <summary>
		''' Lays out SOH, the address byte, the code, the parameter count and the parameters,
		''' followed by the CRC high and low bytes. The total length is 6 plus the parameter count.
		''' </summary>
		Public Function ToBytes()
			Dim iIndex As Integer = 0
			If Not ParameterDatas Is Nothing Then iIndex = ParameterDatas.Length
			Dim _Commands(GNETPLUS_MIN_LENGTH + iIndex - 1) As Byte

			_Commands(GNETPACKAGE_ADDR) = SOH
			_Commands(GNETPACKAGE_FUNCTION) = Address
			_Commands(GNETPACKAGE_LENGTH) = Code
			_Commands(GNETPACKAGE_DATA) = CByte(iIndex And GNETPLUS_PACKAGE_MAX_DATA_SIZE)

			If 0 < iIndex Then
				Array.Copy(ParameterDatas, 0, _Commands, GNETPLUS_DATA, iIndex)
			End If

			' The CRC covers every byte after SOH up to the end of the data, the same range the
			' parser checks.
			Dim crc As Integer = GNetPlus.GNetPlusCRC16(_Commands, 1, 3 + iIndex, CRC_PRESET)

			iIndex += GNETPLUS_DATA
			_Commands(iIndex) = CByte((crc >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE)
			_Commands(iIndex + 1) = CByte(crc And GNETPLUS_PACKAGE_MAX_DATA_SIZE)

			Return _Commands
		End Function
	End Class
End Class
End Namespace
