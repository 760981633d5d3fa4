' Models the data a Gen2 UHF reader exchanges with tags: Select masks, Lock requests, per-bank
' read results, and decoders that turn raw EPC-bank and TID-bank bytes into fields. Select
' requests start as SelectMemBankData masks, become SelectMemBankInfo entries with an action, and
' are bundled by SelectTagInfo with a session and target. Read results are held as MemBankData
' items in a TagMemBankList. A MemBankRange keeps a whole bank image with lists of valid, locked
' and invalid word spans, and MemBankRanges groups the four banks and derives the passwords from
' the Reserved one. Gen2Tag ties an EPCInfo to those ranges and builds a TIDInfo only when the TID
' range is valid. TIDInfo resolves names through two shared static lookup tables whose Add methods
' replace any entry with the same number.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text

Namespace CYTEREN.UHF

''' <summary>
''' UHF 類別-1 世代-2
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode()> Public Class Gen2

    ''' <summary>
    ''' A PC word is 2 bytes; EPCInfo skips these first two bytes when it slices out the XPC and EPC
    ''' data, and GetPCEPCByteLength adds them to its result.
    ''' </summary>
    Public Const PC_BYTE_LENGTH As Integer = 2
    ''' <summary>
    ''' 62 bytes is the largest length GetPCEPCByteLength can add to the PC: the five word-count
    ''' bits allow at most 31 words, and 31 words is 62 bytes.
    ''' </summary>
    Public Const EPC_MAX_BYTE_LENGTH As Integer = 62
    ''' <summary>
    ''' Four bytes is the least TIDInfo's constructor decodes; shorter TID data leaves every decoded
    ''' field at its initial -1, False or Nothing value.
    ''' </summary>
    Public Const TID_BYTE_LENGTH As Integer = 4
    ''' <summary>
    ''' The XTID header is the two bytes right after the four-byte TID, bytes 4 and 5, which TIDInfo
    ''' reads when the XTID flag is set.
    ''' </summary>
    Public Const XTID_HEADER_BYTE_LENGTH As Integer = 2
    ''' <summary>
    ''' Six bytes is what the smallest nonzero serial-length code (1) yields in TIDInfo's XTID
    ''' decoding: 1 + 2 = 3 words.
    ''' </summary>
    Public Const XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH As Integer = 6
    ''' <summary>
    ''' Eighteen bytes follows from the largest 3-bit serial-length code, 7: 7 + 2 = 9 words.
    ''' </summary>
    Public Const XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH As Integer = 18
    ''' <summary>
    ''' 24 = 4 TID bytes + 2 XTID header bytes + the 18-byte longest serial number.
    ''' </summary>
    Public Const TID_WITH_XTID_MAX_BYTE_LENGTH As Integer = 24
    ''' <summary>
    ''' Eight bytes of identifier after the four TID bytes when no XTID is present.
    ''' </summary>
    Public Const NON_XTID_UID_MAX_BYTE_LENGTH As Integer = 8
    ''' <summary>
    ''' 12 = the 4 TID bytes plus the 8 bytes of NON_XTID_UID_MAX_BYTE_LENGTH.
    ''' </summary>
    Public Const TID_WITH_NON_XTID_MAX_BYTE_LENGTH As Integer = 12
    ''' <summary>
    ''' Each password spans 2 words, 32 bits; MemBankRanges looks up both passwords with this
    ''' length.
    ''' </summary>
    Public Const PASSWORD_WORD_LENGTH As Integer = 2
    ''' <summary>
    ''' The kill password starts at word 0 of the Reserved bank; KillPassword and
    ''' KillPasswordIsLocked search words 0 and 1.
    ''' </summary>
    Public Const KILL_PASSWORD_WORD_ADDRESS As Integer = 0
    ''' <summary>
    ''' The access password follows at word 2, right after the two kill-password words, so the pair
    ''' together covers words 0 to 3.
    ''' </summary>
    Public Const ACCESS_PASSWORD_WORD_ADDRESS As Integer = 2
    ''' <summary>
    ''' Eight hex digits, the text length of a 32-bit password as GetMemBankHexData renders 4 bytes.
    ''' </summary>
    Public Const NO_PASSWORD As String = "00000000"
    ''' <summary>
    ''' Returned by KillPassword and AccessPassword when the password words appear only in the
    ''' locked list and were not read.
    ''' </summary>
    Public Const LOCKED_PASSWORD As String = "********"

    '標籤選項定義，起始值與標籤中的定義一致

    ''' <summary>
    ''' 通訊階段
    ''' </summary>
    Public Enum Session As Byte
        ''' <summary>
        ''' 通訊階段 0
        ''' </summary>
        S0
        ''' <summary>
        ''' 通訊階段 1
        ''' </summary>
        S1
        ''' <summary>
        ''' 通訊階段 2
        ''' </summary>
        S2
        ''' <summary>
        ''' 通訊階段 3
        ''' </summary>
        S3
    End Enum

    ''' <summary>
    ''' 記憶體庫
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MemBank As Byte
        ''' <summary>
        ''' 註冊記憶體庫
        ''' </summary>
        Reserved
        ''' <summary>
        ''' EPC記憶體庫
        ''' </summary>
        EPC
        ''' <summary>
        ''' TID記憶體庫
        ''' </summary>
        TID
        ''' <summary>
        ''' User記憶體庫
        ''' </summary>
        User
        ''' <summary>
        ''' The range of bank numbers, and the flags that MultiRead and MultiWrite put over a bank
        ''' number: a locked bank in a reply, write with check in a request.
        ''' </summary>
        Bin00 = Reserved
        ''' <summary>
        ''' Bin00 and Bin11 alias Reserved and User, the lowest and highest bank numbers, so bank
        ''' values 0 to 3 occupy the two low bits and the flag values below sit in higher bits.
        ''' </summary>
        Bin11 = User
        ''' <summary>
        ''' Combined with a bank number, e.g. User Or ReadLock = &amp;H23; MemBankRanges.MemBanks
        ''' returns Nothing for such a combined value because it matches only the four plain banks.
        ''' </summary>
        ReadLock = &H20
        ''' <summary>
        ''' A second flag bit: EPC Or WriteWithCheckMode = &amp;H81; it overlaps neither ReadLock
        ''' nor the bank bits.
        ''' </summary>
        WriteWithCheckMode = &H80
    End Enum

    ''' <summary>
    ''' 輸入和標籤，符號一致的旗號
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum QuerySelectFlag As Byte
        ''' <summary>
        ''' Inventoried Flag為 A
        ''' </summary>
        UnSel
        ''' <summary>
        ''' SL Flag that is asserted
        ''' </summary>
        Sel
        ''' <summary>
        ''' SL shares Sel's value 1, so SelectTagInfo's flag constructor casts it to QueryTarget.B,
        ''' while UnSel (0) becomes A.
        ''' </summary>
        SL = Sel
    End Enum

    ''' <summary>
    ''' 標籤目標
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum QueryTarget As Byte
        ''' <summary>
        ''' Inventoried Flag為 A
        ''' </summary>
        A
        ''' <summary>
        ''' Inventoried Flag為 B
        ''' </summary>
        B
    End Enum

    ''' <summary>
    ''' 識別標籤的動作
    ''' </summary>
    Public Enum SelectTagAction As Byte
        ''' <summary>
        ''' 符合則設定為 SL (或 Asserted)，否則設定為 Deasserted
        ''' </summary>
        Match_To_SL_A_Else_To_NSL_B
        ''' <summary>
        ''' 符合則設定為 SL (或 Asserted)，否則不做任何動作
        ''' </summary>
        Match_To_SL_A
        ''' <summary>
        ''' 不符合則設定為 Deasserted，否則不做任何動作
        ''' </summary>
        Not_Match_To_NSL_B
        ''' <summary>
        ''' 符合則設定為 SL 的 inverse 狀態，否則不做任何動作
        ''' </summary>
        Match_Negage_SL_A_B
        ''' <summary>
        ''' 符合則設定為 Deasserted，否則設定為 SL (或 Asserted)
        ''' </summary>
        Match_To_NSL_B_Else_To_SL_A
        ''' <summary>
        ''' 符合則設定為 Deasserted，否則不做任何動作
        ''' </summary>
        Match_To_NSL_B
        ''' <summary>
        ''' 不符合則設定為 SL (或 Asserted)，否則不做任何動作
        ''' </summary>
        Not_Match_To_SL_A
        ''' <summary>
        ''' 不符合則設定為 SL 的 inverse 狀態，否則不做任何動作
        ''' </summary>
        Not_Match_Negage_SL_A_B
    End Enum

    ''' <summary>
    ''' 選擇標籤階段
    ''' </summary>
    Public Enum SelectTagSession As Byte
        ''' <summary>
        ''' 通訊階段 0
        ''' </summary>
        S0
        ''' <summary>
        ''' 通訊階段 1
        ''' </summary>
        S1
        ''' <summary>
        ''' 通訊階段 2
        ''' </summary>
        S2
        ''' <summary>
        ''' 通訊階段 3
        ''' </summary>
        S3
        ''' <summary>
        ''' 所有通訊階段
        ''' </summary>
        SL
    End Enum

    ''' <summary>
    ''' 設定記憶體庫位址
    ''' </summary>
    Public Enum LockMemBank As Byte
        ''' <summary>
        ''' 註冊記憶體庫
        ''' </summary>
        Reserved
        ''' <summary>
        ''' EPC記憶體庫
        ''' </summary>
        EPC
        ''' <summary>
        ''' TID記憶體庫
        ''' </summary>
        TID
        ''' <summary>
        ''' User記憶體庫
        ''' </summary>
        User
        ''' <summary>
        ''' Kill type-in Kill password
        ''' </summary>
        KillPassword
        ''' <summary>
        ''' Access type-in Access password
        ''' </summary>
        AccessPassword
    End Enum

    ''' <summary>
    ''' 動作設定記憶體庫的加密功能
    ''' </summary>
    Public Enum LockAction As Byte
        ''' <summary>
        ''' 設定記憶體庫可讀寫
        ''' </summary>
        Unlock
        ''' <summary>
        ''' 設定記憶體庫被鎖住，無法寫入。
        ''' </summary>
        Lock
        ''' <summary>
        ''' 記憶體庫設定為無法再被 write lock 或 unlock 。
        ''' </summary>
        PermaUnlock
        ''' <summary>
        ''' 記憶體庫可讀，但無法再被 write lock 或 unlock 。
        ''' </summary>
        PermaLock
    End Enum

    ''' <summary>
    ''' EPC記憶體庫資料第一筆 Byte 高位 PC-bits 中取得標籤 EPC 資料的長度。
    ''' </summary>
    ''' <param name="bPCHighByte">EPC記憶體庫資料第一筆 Byte</param>
    ''' <returns>EPC 資料的位元組長度</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPCEPCByteLength( _
        ByVal bPCHighByte As Byte) As Integer
        ' Masks the five word-count bits of the PC high byte and shifts by 2 instead of 3, which
        ' yields words times two, the EPC byte count; the 2 adds the PC itself. Example: &H30 And
        ' &HF8 = &H30, shifted right by 2 is 12, so 14 bytes (PC plus six EPC words).
        Return 2 + ((bPCHighByte And &HF8) >> 2)
    End Function

#Region "Query Tag"

#Region "Select"

    ''' <summary>
    ''' Select Tag 之記憶體庫資料
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
    Public Class SelectMemBankData

#Region "Member Fiel"

        ''' <summary>
        ''' 記憶庫位置
        ''' </summary>
        Public ReadOnly MemBank As MemBank
        ''' <summary>
        ''' 開始比對資料位元
        ''' </summary>
        Public ReadOnly MaskStartBit As Integer
        ''' <summary>
        ''' 比對資料位元長度
        ''' </summary>
        Public ReadOnly MaskBitLength As Byte
        ''' <summary>
        ''' 比對資料
        ''' </summary>
        Public ReadOnly MaskDatas() As Byte

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Normalising constructor: a negative start or length means derive it. Callers reach it by
        ''' passing the Integer literal -1, which binds here rather than to the public overload
        ''' whose length parameter is a Byte.
        ''' </summary>
        Protected Sub New(ByVal bMemBank As MemBank, _
            ByVal iMaskStartBit As Integer, _
            ByVal iMaskBitLength As Integer, _
            ByVal bMaskDatas() As Byte)

            Me.MemBank = bMemBank

            ' A negative start becomes bit 0, except for the EPC bank, where it becomes bit 16
            ' (&H10) so matching begins after the bank's first 16-bit word.
            If iMaskStartBit < 0 Then
                iMaskStartBit = 0
                Select Case bMemBank
                    Case MemBank.EPC
                        iMaskStartBit = &H10
                End Select
            End If
            Me.MaskStartBit = iMaskStartBit

            ' A negative length is taken from the mask at eight bits per byte; with no mask array
            ' the length stays 0.
            If iMaskBitLength < 0 Then
                iMaskBitLength = 0
                If bMaskDatas IsNot Nothing Then
                    ' Example: a 4-byte mask gives 4 << 3 = 32 bits.
                    iMaskBitLength = bMaskDatas.Length << 3
                    ' More than 255 bits cannot fit the Byte field. Example: a 40-byte mask gives
                    ' 320 bits, so the array is cut to its first 32 bytes (&H20) and the length
                    ' pinned to 255 (&HFF).
                    If iMaskBitLength > &HFF Then
                        iMaskBitLength = &H20
                        ' ReDim Preserve builds a new 32-byte array, so the caller's longer array
                        ' is left unchanged and only the copy is stored.
                        ReDim Preserve bMaskDatas(iMaskBitLength - 1)
                        iMaskBitLength = &HFF
                    End If
                End If
            End If
            ' The And &HFF keeps CByte from overflowing; an explicit non-negative length above 255
            ' keeps only its low 8 bits, e.g. 300 And &HFF = 44.
            Me.MaskBitLength = CByte(iMaskBitLength And &HFF)

            ' Stores the array reference as given, or the shortened copy; a null mask stays null.
            Me.MaskDatas = bMaskDatas
        End Sub

        ''' <summary>
        ''' Copy constructor used by SelectMemBankInfo. Its MaskBitLength argument is a Byte, so it
        ''' binds to the public raw-value overload and copies the fields without re-deriving any of
        ''' them.
        ''' </summary>
        Protected Sub New(ByVal oMemBankData As SelectMemBankData)
            Me.New( _
                oMemBankData.MemBank, _
                oMemBankData.MaskStartBit, _
                oMemBankData.MaskBitLength, _
                oMemBankData.MaskDatas)
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="iMaskStartBit">開始比對資料位元</param>
        ''' <param name="bMaskBitLength">比對資料位元長度</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal iMaskStartBit As Integer, _
            ByVal bMaskBitLength As Byte, _
            ByVal bMaskDatas() As Byte)

            ' Stores all four values exactly as given, with no defaulting; this is the only
            ' overload that skips normalisation.
            Me.MemBank = bMemBank
            Me.MaskStartBit = iMaskStartBit
            Me.MaskBitLength = bMaskBitLength
            Me.MaskDatas = bMaskDatas
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="iMaskStartBit">開始比對資料位元</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal iMaskStartBit As Integer, _
            ByVal bMaskDatas() As Byte)

            ' Start as given, length derived from the mask through the normalising constructor.
            Me.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal bMaskDatas() As Byte)

            ' Both derived: start bit 0, or bit 16 for the EPC bank, and eight bits per mask byte.
            Me.New(bMemBank, -1, -1, bMaskDatas)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Select Tag 記憶庫資訊
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Action: {Action}, MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
    Public Class SelectMemBankInfo
        Inherits SelectMemBankData

#Region "Member Fiel"

        ''' <summary>
        ''' Select Tag 動作方式
        ''' </summary>
        Public ReadOnly Action As SelectTagAction

#End Region

#Region "Constructors"

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bAction">Select Tag 動作方式</param>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="iMaskStartBit">開始比對資料位元</param>
        ''' <param name="bMaskBitLength">比對資料位元長度</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bAction As SelectTagAction, _
            ByVal bMemBank As MemBank, _
            ByVal iMaskStartBit As Integer, _
            ByVal bMaskBitLength As Byte, _
            ByVal bMaskDatas() As Byte)

            ' A Byte length binds to the raw-value base constructor, so start and length are kept
            ' exactly as passed.
            MyBase.New(bMemBank, iMaskStartBit, bMaskBitLength, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bAction">Select Tag 動作方式</param>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="iMaskStartBit">開始比對資料位元</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bAction As SelectTagAction, _
            ByVal bMemBank As MemBank, _
            ByVal iMaskStartBit As Integer, _
            ByVal bMaskDatas() As Byte)

            ' The -1 length goes through the normalising base constructor, deriving the length
            ' from the mask.
            MyBase.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bAction">Select Tag 動作方式</param>
        ''' <param name="bMemBank">記憶庫位置</param>
        ''' <param name="bMaskDatas">比對資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bAction As SelectTagAction, _
            ByVal bMemBank As MemBank, _
            ByVal bMaskDatas() As Byte)

            ' Default start and derived length, as in the two-argument SelectMemBankData
            ' constructor.
            MyBase.New(bMemBank, -1, -1, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bAction">Select Tag 動作方式</param>
        ''' <param name="oMemBankData">Select Tag 之記憶體庫資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bAction As SelectTagAction, _
            ByVal oMemBankData As SelectMemBankData)

            ' Copies an existing mask's fields unchanged and adds only the action.
            MyBase.New(oMemBankData)
            Me.Action = bAction
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Select Tag 資訊
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Sesstion: {Sesstion}, Target: {Target}, Count: {MemBanks.Length}")> _
    Public Class SelectTagInfo

