Namespace com.cyteren
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

    '=================================================
    '          Instance of UM800
    '=================================================

#Region "Variable - Instance of UM800"

#End Region

#Region "Variable - Firmware Constous"

#End Region


#Region "Variable - Protect"

#End Region

#Region "UHFReader - Frequency Setting"

#Region "UHFReader - Frequency Setting - SetFrequency FrequencyList/UHFFrequency"


    ''' <summary>
    ''' Writes a channel list in one of two ways. InRegister sends it straight to the radio one
    ''' frequency at a time; the other modes store it packed in EEPROM with its profile and count. A
    ''' Nothing, empty or too-long list sends nothing and returns False.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, oUHFFrequencyList As List(Of UHFFrequency)) As Boolean

        Dim bIsSetSuccess As Boolean = False
        Dim bParams() As Byte

        Const EEPROM_ADDRESS As Integer = &H26
        Dim bNumberOfActiveChannel As Byte
        Dim iProfileMaxFrequencyCount As Integer

        '(1)Check ProfileID, Update Channel if over
        iProfileMaxFrequencyCount = UHFFrequencyList.GetProfileMaxFrequencyCount(bProfileID)

        If Not oUHFFrequencyList Is Nothing Then
            If oUHFFrequencyList.Count > 0 Then
                If oUHFFrequencyList.Count <= iProfileMaxFrequencyCount Then

                    If iStoreInMemory = StoreInMemoryConstants.InRegister Then

                        ' A working copy is emptied as frequencies are sent, so the caller's list
                        ' is not consumed.
                        Dim oFullSortList As New List(Of UHFFrequency)
                        Dim bIsNewList As Boolean = True

                        oFullSortList.AddRange(oUHFFrequencyList)

                        '(3)Create FrequencyList, with 1st Frequency
                        'Add to FrequencyList, with others Frequency
                        While oFullSortList.Count > 0
                            Dim oSortOneFrequency As UHFFrequency
                            ' Int(Count * Rnd) yields an index from 0 to Count - 1, so frequencies
                            ' are sent in shuffled order. With 3 left and Rnd giving 0.7, index
                            ' Int(2.1) = 2 is taken.
                            oSortOneFrequency = oFullSortList.Item(Int(oFullSortList.Count * Rnd(Timer)))
                            oFullSortList.Remove(oSortOneFrequency)

                            ' With the newer command form, only the first frequency carries the
                            ' profile ID and later ones use the ToBytes(True) encoding. Otherwise
                            ' every frequency is encoded with the profile ID.
                            If m_bIsNewSetFrequencySupported Then
                                If bIsNewList Then
                                    bParams = oSortOneFrequency.ToBytes(bProfileID)
                                Else
                                    bParams = oSortOneFrequency.ToBytes(True)
                                End If
                            Else
                                bParams = oSortOneFrequency.ToBytes(bProfileID)
                            End If

                            ' The first frequency creates a new list on the device, and the rest
                            ' are appended to it.
                            If bIsNewList Then

                                bIsNewList = False
                                bIsSetSuccess = OperateFrequency(FrequencyOperationContstants.CreateFrequencyList, bParams)

                                ' On the older form, a list of exactly one frequency is also sent
                                ' as an add after the create, since no further frequency follows.
                                If Not m_bIsNewSetFrequencySupported Then

                                    If bIsSetSuccess AndAlso oFullSortList.Count = 0 Then 'Reader new FW will auto select active channel but for MARS--handling for await confirmation
                                        bIsSetSuccess = OperateFrequency(FrequencyOperationContstants.AddToFrequencyList, bParams)
                                    End If

                                End If

                            Else
                                ' Each command overwrites bIsSetSuccess, and the loop stops at the
                                ' first failed command.
                                bIsSetSuccess = OperateFrequency(FrequencyOperationContstants.AddToFrequencyList, bParams)
                            End If


                            bParams = Nothing

                            If Not bIsSetSuccess Then Exit While

                        End While

                    Else

                        bNumberOfActiveChannel = oUHFFrequencyList.Count
                        bParams = UHFFrequencyList.UHFFrequenciesToBytes(False, oUHFFrequencyList)
                        ' The packed list is written from EEPROM address &H26, directly after the
                        ' six hopping-timing bytes at &H20 to &H25.
                        bIsSetSuccess = SetEEPROM(EEPROM_ADDRESS, bParams.Length, bParams, 0)

                        If bIsSetSuccess AndAlso iStoreInMemory <> StoreInMemoryConstants.InRegister Then
                            ' SetFrequencyProfile stores profile and count at &H1E and copies
                            ' EEPROM to the register itself. For InEEPROMAndRegister a second copy
                            ' follows.
                            bIsSetSuccess = SetFrequencyProfile(bProfileID, bNumberOfActiveChannel)

                            If bIsSetSuccess AndAlso iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                                bIsSetSuccess = UpdateEEPRomToRegister()
                            End If
                        End If

                    End If

                End If
            End If
        End If

        Return bIsSetSuccess

    End Function

    ''' <summary>
    ''' Collects the given frequencies into a profile list and hands it to the list overload. With
    ''' no frequencies, or Nothing, the list stays empty and the result is False.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ParamArray oUHFFrequencies() As UHFFrequency) As Boolean
        Dim oUHFFrequencyList As New UHFFrequencyList(bProfileID)
        If Not oUHFFrequencies Is Nothing Then
            oUHFFrequencyList.AddRange(oUHFFrequencies)
        End If
        SetFrequency = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)
        oUHFFrequencyList.Clear()
    End Function

    ''' <summary>
    ''' Builds the list from start, end and step via createFrequencyList and sends it without
    ''' touching hopping timing.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, dblStartFrequency As Double, dblEndFrequency As Double, dblIncrementFrequency As Double, iRSSIThreshHold As Integer) As Boolean
        Dim oUHFFrequencyList As UHFFrequencyList
        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        SetFrequency = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)
        oUHFFrequencyList.Clear()
    End Function

    ''' <summary>
    ''' Same list as the previous overload, plus hopping timing. InEEPROMAndRegister becomes
    ''' InEEPROM, so list and timing both land in EEPROM first and one UpdateEEPRomToRegister at the
    ''' end copies them to the register. A failure at any step skips the steps after it.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, dblStartFrequency As Double, dblEndFrequency As Double, dblIncrementFrequency As Double, iRSSIThreshHold As Integer, iListeningTime As Integer, iMaxAllocationTime As Integer, iIdleTime As Integer) As Boolean
        Dim bIsUpdateEEPromToRegister As Boolean
        '(0)Check Params
        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            bIsUpdateEEPromToRegister = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If

        '(1)Create FrequencyList by setStartFrequency and bIncrementFrequency as Hex
        SetFrequency = SetFrequency(iStoreInMemory, bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)

        '(2)SetFrequencyHoppingPara()
        If SetFrequency Then
            SetFrequency = SetFrequencyHoppingParameters(iStoreInMemory, iListeningTime, iMaxAllocationTime, iIdleTime)
        End If

        If bIsUpdateEEPromToRegister Then
            If SetFrequency Then
                SetFrequency = UpdateEEPRomToRegister()
            End If
        End If

    End Function

    ''' <summary>
    ''' Takes profile, channels and hopping timing from one UHFFrequencyList, with the same
    ''' EEPROM-first handling of InEEPROMAndRegister. The list must not be Nothing, since its
    ''' ProfileID is read before any check.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, oUHFFrequencyList As UHFFrequencyList) As Boolean
        Dim bIsUpdateEEPromToRegister As Boolean
        '(0)Check Params
        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            bIsUpdateEEPromToRegister = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If

        '(1)Create FrequencyList by setStartFrequency and bIncrementFrequency as Hex
        SetFrequency = SetFrequency(iStoreInMemory, oUHFFrequencyList.ProfileID, oUHFFrequencyList)

        '(2)SetFrequencyHoppingPara()
        If SetFrequency Then
            With oUHFFrequencyList
                SetFrequency = SetFrequencyHoppingParameters(iStoreInMemory, .ListeningTime, .MaxAllocationTime, .IdleTime)
            End With
        End If

        If bIsUpdateEEPromToRegister Then
            If SetFrequency Then
                SetFrequency = UpdateEEPRomToRegister()
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends the list that createFrequencyList builds for the profile, including its timing,
    ''' through the overload above.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean
        Dim oUHFFrequencyList As UHFFrequencyList
        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID)
        SetFrequency = SetFrequency(iStoreInMemory, oUHFFrequencyList)
    End Function

#End Region

    ''' <summary>
    ''' Sends command 65 with the operation code as first byte and the parameters after it. Params
    ''' {A, B} become {op, A, B}; with no params only {op} is sent.
    ''' </summary>
    Private Function OperateFrequency(bOperation As FrequencyOperationContstants, _
                                      Optional ByVal bParams() As Byte = Nothing) As Boolean

        Dim bAllParams() As Byte

        If bParams Is Nothing Then
            ReDim bAllParams(0)
        Else
            ReDim bAllParams(bParams.Length)
            System.Array.Copy(bParams, 0, bAllParams, 1, bParams.Length)
        End If

        bAllParams(0) = bOperation

        OperateFrequency = m_oGNetPlus.Query(65, bAllParams, -1, 0, 0, 0, -1)

        bAllParams = Nothing

    End Function

#Region "UHFReader - Frequency Setting - SetFrequencyHoppingParameters"

    ''' <summary>
    ''' Packs three 16-bit timing values into six bytes. The EEPROM copy is stored high byte first
    ''' and the register copy low byte first: 300 (&amp;H012C) becomes 01 2C for EEPROM and 2C 01
    ''' for the register.
    ''' </summary>
    Public Function SetFrequencyHoppingParameters(iStoreInMemory As StoreInMemoryConstants, _
                                                  iListeningTime As Integer, _
                                                  iMaxAllocationTime As Integer, _
                                                  iIdleTime As Integer) As Boolean

        Dim bParams(5) As Byte '2 byte * 3 group = 6 byte array
        Const EEPROM_ADDRESS As Integer = &H20 '32
        Dim I1 As Integer = 0
        Dim I2 As Integer = 1

        ' Swapping the two indices is what flips the byte order for the register form.
        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            I1 = 1
            I2 = 0
        End If

        ' Only the low 16 bits of each value are kept, so 70000 (&H11170) is stored as &H1170.
        bParams(0 + I2) = iListeningTime And &HFF
        bParams(0 + I1) = (iListeningTime >> 8) And &HFF
        bParams(2 + I2) = iMaxAllocationTime And &HFF
        bParams(2 + I1) = (iMaxAllocationTime >> 8) And &HFF
        bParams(4 + I2) = iIdleTime And &HFF
        bParams(4 + I1) = (iIdleTime >> 8) And &HFF

        ' InRegister goes straight to the device through OperateFrequency. The other modes write
        ' EEPROM, and only InEEPROMAndRegister also copies it to the register.
        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            SetFrequencyHoppingParameters = OperateFrequency(FrequencyOperationContstants.SetFrequencyHoppingParameters, bParams)
        Else

            SetFrequencyHoppingParameters = SetEEPROM(EEPROM_ADDRESS, bParams.Length, bParams, 0)

            If SetFrequencyHoppingParameters Then
                If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                    SetFrequencyHoppingParameters = UpdateEEPRomToRegister()
                End If

            End If
        End If

        bParams = Nothing

    End Function


