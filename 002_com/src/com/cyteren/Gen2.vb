Imports System.ComponentModel

Namespace com.cyteren
''' <summary>
''' Models UHF Class 1 Gen 2 tag data for use with a tag reader. It holds constants and enums for
''' memory banks, lock, select and untraceable settings, and read-only classes for select masks,
''' lock requests, bank reads and decoded tag identity. Read results flow upward: word-addressed
''' MemBankData pieces and whole-bank MemBankRange objects (with valid, locked and unread spans) are
''' grouped into MemBankRanges. Gen2Tag pairs those banks with an EPCInfo parsed from PC+EPC bytes
''' and a TIDInfo parsed from the TID bank. TIDInfo resolves designer, model and manufacturer names
''' through shared tables that are built once on first use. All addresses are in 16-bit words, so a
''' byte offset is twice the word value and a hex-character offset is four times it.
''' </summary>
<DebuggerNonUserCode()> _
Friend Class Gen2
	' EPC/PC	PC(2 bytes)	+	EPC ID (0 ~ 31 words = 62 bytes) -- Big Endian
	Public Const PC_BYTE_LENGTH As Integer = 2 ' Small Endian
	''' <summary>
	''' The top five bits of the PC give at most 31 words, and 31 words are 62 bytes.
	''' </summary>
	Public Const EPC_MAX_BYTE_LENGTH As Integer = 62

	''' <summary>
	''' TIDInfo decodes nothing until it has at least these four bytes: the class byte and the bytes
	''' that carry the designer and model fields.
	''' </summary>
	Public Const TID_BYTE_LENGTH As Integer = 4 ' Big Endian

	Public Const XTID_HEADER_BYTE_LENGTH As Integer = 2 ' 0xE2 (Bit 0~7) XTID Supported, Serial Number exist
	''' <summary>
	''' These bounds match how TIDInfo decodes the length code in XTID header bits 13-15: code 1
	''' gives 3 words (6 bytes) and code 7 gives 9 words (18 bytes).
	''' </summary>
	Public Const XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH As Integer = 6
	Public Const XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH As Integer = 18

	''' <summary>
	''' 2 + 4 + 18 = 24 bytes, the largest TID bank that has an XTID header and the longest serial
	''' number.
	''' </summary>
	Public Const TID_WITH_XTID_MAX_BYTE_LENGTH As Integer = XTID_HEADER_BYTE_LENGTH + _
																														TID_BYTE_LENGTH + _
																														XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH

	Public Const NON_XTID_UID_MAX_BYTE_LENGTH As Integer = 8
	''' <summary>
	''' 4 + 8 = 12 bytes for a TID bank without XTID.
	''' </summary>
	Public Const TID_WITH_NON_XTID_MAX_BYTE_LENGTH As Integer = TID_BYTE_LENGTH + NON_XTID_UID_MAX_BYTE_LENGTH


	''' <summary>
	''' A password spans two 16-bit words, so it reads back as eight hex digits.
	''' </summary>
	Public Const PASSWORD_WORD_LENGTH As Integer = 2


	''' <summary>
	''' Word addresses inside the Reserved bank. Each password is PASSWORD_WORD_LENGTH words long,
	''' so the kill password covers words 0-1 and the access password covers words 2-3.
	''' </summary>
	Public Const KILL_PASSWORD_WORD_ADDRESS As Integer = 0
	Public Const ACCESS_PASSWORD_WORD_ADDRESS As Integer = 2


	Public Const NO_PASSWORD As String = "00000000"
	''' <summary>
	''' MemBankRanges returns this in place of a password whose words are in the locked list but not
	''' in the valid list.
	''' </summary>
	Public Const LOCKED_PASSWORD As String = "********"

	''' <summary>
	''' UntraceableInfo stores this marker for any requested EPC length above 31 words.
	''' </summary>
	Public Const UNTRACEABLE_NEW_EPC_LENGTH_UNCHANGED As Byte = 255


	''' <summary>
	''' Filter modes for TagMemBankList.FindMemBanks. Mode 0 checks only validity and bank, 1 adds
	''' the word-range test, 2 adds the locked test, and 3 applies both tests.
	''' </summary>
	Public Enum FindMemBankTypeConstants
		MemBankOnly = 0
		MemBankAndRange = 1
		MemBankAndLockedOnly = 2
		MemBankAndLockedAndRagne = 3
	End Enum

	Public Enum LockAction As Byte
		Unlock = 0
		Lock = 1
		PermaUnlock = 2
		PermaLock = 3
	End Enum

	''' <summary>
	''' Values 0-3 have the same numbers as MemBank; 4 and 5 name the two password fields so they
	''' can be locked on their own.
	''' </summary>
	Public Enum LockMemBank As Byte
		Reserved = 0
		EPC = 1
		TID = 2
		User = 3
		KillPassword = 4
		AccessPassword = 5
	End Enum

	''' <summary>
	''' The values double as indexes into MemBankRanges.MemBanks, whose array holds the banks in
	''' this order.
	''' </summary>
	Public Enum MemBank As Byte
		Reserved = 0
		EPC = 1
		TID = 2
		User = 3
	End Enum

	''' <summary>
	''' SelectTagInfo.SelectFlag casts QueryTarget to this enum by number, so target A reads as
	''' UnSel and target B reads as Sel.
	''' </summary>
	Public Enum QuerySelectFlag As Byte
		UnSel = 0
		Sel = 1
	End Enum

	Public Enum QueryTarget As Byte
		A = 0
		B = 1
	End Enum

	''' <summary>
	''' These numeric codes 0-7 are sent as the Select action. SelectTagInfo uses code 0 for the
	''' first mask and code 2 for each mask after it.
	''' </summary>
	Public Enum SelectTagAction As Byte
		Match_To_SL_A_Else_To_NSL_B = 0
		Match_To_SL_A = 1
		Not_Match_To_NSL_B = 2
		Match_Negage_SL_A_B = 3
		Match_To_NSL_B_Else_To_SL_A = 4
		Match_To_NSL_B = 5
		Not_Match_To_SL_A = 6
		Not_Match_Negage_SL_A_B = 7
	End Enum

	''' <summary>
	''' S0-S3 pick a session's inventoried flag, and SL (4) targets the selected flag. SelectTagInfo
	''' uses SL by default when it is built from masks alone.
	''' </summary>
	Public Enum SelectTagSession As Byte
		S0 = 0
		S1 = 1
		S2 = 2
		S3 = 3
		SL = 4
	End Enum

	''' <summary>
	''' Shares the values 0-3 with SelectTagSession, which lets SelectTagInfo cast one to the other
	''' directly.
	''' </summary>
	Public Enum Session As Byte
		S0 = 0
		S1 = 1
		S2 = 2
		S3 = 3
	End Enum

	''' <summary>
	''' UntraceableInfo replaces any undefined value of this enum with All.
	''' </summary>
	Public Enum UntraceableHideTIDConstants As Byte
		None = 0
		Some = 1
		All = 2
		RFU = 3
	End Enum

	''' <summary>
	''' UntraceableInfo replaces any undefined value of this enum with Reduced.
	''' </summary>
	Public Enum UntraceableRangeConstants As Byte
		Normal = 0
		<Description("Toggle Temporarily")> ToggleTemporarily = 1
		Reduced = 2
		RFU = 3
	End Enum


	''' <summary>
	''' The top five bits of the PC high byte are the EPC word count; masking with 0xF8 and shifting
	''' right by two gives that count in bytes, and 2 is added for the PC itself. For example, 0x30
	''' gives 6 words, so the result is 2 + 12 = 14 bytes.
	''' </summary>
	Friend Shared Function GetPCEPCByteLength(ByVal bPCHighByte As Byte) As Integer
		Return 2 + ((bPCHighByte And &HF8I) >> 2)
	End Function


	''' <summary>
	''' A Select mask for one bank: start bit, bit length and mask bytes, all fixed at construction.
	''' The Integer-length constructor fills in defaults for negative arguments, while the
	''' Byte-length constructor stores its arguments exactly as given.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
	Friend Class SelectMemBankData
		Public ReadOnly MemBank As MemBank
		Public ReadOnly MaskStartBit As Integer
		Public ReadOnly MaskBitLength As Byte
		Public ReadOnly MaskDatas As Byte()

		Protected Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal iMaskBitLength As Integer, ByVal bMaskDatas As Byte())
			Me.MemBank = bMemBank

			' A negative start bit means use the default: bit 16 in the EPC bank and bit 0 in
			' every other bank.
			If (iMaskStartBit < 0) Then
				iMaskStartBit = 0

				Select Case bMemBank
					Case Gen2.MemBank.EPC
						iMaskStartBit = 16

				End Select
			End If

			Me.MaskStartBit = iMaskStartBit

			' A negative bit length is taken from the mask at eight bits per byte, so a 12-byte
			' mask gives 96 bits. With no mask the length is 0.
			If (iMaskBitLength < 0) Then
				iMaskBitLength = 0

				If (bMaskDatas IsNot Nothing) Then
					iMaskBitLength = bMaskDatas.Length << 3

					' A mask longer than 31 bytes does not fit the byte-wide length field. The
					' mask is cut to its first 32 bytes and the length is set to 255, so a 40-byte
					' mask (320 bits) becomes 32 bytes with length 255.
					If (iMaskBitLength > Byte.MaxValue) Then
						iMaskBitLength = 32
						ReDim Preserve bMaskDatas(iMaskBitLength - 1)

						iMaskBitLength = Byte.MaxValue
					End If
				End If
			End If

			' Only the low eight bits are kept, so an explicit length of 300 is stored as 44.
			Me.MaskBitLength = (iMaskBitLength And Byte.MaxValue)

			Me.MaskDatas = bMaskDatas
		End Sub

		''' <summary>
		''' MaskBitLength is a Byte, so this call binds to the public Byte-length constructor. It
		''' copies the four fields unchanged and does not apply the defaults again.
		''' </summary>
		Protected Sub New(ByVal oMemBankData As SelectMemBankData)
			Me.New(oMemBankData.MemBank, _
						 oMemBankData.MaskStartBit, _
						 oMemBankData.MaskBitLength, _
						 oMemBankData.MaskDatas)
		End Sub

		''' <summary>
		''' Stores every argument unchanged. No defaults apply here, even for a negative start bit.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
			Me.MemBank = bMemBank
			Me.MaskStartBit = iMaskStartBit
			Me.MaskBitLength = bMaskBitLength
			Me.MaskDatas = bMaskDatas
		End Sub

		''' <summary>
		''' The literal -1 binds to the Integer-length constructor, so the bit length is derived
		''' from the mask size.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
			Me.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
		End Sub

		''' <summary>
		''' Passing -1 for both the start bit and the length applies the bank's default start bit
		''' and a length based on the mask size.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
			Me.New(bMemBank, -1, -1, bMaskDatas)
		End Sub

	End Class

	''' <summary>
	''' Adds to a mask the Select action that is applied to tags that match it and to tags that do
	''' not.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Action: {Action}, MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
	Friend Class SelectMemBankInfo
		Inherits SelectMemBankData

		Public ReadOnly Action As SelectTagAction

		Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
			' A Byte length binds to the base constructor that stores its values as given.
			MyBase.New(bMemBank, iMaskStartBit, bMaskBitLength, bMaskDatas)

			Me.Action = bAction
		End Sub

		''' <summary>
		''' The literal -1 routes to the base constructor that applies defaults, so the bit length
		''' comes from the mask bytes.
		''' </summary>
		Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
			MyBase.New(bMemBank, _
						 iMaskStartBit, _
						 -1, _
						 bMaskDatas)

			Me.Action = bAction
		End Sub

		''' <summary>
		''' Both the start bit and the length take their defaults, as described in the base
		''' constructor.
		''' </summary>
		Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
			MyBase.New(bMemBank, _
						 -1, _
						 -1, _
						 bMaskDatas)

			Me.Action = bAction
		End Sub

		''' <summary>
		''' Copies the mask fields unchanged and attaches the action.
		''' </summary>
		Public Sub New(ByVal bAction As SelectTagAction, ByVal oMemBankData As SelectMemBankData)
			MyBase.New(oMemBankData)

			Me.Action = bAction
		End Sub

	End Class


	''' <summary>
	''' A complete Select request: the session or SL flag it targets, the inventory target, and an
	''' ordered list of masks, each with its own action. The reader must apply the masks in array
	''' order.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Sesstion: {Sesstion}, Target: {Target}, Count: {MemBanks.Length}")> _
	Friend Class SelectTagInfo

		Public ReadOnly Sesstion As SelectTagSession
		Public ReadOnly Target As QueryTarget
		Public ReadOnly MemBanks As SelectMemBankInfo()

		''' <summary>
		''' Reinterprets Target by its number: A (0) reads as UnSel and B (1) reads as Sel.
		''' </summary>
		Public ReadOnly Property SelectFlag As QuerySelectFlag
			Get
				Return CType(Target, QuerySelectFlag)
			End Get
		End Property

		''' <summary>
		''' Session values 0-3 keep the same numbers when cast to SelectTagSession.
		''' </summary>
		Public Sub New(ByVal bSesstion As Session, ByVal bTarget As QueryTarget, ByVal ParamArray oMemBanks As SelectMemBankInfo())
			Me.Sesstion = CType(bSesstion, SelectTagSession)
			Me.Target = bTarget
			Me.MemBanks = oMemBanks
		End Sub

		''' <summary>
		''' Targets the SL flag. The numeric cast turns Sel into target B and UnSel into target A.
		''' </summary>
		Public Sub New(ByVal bTarget As QuerySelectFlag, ByVal ParamArray oMemBanks As SelectMemBankInfo())
			Me.Sesstion = SelectTagSession.SL
			Me.Target = CType(bTarget, QueryTarget)
			Me.MemBanks = oMemBanks
		End Sub

		''' <summary>
		''' Builds an AND of all masks on the SL flag. Under the Gen2 action table, action 0 on the
		''' first mask sets SL for tags that match and clears it for the rest. Action 2 on each
		''' later mask clears SL for tags that do not match. Only tags that match every mask keep SL
		''' set, and target B reads as Sel.
		''' </summary>
		Public Sub New(ByVal ParamArray oMemBanks As SelectMemBankData())
			Me.Sesstion = SelectTagSession.SL
			Me.Target = QueryTarget.B

			' A Nothing argument leaves MemBanks as Nothing; an empty array produces an empty
			' MemBanks array.
			Me.MemBanks = Nothing

			If (oMemBanks IsNot Nothing) Then
				Dim iLastIndex As Int32
				Dim bAction As SelectTagAction

				iLastIndex = oMemBanks.Length

				ReDim Me.MemBanks(iLastIndex - 1)

				bAction = [Gen2].SelectTagAction.Match_To_SL_A_Else_To_NSL_B

				' The order of the masks matters: only index 0 gets action 0, because that action
				' resets SL for every tag before the later masks narrow the set.
				For iIdx As Int32 = 0 To iLastIndex - 1
					Me.MemBanks(iIdx) = New SelectMemBankInfo(bAction, oMemBanks(iIdx))
					bAction = [Gen2].SelectTagAction.Not_Match_To_NSL_B
				Next
			End If
		End Sub

		''' <summary>
		''' Converts the list to an array and reuses the mask-array constructor.
		''' </summary>
		Public Sub New(ByVal oMemBankList As List(Of SelectMemBankData))
			Me.New(oMemBankList.ToArray())
		End Sub

		''' <summary>
		''' Builds a single mask with the default start bit and length, combined by the same rules
		''' as a longer list.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
			Me.New(New SelectMemBankData() {New SelectMemBankData(bMemBank, bMaskDatas)})
		End Sub

	End Class

	''' <summary>
	''' One lock request: which field is locked and which lock action is applied to it.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, LockAction: {LockAction}")> _
	Friend Class LockTagInfo

		Public ReadOnly MemBank As LockMemBank
		Public ReadOnly LockAction As LockAction

		Public Sub New(ByVal bMemBank As LockMemBank, ByVal bLockAction As LockAction)
			Me.MemBank = bMemBank
			Me.LockAction = bLockAction
		End Sub

	End Class

	''' <summary>
	''' A span of words inside a bank. MemBankRange keeps lists of these spans for valid, locked and
	''' unread areas. The byte values are the word values doubled, so word 3 with length 2 covers
	''' bytes 6-9.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Address: {WordAddress}, Length: {WordLength}")> _
	Friend Class MemBankDataInfo
		Public ReadOnly WordAddress As Int32
		Public ReadOnly WordLength As Int32

		Public ReadOnly Property ByteAddress As Int32
			Get
				Return (WordAddress << 1)
			End Get
		End Property

		Public ReadOnly Property ByteLength As Int32
			Get
				Return (WordLength << 1)
			End Get
		End Property

		Public Sub New(ByVal iWordAddress As Int32, ByVal iWordLength As Int32)
			Me.WordAddress = iWordAddress
			Me.WordLength = iWordLength
		End Sub

	End Class

	''' <summary>
	''' Lets a caller store and read back the bank as another enum, such as LockMemBank. The value
	''' is saved as a byte in the base MemBank field and cast back by the shadowing property. Values
	''' outside MemBank, such as LockMemBank 4 and 5, stay in the base field as raw numbers.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
	Friend Class MemBankData(Of MemBankType As Structure)
		Inherits MemBankData

		Public Sub New(ByVal bMemBank As MemBankType, ByVal iStartWordAddress As Int32, ByVal iWordLength As Int32, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
			MyBase.New(CType(CObj(bMemBank), Byte), iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
		End Sub

		Public Sub New(ByVal bMemBank As MemBankType, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Int32, ByVal iWordLength As Int32, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
			MyBase.New(CType(CObj(bMemBank), Byte), bIsValid, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
		End Sub

		''' <summary>
		''' This property shadows rather than overrides, so code that holds a plain MemBankData
		''' reference sees the base MemBank enum instead.
		''' </summary>
		Public Shadows ReadOnly Property MemBank As MemBankType
			Get
				Return CType(CObj(MyBase.MemBank), MemBankType)
			End Get
		End Property

	End Class

	''' <summary>
	''' One read result: the bank, the start word, the word count and the bytes read, plus whether
	''' the area was locked and whether the read reached the end of the bank.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
	Friend Class MemBankData

		Public ReadOnly MemBank As MemBank
		Public ReadOnly IsValid As Boolean
		Public ReadOnly StartWordAddress As Int32
		Public ReadOnly WordLength As Int32
		Public ReadOnly BankDatas As Byte()
		Public ReadOnly IsLocked As Boolean
		Public ReadOnly IsEndOfMemBank As Boolean

		Public ReadOnly Property StartByteAddress As Int32
			Get
				Return (StartWordAddress << 1)
			End Get
		End Property

		Public ReadOnly Property ByteLength As Int32
			Get
				Return (WordLength << 1)
			End Get
		End Property

		Protected Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Int32, ByVal iWordLength As Int32, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)

			' When the word length is zero and data is given, the length is derived from the
			' bytes. An odd byte count first drops the last byte, so 7 bytes are cut to 6 and give
			' 3 words.
			If (iWordLength = 0) AndAlso (bBankDatas IsNot Nothing) Then
				iWordLength = bBankDatas.Length

				If (iWordLength And &H1I) = &H1I Then

					' ReDim Preserve allocates a new, shorter array, so the caller's own array
					' keeps its trailing byte.
					ReDim Preserve bBankDatas(bBankDatas.Length - 2)

					iWordLength = bBankDatas.Length
				End If

				iWordLength = (iWordLength >> 1)
			End If

			Me.MemBank = bMemBank
			Me.IsValid = bIsValid
			Me.StartWordAddress = iStartWordAddress
			Me.WordLength = iWordLength
			Me.BankDatas = bBankDatas
			Me.IsLocked = bIsLocked
			Me.IsEndOfMemBank = bIsEndOfMemBank
		End Sub

		Protected Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Int32, ByVal iWordLength As Int32, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
			Me.New(bMemBank, _
						 True, _
						 iStartWordAddress, _
						 iWordLength, _
						 bBankDatas, _
						 bIsLocked, _
						 bIsEndOfMemBank)

		End Sub

		''' <summary>
		''' Describes an area with no data: IsValid is True, the area is not locked, and it is not
		''' marked as the end of the bank.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Int32, ByVal iWordLength As Int32)
			Me.New(bMemBank, True, iStartWordAddress, iWordLength, Nothing, False, False)
		End Sub

		''' <summary>
		''' A word length of 0 makes the main constructor derive the length from the bytes.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Int32, ByVal bBankDatas As Byte())
			Me.New(bMemBank, True, iStartWordAddress, 0, bBankDatas, False, False)
		End Sub
	End Class

	''' <summary>
	''' A list of read pieces with a filtered search. Item returns a new array copied from the list,
	''' not a live view of it.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
	Friend Class TagMemBankList
		Inherits List(Of MemBankData)

		Public ReadOnly Property Item As MemBankData()
			Get
				Return MyBase.ToArray()
			End Get
		End Property

		''' <summary>
		''' Returns a new list with each entry that is valid, belongs to the given bank and passes
		''' the filters chosen by iFindType. The range test accepts an entry when its first word or
		''' its last word lies inside the window. For example, a window with start 2 and length 2
		''' (words 2-3) accepts an entry at word 3 with length 4, because word 3 is inside.
		''' </summary>
		Public Function FindMemBanks(ByVal iFindType As FindMemBankTypeConstants, ByVal bMemBank As MemBank, ByVal iStartWordAdress As Int32, ByVal iWordLength As Int32) As TagMemBankList


			Dim oMemBanks As TagMemBankList
			Dim iTmpEndIdx As Int32
			Dim bIsExpected As Boolean

			oMemBanks = New TagMemBankList()

			iTmpEndIdx = (iStartWordAdress + iWordLength) - 1

			For iIdx As Int32 = 0 To MyBase.Count - 1

				bIsExpected = False

				With MyBase.Item(iIdx)

					If (.IsValid) Then

						If (.MemBank = bMemBank) Then

							bIsExpected = True

							' The locked modes replace the match result with IsLocked, so unlocked
							' entries are dropped before the range test runs.
							Select Case iFindType
								Case FindMemBankTypeConstants.MemBankAndLockedOnly, FindMemBankTypeConstants.MemBankAndLockedAndRagne
									bIsExpected = .IsLocked
							End Select

							If (bIsExpected) Then

								Select Case iFindType
									Case FindMemBankTypeConstants.MemBankAndRange, FindMemBankTypeConstants.MemBankAndLockedAndRagne

										If (Not ((.StartWordAddress >= iStartWordAdress) AndAlso (.StartWordAddress <= iTmpEndIdx))) AndAlso _
											 (Not ((.StartWordAddress + .WordLength - 1 >= iStartWordAdress) AndAlso (.StartWordAddress + .WordLength - 1 <= iTmpEndIdx))) Then

											bIsExpected = False
										End If

								End Select
							End If

						End If
					End If

				End With

				If (bIsExpected) Then
					oMemBanks.Add(MyBase.Item(iIdx))
				End If


			Next

			Return oMemBanks
		End Function

	End Class

	''' <summary>
	''' A whole bank as assembled from reads. BankDatas is indexed from word 0 of the bank,
	''' FirstWordAddress to LastWordAddress is the covered span, and three lists record which word
	''' spans hold valid data, which were locked and which could not be read. Display and range
	''' checks rely on these lists, not on the bytes alone.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("IsValid: {IsValid}, Length: {BankDatas.Length}, Data: {ToHexString()}")> _
	Friend Class MemBankRange

		Public ReadOnly MemBank As MemBank
		Public ReadOnly IsValid As Boolean
		Public ReadOnly FirstWordAddress As Int32
		Public ReadOnly LastWordAddress As Int32
		Public ReadOnly VaildDataList As List(Of MemBankDataInfo)
		Public ReadOnly LockedList As List(Of MemBankDataInfo)
		Public ReadOnly InvaildDataList As List(Of MemBankDataInfo)
		Public ReadOnly BankDatas As Byte()

		Public ReadOnly Property BankDataByteLength As Int32
			Get
				Dim iLength As Int32 = 0

				If (BankDatas IsNot Nothing) Then
					iLength = BankDatas.Length
				End If

				Return iLength
			End Get
		End Property

		''' <summary>
		''' Rounds up to whole words, so 5 bytes give 3 words.
		''' </summary>
		Public ReadOnly Property BankDataWordLength As Int32
			Get
				Dim iWordLength As Int32 = BankDataByteLength

				iWordLength += 1
				iWordLength >>= 1

				Return iWordLength
			End Get
		End Property

		''' <summary>
		''' Copies the covered span out of BankDatas. For example, words 2-5 copy 8 bytes starting
		''' at byte 4. The result is Nothing when the span is empty.
		''' </summary>
		Public ReadOnly Property RangeBankData As Byte()
			Get
				Dim bBankDatas As Byte() = Nothing
				Dim iLength As Int32
				Dim iStartAddress As Int32

				iLength = RangeByteLength

				If (iLength > 0) Then

					ReDim bBankDatas(iLength - 1)

					iStartAddress = FirstWordAddress << 1
					Array.Copy(Me.BankDatas, iStartAddress, bBankDatas, 0, iLength)
				End If

				Return bBankDatas
			End Get
		End Property

		''' <summary>
		''' Zero when there is no data or when the last word comes before the first.
		''' </summary>
		Public ReadOnly Property RangeWordLength As Int32
			Get
				Dim iWordLength As Int32 = 0

				If (BankDatas IsNot Nothing) AndAlso (LastWordAddress >= FirstWordAddress) Then
					iWordLength = (LastWordAddress - FirstWordAddress) + 1
				End If

				Return iWordLength
			End Get
		End Property

		Public ReadOnly Property RangeByteLength As Int32
			Get
				Return (RangeWordLength << 1)
			End Get
		End Property

		Public Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iFirstWordAddress As Int32, ByVal iLastWordAddress As Int32, ByVal oVaildDataList As List(Of MemBankDataInfo), ByVal oLockedList As List(Of MemBankDataInfo), ByVal oInvaildDataList As List(Of MemBankDataInfo), ByVal bBankDatas As Byte())

			Me.MemBank = bMemBank
			Me.IsValid = bIsValid
			Me.FirstWordAddress = iFirstWordAddress
			Me.LastWordAddress = iLastWordAddress
			Me.VaildDataList = oVaildDataList
			Me.LockedList = oLockedList
			Me.InvaildDataList = oInvaildDataList
			Me.BankDatas = bBankDatas
		End Sub

		''' <summary>
		''' Defaults to the whole bank, with '?' marking unread data and '*' marking locked data.
		''' </summary>
		Public Function ToHexString() As String
			Return ToHexString(0, -1, "?"c, "*"c)
		End Function

		''' <summary>
		''' True returns plain hex of every byte and ignores the lists; False returns the masked
		''' form. Both return Nothing when there is no data.
		''' </summary>
		Public Function ToHexString(ByVal bIsHexStaringOnly As Boolean) As String
			Dim szHex As String = Nothing

			If (Me.BankDatas IsNot Nothing) Then

				If (bIsHexStaringOnly) Then
					szHex = BitConverter.ToString(Me.BankDatas).Replace("-", "")
				Else
					szHex = ToHexString()
				End If

			End If

			Return szHex
		End Function

		Public Function ToHexString(ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String
			Return ToHexString(0, -1, cUnreadChar, cLockChar)
		End Function

		Public Function ToHexString(ByVal iWordOffset As Int32, ByVal iWordLength As Int32) As String
			Return ToHexString(iWordOffset, iWordLength, "?"c, "*"c)
		End Function

		''' <summary>
		''' Builds a masked hex string at four characters per word. Every character starts as the
		''' unread mark, valid spans then copy in their real digits, and locked spans finally
		''' overwrite with the lock mark, so locked wins where lists overlap. For example, bytes 00
		''' 11 22 33 44 55 66 77 with valid word 0 length 2 and locked word 2 give 00112233****????.
		''' Offset 1 with length 2 returns 2233****.
		''' </summary>
		Public Function ToHexString(ByVal iWordOffset As Int32, ByVal iWordLength As Int32, ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String

			Dim szHexs As String = Nothing

			If (Me.BankDatas IsNot Nothing) Then
				Dim bUnreadData As Byte
				Dim bLockedData As Byte

				Dim oStrBytes As Byte()
				Dim oHexDatas As Byte()

				Dim iStartByteIdx As Int32
				Dim iLengthByte As Int32

				' Only the low byte of each mark survives, because the output is assembled in a
				' byte array.
				bUnreadData = (Asc(cUnreadChar) And Byte.MaxValue)
				bLockedData = (Asc(cLockChar) And Byte.MaxValue)

				szHexs = BitConverter.ToString(Me.BankDatas).Replace("-", "")

				' Hex digits are ASCII, so each character becomes one byte and byte indexes equal
				' character indexes.
				oStrBytes = System.Text.Encoding.Default.GetBytes(szHexs)
				ReDim oHexDatas(oStrBytes.Length - 1)

				For iIdx As Int32 = 0 To oHexDatas.Length - 1
					oHexDatas(iIdx) = bUnreadData
				Next

				szHexs = Nothing

				For Each oData As MemBankDataInfo In VaildDataList

					With oData
						' The byte address doubled is the hex-character index, so word 3 starts at
						' character 12.
						iStartByteIdx = .ByteAddress << 1
						iLengthByte = .ByteLength << 1
					End With

					Array.Copy(oStrBytes, iStartByteIdx, oHexDatas, iStartByteIdx, iLengthByte)
				Next

				For Each oData As MemBankDataInfo In LockedList

					With oData
						iStartByteIdx = .ByteAddress << 1
						iLengthByte = .ByteLength << 1
					End With

					For iByteIdx As Int32 = iStartByteIdx To (iStartByteIdx + iLengthByte) - 1
						oHexDatas(iByteIdx) = bLockedData
					Next
				Next

				' The window is measured in characters, four per word. A length of zero or less
				' means the rest of the string.
				iStartByteIdx = iWordOffset << 2

				If (iWordLength > 0) Then
					iLengthByte = iWordLength << 2
				Else
					iLengthByte = oHexDatas.Length
				End If

				' Clips the window to the end of the string. A start beyond the end leaves a
				' length of zero or less, and the result stays Nothing.
				If (iStartByteIdx + iLengthByte) > oHexDatas.Length Then
					iLengthByte = oHexDatas.Length - iStartByteIdx
				End If

				If (iLengthByte > 0) AndAlso Not ((iStartByteIdx + iLengthByte) > oHexDatas.Length) Then
					szHexs = System.Text.Encoding.Default.GetString(oHexDatas, iStartByteIdx, iLengthByte)
				End If

				oHexDatas = Nothing
				oStrBytes = Nothing
			End If

			Return szHexs
		End Function

		''' <summary>
		''' True only when the bank is valid, the window has a positive length and a non-negative
		''' start, and both ends of the window fall within FirstWordAddress to LastWordAddress. In
		''' addition, no unread span may have its first or last word inside the window. For example,
		''' with a bank covering words 0-7 and an unread span at word 4 with length 2, the window
		''' 0-3 passes but the window 3-6 fails.
		''' </summary>
		Public ReadOnly Property IsValidInRange(ByVal iWordOffset As Int32, ByVal iWordLength As Int32) As Boolean
			Get
				Dim bIsValid As Boolean
				Dim iWordOffset_End As Int32
				Dim iTmpIdx As Int32
				Dim iTmpEndIdx As Int32

				bIsValid = Me.IsValid

				If (bIsValid) Then

					bIsValid = False
					iWordOffset_End = (iWordOffset + iWordLength) - 1

					If (iWordLength > 0) AndAlso (iWordOffset >= 0) Then
						iTmpIdx = iWordOffset

						If (Not ((iTmpIdx >= Me.FirstWordAddress) AndAlso (iTmpIdx <= Me.LastWordAddress))) Then
						Else
							iTmpEndIdx = iWordOffset_End

							If (Not ((iTmpEndIdx >= Me.FirstWordAddress) AndAlso (iTmpEndIdx <= Me.LastWordAddress))) Then
							Else
								bIsValid = True
							End If
						End If

						If (bIsValid) Then

							For Each oData As MemBankDataInfo In Me.InvaildDataList
								With oData
									iTmpIdx = .WordAddress

									If (Not ((iTmpIdx >= iWordOffset) AndAlso (iTmpIdx <= iWordOffset_End))) Then
									Else
										bIsValid = False
										Exit For
									End If

									iTmpEndIdx = (.WordAddress + .WordLength) - 1

									If (Not ((iTmpEndIdx >= iWordOffset) AndAlso (iTmpEndIdx <= iWordOffset_End))) Then
									Else
										bIsValid = False
										Exit For
									End If

									' Stops at the first unread span that starts at or after the
									' window's end. This early exit assumes InvaildDataList is
									' sorted by ascending address.
									If .WordAddress >= iWordOffset_End Then
										Exit For
									End If
								End With
							Next
						End If
					End If
				End If

				Return bIsValid
			End Get
		End Property

		''' <summary>
		''' Applies the check to the whole covered span.
		''' </summary>
		Public ReadOnly Property IsValidInRange As Boolean
			Get
				Return Me.IsValidInRange(Me.FirstWordAddress, (Me.LastWordAddress - Me.FirstWordAddress) + 1)
			End Get
		End Property

	End Class

	''' <summary>
	''' Adds where reading first failed and the UM800L error code that failure returned.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("WordAddress: {FirstErrorWordAddress}, Error: {FirstErrorCode}, Length: {BankDatas.Length}, Data: {ToHexString()}")> _
	Friend Class MemBankRangeWithError
		Inherits MemBankRange

		Public ReadOnly FirstErrorWordAddress As Int32
		Public ReadOnly FirstErrorCode As UM800L.UM800LErrorCode


		Public Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iFirstWordAddress As Int32, ByVal iLastWordAddress As Int32, ByVal oVaildDataList As List(Of MemBankDataInfo), ByVal oLockedList As List(Of MemBankDataInfo), ByVal oInvaildDataList As List(Of MemBankDataInfo), ByVal bBankDatas As Byte(), ByVal iFirstErrorWordAddress As Int32, ByVal iFirstErrorCode As UM800L.UM800LErrorCode)
			MyBase.New(bMemBank, bIsValid, iFirstWordAddress, iLastWordAddress, oVaildDataList, oLockedList, oInvaildDataList, bBankDatas)

			Me.FirstErrorWordAddress = iFirstErrorWordAddress
			Me.FirstErrorCode = iFirstErrorCode
		End Sub

		''' <summary>
		''' The no-error form: the address is -1 and the code is SUCCESS.
		''' </summary>
		Public Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iFirstWordAddress As Int32, ByVal iLastWordAddress As Int32, ByVal oVaildDataList As List(Of MemBankDataInfo), ByVal oLockedList As List(Of MemBankDataInfo), ByVal oInvaildDataList As List(Of MemBankDataInfo), ByVal bBankDatas As Byte())
			Me.New(bMemBank, bIsValid, iFirstWordAddress, iLastWordAddress, oVaildDataList, oLockedList, oInvaildDataList, bBankDatas, -1, UM800L.UM800LErrorCode.SUCCESS)
		End Sub

	End Class

	''' <summary>
	''' The four banks of one tag, plus kill and access password lookups over the Reserved bank.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("{ToString("", "")}")> _
	Friend Class MemBankRanges
		Public ReadOnly Reserved As MemBankRange
		Public ReadOnly EPC As MemBankRange
		Public ReadOnly TID As MemBankRange
		Public ReadOnly User As MemBankRange

		Public Sub New(ByVal oReserved As MemBankRange, ByVal oEPC As MemBankRange, ByVal oTID As MemBankRange, ByVal oUser As MemBankRange)
			Me.Reserved = oReserved
			Me.EPC = oEPC
			Me.TID = oTID
			Me.User = oUser
		End Sub

		''' <summary>
		''' Returns a new array on each call, ordered so that each index equals its MemBank value.
		''' </summary>
		Public ReadOnly Property MemBanks As MemBankRange()
			Get
				Dim oMemBanks(3) As MemBankRange

				oMemBanks(0) = Me.Reserved
				oMemBanks(1) = Me.EPC
				oMemBanks(2) = Me.TID
				oMemBanks(3) = Me.User

				Return oMemBanks
			End Get
		End Property

		''' <summary>
		''' Returns Nothing for any value outside the four banks.
		''' </summary>
		Public ReadOnly Property MemBanks(ByVal bMemBank As MemBank) As MemBankRange
			Get
				Dim oMemBankRange As MemBankRange = Nothing

				Select Case bMemBank
					Case MemBank.Reserved
						oMemBankRange = Me.Reserved

					Case MemBank.EPC
						oMemBankRange = Me.EPC

					Case MemBank.TID
						oMemBankRange = Me.TID

					Case MemBank.User
						oMemBankRange = Me.User

				End Select

				Return oMemBankRange
			End Get
		End Property

		''' <summary>
		''' Expects all four banks to be set. Banks not marked valid are skipped, and the passwords
		''' are listed before the Reserved bank's hex.
		''' </summary>
		Public Overloads Function ToString(ByVal szDelimiter As String) As String

			Dim oRecBuilder As com.cyteren.TextRecordBuilder

			Dim oMemBankRange As MemBankRange

			oRecBuilder = New com.cyteren.TextRecordBuilder(szDelimiter)

			oMemBankRange = Me.Reserved
			With oMemBankRange

				If (.IsValid) Then
					oRecBuilder.AppendNewField("Kill Password: ", Me.KillPassword)
					oRecBuilder.AppendNewField("Access Password: ", Me.AccessPassword)
					oRecBuilder.AppendNewField("Reserved Bank: ", .ToHexString())
				End If
			End With

			oMemBankRange = Me.EPC
			With oMemBankRange

				If (.IsValid) Then
					oRecBuilder.AppendNewField("EPC Bank: ", .ToHexString())
				End If
			End With

			oMemBankRange = Me.TID
			With oMemBankRange

				If (.IsValid) Then
					oRecBuilder.AppendNewField("TID Bank: ", .ToHexString())
				End If
			End With

			oMemBankRange = Me.User
			With oMemBankRange

				If (.IsValid) Then
					oRecBuilder.AppendNewField("User Bank: ", .ToHexString())
				End If
			End With

			Return oRecBuilder.ToString()
		End Function

		Public Overrides Function ToString() As String
			Return MyClass.ToString(Environment.NewLine)
		End Function

		''' <summary>
		''' Returns the index of the first entry whose span contains the request's first or last
		''' word, or -1 when none does. For example, a request at address 2 with length 2 (words
		''' 2-3) finds an entry at word 0 with length 4, because word 2 lies within words 0-3.
		''' </summary>
		Public Function FindDataInfo(ByVal oInfoList As List(Of MemBankDataInfo), ByVal iStartWordAdress As Int32, ByVal iWordLength As Int32) As Int32
			Dim iDataIndex As Int32
			Dim iTmpIdx As Int32
			Dim iTmpEndIdx As Int32
			Dim iDataEndIdx As Int32

			iTmpEndIdx = (iStartWordAdress + iWordLength) - 1

			iDataIndex = -1

			With oInfoList

				For iIdx As Int32 = 0 To .Count - 1

					With .Item(iIdx)
						iDataEndIdx = (.WordAddress + .WordLength) - 1

						iTmpIdx = iStartWordAdress

						If (Not ((iTmpIdx >= .WordAddress) AndAlso (iTmpIdx <= iDataEndIdx))) Then
							iTmpIdx = iTmpEndIdx

							If (Not ((iTmpIdx >= .WordAddress) AndAlso (iTmpIdx <= iDataEndIdx))) Then
							Else
								iDataIndex = iIdx
							End If
						Else
							iDataIndex = iIdx
						End If
					End With

					If (iDataIndex <> -1) Then
						Exit For
					End If
				Next

			End With

			Return iDataIndex
		End Function

		''' <summary>
		''' Returns the hex of iWordLength words starting at iWordAdress, without dashes; address 2
		''' with length 2 gives the eight digits of bytes 4-7. The bound is checked against the
		''' Reserved bank's data, which is the bank both callers pass. A window that runs past that
		''' end gives Nothing.
		''' </summary>
		Public Function GetMemBankHexData(ByVal oMemBank As MemBankRange, ByVal iWordAdress As Int32, ByVal iWordLength As Int32) As String
			Dim szMemBankData As String
			Dim iByteOffset As Int32
			Dim iByteLen As Int32

			szMemBankData = Nothing

			If (oMemBank IsNot Nothing) Then

				iByteOffset = iWordAdress << 1
				iByteLen = iWordLength << 1

				If Not ((iByteOffset + iByteLen) > Me.Reserved.BankDatas.Length) Then
					szMemBankData = BitConverter.ToString(oMemBank.BankDatas, iByteOffset, iByteLen).Replace("-", "")
				End If

			End If

			Return szMemBankData
		End Function

		''' <summary>
		''' True when some locked span of a valid Reserved bank touches word 0 or word 1.
		''' </summary>
		Public ReadOnly Property KillPasswordIsLocked As Boolean
			Get
				Dim iDataIndex As Int32 = -1

				If (Me.Reserved IsNot Nothing) AndAlso (Me.Reserved.IsValid) Then
					iDataIndex = Me.FindDataInfo(Me.Reserved.LockedList, 0, PASSWORD_WORD_LENGTH)
				End If

				Return iDataIndex <> -1
			End Get
		End Property

		''' <summary>
		''' Returns the hex of words 0-1 when a valid span covers either word. Otherwise it returns
		''' LOCKED_PASSWORD when that area is locked, and Nothing in every other case, including a
		''' Reserved bank that is not valid.
		''' </summary>
		Public ReadOnly Property KillPassword As String
			Get
				Dim szKillPassword As String = Nothing
				Dim iDataIndex As Int32 = -1

				If (Me.Reserved IsNot Nothing) Then

					If (Me.Reserved.IsValid) Then
						iDataIndex = Me.FindDataInfo(Me.Reserved.VaildDataList, 0, PASSWORD_WORD_LENGTH)
					End If

					If (iDataIndex <> -1) Then

						With Me.Reserved.VaildDataList(iDataIndex)
							szKillPassword = Me.GetMemBankHexData(Me.Reserved, 0, PASSWORD_WORD_LENGTH)
						End With

					ElseIf (KillPasswordIsLocked) Then
						szKillPassword = LOCKED_PASSWORD
					End If

				End If

				Return szKillPassword
			End Get
		End Property

		''' <summary>
		''' Same test as KillPasswordIsLocked, applied to words 2-3.
		''' </summary>
		Public ReadOnly Property AccessPasswordIsLocked As Boolean
			Get
				Dim iDataIndex As Int32 = -1

				If (Me.Reserved IsNot Nothing) AndAlso (Me.Reserved.IsValid) Then
					iDataIndex = Me.FindDataInfo(Me.Reserved.LockedList, ACCESS_PASSWORD_WORD_ADDRESS, PASSWORD_WORD_LENGTH)
				End If

				Return iDataIndex <> -1
			End Get
		End Property

		''' <summary>
		''' Same rules as KillPassword, applied to the access password at words 2-3.
		''' </summary>
		Public ReadOnly Property AccessPassword As String
			Get
				Dim szAccessPassword As String = Nothing
				Dim iDataIndex As Int32 = -1

				If (Me.Reserved IsNot Nothing) Then

					If (Me.Reserved.IsValid) Then
						iDataIndex = Me.FindDataInfo(Me.Reserved.VaildDataList, ACCESS_PASSWORD_WORD_ADDRESS, PASSWORD_WORD_LENGTH)
					End If

					If (iDataIndex <> -1) Then

						With Me.Reserved.VaildDataList(iDataIndex)
							szAccessPassword = Me.GetMemBankHexData(Me.Reserved, ACCESS_PASSWORD_WORD_ADDRESS, PASSWORD_WORD_LENGTH)
						End With

					ElseIf (AccessPasswordIsLocked) Then
						szAccessPassword = LOCKED_PASSWORD
					End If

				End If

				Return szAccessPassword
			End Get
		End Property

	End Class

	''' <summary>
	''' One inventoried tag: its parsed EPC, the banks read from it and, when the TID bank is valid,
	''' the decoded TID.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("{ToString("", "")}")> _
	Friend Class Gen2Tag

		Public ReadOnly EPC As EPCInfo
		Public ReadOnly TIDInfo As TIDInfo
		Public ReadOnly MemBanks As MemBankRanges

		''' <summary>
		''' Expects oMemBanks and its TID bank to be set. TIDInfo stays Nothing when the TID bank is
		''' not valid, and each TIDInfo is built from that bank's bytes.
		''' </summary>
		Public Sub New(ByVal oEPC As EPCInfo, ByVal oMemBanks As MemBankRanges)
			Me.EPC = oEPC
			Me.MemBanks = oMemBanks

			With Me.MemBanks.TID
				If (.IsValid) Then
					Me.TIDInfo = New TIDInfo(.BankDatas)
				End If
			End With
		End Sub

		''' <summary>
		''' The string form goes through HexToBytes inside EPCInfo.
		''' </summary>
		Public Sub New(ByVal szEPC As String, ByVal oMemBanks As MemBankRanges)
			Me.New(New EPCInfo(szEPC), oMemBanks)
		End Sub

		Public Sub New(ByVal bEPCs As Byte(), ByVal oMemBanks As MemBankRanges)
			Me.New(New EPCInfo(bEPCs), oMemBanks)
		End Sub

		''' <summary>
		''' Becomes False as soon as a valid bank has an unread span inside its covered span. Banks
		''' not marked valid are skipped, so they never make the result False.
		''' </summary>
		Public ReadOnly Property IsContiguousVaildMemory As Boolean
			Get
				Dim bIsContiguous As Boolean

				With Me.MemBanks

					bIsContiguous = True

					For Each oMemBank As MemBankRange In .MemBanks
						With oMemBank
							If (bIsContiguous) Then

								If (.IsValid) Then
									bIsContiguous = .IsValidInRange

									If Not (bIsContiguous) Then
										Exit For
									End If
								End If
							End If
						End With
					Next
				End With

				Return bIsContiguous
			End Get
		End Property

		''' <summary>
		''' Returns the raw PC+EPC hex as received, not the EPC with the XPC words removed.
		''' </summary>
		Public ReadOnly Property EPCHex As String
			Get
				Dim szEPC As String = Nothing

				If (Me.EPC IsNot Nothing) Then
					szEPC = Me.EPC.QueryEPC
				End If

				Return szEPC
			End Get
		End Property

		Public ReadOnly Property TIDHex As String
			Get
				Dim szTID As String = Nothing

				If (Me.TIDInfo IsNot Nothing) Then
					szTID = Me.TIDInfo.TID
				End If

				Return szTID
			End Get
		End Property

		''' <summary>
		''' Writes the EPC line first, then the TID details and the bank dump, each added as a field
		''' with the same delimiter.
		''' </summary>
		Public Overloads Function ToString(ByVal szDelimiter As String) As String
			Dim oRecBuilder As TextRecordBuilder

			oRecBuilder = New TextRecordBuilder(szDelimiter)

			oRecBuilder.AppendNewField("EPC: ")

			If (Me.EPC IsNot Nothing) Then
				oRecBuilder.Append(Me.EPC)
			Else
				oRecBuilder.Append("<Empty>")
			End If

			If (Me.TIDInfo IsNot Nothing) Then
				oRecBuilder.AppendNewField(Me.TIDInfo.ToString(szDelimiter))
			End If

			If (Me.MemBanks IsNot Nothing) Then
				oRecBuilder.AppendNewField(Me.MemBanks.ToString(szDelimiter))
			End If

			Return oRecBuilder.ToString()
		End Function

		Public Overrides Function ToString() As String
			Return MyClass.ToString(Environment.NewLine)
		End Function

	End Class

	''' <summary>
	''' Parses PC+EPC bytes. QueryEPC always keeps the hex of the input as given, while EPC, XPC and
	''' the PC flags are filled only when the length in the PC matches the input. The conversions
	''' and the &amp; and + operators let an EPCInfo stand in for its QueryEPC string; a Nothing
	''' instance contributes Nothing.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("EPC: {QueryEPC}")> _
	Friend Class EPCInfo
		Public Shared Widening Operator CType(ByVal oEPCInfo As EPCInfo) As String
			Dim szEPC As String

			szEPC = Nothing

			If (oEPCInfo IsNot Nothing) Then
				szEPC = oEPCInfo.QueryEPC
			End If

			Return szEPC
		End Operator

		''' <summary>
		''' A Nothing string gives Nothing; any other string is parsed through HexToBytes.
		''' </summary>
		Public Shared Narrowing Operator CType(ByVal szEPC As String) As EPCInfo
			Dim oEPC As EPCInfo

			oEPC = Nothing

			If (szEPC IsNot Nothing) Then
				oEPC = New EPCInfo(szEPC)
			End If

			Return oEPC
		End Operator

		Public Shared Narrowing Operator CType(ByVal bEPCs As Byte()) As EPCInfo
			Dim oEPC As EPCInfo

			oEPC = Nothing

			If (bEPCs IsNot Nothing) Then
				oEPC = New EPCInfo(bEPCs)
			End If

			Return oEPC
		End Operator

		Private Shared Function GetQueryEPCHex(ByVal oEPCInfo As EPCInfo) As String
			Dim szEPC As String = Nothing

			If (oEPCInfo IsNot Nothing) Then
				szEPC = oEPCInfo.QueryEPC
			End If

			Return szEPC
		End Function

		Public Shared Operator &(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
			Return (szText & GetQueryEPCHex(oEPCInfo))
		End Operator

		Public Shared Operator &(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
			Return (GetQueryEPCHex(oEPCInfo) & szText)
		End Operator

		Public Shared Operator +(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
			Return (szText & GetQueryEPCHex(oEPCInfo))
		End Operator

		Public Shared Operator +(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
			Return (GetQueryEPCHex(oEPCInfo) & szText)
		End Operator

		Public ReadOnly QueryEPC As String
		Public ReadOnly EPC As String
		Public ReadOnly XPC As String
		Public ReadOnly UMI As Boolean
		Public ReadOnly IsGS1EPCglobalApplication As Boolean
		Public ReadOnly AFI As Int32
		Public ReadOnly IsBatteryAssisted As Boolean


		Public Sub New(ByVal szEPC As String)
			Me.New(HexToBytes(szEPC))
		End Sub

		''' <summary>
		''' The EPC word count is the top five bits of the first PC byte, and it must equal the
		''' number of bytes after the two PC bytes. For example, a first byte of 0x30 means 6 words
		''' and requires exactly 14 bytes. Any exception during parsing, such as an index past the
		''' end, marks the input invalid.
		''' </summary>
		Public Sub New(ByVal bEPCs As Byte())
			Dim bIsValid As Boolean

			Dim bIsUMI As Boolean
			Dim iEPCLength As Int32
			Dim iEPCWordLen As Int32 = 0
			Dim iByteLen As Int32

			Dim szXPC As String = Nothing
			Dim szEPC As String = Nothing

			Dim bIsBatteryAssisted As Boolean
			Dim bIsGS1EPCglobalApplication As Boolean
			Dim iAFI As Int32

			Dim szQueryEPC As String = Nothing

			bIsValid = False

			Try

				If (bEPCs IsNot Nothing) Then
					szQueryEPC = BitConverter.ToString(bEPCs).Replace("-", "")
					iByteLen = bEPCs.Length

					If (iByteLen >= PC_BYTE_LENGTH) Then
						iEPCWordLen = (bEPCs(0) And &HF8I) >> 3
						iEPCLength = iEPCWordLen << 1

						If ((PC_BYTE_LENGTH + iEPCLength) = iByteLen) Then
							bIsValid = True
						End If
					End If

				End If

				If (bIsValid) Then
					' XPC words are counted from the PC: bit 1 of the first byte adds one word,
					' and bit 7 of the first XPC byte adds a second.
					Dim iPCval As Int32 = bEPCs(0)
					Dim iUMXI As Int32 = 0
					Dim szXPC_EPC As String

					If (iPCval And &H4I) Then
						bIsUMI = True
					Else
						bIsUMI = False
					End If

					If (iPCval And &H2I) Then
						iUMXI += 1

						If (bEPCs(2) And &H80I) Then ' Extend XI
							iUMXI += 1
						End If

						' Battery assistance is read from bit 7 of the second XPC byte.
						If (bEPCs(3) And &H80I) Then ' BA
							bIsBatteryAssisted = True
						Else
							bIsBatteryAssisted = False
						End If
					End If

					' Bit 0 sets IsGS1EPCglobalApplication. When that bit is clear, the second PC
					' byte is taken as AFI; when it is set, AFI stays 0 on valid input.
					If (iPCval And &H1I) Then
						bIsGS1EPCglobalApplication = True
					Else
						iAFI = bEPCs(1)
						bIsGS1EPCglobalApplication = False
					End If

					' Rebuilds the PC with the word count reduced by the XPC words, keeping the
					' low three flag bits. For example, a first byte of 0x32 (6 words, XI set, one
					' XPC word) becomes 0x2A, so EPC starts with 2A followed by the second PC
					' byte.
					iEPCWordLen -= iUMXI

					iPCval = (((iEPCWordLen << 3) Or (iPCval And &H7I)) And Byte.MaxValue)
					iPCval = (iPCval << 8) Or bEPCs(1)

					szXPC_EPC = iPCval.ToString("X").PadLeft(4, "0"c)


					' XPC keeps the XPC bytes as hex, and the EPC body starts right after them.
					If (iUMXI > 0) Then

						iUMXI <<= 1
						iEPCLength -= iUMXI

						szXPC = BitConverter.ToString(bEPCs, 2, iUMXI).Replace("-", "")
					End If

					szEPC = szXPC_EPC

					' Appends the EPC body only when bytes remain after the PC and XPC and the
					' slice fits, so a tag with only a PC yields just its four PC digits.
					If ((PC_BYTE_LENGTH + iUMXI) < bEPCs.Length) Then

						If Not ((PC_BYTE_LENGTH + iUMXI + iEPCLength) > bEPCs.Length) Then
							szEPC &= BitConverter.ToString(bEPCs, (PC_BYTE_LENGTH + iUMXI), iEPCLength).Replace("-", "")
						End If
					End If

				End If

			Catch ex As Exception
				bIsValid = False
			End Try


			' Invalid input clears every parsed field and sets AFI to -1, while QueryEPC still
			' keeps the raw hex.
			If Not (bIsValid) Then
				iAFI = -1
				bIsGS1EPCglobalApplication = False
				bIsUMI = False
				szXPC = Nothing
				szEPC = Nothing
				bIsBatteryAssisted = False
			End If

			Me.UMI = bIsUMI

			Me.QueryEPC = szQueryEPC

			Me.IsGS1EPCglobalApplication = bIsGS1EPCglobalApplication
			Me.AFI = iAFI
			Me.IsBatteryAssisted = bIsBatteryAssisted

			Me.XPC = szXPC
			Me.EPC = szEPC
		End Sub

		Public Overrides Function ToString() As String
			Return Me.QueryEPC
		End Function

	End Class


	''' <summary>
	''' Decodes a TID bank. It reads the class byte first; for Gen2 tags it then reads the designer
	''' ID and the model number and, with XTID, a serial number and capability words. Names come
	''' from shared tables: TIDInfoList for designers and models, and a private list for ISO
	''' manufacturer codes. Every numeric field starts at -1, and only IsValidTID tells whether
	''' decoding finished.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Model: {ModelName}, TID: {TID}, S/N: {SerialNumber}")> _
	Friend Class TIDInfo

		Public Enum ClassIDConstants
			<Description("APACS (ISO/IEC 7816-6)")> ISO_IEC_7816_6 = &HE0I
			<Description("UHF Class 1 Gen 2")> UHFC1G2 = &HE2I
		End Enum

		Private Const DesignerAlien As String = "Alien Technology"
		Private Const DesignerNXP As String = "NXP Semiconductors"

		Public ReadOnly TID As String
		Public ReadOnly ClassID As ClassIDConstants
		Public ReadOnly MDID As Int32
		Public ReadOnly ModelNumber As Int32

		Public ReadOnly ManufacturerID As Int32

		Public ReadOnly IsXTIDSupported As Boolean
		Public ReadOnly IsSecuritySupported As Boolean
		Public ReadOnly IsFileSupported As Boolean
		Public ReadOnly SerialNumberWordLength As Int32
		Public ReadOnly SerialNumber As String
		Public ReadOnly IsXTIDExtendedHeader As Boolean
		Public ReadOnly OptionalCommands As OptionalCommandsSupportedInfo
		Public ReadOnly BlcokWriteInfo As BlockWriteEraseInfo
		Public ReadOnly BlcokEraseInfo As BlockWriteEraseInfo
		Public ReadOnly UserMemoryWordSize As Int32
		Public ReadOnly BlockPermaLockBlockWordSize As Int32

		Public ReadOnly IsValidTID As Boolean

		''' <summary>
		''' Both tables are built once, on first use of TIDInfo, and are shared by every instance.
		''' </summary>
		Private Shared ReadOnly m_oAPACSManufacturers As APACSManufacturerInfoList = New APACSManufacturerInfoList()
		Public Shared ReadOnly TIDInfoList As DesignerInfoList = New DesignerInfoList()

		''' <summary>
		''' Returns the Description attribute when the value has one. Otherwise it returns the last
		''' three hex digits followed by the decimal name; for example, a ClassID of 0x30, which
		''' matches no member, gives "030 (48D)".
		''' </summary>
		Private Function GetEnumDescription(ByVal iValue As [Enum]) As String
			Dim szName As String
			Dim oFieldInfo As Reflection.FieldInfo
			Dim oDescriptionAttributes As DescriptionAttribute()
			Dim szDes As String

			szName = iValue.ToString()

			szDes = Nothing
			oFieldInfo = iValue.GetType().GetField(szName)

			If (oFieldInfo IsNot Nothing) Then
				oDescriptionAttributes = CType(oFieldInfo.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False), DescriptionAttribute())

				If (oDescriptionAttributes IsNot Nothing) Then
					If (oDescriptionAttributes.Length > 0) Then
						szDes = oDescriptionAttributes(0).Description
					End If
				End If
			End If

			If (szDes Is Nothing) Then
				szDes = Right(iValue.ToString("X").PadLeft(3, "0"c), 3) & " (" & szName & "D)"
			End If

			Return szDes
		End Function

		''' <summary>
		''' 16 bits per word, so 32 bits give 2 words and 64 bits give 4.
		''' </summary>
		Private Shared Function BitsToWords(ByVal iBits As Int32) As Int32
			Return (iBits >> 4)
		End Function

		''' <summary>
		''' Returns the first model, searching designers in list order, whose primary or alternate
		''' product name matches without regard to case. With no match it returns the unknown model
		''' number, -1.
		''' </summary>
		Public Shared Function ModelNameToNumber(ByVal szModelName As String) As Int32
			Dim iModelNumber As Int32
			Dim oModelInfo As ModelNumberInfo

			iModelNumber = DesignerInfoList.UnknownModelNumber.ModelNumber

			For Each oDesignerInfo As DesignerInfo In TIDInfoList
				oModelInfo = oDesignerInfo.Find(szModelName)

				If (oModelInfo IsNot Nothing) Then
					iModelNumber = oModelInfo.ModelNumber
					Exit For
				End If

			Next

			Return iModelNumber
		End Function

		''' <summary>
		''' An MDID of -1 finds UnknownDesigner, which the list holds under MDID -1. Any other miss
		''' falls back to that designer's name as well.
		''' </summary>
		Public ReadOnly Property Designer As String
			Get
				Dim szDesigner As String = Nothing
				Dim oDesignerInfo As DesignerInfo

				oDesignerInfo = TIDInfoList.Find(MDID)

				If (oDesignerInfo Is Nothing) Then
					szDesigner = DesignerInfoList.UnknownDesigner.Designer
				Else
					szDesigner = oDesignerInfo.Designer
				End If

				Return szDesigner
			End Get
		End Property

		''' <summary>
		''' Three hex digits, so 3 gives 003. Returns Nothing while MDID is -1.
		''' </summary>
		Public ReadOnly Property MDIDHex As String
			Get
				Dim szMDID As String = Nothing

				If (MDID <> -1) Then
					szMDID = MDID.ToString("X").PadLeft(3, "0"c)
				End If

				Return szMDID
			End Get
		End Property

		''' <summary>
		''' An unknown designer gives the unknown product name, while a known designer without the
		''' model gives Nothing. For a model with several product names, the first hex digit of TID
		''' picks an entry by index, and ProductName returns Nothing when that index is past the end
		''' of the list.
		''' </summary>
		Public ReadOnly Property ModelName As String
			Get
				Dim szModel As String = Nothing
				Dim oModelInfo As ModelNumberInfo
				Dim oDesignerInfo As DesignerInfo

				oDesignerInfo = TIDInfoList.Find(MDID)

				If (oDesignerInfo IsNot Nothing) Then

					oModelInfo = oDesignerInfo.Find(ModelNumber)

					If (oModelInfo IsNot Nothing) Then
						Dim oMultiInfo As ModelNumberMultiProductInfo

						szModel = oModelInfo.Product

						oMultiInfo = TryCast(oModelInfo, ModelNumberMultiProductInfo)

						If (oMultiInfo IsNot Nothing) Then

							If (Me.TID IsNot Nothing) AndAlso (Me.TID.Length > 0) Then
								Dim version As Int32

								If Integer.TryParse(Me.TID.Substring(0, 1), Globalization.NumberStyles.HexNumber, Nothing, version) Then
									szModel = oMultiInfo.ProductName(version)
								End If
							End If
						End If

					End If
				Else
					szModel = DesignerInfoList.UnknownModelNumber.Product
				End If

				Return szModel
			End Get
		End Property

		Public ReadOnly Property ModelNumberHex As String
			Get
				Dim szModelNumber As String = Nothing

				If (ModelNumber <> -1) Then
					szModelNumber = ModelNumber.ToString("X").PadLeft(3, "0"c)
				End If

				Return szModelNumber
			End Get
		End Property

		''' <summary>
		''' Two hex digits. Returns Nothing while ManufacturerID is -1.
		''' </summary>
		Public ReadOnly Property ManufacturerIDHex As String
			Get
				Dim szManufacturerID As String = Nothing

				If (Me.ManufacturerID <> -1) Then
					szManufacturerID = Me.ManufacturerID.ToString("X").PadLeft(2, "0"c)
				End If

				Return szManufacturerID
			End Get
		End Property

		''' <summary>
		''' An ID of -1 resolves to the unknown manufacturer entry. An ID missing from the table
		''' gives only its hex in parentheses, so ID 0x7F gives " (7F)".
		''' </summary>
		Public ReadOnly Property Manufacturer As String
			Get
				Dim szManufacturer As String = Nothing
				Dim oManufacturerInfo As ManufacturerInfo

				oManufacturerInfo = TIDInfo.m_oAPACSManufacturers.Find(Me.ManufacturerID)

				If Not (oManufacturerInfo Is Nothing) Then
					szManufacturer = oManufacturerInfo.Manufacturer
				Else
					szManufacturer &= " (" & Me.ManufacturerIDHex & ")"
				End If

				Return szManufacturer
			End Get
		End Property

		Public ReadOnly Property ClassDescription As String
			Get
				Return GetEnumDescription(ClassID)
			End Get
		End Property

		Public Shared Widening Operator CType(ByVal oTIDInfo As TIDInfo) As String
			Dim szTID As String
			szTID = Nothing

			If (oTIDInfo IsNot Nothing) Then
				szTID = oTIDInfo.TID
			End If

			Return szTID
		End Operator

		''' <summary>
		''' A Nothing string gives Nothing; any other string is parsed through HexToBytes first.
		''' </summary>
		Public Shared Narrowing Operator CType(ByVal szTID As String) As TIDInfo
			Dim oTIDInfo As TIDInfo

			oTIDInfo = Nothing

			If (szTID IsNot Nothing) Then
				oTIDInfo = New TIDInfo(HexToBytes(szTID))
			End If

			Return oTIDInfo
		End Operator

		Public Shared Narrowing Operator CType(ByVal bTIDs As Byte()) As TIDInfo
			Dim oTIDInfo As TIDInfo

			oTIDInfo = Nothing

			If (bTIDs IsNot Nothing) Then
				oTIDInfo = New TIDInfo(bTIDs)
			End If

			Return oTIDInfo
		End Operator

		Private Shared Function GetTIDCHex(ByVal oTIDInfo As TIDInfo) As String
			Dim szTID As String = Nothing

			If (oTIDInfo IsNot Nothing) Then
				szTID = oTIDInfo.TID
			End If

			Return szTID
		End Function

		Public Shared Operator &(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
			Return (szText & GetTIDCHex(oTIDInfo))
		End Operator

		Public Shared Operator &(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
			Return (GetTIDCHex(oTIDInfo) & szText)
		End Operator

		Public Shared Operator +(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
			Return (szText & GetTIDCHex(oTIDInfo))
		End Operator

		Public Shared Operator +(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
			Return (GetTIDCHex(oTIDInfo) & szText)
		End Operator

		''' <summary>
		''' Fills in defaults first, so every early exit leaves -1 or Nothing values and IsValidTID
		''' False. Fewer than four bytes stops decoding there. The class byte then selects ISO
		''' 7816-6 or Gen2 decoding, and any other class leaves the TID invalid with only ClassID
		''' and TID set.
		''' </summary>
		Public Sub New(ByVal bBankDatas As Byte())
			Dim iBankLength As Int32

			Me.IsValidTID = False
			Me.MDID = -1
			Me.ModelNumber = -1
			Me.ManufacturerID = -1

			Me.IsXTIDSupported = False
			Me.IsSecuritySupported = False
			Me.IsFileSupported = False
			Me.SerialNumberWordLength = -1
			Me.SerialNumber = Nothing
			Me.IsXTIDExtendedHeader = False
			Me.OptionalCommands = Nothing
			Me.BlcokWriteInfo = Nothing
			Me.BlcokEraseInfo = Nothing
			Me.UserMemoryWordSize = -1
			Me.BlockPermaLockBlockWordSize = -1

			Me.TID = Nothing

			iBankLength = 0

			If (bBankDatas IsNot Nothing) Then
				iBankLength = bBankDatas.Length
				' TID keeps the hex of the whole bank, whatever the outcome of decoding.
				Me.TID = BitConverter.ToString(bBankDatas).Replace("-", "")
			End If

			If (iBankLength >= TID_BYTE_LENGTH) Then

				Me.ClassID = CType(bBankDatas(0), ClassIDConstants)

				Select Case Me.ClassID

					' For the ISO class, the second byte is the manufacturer ID. From eight bytes
					' on, the rest of the bank is the serial number, so 8 bytes give a 6-byte
					' serial.
					Case ClassIDConstants.ISO_IEC_7816_6
						Me.ManufacturerID = bBankDatas(1)

						If (iBankLength >= 8) Then
							Dim iSNLen As Int32

							iSNLen = iBankLength - 2
							Me.SerialNumberWordLength = iSNLen * 8
							Me.SerialNumber = BitConverter.ToString(bBankDatas, 2, iSNLen).Replace("-", "")

							Me.IsValidTID = True
						End If

					Case ClassIDConstants.UHFC1G2

						Dim iOffsetIdx As Int32
						Dim iTmpValue As Int32
						Dim iXTIDHeader As Int32
						Dim bXTIDExtendedHeaderSupport As Boolean
						Dim bECDSASecuritySupport As Boolean
						Dim bBlockPermaLockSupport As Boolean
						Dim bIsReservedSupported As Boolean
						Dim oOptionalCmdsInfo As OptionalCommandsSupportedInfo
						Dim oBlockWriteInfo As BlockWriteEraseInfo
						Dim oBlockEraseInfo As BlockWriteEraseInfo
						Dim iUserMemoryWordSize As Int32
						Dim iSNWordLen As Int32
						Dim iBlockPermaLockBlockWordSize As Int32
						Dim szSN As String

						oOptionalCmdsInfo = Nothing
						oBlockWriteInfo = Nothing
						oBlockEraseInfo = Nothing
						iOffsetIdx = 0
						iUserMemoryWordSize = -1
						iBlockPermaLockBlockWordSize = -1
						iSNWordLen = -1
						szSN = Nothing

						' MDID is the 12 bits made of byte 1 and the high nibble of byte 2. The
						' model number is the low nibble of byte 2 followed by byte 3, and shifts
						' bind tighter than Or. For example, bytes E2 80 11 05 give MDID 0x801 and
						' model 0x105.
						iTmpValue = bBankDatas(1)
						iTmpValue = (iTmpValue << 4) Or bBankDatas(2) >> 4
						Me.MDID = iTmpValue

						iTmpValue = bBankDatas(2) And &HFI
						iTmpValue = (iTmpValue << 8) Or bBankDatas(3)
						Me.ModelNumber = iTmpValue

						' Bits 9, 10 and 11 of the MDID field flag file, security and XTID
						' support. Only the XTID branch masks these flags off to leave nine bits,
						' so 0x801 becomes 0x001 there.
						If (Me.MDID And &H200I) Then
							Me.IsFileSupported = True
						End If

						If (Me.MDID And &H400I) Then
							Me.IsSecuritySupported = True
						End If

						If (Me.MDID And &H800I) Then
							Me.IsXTIDSupported = True

							Me.MDID = Me.MDID And &H1FFI

							iXTIDHeader = 0

							' The XTID header is the big-endian word at bytes 4-5. If the bank is
							' shorter, the header stays 0 and the TID stays invalid.
							If (iBankLength >= 6) Then

								iXTIDHeader = CInt(bBankDatas(4)) << 8 Or bBankDatas(5)

								bXTIDExtendedHeaderSupport = (iXTIDHeader And &H1I)

								' Decoding continues only when there is no extended header and
								' bits 1-9 are clear. Later sections then start at byte 6.
								If Not (bXTIDExtendedHeaderSupport) AndAlso ((iXTIDHeader And &H3FEI) = 0) Then
									iOffsetIdx = 6

									bECDSASecuritySupport = (iXTIDHeader And &H400I)
									bBlockPermaLockSupport = (iXTIDHeader And &H800I)
									bIsReservedSupported = (iXTIDHeader And &H1000I)

									' Bits 13-15 give the serial length: 0 means none, and any
									' other value n means n + 2 words. So 1 gives 3 words (6
									' bytes) and 7 gives 9 words (18 bytes).
									iTmpValue = (iXTIDHeader >> 13)

									If (iTmpValue > 0) Then
										iTmpValue = 3 + (iTmpValue - 1)
									End If

									iSNWordLen = iTmpValue

									If (iTmpValue > 0) Then
										iTmpValue = iTmpValue << 1
									End If

									' The serial must be fully present in the bank for the TID to
									' count as valid.
									If (iBankLength >= (iOffsetIdx + iTmpValue)) Then
										szSN = BitConverter.ToString(bBankDatas, iOffsetIdx, iTmpValue).Replace("-", "")
										iOffsetIdx += iTmpValue
										Me.IsValidTID = True
									End If

								End If

							End If

							' If any of bits 10-12 is set, the next word holds the optional
							' command flags and must be present in the bank.
							If (Me.IsValidTID) AndAlso (iXTIDHeader And &H1C00I) Then
								Me.IsValidTID = False

								If (iBankLength >= (iOffsetIdx + 2)) Then
									iTmpValue = CInt(bBankDatas(iOffsetIdx)) << 8 Or bBankDatas(iOffsetIdx + 1)
									iOffsetIdx += 2

									oOptionalCmdsInfo = New OptionalCommandsSupportedInfo(iTmpValue)
									Me.IsValidTID = True
								End If
							End If

							' Block write and erase info needs eight more bytes. After
							' Array.Reverse, BitConverter on a little-endian machine reads offset
							' 0 as original bytes 4-7 in big-endian order, which become the write
							' info. It reads offset 4 as original bytes 0-3, which become the
							' erase info.
							If (Me.IsValidTID) Then
								If (bBlockPermaLockSupport) Then
									Me.IsValidTID = False

									If (iBankLength >= (iOffsetIdx + 8)) Then
										Dim iBlockValue As Byte()
										ReDim iBlockValue(7)

										Array.Copy(bBankDatas, iOffsetIdx, iBlockValue, 0, 8)
										Me.IsValidTID = True
										iOffsetIdx += 8

										Array.Reverse(iBlockValue)

										iTmpValue = BitConverter.ToInt32(iBlockValue, 0)
										oBlockWriteInfo = New BlockWriteEraseInfo(iTmpValue)

										iTmpValue = BitConverter.ToInt32(iBlockValue, 4)
										oBlockEraseInfo = New BlockWriteEraseInfo(iTmpValue)
									End If

								End If

							End If

							' With bit 10 set, one more word must be present; its low byte becomes
							' UserMemoryWordSize.
							If (Me.IsValidTID) Then
								If (bECDSASecuritySupport) Then
									Me.IsValidTID = False

									If (iBankLength >= (iOffsetIdx + 2)) Then
										iTmpValue = CInt(bBankDatas(iOffsetIdx)) << 8 Or bBankDatas(iOffsetIdx + 1)
										iOffsetIdx += 2

										iUserMemoryWordSize = iTmpValue And &HFFI
										iBlockPermaLockBlockWordSize = (iTmpValue >> 16) And &HFFI
										Me.IsValidTID = True
									End If

								End If
							End If

							' The XTID fields are published only when every section decoded.
							' Otherwise XTID support is reported as absent.
							If (Me.IsValidTID) Then
								Me.SerialNumberWordLength = iSNWordLen
								Me.SerialNumber = szSN
								Me.IsXTIDExtendedHeader = bXTIDExtendedHeaderSupport
								Me.OptionalCommands = oOptionalCmdsInfo
								Me.BlcokWriteInfo = oBlockWriteInfo
								Me.BlcokEraseInfo = oBlockEraseInfo
								Me.UserMemoryWordSize = iUserMemoryWordSize
								Me.BlockPermaLockBlockWordSize = iBlockPermaLockBlockWordSize
							Else
								Me.IsXTIDSupported = False
							End If

						Else
							' NO XTID Supported
							Dim oModelInfo As ModelNumberInfo
							Dim oDesignerInfo As DesignerInfo

							' Without XTID, the TID is valid from four bytes. A serial number is
							' read only when the designer's entry for the model carries a serial
							' location. For example, word offset 2 with length 4 reads bytes 4-11
							' and needs a 12-byte bank; a shorter bank gives "<Unread>".
							Me.IsValidTID = True

							oDesignerInfo = TIDInfoList.Find(Me.MDID)

							If (oDesignerInfo IsNot Nothing) Then

								oModelInfo = oDesignerInfo.Find(Me.ModelNumber)

								If (oModelInfo IsNot Nothing) Then
									Dim oModelSNInfo As ModelNumberWithSerialNumberInfo

									oModelSNInfo = TryCast(oModelInfo, ModelNumberWithSerialNumberInfo)

									If (oModelSNInfo IsNot Nothing) Then
										Dim oSerialNumberInfo As TIDInfo.SerialNumberInfo

										With oModelSNInfo

											oSerialNumberInfo = .SerialNumber
										End With

										With oSerialNumberInfo
											Dim iSNOffset As Int32
											Dim iSNLen As Int32

											' The serial word length is set from the table entry
											' even when the bytes themselves are missing.
											Me.SerialNumberWordLength = .Length

											iSNOffset = .ByteOffset
											iSNLen = .ByteLength

											If (Not (bBankDatas.Length <= iSNOffset)) AndAlso Not (bBankDatas.Length < (iSNOffset + iSNLen)) Then
												Me.SerialNumber = BitConverter.ToString(bBankDatas, iSNOffset, iSNLen).Replace("-", "")
											Else
												Me.SerialNumber = "<Unread>"
											End If

										End With

									End If
								End If
							End If

						End If

				End Select

			End If

		End Sub

		''' <summary>
		''' An undecoded TID yields only "TID: Invalid". ISO tags show the manufacturer ID in hex,
		''' while Gen2 tags show the designer and model with their hex codes, then the XTID details,
		''' then the features taken from the MDID flag bits.
		''' </summary>
		Public Overloads Function ToString(ByVal szDelimiter As String) As String
			Dim oRecBuilder As TextRecordBuilder

			oRecBuilder = New TextRecordBuilder(szDelimiter)

			With oRecBuilder

				If Me.IsValidTID Then
					.AppendNewField("Tag Class: ", Me.ClassID.ToString())

					If (Me.ClassID = ClassIDConstants.ISO_IEC_7816_6) Then
						.AppendNewField("Manufacturer ID: ", Me.ManufacturerIDHex)
						.AppendNewField("Serial Number: ", Me.SerialNumber)

					Else
						.AppendNewField("Designer: ", Me.Designer)
						.Append(" (")
						.Append(Me.MDIDHex)
						.Append(")")
						.Append(szDelimiter)
						.Append("Model: ")
						.Append(Me.ModelName)
						.Append(" (")
						.Append(Me.ModelNumberHex)
						.Append(")")

						If Me.IsXTIDSupported Then
							.AppendNewField("XTID: Supported")

							If (Me.SerialNumberWordLength > 0) Then
								.AppendNewField("Serial Number: ", Me.SerialNumber)
							End If
							If (Me.IsXTIDExtendedHeader) Then
								.AppendNewField("XTID Extended Header: Supported")
							End If
							If (Me.OptionalCommands IsNot Nothing) Then
								.AppendNewField(Me.OptionalCommands.ToString())
							End If
							If (Me.BlcokWriteInfo IsNot Nothing) Then
								.AppendNewField("Block Write: ", Me.BlcokWriteInfo.ToString())
							End If
							If (Me.BlcokEraseInfo IsNot Nothing) Then
								.AppendNewField("Block Erase: ", Me.BlcokEraseInfo.ToString())
							End If
							If (Me.UserMemoryWordSize <> -1) Then
								.AppendNewField("User Msmory Size: ")
								' Word sizes are printed as bits, 16 per word, so 32 words print
								' as 512 bits.
								.Append(Me.UserMemoryWordSize << 4)
								.Append(" bits")
							End If
							If (Me.BlockPermaLockBlockWordSize <> -1) Then
								.AppendNewField("Block Perma Lock Block Size: ")
								.Append(Me.BlockPermaLockBlockWordSize << 4)
								.Append(" bits")
							End If

						Else
							.AppendNewField("XTID: No Supported")

						End If

						' The separator is added only after a first feature is present, so the
						' output never starts with a comma.
						Dim oFeaturesList As Text.StringBuilder

						oFeaturesList = New System.Text.StringBuilder()

						If Me.IsSecuritySupported Then
							oFeaturesList.Append("Security")
						End If
						If Me.IsFileSupported Then
							With oFeaturesList
								If .Length > 0 Then
									.Append(", ")
								End If

								.Append("File")
							End With
						End If

						If oFeaturesList.Length > 0 Then
							.AppendNewField("Features: " & oFeaturesList.ToString())
						End If

					End If
				Else
					.AppendNewField("TID: Invalid")
				End If
			End With

			Return oRecBuilder.ToString()
		End Function

		Public Overrides Function ToString() As String
			Return MyClass.ToString(Environment.NewLine)
		End Function

		<DebuggerNonUserCode()> _
		Private Class ManufacturerInfo
			Public ReadOnly ManufacturerID As Int32
			Public ReadOnly Manufacturer As String

			Public Sub New(ByVal iManufacturerID As Int32, ByVal szManufacturer As String)
				Me.ManufacturerID = iManufacturerID
				Me.Manufacturer = szManufacturer
			End Sub

		End Class
		''' <summary>
		''' A model number with its product name. It is the base for entries that have alternate
		''' names or a serial number location.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
	  Friend Class ModelNumberInfo
			Public ReadOnly ModelNumber As Int32
			Public ReadOnly Product As String

			Public Sub New(ByVal iModelNumber As Int32, ByVal szProduct As String)
				Me.ModelNumber = iModelNumber
				Me.Product = szProduct
			End Sub

		End Class
		''' <summary>
		''' A model number known under several product names. Index 0 holds the primary name, and
		''' ModelName picks other entries by index.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("Offset: {Offset}, Length: {Length}")> _
		Friend Class ModelNumberMultiProductInfo : Inherits ModelNumberInfo

			Public ReadOnly ProductNameList As List(Of String)

			Public Sub New(ByVal iModelNumber As Int32, ByVal szProduct As String)
				MyBase.New(iModelNumber, szProduct)
				Me.ProductNameList = New List(Of String)

				Me.ProductNameList.Add(szProduct)
			End Sub

			''' <summary>
			''' A name already in the list is ignored. List.Contains compares strings
			''' case-sensitively.
			''' </summary>
			Public Sub Add(ByVal szProduct As String)
				With Me.ProductNameList

					If Not (.Contains(szProduct)) Then
						.Add(szProduct)
					End If
				End With
			End Sub

			''' <summary>
			''' Returns Nothing for a negative index or for one past the end of the list.
			''' </summary>
			Public ReadOnly Property ProductName(ByVal iVersion As Int32) As String
				Get
					Dim szProductName As String

					szProductName = Nothing

					With Me.ProductNameList

						If (iVersion >= 0) AndAlso (.Count > iVersion) Then
							szProductName = Me.ProductNameList(iVersion)
						End If
					End With

					Return szProductName
				End Get
			End Property
		End Class
		''' <summary>
		''' The location of a serial number in the TID bank, in words. For example, offset 2 with
		''' length 4 is bytes 4-11.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("Offset: {Offset}, Length: {Length}")> _
	  Friend Class SerialNumberInfo
			Public ReadOnly Offset As Int32
			Public ReadOnly Length As Int32

			Public ReadOnly Property ByteOffset As Int32
				Get
					Return Me.Offset << 1
				End Get
			End Property

			Public ReadOnly Property ByteLength As Int32
				Get
					Return Me.Length << 1
				End Get
			End Property

			Public Sub New(ByVal iWordOffset As Int32, ByVal iWordLength As Int32)
				Me.Offset = iWordOffset
				Me.Length = iWordLength
			End Sub

		End Class
		''' <summary>
		''' A model whose serial number sits at a fixed place in a TID without XTID. TIDInfo reads
		''' the serial from that place.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
	  Friend Class ModelNumberWithSerialNumberInfo : Inherits ModelNumberInfo
			Public ReadOnly SerialNumber As SerialNumberInfo

			Public Sub New(ByVal iModelNumber As Int32, ByVal szProduct As String, ByVal oSerialNumber As SerialNumberInfo)
				MyBase.New(iModelNumber, szProduct)

				Me.SerialNumber = oSerialNumber
			End Sub

			Public Sub New(ByVal iModelNumber As Int32, ByVal szProduct As String, ByVal iSNWordOffset As Int32, ByVal iSNWordLength As Int32)
				Me.New(iModelNumber, szProduct, New SerialNumberInfo(iSNWordOffset, iSNWordLength))
			End Sub
		End Class
		''' <summary>
		''' A designer ID with its models. Adding a model whose number is already present removes
		''' the old entry and appends the new one, so the last definition wins and moves to the end
		''' of the list.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("MDID: {MDID}, Designer: {Designer}, Model Count: {ModelNumberCount}")> _
	  Friend Class DesignerInfo
			Public ReadOnly MDID As Int32
			Public ReadOnly Designer As String
			Public ReadOnly ModelNumbers As List(Of ModelNumberInfo)

			Public Sub New(ByVal iMDID As Int32, ByVal szDesigner As String, ByVal ParamArray oModelNumbers As ModelNumberInfo())
				Me.MDID = iMDID
				Me.Designer = szDesigner

				Me.ModelNumbers = New List(Of ModelNumberInfo)

				Me.Add(oModelNumbers)
			End Sub

			''' <summary>
			''' A linear search. The loop variable is reset after each miss, so the function returns
			''' Nothing when nothing matches.
			''' </summary>
			Public Function Find(ByVal iModelNumber As Int32) As ModelNumberInfo
				Dim oModel As ModelNumberInfo

				oModel = Nothing

				For Each oModel In Me.ModelNumbers
					If (oModel.ModelNumber = iModelNumber) Then
						Exit For
					End If

					oModel = Nothing
				Next

				Return oModel
			End Function

			''' <summary>
			''' Matches, without regard to case, either the primary name or any listed name of a
			''' model that has several names.
			''' </summary>
			Public Function Find(ByVal szProduct As String) As ModelNumberInfo
				Dim oModel As ModelNumberInfo
				Dim oMultiInfo As ModelNumberMultiProductInfo
				Dim bIsFound As Boolean

				oModel = Nothing

				For Each oModel In Me.ModelNumbers
					If (String.Compare(oModel.Product, szProduct, True) = 0) Then
						Exit For
					End If

					bIsFound = False
					oMultiInfo = TryCast(oModel, ModelNumberMultiProductInfo)

					If (oMultiInfo IsNot Nothing) Then
						With oMultiInfo
							Dim szTmp As String
							For Each szTmp In .ProductNameList

								If (String.Compare(szTmp, szProduct, True) = 0) Then
									bIsFound = True
									Exit For
								End If
							Next

						End With
					End If

					If (bIsFound) Then
						Exit For
					End If

					oModel = Nothing
				Next

				Return oModel
			End Function

			Public Function Find(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
				Dim oInfo As ModelNumberInfo
				oInfo = Nothing
				If (oModelNumber IsNot Nothing) Then
					oInfo = Me.Find(oModelNumber.ModelNumber)
				End If
				Return oInfo
			End Function

			Public Function Add(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
				Dim oOldInfo As ModelNumberInfo

				With Me.ModelNumbers

					oOldInfo = Me.Find(oModelNumber)

					If (oOldInfo IsNot Nothing) Then
						.Remove(oOldInfo)
					End If

					oOldInfo = oModelNumber
					.Add(oOldInfo)
				End With

				Return oOldInfo
			End Function

			Public Function Add(ByVal iModelNumber As Int32, ByVal szProduct As String) As ModelNumberInfo
				Return Me.Add(New ModelNumberInfo(iModelNumber, szProduct))
			End Function

			''' <summary>
			''' Builds an entry with several names, where the first name becomes the primary.
			''' Without names, the model number in three hex digits is used as the name.
			''' </summary>
			Public Function Add(ByVal iModelNumber As Int32, ByVal ParamArray szProducts As String()) As ModelNumberInfo
				Dim oInfo As ModelNumberMultiProductInfo

				oInfo = Nothing

				If (szProducts IsNot Nothing) Then
					oInfo = New ModelNumberMultiProductInfo(iModelNumber, szProducts(0))

					For i As Int32 = 1 To szProducts.Length - 1
						oInfo.Add(szProducts(i))
					Next
				End If

				If (oInfo Is Nothing) Then
					oInfo = New ModelNumberMultiProductInfo(iModelNumber, iModelNumber.ToString("X").PadLeft(3, "0"c))
				End If

				Return Me.Add(oInfo)
			End Function

			''' <summary>
			''' Adds an entry with a serial number location given in words.
			''' </summary>
			Public Function Add(ByVal iModelNumber As Int32, ByVal szProduct As String, ByVal iSNWordOffset As Int32, ByVal iSNWordLength As Int32) As ModelNumberInfo
				Return Me.Add(New ModelNumberWithSerialNumberInfo(iModelNumber, szProduct, iSNWordOffset, iSNWordLength))
			End Function

			''' <summary>
			''' Adds each entry in turn, so duplicates within a single call also resolve to the last
			''' one.
			''' </summary>
			Public Sub Add(ByVal ParamArray oModelNumbers As ModelNumberInfo())
				Dim oModelInfo As ModelNumberInfo

				If (oModelNumbers IsNot Nothing) AndAlso (oModelNumbers.Length > 0) Then
					For Each oModelInfo In oModelNumbers

						With Me
							.Add(oModelInfo)
						End With
					Next
				End If
			End Sub

			Public ReadOnly Property ModelNumberCount As Int32
				Get
					Return Me.ModelNumbers.Count
				End Get
			End Property

		End Class

		''' <summary>
		''' ISO/IEC 7816-6 manufacturer codes by number. ID -1 maps to the unknown entry, and adding
		''' an existing ID replaces that entry.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
		Private Class APACSManufacturerInfoList : Inherits List(Of ManufacturerInfo)
			Public Shared ReadOnly UnknownManufacturer As ManufacturerInfo = New ManufacturerInfo(-1, "Unkonwn")

			Public Sub New()
				Add(UnknownManufacturer)

				Add(1, "Motorola")
				Add(2, "ST")
				Add(3, "Hitachi, Ltd")
				Add(4, DesignerNXP)
				Add(5, "Infineon")
				Add(6, "Cylink")
				Add(7, "Texas Instrument")
				Add(8, "Fujitsu")
				Add(9, "Matsushita")
				Add(10, "NEC")
				Add(11, "Oki")
				Add(12, "Toshiba")
				Add(13, "Mitsubishi")
				Add(14, "Samsung")
				Add(15, "Hynix")
				Add(16, "LG")
				Add(17, "Emosyn-EM")
				Add(18, "INSIDE")
				Add(19, "ORGA")
				Add(20, "SHARP")
				Add(21, "Atmel")
				Add(22, "EM")
				Add(23, "SMARTRAC")
				Add(24, "ZMD")
				Add(25, "XICOR")
				Add(26, "Sony")
				Add(27, "Malaysia")
				Add(28, "Emosyn")
				Add(29, "Fudan")
				Add(30, "Magellan")
				Add(31, "Melexis")
				Add(32, "Renesas Technology")
				Add(33, "TAGSYS")
				Add(34, "Transcore")
				Add(35, "Belling")
				Add(36, "Masktech")
				Add(37, "Innovision")
				Add(38, "Hitachi")
				Add(39, "Yubico")
				Add(40, "Ricoh")
				Add(41, "ASK")
				Add(42, "Unicore")
				Add(43, "Dallas")
				Add(44, "Impinj")
				Add(45, "RightPlug")
				Add(46, "Broadcom")
				Add(47, "MStar")
				Add(48, "BeeDar")
				Add(49, "RFIDsec")
				Add(50, "Schweizer")
				Add(51, "AMIC")
				Add(52, "Mikron JSC")
				Add(53, "Fraunhofer")
				Add(54, "IDS Microchip")
				Add(55, "Kovio")
				Add(56, "HMT")
				Add(57, "Silicon")
				Add(58, "Advanced")
				Add(59, "Nitecrest")
				Add(60, "Verayo")
				Add(61, "HID")
				Add(62, "Productivity")
				Add(63, "AMS")
				Add(64, "Gemalto")
				Add(65, "Renesas Electronics")
				Add(66, "3Alogics")
				Add(67, "Top")
				Add(68, "Gentag")
				Add(69, "Invengo")
				Add(70, "Guangzhou")
				Add(71, "CEITEC")
				Add(72, "Quanray")
				Add(73, "MediaTek")
				Add(74, "Angstrem")
				Add(75, "Celisic")
				Add(76, "LEGIC")
				Add(77, "Balluff")
				Add(78, "Oberthur")
				Add(79, "Silterra")
				Add(80, "DELTA")
				Add(81, "Giesecke")
				Add(82, "China Vision")
				Add(83, "Shanghai Feiju")
				Add(84, "Intel")
				Add(85, "Microsensys")
				Add(86, "Sonix")
				Add(87, "Qualcomm")
				Add(88, "Realtek")
				Add(89, "Freevision")
				Add(90, "Giantec")
				Add(91, "JSC")
				Add(92, "STARCHIP")
				Add(93, "SPIRTECH")
				Add(94, "GANTNER")
				Add(95, "Nordic")
				Add(96, "Verisiti")
				Add(97, "Wearlinks")
				Add(98, "Userstar")
				Add(99, "Pragmatic")
				Add(100, "LSI-TEC")
				Add(101, "Tendyron")
				Add(102, "MUTO")
				Add(103, "ON")
				Add(104, "TÜBİTAK BİLGEM")
				Add(105, "Huada")
				Add(106, "SEVENEY")
				Add(107, "ISSM")
				Add(108, "Wisesec")
				Add(126, "Holtek")
				Add(125, "TELRIVIA")
				Add(124, "DB HiTek")
			End Sub

			Public Sub New(ByVal ParamArray oManufacturers As ManufacturerInfo())
				MyClass.New()

				MyClass.Add(oManufacturers)
			End Sub

			''' <summary>
			''' A linear search by ID that returns Nothing when no entry matches.
			''' </summary>
			Public Overloads Function Find(ByVal iManufacturerID As Int32) As ManufacturerInfo
				Dim oManufacturer As ManufacturerInfo

				oManufacturer = Nothing

				For Each oManufacturer In Me
					If (oManufacturer.ManufacturerID = iManufacturerID) Then
						Exit For
					End If

					oManufacturer = Nothing
				Next

				Return oManufacturer
			End Function

			''' <summary>
			''' Maps two short designer names, in any case, onto the full names held in the Designer
			''' constants, then compares without regard to case.
			''' </summary>
			Public Overloads Function Find(ByVal szManufacturer As String) As ManufacturerInfo
				Dim oManufacturer As ManufacturerInfo

				oManufacturer = Nothing

				If (szManufacturer IsNot Nothing) Then

					Select Case szManufacturer.ToUpper()

						Case "ALIEN"
							' Used "Alien", but APACS used "Alien Technology".
							szManufacturer = DesignerAlien

						Case "NXP"
							' Used "NXP", but APACS used "NXP Semiconductors".
							szManufacturer = DesignerNXP

					End Select

					For Each oManufacturer In Me

						If (String.Compare(oManufacturer.Manufacturer, szManufacturer, True) = 0) Then
							Exit For
						End If

						oManufacturer = Nothing
					Next

				End If

				Return oManufacturer
			End Function

			Public Overloads Function Find(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
				Dim oManuInfo As ManufacturerInfo
				oManuInfo = Nothing
				If (oManufacturerInfo IsNot Nothing) Then
					oManuInfo = Me.Find(oManufacturerInfo.ManufacturerID)
				End If
				Return oManuInfo
			End Function

			''' <summary>
			''' Replaces by ID: any entry with the same ID is removed before the new one is
			''' appended.
			''' </summary>
			Public Overloads Function Add(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
				Dim oOldInfo As ManufacturerInfo

				With Me

					oOldInfo = Me.Find(oManufacturerInfo)

					If (oOldInfo IsNot Nothing) Then
						.Remove(oOldInfo)
					End If

					oOldInfo = oManufacturerInfo
					MyBase.Add(oOldInfo)
				End With

				Return oOldInfo
			End Function

			Public Overloads Function Add(ByVal iManufacturerID As Int32, ByVal szManufacturer As String) As ManufacturerInfo
				Return Me.Add(New ManufacturerInfo(iManufacturerID, szManufacturer))
			End Function

			Public Overloads Sub Add(ByVal ParamArray oManufacturerInfos As ManufacturerInfo())
				Dim oManufacturerInfo As ManufacturerInfo

				If (oManufacturerInfos IsNot Nothing) AndAlso (oManufacturerInfos.Length > 0) Then
					For Each oManufacturerInfo In oManufacturerInfos

						With Me
							.Add(oManufacturerInfo)
						End With
					Next
				End If
			End Sub

		End Class


		''' <summary>
		''' Gen2 mask designer IDs with their known models. The constructor adds UnknownDesigner
		''' first so that MDID -1 resolves. It then adds each designer and fills in its models
		''' through the DesignerInfo that Add returns.
		''' </summary>
		<DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
	  Friend Class DesignerInfoList : Inherits List(Of DesignerInfo)

			''' <summary>
			''' Shared by every list. Its only model, number -1, is what UnknownModelNumber returns.
			''' </summary>
			Public Shared ReadOnly UnknownDesigner As DesignerInfo = New DesignerInfo(-1, "Unkonwn", New ModelNumberInfo(-1, "Unkonwn"))
			Public Shared ReadOnly Property UnknownModelNumber As ModelNumberInfo
				Get
					Return UnknownDesigner.ModelNumbers(0)
				End Get
			End Property

			Public Sub New()
				Me.Add(DesignerInfoList.UnknownDesigner)

				' Add returns the new DesignerInfo, so each With block fills that designer's
				' models. Two names on one number create an entry with several names.
				With Me.Add(1, "Impinj")
					.Add(400, "M750")
					.Add(401, "M730")

					' R6/R6-P 1st Gen
					.Add(368, "Monza R6-P")
					.Add(369, "Monza R6-A", "Monza R6-B")

					.Add(371, "Monza S6-C")
					.Add(352, "Monza R6")

					' Monza 5
					.Add(304, "Monza 5")

					' Monza 4/QT
					.Add(256, "Monza 4D")
					.Add(268, "Monza 4E")
					.Add(261, "Monza 4QT")

					.Add(276, "Monza 4i")

					.Add(320, "Monza X-2K Dura")
					.Add(336, "Monza X-8K Dura")

					.Add(147, "Monza 3")
					.Add(113, "Monza 2")

				End With

				With Me.Add(2, "Texas Instruments")
				End With

				With Me.Add(3, DesignerAlien)

					.Add(1041, "Higgs-2")

					' These models carry a serial number at word 2 for 4 words (32 and 64 bits),
					' which TIDs without XTID use.
					.Add(1042, "Higgs-3", BitsToWords(32), BitsToWords(64))
					.Add(1044, "Higgs-4", BitsToWords(32), BitsToWords(64))

					.Add(2065, "Higgs-EC")
					.Add(2081, "Higgs-9")
				End With

				With Me.Add(4, "Intelleflex")
				End With

				With Me.Add(5, "Atmel")
				End With

				With Me.Add(6, DesignerNXP)

					.Add(1, "UCODE 2 G2")

					.Add(2, "UCODE 2 G2X")
					.Add(3, "UCODE 2 G2XM")
					.Add(4, "UCODE 2 G2XL")

					.Add(2054, "UCODE 2 G2iL")
					.Add(2310, "UCODE 2 G2iL")
					.Add(2822, "UCODE 2 G2iL")

					.Add(2055, "UCODE 2 G2iL+")
					.Add(2311, "UCODE 2 G2iL+")
					.Add(2823, "UCODE 2 G2iL+")

					.Add(2058, "UCODE 2 G2iM")
					.Add(2059, "UCODE 2 G2iM+")

					.Add(2064, "UCODE 7")
					.Add(2192, "UCODE 7 (V1)")

					.Add(2065, "UCODE 7m")
					.Add(2061, "UCODE I2C(SL3S4011)")
					.Add(2189, "UCODE I2C(SL3S4021)")
					.Add(2194, "UCODE DNA")
					.Add(2196, "UCODE 8")
					.Add(2452, "UCODE 8m")
					.Add(3346, "UCODE 7xm-1k")
					.Add(3858, "UCODE 7xm-2k")
					.Add(3474, "UCODE UCODE 7xm+")
				End With

				With Me.Add(7, "ST")
				End With

				With Me.Add(8, "EP")
				End With

				With Me.Add(9, "Motorola")
				End With

				With Me.Add(10, "Sentech Snd Bhd")
				End With

				With Me.Add(11, "EM Microelectronics")

					.Add(1, "EM4324")
					.Add(2, "EM4324 (Tamper Detection)")

					.Add(&H40I, "EM4325")

					' Generates the numbered variants 0x41-0x47.
					For i As Int32 = 1 To 7
						.Add(&H40I + i, "EM4325-" & i)
					Next

					.Add(&HA0I, "EM4423")
					.Add(&HA1I, "EM4423 (Large EPC Memory)")

					.Add(&HC0I, "EM4126")
					For i As Int32 = 1 To 7
						.Add(&HC0I + i, "EM4126-" & i)
					Next

					.Add(&H80I, "EM4124")
					For i As Int32 = 1 To 7
						' Steps by eight, so i = 1 gives 0x88 and i = 7 gives 0xB8.
						.Add((&H80I + (i << 3)), "EM4124-" & i)
					Next

				End With

				With Me.Add(12, "Renesas")
				End With

				With Me.Add(13, "Mstar")
				End With

				With Me.Add(14, "Tyco")
				End With

				With Me.Add(15, "Quanray")
					.Add(769, "QStar-5")
					.Add(850, "QStar-35")
					.Add(1105, "QStar-56")
					.Add(2385, "QStar-56")
				End With

				With Me.Add(16, "Fujitsu")
					.Add(&H70I, "MB97R8050")
					' Generates the numbered variants 0x71-0x7F here and 0x81-0x8F below.
					For i As Int32 = 1 To &HF
						.Add(&H70I + i, "MB97R8050-" & i)
					Next

					.Add(&H80I, "MB97R8110")
					For i As Int32 = 1 To &HF
						.Add(&H80I + i, "MB97R8110-" & i)
					Next
				End With

				With Me.Add(17, "LSIS")
				End With

				With Me.Add(18, "CAEN")
				End With

				With Me.Add(19, "Productivity")
				End With

				With Me.Add(20, "Federal")
				End With

				With Me.Add(21, "ON")
				End With

				With Me.Add(22, "Ramtron")
				End With

				With Me.Add(23, "Tego")
				End With

				With Me.Add(24, "Ceitec S.A.")
				End With

				With Me.Add(25, "Wernher von Braun")
				End With

				With Me.Add(26, "TransCore")
				End With

				With Me.Add(27, "Nationz")
				End With

				With Me.Add(28, "Invengo")
				End With

				With Me.Add(29, "Kiloway")
				End With

				With Me.Add(30, "Longjing")
				End With

				With Me.Add(31, "Chipus")
				End With
				With Me.Add(32, "ORIDAO")
				End With
				With Me.Add(33, "Maintag")
				End With
				With Me.Add(34, "Yangzhou")
				End With
				With Me.Add(35, "Gate Elektronik")
				End With
				With Me.Add(36, "RFMicron")
				End With
				With Me.Add(37, "RST-Invent")
				End With
				With Me.Add(38, "Crystone")
				End With
				With Me.Add(39, "Fudan")
				End With
				With Me.Add(40, "Farsens")
				End With
				With Me.Add(41, "Giesecke")
				End With
				With Me.Add(42, "AWID")
				End With
				With Me.Add(43, "Unitec")
				End With
				With Me.Add(44, "Q-Free")
				End With
				With Me.Add(45, "Valid")
				End With
				With Me.Add(46, "Fraunhofer")
				End With
				With Me.Add(47, "AMS")
				End With
				With Me.Add(48, "Angstrem")
				End With
				With Me.Add(49, "Honeywell")
				End With
				With Me.Add(50, "Huada")
				End With
				With Me.Add(51, "Lapis")
				End With
				With Me.Add(52, "PJSC")
				End With
				With Me.Add(53, "Hangzhou")
				End With
				With Me.Add(54, "Nanjing")
				End With
				With Me.Add(55, "Southwest")
				End With
				With Me.Add(56, "Silictec")
				End With
				With Me.Add(57, "Nation")
				End With
			End Sub

			''' <summary>
			''' Adds the defaults first, then the given designers, which replace any default with
			''' the same MDID.
			''' </summary>
			Public Sub New(ByVal ParamArray oDesigners As DesignerInfo())
				MyClass.New()

				MyClass.Add(oDesigners)
			End Sub

			''' <summary>
			''' A linear search by MDID. Searching for -1 finds UnknownDesigner.
			''' </summary>
			Public Overloads Function Find(ByVal iMDID As Int32) As DesignerInfo
				Dim oDesigner As DesignerInfo

				oDesigner = Nothing

				For Each oDesigner In Me
					If (oDesigner.MDID = iMDID) Then
						Exit For
					End If

					oDesigner = Nothing
				Next

				Return oDesigner
			End Function

			''' <summary>
			''' Applies the same short-name mapping as the manufacturer list, then compares without
			''' regard to case.
			''' </summary>
			Public Overloads Function Find(ByVal szDesigner As String) As DesignerInfo
				Dim oDesigner As DesignerInfo

				oDesigner = Nothing

				If (szDesigner IsNot Nothing) Then

					Select Case szDesigner.ToUpper()

						Case "ALIEN"
							' Used "Alien", but APACS used "Alien Technology".
							szDesigner = DesignerAlien

						Case "NXP"
							' Used "NXP", but APACS used "NXP Semiconductors".
							szDesigner = DesignerNXP

					End Select

					For Each oDesigner In Me
						If (String.Compare(oDesigner.Designer, szDesigner, True) = 0) Then
							Exit For
						End If

						oDesigner = Nothing
					Next

				End If

				Return oDesigner
			End Function

			Public Overloads Function Find(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
				Dim oDesInfo As DesignerInfo
				oDesInfo = Nothing
				If (oDesignerInfo IsNot Nothing) Then
					oDesInfo = Me.Find(oDesignerInfo.MDID)
				End If
				Return oDesInfo
			End Function

			''' <summary>
			''' Replaces by MDID: the old designer is removed together with all of its models.
			''' </summary>
			Public Overloads Function Add(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
				Dim oOldInfo As DesignerInfo

				With Me

					oOldInfo = Me.Find(oDesignerInfo)

					If (oOldInfo IsNot Nothing) Then

						.Remove(oOldInfo)
					End If

					oOldInfo = oDesignerInfo
					MyBase.Add(oOldInfo)
				End With

				Return oOldInfo
			End Function

			''' <summary>
			''' Creates a designer with no models, replacing any designer with the same MDID.
			''' </summary>
			Public Overloads Function Add(ByVal iMDID As Int32, ByVal szDesigner As String) As DesignerInfo
				Return Me.Add(New DesignerInfo(iMDID, szDesigner))
			End Function

			Public Overloads Sub Add(ByVal ParamArray oDesignerInfos As DesignerInfo())
				Dim oDesignerInfo As DesignerInfo

				If (oDesignerInfos IsNot Nothing) AndAlso (oDesignerInfos.Length > 0) Then
					For Each oDesignerInfo In oDesignerInfos

						With Me
							.Add(oDesignerInfo)
						End With
					Next
				End If
			End Sub

		End Class
		''' <summary>
		''' Flags from the XTID optional command word: bits 0-4 give the maximum EPC size in words,
		''' and bits 5-12 each flag one command.
		''' </summary>
		<DebuggerNonUserCode()> _
		Friend Class OptionalCommandsSupportedInfo

			Public ReadOnly MaxEPCWordSize As Int32
			Public ReadOnly IsRecomSupport As Boolean
			Public ReadOnly IsAccessSupport As Boolean
			Public ReadOnly IsLockEachBankSupport As Boolean
			Public ReadOnly IsAutoUserMemoryIndicatorSupport As Boolean
			Public ReadOnly IsPhaseJitterModulationSupport As Boolean
			Public ReadOnly IsBlockEraseSupport As Boolean
			Public ReadOnly IsBlockWriteSupport As Boolean
			Public ReadOnly IsBlockPermaLockSupport As Boolean

			Public Sub New(ByVal iValue As Int32)
				Me.MaxEPCWordSize = (iValue And &H1FI)
				Me.IsRecomSupport = (iValue And &H20I)
				Me.IsAccessSupport = (iValue And &H40I)
				Me.IsLockEachBankSupport = (iValue And &H80I)
				Me.IsAutoUserMemoryIndicatorSupport = (iValue And &H100I)
				Me.IsPhaseJitterModulationSupport = (iValue And &H200I)
				Me.IsBlockEraseSupport = (iValue And &H400I)
				Me.IsBlockWriteSupport = (iValue And &H800I)
				Me.IsBlockPermaLockSupport = (iValue And &H1000I)
			End Sub

			''' <summary>
			''' For example, 0x0071 prints "Max EPC Size: 272 bits" (17 words) followed by a line
			''' listing Recom and Access.
			''' </summary>
			Public Overrides Function ToString() As String
				Dim oRecBuilder As Text.StringBuilder
				Dim oOptionalList As Text.StringBuilder
				Dim szDelimiter As String

				oRecBuilder = New Text.StringBuilder()

				oOptionalList = New Text.StringBuilder()
				szDelimiter = Environment.NewLine

				With oRecBuilder
					.Append("Max EPC Size: ")
					.Append((Me.MaxEPCWordSize << 4).ToString())
					.Append(" bits")

					If (Me.IsRecomSupport) Then
						oOptionalList.Append(", Recom")
					End If
					If (Me.IsAccessSupport) Then
						oOptionalList.Append(", Access")
					End If
					If (Me.IsLockEachBankSupport) Then
						oOptionalList.Append(", LockEachBank")
					End If
					If (Me.IsAutoUserMemoryIndicatorSupport) Then
						oOptionalList.Append(", AutoUMI")
					End If
					If (Me.IsPhaseJitterModulationSupport) Then
						oOptionalList.Append(", PJM")
					End If
					If (Me.IsBlockEraseSupport) Then
						oOptionalList.Append(", BlockErase")
					End If
					If (Me.IsBlockWriteSupport) Then
						oOptionalList.Append(", BlockWrite")
					End If
					If (Me.IsBlockPermaLockSupport) Then
						oOptionalList.Append(", BlockPermaLock")
					End If

					' Each flag was added with a leading ", ". A length above two means at least
					' one flag is set, and the first separator is dropped.
					If (oOptionalList.Length > 2) Then
						.Append(szDelimiter)
						.Append("Optional Commands Supported: ")
						.Append(oOptionalList.ToString(2, oOptionalList.Length - 2))
					End If

					' The result always ends with a newline.
					.Append(szDelimiter)
				End With

				Return oRecBuilder.ToString()
			End Function

		End Class

		''' <summary>
		''' Bit fields of one 32-bit block write or erase word. Bits 0-7 give the maximum block
		''' size, bit 8 variable size, bits 9-16 the EPC first word address, bit 17 EPC alignment,
		''' bits 18-25 the User first word address and bit 26 User alignment.
		''' </summary>
		<DebuggerNonUserCode()> _
	  Friend Class BlockWriteEraseInfo

			Public ReadOnly MaxBlockSize As Int32
			Public ReadOnly IsCanVariableSize As Boolean
			Public ReadOnly EPCFirstWordAddress As Int32
			Public ReadOnly EPCIsAddressAlignment As Boolean
			Public ReadOnly UserFirstWordAddress As Int32
			Public ReadOnly UserIsAddressAlignment As Boolean

			Public Sub New(ByVal iValue As Int32)
				Me.MaxBlockSize = (iValue And &HFFI)
				Me.IsCanVariableSize = (iValue And &H100I)
				Me.EPCFirstWordAddress = (iValue >> &H9I) And &HFFI
				Me.EPCIsAddressAlignment = (iValue And &H20000I)
				Me.UserFirstWordAddress = (iValue >> &H12I) And &HFFI
				Me.UserIsAddressAlignment = (iValue And &H4000000I)
			End Sub

			''' <summary>
			''' Addresses print as four hex digits, and "(Alignment)" follows each aligned address.
			''' </summary>
			Public Overrides Function ToString() As String
				Dim oRecBuilder As Text.StringBuilder

				oRecBuilder = New Text.StringBuilder()

				With oRecBuilder
					.Append("Block Size: ")

					If (Me.IsCanVariableSize) Then
						.Append(" 1~")
						.Append(Me.MaxBlockSize.ToString())
					Else
						.Append(Me.MaxBlockSize.ToString())
					End If

					.Append(" bits, EPC First Address: ")
					.Append(Me.EPCFirstWordAddress.ToString("X").PadLeft(4, "0"c))

					If (Me.EPCIsAddressAlignment) Then
						.Append("(Alignment)")
					End If
					.Append("words, User First Address: ")
					.Append(Me.UserFirstWordAddress.ToString("X").PadLeft(4, "0"c))

					If (Me.UserIsAddressAlignment) Then
						.Append("(Alignment)")
					End If

					.Append(" words")
				End With

				Return oRecBuilder.ToString
			End Function

		End Class

	End Class


	''' <summary>
	''' Arguments of a Gen2 Untraceable command. They are normalized at construction and turned into
	''' bytes through IProtectCommandArgs.
	''' </summary>
	<DebuggerNonUserCode(), DebuggerDisplay("Assert U: {IsAssertXPCFlagU}, Hide EPC: {IsHideEPC}, New EPC Length: {NewEPCWordLength}, Hide TID: {HideTID}, Hide User Bank: {IsHideUserBank}, Range: {Range}")> _
	  Friend Class UntraceableInfo : Implements ProtectTagPrivacy.IProtectCommandArgs

		Public ReadOnly RFU As Byte
		Public ReadOnly IsAssertXPCFlagU As Boolean
		Public ReadOnly IsHideEPC As Boolean
		Public ReadOnly NewEPCWordLength As Byte
		Public ReadOnly HideTID As UntraceableHideTIDConstants
		Public ReadOnly IsHideUserBank As Boolean
		Public ReadOnly Range As UntraceableRangeConstants

		Public Sub New(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants)
			' <Param> Assert U-flag -- Bool
			' <Param> Hide EPC -- Bool
			' <Param> Set the new EPC length to 31 words maximum -- U8 (Byte) unsigned 8 bits, 0xFF (255) represents no change in length
			' <Param> Hide TID -- U8 (Byte) (See Table 4.3)
			' <Param> Hide User Memory -- Bool
			' <Param> Untraceable Range -- U8 (Byte) (See Table 4.4)

			Me.RFU = bRFU
			Me.IsAssertXPCFlagU = bIsAssertXPCFlagU
			Me.IsHideEPC = bIsHideEPC

			' Any length above 31 words becomes the unchanged marker, so a request for 40 words is
			' treated as no change.
			If (bNewEPCWordLength > 31) Then
				bNewEPCWordLength = UNTRACEABLE_NEW_EPC_LENGTH_UNCHANGED
			ElseIf (bNewEPCWordLength < 0) Then
				bNewEPCWordLength = 0
			End If

			Me.NewEPCWordLength = bNewEPCWordLength

			' An undefined hide-TID value falls back to hiding all of the TID, and an undefined
			' range below falls back to Reduced.
			If Not ([Enum].IsDefined(GetType(UntraceableHideTIDConstants), bHideTID)) Then
				bHideTID = UntraceableHideTIDConstants.All
			End If

			Me.HideTID = bHideTID
			Me.IsHideUserBank = bIsHideUserBank

			If Not ([Enum].IsDefined(GetType(UntraceableRangeConstants), bRange)) Then
				bRange = UntraceableRangeConstants.Reduced
			End If

			Me.Range = bRange
		End Sub

		''' <summary>
		''' RFU defaults to 0.
		''' </summary>
		Public Sub New(ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants)
			Me.New(0, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange)
		End Sub

		''' <summary>
		''' Private, so callers reach it only through the interface. ProtectTagPrivacy builds the
		''' header, and UM800L copies the fields in starting at byte index 3.
		''' </summary>
		Private Function GetArgumentBytes() As Byte() Implements ProtectTagPrivacy.IProtectCommandArgs.GetArgumentBytes
			Dim bCmds As Byte()

			bCmds = ProtectTagPrivacy.MakeProtectCommandArgumentHeader(ProtectTagPrivacy.ProtectMethodConstants.Gen2_Untraceable, 10)

			UM800L.CopyUntraceableInfoToBytes(Me, bCmds, 3)

			Return bCmds
		End Function

	End Class

End Class
End Namespace