#Region "Member Fiel"

        ''' <summary>
        ''' Select 階段
        ''' </summary>
        Public ReadOnly Sesstion As SelectTagSession
        ''' <summary>
        ''' 目的
        ''' </summary>
        Public ReadOnly Target As QueryTarget
        ''' <summary>
        ''' Select的記憶體庫資料
        ''' </summary>
        Public ReadOnly MemBanks() As SelectMemBankInfo

#End Region

#Region "Constructors"

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bSesstion">Select 階段</param>
        ''' <param name="bTarget">目的</param>
        ''' <param name="oMemBanks">Select的記憶體庫資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bSesstion As Session, _
            ByVal bTarget As QueryTarget, _
            ByVal ParamArray oMemBanks() As SelectMemBankInfo)

            ' Session values 0 to 3 match SelectTagSession S0 to S3, so the cast keeps the number;
            ' SL (4) is set only by the other constructors.
            Me.Sesstion = CType(bSesstion, SelectTagSession)
            Me.Target = bTarget
            Me.MemBanks = oMemBanks
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bTarget">目的</param>
        ''' <param name="oMemBanks">Select的記憶體庫資料</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bTarget As QuerySelectFlag, _
            ByVal ParamArray oMemBanks() As SelectMemBankInfo)

            ' The flag form targets SL instead of an inventoried session.
            Me.Sesstion = SelectTagSession.SL
            ' UnSel (0) maps to QueryTarget.A and Sel or SL (1) to QueryTarget.B.
            Me.Target = CType(bTarget, QueryTarget)
            Me.MemBanks = oMemBanks
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="oMemBanks">Select的記憶體庫資料</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ParamArray oMemBanks() As SelectMemBankData)

            ' Mask-list form: session SL, target B, with actions assigned by position in the
            ' array.
            Me.Sesstion = SelectTagSession.SL
            Me.Target = QueryTarget.B
            Me.MemBanks = Nothing
            ' A null array leaves MemBanks as Nothing; an empty array gives a zero-length MemBanks
            ' because ReDim to -1 creates no elements.
            If oMemBanks IsNot Nothing Then
                Dim iMemBankCount As Integer = oMemBanks.Length
                ReDim Me.MemBanks(iMemBankCount - 1)
                ' The first mask asserts matching tags and deasserts the rest; each later mask
                ' only deasserts tags that fail it, so after all masks only tags matching every
                ' mask stay asserted. Example with masks M1 and M2: a tag matching M1 but not M2
                ' is asserted by the first and deasserted by the second.
                Dim bAction As SelectTagAction = SelectTagAction.Match_To_SL_A_Else_To_NSL_B
                For iIndex As Integer = 0 To iMemBankCount - 1
                    Me.MemBanks(iIndex) = New SelectMemBankInfo(bAction, oMemBanks(iIndex))
                    ' Switched after the first iteration so that only index 0 gets the
                    ' assert-or-deassert action.
                    bAction = SelectTagAction.Not_Match_To_NSL_B
                Next
            End If
        End Sub

        ''' <summary>
        ''' A null list throws NullReferenceException at ToArray; an empty list gives an empty
        ''' MemBanks array.
        ''' </summary>
        Public Sub New(ByVal oMemBankList As List(Of SelectMemBankData))

            Me.New(oMemBankList.ToArray())
        End Sub

        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal bMaskDatas() As Byte)

            ' Wraps one mask with default start and derived length in a one-element array for the
            ' ParamArray constructor.
            Me.New(New SelectMemBankData() {New SelectMemBankData(bMemBank, bMaskDatas)})
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' 目的
        ''' </summary>
        ReadOnly Property SelectFlag() As QuerySelectFlag
            Get
                ' Reverse of the flag constructor's cast: A gives UnSel, B gives Sel.
                Return CType(Target, QuerySelectFlag)
            End Get
        End Property

#End Region

    End Class

#End Region

#End Region

#Region "Lock Tag"

    ''' <summary>
    ''' Lock Tag 資訊
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, LockAction: {LockAction}")> _
    Public Class LockTagInfo

#Region "Member Fiel"

        ''' <summary>
        ''' 記憶體庫
        ''' </summary>
        Public ReadOnly MemBank As LockMemBank
        ''' <summary>
        ''' 動作
        ''' </summary>
        Public ReadOnly LockAction As LockAction

#End Region

#Region "Constructors"

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">記憶體庫</param>
        ''' <param name="bLockAction">動作</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As LockMemBank, ByVal bLockAction As LockAction)

            ' Pairs one bank or password area with one action; the pair is stored as given.
            Me.MemBank = bMemBank
            Me.LockAction = bLockAction
        End Sub

#End Region

    End Class

#End Region

#Region "MemBank Operation"

    ''' <summary>
    ''' 讀取標籤之記憶體庫資料資訊
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Address: {WordAddress}, Length: {WordLength}")> _
    Public Class MemBankDataInfo

#Region "Member Fiel"

        ''' <summary>
        ''' 資料起始Word位址
        ''' </summary>
        Public ReadOnly WordAddress As Integer
        ''' <summary>
        ''' 資料Word長度
        ''' </summary>
        Public ReadOnly WordLength As Integer

#End Region