#End Region

#Region "UHFReader - Frequency Setting - SetFrequencyProfile"

    ''' <summary>
    ''' Stores profile ID and channel count in the two bytes at &amp;H1E and &amp;H1F. It then
    ''' always copies EEPROM to the register, whatever mode the caller used.
    ''' </summary>
    Private Function SetFrequencyProfile(bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, bNumberOfActiveChannels As Byte) As Boolean

        Dim bParams(1) As Byte
        Const EEPROM_ADDRESS As Integer = &H1E '30

        bParams(0) = bProfileID
        bParams(1) = bNumberOfActiveChannels

        SetFrequencyProfile = SetEEPROM(EEPROM_ADDRESS, bParams.Length, bParams, 0)

        If SetFrequencyProfile Then
            SetFrequencyProfile = UpdateEEPRomToRegister()
        End If

        bParams = Nothing
    End Function

#End Region

#End Region

#Region "Sub SendUHFMarsCommand - Device Info, Marcs"


#Region "Sub SendUHFMarsCommand - Device Info, Marcs - Firmware/Hardware Version"

    ''' <summary>
    ''' Reads one version string from the device with QueryEx command 16 and returns Nothing when
    ''' the query or reply read fails. Any index above Hardware is treated as Firmware.
    ''' </summary>
    Private Function GetDeviceVersion(bAddress As Byte, bIndex As DeviceVersionIndexConstants) As String
        Dim szDeviceVersion As String = Nothing

        With m_oGNetPlus
            If DeviceVersionIndexConstants.Hardware < bIndex Then bIndex = DeviceVersionIndexConstants.Firmware

            If .QueryEx(bAddress, 16, bIndex) Then
                If .GetReplyValue(szDeviceVersion) Then
                    ' The reply may be padded with NUL characters, and everything from the first
                    ' one on is cut, so "1.2" followed by NULs becomes "1.2".
                    Dim I1 As Integer = InStr(szDeviceVersion, Chr(0))
                    If I1 > 0 Then szDeviceVersion = Mid(szDeviceVersion, 1, I1 - 1)
                End If
            End If
        End With

        Return szDeviceVersion

    End Function

    ''' <summary>
    ''' Goes through the cached GetDeviceInfo, so repeated calls within the timeout do not query the
    ''' device. Returns Nothing if the info can't be read.
    ''' </summary>
    Private Function GetDeviceInfoVersion(bAddress As Byte, bIndex As DeviceVersionIndexConstants) As String
        Dim szDeviceVersion As String = Nothing
        Dim oDeviceInfo As DeviceInfo = GetDeviceInfo(bAddress)

        If Not oDeviceInfo Is Nothing Then
            With oDeviceInfo
                If bIndex = DeviceVersionIndexConstants.Hardware Then
                    szDeviceVersion = .HardwardVersion
                Else
                    szDeviceVersion = .ROMFullVersion
                End If
            End With
        End If

        Return szDeviceVersion
    End Function

