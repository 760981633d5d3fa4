Imports System.ComponentModel

Namespace CYTEREN.UHF
Partial Public Class UM800L
    Inherits Component

#Region "MultiRead/MultiWrite"
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList

        Dim bRet As Boolean = False
        Dim bInvalidParam As Boolean = False

        Dim lstAllResult As MultiResultList = Nothing

        Dim bParam As Byte()

        With m_oGNetPlus

            Dim iIndex As Integer

            Dim bValue As Byte()

            Dim bMemBank As Integer

            Dim iAddress As Integer

            Dim j As Integer

            Dim iWordLength As Integer


            iIndex = 0


            bParam = Nothing

            bRet = MakePasswordWithEPCHeader(bParam, iIndex, AccessPassword, EPC)

            If bRet = True Then
                If Not TagMemBankList Is Nothing Then
                    Dim iMemBankList As Integer

                    iMemBankList = TagMemBankList.Length
                    If iMemBankList > 0 Then
                        ReDim Preserve bParam(iIndex + iMemBankList * 5 - 1)

                        For Each s As Gen2.MemBankData In TagMemBankList
                            With s
                                If .MemBank < Gen2.MemBank.Bin00 OrElse .MemBank > Gen2.MemBank.Bin11 Then
                                    bRet = False
                                    bInvalidParam = True
                                    Exit For
                                End If
                                If .StartWordAddress < 0 OrElse .WordLength < 0 Then
                                    bRet = False
                                    bInvalidParam = True
                                    Exit For
                                End If

                                bParam(iIndex) = .MemBank
                                bParam(iIndex + 1) = CByte((.StartWordAddress >> 8) And &HFF)
                                bParam(iIndex + 2) = CByte(.StartWordAddress And &HFF)

                                bParam(iIndex + 3) = CByte((.WordLength >> 8) And &HFF)
                                bParam(iIndex + 4) = CByte(.WordLength And &HFF)

                                iIndex = iIndex + 5

                            End With
                        Next

                    End If
                End If
            End If
            If bRet = True Then
                If iIndex <> bParam.Length Then
                    ReDim Preserve bParam(iIndex - 1)
                End If
                bRet = QueryMultiReply(&H3B, bParam, -1, 0, MULTI_READ_TAG_REPLY_TIMEOUT)
            End If

            lstAllResult = New MultiResultList(m_oCurrentTag)

            If bRet = False Then
                If bInvalidParam = True Then
                    lstAllResult.Add(New MultiResultItem(UM800LErrorCode.UNKNOWN))
                Else
                    lstAllResult.Add(New MultiResultItem(LastErrorCode))
                End If
            Else
                Dim iReplyValueCount As Integer

                Dim iLastMemBank As Integer = -1
                Dim iLastAddress As Integer = 0
                Dim iTotalLength As Integer = 0
                Dim bReadValue As Byte() = Nothing

                iReplyValueCount = .GetReplyValuesCount()
                Dim bReadCode As Byte

                For j = 0 To iReplyValueCount - 1
                    bValue = Nothing
                    bReadCode = &H15
                    If .GetReplyValues(j, bReadCode, bValue, -1, 0) = True Then
                        If Not bValue Is Nothing Then
                            If bReadCode = &H6 Then
                                If bValue.Length >= 5 Then

                                    iAddress = (CInt(bValue(1)) << 8) Or bValue(2)

                                    bMemBank = bValue(0)

                                    If (bMemBank And &H20) <> 0 Then
                                        Dim iWordLength2 As Integer


                                        iWordLength2 = (CInt(bValue(3)) << 8) Or bValue(4)

                                        lstAllResult.Add(New MultiResultItem(CType(bMemBank, ResultMemBank), iAddress, iWordLength2))

                                    ElseIf bValue(0) = Gen2.MemBank.ReadLock Then

                                    Else


                                        iWordLength = (bValue.Length - 3)
                                        If ((iLastMemBank And &H1F) <> (bMemBank And &H1F)) OrElse (iAddress <> iLastAddress + (iTotalLength >> 1)) Then


                                            If iLastMemBank <> -1 AndAlso Not bReadValue Is Nothing Then
                                                lstAllResult.Add(New MultiResultItem(CType(iLastMemBank, ResultMemBank), iLastAddress, bReadValue))

                                            End If

                                            bReadValue = Nothing
                                            iLastMemBank = bMemBank
                                            iLastAddress = iAddress
                                            iTotalLength = 0

                                        End If
                                        ReDim Preserve bReadValue(iTotalLength + iWordLength - 1)
                                        Array.Copy(bValue, 3, bReadValue, iTotalLength, iWordLength)
                                        iTotalLength = iTotalLength + iWordLength

                                    End If
                                End If

                            ElseIf bReadCode = &H15 Then
                                Dim iErrorCode As UM800LErrorCode

                                If iTotalLength > 0 Then

                                    lstAllResult.Add(New MultiResultItem(CType(iLastMemBank, ResultMemBank), iLastAddress, bReadValue))

                                    bReadValue = Nothing
                                    iTotalLength = 0
                                    iLastMemBank = -1

                                End If
                                If bValue.Length >= 6 Then
                                    bMemBank = bValue(0)
                                    iAddress = (CInt(bValue(1)) << 8) Or bValue(2)
                                    Dim iWordLength2 As Integer


                                    iWordLength2 = (CInt(bValue(3)) << 8) Or bValue(4)
                                    iErrorCode = ToUM800LErrorCode(bValue(5))
                                    If iErrorCode <> UM800LErrorCode.UM500_NO_ERROR Then
                                        lstAllResult.Add(New MultiResultItem(CType(bMemBank, ResultMemBank), iAddress, iWordLength2, iErrorCode))
                                    End If

                                ElseIf bValue.Length = 1 Then
                                    iErrorCode = ToUM800LErrorCode(bValue(0))
                                    lstAllResult.Add(New MultiResultItem(iErrorCode))
                                End If
                            End If

                        End If
                    End If
                Next
                If Not bReadValue Is Nothing Then
                    lstAllResult.Add(New MultiResultItem(CType(iLastMemBank, ResultMemBank), iLastAddress, bReadValue))
                End If

            End If

        End With

        Return lstAllResult

    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(False, Nothing, DirectCast(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    Public Function MultiWriteTag(ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList

        Return MultiWriteTag(False, Nothing, DirectCast(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiWriteTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(False, Nothing, DirectCast(Nothing, String), TagMemBankList.ToArray)
    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal AccessPassword As String,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(False, AccessPassword, DirectCast(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))

    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, DirectCast(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, DirectCast(Nothing, String), TagMemBankList.ToArray)
    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal AccessPassword As String,
                                  ByVal EPC As String,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.

        Return MultiWriteTag(False, AccessPassword, EPC, New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))

    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList

        Return MultiWriteTag(False, AccessPassword, EPC, TagMemBankList.ToArray)

    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList

        Return MultiWriteTag(False, AccessPassword, EPC, TagMemBankList)

    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal AccessPassword As String,
                                  ByVal oTag As TagInfo,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.

        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))

    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String,
                                  ByVal oTag As TagInfo,
                                  ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList

        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)

    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String,
                                  ByVal oTag As TagInfo,
                                  ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList

        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList)

    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(IsWriteCheckMode, Nothing, DirectCast(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, Nothing, DirectCast(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, Nothing, DirectCast(Nothing, String), TagMemBankList.ToArray)
    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                  ByVal AccessPassword As String,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, DirectCast(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, DirectCast(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, DirectCast(Nothing, String), TagMemBankList.ToArray)
    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                  ByVal AccessPassword As String,
                                  ByVal EPC As String,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, TagMemBankList.ToArray)
    End Function


#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean,
                                  ByVal AccessPassword As String,
                                  ByVal oTag As TagInfo,
                                  ByVal bMemBank As Gen2.MemBank,
                                  ByVal iStartWordAdress As Integer,
                                  ByVal bBankDatas As Byte()) As MultiResultList
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function


    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function


    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Dim lstParams As New List(Of Byte())
        Dim bValueList As Boolean = False

        Dim bParam As Byte()
        Dim bValue As Byte()

        With m_oGNetPlus

            Dim bList_GetReplyCode As Byte
            Dim iIndex As Integer

            Dim bMaxPackageDataSize As Integer


            Dim iCodeCount As Integer

            Dim k As Integer

            iIndex = 0


            bParam = Nothing

            bValueList = MakePasswordWithEPCHeader(bParam, iIndex, AccessPassword, EPC)

            If bValueList = True Then
                If Not TagMemBankList Is Nothing Then
                    bMaxPackageDataSize = .MaxPackageDataSize
                    For i As Integer = 0 To TagMemBankList.Length - 1
                        With TagMemBankList(i)
                            If .StartWordAddress >= 0 AndAlso .WordLength > 0 AndAlso Not .BankDatas Is Nothing Then
                                iCodeCount = 0
                                Dim iBankDatasLength As Integer
                                Dim iWordAddress As Integer


                                iWordAddress = .StartWordAddress
                                Do While iCodeCount < .BankDatas.Length - 1
                                    iBankDatasLength = 5 + (.BankDatas.Length - iCodeCount)
                                    If iIndex + iBankDatasLength >= bMaxPackageDataSize Then
                                        iBankDatasLength = bMaxPackageDataSize - iIndex
                                    End If

                                    If (iBankDatasLength And &H1) = 0 Then
                                        iBankDatasLength = iBankDatasLength - 1
                                    End If
                                    If iBankDatasLength < 7 Then
                                        lstParams.Add(bParam)
                                        ReDim bParam(0)
                                        iIndex = 1
                                        bParam(0) = 127
                                    Else
                                        ReDim Preserve bParam(iIndex + iBankDatasLength - 1)
                                        iBankDatasLength = iBankDatasLength - 5
                                        Dim iWordLen As Integer

                                        iWordLen = iBankDatasLength >> 1
                                        If IsWriteCheckMode = True Then
                                            bParam(iIndex) = Gen2.MemBank.WriteWithCheckMode Or .MemBank
                                        Else
                                            bParam(iIndex) = .MemBank
                                        End If
                                        bParam(iIndex + 1) = CByte((iWordAddress >> 8) And &HFF)
                                        bParam(iIndex + 2) = CByte(iWordAddress And &HFF)

                                        bParam(iIndex + 3) = CByte((iWordLen >> 8) And &HFF)
                                        bParam(iIndex + 4) = CByte(iWordLen And &HFF)

                                        iIndex = iIndex + 5

                                        Array.Copy(.BankDatas, iCodeCount, bParam, iIndex, iBankDatasLength)
                                        iIndex = iIndex + iBankDatasLength
                                        iCodeCount = iCodeCount + iBankDatasLength
                                        iWordAddress = iWordAddress + iWordLen

                                    End If

                                Loop
                            End If
                        End With
                    Next
                    If iIndex > 0 Then
                        lstParams.Add(bParam)

                    End If
                End If
            End If


            Dim lstAllResult As MultiResultList

            If bValueList = True Then
                lstAllResult = New MultiResultList()

                For Each bParam In lstParams
                    bValueList = QueryMultiReply(&H39, bParam, -1, 0, MULTI_WRITE_TAG_REPLY_TIMEOUT)
                    iCodeCount = .GetReplyValuesCount
                    If iCodeCount = 0 Then
                        If bValueList = False Then
                            lstAllResult.Add(New MultiResultItem(UM800LErrorCode.UNKNOWN))
                            Exit For
                        End If
                    Else

                        bList_GetReplyCode = &H15

                        For k = 0 To iCodeCount - 1
                            bValue = Nothing
                            If .GetReplyValues(k, bList_GetReplyCode, bValue, -1, 0) = True Then
                                If Not bValue Is Nothing Then
                                    Try
                                        If bValue.Length = 1 AndAlso bList_GetReplyCode = &H15 Then
                                            lstAllResult.Add(New MultiResultItem(ToUM800LErrorCode(bValue(0))))
                                        Else
                                            Dim bMemBank As Gen2.LockMemBank
                                            Dim iStartWordAdd As Integer
                                            Dim iWordLen As Integer

                                            bMemBank = bValue(0)
                                            iStartWordAdd = (CInt(bValue(1)) << 8) Or bValue(2)
                                            iWordLen = (CInt(bValue(3)) << 8) Or bValue(4)

                                            If bList_GetReplyCode = &H6 Then
                                                If bValue(0) = Gen2.MemBank.ReadLock Then

                                                Else

                                                    If (bMemBank And &H20) <> 0 Then
                                                        If (bMemBank And &H1FI) = 0 Then
                                                            Select Case iStartWordAdd

                                                                Case 0 To 1
                                                                    bMemBank = Gen2.LockMemBank.KillPassword

                                                                Case 2 To 3
                                                                    bMemBank = Gen2.LockMemBank.AccessPassword

                                                            End Select
                                                        End If
                                                    End If
                                                    lstAllResult.Add(New MultiResultItem(CType(bMemBank, ResultMemBank), iStartWordAdd, iWordLen))
                                                End If
                                            Else
                                                lstAllResult.Add(New MultiResultItem(CType(bMemBank, ResultMemBank), iStartWordAdd, iWordLen, ToUM800LErrorCode(bValue(5))))
                                            End If
                                        End If

                                    Catch ex As Exception
                                        Debug.Print("MultiWrite: " + ex.ToString())
                                        lstAllResult.Add(New MultiResultItem(UM800LErrorCode.UNKNOWN))
                                    End Try
                                End If
                            End If
                        Next
                    End If

                    bParam = Nothing
                Next

                Dim lstAllResult2 As MultiResultList

                lstAllResult2 = New MultiResultList(m_oCurrentTag)

                If lstAllResult.Count > 0 Then
                    Dim bCompare As Boolean
                    Dim oCurResult As MultiResultItem
                    Dim oLastResult As MultiResultItem

                    oLastResult = lstAllResult(0)
                    For l As Integer = 1 To lstAllResult.Count - 1
                        oCurResult = lstAllResult(l)
                        bCompare = True
                        If oLastResult.IsSuccess Then
                            With oCurResult
                                If .IsSuccess AndAlso .MemBank = oLastResult.MemBank Then
                                    If oLastResult.StartWordAddress + oLastResult.WordLength = .StartWordAddress Then
                                        oLastResult = New MultiResultItem(.MemBank, oLastResult.StartWordAddress, oLastResult.WordLength + .WordLength)
                                        bCompare = False
                                    End If
                                End If
                            End With
                        End If
                        If bCompare = True Then
                            lstAllResult2.Add(oLastResult)
                            oLastResult = oCurResult
                        End If
                    Next

                    If Not oLastResult Is Nothing Then
                        lstAllResult2.Add(oLastResult)
                    End If

                End If

                Return lstAllResult2
            Else
                lstAllResult = New MultiResultList()
                lstAllResult.Add(New MultiResultItem(LastErrorCode))
                Return lstAllResult
            End If

        End With

    End Function


#End Region

#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
#Disable Warning BC42301
    Public ReadOnly Property IsCYTERENDevice As Boolean
        Get
            Dim bReturn As Boolean = False
            If m_bIsCYTERENDeviceChecked = False Then
                bReturn = CheckIsCYTERENDevice()
            Else
                bReturn = m_bIsCYTERENDevice
            End If

            Return bReturn
        End Get
    End Property
#Enable Warning BC42301
#Enable Warning BC42301

    Public ReadOnly Property IsCYTERENDeviceChecked As Boolean
        Get
            Return m_bIsCYTERENDeviceChecked
        End Get
    End Property

    Private Function CheckIsCYTERENDevice() As Boolean
        Dim bReturn As Boolean = False
        If m_oGNetPlus.PortOpen = True AndAlso (m_bIsCYTERENDeviceChecked = False OrElse m_oGetDeviceInfoTimeout.IsTimeout = True) Then
            Dim bValue As Byte() = New Byte(17) {}
            Dim iIndex As Integer
            With m_oGNetPlus

                Dim oDeviceInfo As DeviceInfo = Nothing
                Dim sROM As String = Nothing

                oDeviceInfo = GetDeviceInfo()
                If ((Not oDeviceInfo Is Nothing)) Then
                    sROM = oDeviceInfo.ROMNumber
                End If

                If (Not sROM Is Nothing) Then
                    sROM = Mid$(sROM + sROM, 1, 16)

                    bValue(0) = &H0
                    bValue(1) = &H0
                    Dim bChallenge As Byte() = New Byte(15) {}
                    Using oRng As New Security.Cryptography.RNGCryptoServiceProvider()
                        oRng.GetBytes(bChallenge)
                    End Using
                    Array.Copy(bChallenge, 0, bValue, 2, bChallenge.Length)
                    bReturn = m_oGNetPlus.Query(&HF0, bValue, -1, 0, 0, 0, -1)
                    If (bReturn) Then
                        Dim bReplyValue As Byte() = Nothing
                        bReturn = .GetReplyValue(bReplyValue, -1, 0)
                        If (bReturn) Then
                            If (Not bReplyValue Is Nothing AndAlso bReplyValue.Length = 16) Then
                                Dim sDecryptAES As Byte() = DecryptAES(bReplyValue, sROM)

                                iIndex = 0
                                Do
                                    If sDecryptAES(iIndex) <> bValue(iIndex + 2) Then
                                        bReturn = False
                                        Exit Do
                                    End If
                                    iIndex += 1
                                Loop While iIndex <= 15
                            Else
                                bReturn = False
                            End If
                        End If
                    End If
                End If

            End With

            m_bIsCYTERENDevice = bReturn
        ElseIf m_bIsCYTERENDeviceChecked = True Then
            bReturn = m_bIsCYTERENDevice
        End If

        Return bReturn


    End Function

    Private Function EncryptAES(ByVal Input As String, ByVal Key As String) As String
        Return BytesToString(EncryptAES(StringToBytes(Input), Key))
    End Function

#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Private Function EncryptAES(ByVal Input As Byte(), ByVal Key As String) As Byte()
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Dim bReturn As Byte()

        Dim aesProvider As New Security.Cryptography.RijndaelManaged()

        Try

            With aesProvider

                .Key = System.Text.Encoding.ASCII.GetBytes(Key)
                .IV = System.Text.Encoding.ASCII.GetBytes(Key)
                .Mode = Security.Cryptography.CipherMode.ECB
                .Padding = Security.Cryptography.PaddingMode.None
            End With


            Dim iCryptoTransform As System.Security.Cryptography.ICryptoTransform = aesProvider.CreateEncryptor

            Dim encryptedData As Byte() = iCryptoTransform.TransformFinalBlock(Input, 0, Input.Length)

            bReturn = encryptedData

            iCryptoTransform = Nothing

        Catch ex As Exception
            bReturn = Input
        End Try


        Return bReturn


    End Function
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Private Function DecryptAES(ByVal Input As String, ByVal Key As String) As String
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
        Return BytesToString(DecryptAES(StringToBytes(Input), Key))
    End Function

#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Disable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
    Private Function DecryptAES(ByVal Input As Byte(), ByVal Key As String) As Byte()
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.
#Enable Warning BC42301 ' Chỉ mục cần thiết cho XML bình luận.

        Dim bReturn As Byte()

        Try

            Dim aesProvider As Security.Cryptography.RijndaelManaged
            aesProvider = New Security.Cryptography.RijndaelManaged()

            With aesProvider
                .Key = System.Text.Encoding.ASCII.GetBytes(Key)
                .IV = System.Text.Encoding.ASCII.GetBytes(Key)
                .Mode = Security.Cryptography.CipherMode.ECB
                .Padding = Security.Cryptography.PaddingMode.None
            End With

            Dim iCryptoTransform As System.Security.Cryptography.ICryptoTransform = aesProvider.CreateDecryptor

            Dim encryptedData As Byte() = iCryptoTransform.TransformFinalBlock(Input, 0, Input.Length)


            bReturn = encryptedData

            iCryptoTransform = Nothing

        Catch ex As Exception
            bReturn = Input
        End Try

        Return bReturn
    End Function

    Public ReadOnly Property LastErrorCode As UM800LErrorCode
        Get
            Return ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End Get
    End Property

    Public ReadOnly Property LastErrorCodeName As String
        Get
            Return UM800LErrorCodeToName(LastErrorCode)
        End Get
    End Property

    Public Property WaitMultipleReplyTimeout As Integer
        Get
            Return m_oGNetPlus.WaitMultipleReplyTimeout
        End Get
        Set(value As Integer)
            m_oGNetPlus.WaitMultipleReplyTimeout = value
        End Set
    End Property

#Region "Custom"
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte) As Boolean
        Return m_oGNetPlus.Query(bFunction)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Query(ByVal bFunction As Byte, _
                          ByVal Params() As Byte, _
                          Optional iLength As Integer = -1, _
                          Optional iOffset As Integer = 0, _
                          Optional iTimeout As Integer = 0, _
                          Optional iReSendCmdTimeout As Integer = 0, _
                          Optional iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return m_oGNetPlus.Query(bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, _
                            ByVal bFunction As Byte, _
                            ByVal Params() As Byte, _
                            Optional iLength As Integer = -1, _
                            Optional iOffset As Integer = 0, _
                            Optional iTimeout As Integer = 0, _
                            Optional iReSendCmdTimeout As Integer = 0, _
                            Optional iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValuesCount() As Integer
        Return m_oGNetPlus.GetReplyValuesCount()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return m_oGNetPlus.GetReplyValuesSize(iIndex)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Friend Function GetReplyValues() As List(Of GNetBuffer)
        Return m_oGNetPlus.GetReplyValues()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value, iLength, iOffset)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value, iLength, iOffset)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue() As ByteBuffer
        Return m_oGNetPlus.GetReplyValue()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Byte(), _
                                  Optional ByVal iLength As Integer = -1, _
                                  Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value, iLength, iOffset)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

#End Region

End Class
End Namespace