#Region "Constructors"

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="iWordAddress">資料起始Word位址</param>
        ''' <param name="iWordLength">資料Word長度</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iWordAddress As Integer, ByVal iWordLength As Integer)

            ' Both values are counted in 16-bit words; the properties below double them for bytes.
            Me.WordAddress = iWordAddress
            Me.WordLength = iWordLength
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' 資料起始Byte位址
        ''' </summary>
        ReadOnly Property ByteAddress() As Integer
            Get
                ' Words to bytes: word address 3 is byte 6.
                Return Me.WordAddress << 1
            End Get
        End Property

        ''' <summary>
        ''' 資料Byte長度
        ''' </summary>
        ReadOnly Property ByteLength() As Integer
            Get
                ' A 4-word span is 8 bytes; MemBankRange.ToHexString doubles this again to count
                ' hex characters.
                Return Me.WordLength << 1
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' 讀取標籤所取得的記憶庫資料
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class MemBankData(Of MemBankType As Structure)
        Inherits MemBankData

#Region "Constructors"

        ''' <summary>
        ''' The generic variant lets a caller store a bank typed by another byte-sized enum such as
        ''' LockMemBank; the value goes through Object to Byte and then to MemBank, so its numeric
        ''' value is kept.
        ''' </summary>
        Public Sub New( _
            ByVal bMemBank As MemBankType, _
            ByVal iStartWordAddress As Integer, _
            ByVal iWordLength As Integer, _
            ByVal bBankDatas() As Byte, _
            ByVal bIsLocked As Boolean, _
            ByVal bIsEndOfMemBank As Boolean)

            MyBase.New(CType(CByte(CObj(bMemBank)), MemBank), iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

        ''' <summary>
        ''' Same conversion as above, with an explicit validity flag passed through.
        ''' </summary>
        Public Sub New( _
            ByVal bMemBank As MemBankType, _
            ByVal bIsValid As Boolean, _
            ByVal iStartWordAddress As Integer, _
            ByVal iWordLength As Integer, _
            ByVal bBankDatas() As Byte, _
            ByVal bIsLocked As Boolean, _
            ByVal bIsEndOfMemBank As Boolean)

            MyBase.New(CType(CByte(CObj(bMemBank)), MemBank), bIsValid, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' 要存取的記憶體庫
        ''' </summary>
        ReadOnly Property MemBank() As MemBankType
            Get
                ' Converts the stored MemBank back to the caller's enum type through Object.
                Return CType(CObj(MyBase.MemBank), MemBankType)
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' 讀取標籤所取得的記憶庫資料
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class MemBankData

#Region "Member Fiel"

        ''' <summary>
        ''' 要存取的記憶體庫
        ''' </summary>
        Public ReadOnly MemBank As MemBank
        ''' <summary>
        ''' TagMemBankList.FindMemBanks ignores entries where this is False; only the constructors
        ''' taking a Boolean validity argument can set it False.
        ''' </summary>
        Public ReadOnly IsValid As Boolean
        ''' <summary>
        ''' 資料起始Word位址
        ''' </summary>
        Public ReadOnly StartWordAddress As Integer
        ''' <summary>
        ''' 資料Word長度
        ''' </summary>
        Public ReadOnly WordLength As Integer
        ''' <summary>
        ''' 記憶體庫資料
        ''' </summary>
        Public ReadOnly BankDatas() As Byte
        ''' <summary>
        ''' Checked by FindMemBanks when the search type asks for locked entries only.
        ''' </summary>
        Public ReadOnly IsLocked As Boolean
        Public ReadOnly IsEndOfMemBank As Boolean

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Master constructor. When the word length is 0 and data is given, the length is taken
        ''' from the data; an odd byte count first drops the last byte so the data is whole words.
        ''' </summary>
        Protected Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal bIsValid As Boolean, _
            ByVal iStartWordAddress As Integer, _
            ByVal iWordLength As Integer, _
            ByVal bBankDatas() As Byte, _
            ByVal bIsLocked As Boolean, _
            ByVal bIsEndOfMemBank As Boolean)

            If (iWordLength = 0) AndAlso (bBankDatas IsNot Nothing) Then
                iWordLength = bBankDatas.Length
                ' Example: 5 bytes is odd, so the array is rebuilt with 4 bytes (ReDim Preserve
                ' copies into a new array) and the word length becomes 4 >> 1 = 2.
                If (iWordLength And &H1) = &H1 Then
                    ReDim Preserve bBankDatas(bBankDatas.Length - 2)
                    iWordLength = bBankDatas.Length
                End If
                ' Bytes to words; an empty array gives 0, and a 1-byte array is cut to empty and
                ' also gives 0.
                iWordLength >>= 1
            End If

            Me.MemBank = bMemBank
            Me.IsValid = bIsValid
            Me.StartWordAddress = iStartWordAddress
            Me.WordLength = iWordLength
            Me.BankDatas = bBankDatas
            Me.IsLocked = bIsLocked
            Me.IsEndOfMemBank = bIsEndOfMemBank
        End Sub

        ''' <summary>
        ''' Same as the master constructor with IsValid forced True; reached from the generic
        ''' subclass.
        ''' </summary>
        Protected Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal iStartWordAddress As Integer, _
            ByVal iWordLength As Integer, _
            ByVal bBankDatas() As Byte, _
            ByVal bIsLocked As Boolean, _
            ByVal bIsEndOfMemBank As Boolean)

            Me.New(bMemBank, True, iStartWordAddress, iWordLength, _
                bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">要存取的記憶體庫</param>
        ''' <param name="iStartWordAddress">資料起始Word位址</param>
        ''' <param name="iWordLength">資料Word長度</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal iStartWordAddress As Integer, _
            ByVal iWordLength As Integer)

            ' Request form with no data: an address and length to read, marked valid, not locked
            ' and not end of bank.
            Me.New(bMemBank, True, iStartWordAddress, iWordLength, _
                Nothing, False, False)
        End Sub

        ''' <summary>
        ''' 建構函數
        ''' </summary>
        ''' <param name="bMemBank">要存取的記憶體庫</param>
        ''' <param name="iStartWordAddress">資料起始Word位址</param>
        ''' <param name="bBankDatas">記憶體庫資料</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas() As Byte)

            ' Data form: word length 0 makes the master constructor derive it from the data, e.g.
            ' 6 bytes at word 4 give WordLength 3.
            Me.New(bMemBank, True, iStartWordAddress, 0, _
                bBankDatas, False, False)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' 資料起始Byte位址
        ''' </summary>
        ReadOnly Property StartByteAddress() As Integer
            Get
                ' Word 4 starts at byte 8.
                Return Me.StartWordAddress << 1
            End Get
        End Property

        ''' <summary>
        ''' 資料Byte長度
        ''' </summary>
        ReadOnly Property ByteLength() As Integer
            Get
                ' 3 words span 6 bytes.
                Return Me.WordLength << 1
            End Get
        End Property


#End Region

    End Class

    ''' <summary>
    ''' Search modes for TagMemBankList.FindMemBanks: bank only, bank plus overlap with a word
    ''' range, bank plus locked, or all three tests together.
    ''' </summary>
    Public Enum FindMemBankTypeConstants
        MemBankOnly
        MemBankAndRange
        MemBankAndLockedOnly
        MemBankAndLockedAndRagne
    End Enum

    ''' <summary>
    ''' List of read results for one tag, searchable by bank, lock state and word range.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Count: {Count}")> _
    Public Class TagMemBankList
        Inherits List(Of MemBankData)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns a new array copy of the entries on each call, so reordering or replacing
        ''' elements of the array does not change the list. Declaring Item here hides List's
        ''' indexer, which is why FindMemBanks uses MyBase.Item.
        ''' </summary>
        Public ReadOnly Property Item() As MemBankData()
            Get
                Return MyBase.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Returns a new list, in the original order, of valid entries whose bank matches and which
        ''' pass the extra lock and range tests the search type asks for.
        ''' </summary>
        Public Function FindMemBanks(ByVal iFindType As FindMemBankTypeConstants, _
            ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, _
            ByVal iWordLength As Integer) As TagMemBankList

            Dim oMemBnakList As New TagMemBankList()
            ' Inclusive end of the query span: start 4 and length 4 give words 4 to 7. Length 0
            ' puts the end one below the start, so no address can fall inside it and the range
            ' modes find nothing.
            Dim iEndWordAddress As Integer = iStartWordAdress + iWordLength - 1
            Dim bFind As Boolean
            With Me
                For iIndex As Integer = 0 To .Count - 1

                    'Init value.
                    bFind = False

                    ' MyBase.Item is List's indexer; the class's own Item property would copy the
                    ' whole list to an array on every access.
                    With MyBase.Item(iIndex)

                        'check memory bank type
                        If .IsValid Then

                            'Check memory bank mactch.
                            If .MemBank = bMemBank Then

                                'set find.
                                bFind = True

                                'Check locked.
                                Select Case iFindType

                                    ' Locked-only modes keep a bank match only when the entry is
                                    ' marked locked.
                                    Case FindMemBankTypeConstants.MemBankAndLockedOnly, FindMemBankTypeConstants.MemBankAndLockedAndRagne

                                        'check lock
                                        bFind = .IsLocked

                                End Select

                                'check word range
                                If bFind Then
                                    Select Case iFindType

                                        ' Range modes keep the entry when its first word or its
                                        ' last word lies inside the query span.
                                        Case FindMemBankTypeConstants.MemBankAndRange, FindMemBankTypeConstants.MemBankAndLockedAndRagne

                                            Dim iTmpAddress As Integer

                                            'check start word address.
                                            iTmpAddress = .StartWordAddress
                                            ' Example with query words 4 to 7: an entry starting
                                            ' at word 5 matches on this first test; one starting
                                            ' at word 2 must pass the end test below.
                                            If (iTmpAddress < iStartWordAdress) OrElse (iTmpAddress > iEndWordAddress) Then

                                                'check end word address.
                                                iTmpAddress += .WordLength - 1
                                                ' The entry's end is start plus length minus 1, so a
                                                ' 4-word entry at word 2 ends at word 5, inside 4 to
                                                ' 7, and is kept.
                                                If (iTmpAddress < iStartWordAdress) OrElse (iTmpAddress > iEndWordAddress) Then
                                                    'not in range.
                                                    bFind = False
                                                End If
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                    End With

                    'check add to list. 
                    If bFind Then
                        ' Adds the same object, not a copy, so the result list shares its entries
                        ' with this list.
                        oMemBnakList.Add(MyBase.Item(iIndex))
                    End If
                Next
            End With

            ' An empty list, never Nothing, when nothing matches.
            Return oMemBnakList
        End Function

    End Class

    ''' <summary>
    ''' Image of one bank: BankDatas is indexed from word 0 of the bank, FirstWordAddress and
    ''' LastWordAddress bound the span of interest, and the three lists mark which word spans count
    ''' as valid, locked or invalid.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("IsValid: {IsValid}, Length: {BankDatas.Length}, Data: {ToHexString()}")> _
    Public Class MemBankRange
        ''' <summary>
        ''' Which of the four banks this image belongs to; MemBankRanges stores each image under its
        ''' own field.
        ''' </summary>
        Public ReadOnly MemBank As MemBank
        ''' <summary>
        ''' When False, MemBankRanges.ToString leaves the bank out, IsValidInRange returns False and
        ''' Gen2Tag skips TID parsing.
        ''' </summary>
        Public ReadOnly IsValid As Boolean
        ''' <summary>
        ''' First and last are inclusive word addresses into BankDatas; RangeWordLength treats a
        ''' last address below the first as an empty range.
        ''' </summary>
        Public ReadOnly FirstWordAddress As Integer
        Public ReadOnly LastWordAddress As Integer
        ''' <summary>
        ''' Spans whose real hex digits ToHexString copies into its output; also searched by
        ''' MemBankRanges for the passwords.
        ''' </summary>
        Public ReadOnly VaildDataList As List(Of MemBankDataInfo)
        ''' <summary>
        ''' Spans that ToHexString overwrites with the lock character; MemBankRanges searches it to
        ''' report locked passwords.
        ''' </summary>
        Public ReadOnly LockedList As List(Of MemBankDataInfo)
        ''' <summary>
        ''' Spans that make IsValidInRange fail when they touch the queried span; its early exit
        ''' expects them in ascending address order.
        ''' </summary>
        Public ReadOnly InvaildDataList As List(Of MemBankDataInfo)
        ''' <summary>
        ''' Raw bank bytes from byte 0 of the bank, two per word; may be Nothing.
        ''' </summary>
        Public ReadOnly BankDatas() As Byte

        ''' <summary>
        ''' Stores references to the lists and the array as given; nothing is copied.
        ''' </summary>
        Public Sub New( _
            ByVal bMemBank As MemBank, _
            ByVal bIsValid As Boolean, _
            ByVal iFirstWordAddress As Integer, _
            ByVal iLastWordAddress As Integer, _
            ByVal oVaildDataList As List(Of MemBankDataInfo), _
            ByVal oLockedList As List(Of MemBankDataInfo), _
            ByVal oInvaildDataList As List(Of MemBankDataInfo), _
            ByVal bBankDatas() As Byte)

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
        ''' 0 when there is no data, so BankDataWordLength also gives 0.
        ''' </summary>
        ReadOnly Property BankDataByteLength() As Integer
            Get
                Dim iLength As Integer = 0
                With Me
                    If .BankDatas IsNot Nothing Then
                        iLength = .BankDatas.Length
                    End If
                End With
                Return iLength
            End Get
        End Property

        ReadOnly Property BankDataWordLength() As Integer
            Get
                Dim iLength As Integer = Me.BankDataByteLength()
                ' Rounds up to whole words: 5 bytes count as (5 + 1) >> 1 = 3 words.
                iLength = (iLength + 1) >> 1
                Return iLength
            End Get
        End Property

        ''' <summary>
        ''' Copies the bytes of words First to Last out of BankDatas; returns Nothing when the range
        ''' is empty. Example: First 2 and Last 5 copy 8 bytes starting at byte 4.
        ''' </summary>
        ReadOnly Property RangeBankData() As Byte()
            Get
                Dim bRangeData() As Byte = Nothing
                Dim iDataLength As Integer = Me.RangeByteLength()
                If iDataLength > 0 Then
                    ReDim bRangeData(iDataLength - 1)
                    Dim iByteAddress As Integer = Me.FirstWordAddress << 1
                    ' Array.Copy throws when BankDatas does not reach the end of the range.
                    Array.Copy(Me.BankDatas, iByteAddress, bRangeData, 0, iDataLength)
                End If
                Return bRangeData
            End Get
        End Property

        ''' <summary>
        ''' Inclusive count: Last 5 and First 2 give 4 words; 0 when there is no data or Last is
        ''' below First.
        ''' </summary>
        ReadOnly Property RangeWordLength() As Integer
            Get
                Dim iLength As Integer = 0
                With Me
                    If .BankDatas IsNot Nothing Then
                        If (.LastWordAddress >= .FirstWordAddress) Then
                            iLength = .LastWordAddress - .FirstWordAddress + 1
                        End If
                    End If
                End With
                Return iLength
            End Get
        End Property

        ReadOnly Property RangeByteLength() As Integer
            Get
                ' Each word is 2 bytes: 4 words give 8.
                Return Me.RangeWordLength() << 1
            End Get
        End Property

        ''' <summary>
        ''' Whole bank, marking unread digits with '?' and locked digits with '*'.
        ''' </summary>
        Public Function ToHexString() As String
            Return Me.ToHexString(0, -1, "?"c, "*"c)
        End Function

        ''' <summary>
        ''' True gives the plain hex of every byte with no masking; False gives the masked form.
        ''' Either way Nothing when there is no data.
        ''' </summary>
        Public Function ToHexString(ByVal bIsHexStaringOnly As Boolean) As String
            Dim szDatas As String = Nothing
            If Me.BankDatas IsNot Nothing Then
                If bIsHexStaringOnly Then
                    ' BitConverter writes byte pairs separated by '-', e.g. "01-AB"; removing the
                    ' dashes gives "01AB".
                    szDatas = System.BitConverter.ToString(Me.BankDatas).Replace("-", "")
                Else
                    szDatas = Me.ToHexString()
                End If
            End If
            Return szDatas
        End Function

        ''' <summary>
        ''' Whole bank with caller-chosen marker characters.
        ''' </summary>
        Public Function ToHexString(ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String
            Return Me.ToHexString(0, -1, cUnreadChar, cLockChar)
        End Function

        ''' <summary>
        ''' A word slice with the default markers.
        ''' </summary>
        Public Function ToHexString(ByVal iWordOffset As Integer, ByVal iWordLength As Integer) As String
            Return Me.ToHexString(iWordOffset, iWordLength, "?"c, "*"c)
        End Function

        ''' <summary>
        ''' Masked hex: each byte is two characters, so word n starts at character 4n. Every
        ''' character starts as the unread marker, valid spans are copied from the real hex, then
        ''' locked spans are overwritten, so a span present in both lists shows the lock marker.
        ''' </summary>
        Public Function ToHexString(ByVal iWordOffset As Integer, ByVal iWordLength As Integer, _
            ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String

            Dim szDatas As String = Nothing
            If Me.BankDatas IsNot Nothing Then
                ' Markers become single bytes so they can be written straight into the byte
                ' buffer; only the low 8 bits of the character code are kept.
                Dim bUnreadByte As Byte = CByte(Asc(cUnreadChar) And &HFF)
                Dim bLockByte As Byte = CByte(Asc(cLockChar) And &HFF)

                szDatas = System.BitConverter.ToString(Me.BankDatas).Replace("-", "")

                ' Hex digits are ASCII, one byte each, so a buffer index equals the character
                ' index in the hex text.
                Dim bSourceBuff() As Byte = System.Text.Encoding.Default.GetBytes(szDatas)
                Dim bOutputBuff(bSourceBuff.Length - 1) As Byte

                'Init output value.
                For iIndex As Integer = 0 To bOutputBuff.Length - 1
                    ' Digits that no valid span covers stay as the unread marker.
                    bOutputBuff(iIndex) = bUnreadByte
                Next

                'Get valid data.
                szDatas = Nothing
                Dim iDataOffset As Integer
                Dim iDataLength As Integer
                With Me
                    For Each oInfo As MemBankDataInfo In .VaildDataList
                        With oInfo
                            ' ByteAddress times 2 gives the hex-character offset: word 1 is byte 2
                            ' and character 4; a 2-word span is 4 bytes and 8 characters.
                            iDataOffset = .ByteAddress << 1
                            iDataLength = .ByteLength << 1
                        End With

                        'Copy.
                        Array.Copy(bSourceBuff, iDataOffset, bOutputBuff, iDataOffset, iDataLength)
                    Next


                    'Get lock list data.
                    For Each oInfo As MemBankDataInfo In .LockedList
                        With oInfo
                            ' Same offsets as for valid spans, so a locked word hides exactly four
                            ' characters.
                            iDataOffset = .ByteAddress << 1
                            iDataLength = .ByteLength << 1
                        End With

                        'Set lock char
                        For iIndex As Integer = iDataOffset To iDataOffset + iDataLength - 1
                            bOutputBuff(iIndex) = bLockByte
                        Next
                    Next
                End With

                'Get string
                iDataOffset = iWordOffset << 2
                ' Slice: word offset times 4 characters; a positive length is clamped to the
                ' buffer end, while zero or negative means up to the end. Example: 8 hex
                ' characters (4 bytes), offset 1 and length 5 give start 4 and a length of 20
                ' clamped to 4.
                If iWordLength > 0 Then
                    iDataLength = iWordLength << 2

                    If iDataOffset + iDataLength > bOutputBuff.Length Then
                        iDataLength = bOutputBuff.Length - iDataOffset
                    End If
                Else
                    iDataLength = bOutputBuff.Length - iDataOffset
                End If

                ' Nothing when the slice would run past the buffer.
                If iDataOffset + iDataLength <= bOutputBuff.Length Then
                    szDatas = System.Text.Encoding.Default.GetString(bOutputBuff, iDataOffset, iDataLength)
                End If

                bOutputBuff = Nothing
                bSourceBuff = Nothing
            End If

            Return szDatas
        End Function

        ''' <summary>
        ''' True only when the bank is valid, the length is positive, both ends of the span lie
        ''' inside First..Last, and no invalid span has its start or its end inside the queried
        ''' span.
        ''' </summary>
        ReadOnly Property IsValidInRange(ByVal iWordOffset As Integer, ByVal iWordLength As Integer) As Boolean
            Get
                Dim bValid As Boolean = Me.IsValid
                With Me
                    If bValid Then

                        'Init flag.
                        bValid = False

                        ' Inclusive end: offset 2 and length 3 give words 2 to 4.
                        Dim iNewEndWordAddress As Integer = iWordOffset + iWordLength - 1

                        If iWordLength > 0 Then

                            Dim iTempAddress As Integer

                            'Check start range .
                            iTempAddress = iWordOffset
                            ' Example with First 0 and Last 7: span 2..4 passes both tests, while
                            ' span 6..9 fails on the end test.
                            If (iTempAddress >= .FirstWordAddress) AndAlso (iTempAddress <= .LastWordAddress) Then

                                'Check end range .
                                iTempAddress = iNewEndWordAddress
                                If (iTempAddress >= .FirstWordAddress) AndAlso (iTempAddress <= .LastWordAddress) Then
                                    'ok
                                    bValid = True
                                End If
                            End If

                            'check invaild.
                            If bValid Then

                                'Check invalid
                                For Each oInfo As MemBankDataInfo In .InvaildDataList

                                    'Check start address.
                                    With oInfo
                                        ' Example: an invalid span at word 4 of length 1 starts
                                        ' inside 2..4, so the result is False.
                                        iTempAddress = .WordAddress

                                        'Check start
                                        If (iTempAddress >= iWordOffset) AndAlso (iTempAddress <= iNewEndWordAddress) Then
                                            bValid = False
                                            Exit For
                                        End If

                                        'check last
                                        iTempAddress = .WordAddress + .WordLength - 1
                                        ' An invalid span that begins before the query but ends
                                        ' inside it, e.g. words 0..2 for query 2..4, fails here.
                                        If (iTempAddress >= iWordOffset) AndAlso (iTempAddress <= iNewEndWordAddress) Then
                                            bValid = False
                                            Exit For
                                        End If

                                        ' Spans are expected in ascending order: once one starts
                                        ' at or past the query end, later ones are not examined.
                                        If .WordAddress >= iNewEndWordAddress Then
                                            Exit For
                                        End If
                                    End With
                                Next
                            End If
                        End If
                    End If
                End With
                Return bValid
            End Get
        End Property


        ''' <summary>
        ''' Checks the whole First..Last range; with Last below First the length is 0 or less and
        ''' the result is False.
        ''' </summary>
        ReadOnly Property IsValidInRange() As Boolean
            Get
                Return Me.IsValidInRange(Me.FirstWordAddress, Me.LastWordAddress - Me.FirstWordAddress + 1)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Groups the four bank images of one tag and derives the two passwords from the Reserved bank;
    ''' DebuggerDisplay shows ToString(", ").
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("{ToString("", "")}")> _
    Public Class MemBankRanges

        Public ReadOnly Reserved As MemBankRange
        Public ReadOnly EPC As MemBankRange
        Public ReadOnly TID As MemBankRange
        Public ReadOnly User As MemBankRange

        ''' <summary>
        ''' Stores the four ranges as given; ToString reads IsValid on each, so it needs all four to
        ''' be non-null.
        ''' </summary>
        Public Sub New( _
            ByVal oReserved As MemBankRange, _
            ByVal oEPC As MemBankRange, _
            ByVal oTID As MemBankRange, _
            ByVal oUser As MemBankRange)

            Me.Reserved = oReserved
            Me.EPC = oEPC
            Me.TID = oTID
            Me.User = oUser
        End Sub

        ''' <summary>
        ''' A new array on each call, indexed by bank number: 0 Reserved, 1 EPC, 2 TID, 3 User.
        ''' </summary>
        ReadOnly Property MemBanks() As MemBankRange()
            Get
                Dim oRanges(3) As MemBankRange

                'Reserved
                oRanges(0) = Me.Reserved
                'EPC
                oRanges(1) = Me.EPC
                'TID
                oRanges(2) = Me.TID
                'User
                oRanges(3) = Me.User

                Return oRanges
            End Get
        End Property

        ReadOnly Property MemBanks(ByVal bMemBank As MemBank) As MemBankRange
            Get
                Dim oRange As MemBankRange = Nothing
                ' Only the four plain bank values match; a value carrying ReadLock or
                ' WriteWithCheckMode bits returns Nothing.
                Select Case bMemBank
                    Case Global.CYTEREN.UHF.Gen2.MemBank.Reserved
                        oRange = Me.Reserved
                    Case Global.CYTEREN.UHF.Gen2.MemBank.EPC
                        oRange = Me.EPC
                    Case Global.CYTEREN.UHF.Gen2.MemBank.TID
                        oRange = Me.TID
                    Case Global.CYTEREN.UHF.Gen2.MemBank.User
                        oRange = Me.User
                End Select
                Return oRange
            End Get
        End Property

        ''' <summary>
        ''' One field per valid bank in fixed order; the password fields come before the Reserved
        ''' hex and are added only when Reserved is valid.
        ''' </summary>
        Overloads Function ToString(ByVal szDelimiter As String) As String
            Dim oBuilder As New TextRecordBuilder(szDelimiter)

            With Me
                Dim oBankInfo As MemBankRange

                'Reserved
                oBankInfo = .Reserved
                ' KillPassword and AccessPassword may be Nothing here when their words were
                ' neither read nor locked.
                If oBankInfo.IsValid Then
                    oBuilder.AppendNewField("Kill Password: ", .KillPassword)
                    oBuilder.AppendNewField("Access Password: ", .AccessPassword)
                    oBuilder.AppendNewField("Reserved Bank: ", oBankInfo.ToHexString)
                End If

                'EPC
                oBankInfo = .EPC
                If oBankInfo.IsValid Then
                    oBuilder.AppendNewField("EPC Bank: ", oBankInfo.ToHexString)
                End If

                'TID
                oBankInfo = .TID
                If oBankInfo.IsValid Then
                    oBuilder.AppendNewField("TID Bank: ", oBankInfo.ToHexString)
                End If

                'User
                oBankInfo = .User
                If oBankInfo.IsValid Then
                    oBuilder.AppendNewField("User Bank: ", oBankInfo.ToHexString)
                End If
            End With

            Return oBuilder.ToString()
        End Function

        ''' <summary>
        ''' The default separates fields with new lines.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

        ''' <summary>
        ''' Returns the index of the first span in the list that contains the query's first or last
        ''' word, or -1. Example: a span at word 0 of length 4 covers 0..3; query start 2 and length
        ''' 2 give 2..3 and hit at index 0.
        ''' </summary>
        Public Function FindDataInfo(ByVal oInfoList As List(Of MemBankDataInfo), _
            ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As Integer

            ' Inclusive end, as in the other range checks.
            Dim iFindEndWordAddress As Integer = iStartWordAdress + iWordLength - 1
            Dim iFirst As Integer = -1

            Dim iEndWordAddress As Integer
            With oInfoList
                Dim iCount As Integer = .Count - 1
                For iIndex As Integer = 0 To iCount
                    With .Item(iIndex)
                        'Get end address.
                        iEndWordAddress = .WordAddress + .WordLength - 1

                        'Check start range .
                        Dim iTempAddress As Integer = iStartWordAdress
                        If (iTempAddress >= .WordAddress) AndAlso (iTempAddress <= iEndWordAddress) Then
                            iFirst = iIndex
                        Else

                            'Check end range .
                            iTempAddress = iFindEndWordAddress
                            ' The second test catches spans that start after the query start but
                            ' contain its end, e.g. span 3..5 for query 2..3.
                            If (iTempAddress >= .WordAddress) AndAlso (iTempAddress <= iEndWordAddress) Then
                                iFirst = iIndex
                            End If
                        End If
                    End With

                    'Check flag.
                    If iFirst <> -1 Then
                        ' Stops at the first hit, so with overlapping spans the earliest one in
                        ' list order wins.
                        Exit For
                    End If
                Next
            End With

            Return iFirst
        End Function

        ''' <summary>
        ''' Hex of a word slice of the bank image, or Nothing when the bank is Nothing or the slice
        ''' runs past the data. Example: word 2 and length 2 read bytes 4 to 7 and give 8 hex
        ''' digits.
        ''' </summary>
        Public Function GetMemBankHexData( _
            ByVal oMemBank As MemBankRange, _
            ByVal iWordAdress As Integer, _
            ByVal iWordLength As Integer) As String

            If oMemBank IsNot Nothing Then
                Dim iBeginByteAddress As Integer = iWordAdress << 1
                Dim iDataByteLength As Integer = iWordLength << 1

                ' The slice must end inside the array; equality is allowed because the end index
                ' is exclusive.
                If iBeginByteAddress + iDataByteLength <= oMemBank.BankDatas.Length Then
                    Return System.BitConverter.ToString(oMemBank.BankDatas, iBeginByteAddress, iDataByteLength).Replace("-", "")
                End If

            End If

            Return Nothing
        End Function

        ReadOnly Property KillPasswordIsLocked() As Boolean
            Get
                Dim iLocked As Integer = -1
                If (Me.Reserved IsNot Nothing) AndAlso (Me.Reserved.IsValid) Then
                    ' Kill password words 0 and 1; locked only if a locked span contains word 0 or
                    ' word 1.
                    iLocked = Me.FindDataInfo(Me.Reserved.LockedList, 0, 2)
                End If
                Return (iLocked <> -1)
            End Get
        End Property

        ''' <summary>
        ''' Hex of words 0 and 1 when a valid span covers either of them, LOCKED_PASSWORD when only
        ''' a locked span does, else Nothing. Valid spans are checked first, so words present in
        ''' both lists yield the hex.
        ''' </summary>
        ReadOnly Property KillPassword() As String
            Get
                Dim iValid As Integer = -1

                If Me.Reserved IsNot Nothing Then
                    'check valid
                    If Me.Reserved.IsValid Then
                        iValid = Me.FindDataInfo(Me.Reserved.VaildDataList, 0, 2)
                    End If

                    If iValid <> -1 Then

                        'Get data.
                        With Me.Reserved.VaildDataList(iValid)
                            ' The found span only proves coverage; the four bytes are read
                            ' straight from the bank image, so data shorter than 4 bytes gives
                            ' Nothing.
                            Return Me.GetMemBankHexData(Me.Reserved, 0, 2)
                        End With

                    ElseIf Me.KillPasswordIsLocked Then
                        ' Reached only when no valid span covers the words and a locked one does.
                        Return Gen2.LOCKED_PASSWORD
                    End If

                End If

                Return Nothing
            End Get
        End Property

        ReadOnly Property AccessPasswordIsLocked() As Boolean
            Get
                Dim iLocked As Integer = -1
                If (Me.Reserved IsNot Nothing) AndAlso (Me.Reserved.IsValid) Then
                    ' Access password words 2 and 3.
                    iLocked = Me.FindDataInfo(Me.Reserved.LockedList, 2, 2)
                End If
                Return (iLocked <> -1)
            End Get
        End Property

        ''' <summary>
        ''' Same rules as KillPassword, applied to words 2 and 3.
        ''' </summary>
        ReadOnly Property AccessPassword() As String
            Get
                Dim iValid As Integer = -1
                If Me.Reserved IsNot Nothing Then
                    'check valid
                    If Me.Reserved.IsValid Then
                        iValid = Me.FindDataInfo(Me.Reserved.VaildDataList, 2, 2)
                    End If

                    If iValid <> -1 Then
                        'Get data.
                        With Me.Reserved.VaildDataList(iValid)
                            Return Me.GetMemBankHexData(Me.Reserved, 2, 2)
                        End With

                    ElseIf Me.AccessPasswordIsLocked Then
                        Return Gen2.LOCKED_PASSWORD
                    End If
                End If

                Return Nothing
            End Get
        End Property

    End Class

#End Region

#Region "Gen2 Tag"

    ''' <summary>
    ''' One inventoried tag: its EPC, the parsed TID when available, and the four bank images.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("{ToString("", "")}")> _
    Public Class Gen2Tag

        Public ReadOnly EPC As EPCInfo
        Public ReadOnly TIDInfo As TIDInfo
        Public ReadOnly MemBanks As MemBankRanges

        ''' <summary>
        ''' TIDInfo is parsed from the TID bank bytes only when that bank is valid; otherwise it
        ''' stays Nothing and TIDHex returns Nothing. A null oMemBanks throws when its TID field is
        ''' read.
        ''' </summary>
        Sub New(ByVal oEPC As EPCInfo, ByVal oMemBanks As MemBankRanges)

            Me.EPC = oEPC

            Me.MemBanks = oMemBanks

            With oMemBanks.TID
                If .IsValid Then
                    Me.TIDInfo = New TIDInfo(.BankDatas)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Hex-string form; the text is turned into bytes by modByte.HexToBytes before EPC parsing.
        ''' </summary>
        Sub New(ByVal szEPC As String, ByVal oMemBanks As MemBankRanges)
            Me.New(New EPCInfo(szEPC), oMemBanks)
        End Sub

        Sub New(ByVal bEPCs() As Byte, ByVal oMemBanks As MemBankRanges)

            Me.New(New EPCInfo(bEPCs), oMemBanks)
        End Sub

        ''' <summary>
        ''' True unless some valid bank fails IsValidInRange over its whole First..Last span;
        ''' invalid banks are skipped, and the loop stops at the first failure.
        ''' </summary>
        Public ReadOnly Property IsContiguousVaildMemory() As Boolean
            Get
                Dim bIsValid As Boolean
                With Me.MemBanks
                    'Init flag.
                    bIsValid = True

                    ' Iterates the array in Reserved, EPC, TID, User order.
                    For Each oMemInfo As MemBankRange In Me.MemBanks.MemBanks
                        With oMemInfo

                            'Check continguous valid memory banks.
                            If bIsValid Then
                                If .IsValid Then
                                    bIsValid = .IsValidInRange
                                    If Not bIsValid Then Exit For
                                End If
                            End If

                        End With
                    Next
                End With

                Return bIsValid
            End Get
        End Property

        ''' <summary>
        ''' The raw hex of all EPC bytes including the PC, not the parsed EPC field.
        ''' </summary>
        Public ReadOnly Property EPCHex() As String
            Get
                Dim szEPC As String = Nothing
                If Me.EPC IsNot Nothing Then
                    szEPC = Me.EPC.QueryEPC
                End If
                Return szEPC
            End Get
        End Property

        Public ReadOnly Property TIDHex() As String
            Get
                Dim szTID As String = Nothing
                If Me.TIDInfo IsNot Nothing Then
                    szTID = Me.TIDInfo.TID
                End If
                Return szTID
            End Get
        End Property

        ''' <summary>
        ''' The EPC first (or "&lt;Empty&gt;"), then the TID fields and the bank fields, each only
        ''' when present.
        ''' </summary>
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            Dim oBuilder As New TextRecordBuilder(szDelimiter)

            oBuilder.AppendNewField("EPC: ")
            If EPC IsNot Nothing Then
                oBuilder.Append(EPC)
            Else
                oBuilder.Append("<Empty>")
            End If

            If Me.TIDInfo IsNot Nothing Then
                oBuilder.AppendNewField(Me.TIDInfo.ToString(szDelimiter))
            End If

            If Me.MemBanks IsNot Nothing Then
                oBuilder.AppendNewField(Me.MemBanks.ToString(szDelimiter))
            End If

            Return oBuilder.ToString()
        End Function

        Public Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

    End Class

    ''' <summary>
    ''' Parses the bytes read from the EPC bank: PC word, optional XPC words, then the EPC. QueryEPC
    ''' always keeps the raw hex, while the parsed fields are filled only when the byte count agrees
    ''' with the PC.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("EPC: {QueryEPC}")> _
    Public Class EPCInfo
        ''' <summary>
        ''' Hex of every input byte, set even when parsing fails.
        ''' </summary>
        Public ReadOnly QueryEPC As String
        ''' <summary>
        ''' The rebuilt PC hex followed by the EPC bytes; Nothing when parsing fails.
        ''' </summary>
        Public ReadOnly EPC As String
        ''' <summary>
        ''' The XPC words in hex; Nothing when the PC has no XPC bit set.
        ''' </summary>
        Public ReadOnly XPC As String
        Public ReadOnly UMI As Boolean
        Public ReadOnly IsGS1EPCglobalApplication As Boolean
        ''' <summary>
        ''' Byte 1 of the input when the low PC bit is clear, 0 when it is set, and -1 when parsing
        ''' fails.
        ''' </summary>
        Public ReadOnly AFI As Integer
        Public ReadOnly IsBatteryAssisted As Boolean


        ''' <summary>
        ''' Implicit conversion to text gives QueryEPC, and Nothing for a null EPCInfo.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal oEPCInfo As EPCInfo) As String
            Return EPCInfo.GetQueryEPCHex(oEPCInfo)
        End Operator

        ''' <summary>
        ''' A null string gives Nothing rather than an object with every field empty.
        ''' </summary>
        Public Shared Narrowing Operator CType(ByVal szEPC As String) As EPCInfo
            Dim oEPCInfo As EPCInfo = Nothing
            If szEPC IsNot Nothing Then
                oEPCInfo = New EPCInfo(szEPC)
            End If
            Return oEPCInfo
        End Operator

        ''' <summary>
        ''' A null array gives Nothing; an empty array still builds an object with QueryEPC set to
        ''' an empty string and every parsed field in the invalid state.
        ''' </summary>
        Public Shared Narrowing Operator CType(ByVal bEPCs() As Byte) As EPCInfo
            Dim oEPCInfo As EPCInfo = Nothing
            If bEPCs IsNot Nothing Then
                oEPCInfo = New EPCInfo(bEPCs)
            End If
            Return oEPCInfo
        End Operator

        Private Shared Function GetQueryEPCHex(ByVal oEPCInfo As EPCInfo) As String
            Dim szEPC As String = Nothing
            If oEPCInfo IsNot Nothing Then
                szEPC = oEPCInfo.QueryEPC
            End If
            Return szEPC
        End Function

        ''' <summary>
        ''' VB's &amp; treats a Nothing string as empty, so a null EPCInfo adds nothing to the text.
        ''' </summary>
        Public Shared Operator &(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
            Return szText & EPCInfo.GetQueryEPCHex(oEPCInfo)
        End Operator

        Public Shared Operator &(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
            Return EPCInfo.GetQueryEPCHex(oEPCInfo) & szText
        End Operator

        ''' <summary>
        ''' + behaves exactly like &amp; here, so the text is concatenated and numeric addition is
        ''' never attempted.
        ''' </summary>
        Public Shared Operator +(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
            Return szText & EPCInfo.GetQueryEPCHex(oEPCInfo)
        End Operator

        Public Shared Operator +(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
            Return EPCInfo.GetQueryEPCHex(oEPCInfo) & szText
        End Operator

        Sub New(ByVal szEPC As String)
            Me.New(modByte.HexToBytes(szEPC))
        End Sub

        ''' <summary>
        ''' Parses the PC word and splits off XPC and EPC; any exception inside the Try, such as an
        ''' index past a short array, leaves the object in the invalid state.
        ''' </summary>
        Sub New(ByVal bEPCs() As Byte)
            Dim bValid As Boolean = False
            Dim iBitLenth As Integer
            Dim iByteWordLength As Integer = 0

            'Query epc.
            If bEPCs IsNot Nothing Then
                Me.QueryEPC = System.BitConverter.ToString(bEPCs).Replace("-", "")
            Else
                Me.QueryEPC = Nothing
            End If

            'Get Data.
            Dim szXPC As String = Nothing
            Dim szEPC As String = Nothing
            Dim bUMI As Boolean
            Dim bIsGS1EPCglobalApplication As Boolean
            Dim iAFI As Integer
            Dim bIsBatteryAssisted As Boolean

            Try
                Dim iTotalBytes As Integer

                'Need to length > 1
                If bEPCs IsNot Nothing Then
                    iTotalBytes = bEPCs.Length
                    ' Under two bytes there is no PC word, so the input stays invalid.
                    If iTotalBytes >= 2 Then

                        'XPC, PC 高位字組
                        iByteWordLength = (bEPCs(0) And &HF8) >> 3

                        'PC 第一字所代表的位址
                        iBitLenth = iByteWordLength << 1

                        'check EPC Bytes length
                        If (2 + iBitLenth) = iTotalBytes Then
                            ' The five high bits of byte 0 count 16-bit words after the PC, and
                            ' iBitLenth holds that count in bytes; the array must be exactly 2
                            ' plus that many bytes. Example: byte 0 = &H30 gives 6 words and 12
                            ' bytes, so only a 14-byte array is accepted.
                            bValid = True
                        End If
                    End If
                End If

                If bValid Then
                    Dim szPC As String
                    Dim iValue As Integer = bEPCs(0)
                    Dim iXPCBytes As Integer = 0

                    'UMI, 標記碼使用者記憶體是否存在
                    If (iValue And &H4) <> 0 Then
                        ' Bit &H4 of byte 0 sets UMI.
                        bUMI = True
                    End If

                    'XI, 準備 XPC 資訊
                    If (iValue And &H2) <> 0 Then
                        ' Bit &H2 means one XPC word follows the PC; if the top bit of byte 2 is
                        ' also set, a second word follows. With fewer than 4 bytes the reads of
                        ' bytes 2 and 3 throw, and the catch marks the input invalid.
                        iXPCBytes += 1

                        ' check extend
                        If (bEPCs(2) And &H80) <> 0 Then

                            'need more Next byte.
                            iXPCBytes += 1
                        End If

                        ' check battery assited
                        If (bEPCs(3) And &H80) <> 0 Then
                            ' The top bit of byte 3 sets IsBatteryAssisted; it is read only when
                            ' the XPC bit is set.
                            bIsBatteryAssisted = True
                        End If
                    End If

                    'ISO, 可依EPC-96國際標準 1自訂 NSI
                    If (iValue And &H1) <> 0 Then
                        ' Bit &H1 set gives IsGS1EPCglobalApplication True and leaves AFI at 0;
                        ' clear gives AFI from byte 1.
                        bIsGS1EPCglobalApplication = True
                    Else

                        'AFI, 應用種類標識
                        iAFI = bEPCs(1)
                    End If

                    'EPC 實際字數，所有字數(byte)扣除XPC所佔的 16bit word
                    iByteWordLength = iByteWordLength - iXPCBytes

                    'init value, 
                    iValue = (((iByteWordLength << 3) Or (iValue And &H7)) And &HFF)


                    'shift 8 and add byte 2.
                    iValue = (iValue << 8) Or bEPCs(1)
                    ' The PC is rebuilt with the XPC words taken out of the word count, keeping
                    ' the low three bits of byte 0 and all of byte 1. Example: byte 0 = &H32 (6
                    ' words, XPC bit set) with one XPC word gives (5 << 3) Or 2 = &H2A, so with
                    ' byte 1 = &H00 the PC text is "2A00".
                    szPC = iValue.ToString("X").PadLeft(4, "0"c)

                    'set calc length.
                    If iXPCBytes > 0 Then

                        'conv to bytes unit.
                        iXPCBytes <<= 1

                        'substrct actual EPC count. 
                        iBitLenth = iBitLenth - iXPCBytes

                        'Get XPC hex string.
                        szXPC = System.BitConverter.ToString(bEPCs, 2, iXPCBytes).Replace("-", "")
                    End If

                    'add start EPC hex string.
                    szEPC = szPC

                    'append EPC string.
                    If (2 + iXPCBytes) < bEPCs.Length Then
                        ' The EPC bytes start after the PC and XPC. Continuing the &H32 example:
                        ' the XPC is bytes 2 and 3, iBitLenth drops from 12 to 10, and the EPC is
                        ' bytes 4 to 13. When no bytes remain after the XPC, EPC is just the PC
                        ' text.
                        If (2 + iXPCBytes + iBitLenth) <= bEPCs.Length Then
                            szEPC &= System.BitConverter.ToString(bEPCs, 2 + iXPCBytes, iBitLenth).Replace("-", "")
                        End If
                    End If
                End If

            Catch ex As System.Exception

                'init.
                bValid = False
            End Try

            'check valid.
            If bValid = False Then
                ' Invalid input clears every parsed field; AFI gets -1 so it can be told apart
                ' from a valid 0.
                szXPC = Nothing
                szEPC = Nothing
                bUMI = False
                bIsGS1EPCglobalApplication = False
                bIsBatteryAssisted = False
                iAFI = -1
            End If

            Me.XPC = szXPC
            Me.EPC = szEPC
            Me.UMI = bUMI
            Me.IsGS1EPCglobalApplication = bIsGS1EPCglobalApplication
            Me.AFI = iAFI
            Me.IsBatteryAssisted = bIsBatteryAssisted
        End Sub

        ''' <summary>
        ''' ToString gives the raw QueryEPC, the same text as the conversion and concatenation
        ''' operators.
        ''' </summary>
        Overrides Function ToString() As String
            Return Me.QueryEPC
        End Function

    End Class

    ''' <summary>
    ''' 標籤識別資訊
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Model: {ModelName}, TID: {TID}, S/N: {SerialNumber}")> _
    Public Class TIDInfo

#Region "Constants"

        ''' <summary>
        ''' Full designer names used in the lookup tables and as the targets of the short-alias
        ''' mapping in the Find-by-name methods.
        ''' </summary>
        Private Const DesignerAlien As String = "Alien Technology"
        Private Const DesignerNXP As String = "NXP Semiconductors"

#End Region

#Region "Public Definevations"

        ''' <summary>
        ''' 標籤種類
        ''' </summary>
        Public Enum ClassIDConstants As Integer
            ''' <summary>
            ''' APACS (ISO/IEC 7816-6)
            ''' </summary>
            <Description("APACS (ISO/IEC 7816-6)")> _
            ISO_IEC_7816_6 = &HE0
            ''' <summary>
            ''' UHF Class 1 Gen 2
            ''' </summary>
            <Description("UHF Class 1 Gen 2")> _
            UHFC1G2 = &HE2
        End Enum

        ''' <summary>
        ''' Pairs a numeric manufacturer code with a name for the APACS lookup table.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Private Class ManufacturerInfo
            ''' <summary>
            ''' 組織代碼
            ''' </summary>
            Public ReadOnly ManufacturerID As Integer
            ''' <summary>
            ''' 供應商公司名稱
            ''' </summary>
            Public ReadOnly Manufacturer As String

            Public Sub New(ByVal iManufacturerID As Integer, _
                ByVal szManufacturer As String)

                Me.ManufacturerID = iManufacturerID
                Me.Manufacturer = szManufacturer
            End Sub

        End Class

        ''' <summary>
        ''' 型號資訊
        ''' </summary>
        ''' <remarks></remarks>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
        Public Class ModelNumberInfo

            ''' <summary>
            ''' 型號編碼
            ''' </summary>
            Public ReadOnly ModelNumber As Integer
            ''' <summary>
            ''' 型號名稱
            ''' </summary>
            Public ReadOnly Product As String

            ''' <summary>
            ''' Model numbers are compared by value in DesignerInfo.Find and Add; the product name
            ''' is matched ignoring case.
            ''' </summary>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String)
                Me.ModelNumber = iModelNumber
                Me.Product = szProduct
            End Sub

        End Class

        ''' <summary>
        ''' 序號資訊
        ''' </summary>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("Offset: {Offset}, Length: {Length}")> _
        Public Class SerialNumberInfo
            ''' <summary>
            ''' 序號起始位置 (Word)
            ''' </summary>
            Public ReadOnly Offset As Integer
            ''' <summary>
            ''' 序號長度 (Word)
            ''' </summary>
            Public ReadOnly Length As Integer

            ''' <summary>
            ''' Offset and length in 16-bit words, counted from the start of the TID bank.
            ''' </summary>
            Public Sub New(ByVal iWordOffset As Integer, ByVal iWordLength As Integer)

                Me.Offset = iWordOffset
                Me.Length = iWordLength
            End Sub

            ''' <summary>
            ''' 序號起始位置
            ''' </summary>
            ReadOnly Property ByteOffset() As Integer
                Get
                    ' Word 2 is byte 2 << 1 = 4; TIDInfo passes this to BitConverter as the start
                    ' index.
                    Return Me.Offset << 1
                End Get
            End Property

            ''' <summary>
            ''' 序號長度
            ''' </summary>
            ReadOnly Property ByteLength() As Integer
                Get
                    ' A 4-word serial is 8 bytes, the count TIDInfo passes to BitConverter.
                    Return Me.Length << 1
                End Get
            End Property

        End Class

        ''' <summary>
        ''' 型號資訊
        ''' </summary>
        ''' <remarks></remarks>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
        Public Class ModelNumberWithSerialNumberInfo
            Inherits ModelNumberInfo
            ''' <summary>
            ''' 序號資訊
            ''' </summary>
            Public ReadOnly SerialNumber As SerialNumberInfo

            ''' <summary>
            ''' A model entry that also says where in the TID bytes the serial number lies; TIDInfo
            ''' reads it only for tags without XTID.
            ''' </summary>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal oSerialNumber As SerialNumberInfo)

                MyBase.New(iModelNumber, szProduct)
                Me.SerialNumber = oSerialNumber
            End Sub

            ''' <summary>
            ''' Word-based shortcut: offset 2 and length 4 words mean bytes 4 to 11.
            ''' </summary>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String, _
                ByVal iSNWordOffset As Integer, ByVal iSNWordLength As Integer)

                Me.New(iModelNumber, szProduct, New SerialNumberInfo(iSNWordOffset, iSNWordLength))
            End Sub

        End Class

        ''' <summary>
        ''' 設計商資訊
        ''' </summary>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("MDID: {MDID}, Designer: {Designer}, Model Count: {ModelNumberCount}")> _
        Public Class DesignerInfo

            ''' <summary>
            ''' 設計商回覆的識別號
            ''' </summary>
            Public ReadOnly MDID As Integer
            ''' <summary>
            ''' 設計商名稱
            ''' </summary>
            Public ReadOnly Designer As String
            ''' <summary>
            ''' 型號列表
            ''' </summary>
            Public ReadOnly ModelNumbers As List(Of ModelNumberInfo)

            ''' <summary>
            ''' The model list is created before the ParamArray is added, so each Add call has a
            ''' list to work on; duplicates by model number collapse to the last one given.
            ''' </summary>
            Public Sub New(ByVal iMDID As Integer, ByVal szDesigner As String, _
                ByVal ParamArray oModelNumbers() As ModelNumberInfo)

                Me.MDID = iMDID
                Me.Designer = szDesigner

                Me.ModelNumbers = New List(Of ModelNumberInfo)

                Me.Add(oModelNumbers)
            End Sub

            ''' <summary>
            ''' Linear search by model number; the loop variable is reset to Nothing on every miss,
            ''' so Nothing is returned when no entry matches.
            ''' </summary>
            Public Function Find(ByVal iModelNumber As Integer) As ModelNumberInfo

                With Me
                    Dim oModelInfo As ModelNumberInfo = Nothing
                    For Each oModelInfo In .ModelNumbers
                        If oModelInfo.ModelNumber = iModelNumber Then
                            Exit For
                        End If
                        oModelInfo = Nothing
                    Next
                    Return oModelInfo
                End With
            End Function

            Public Function Find(ByVal szProduct As String) As ModelNumberInfo

                With Me
                    Dim oModelInfo As ModelNumberInfo = Nothing

                    For Each oModelInfo In .ModelNumbers
                        ' String.Compare with True ignores case, so any casing of a product name
                        ' matches; the first matching model wins when several numbers share a
                        ' name.
                        If String.Compare(oModelInfo.Product, szProduct, True) = 0 Then
                            Exit For
                        End If
                        oModelInfo = Nothing
                    Next
                    Return oModelInfo
                End With
            End Function

            ''' <summary>
            ''' Matches by model number only; the product name of the argument is ignored.
            ''' </summary>
            Public Function Find(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
                Dim oModelInfo As ModelNumberInfo = Nothing

                If oModelNumber IsNot Nothing Then
                    With oModelNumber
                        oModelInfo = Me.Find(.ModelNumber)
                    End With
                End If

                Return oModelInfo
            End Function

            ''' <summary>
            ''' Replace-or-append: an entry with the same model number is removed, then the new one
            ''' is appended at the end, so list order follows the most recent Add. Returns the
            ''' argument itself.
            ''' </summary>
            Public Overloads Function Add(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo

                With Me
                    Dim oModelNumberInfo As ModelNumberInfo = .Find(oModelNumber)
                    If oModelNumberInfo IsNot Nothing Then
                        .ModelNumbers.Remove(oModelNumberInfo)
                    End If

                    oModelNumberInfo = oModelNumber
                    .ModelNumbers.Add(oModelNumberInfo)

                    Return oModelNumberInfo
                End With
            End Function

            ''' <summary>
            ''' Creates a plain model entry without serial-number information.
            ''' </summary>
            Public Overloads Function Add(ByVal iModelNumber As Integer, ByVal szProduct As String) As ModelNumberInfo
                Return Me.Add(New ModelNumberInfo(iModelNumber, szProduct))
            End Function

            ''' <summary>
            ''' Creates a model entry that carries a serial-number location in words.
            ''' </summary>
            Public Overloads Function Add(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal iSNWordOffset As Integer, ByVal iSNWordLength As Integer) As ModelNumberInfo
                Return Me.Add(New ModelNumberWithSerialNumberInfo(iModelNumber, szProduct, iSNWordOffset, iSNWordLength))
            End Function

            ''' <summary>
            ''' Null or empty arrays add nothing; each element goes through the replacing Add.
            ''' </summary>
            Public Overloads Sub Add(ByVal ParamArray oModelNumbers() As ModelNumberInfo)
                If oModelNumbers IsNot Nothing Then
                    If oModelNumbers.Length > 0 Then
                        For Each oInfo As ModelNumberInfo In oModelNumbers
                            Me.Add(oInfo)
                        Next
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Includes entries added after construction, since it counts the live list.
            ''' </summary>
            ReadOnly Property ModelNumberCount() As Integer
                Get
                    Return Me.ModelNumbers.Count
                End Get
            End Property

        End Class

#End Region

#Region "APACS Manufacturers & Designers"

        ''' <summary>
        ''' Manufacturer codes for the ISO/IEC 7816-6 TID class, with the same replace-by-number Add
        ''' rule as DesignerInfo.
        ''' </summary>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("Count: {Count}")> _
        Private Class APACSManufacturerInfoList
            Inherits List(Of ManufacturerInfo)

            ''' <summary>
            ''' Code -1 matches the -1 that TIDInfo leaves in ManufacturerID for non-7816 tags, so
            ''' Manufacturer then returns this entry's name.
            ''' </summary>
            Public Shared ReadOnly UnknownManufacturer As New ManufacturerInfo(-1, "Unkonwn")

            ''' <summary>
            ''' Entries go one by one through the replacing Add, so a repeated code would keep only
            ''' the last name given for it.
            ''' </summary>
            Public Sub New()
                MyBase.New()

                With Me

                    'Init unkonwn designer.
                    .Add(UnknownManufacturer)

                    .Add(1, "Motorola")
                    .Add(2, "STMicroelectronics SA")
                    .Add(3, "Hitachi, Ltd")
                    .Add(4, DesignerNXP)
                    .Add(5, "Infineon Technologies AG")
                    .Add(6, "Cylink")
                    .Add(7, "Texas Instrument")
                    .Add(8, "Fujitsu Limited")
                    .Add(9, "Matsushita Electronics Corporation, Semiconductor Company")
                    .Add(10, "NEC")
                    .Add(11, "Oki Electric Industry Co. Ltd")
                    .Add(12, "Toshiba Corp.")
                    .Add(13, "Mitsubishi Electric Corp.")
                    .Add(14, "Samsung Electronics Co. Ltd")
                    .Add(15, "Hynix")
                    .Add(16, "LG-Semiconductors Co. Ltd")
                    .Add(17, "Emosyn-EM Microelectronics")
                    .Add(18, "INSIDE Technology")
                    .Add(19, "ORGA Kartensysteme GmbH")
                    .Add(20, "SHARP Corporation")
                    .Add(21, "ATMEL")
                    .Add(22, "EM Microelectronic-Marin SA")
                    .Add(23, "SMARTRAC TECHNOLOGY GmbH")
                    .Add(24, "ZMD AG")
                    .Add(25, "XICOR, Inc.")
                    .Add(26, "Sony Corporation")
                    .Add(27, "Malaysia Microelectronic Solutions Sdn. Bhd")
                    .Add(28, "Emosyn")
                    .Add(29, "Shanghai Fudan Microelectronics Co. Ltd.")
                    .Add(30, "Magellan Technology Pty Limited")
                    .Add(31, "Melexis NV BO")
                    .Add(32, "Renesas Technology Corp.")
                    .Add(33, "TAGSYS")
                    .Add(34, "Transcore")
                    .Add(35, "Shanghai belling corp., ltd.")
                    .Add(36, "Masktech Germany Gmbh")
                    .Add(37, "Innovision Research and Technology Plc")
                    .Add(38, "Hitachi ULSI Systems Co., Ltd.")
                    .Add(39, "Yubico AB")
                    .Add(40, "Ricoh")
                    .Add(41, "ASK")
                    .Add(42, "Unicore Microsystems, LLC")
                    .Add(43, "Dallas Semiconductor/Maxim")
                    .Add(44, "Impinj, Inc.")
                    .Add(45, "RightPlug Alliance")
                    .Add(46, "Broadcom Corporation")
                    .Add(47, "MStar Semiconductor, Inc")
                    .Add(48, "BeeDar Technology Inc.")
                    .Add(49, "RFIDsec")
                    .Add(50, "Schweizer Electronic AG")
                    .Add(51, "AMIC Technology Corp")
                    .Add(52, "Mikron JSC")
                    .Add(53, "Fraunhofer Institute for Photonic Microsystems")
                    .Add(54, "IDS Microchip AG")
                    .Add(55, "Kovio")
                    .Add(56, "HMT Microelectronic Ltd")
                    .Add(57, "Silicon Craft Technology")
                    .Add(58, "Advanced Film Device Inc.")
                    .Add(59, "Nitecrest Ltd")
                    .Add(60, "Verayo Inc.")
                    .Add(61, "HID Global")
                    .Add(62, "Productivity Engineering Gmbh")
                    .Add(63, "Austriamicrosystems AG (reserved)")
                    .Add(64, "Gemalto SA")
                    .Add(65, "Renesas Electronics Corporation")
                    .Add(66, "3Alogics Inc")
                    .Add(67, "Top TroniQ Asia Limited")
                    .Add(68, "Gentag Inc (USA)")
                    .Add(69, "Invengo Information Technology Co.Ltd")
                    .Add(70, "Guangzhou Sysur Microelectronics, Inc")
                    .Add(71, "CEITEC S.A.")
                    .Add(72, "Shanghai Quanray Electronics Co. Ltd.")
                    .Add(73, "MediaTek Inc")
                    .Add(74, "Angstrem PJSC")
                    .Add(75, "Celisic Semiconductor (Hong Kong) Limited")
                    .Add(76, "LEGIC Identsystems AG")
                    .Add(77, "Balluff GmbH")
                    .Add(78, "Oberthur Technologies")
                    .Add(79, "Silterra Malaysia Sdn. Bhd.")
                    .Add(80, "DELTA Danish Electronics, Light & Acoustics")
                    .Add(81, "Giesecke & Devrient GmbH")
                    .Add(82, "Shenzhen China Vision Microelectronics Co., Ltd.")
                    .Add(83, "Shanghai Feiju Microelectronics Co. Ltd.")
                    .Add(84, "Intel Corporation")
                    .Add(85, "Microsensys GmbH")
                    .Add(86, "Sonix Technology Co., Ltd.")
                    .Add(87, "Qualcomm Technologies Inc")
                    .Add(88, "Realtek Semiconductor Corp")
                    .Add(89, "Freevision Technologies Co. Ltd")
                    .Add(90, "Giantec Semiconductor Inc.")
                    .Add(91, "JSC Angstrem-T")
                    .Add(92, "STARCHIP")
                    .Add(93, "SPIRTECH")
                    .Add(94, "GANTNER Electronic GmbH")
                    .Add(95, "Nordic Semiconductor")
                    .Add(96, "Verisiti Inc")
                    .Add(97, "Wearlinks Technology Inc.")
                    .Add(98, "Userstar Information Systems Co., Ltd")
                    .Add(99, "Pragmatic Printing Ltd.")
                    .Add(100, "Association of the Laboratory of Integral Technological Systems -LSI-TEC")
                    .Add(101, "Tendyron Corporation")
                    .Add(102, "MUTO Smart Co., Ltd.")
                    .Add(103, "ON Semiconductor")
                    .Add(104, "TÜBİTAK BİLGEM")
                    .Add(105, "Huada Semiconductor Co., Ltd")
                    .Add(106, "SEVENEY")
                    .Add(107, "ISSM")
                    .Add(108, "Wisesec Ltd")
                    ' Codes here are added out of numeric order; Find is a linear search, so order
                    ' does not affect lookups.
                    .Add(126, "Holtek")
                    .Add(125, "TELRIVIA Vicinity")
                    .Add(124, "DB HiTek Co Ltd")

                End With
            End Sub

            ''' <summary>
            ''' Starts from the built-in table; extra entries with an existing code replace the
            ''' built-in one.
            ''' </summary>
            Public Sub New(ByVal ParamArray oManufacturers() As ManufacturerInfo)
                Me.New()

                Me.Add(oManufacturers)
            End Sub

            ''' <summary>
            ''' Find by manufacturer ID
            ''' </summary>
            ''' <param name="iManufacturerID"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal iManufacturerID As Integer) As ManufacturerInfo

                Dim oInfo As ManufacturerInfo = Nothing

                ' For Each assigns each element to oInfo; a miss resets it, so Nothing is returned
                ' after the last element.
                For Each oInfo In Me
                    If oInfo.ManufacturerID = iManufacturerID Then
                        Exit For
                    End If
                    oInfo = Nothing
                Next

                Return oInfo
            End Function

            ''' <summary>
            ''' Find By designer name.
            ''' </summary>
            ''' <param name="szManufacturer">供應商官方完整名稱</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal szManufacturer As String) As ManufacturerInfo

                Dim oInfo As ManufacturerInfo = Nothing

                If szManufacturer IsNot Nothing Then

                    'Office name
                    Select Case szManufacturer.ToUpper
                        ' Two upper-cased short aliases are mapped to the private full-name
                        ' constants before the case-insensitive comparison; any other text is
                        ' compared as given.
                        Case "ALIEN"
                            szManufacturer = DesignerAlien
                        Case "NXP"
                            szManufacturer = DesignerNXP
                    End Select

                    For Each oInfo In Me
                        If String.Compare(oInfo.Manufacturer, szManufacturer, True) = 0 Then
                            Exit For
                        End If
                        oInfo = Nothing
                    Next

                End If

                Return oInfo
            End Function

            ''' <summary>
            ''' Find By designer info.
            ''' </summary>
            ''' <param name="oManufacturerInfo">供應商公司名稱</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
                ' Matches by code only; the name of the argument is ignored.
                Dim oInfo As ManufacturerInfo = Nothing

                If oManufacturerInfo IsNot Nothing Then
                    With oManufacturerInfo
                        oInfo = Me.Find(.ManufacturerID)
                    End With
                End If

                Return oInfo
            End Function

            ''' <summary>
            ''' Find and Remove drop the old entry with that code; MyBase.Add then appends through
            ''' List.Add, since Me.Add with this argument type would call this method again.
            ''' </summary>
            Overloads Function Add(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo

                With Me
                    Dim oInfo As ManufacturerInfo = .Find(oManufacturerInfo)
                    If oInfo IsNot Nothing Then
                        .Remove(oInfo)
                    End If

                    oInfo = oManufacturerInfo
                    MyBase.Add(oInfo)

                    Return oInfo
                End With
            End Function

            ''' <summary>
            ''' Wraps the pair in a new ManufacturerInfo and goes through the replacing Add.
            ''' </summary>
            Overloads Function Add(ByVal iManufacturerID As Integer, ByVal szManufacturer As String) As ManufacturerInfo
                Return Me.Add(New ManufacturerInfo(iManufacturerID, szManufacturer))
            End Function

            ''' <summary>
            ''' Null or empty arrays add nothing.
            ''' </summary>
            Overloads Sub Add(ByVal ParamArray oManufacturerInfos() As ManufacturerInfo)

                If oManufacturerInfos IsNot Nothing Then
                    If oManufacturerInfos.Length > 0 Then
                        For Each oInfo As ManufacturerInfo In oManufacturerInfos
                            Me.Add(oInfo)
                        Next
                    End If
                End If
            End Sub

        End Class

        ''' <summary>
        ''' 設計商列表
        ''' </summary>
        ''' <remarks></remarks>
        <DebuggerNonUserCode()> _
        <DebuggerDisplay("Count: {Count}")> _
        Public Class DesignerInfoList
            Inherits List(Of DesignerInfo)

            ''' <summary>
            ''' Shared fallback designer with MDID -1 and one model numbered -1; every
            ''' DesignerInfoList holds this same instance as its first entry.
            ''' </summary>
            Public Shared ReadOnly UnknownDesigner As New _
                DesignerInfo(-1, "Unkonwn", New ModelNumberInfo() {New ModelNumberInfo(-1, "Unkonwn")})

            ''' <summary>
            ''' The fallback model, so ModelName can return a name when the MDID is not in the
            ''' table.
            ''' </summary>
            Public Shared ReadOnly Property UnknownModelNumber() As ModelNumberInfo
                Get
                    Return UnknownDesigner.ModelNumbers(0)
                End Get
            End Property

            ''' <summary>
            ''' Builds the table; each Add(mdid, name) returns the new designer so its models can be
            ''' added to it right away.
            ''' </summary>
            Public Sub New()
                MyBase.New()

                With Me
                    'Init unkonwn designer.
                    .Add(UnknownDesigner)

                    Dim oDesigner As DesignerInfo
                    Dim i As Integer

                    ' Designer entries are replaced by MDID just as models are replaced by number.
                    oDesigner = .Add(1, "Impinj")
                    oDesigner.Add(368, "Monza R6-P")
                    oDesigner.Add(369, "Monza S6-C")
                    oDesigner.Add(352, "Monza R6")
                    oDesigner.Add(304, "Monza 5")
                    oDesigner.Add(256, "Monza 4D")
                    oDesigner.Add(268, "Monza 4E")
                    oDesigner.Add(261, "Monza 4QT")
                    oDesigner.Add(320, "Monza X-2K Dura")
                    oDesigner.Add(336, "Monza X-8K Dura")
                    oDesigner.Add(147, "Monza 3")
                    oDesigner.Add(113, "Monza 2")
                    ' Clearing the local between blocks keeps a later block from adding models to
                    ' the previous designer.
                    oDesigner = Nothing

                    oDesigner = .Add(2, "Texas Instruments")
                    oDesigner = Nothing

                    oDesigner = .Add(3, DesignerAlien)
                    oDesigner.Add(1041, "Higgs-2")
                    ' This model carries a serial-number location: BitsToWords(32) = 2 and
                    ' BitsToWords(64) = 4, so the serial is read as 8 bytes starting at byte 4.
                    oDesigner.Add(1042, "Higgs-3", BitsToWords(32), BitsToWords(64))
                    oDesigner.Add(1044, "Higgs-4")
                    oDesigner.Add(2065, "Higgs-EC")
                    oDesigner = Nothing

                    oDesigner = .Add(4, "Intelleflex")
                    oDesigner = Nothing

                    oDesigner = .Add(5, "Atmel")
                    oDesigner = Nothing

                    oDesigner = .Add(6, DesignerNXP)
                    oDesigner.Add(1, "UCODE 2 G2")
                    oDesigner.Add(2, "UCODE 2 G2X")
                    oDesigner.Add(3, "UCODE 2 G2XM")
                    oDesigner.Add(4, "UCODE 2 G2XL")
                    ' The same product name under several numbers gives several entries, because
                    ' only numbers are compared when adding.
                    oDesigner.Add(2054, "UCODE 2 G2iL")
                    oDesigner.Add(2310, "UCODE 2 G2iL")
                    oDesigner.Add(2822, "UCODE 2 G2iL")
                    oDesigner.Add(2055, "UCODE 2 G2iL+")
                    oDesigner.Add(2311, "UCODE 2 G2iL+")
                    oDesigner.Add(2823, "UCODE 2 G2iL+")
                    oDesigner.Add(2058, "UCODE 2 G2iM")
                    oDesigner.Add(2059, "UCODE 2 G2iM+")
                    oDesigner.Add(2064, "UCODE 7")
                    oDesigner.Add(2192, "UCODE 7 (V1)")
                    oDesigner.Add(2065, "UCODE 7m")
                    oDesigner.Add(2061, "UCODE I2C(SL3S4011)")
                    oDesigner.Add(2189, "UCODE I2C(SL3S4021)")
                    oDesigner.Add(2194, "UCODE DNA")
                    oDesigner.Add(2196, "UCODE 8")
                    oDesigner.Add(2452, "UCODE 8m")
                    oDesigner.Add(3346, "UCODE 7xm-1k")
                    oDesigner.Add(3858, "UCODE 7xm-2k")
                    oDesigner.Add(3474, "UCODE UCODE 7xm+")

                    oDesigner = Nothing

                    oDesigner = .Add(7, "ST Microelectronics")
                    oDesigner = Nothing

                    oDesigner = .Add(8, "EP Microelectronics")
                    oDesigner = Nothing

                    oDesigner = .Add(9, "Motorola (formerly Symbol Technologies)")
                    oDesigner = Nothing

                    oDesigner = .Add(10, "Sentech Snd Bhd")
                    oDesigner = Nothing

                    oDesigner = .Add(11, "EM Microelectronics")
                    oDesigner.Add(1, "EM4324")
                    oDesigner.Add(2, "EM4324 (Tamper Detection)")
                    oDesigner.Add(&H44, "EM4325")
                    oDesigner.Add(&H45, "EM4325")
                    oDesigner.Add(&H46, "EM4325")
                    oDesigner.Add(&H47, "EM4325")
                    oDesigner.Add(&HA0, "EM4423")
                    oDesigner.Add(&HA1, "EM4423 (Large EPC Memory)")
                    oDesigner.Add(&HC0, "EM4126")
                    ' Model numbers &HC1 to &HC7, named with the loop index as suffix.
                    For i = 1 To 7
                        oDesigner.Add(&HC0 + i, "EM4126-" & CStr(i))
                    Next
                    oDesigner.Add(&H80, "EM4124")
                    ' i << 3 steps by 8: &H88, &H90 and so on up to &HB8; a number already present
                    ' in this designer is replaced.
                    For i = 1 To 7
                        oDesigner.Add(&H80 + (i << 3), "EM4124-" & CStr(i))
                    Next
                    oDesigner = Nothing

                    oDesigner = .Add(12, "Renesas Technology Corp.")
                    oDesigner = Nothing

                    oDesigner = .Add(13, "Mstar")
                    oDesigner = Nothing

                    oDesigner = .Add(14, "Tyco International")
                    oDesigner = Nothing

                    oDesigner = .Add(15, "Quanray Electronics")
                    oDesigner = Nothing

                    oDesigner = .Add(16, "Fujitsu")
                    oDesigner = Nothing

                    oDesigner = .Add(17, "LSIS")
                    oDesigner = Nothing

                    oDesigner = .Add(18, "CAEN RFID srl")
                    oDesigner = Nothing

                    oDesigner = .Add(19, "Productivity Engineering Gesellschaft fuer IC Design mbH")
                    oDesigner = Nothing

                    oDesigner = .Add(20, "Federal Electric Corp")
                    oDesigner = Nothing

                    oDesigner = .Add(21, "ON Semiconductor")
                    oDesigner = Nothing

                    oDesigner = .Add(22, "Ramtron")
                    oDesigner = Nothing

                    oDesigner = .Add(23, "Tego")
                    oDesigner = Nothing

                    oDesigner = .Add(24, "Ceitec S.A.")
                    oDesigner = Nothing

                    oDesigner = .Add(25, "CPA Wernher von Braun")
                    oDesigner = Nothing

                    oDesigner = .Add(26, "TransCore")
                    oDesigner = Nothing

                    oDesigner = .Add(27, "Nationz")
                    oDesigner = Nothing

                    oDesigner = .Add(28, "Invengo")
                    oDesigner = Nothing

                    oDesigner = .Add(29, "Kiloway")
                    oDesigner = Nothing

                    oDesigner = .Add(30, "Longjing Microelectronics Co. Ltd.")
                    oDesigner = Nothing

                    oDesigner = .Add(31, "Chipus Microelectronics")
                    oDesigner = Nothing

                    oDesigner = .Add(32, "ORIDAO")
                    oDesigner = Nothing

                    oDesigner = .Add(33, "Maintag")
                    oDesigner = Nothing

                    oDesigner = .Add(34, "Yangzhou Daoyuan Microelectronics Co. Ltd")
                    oDesigner = Nothing

                    oDesigner = .Add(35, "Gate Elektronik")
                    oDesigner = Nothing

                    oDesigner = .Add(36, "RFMicron, Inc.")
                    oDesigner = Nothing

                    oDesigner = .Add(37, "RST-Invent LLC")
                    oDesigner = Nothing

                    oDesigner = .Add(38, "Crystone Technology")
                    oDesigner = Nothing

                    oDesigner = .Add(39, "Shanghai Fudan Microelectronics Group ")
                    oDesigner = Nothing

                    oDesigner = .Add(40, "Farsens")
                    oDesigner = Nothing

                    oDesigner = .Add(41, "Giesecke & Devrient GmbH")
                    oDesigner = Nothing
                End With
            End Sub

            ''' <summary>
            ''' Built-in table plus caller entries, which replace built-in designers with the same
            ''' MDID.
            ''' </summary>
            Public Sub New(ByVal ParamArray oDesigners() As DesignerInfo)
                Me.New()

                Me.Add(oDesigners)
            End Sub

            ''' <summary>
            ''' Find By mdid
            ''' </summary>
            ''' <param name="iMDID">設計商回覆的識別號</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal iMDID As Integer) As DesignerInfo

                ' Returns Nothing when no MDID matches; -1 returns the fallback designer.
                Dim oDesigner As DesignerInfo = Nothing

                For Each oDesigner In Me
                    If oDesigner.MDID = iMDID Then
                        Exit For
                    End If
                    oDesigner = Nothing
                Next

                Return oDesigner
            End Function

            ''' <summary>
            ''' Find By designer name.
            ''' </summary>
            ''' <param name="szDesigner">設計商官方完整名稱</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal szDesigner As String) As DesignerInfo

                Dim oDesigner As DesignerInfo = Nothing

                If szDesigner IsNot Nothing Then

                    'Office name
                    Select Case szDesigner.ToUpper
                        ' Same alias mapping as in the manufacturer table.
                        Case "ALIEN"
                            szDesigner = DesignerAlien
                        Case "NXP"
                            szDesigner = DesignerNXP
                    End Select

                    For Each oDesigner In Me
                        If String.Compare(oDesigner.Designer, szDesigner, True) = 0 Then
                            Exit For
                        End If
                        oDesigner = Nothing
                    Next

                End If

                Return oDesigner
            End Function

            ''' <summary>
            ''' Find by designer info.
            ''' </summary>
            ''' <param name="oDesignerInfo"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Overloads Function Find(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
                ' Matches by MDID only; the designer name of the argument is ignored.
                Dim oDesigner As DesignerInfo = Nothing

                If oDesignerInfo IsNot Nothing Then
                    With oDesignerInfo
                        oDesigner = Me.Find(.MDID)
                    End With
                End If

                Return oDesigner
            End Function

            ''' <summary>
            ''' Replace-by-MDID then append, through List.Add to avoid calling this overload again.
            ''' </summary>
            Overloads Function Add(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo

                With Me
                    Dim oDesigner As DesignerInfo = .Find(oDesignerInfo)
                    If oDesigner IsNot Nothing Then
                        .Remove(oDesigner)
                    End If

                    oDesigner = oDesignerInfo
                    MyBase.Add(oDesigner)

                    Return oDesigner
                End With
            End Function

            ''' <summary>
            ''' Starts with an empty model list so models can be added afterwards.
            ''' </summary>
            Overloads Function Add(ByVal iMDID As Integer, ByVal szDesigner As String) As DesignerInfo
                Return Me.Add(New DesignerInfo(iMDID, szDesigner, New ModelNumberInfo() {}))
            End Function

            ''' <summary>
            ''' Null or empty arrays add nothing.
            ''' </summary>
            Overloads Sub Add(ByVal ParamArray oDesignerInfos() As DesignerInfo)

                If oDesignerInfos IsNot Nothing Then
                    If oDesignerInfos.Length > 0 Then
                        For Each oInfo As DesignerInfo In oDesignerInfos
                            Me.Add(oInfo)
                        Next
                    End If
                End If
            End Sub


        End Class

        ''' <summary>
        ''' 優先抓需要的 TID 記憶體庫屬性
        ''' </summary>
        ''' <remarks></remarks>
        <DebuggerNonUserCode()> _
        Public Class OptionalCommandsSupportedInfo
            ''' <summary>
            ''' [0~4] 5 bits
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly MaxEPCWordSize As Integer

            ''' <summary>
            ''' Bit 5
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsRecomSupport As Boolean

            ''' <summary>
            ''' Bit 6
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsAccessSupport As Boolean

            ''' <summary>
            ''' Bit 7
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsLockEachBankSupport As Boolean

            ''' <summary>
            ''' Bit 8
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsAutoUserMemoryIndicatorSupport As Boolean

            ''' <summary>
            ''' Bit 9
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsPhaseJitterModulationSupport As Boolean

            ''' <summary>
            ''' Bit 10
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsBlockEraseSupport As Boolean

            ''' <summary>
            ''' Bit 11
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsBlockWriteSupport As Boolean

            ''' <summary>
            ''' Bit 12
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsBlockPermaLockSupport As Boolean

            ''' <summary>
            ''' Unpacks a 16-bit capability word: the low 5 bits are the maximum EPC size in words,
            ''' and bits 5 to 12 are one flag each. Example: &amp;H61 gives 1 word plus Recom and
            ''' Access.
            ''' </summary>
            Sub New(ByVal iValue As Integer)
                Me.MaxEPCWordSize = iValue And &H1F
                Me.IsRecomSupport = ((iValue And &H20) <> 0)
                Me.IsAccessSupport = ((iValue And &H40) <> 0)
                Me.IsLockEachBankSupport = ((iValue And &H80) <> 0)
                Me.IsAutoUserMemoryIndicatorSupport = ((iValue And &H100) <> 0)
                Me.IsPhaseJitterModulationSupport = ((iValue And &H200) <> 0)
                Me.IsBlockEraseSupport = ((iValue And &H400) <> 0)
                Me.IsBlockWriteSupport = ((iValue And &H800) <> 0)
                Me.IsBlockPermaLockSupport = ((iValue And &H1000) <> 0)
            End Sub

            Public Overrides Function ToString() As String
                Dim oBuilder As New StringBuilder()
                Dim oOptionsBuilder As New StringBuilder()
                Dim szNewLine As String = Environment.NewLine

                'Cap
                oBuilder.Append("Max EPC Size: ")
                ' Words to bits: 1 word prints as 16 bits, 31 words as 496.
                oBuilder.Append((Me.MaxEPCWordSize << 4).ToString)
                oBuilder.Append(" bits")

                'Init Optional Commands.
                If Me.IsRecomSupport Then
                    oOptionsBuilder.Append(", Recom")
                End If

                If Me.IsAccessSupport Then
                    oOptionsBuilder.Append(", Access")
                End If

                If Me.IsLockEachBankSupport Then
                    oOptionsBuilder.Append(", LockEachBank")
                End If

                If Me.IsAutoUserMemoryIndicatorSupport Then
                    oOptionsBuilder.Append(", AutoUMI")
                End If

                If Me.IsPhaseJitterModulationSupport Then
                    oOptionsBuilder.Append(", PJM")
                End If

                If Me.IsBlockEraseSupport Then
                    oOptionsBuilder.Append(", BlockErase")
                End If

                If Me.IsBlockWriteSupport Then
                    oOptionsBuilder.Append(", BlockWrite")
                End If

                If Me.IsBlockPermaLockSupport Then
                    oOptionsBuilder.Append(", BlockPermaLock")
                End If

                ' Each option was appended with a leading ", "; a length over 2 means at least
                ' one, and ToString(2, …) strips the first separator, e.g. ", Recom, Access"
                ' becomes "Recom, Access".
                If oOptionsBuilder.Length > 2 Then
                    oBuilder.Append(szNewLine)

                    'ignore ", " char flag
                    oBuilder.Append("Optional Commands Supported: ")
                    oBuilder.Append(oOptionsBuilder.ToString(2, oOptionsBuilder.Length - 2))
                End If

                ' Always ends with a line break, also when no options are supported.
                oBuilder.Append(szNewLine)

                Return oBuilder.ToString()
            End Function

        End Class

        ''' <summary>
        ''' Decodes one 32-bit block write or block erase descriptor read from the XTID section.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Public Class BlockWriteEraseInfo

            ''' <summary>
            ''' [0~7]
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly MaxBlockSize As Integer

            ''' <summary>
            ''' Bit 8
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsCanVariableSize As Boolean

            ''' <summary>
            ''' Bit 9 ~16
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly EPCFirstWordAddress As Integer

            ''' <summary>
            ''' Bit 17
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly EPCIsAddressAlignment As Boolean

            ''' <summary>
            ''' Bit 18~25
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly UserFirstWordAddress As Integer

            ''' <summary>
            ''' Bit 26
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly UserIsAddressAlignment As Boolean

            ''' <summary>
            ''' Bit layout: 0-7 maximum block size, 8 variable size, 9-16 EPC first word address, 17
            ''' EPC alignment, 18-25 User first word address, 26 User alignment. Example: &amp;H305
            ''' gives size 5, variable, EPC first address 1.
            ''' </summary>
            Public Sub New(ByVal iValue As Integer)
                Me.MaxBlockSize = iValue And &HFF
                Me.IsCanVariableSize = (iValue And &H100) <> 0
                Me.EPCFirstWordAddress = (iValue >> 9) And &HFF
                Me.EPCIsAddressAlignment = ((iValue And &H20000) <> 0)
                Me.UserFirstWordAddress = (iValue >> 18) And &HFF
                Me.UserIsAddressAlignment = ((iValue And &H4000000) <> 0)
            End Sub

            Public Overrides Function ToString() As String
                Dim oBuilder As New StringBuilder()

                oBuilder.Append("Block Size: ")
                If Me.IsCanVariableSize Then
                    ' Variable sizes print as a range starting at 1, e.g. " 1~5".
                    oBuilder.Append(" 1~")
                    oBuilder.Append(Me.MaxBlockSize.ToString)
                Else
                    oBuilder.Append(Me.MaxBlockSize.ToString)
                End If

                oBuilder.Append(" bits, EPC First Address: ")
                ' Addresses print as 4 hex digits: 1 becomes "0001".
                oBuilder.Append(Me.EPCFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If Me.EPCIsAddressAlignment Then
                    oBuilder.Append("(Alignment)")
                End If

                oBuilder.Append("words, User First Address: ")
                oBuilder.Append(Me.UserFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If Me.UserIsAddressAlignment Then
                    oBuilder.Append("(Alignment)")
                End If
                oBuilder.Append(" words")

                Return oBuilder.ToString()
            End Function

        End Class

#End Region

#Region "Members"

        ''' <summary>
        ''' Shared designer table used by every TIDInfo for MDID and model lookups.
        ''' </summary>
        Public Shared ReadOnly TIDInfoList As New DesignerInfoList()

#End Region

#Region "Methods"

        ''' <summary>
        ''' Shared manufacturer table for the 7816 class; read by the Manufacturer property.
        ''' </summary>
        Private Shared ReadOnly m_oAPACSManufacturers As New APACSManufacturerInfoList()

        ''' <summary>
        ''' Text for an enum value: the Description attribute when the value names a member that has
        ''' one, otherwise three hex digits and the decimal value. Example: an undefined class
        ''' &amp;H12 has no field named "18", so the result is "012 (18D)".
        ''' </summary>
        Private Function GetEnumDescription(ByVal iValue As [Enum]) As String

            Dim oInfo As FieldInfo = iValue.GetType.GetField(iValue.ToString)
            Dim oAttribs() As DescriptionAttribute
            Dim szDesc As String = Nothing

            If oInfo IsNot Nothing Then
                oAttribs = DirectCast(oInfo.GetCustomAttributes(GetType(DescriptionAttribute), False),  _
                    DescriptionAttribute())

                If oAttribs IsNot Nothing Then
                    If oAttribs.Length > 0 Then
                        szDesc = oAttribs(0).Description
                    End If
                End If

            End If

            If szDesc Is Nothing Then
                szDesc = Right(iValue.ToString("X").PadLeft(3, "0"c), 3) &  _
                    " (" & iValue.ToString & "D)"
            End If

            Return szDesc
        End Function

        ''' <summary>
        ''' 16 bits per word: 64 bits give 4 words.
        ''' </summary>
        Private Shared Function BitsToWords(ByVal iBits As Integer) As Integer
            Return iBits >> 4
        End Function

        ''' <summary>
        ''' Searches every designer in table order, the fallback first, by case-insensitive product
        ''' name; returns -1 when none matches.
        ''' </summary>
        Public Shared Function ModelNameToNumber(ByVal szModelName As String) As Integer

            Dim iNumber As Integer = DesignerInfoList.UnknownModelNumber.ModelNumber
            Dim oModelInfo As ModelNumberInfo

            For Each oDesignerInfo As DesignerInfo In TIDInfoList
                oModelInfo = oDesignerInfo.Find(szModelName)
                If oModelInfo IsNot Nothing Then
                    iNumber = oModelInfo.ModelNumber
                    Exit For
                End If
            Next

            Return iNumber
        End Function

#End Region

#Region "Member Fiel"

        ''' <summary>
        ''' 標籤型號資料來源 (16byte HEX string)
        ''' </summary>
        Public ReadOnly TID As String
        ''' <summary>
        ''' 標記種類 (TID 的 byte 0)
        ''' </summary>
        Public ReadOnly ClassID As ClassIDConstants
        ''' <summary>
        ''' 供應商ID
        ''' </summary>
        Public ReadOnly MDID As Integer
        ''' <summary>
        ''' 型號code
        ''' </summary>
        Public ReadOnly ModelNumber As Integer
        ''' <summary>
        ''' TID 擴展 Byte0 (bit8~11)
        ''' </summary>
        Public ReadOnly ManufacturerID As Integer

        ''' <summary>
        ''' 是否支援XTID
        ''' </summary>
        Public ReadOnly IsXTIDSupported As Boolean
        ''' <summary>
        ''' 是否支援安全性
        ''' </summary>
        Public ReadOnly IsSecuritySupported As Boolean
        ''' <summary>
        ''' 是否支援 file
        ''' </summary>
        Public ReadOnly IsFileSupported As Boolean

        ''' <summary>
        ''' TID (序號 Word 長度)
        ''' </summary>
        Public ReadOnly SerialNumberWordLength As Integer
        ''' <summary>
        ''' TID (序號)
        ''' </summary>
        Public ReadOnly SerialNumber As String

        ''' <summary>
        ''' TID Byte 1 
        ''' </summary>
        Public ReadOnly IsXTIDExtendedHeader As Boolean

        ''' <summary>
        ''' 擴展處理命令以下的標記記憶體
        ''' </summary>
        Public ReadOnly OptionalCommands As OptionalCommandsSupportedInfo
        ''' <summary>
        ''' 區塊寫入
        ''' </summary>
        Public ReadOnly BlcokWriteInfo As BlockWriteEraseInfo
        ''' <summary>
        ''' 區塊抹除
        ''' </summary>
        Public ReadOnly BlcokEraseInfo As BlockWriteEraseInfo

        ''' <summary>
        ''' TID (User 記憶體庫大小)
        ''' </summary>
        Public ReadOnly UserMemoryWordSize As Integer
        ''' <summary>
        ''' TID (區塊鎖Block 大小)
        ''' </summary>
        Public ReadOnly BlockPermaLockBlockWordSize As Integer

        ''' <summary>
        ''' TID 是否符合規格
        ''' </summary>
        Public ReadOnly IsValidTID As Boolean




#End Region

#Region "Constuctors"

        ''' <summary>
        ''' 建立標籤資訊
        ''' </summary>
        ''' <param name="bBankDatas">標籤型號資料來源 (16byte)</param>
        ''' <remarks></remarks>
        Sub New(ByVal bBankDatas() As Byte)
            ' Every decoded field starts at -1, False or Nothing so a short or unrecognised TID
            ' leaves a clear invalid state; ClassID is not set here and stays 0 until at least 4
            ' bytes are present.
            Dim iTotalLength As Integer = 0

            'Init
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

            'Get length and source.
            Me.TID = Nothing
            If bBankDatas IsNot Nothing Then
                iTotalLength = bBankDatas.Length
                ' TID keeps the raw hex of all bytes, set even when decoding fails.
                Me.TID = System.BitConverter.ToString(bBankDatas).Replace("-", "")
            End If

            'Check length
            If iTotalLength >= 4 Then
                Dim bClassID As Byte
                bClassID = bBankDatas(0)

                ' Byte 0 picks the decoding; a class other than the two enum values leaves the
                ' object invalid.
                Me.ClassID = CType(bClassID, ClassIDConstants)
                Select Case Me.ClassID

                    Case ClassIDConstants.ISO_IEC_7816_6
                        'The 2 bytes following the class identifier shall be assigned to identify the manufacturer of the tag IC in accordance with ISO/IEC 10536-3 which requires that the manufacturer code be obtained from the Registration Authority.
                        '參考資料 http://www.iso.org/iso/iso_catalogue/catalogue_tc/catalogue_detail.htm?csnumber=31615
                        'ISO/IEC 10536            
                        'Part 3: Unique ID mechanism
                        'Specifies the use and format of the two bytes following the standard identifier for all card types.

                        '10536-3

                        Dim iValue As Integer


                        'Since the 7816 tag should always have its unique identifier stored in ROM, or something other than EEPROM (EEPROM could change while reading).

                        'Get Manufacturer
                        iValue = CInt(bBankDatas(1))
                        ' Byte 1 is the manufacturer code looked up in the APACS table.
                        Me.ManufacturerID = iValue

                        'Check length.
                        If iTotalLength >= 8 Then
                            ' At least 8 bytes are needed; the serial is all bytes after the first
                            ' two. Example: 8 bytes give a 6-byte serial and a stored length of 6
                            ' << 3 = 48, a bit count.
                            Dim iSNLength As Integer
                            'Get serial number.
                            iSNLength = iTotalLength - 2

                            'conv to bits
                            Me.SerialNumberWordLength = iSNLength << 3
                            Me.SerialNumber = System.BitConverter.ToString(bBankDatas, 2, iSNLength).Replace("-", "")

                            'ok
                            Me.IsValidTID = True
                        End If

                    ' Gen2 class: bytes 1 to 3 hold a 12-bit MDID and a 12-bit model number.
                    Case ClassIDConstants.UHFC1G2

                        Dim bXTIDExtendedHeader As Boolean
                        Dim bIsXTIDSupported As Boolean
                        Dim bIsSecuritySupported As Boolean
                        Dim bIsFileSupported As Boolean

                        Dim oOptionalCommands As OptionalCommandsSupportedInfo = Nothing
                        Dim oBlcokWriteInfo As BlockWriteEraseInfo = Nothing
                        Dim oBlcokEraseInfo As BlockWriteEraseInfo = Nothing

                        Dim iStartIndex As Integer = 0

                        Dim iUserWordCount As Integer = -1
                        Dim iBPLBCount As Integer = -1

                        Dim iSerialNumberWordLength As Integer = -1
                        Dim szSerialNumber As String = Nothing

                        Dim iValue As Integer

                        'Get own mdid.
                        'Byte 1
                        iValue = bBankDatas(1)
                        'Byte 1
                        iValue = (iValue << 4) Or (bBankDatas(2) >> 4)
                        ' MDID = byte 1 shifted left 4 plus the high nibble of byte 2. Example:
                        ' bytes E2 80 11 05 give MDID &H801.
                        Me.MDID = iValue

                        'Get model number code.
                        'Byte 2 & 3
                        iValue = bBankDatas(2) And &HF
                        iValue = (iValue << 8) Or bBankDatas(3)
                        ' Model = low nibble of byte 2 followed by byte 3; for the same bytes,
                        ' &H105.
                        Me.ModelNumber = iValue

                        'Check file, Byte 1, bit 9
                        If (Me.MDID And &H200) <> 0 Then
                            ' The flag tests use the unmasked 12-bit value, so &H200, &H400 and
                            ' &H800 are bits 5, 6 and 7 of byte 1.
                            Me.IsFileSupported = True
                        End If

                        'Check security, Byte 1, bit 10
                        If (Me.MDID And &H400) <> 0 Then
                            Me.IsSecuritySupported = True
                        End If

                        'Check XTID, Byte 1, bit 11
                        If (Me.MDID And &H800) <> 0 Then

                            'TID 擴展功能
                            Me.IsXTIDSupported = True

                            'Remove mask value.
                            Me.MDID = Me.MDID And &H1FF

                            ' In this branch the flag bits are stripped first: &H801 And &H1FF
                            ' leaves MDID 1 for table lookups.
                            Dim iXTIDHeader As Integer = 0

                            ' The XTID header needs bytes 4 and 5, read big-endian; only the
                            ' two-byte form (bit 0 clear) with bits 1 to 9 zero is decoded
                            ' further, and anything else leaves the TID invalid.
                            If iTotalLength >= 6 Then

                                'Get XTID header. Byte 4-5
                                iXTIDHeader = (CInt(bBankDatas(4)) << 8) Or bBankDatas(5)

                                'Check Byte 4 bit 0, 為0 代表此為 2byte HEADER， 為1則有很多個
                                bXTIDExtendedHeader = ((iXTIDHeader And &H1) <> 0)

                                'Check format, for two byte header.
                                If (bXTIDExtendedHeader = False) AndAlso ((iXTIDHeader And &H3FE) = 0) Then

                                    'start byte offset.
                                    iStartIndex = 6

                                    '(Byte4 bit 1, 為1則有可選，否則無可選)、(Byte4 bit 2, 為1則有支援Block Write，否則無Block Write)、(Byte4 bit 2, 為1則有支援區塊抹除，否則無區塊抹除)
                                    bIsFileSupported = ((iXTIDHeader And &H400) <> 0)
                                    ' Bit 10 (&H400) drives the user-memory section and bit 11
                                    ' (&H800) the 8-byte block section below; any of bits 10 to 12
                                    ' also makes an optional-commands word come first.
                                    bIsSecuritySupported = ((iXTIDHeader And &H800) <> 0)
                                    bIsXTIDSupported = ((iXTIDHeader And &H1000) <> 0)

                                    'Get Serial Number Length.
                                    iValue = iXTIDHeader >> 13
                                    ' The top three header bits encode the serial length: 0 means
                                    ' none, n from 1 to 7 means n + 2 words. Example: 1 gives 3
                                    ' words (6 bytes), 7 gives 9 words (18 bytes).
                                    If iValue > 0 Then
                                        iValue = 3 + (iValue - 1)
                                    End If

                                    '標籤檢索資訊
                                    iSerialNumberWordLength = iValue

                                    '檢索資料庫序號長度(byte)
                                    If iValue > 0 Then
                                        ' Converted to bytes for slicing; 0 stays 0 and gives an
                                        ' empty serial string.
                                        iValue = iValue << 1
                                    End If

                                    ' The serial must fit in the data; iStartIndex then points
                                    ' just after it for the next section.
                                    If iTotalLength >= (iStartIndex + iValue) Then

                                        'entry serial number.
                                        szSerialNumber = System.BitConverter.ToString(bBankDatas, iStartIndex, iValue).Replace("-", "")

                                        'add length.
                                        iStartIndex += iValue

                                        'ok.
                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If


                            ' Each later section resets IsValidTID and sets it again only when its
                            ' bytes are present, so a truncated TID ends invalid at the first
                            ' missing section. Here any of header bits 10 to 12 makes one 16-bit
                            ' optional-commands word follow.
                            If Me.IsValidTID Then

                                'Check the xtid extend bytes.
                                '(Byte4 bit 13，為0則 XTID 有兩個 byte 的 header，為1則有多個 header )=建議跟 4 Bit13 一樣
                                '(Byte4 bit 14，為0則 支援Optional Commands，為1則無 支援Optional Commands)=If 4 bit14爲0 Then有 Optional Commands Supported 如 OptionalCommands() 參數設定值 Else沒有Optional Commands Supported
                                '(Byte4 bit 15，為0則支援Block Write，為1則無Block Write)
                                '(Byte4 bit 16，為0則支援區塊抹除，為1則無區塊抹除)

                                If (iXTIDHeader And &H1C00) <> 0 Then

                                    'init.
                                    Me.IsValidTID = False

                                    'parser.
                                    If (iTotalLength - iStartIndex) >= 2 Then

                                        'Get value.
                                        iValue = CInt(bBankDatas(iStartIndex)) << &H8 Or CInt(bBankDatas(iStartIndex + 1))

                                        'Add bytes index.
                                        iStartIndex += 2

                                        'Get optional commends
                                        oOptionalCommands = New OptionalCommandsSupportedInfo(iValue)

                                        'ok
                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If

                            If Me.IsValidTID Then

                                If bIsSecuritySupported Then

                                    'Init.
                                    Me.IsValidTID = False

                                    ' Block section: 8 more bytes holding two 32-bit descriptors.
                                    If (iTotalLength - iStartIndex) >= 8 Then

                                        Dim bTmpValue(7) As Byte
                                        Array.Copy(bBankDatas, iStartIndex, bTmpValue, 0, 8)

                                        'ok.
                                        Me.IsValidTID = True
                                        iStartIndex += 8

                                        'reverse.
                                        Array.Reverse(bTmpValue)

                                        ' After reversal on a little-endian machine, ToInt32 at 0
                                        ' reads original bytes 4 to 7 as a big-endian value and
                                        ' ToInt32 at 4 reads bytes 0 to 3.
                                        iValue = System.BitConverter.ToInt32(bTmpValue, 0)
                                        oBlcokWriteInfo = New BlockWriteEraseInfo(iValue)

                                        iValue = System.BitConverter.ToInt32(bTmpValue, 4)
                                        oBlcokEraseInfo = New BlockWriteEraseInfo(iValue)

                                        bTmpValue = Nothing
                                    End If
                                End If
                            End If

                            If Me.IsValidTID Then
                                ' User-memory section: one 16-bit word whose low byte is taken as
                                ' the user memory size in words.
                                If bIsFileSupported Then

                                    'Init.
                                    Me.IsValidTID = False

                                    'parser.
                                    If (iTotalLength - iStartIndex) >= 2 Then

                                        'Get value.
                                        iValue = CInt(bBankDatas(iStartIndex)) << &H8 Or CInt(bBankDatas(iStartIndex + 1))

                                        'Add bytes index.
                                        iStartIndex += 2

                                        'Get user words count.
                                        iUserWordCount = iValue And &HFF

                                        'Get BPLB Words Count
                                        iBPLBCount = (iValue >> 16) And &HFF

                                        'ok
                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If


                            ' Parsed values are copied to the fields only when every section was
                            ' complete; otherwise the XTID flag is cleared, while the file and
                            ' security flags taken from the MDID stay.
                            If Me.IsValidTID Then

                                'Set values.
                                Me.SerialNumberWordLength = iSerialNumberWordLength
                                Me.SerialNumber = szSerialNumber
                                Me.IsXTIDExtendedHeader = bXTIDExtendedHeader
                                Me.OptionalCommands = oOptionalCommands
                                Me.BlcokWriteInfo = oBlcokWriteInfo
                                Me.BlcokEraseInfo = oBlcokEraseInfo
                                Me.UserMemoryWordSize = iUserWordCount
                                Me.BlockPermaLockBlockWordSize = iBPLBCount
                            Else
                                Me.IsXTIDSupported = False
                            End If

                        Else

                            '2 Byte 到 sizeA 的資料均為製造商的識別組織額外附加資訊
                            '[0~11] 2 Byte 到 sizeA 的資料均為製造商的識別組織額外附加資訊
                            '[12]T                                       =1則有此Byte，為0則無 TID Byte
                            '[13~15] 標籤 TID Header 強制為 111b。(注意，三個 Bit 同為 1)

                            'set flag.
                            Me.IsValidTID = True

                            'load info.
                            Dim oModelInfo As ModelNumberInfo
                            ' Non-XTID tags are always valid; a serial number is taken only when
                            ' the designer and model are both in the table and the model entry
                            ' carries a serial-number location.
                            Dim oDesignerInfo As DesignerInfo = Me.TIDInfoList.Find(Me.MDID)
                            If oDesignerInfo IsNot Nothing Then
                                oModelInfo = oDesignerInfo.Find(Me.ModelNumber)
                                If oModelInfo IsNot Nothing Then
                                    Dim oModelWithSerialNumber As ModelNumberWithSerialNumberInfo = _
                                        TryCast(oModelInfo, ModelNumberWithSerialNumberInfo)

                                    If oModelWithSerialNumber IsNot Nothing Then
                                        Dim iOffset As Integer
                                        Dim iLength As Integer

                                        'Get serial number
                                        With oModelWithSerialNumber.SerialNumber
                                            ' Serial bytes are read at the model's byte offset;
                                            ' for the 2-word/4-word entry that is 8 bytes from
                                            ' byte 4. SerialNumberWordLength holds words here,
                                            ' while the 7816 branch stores a bit count.
                                            Me.SerialNumberWordLength = .Length
                                            iOffset = .ByteOffset
                                            iLength = .ByteLength
                                        End With

                                        'build string.
                                        Me.SerialNumber = System.BitConverter.ToString(bBankDatas, iOffset, iLength).Replace("-", "")
                                    End If
                                End If
                            End If
                        End If

                End Select
            End If

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' MDID -1 finds the fallback designer, and an MDID missing from the table also falls back
        ''' to its name.
        ''' </summary>
        Public ReadOnly Property Designer() As String
            Get
                Dim szDesigner As String = Nothing
                Dim oDesignerInfo As DesignerInfo = Me.TIDInfoList.Find(Me.MDID)
                If oDesignerInfo Is Nothing Then
                    szDesigner = DesignerInfoList.UnknownDesigner.Designer
                Else
                    szDesigner = oDesignerInfo.Designer
                End If
                Return szDesigner
            End Get
        End Property

        ''' <summary>
        ''' Three hex digits: MDID 1 gives "001"; -1 gives Nothing.
        ''' </summary>
        Public ReadOnly Property MDIDHex() As String
            Get
                Dim szMDIDHex As String = Nothing
                With Me
                    If .MDID <> -1 Then
                        szMDIDHex = .MDID.ToString("X").PadLeft(3, "0"c)
                    End If
                End With
                Return szMDIDHex
            End Get
        End Property

        ''' <summary>
        ''' An unknown designer gives the fallback model name; a known designer with an unknown
        ''' model gives Nothing.
        ''' </summary>
        Public ReadOnly Property ModelName() As String
            Get
                Dim szModelName As String = Nothing

                Dim oDesignerInfo As DesignerInfo = Me.TIDInfoList.Find(Me.MDID)
                If oDesignerInfo IsNot Nothing Then
                    Dim oModelInfo As ModelNumberInfo = oDesignerInfo.Find(Me.ModelNumber)
                    If oModelInfo IsNot Nothing Then
                        szModelName = oModelInfo.Product
                    End If
                Else
                    szModelName = DesignerInfoList.UnknownModelNumber.Product
                End If
                Return szModelName
            End Get
        End Property

        ''' <summary>
        ''' Model &amp;H105 gives "105"; 5 gives "005"; -1 gives Nothing.
        ''' </summary>
        Public ReadOnly Property ModelNumberHex() As String
            Get
                Dim szModelNumberHex As String = Nothing
                With Me
                    If .ModelNumber <> -1 Then
                        szModelNumberHex = .ModelNumber.ToString("X").PadLeft(3, "0"c)
                    End If
                End With
                Return szModelNumberHex
            End Get
        End Property

        ''' <summary>
        ''' Two hex digits, e.g. 7 gives "07"; Nothing for -1.
        ''' </summary>
        ReadOnly Property ManufacturerIDHex() As String
            Get
                Dim szManufacturerIDHex As String = Nothing
                With Me
                    If .ManufacturerID <> -1 Then
                        szManufacturerIDHex = .ManufacturerID.ToString("X").PadLeft(2, "0"c)
                    End If
                End With
                Return szManufacturerIDHex
            End Get
        End Property

        ''' <summary>
        ''' The table name when the code is listed, including -1, which finds the fallback entry;
        ''' otherwise the hex code in parentheses, e.g. " (7F)", since concatenating onto Nothing
        ''' starts from an empty string.
        ''' </summary>
        ReadOnly Property Manufacturer() As String
            Get
                Dim szManufacturer As String = Nothing
                Dim oAPACSManufacturerInfo As ManufacturerInfo

                oAPACSManufacturerInfo = m_oAPACSManufacturers.Find(Me.ManufacturerID)
                If oAPACSManufacturerInfo IsNot Nothing Then
                    szManufacturer = oAPACSManufacturerInfo.Manufacturer
                Else
                    szManufacturer &= " (" & Me.ManufacturerIDHex & ")"
                End If

                Return szManufacturer
            End Get
        End Property

        ''' <summary>
        ''' Description-attribute text for the two known classes, the hex fallback otherwise.
        ''' </summary>
        ReadOnly Property ClassDescription() As String
            Get
                Return GetEnumDescription(Me.ClassID)
            End Get
        End Property

#End Region

#Region "Operatpors"

        ''' <summary>
        ''' Implicit conversion gives the raw TID hex, and Nothing for a null object.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(ByVal oTIDInfo As TIDInfo) As String
            Dim szTID As String = Nothing
            If oTIDInfo IsNot Nothing Then
                szTID = oTIDInfo.TID
            End If
            Return szTID
        End Operator

        ''' <summary>
        ''' Parses hex text through modByte.HexToBytes; a null string gives Nothing.
        ''' </summary>
        Public Overloads Shared Narrowing Operator CType(ByVal szTID As String) As TIDInfo
            Dim oTIDInfo As TIDInfo = Nothing
            If szTID IsNot Nothing Then
                oTIDInfo = New TIDInfo(modByte.HexToBytes(szTID))
            End If
            Return oTIDInfo
        End Operator

        ''' <summary>
        ''' A null array gives Nothing; any other array is decoded, even when it is too short to be
        ''' valid.
        ''' </summary>
        Public Shared Narrowing Operator CType(ByVal bTIDs() As Byte) As TIDInfo
            Dim oTIDInfo As TIDInfo = Nothing
            If bTIDs IsNot Nothing Then
                oTIDInfo = New TIDInfo(bTIDs)
            End If
            Return oTIDInfo
        End Operator

        ''' <summary>
        ''' Shared helper for the concatenation operators so a null TIDInfo contributes Nothing,
        ''' which &amp; treats as empty text.
        ''' </summary>
        Private Overloads Shared Function GetTIDCHex(ByVal oTIDInfo As TIDInfo) As String
            Dim szTID As String = Nothing
            If oTIDInfo IsNot Nothing Then
                szTID = oTIDInfo.TID
            End If
            Return szTID
        End Function

        ''' <summary>
        ''' A null TIDInfo adds nothing to the text, as with EPCInfo.
        ''' </summary>
        Public Overloads Shared Operator &(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
            Return szText & TIDInfo.GetTIDCHex(oTIDInfo)
        End Operator

        Public Overloads Shared Operator &(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
            Return TIDInfo.GetTIDCHex(oTIDInfo) & szText
        End Operator

        Public Overloads Shared Operator +(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
            Return szText & TIDInfo.GetTIDCHex(oTIDInfo)
        End Operator

        Public Overloads Shared Operator +(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
            Return TIDInfo.GetTIDCHex(oTIDInfo) & szText
        End Operator

#End Region

#Region "Methods"

        ''' <summary>
        ''' 顯示標籤資訊
        ''' </summary>
        ''' <param name="szDelimiter">資訊之間用什麼符號分隔</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overloads Function ToString(ByVal szDelimiter As String) As String

            ' Invalid TIDs print a single field; the 7816 class prints manufacturer and serial;
            ' the Gen2 class prints designer, model, XTID details and feature flags.
            Dim oBuilder As New TextRecordBuilder(szDelimiter)

            'Init flag.
            With Me

                If .IsValidTID Then

                    'Set Class ID.
                    oBuilder.AppendNewField("Tag Class: ", .ClassID.ToString)

                    If .ClassID = ClassIDConstants.ISO_IEC_7816_6 Then
                        oBuilder.AppendNewField("Manufacturer ID: ", ManufacturerIDHex)

                        'Display serial number.
                        oBuilder.AppendNewField("Serial Number: ", .SerialNumber)

                    Else
                        'Get designer name.
                        oBuilder.AppendNewField("Designer: ", .Designer)
                        ' Designer and model share one field, joined by the delimiter, each with
                        ' its hex code in parentheses.
                        oBuilder.Append(" (")
                        oBuilder.Append(.MDIDHex)
                        oBuilder.Append(")")
                        oBuilder.Append(szDelimiter)

                        'Get model name.
                        oBuilder.Append("Model: ")
                        oBuilder.Append(.ModelName)
                        oBuilder.Append(" (")
                        oBuilder.Append(.ModelNumberHex)
                        oBuilder.Append(")")


                        'Display xtid supported.
                        If .IsXTIDSupported Then
                            oBuilder.AppendNewField("XTID: Supported")

                            'Get serial number Length.
                            If Me.SerialNumberWordLength > 0 Then
                                ' The serial is shown only for a positive word length, so both -1
                                ' and 0 are skipped.
                                oBuilder.AppendNewField("Serial Number: ", Me.SerialNumber)
                            End If

                            'Get extender supported flag.
                            If Me.IsXTIDExtendedHeader Then
                                oBuilder.AppendNewField("XTID Extended Header: Supported")
                            End If

                            'Get optional command.
                            If Me.OptionalCommands IsNot Nothing Then
                                oBuilder.AppendNewField(Me.OptionalCommands.ToString())
                            End If

                            If Me.BlcokWriteInfo IsNot Nothing Then
                                oBuilder.AppendNewField("Block Write: ", Me.BlcokWriteInfo.ToString)
                            End If

                            If Me.BlcokEraseInfo IsNot Nothing Then
                                oBuilder.AppendNewField("Block Erase: ", Me.BlcokEraseInfo.ToString)
                            End If

                            If Me.UserMemoryWordSize <> -1 Then
                                oBuilder.AppendNewField("User Msmory Size: ")
                                ' Words to bits: 32 words print as 512 bits.
                                oBuilder.Append(CStr(Me.UserMemoryWordSize << 4))
                                oBuilder.Append(" bits")
                            End If

                            If Me.BlockPermaLockBlockWordSize <> -1 Then
                                oBuilder.AppendNewField("Block Perma Lock Block Size: ")
                                oBuilder.Append(CStr(Me.BlockPermaLockBlockWordSize << 4))
                                oBuilder.Append(" bits")
                            End If

                        Else
                            oBuilder.AppendNewField("XTID: No Supported")
                        End If

                        ' Security and File are joined with ", " only when both are set; with
                        ' neither, no Features field is added.
                        Dim oFeaturesBuilder As New StringBuilder()

                        'Security
                        If Me.IsSecuritySupported Then
                            oFeaturesBuilder.Append("Security")
                        End If

                        If Me.IsFileSupported Then
                            With oFeaturesBuilder
                                If .Length > 0 Then
                                    .Append(", ")
                                End If
                                .Append("File")
                            End With
                        End If

                        If oFeaturesBuilder.Length > 0 Then
                            oBuilder.AppendNewField("Features: " & oFeaturesBuilder.ToString)
                        End If
                    End If
                Else
                    oBuilder.AppendNewField("TID: Invalid")
                End If

            End With

            Return oBuilder.ToString
        End Function

        Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

#End Region

    End Class

#End Region
End Class
End Namespace