#Region "Sub SendUHFMarsCommand - Device Info, Marcs - Firmware Version"

    Public Function GetFirmwareVersion(bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Firmware)
    End Function

    ''' <summary>
    ''' The parameterless overloads use the address currently selected on the transport.
    ''' </summary>
    Public Function GetFirmwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Firmware)
    End Function

#End Region

#Region "Sub SendUHFMarsCommand - Device Info, Marcs - Hardware Version"


    Public Function GetHardwareVersion(bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Hardware)
    End Function

    Public Function GetHardwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Hardware)
    End Function

#End Region

#End Region

#Region "Sub SendUHFMarsCommand - Device Info, Marcs - GetDeviceInfo"

    ''' <summary>
    ''' Returns True only when both strings were read. On failure both outputs are set to Nothing.
    ''' </summary>
    Public Function GetDeviceInfo(ByRef szFirmware As String, ByRef szHardware As String) As Boolean

        Dim oDeviceInfo As DeviceInfo

        oDeviceInfo = GetDeviceInfo()

        If Not oDeviceInfo Is Nothing Then
            With oDeviceInfo
                szFirmware = .ROMFullVersion
                szHardware = .HardwardVersion
            End With
        Else
            szFirmware = Nothing
            szHardware = Nothing
        End If

        Return Not oDeviceInfo Is Nothing
    End Function
    Public Function GetDeviceInfo() As DeviceInfo
        Return GetDeviceInfo(m_oGNetPlus.CurrentAddress)
    End Function

    ''' <summary>
    ''' Returns cached info for the same address until the timer expires. With the port closed it
    ''' clears the cache and returns Nothing without querying. Hardware is requested only after
    ''' firmware was read; if either is missing, Nothing is cached, forcing a new query next call.
    ''' </summary>
    Public Function GetDeviceInfo(bAddress As Byte) As DeviceInfo

        Dim oDeviceInfo As DeviceInfo = Nothing
        Dim szFirmware As String = Nothing
        Dim szHardware As String = Nothing

        If Not m_oGNetPlus.PortOpen Then
            m_oDeviceInfo = Nothing
        Else
            If m_oGetDeviceInfoTimeout.IsTimeout OrElse m_iDeviceInfoOfAddress <> bAddress Then
                m_oDeviceInfo = Nothing
            End If
            If m_oDeviceInfo Is Nothing Then

                szFirmware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Firmware)
                If Not szFirmware Is Nothing Then
                    szHardware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Hardware)
                End If

                If Not szFirmware Is Nothing AndAlso Not szHardware Is Nothing Then
                    oDeviceInfo = New DeviceInfo(szFirmware, szHardware)
                End If

                m_iDeviceInfoOfAddress = bAddress
                m_oDeviceInfo = oDeviceInfo
                ' The timer restarts after every query, successful or not.
                m_oGetDeviceInfoTimeout.Reset()
            Else
                oDeviceInfo = m_oDeviceInfo
            End If

        End If

        Return oDeviceInfo

    End Function

#End Region

#End Region

#Region "UHF Sensitivity"

#Region "UHF Sensitivity - SetUM800LBaudrate"

    ''' <summary>
    ''' Maps a supported rate to its device code, writes it to EEPROM byte &amp;H10, then applies
    ''' it. Rates outside the table leave the code at 0, so nothing is sent and False is returned;
    ''' 14400, for example, returns False.
    ''' </summary>
    Public Function SetUM800LBaudrate(iBaudrate As Integer) As Boolean
        Dim bIsSetBaudrate As Boolean
        Dim bBaudrate As Byte

        bBaudrate = 0

        Select Case iBaudrate

            Case 2400
                bBaudrate = 4
            Case 4800
                bBaudrate = 5
            Case 9600
                bBaudrate = 6
            Case 19200
                bBaudrate = 7
            Case 38400
                bBaudrate = 8
            Case 57600
                bBaudrate = 9
            Case 115200
                ' The highest rate uses &HFF. ToUM800LBaudrate maps it back, as it does any code
                ' outside 4 to 9.
                bBaudrate = &HFF

        End Select

        If bBaudrate Then
            bIsSetBaudrate = SetEEPROM(&H10, bBaudrate)
            ' This copy runs only after a successful write, and it is given the new rate as well.
            If bIsSetBaudrate Then bIsSetBaudrate = UpdateEEPRomToRegister(-1, iBaudrate)
        End If

        Return bIsSetBaudrate

    End Function

#End Region

#Region "UHF Sensitivity - SByteToInteger"

    ''' <summary>
    ''' Reads the byte as two's complement: 200 becomes -56, and 127 stays 127.
    ''' </summary>
    Private Function SByteToInteger(bValue As Byte) As Integer

        SByteToInteger = bValue

        If 127 < SByteToInteger Then
            SByteToInteger -= 256
        End If

    End Function

#End Region

#Region "UHF Sensitivity - IntegerToSByte"

    ''' <summary>
    ''' Reverse of SByteToInteger, so -56 becomes 200. Values outside -256 to 255 keep only their
    ''' low 8 bits, so 300 becomes 44.
    ''' </summary>
    Private Function IntegerToSByte(iValue As Integer) As Byte

        If iValue < 0 Then iValue += 256

        Try
            IntegerToSByte = iValue And &HFF
        Catch oExcep As Exception

        End Try
    End Function

#End Region

#Region "UHF Sensitivity - RF Sensitivity"

    ''' <summary>
    ''' Register form of a signed sensitivity value; -20 is sent as 236.
    ''' </summary>
    Private Function RFSensitivityToRegister(Value As Integer) As Integer
        Return IntegerToSByte(Value)
    End Function

    Private Function RFSensitivityToValue(RegisterValue As Integer) As Integer
        Return SByteToInteger(RegisterValue)
    End Function

    ''' <summary>
    ''' Finds the sensitivities the device accepts by stepping down from 0. Each request is answered
    ''' with the value actually taken; that value is recorded and the next request is one below it.
    ''' A higher answer, a failed set, a closed port or passing -128 ends the scan. The list is
    ''' ascending, and the original sensitivity is restored afterwards.
    ''' </summary>
    Public Function GetSensitivityList() As List(Of Integer)
        Dim iListList As New List(Of Integer)
        Dim iCurrentSensitivity As Integer
        Dim bIsSuccess As Boolean
        Dim iDesMaxSensitivity As Integer
        Dim iDesMinSensitivity As Integer
        Dim szDeviceInfo As String

        szDeviceInfo = GetFirmwareVersion()                                 '2016-3-8
        ' The cache is used only for the same non-Nothing firmware string, so a device whose
        ' firmware can't be read is scanned every time.
        If Not m_iLastSensitivitys Is Nothing AndAlso Not szDeviceInfo Is Nothing AndAlso szDeviceInfo = m_szLastSensitivityDeviceInfo Then  '2016-3-8
            iListList.AddRange(m_iLastSensitivitys)
        Else
            m_iLastSensitivitys = Nothing                                   '2016-3-8

            iDesMinSensitivity = 0
            iDesMaxSensitivity = 1

            ' The current value is read first so the scan can put it back. If this read fails, the
            ' result is an empty list.
            If GetSensitivity(False, iCurrentSensitivity) Then

                '(1)Decrease Sensitivity
                While iDesMinSensitivity < iDesMaxSensitivity AndAlso iDesMinSensitivity >= -128

                    If Not m_oGNetPlus.PortOpen Then Exit While

                    ' iDesMaxSensitivity receives the value the device reports after the set.
                    bIsSuccess = SetSensitivity(iDesMinSensitivity, False, iDesMaxSensitivity)
                    If Not bIsSuccess Then Exit While

                    ' An answer above the request means the device went no lower. Example with
                    ' steps 0, -5, -10: requests 0, -1, -6 give 0, -5, -10. Then -11 is answered
                    ' with -10, and the scan stops with {-10, -5, 0}.
                    If iDesMinSensitivity < iDesMaxSensitivity Then     'add flag 14-09-24 for Gsp-212 sensitivity setting's response value is error ex: 9 -> 13
                        Exit While
                    End If

                    ' Inserting at the front while stepping down keeps the list in ascending
                    ' order.
                    iListList.Insert(0, iDesMaxSensitivity)

                    'Decrease Sensitivity
                    iDesMinSensitivity = iDesMaxSensitivity - 1
                End While

                ' Only a scan that ended without a failed set is cached; the restore follows either way.
                If bIsSuccess Then
                    '2016-3-8
                    With iListList
                        If .Count > 0 Then
                            ' An empty result is not cached, so the next call scans again.
                            ReDim m_iLastSensitivitys(.Count - 1)
                            For iDesMaxSensitivity = 0 To .Count - 1
                                m_iLastSensitivitys(iDesMaxSensitivity) = .Item(iDesMaxSensitivity)
                            Next
                        End If
                    End With

                    m_szLastSensitivityDeviceInfo = szDeviceInfo
                    '2016-3-8

                    bIsSuccess = SetSensitivity(iCurrentSensitivity, False, iDesMaxSensitivity)
                    ' The restore is tried once more if the first attempt fails.
                    If Not bIsSuccess Then
                        bIsSuccess = SetSensitivity(iCurrentSensitivity, False, iDesMaxSensitivity)
                    End If
                Else
                    SetSensitivity(iCurrentSensitivity, False, iDesMaxSensitivity)
                End If

            End If
        End If

        Return iListList

    End Function

    ''' <summary>
    ''' Reads the sensitivity from EEPROM byte &amp;H1, or from the device through command 89 sent
    ''' with twelve zero bytes. In the device case, byte 11 of a reply of at least 12 bytes holds
    ''' the value. Any exception is swallowed and gives False.
    ''' </summary>
    Public Function GetSensitivity(bIsFromEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        GetSensitivity = False

        Try
            Dim bBuffer() As Byte, bReplyValue() As Byte

            With m_oGNetPlus
                If bIsFromEEPRom Then
                    ReDim bReplyValue(0)
                    GetSensitivity = GetEEPROM(&H1, 1, bReplyValue, 0)

                    If GetSensitivity Then
                        iCurrentSensitivity = RFSensitivityToValue(bReplyValue(0))
                    End If

                Else
                    ReDim bBuffer(11)
                    GetSensitivity = .Query(89, bBuffer, -1, 0, 0, 0, -1)
                    If GetSensitivity Then
                        GetSensitivity = False
                        bReplyValue = Nothing
                        If .GetReplyValue(bReplyValue, -1, 0) Then
                            If Not bReplyValue Is Nothing Then
                                If bReplyValue.Length >= 12 Then
                                    iCurrentSensitivity = RFSensitivityToValue(bReplyValue(11))
                                    GetSensitivity = True
                                End If
                            End If
                        End If
                    End If
                End If


            End With

        Catch oExcep As Exception

        End Try

    End Function

    ''' <summary>
    ''' Optionally writes EEPROM byte &amp;H1 first; if that fails, the device is not touched. It
    ''' then sends command 89 with byte 10 = 1 and byte 11 = the value. Byte 11 of the reply is
    ''' returned in iCurrentSensitivity, since the device may take a different value than asked.
    ''' </summary>
    Public Function SetSensitivity(iNewValue As Integer, bIsWriteEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        SetSensitivity = False

        Try
            Dim bBuffer() As Byte, bReplyValue() As Byte

            With m_oGNetPlus
                SetSensitivity = True
                iNewValue = RFSensitivityToRegister(iNewValue)  'GSP212 Reader TX/RX Sensitivity threshold range is between 126 ~ (-127)

                If bIsWriteEEPRom Then
                    ReDim bBuffer(0)
                    bBuffer(0) = iNewValue And &HFF
                    SetSensitivity = SetEEPROM(&H1, 1, bBuffer, 0)
                End If

                If SetSensitivity Then
                    ReDim bBuffer(11)
                    bBuffer(10) = 1
                    bBuffer(11) = iNewValue And &HFF
                    SetSensitivity = .Query(89, bBuffer, -1, 0, 0, 0, -1)
                    If SetSensitivity Then
                        SetSensitivity = False
                        bReplyValue = Nothing
                        If .GetReplyValue(bReplyValue, -1, 0) Then
                            If Not bReplyValue Is Nothing Then
                                If bReplyValue.Length >= 12 Then
                                    iCurrentSensitivity = RFSensitivityToValue(bReplyValue(11))
                                    SetSensitivity = True
                                End If
                            End If
                        End If
                    End If
                End If
            End With

        Catch oExcep As Exception
            SetSensitivity = False
        End Try

    End Function

#End Region

#End Region

#Region "Sub SendUHFMarsCommand - Device Info, Marcs - Get Mars Parameter"


    ''' <summary>
    ''' Sends the same all-zero command 89 request that GetSensitivity uses for reading and returns
    ''' the whole reply unparsed. bGen2Settings is Nothing on failure.
    ''' </summary>
    Public Function GetConfigGen2Settings(ByRef bGen2Settings() As Byte) As Boolean

        GetConfigGen2Settings = False

        Dim bParams(11) As Byte
        bGen2Settings = Nothing

        With m_oGNetPlus

            If .Query(89, bParams, -1, 0, 0, 0, -1) Then

                If .GetReplyValue(bGen2Settings, -1, 0) Then

                    GetConfigGen2Settings = True
                End If
            End If

        End With

    End Function

#End Region

#Region "Sub SendUHFMarsCommand - Device Info, GetRFChipRegister, Marcs - ConfigUHFChain"

    ''' <summary>
    ''' Returns -1 when either register read fails. Otherwise the high nibble of register &amp;H13
    ''' picks one of two tables, and the low three bits of register &amp;HA pick the entry. High
    ''' &amp;H5x with low &amp;H02 gives 90; any other high value with low &amp;H02 gives 18.
    ''' </summary>
    Public Function GetGValue() As Integer

        Dim bHigValue As Byte, bLowValue As Byte
        GetGValue = -1

        If GetRegisterValue(&HA, bLowValue) Then '0xA: Low reg value
            If GetRegisterValue(&H13, bHigValue) Then '0x13: High reg value

                If bHigValue = 0 Or bLowValue = 0 Then
                    GetGValue = 0

                ElseIf (bHigValue And &HF0) = &H50 Then

                    Select Case bLowValue And &H7
                        Case &H0
                            GetGValue = 26
                        Case &H1
                            GetGValue = 10
                        Case &H2
                            GetGValue = 90
                        Case &H3
                            GetGValue = 26
                        Case &H4
                            GetGValue = 46
                        Case &H5
                            GetGValue = 25
                        Case &H6
                            GetGValue = 46
                        Case &H7
                            GetGValue = 25
                    End Select

                Else

                    Select Case bLowValue And &H7
                        Case &H0
                            GetGValue = 23
                        Case &H1
                            GetGValue = 9
                        Case &H2
                            GetGValue = 18
                        Case &H3
                            GetGValue = 7
                        Case &H4
                            GetGValue = 42
                        Case &H5
                            GetGValue = 23
                        Case &H6
                            GetGValue = 42
                        Case &H7
                            GetGValue = 23
                    End Select

                End If

            End If
        End If


    End Function

    ''' <summary>
    ''' Tries the register read up to five times, with 20 ms between tries and none after the last.
    ''' Returns the byte value 0 to 255, or -1 if all five fail.
    ''' </summary>
    Private Function GetRFChipRegister(iAddress As Integer) As Integer

        Dim bValue As Byte
        Dim I1 As Integer = -1
        Dim I2 As Integer = 1

        Do
            If GetRegisterValue(iAddress And &HFF, bValue) Then
                I1 = bValue
                Exit Do
            End If

            If I2 < 5 Then
                Threading.Thread.Sleep(20)
            End If

            I2 += 1
        Loop While I2 <= 5

        GetRFChipRegister = I1

    End Function

#End Region

#Region "UHF - Device Info, Marcs - G Value"


    ''' <summary>
    ''' Works out the reflected-power gain from the chip's filter settings. It saves two bytes at
    ''' &amp;H8000, which the RAM overload of GetEEPROM treats as RAM offset 0, and writes two fixed
    ''' bytes there. It then runs RadioTestContinuousWave, reads chip registers, writes the saved
    ''' bytes back and restarts the timer. If the first read fails, nothing changes and 26 is
    ''' returned.
    ''' </summary>
    Public Function GetReflectPowerGValue() As Integer

        Const EEPROM_ADDRESS As Integer = &H8000
        Const EEPROM_LEN As Integer = 2

        Dim I2 As Integer = -1

        Dim I1 As Integer

        Dim iDefaultGValue As Integer = 26

        Dim bReplyValue(EEPROM_LEN - 1) As Byte

        Dim bBuffer() As Byte

        Dim bExit As Boolean

        bExit = GetEEPROM(EEPROM_ADDRESS, EEPROM_LEN, bReplyValue, 0)

        If bExit Then

            ReDim bBuffer(EEPROM_LEN - 1)

            bBuffer(0) = &HC
            bBuffer(1) = &HA6

            SetEEPROM(EEPROM_ADDRESS, EEPROM_LEN, bBuffer, 0)

            RadioTestContinuousWave(915)

            '0x0D: Device
            I1 = GetRFChipRegister(13)
            ' A failed read of register 13 leaves I2 at -1, which skips the selection and keeps
            ' 26.
            If 0 <= I1 Then
                '0x0D: 3rd bit set
                ' 0x0A: BB_LP_CNTL1
                '    0: BB_LPF_ODD_BW[1:0] = 00 , BB_LPF_EVEN_BW[1:0] = 11 (21.5Mhz)
                '    1: BB_LPF_ODD_BW[1:0] = 01 , BB_LPF_EVEN_BW[1:0] = 10 (28.6Mhz)
                '    1: BB_LPF_ODD_BW[1:0] = 11 , BB_LPF_EVEN_BW[1:0] = 00 (43Mhz)
                ' 0x22: BB_LP_CNTL2
                '   17: BB_LPF_ODD_C[4:0] = 10001 (21.5Mhz)
                '   12: BB_LPF_ODD_C[4:0] = 01100 (28.6Mhz)
                '    0: BB_LPF_ODD_C[4:0] = 00000 (43Mhz)
                I2 = GetRFChipRegister(10)
            End If
            If 0 <= I2 Then
                I2 = I2 And &H3
                ' Bit 2 of register 13 chooses between the two register combinations.
                If I1 And &H4 Then
                    Dim I3 As Integer
                    I3 = GetRFChipRegister(&H22)
                    If 0 <= I3 Then
                        I3 = I3 And &H3F
                        ' Combinations not listed keep the default: I2 = 1 with I3 = &HE gives 50,
                        ' while I2 = 1 with I3 = 0 keeps 26.
                        If I2 = 0 AndAlso I3 = &H11 Then
                            iDefaultGValue = 26

                        ElseIf I2 = &H1 AndAlso I3 = &HE Then
                            iDefaultGValue = 50

                        ElseIf I2 = &H3 AndAlso I3 = &HC Then
                            iDefaultGValue = 90

                        ElseIf I2 = &H3 AndAlso I3 = &H0 Then
                            iDefaultGValue = 160
                        End If
                    End If
                Else
                    ' This branch starts from 17 instead of 26 and uses bit 6 of register &H4 with
                    ' the low bits of register &HA. I2 = 2 with bit 6 set gives 286.
                    iDefaultGValue = 17
                    ' 0x04:  DES_MOD_TEST
                    I1 = GetRFChipRegister(&H4)
                    If 0 <= I1 Then
                        I1 = I1 And &H40
                        If I2 = &H1 AndAlso I1 = &H0 Then
                            iDefaultGValue = 17

                        ElseIf I2 = &H0 AndAlso I1 = &H0 Then
                            iDefaultGValue = 40

                        ElseIf I2 = &H2 AndAlso I1 = &H0 Then
                            iDefaultGValue = 129
                        ElseIf I2 = &H2 AndAlso Not I1 = &H0 Then
                            iDefaultGValue = 286
                        End If
                    End If
                End If
            End If

            With m_oReflectPowerGValueTimeout
                ' The saved bytes are put back whenever the first read succeeded, even if the
                ' register reads failed.
                SetEEPROM(EEPROM_ADDRESS, EEPROM_LEN, bReplyValue, 0)
                .Reset()
            End With

        End If

        Return iDefaultGValue

    End Function

    ''' <summary>
    ''' Measures reflected signal at one frequency in kHz. The gain is refreshed first when it is -1
    ''' or its timer has run out. The request is then sent up to five times with 20 ms between
    ''' tries, and the first reply of at least two bytes gives signed in-phase and quadrature
    ''' levels. Returns Nothing if every try fails.
    ''' </summary>
    Public Function GetReflectPower(iFrequencyKHz As Integer) As ReflectPowerInfo
        GetReflectPower = Nothing

        If -1 = m_iReflectPowerGValue OrElse m_oReflectPowerGValueTimeout.IsTimeout Then
            m_iReflectPowerGValue = GetReflectPowerGValue()
        End If

        If Not -1 = m_iReflectPowerGValue Then
            ' BitConverter gives little-endian bytes on a little-endian host, and reversing puts
            ' them high byte first. 915000 kHz (&HDF638) becomes 00 0D F6 38.
            Dim bBuffer As Byte() = BitConverter.GetBytes(iFrequencyKHz)
            Array.Reverse(bBuffer)

            ' The top byte is replaced by 2, in the leading-byte position OperateFrequency uses
            ' for its operation. Only the low 24 bits of the frequency are sent, so 915000 goes
            ' out as 02 0D F6 38.
            bBuffer(0) = 2

            With m_oGNetPlus
                Dim iQuery As Integer = 1
                Do
                    If .Query(65, bBuffer, -1, 0, 0, 0, -1) Then
                        Dim bReplyValueData() As Byte = Nothing
                        If .GetReplyValue(bReplyValueData, -1, 0) Then
                            If Not bReplyValueData Is Nothing AndAlso 2 <= bReplyValueData.Length Then
                                Dim iInphase, iQuadrature As Integer
                                iInphase = SByteToInteger(bReplyValueData(0))
                                iQuadrature = SByteToInteger(bReplyValueData(1))
                                GetReflectPower = New ReflectPowerInfo(iFrequencyKHz, iInphase, iQuadrature, m_iReflectPowerGValue)
                                Exit Do
                            End If
                        End If
                    End If
                    'Referto pc200 Read Retry algorithm; 
                    'for 1st time Command fail; during retry, put 20ms delay
                    If iQuery < 5 Then
                        Threading.Thread.Sleep(20)
                    End If
                    iQuery += 1
                Loop While iQuery <= 5
            End With

        End If

        ' The timer restarts after every call, including failed ones, so frequent calls keep the
        ' cached gain from expiring.
        m_oReflectPowerGValueTimeout.Reset()

    End Function

    ''' <summary>
    ''' Both levels are -1 and the result is False when the measurement fails.
    ''' </summary>
    Public Function ReflectPowerRadar(iFrequencyKHz As Integer, ByRef iLevelI As Integer, ByRef iLevelQ As Integer) As Boolean

        'For Compatibility Old GS-200 Radar
        iLevelI = -1
        iLevelQ = -1


        Dim oReflectPowerInfo As ReflectPowerInfo
        oReflectPowerInfo = GetReflectPower(iFrequencyKHz)

        If Not oReflectPowerInfo Is Nothing Then

            With oReflectPowerInfo
                iLevelI = .Inphase
                iLevelQ = .Quadrature
            End With
            Return True

        End If
    End Function

#End Region

#Region "UHF - Devide Info, Marcs - Read/Write Register"

    ''' <summary>
    ''' Sends command 28 with one register number and reads a single byte back. bValue is preset to
    ''' &amp;HFF, so a failed query leaves that value.
    ''' </summary>
    Public Function GetRegisterValue(bRegister As Byte, ByRef bValue As Byte) As Boolean
        Dim bIsSuccess As Boolean
        bValue = &HFF 'invalid value

        With m_oGNetPlus
            bIsSuccess = .Query(28, bRegister)

            If bIsSuccess Then
                bIsSuccess = .GetReplyValue(bValue)
            End If
        End With
        GetRegisterValue = bIsSuccess

    End Function

    ''' <summary>
    ''' Sends command 27 with {register, value}. Only the success of the query is reported; no reply
    ''' value is read.
    ''' </summary>
    Public Function SetRegisterValue(bRegister As Byte, bValue As Byte) As Boolean

        Dim bParams() As Byte

        ReDim bParams(1)
        bParams(0) = bRegister
        bParams(1) = bValue

        Return m_oGNetPlus.Query(27, bParams, -1, 0, 0, 0, -1)

    End Function

#End Region

#Region "UHF - Main Frequency"


    ''' <summary>
    ''' Reads register 22 with the same command 28 as GetRegisterValue, but takes a multi-byte
    ''' reply. The low 23 bits hold a 10-bit fraction, a 10-bit integer part and a 3-bit index into
    ''' m_iUHFMainRTable. The result is divider * (integer * 32 + fraction * 33), and any exception
    ''' gives False.
    ''' </summary>
    Public Function GetMainFrequency(ByRef iMainFrequencyKHz As Integer, ByRef iDividerKHz As Integer) As Boolean
        GetMainFrequency = False

        Dim bReplyValue() As Byte = Nothing

        Try
            With m_oGNetPlus
                If .Query(28, 22) Then
                    If .GetReplyValue(bReplyValue, -1, 0) Then
                        If Not bReplyValue Is Nothing Then

                            If bReplyValue.Length >= 3 Then

                                ' A 3-byte reply is padded with a zero byte so ToInt32 can read
                                ' four bytes.
                                If bReplyValue.Length < 4 Then
                                    ReDim Preserve bReplyValue(3)
                                End If

                                '(0) RX
                                Dim iValue As Integer
                                iValue = BitConverter.ToInt32(bReplyValue, 0)

                                Dim iNIntCh1 As Integer             '32
                                Dim iNFracCh1 As Integer            '33
                                Dim iRDiv As Integer                '2^(n-1) 
                                Dim iMainF As Integer               'IF=iNInt*32+iNFrac*33

                                iValue = iValue And &H7FFFFF        '(1)Unline Sign

                                ' Example: reply 05 08 10 gives &H100805, so the fraction is 5,
                                ' the integer part 2 and the index 1. With divider D at index 1,
                                ' the result is D * (2 * 32 + 5 * 33) = D * 229.
                                iNFracCh1 = iValue And &H3FF        '(2)Low  10 bit
                                iNIntCh1 = ((iValue >> 10) And &H3FF) '(3)High 10 bit
                                iRDiv = ((iValue >> 20) And &H7)

                                iRDiv = m_iUHFMainRTable(iRDiv)     '(3.2)Read table
                                iDividerKHz = iRDiv

                                iMainF = iRDiv * ((iNIntCh1 * 32) + (iNFracCh1 * 33))
                                iMainFrequencyKHz = iMainF
                                GetMainFrequency = True
                            End If

                        End If
                    End If
                End If

            End With

        Catch oExcep As Exception
            GetMainFrequency = False
        End Try

    End Function


#End Region

#Region "UHF - SetSecurityCode"

    ''' <summary>
    ''' Reads six EEPROM bytes from &amp;HA as text, cut at the first 0 or &amp;HFF byte, and keeps
    ''' a copy in m_szSecurityCode. On failure neither the output nor the field is changed.
    ''' </summary>
    Public Function GetSecurityCode(ByRef szSecurityCode As String) As Boolean

        GetSecurityCode = False

        Dim bData As String = Nothing

        Dim iSecCodeAddr As Byte = &HA

        If GetEEPROM(iSecCodeAddr, 6, bData) Then
            szSecurityCode = bData
            m_szSecurityCode = bData
            GetSecurityCode = True
        End If

    End Function

#End Region

#Region "Service - 2013/05/17-1"

    ''' <summary>
    ''' Closes the port and reports whether it reads back as closed. Returns False when there is no
    ''' transport.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Disconnect = False

        If Not m_oGNetPlus Is Nothing Then
            With m_oGNetPlus
                .PortOpen = False
                Disconnect = Not .PortOpen
            End With
        End If
    End Function

    ''' <summary>
    ''' Opens the port and reports whether it reads back as open. Returns False when there is no
    ''' transport.
    ''' </summary>
    Public Function Reconnect() As Boolean
        Reconnect = False

        If Not m_oGNetPlus Is Nothing Then
            With m_oGNetPlus
                .PortOpen = True
                Reconnect = .PortOpen
            End With
        End If
    End Function

#End Region

#Region "Property - Busy"

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return Not m_iBusy = 0
        End Get
    End Property

#End Region

#Region "Function - Operate Baudrate and String Types"

    ''' <summary>
    ''' Drops text from the first comma on, then text from "bps" on, matched case-insensitively.
    ''' "9600,n,8,1" gives 9600 and "115200BPS" gives 115200; a non-number gives 0.
    ''' </summary>
    Private Function ToBaudrate(szSettings As String) As Integer

        Dim iI1 As Integer
        Dim iBaudrate As Integer

        'Separate for Parity Bit
        iI1 = InStr(szSettings, ",")
        If 0 < iI1 Then
            szSettings = Left(szSettings, iI1 - 1)
        End If

        'Separate for "bps" Char
        iI1 = InStr(szSettings, "bps", CompareMethod.Text)
        If 0 < iI1 Then
            szSettings = Left(szSettings, iI1 - 1)
        End If

        'Separate for Baudrate data type
        Integer.TryParse(szSettings, iBaudrate)

        Return iBaudrate
    End Function

    ''' <summary>
    ''' Reverse of the table in SetUM800LBaudrate: codes 4 to 9 map to 2400 through 57600, and every
    ''' other code, including &amp;HFF, gives 115200.
    ''' </summary>
    Private Function ToUM800LBaudrate(bValue As Byte) As Integer
        Select Case bValue
            Case 4
                Return 2400
            Case 5
                Return 4800
            Case 6
                Return 9600
            Case 7
                Return 19200
            Case 8
                Return 38400
            Case 9
                Return 57600
            Case Else
                Return 115200
        End Select
    End Function

#End Region

#Region "UHFReader - EEPRom - EEPROM Reader"

    ''' <summary>
    ''' Reads a block in chunks of up to iMaxEEPRomReadLen bytes. Each request is address high byte,
    ''' low byte and, for a chunk size above zero, a count; otherwise only the address is sent and
    ''' one byte is read per request. A chunk counts only if the reply size equals the count, and
    ''' the first failure ends the read with False.
    ''' </summary>
    Private Function GetEEPROM(iMaxEEPRomReadLen As Integer, iAddress As Integer, iLength As Integer, ByVal bDatas() As Byte, iOffset As Integer) As Boolean

        Dim bBuffer() As Byte
        Dim iI1 As Integer, iEEPRomReadLen As Integer, iEEPRomReadAddressR As Integer, iEEPRomReadAddressE As Integer
        Dim iEEPRomSizeOf As Integer

        iEEPRomSizeOf = 0

        ' The length is cut to what fits in bDatas after iOffset: with 10 bytes, offset 4 and
        ' length 8, only 6 are read. A Nothing array gives length 0 and False.
        If Not bDatas Is Nothing Then
            iEEPRomSizeOf = iOffset + iLength

            If iEEPRomSizeOf > bDatas.Length Then
                iEEPRomSizeOf = bDatas.Length - iOffset
            Else
                iEEPRomSizeOf = iLength
            End If
        End If

        iLength = iEEPRomSizeOf

        GetEEPROM = False

        If iLength <= 0 Then Exit Function

        If iMaxEEPRomReadLen > 0 Then
            ReDim bBuffer(2)
            bBuffer(2) = 1
            iEEPRomReadLen = iMaxEEPRomReadLen
        Else
            ReDim bBuffer(1)
            iEEPRomReadLen = 1
        End If

        iEEPRomReadAddressE = iAddress + iLength - 1

        ' Example: address &H26, length 10 and chunk 4 read 4 bytes at &H26, 4 at &H2A and 2 at
        ' &H2E.
        For iEEPRomReadAddressR = iAddress To iEEPRomReadAddressE Step iEEPRomReadLen

            iI1 = iEEPRomReadAddressE - iEEPRomReadAddressR + 1 'C = D - E

            If iI1 > iEEPRomReadLen Then
                iI1 = iEEPRomReadLen
            End If

            bBuffer(0) = (iEEPRomReadAddressR >> 8) And &HFF
            bBuffer(1) = iEEPRomReadAddressR And &HFF
            If iMaxEEPRomReadLen > 0 Then bBuffer(2) = iI1

            With m_oGNetPlus
                GetEEPROM = False
                If .Query(36, bBuffer, -1, 0, 0, 0, -1) Then
                    If iI1 = .GetReplyValueSize() Then
                        ' Each chunk goes to the position in bDatas matching its distance from the
                        ' start address, plus iOffset.
                        GetEEPROM = .GetReplyValue(bDatas, iI1, iEEPRomReadAddressR - iAddress + iOffset)
                    End If
                End If
            End With

            If Not GetEEPROM Then
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads with the current chunk size. Until a read has once succeeded, a non-timeout failure
    ''' halves the size and retries, down to the single-byte form. From 64, tries go 32, 16, 8, 4,
    ''' 2, 1, then 0, and the first size that works is kept.
    ''' </summary>
    Public Function GetEEPROM(iAddress As Integer, iLength As Integer, ByVal bDatas() As Byte, iOffset As Integer) As Boolean

        Dim iMaxEEPRomReadLen As Integer
        iMaxEEPRomReadLen = m_iMaxEEPRomReadWriteLen

        GetEEPROM = GetEEPROM(iMaxEEPRomReadLen, iAddress, iLength, bDatas, iOffset)

        '2016-9-14
        If Not GetEEPROM Then
            If Not m_bIsSupportEEPRomReadLenChecked Then
                Do While 0 < iMaxEEPRomReadLen

                    ' A timeout stops the halving at once and leaves the stored size unchanged.
                    If m_oGNetPlus.LastErrorCode = Global.com.cyteren.GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then
                        Exit Do
                    End If

                    iMaxEEPRomReadLen >>= 1
                    GetEEPROM = GetEEPROM(iMaxEEPRomReadLen, iAddress, iLength, bDatas, iOffset)
                    If GetEEPROM Then
                        m_iMaxEEPRomReadWriteLen = iMaxEEPRomReadLen
                        Exit Do
                    End If
                Loop
            End If
        End If

        If GetEEPROM Then
            m_bIsSupportEEPRomReadLenChecked = True
        End If

    End Function

    ''' <summary>
    ''' Returns a new array of the bytes, or Nothing when the address is negative, the length is not
    ''' positive or the read fails.
    ''' </summary>
    Public Function GetEEPROM(iAddress As Integer, iLength As Integer) As Byte()

        If 0 <= iAddress AndAlso 0 < iLength Then
            Dim bDatas(iLength - 1) As Byte

            If GetEEPROM(iAddress, iLength, bDatas, 0) Then
                Return bDatas
            End If

        End If

    End Function

    ''' <summary>
    ''' Keeps the low 15 bits of the address and sets bit 15 for RAM. RAM address &amp;H10 becomes
    ''' &amp;H8010, and EEPROM address &amp;H8010 becomes &amp;H0010.
    ''' </summary>
    Public Function GetEEPROM(bIsFromRAM As Boolean, iAddress As Integer, iLength As Integer) As Byte()
        iAddress = iAddress And &H7FFF

        If bIsFromRAM Then
            iAddress = &H8000 Or iAddress
        End If

        Return GetEEPROM(iAddress, iLength)

    End Function

#End Region

#Region "UHFReader - EEPRom - EEPROM Reader"

    ''' <summary>
    ''' Reads up to four bytes into an Integer, low byte first by default. With bIsBigEndian the
    ''' bytes are reversed first, so 01 2C gives 300; missing upper bytes are zero-filled.
    ''' </summary>
    Public Function GetEEPROM(iAddress As Integer, iLength As Integer, ByRef iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean

        Dim bDatas(iLength - 1) As Byte

        GetEEPROM = GetEEPROM(iAddress, iLength, bDatas, 0)

        If GetEEPROM Then
            If bIsBigEndian AndAlso bDatas.Length > 1 Then
                System.Array.Reverse(bDatas)
            End If

            ReDim Preserve bDatas(3)
            iData = BitConverter.ToInt32(bDatas, 0)
        End If

    End Function

#End Region

#Region "UHFReader - EEPRom - EEPROM Reader - GetString"

    ''' <summary>
    ''' Reads iLength bytes and decodes them up to the first 0 or &amp;HFF byte with the system's
    ''' default ANSI code page, so 41 42 00 gives "AB". szData is Nothing when the read fails.
    ''' </summary>
    Public Function GetEEPROM(iAddress As Integer, iLength As Integer, ByRef szData As String) As Boolean

        szData = Nothing

        Dim bDatas(iLength - 1) As Byte
        Dim iStringLen As Integer
        Dim iI1 As Integer

        GetEEPROM = GetEEPROM(iAddress, iLength, bDatas, 0)

        If GetEEPROM Then
            iStringLen = iLength

            For iI1 = 0 To iLength - 1
                If bDatas(iI1) = 255 OrElse bDatas(iI1) = 0 Then
                    iStringLen = iI1
                    Exit For
                End If
            Next

            szData = System.Text.Encoding.Default.GetString(bDatas, 0, iStringLen)
        End If
    End Function

#End Region

#Region "UHFReader - EEPRom - EEPROM Reader - GetOneByte"


    ''' <summary>
    ''' Reads one byte in a single request, using the three-byte form with count 1 when multi-byte
    ''' reads are enabled. Unlike the chunked read, it neither checks the reply size nor falls back
    ''' to smaller sizes.
    ''' </summary>
    Public Function GetEEPROM(iAddress As Integer, ByRef bData As Byte) As Boolean


        GetEEPROM = False

        With m_oGNetPlus
            Dim bBuffer() As Byte
            If m_iMaxEEPRomReadWriteLen > 0 Then
                ReDim bBuffer(2)
                bBuffer(2) = 1
            Else
                ReDim bBuffer(1)
            End If
            bBuffer(0) = (iAddress >> 8) And &HFF
            bBuffer(1) = iAddress And &HFF
            If .Query(36, bBuffer, -1, 0, 0, 0, -1) Then
                If .GetReplyValue(bData) Then
                    GetEEPROM = True
                End If
            End If
        End With

    End Function

#End Region

#Region "UHF Firmware - SetEEPROM"

    ''' <summary>
    ''' Writes a block with command 34 in chunks of up to iMaxEEPRomWriteLen bytes, capped at
    ''' MAX_EEPROM_READ_WRITE_LEN. Each request is address high byte, low byte, then the data. The
    ''' length is cut to fit bDatas as in the read, and the first failed chunk ends the write with
    ''' False.
    ''' </summary>
    Private Function SetEEPROM(iMaxEEPRomWriteLen As Integer, iAddress As Integer, iLength As Integer, ByVal bDatas() As Byte, iOffset As Integer) As Boolean

        Dim bBuffer() As Byte
        Dim iI1 As Integer, iEEPRomWriteAddressR As Integer, iEEPRomWriteAddressE As Integer, iEEPRomWriteLen As Integer
        Dim iEEPRomSizeOf As Integer

        iEEPRomSizeOf = 0
        If Not bDatas Is Nothing Then
            iEEPRomSizeOf = iOffset + iLength
            If iEEPRomSizeOf > bDatas.Length Then
                iEEPRomSizeOf = bDatas.Length - iOffset
            Else
                iEEPRomSizeOf = iLength
            End If
        End If

        iLength = iEEPRomSizeOf

        SetEEPROM = False

        If iLength <= 0 Then Exit Function

        If iMaxEEPRomWriteLen > MAX_EEPROM_READ_WRITE_LEN Then iMaxEEPRomWriteLen = MAX_EEPROM_READ_WRITE_LEN

        iEEPRomWriteLen = iMaxEEPRomWriteLen
        ReDim bBuffer(2 + iEEPRomWriteLen - 1)

        iEEPRomWriteAddressE = iAddress + iLength - 1

        For iEEPRomWriteAddressR = iAddress To iEEPRomWriteAddressE Step iEEPRomWriteLen

            iI1 = iEEPRomWriteAddressE - iEEPRomWriteAddressR + 1 'C = D - E

            If iI1 > iEEPRomWriteLen Then
                iI1 = iEEPRomWriteLen
            End If

            ' A short last chunk gets a smaller buffer, so no leftover bytes from the previous
            ' chunk are sent. Ten bytes with chunk size 4 go out as requests of 6, 6 and 4 bytes.
            If iI1 < iEEPRomWriteLen Then
                ReDim bBuffer(2 + iI1 - 1)
            End If

            bBuffer(0) = (iEEPRomWriteAddressR >> 8) And &HFF
            bBuffer(1) = iEEPRomWriteAddressR And &HFF

            Array.Copy(bDatas, iEEPRomWriteAddressR - iAddress + iOffset, bBuffer, 2, iI1)


            SetEEPROM = m_oGNetPlus.Query(34, bBuffer, -1, 0, 0, 0, -1)

            If Not SetEEPROM Then

                Exit For

            End If

        Next

    End Function

#End Region

End Class
End Namespace
