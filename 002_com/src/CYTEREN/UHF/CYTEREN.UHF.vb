' Drives a UM800L UHF reader over the m_oGNetPlus link. It covers frequency lists and hopping
' timing, RF sensitivity, device version info, raw chip registers, reflected-power measurement,
' and EEPROM and RAM access. Most operations send a command byte plus parameter bytes through
' Query and read the answer with GetReplyValue, and they report failure as False, -1 or Nothing.
' Several setters write EEPROM and then call UpdateEEPRomToRegister; the frequency overloads
' narrow InEEPROMAndRegister to InEEPROM so that copy runs once, after every part is written.
' Shared state includes cached device info and sensitivity lists, a reflected-power factor
' refreshed on a timer, and the EEPROM chunk size that reads and writes both learn by halving on
' failure.
Option Explicit On
Imports System.ComponentModel
Imports System
Namespace CYTEREN.UHF
Partial Public Class UM800L
    Inherits Component

    ''' <summary>
    ''' Wraps the given frequencies in a list tagged with bProfileID, or an empty list if the array
    ''' is Nothing, and hands it to the overload taking store mode, profile ID and list. The
    ''' temporary list is cleared afterwards whatever the outcome.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ParamArray oUHFFrequencies() As UHFFrequency) As Boolean
        Dim bResult As Boolean
        Dim oUHFFrequencyList As UHFFrequencyList

        oUHFFrequencyList = New UHFFrequencyList(bProfileID)
        If (Not oUHFFrequencies Is Nothing) Then
            oUHFFrequencyList.AddRange(oUHFFrequencies)
        End If

        bResult = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)
        oUHFFrequencyList.Clear()
        SetFrequency = bResult
    End Function
    ''' <summary>
    ''' Builds the channel list from a start, end and step with iRSSIThreshHold attached via
    ''' createFrequencyList, then forwards and clears it like the ParamArray overload.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, iRSSIThreshHold As Integer) As Boolean
        Dim oUHFFrequencyList As UHFFrequencyList
        Dim bResult As Boolean

        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        bResult = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)
        oUHFFrequencyList.Clear()
        SetFrequency = bResult
    End Function

    Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, iRSSIThreshHold As Integer, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer) As Boolean
        Dim bResult As Boolean
        Dim value As Boolean = False

        ' InEEPROMAndRegister is narrowed to InEEPROM, so the inner writes only touch EEPROM and
        ' the single copy to the register at the end runs only after both the channels and the
        ' timing were stored.
        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            value = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If

        bResult = SetFrequency(iStoreInMemory, bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        ' Hopping timing is written only if the channel list was accepted; the first failure stops
        ' the chain and is returned.
        If bResult Then bResult = SetFrequencyHoppingParameters(iStoreInMemory, iListeningTime, iMaxAllocationTime, iIdleTime)
        If bResult AndAlso value Then
            bResult = UpdateEEPRomToRegister()
        End If
        SetFrequency = bResult
    End Function

    Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal oUHFFrequencyList As UHFFrequencyList) As Boolean
        Dim bResult As Boolean
        Dim value As Boolean = False

        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            value = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If

        ' The profile ID comes from the list itself and the hopping timing from its ListeningTime,
        ' MaxAllocationTime and IdleTime, so one object carries the whole configuration.
        bResult = SetFrequency(iStoreInMemory, oUHFFrequencyList.ProfileID, oUHFFrequencyList)
        If bResult Then
            With oUHFFrequencyList
                bResult = SetFrequencyHoppingParameters(iStoreInMemory, .ListeningTime, .MaxAllocationTime, .IdleTime)
            End With
        End If

        If bResult AndAlso value Then
            bResult = UpdateEEPRomToRegister()
        End If

        SetFrequency = bResult
    End Function

    Public Function SetFrequency(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean
        Dim oUHFFrequencyList As UHFFrequencyList

        ' Builds the list createFrequencyList produces for the profile alone and applies it,
        ' timing included, through the list overload.
        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID)
        SetFrequency = SetFrequency(iStoreInMemory, oUHFFrequencyList)
    End Function

    ''' <summary>
    ''' Sends command 65 with the operation code as the first parameter byte and bParams after it.
    ''' For example, operation X with {A, B} goes out as {X, A, B}, and with no params just {X}.
    ''' ReflectPowerRadar builds the same layout by hand with &amp;H2 in the first byte.
    ''' </summary>
    Private Function doFrequencyOperation(ByVal bOperation As FrequencyOperationContstants, Optional ByVal bParams() As Byte = Nothing) As Boolean
        Dim bCmdParams() As Byte

        If bParams Is Nothing Then
            ReDim bCmdParams(0)
        Else
            ReDim bCmdParams(bParams.Length)
            Array.Copy(bParams, 0, bCmdParams, 1, bParams.Length)
        End If

        bCmdParams(0) = bOperation
        doFrequencyOperation = m_oGNetPlus.Query(65, bCmdParams, -1, 0, 0, 0, -1)
    End Function

    Public Function SetFrequencyHoppingParameters(ByVal iStoreInMemory As StoreInMemoryConstants, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer) As Boolean
        Dim bValues(5) As Byte
        Dim bResult As Boolean
        Dim iOffset As Integer = 0
        Dim iStep As Integer = 1

        ' Each 16-bit value takes two bytes: for InRegister the low byte comes first, otherwise
        ' the high byte does. For example, a listening time of 300 (&H012C) becomes 2C 01 in the
        ' register frame but 01 2C at EEPROM 32-33. Bits above 16 are dropped.
        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            iOffset = 1
            iStep = 0
        End If

        bValues(0 + iStep) = (iListeningTime And &HFF)
        bValues(0 + iOffset) = (iListeningTime >> 8) And &HFF
        bValues(2 + iStep) = (iMaxAllocationTime And &HFF)
        bValues(2 + iOffset) = (iMaxAllocationTime >> 8) And &HFF
        bValues(4 + iStep) = (iIdleTime And &HFF)
        bValues(4 + iOffset) = (iIdleTime >> 8) And &HFF
        ' Register mode goes straight through the frequency operation. The EEPROM modes write
        ' addresses 32-37 and copy to the register only for InEEPROMAndRegister.
        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            bResult = doFrequencyOperation(FrequencyOperationContstants.SetFrequencyHoppingParameters, bValues)
        Else
            bResult = SetEEPROM(32, bValues.Length, bValues, 0)
            If bResult Then
                If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                    bResult = UpdateEEPRomToRegister()
                End If
            End If
        End If
        SetFrequencyHoppingParameters = bResult
    End Function

    ''' <summary>
    ''' Stores the profile ID and active-channel count in EEPROM bytes 30 and 31, then refreshes the
    ''' register from EEPROM only after both bytes are written.
    ''' </summary>
    Private Function SetFrequencyProfile(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal bNumberOfActiveChannels As Byte) As Boolean
        Dim bValues(1) As Byte
        Dim bResult As Boolean

        bValues(0) = bProfileID
        bValues(1) = bNumberOfActiveChannels

        bResult = SetEEPROM(30, bValues.Length, bValues, 0)
        If bResult Then bResult = UpdateEEPRomToRegister()
        SetFrequencyProfile = bResult
    End Function

    ''' <summary>
    ''' Asks the device at bAddress for one version string with QueryEx command 16 and the index as
    ''' its parameter; any index past Hardware falls back to Firmware. The reply is cut at its first
    ''' NUL, so 1.2 followed by zero padding returns 1.2. The result is Nothing if the query or the
    ''' reply read fails.
    ''' </summary>
    Private Function GetDeviceVersion(ByVal bAddress As Byte, ByVal bIndex As DeviceVersionIndexConstants) As String
        Dim szFirmwareVersion As String
        Dim iPos As Integer

        szFirmwareVersion = Nothing
        With m_oGNetPlus
            If bIndex > DeviceVersionIndexConstants.Hardware Then bIndex = DeviceVersionIndexConstants.Firmware
            If .QueryEx(bAddress, CByte(16), CByte(bIndex)) Then
                If .GetReplyValue(szFirmwareVersion) Then
                    iPos = InStr(szFirmwareVersion, Chr(0))
                    If iPos > 0 Then
                        szFirmwareVersion = Mid(szFirmwareVersion, 1, iPos - 1)
                    End If
                End If
            End If
        End With
        GetDeviceVersion = szFirmwareVersion
    End Function

    ''' <summary>
    ''' Takes the version from the cached DeviceInfo instead of querying directly: Hardware selects
    ''' HardwardVersion and any other index ROMFullVersion. The result is Nothing when no info can
    ''' be obtained.
    ''' </summary>
    Private Function GetDeviceInfoVersion(ByVal bAddress As Byte, ByVal bIndex As DeviceVersionIndexConstants) As String
        Dim oDeviceInfo As DeviceInfo
        Dim szFirmwareVersion As String

        szFirmwareVersion = Nothing
        oDeviceInfo = GetDeviceInfo(bAddress)
        If Not oDeviceInfo Is Nothing Then
            With oDeviceInfo
                If bIndex = DeviceVersionIndexConstants.Hardware Then
                    szFirmwareVersion = .HardwardVersion
                Else
                    szFirmwareVersion = .ROMFullVersion
                End If
            End With
        End If
        GetDeviceInfoVersion = szFirmwareVersion
    End Function

    Public Function GetFirmwareVersion(ByVal bAddress As Byte) As String
        GetFirmwareVersion = GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Firmware)
    End Function

    ''' <summary>
    ''' The parameterless forms target m_oGNetPlus.CurrentAddress. All four share the DeviceInfo
    ''' cache, so reading firmware and then hardware for one address needs at most one refresh.
    ''' </summary>
    Public Function GetFirmwareVersion() As String
        GetFirmwareVersion = GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Firmware)
    End Function

    Public Function GetHardwareVersion(ByVal bAddress As Byte) As String
        GetHardwareVersion = GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Hardware)
    End Function

    Public Function GetHardwareVersion() As String
        GetHardwareVersion = GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Hardware)
    End Function

    ''' <summary>
    ''' Unpacks the current address's DeviceInfo into two strings. When no info is available, both
    ''' are set to Nothing and the result is False.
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
        GetDeviceInfo = Not oDeviceInfo Is Nothing
    End Function

    Public Function GetDeviceInfo() As DeviceInfo
        GetDeviceInfo = GetDeviceInfo(m_oGNetPlus.CurrentAddress)
    End Function

    Public Function GetDeviceInfo(ByVal bAddress As Byte) As DeviceInfo
        Dim oDeviceInfo As DeviceInfo
        Dim szFirmware As String
        Dim szHardware As String

        oDeviceInfo = Nothing
        szFirmware = Nothing
        szHardware = Nothing
        ' A closed port drops the cache and returns Nothing without talking to the device.
        If Not m_oGNetPlus.PortOpen Then
            m_oDeviceInfo = Nothing
        Else
            ' The cache holds one address at a time and expires with m_oGetDeviceInfoTimeout; a
            ' different address or an expired timer forces a fresh query.
            If m_oGetDeviceInfoTimeout.IsTimeout OrElse (m_iDeviceInfoOfAddress <> bAddress) Then
                m_oDeviceInfo = Nothing
            End If
            If m_oDeviceInfo Is Nothing Then
                szFirmware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Firmware)
                ' Hardware is queried only after firmware succeeded, and both are needed to build
                ' DeviceInfo.
                If Not szFirmware Is Nothing Then szHardware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Hardware)
                If Not szFirmware Is Nothing AndAlso Not szHardware Is Nothing Then
                    oDeviceInfo = New DeviceInfo(szFirmware, szHardware)
                End If
                ' The address and timer are recorded even on failure, but a Nothing result keeps
                ' m_oDeviceInfo empty, so the next call queries again.
                m_iDeviceInfoOfAddress = bAddress
                m_oDeviceInfo = oDeviceInfo
                m_oGetDeviceInfoTimeout.Reset()
            Else
                oDeviceInfo = m_oDeviceInfo
            End If
        End If
        GetDeviceInfo = oDeviceInfo
    End Function
    Public Function SetUM800LBaudrate(ByVal iBaudrate As Integer) As Boolean
        Dim bResult As Boolean
        Dim bValue As Byte

        bResult = False
        bValue = 0
        ' Maps the supported rates to device codes, with 115200 using &HFF. Any other rate leaves
        ' bValue at 0, so nothing is written and False is returned.
        Select Case iBaudrate
            Case 2400 : bValue = &H4
            Case 4800 : bValue = &H5
            Case 9600 : bValue = &H6
            Case 19200 : bValue = &H7
            Case 38400 : bValue = &H8
            Case 57600 : bValue = &H9
            Case 115200 : bValue = &HFF
        End Select

        ' Stores the code at EEPROM address 16, then copies to the register while passing the new
        ' rate. ToUM800LBaudrate is the reverse mapping of these codes.
        If bValue <> 0 Then bResult = SetEEPROM(16, bValue)
        If bResult Then
            bResult = UpdateEEPRomToRegister(-1, iBaudrate)
        End If
        SetUM800LBaudrate = bResult
    End Function

    ''' <summary>
    ''' Reads a byte as two's complement: 200 becomes -56, and 127 stays 127.
    ''' </summary>
    Private Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iValue As Integer

        iValue = bValue
        If iValue > 127 Then iValue = iValue - 256
        SByteToInteger = iValue
    End Function

    ''' <summary>
    ''' Reverse of SByteToInteger: -56 + 256 gives 200. The mask keeps only the low eight bits for
    ''' values outside -128..255.
    ''' </summary>
    Private Function IntegerToSByte(ByVal iValue As Integer) As Byte
        If iValue < 0 Then iValue = iValue + 256
        Try
            IntegerToSByte = iValue And &HFF
        Catch ex As Exception
            Debug.Print("IntegerToSByte - " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sensitivity crosses to and from the device as a signed byte, so these two only convert
    ''' between that byte and a signed Integer.
    ''' </summary>
    Private Function RFSensitivityToRegister(ByVal Value As Integer) As Integer
        RFSensitivityToRegister = IntegerToSByte(Value)
    End Function

    Private Function RFSensitivityToValue(ByVal RegisterValue As Integer) As Integer
        RFSensitivityToValue = SByteToInteger(RegisterValue)
    End Function

    ''' <summary>
    ''' Finds each sensitivity the device accepts by stepping down from 0. Each request is answered
    ''' with the value actually applied; that value is recorded, and the next request is one below
    ''' it. The scan stops when the answer is above the request, the request drops below
    ''' SByte.MinValue, a call fails or the port closes. Values are inserted at the front, so the
    ''' list ends up ascending.
    ''' </summary>
    Public Function GetSensitivityList() As Collections.Generic.List(Of Integer)
        Dim oSensitivityList As Collections.Generic.List(Of Integer)
        Dim bResult As Boolean
        Dim iMinValue As Integer
        Dim iMaxValue As Integer
        Dim iOriginValue As Integer
        Dim szFWVer As String

        oSensitivityList = New Collections.Generic.List(Of Integer)
        szFWVer = GetFirmwareVersion()
        ' The cache is reused only when the firmware version is known and matches the one the
        ' cache was built for. Callers get a copy, not the cached array.
        If (Not m_iLastSensitivitys Is Nothing) AndAlso (Not szFWVer Is Nothing) AndAlso (m_szLastSensitivityDeviceInfo = szFWVer) Then
            oSensitivityList.AddRange(m_iLastSensitivitys)
        Else
            m_iLastSensitivitys = Nothing
            iMinValue = 0
            iMaxValue = 1
            If GetSensitivity(False, iOriginValue) Then
                ' Example: if the device answers 0 for 0, -5 for -1 and -10 for -6, the list grows
                ' to [0], [-5, 0], [-10, -5, 0]. The request -11 then gets -10, which is above it,
                ' and the loop ends. A device echoing every request is stepped down to -128 and
                ' stopped at -129.
                Do While iMinValue < iMaxValue
                    If iMinValue < SByte.MinValue Then
                        Exit Do
                    Else
                        If Not m_oGNetPlus.PortOpen Then Exit Do
                        bResult = SetSensitivity(iMinValue, False, iMaxValue)
                        If Not bResult Then Exit Do
                        If iMinValue < iMaxValue Then Exit Do
                        oSensitivityList.Insert(0, iMaxValue)
                    End If
                    iMinValue = iMaxValue - 1
                Loop
                ' Only a scan whose last step succeeded is cached, keyed by firmware version. An
                ' empty result leaves m_iLastSensitivitys as Nothing, so the next call scans
                ' again.
                If bResult Then
                    With oSensitivityList
                        If .Count > 0 Then
                            ReDim m_iLastSensitivitys(.Count - 1)
                            For iMinValue = 0 To .Count - 1
                                m_iLastSensitivitys(iMinValue) = .Item(iMinValue)
                            Next
                        End If
                    End With
                    m_szLastSensitivityDeviceInfo = szFWVer
                End If

                ' The restore runs after every scan, finished or not, and writes only the live
                ' setting, not EEPROM. A second attempt covers one failed write, and its result is
                ' not returned.
                bResult = SetSensitivity(iOriginValue, False, iMaxValue)
                If Not bResult Then
                    bResult = SetSensitivity(iOriginValue, False, iMaxValue)
                End If
            End If
        End If

        GetSensitivityList = oSensitivityList
    End Function

    ''' <summary>
    ''' EEPROM mode reads the signed byte at address 1. Live mode sends command 89 with twelve zero
    ''' bytes and takes byte 11 of the reply. Replies shorter than 12 bytes and any exception give
    ''' False with iCurrentSensitivity unchanged.
    ''' </summary>
    Public Function GetSensitivity(ByVal bIsFromEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        Dim bResult As Boolean
        Dim bSendDatas() As Byte
        Dim bReplyDatas() As Byte

        bResult = False
        Try
            With m_oGNetPlus
                If bIsFromEEPRom Then
                    ReDim bReplyDatas(0)
                    bResult = GetEEPROM(1, 1, bReplyDatas, 0)
                    If bResult Then
                        iCurrentSensitivity = RFSensitivityToValue(bReplyDatas(0))
                    End If
                Else
                    ReDim bSendDatas(11)
                    bResult = .Query(89, bSendDatas, -1, 0, 0, 0, -1)
                    If bResult Then
                        bResult = False
                        bReplyDatas = Nothing
                        If .GetReplyValue(bReplyDatas, -1, 0) Then
                            If (bReplyDatas Is Nothing) OrElse (bReplyDatas.Length < 12) Then
                                'do nothing
                            Else
                                iCurrentSensitivity = RFSensitivityToValue(bReplyDatas(11))
                                bResult = True
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
        GetSensitivity = bResult
    End Function

    ''' <summary>
    ''' Optionally stores the value at EEPROM address 1, then sends the 12-byte command 89 frame of
    ''' GetSensitivity with byte 10 set to 1 and the value in byte 11. Byte 11 of the reply is the
    ''' value the device ended up with, which may differ from the request; GetSensitivityList
    ''' depends on that.
    ''' </summary>
    Public Function SetSensitivity(ByVal iNewValue As Integer, ByVal bIsWriteEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        Dim bResult As Boolean
        Dim bSendDatas() As Byte
        Dim bReplyDatas() As Byte

        bResult = False
        Try
            With m_oGNetPlus
                ' Starts as True so the live write still runs when EEPROM is skipped, while a
                ' failed EEPROM write skips it.
                bResult = True
                iNewValue = RFSensitivityToRegister(iNewValue)
                If bIsWriteEEPRom Then
                    ReDim bSendDatas(0)
                    bSendDatas(0) = iNewValue And &HFF
                    bResult = SetEEPROM(1, 1, bSendDatas, 0)
                End If
                If bResult Then
                    ReDim bSendDatas(11)
                    bSendDatas(10) = 1
                    bSendDatas(11) = iNewValue And &HFF
                    bResult = .Query(89, bSendDatas, -1, 0, 0, 0, -1)
                    If bResult Then
                        bResult = False
                        bReplyDatas = Nothing
                        If .GetReplyValue(bReplyDatas, -1, 0) Then
                            If (bReplyDatas Is Nothing) OrElse (bReplyDatas.Length < 12) Then
                                'do nothing
                            Else
                                iCurrentSensitivity = RFSensitivityToValue(bReplyDatas(11))
                                bResult = True
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
        SetSensitivity = bResult
    End Function

    ''' <summary>
    ''' Sends the same all-zero 12-byte command 89 as the live GetSensitivity but returns the raw
    ''' reply bytes. bGen2Settings is cleared first, so a failed Query leaves it Nothing.
    ''' </summary>
    Public Function GetConfigGen2Settings(ByRef bGen2Settings() As Byte) As Boolean
        Dim bResult As Boolean
        Dim bSendDatas() As Byte

        bResult = False
        ReDim bSendDatas(11)
        bGen2Settings = Nothing
        With m_oGNetPlus
            If .Query(89, bSendDatas, -1, 0, 0, 0, -1) Then
                If .GetReplyValue(bGen2Settings, -1, 0) Then
                    bResult = True
                End If
            End If
        End With
        GetConfigGen2Settings = bResult
    End Function

    ''' <summary>
    ''' Returns -1 if either register read fails and 0 if either register is zero. Otherwise the low
    ''' three bits of register 10 index one of two fixed tables, chosen by whether the high nibble
    ''' of register 19 equals 5. Example: register 10 = &amp;H0A gives index 2, which yields 90 when
    ''' register 19 is &amp;H53 and 18 when it is &amp;H33.
    ''' </summary>
    Public Function GetGValue() As Integer
        Dim bRegA As Byte
        Dim bReg13 As Byte
        Dim iGValue As Integer

        Const MASK_REG10 As Byte = 7
        Const MASK_REG19 As Byte = 240

        iGValue = -1
        If (ReadRegister(10, bRegA)) AndAlso (ReadRegister(19, bReg13)) Then
            If (bRegA = 0) Or (bReg13 = 0) Then
                iGValue = 0
            ElseIf (bReg13 And MASK_REG19) = &H50 Then
                Select Case bRegA And MASK_REG10
                    Case 0 : iGValue = 26
                    Case 1 : iGValue = 10
                    Case 2 : iGValue = 90
                    Case 3 : iGValue = 26
                    Case 4 : iGValue = 46
                    Case 5 : iGValue = 25
                    Case 6 : iGValue = 46
                    Case 7 : iGValue = 25
                    Case Else
                End Select
            Else
                Select Case bRegA And MASK_REG10
                    Case 0 : iGValue = 23
                    Case 1 : iGValue = 9
                    Case 2 : iGValue = 18
                    Case 3 : iGValue = 7
                    Case 4 : iGValue = 42
                    Case 5 : iGValue = 23
                    Case 6 : iGValue = 42
                    Case 7 : iGValue = 23
                    Case Else
                End Select
            End If
        End If

        GetGValue = iGValue
    End Function

    ''' <summary>
    ''' Sends command 28 with the register address and takes the first reply byte as the value.
    ''' bReplayValue is left untouched when the query or the reply read fails.
    ''' </summary>
    Private Function ReadRegister(ByVal bRegAddress As Byte, ByRef bReplayValue As Byte) As Boolean
        Dim bResult As Boolean
        Dim bReply() As Byte

        bResult = False
        With m_oGNetPlus
            If .Query(28, bRegAddress) Then
                bResult = True
            End If
            If bResult Then
                bResult = False
                bReply = Nothing
                If .GetReplyValue(bReply, -1, 0) Then
                    bReplayValue = bReply(0)
                    bResult = True
                End If
            End If
        End With
        ReadRegister = bResult
    End Function

    ''' <summary>
    ''' Widens ReadRegister to an Integer with -1 for failure, so callers test for &gt;= 0. Only the
    ''' low eight address bits are sent.
    ''' </summary>
    Private Function GetRFChipRegister(ByVal iAddress As Integer) As Integer
        Dim bRegA As Byte
        Dim iGValue As Integer

        iGValue = -1
        If ReadRegister(iAddress And &HFF, bRegA) Then
            iGValue = bRegA
        End If
        GetRFChipRegister = iGValue
    End Function

    ''' <summary>
    ''' Saves the two bytes at &amp;H8000, which is RAM address 0 under the bit-15 mapping of the
    ''' RAM overloads, and writes &amp;H0C &amp;HA6 there. It then calls
    ''' RadioTestContinuousWave(915), reads chip registers and writes the saved bytes back. If the
    ''' first read fails, nothing is changed and 26 is returned.
    ''' </summary>
    Public Function GetReflectPowerGValue() As Integer
        Dim uGreg As Integer
        Dim uLog As Integer
        Dim bResult As Boolean
        Dim bOldDatas() As Byte
        Dim bNewDatas() As Byte
        Dim uGmod As Integer = 26
        Dim uIndex As Integer

        uGreg = -1
        ReDim bOldDatas(1)
        bResult = GetEEPROM(&H8000, 2, bOldDatas, 0)
        If bResult Then
            ReDim bNewDatas(1)
            bNewDatas(0) = &HC
            bNewDatas(1) = &HA6
            SetEEPROM(&H8000, 2, bNewDatas, 0)

            RadioTestContinuousWave(915)

            uLog = GetRFChipRegister(&HD)
            If uLog >= 0 Then
                uGreg = GetRFChipRegister(&HA)
            End If
            If uGreg >= 0 Then
                uGreg = uGreg And &H3
                ' Bit 2 of register &H0D picks the table. The low two bits of register &H0A are
                ' combined with either the low six bits of register &H22 or bit 6 of register 4.
                ' Example: bit 2 set, low bits 1 and &H22 low bits &H0E give 50; bit 2 clear, low
                ' bits 2 and bit 6 of register 4 set give 286. Unlisted combinations keep the
                ' branch default of 26 or 17, and failed reads keep 26.
                If (uLog And &H4) <> 0 Then
                    uIndex = GetRFChipRegister(&H22)
                    If uIndex >= 0 Then
                        uIndex = uIndex And &H3F
                        If (uGreg = 0) AndAlso (uIndex = &H11) Then
                            uGmod = 26
                        ElseIf (1 = uGreg) AndAlso (uIndex = &HE) Then
                            uGmod = 50
                        ElseIf (3 = uGreg) AndAlso (uIndex = &HC) Then
                            uGmod = 90
                        ElseIf (3 = uGreg) AndAlso (uIndex = 0) Then
                            uGmod = 160
                        End If
                    End If
                Else
                    uGmod = 17
                    uIndex = GetRFChipRegister(4)
                    If uIndex >= 0 Then
                        uIndex = uIndex And &H40
                        If (1 = uGreg) AndAlso (uIndex = 0) Then
                            uGmod = 17
                        ElseIf (uGreg = 0) AndAlso (uIndex = 0) Then
                            uGmod = 40
                        ElseIf (2 = uGreg) AndAlso (uIndex = 0) Then
                            uGmod = 129
                        ElseIf (2 = uGreg) AndAlso (uIndex <> 0) Then
                            uGmod = 286
                        End If
                    End If
                End If
            End If
            ' The saved RAM bytes are written back on every path past the first read, including
            ' failed register reads.
            SetEEPROM(&H8000, 2, bOldDatas, 0)
        End If
        GetReflectPowerGValue = uGmod
    End Function

    Public Function GetReflectPower(ByVal iFrequencyKHz As Integer) As ReflectPowerInfo
        Dim oReflectPowerInfo As ReflectPowerInfo
        Dim iLevelI As Integer
        Dim iLevelQ As Integer

        oReflectPowerInfo = Nothing
        ' A value of -1 means not yet measured; the factor is also remeasured when
        ' m_oReflectPowerGValueTimeout expires and is reused between readings until then.
        If (-1 = m_iReflectPowerGValue) OrElse m_oReflectPowerGValueTimeout.IsTimeout Then
            m_iReflectPowerGValue = GetReflectPowerGValue()
        End If
        If (-1 <> m_iReflectPowerGValue) Then
            iLevelI = -1
            iLevelQ = -1
            ' Only a successful radar reading produces a ReflectPowerInfo; otherwise the result
            ' stays Nothing.
            If ReflectPowerRadar(iFrequencyKHz, iLevelI, iLevelQ) Then
                oReflectPowerInfo = New ReflectPowerInfo(iFrequencyKHz, iLevelI, iLevelQ, CInt(m_iReflectPowerGValue))
            End If
        End If
        GetReflectPower = oReflectPowerInfo
    End Function

    ''' <summary>
    ''' Sends command 65 with &amp;H2 followed by the frequency as three little-endian bytes. For
    ''' example, 915000 kHz (&amp;HDF638) goes out as 02 38 F6 0D, and bits above 24 are dropped.
    ''' The first two reply bytes become the signed iLevelI and iLevelQ, and a shorter reply gives
    ''' False.
    ''' </summary>
    Public Function ReflectPowerRadar(ByVal iFrequencyKHz As Integer, ByRef iLevelI As Integer, ByRef iLevelQ As Integer) As Boolean
        Dim bResult As Boolean
        Dim bValues() As Byte

        With m_oGNetPlus
            ReDim bValues(3)
            bValues(0) = &H2
            bValues(1) = iFrequencyKHz And &HFF
            bValues(2) = (iFrequencyKHz And &HFF00) >> 8
            bValues(3) = (iFrequencyKHz And &HFF0000) >> 16
            If .Query(65, bValues, -1, 0, 0, 0, -1) Then
                bResult = True
            End If
            If bResult Then
                Dim bValuesReplay() As Byte
                bResult = False
                bValuesReplay = Nothing
                If .GetReplyValue(bValuesReplay, -1, 0) Then
                    If (bValuesReplay Is Nothing) OrElse (bValuesReplay.Length < 2) Then
                        'do nothing
                    Else
                        iLevelI = SByteToInteger(bValuesReplay(0))
                        iLevelQ = SByteToInteger(bValuesReplay(1))
                        bResult = True
                    End If
                End If
            End If
        End With
        ReflectPowerRadar = bResult
    End Function

    ''' <summary>
    ''' Reads a raw register like ReadRegister but through the single-byte reply overload. bValue is
    ''' preset to &amp;HFF before the query.
    ''' </summary>
    Public Function GetRegisterValue(ByVal bRegister As Byte, ByRef bValue As Byte) As Boolean
        Dim bResult As Boolean

        bValue = &HFF
        With m_oGNetPlus
            bResult = .Query(28, bRegister)
            If bResult Then bResult = .GetReplyValue(bValue)
        End With
        GetRegisterValue = bResult
    End Function

    ''' <summary>
    ''' Sends command 27 with the register address followed by the new value.
    ''' </summary>
    Public Function SetRegisterValue(ByVal bRegister As Byte, ByVal bValue As Byte) As Boolean
        Dim bSendDatas() As Byte

        ReDim bSendDatas(1)
        bSendDatas(0) = bRegister
        bSendDatas(1) = bValue
        SetRegisterValue = m_oGNetPlus.Query(27, bSendDatas, -1, 0, 0, 0, -1)
    End Function

    ''' <summary>
    ''' Reads register &amp;H16 with command 28 and decodes m, n and the divider index from the
    ''' reply. Replies under three bytes, and any exception, give False.
    ''' </summary>
    Public Function GetMainFrequency(ByRef iMainFrequencyKHz As Integer, ByRef iDividerKHz As Integer) As Boolean
        Dim bResult As Boolean
        Dim bMainRegister() As Byte
        Dim uR As Integer
        Dim m As Integer
        Dim n As Integer
        Dim uRSel As Integer

        bResult = False
        Const MASK_MAIN_R As Integer = &H7
        Const MASK_MAIN_M As Integer = &H3FF
        Const MASK_MAIN_N As Integer = &H3FF
        bMainRegister = Nothing
        Try
            With m_oGNetPlus
                If .Query(CByte(28), CByte(&H16)) Then
                    If .GetReplyValue(bMainRegister, -1, 0) Then
                        If (bMainRegister Is Nothing) OrElse (bMainRegister.Length < 3) Then
                            'do nothing
                        Else
                            If bMainRegister.Length < 4 Then ReDim Preserve bMainRegister(3)
                            ' The reply is padded to four bytes so BitConverter can read it. Only
                            ' 23 bits are used: bits 0-9 are m, bits 10-19 are n, and bits 20-22
                            ' index m_iUHFMainRTable.
                            uR = BitConverter.ToInt32(bMainRegister, 0)
                            uR = uR And &H7FFFFF
                            m = uR And MASK_MAIN_M
                            n = (uR >> 10) And MASK_MAIN_N
                            uRSel = (uR >> 20) And MASK_MAIN_R
                            uRSel = m_iUHFMainRTable(uRSel)
                            iDividerKHz = uRSel
                            ' Example: m = 100, n = 200 and a table entry of 4 give 4 * (200 * 32
                            ' + 100 * 33) = 4 * 9700 = 38800. The table entry itself is returned
                            ' as iDividerKHz.
                            iMainFrequencyKHz = uRSel * ((n * 32) + (m * 33))
                            bResult = True
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            bResult = False
        End Try
        GetMainFrequency = bResult
    End Function

    ''' <summary>
    ''' Reads six bytes at EEPROM address 10 as text, cut at the first &amp;HFF or zero byte, and
    ''' keeps a copy in m_szSecurityCode. On failure neither output is touched.
    ''' </summary>
    Public Function GetSecurityCode(ByRef szSecurityCode As String) As Boolean
        Dim bResult As Boolean
        Dim szTemp As String
        Dim bAddress As Byte

        bResult = False
        szTemp = Nothing
        bAddress = 10
        If GetEEPROM(bAddress, 6, szTemp) Then
            szSecurityCode = szTemp
            m_szSecurityCode = szTemp
            bResult = True
        End If
        GetSecurityCode = bResult
    End Function

    ''' <summary>
    ''' Clears PortOpen and reports whether the port now reads as closed; the result is False when
    ''' there is no link object.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Dim bResult As Boolean

        bResult = False
        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = False
                bResult = Not (.PortOpen)
            End With
        End If
        Disconnect = bResult
    End Function

    ''' <summary>
    ''' Sets PortOpen and reports whether the port now reads as open.
    ''' </summary>
    Public Function Reconnect() As Boolean
        Dim bResult As Boolean

        bResult = False
        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = True
                bResult = (.PortOpen)
            End With
        End If
        Reconnect = bResult
    End Function

    Public ReadOnly Property IsBusy As Boolean
        Get
            ' True whenever m_iBusy is nonzero.
            Return m_iBusy <> 0
        End Get
    End Property

    ''' <summary>
    ''' Takes the leading number of a port settings string: 9600,n,8,1 gives 9600 and 115200bps
    ''' gives 115200. The bps suffix is matched case-insensitively, and text that does not parse
    ''' gives 0.
    ''' </summary>
    Private Function ToBaudrate(ByVal szSettings As String) As Integer
        Dim iPos As Integer
        Dim iResult As Integer
        Dim bResult As Boolean

        iPos = InStr(szSettings, ",")
        If iPos > 0 Then szSettings = Left(szSettings, iPos - 1)
        iPos = InStr(szSettings, "bps", CompareMethod.Text)
        If iPos > 0 Then szSettings = Left(szSettings, iPos - 1)
        bResult = Integer.TryParse(szSettings, iResult)
        ToBaudrate = iResult
    End Function

    ''' <summary>
    ''' Reverse of the SetUM800LBaudrate mapping; &amp;HFF and any unknown code both read as 115200.
    ''' </summary>
    Private Function ToUM800LBaudrate(ByVal bValue As Byte) As Integer
        Dim iResult As Integer

        Select Case bValue
            Case &H4 : iResult = 2400
            Case &H5 : iResult = 4800
            Case &H6 : iResult = 9600
            Case &H7 : iResult = 19200
            Case &H8 : iResult = 38400
            Case &H9 : iResult = 57600
            Case Else
                iResult = 115200
        End Select
        ToUM800LBaudrate = iResult
    End Function
    ''' <summary>
    ''' Reads in chunks of iMaxEEPRomReadLen bytes, using a three-byte frame of address high,
    ''' address low and length. A value of 0 or less switches to a two-byte frame with one byte per
    ''' request. Each chunk's reply size must equal the requested length, and the first failing
    ''' chunk stops the read.
    ''' </summary>
    Private Function GetEEPROM(ByVal iMaxEEPRomReadLen As Integer, ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bCmdParams() As Byte
        Dim iAddressToRead As Integer
        Dim iStep As Integer
        Dim iLengthToRead As Integer
        Dim iAddressEnd As Integer
        Dim bResult As Boolean

        iLengthToRead = 0
        ' Length is clipped to what fits in bDatas after iOffset; for example, an 8-byte buffer
        ' with offset 2 and length 10 reads 6 bytes. A Nothing buffer reads nothing and returns
        ' False.
        If Not bDatas Is Nothing Then
            iLengthToRead = iOffset + iLength
            If (iLengthToRead > bDatas.Length) Then
                iLengthToRead = bDatas.Length - iOffset
            Else
                iLengthToRead = iLength
            End If
        End If
        iLength = iLengthToRead
        bResult = False
        If iLength > 0 Then
            If iMaxEEPRomReadLen > 0 Then
                ReDim bCmdParams(2)
                bCmdParams(2) = 1 'need read length
                iStep = iMaxEEPRomReadLen
            Else
                ReDim bCmdParams(1)
                iStep = 1
            End If

            iAddressEnd = iAddress + iLength - 1
            ' Example: address 100, length 10 and chunk 4 read 100-103, 104-107 and 108-109, each
            ' stored at its distance from iAddress plus iOffset.
            For iAddressToRead = iAddress To iAddressEnd Step iStep
                iLengthToRead = iAddressEnd - iAddressToRead + 1
                If (iLengthToRead > iStep) Then iLengthToRead = iStep
                bCmdParams(0) = iAddressToRead >> 8 And &HFF
                bCmdParams(1) = iAddressToRead And &HFF
                If (iMaxEEPRomReadLen > 0) Then bCmdParams(2) = iLengthToRead
                With m_oGNetPlus
                    bResult = False
                    If .Query(36, bCmdParams, -1, 0, 0, 0, -1) Then
                        If (iLengthToRead = .GetReplyValueSize) Then
                            bResult = .GetReplyValue(bDatas, iLengthToRead, iAddressToRead - iAddress + iOffset)
                        End If
                    End If
                End With
                If Not bResult Then
                    Exit For
                End If
            Next
        End If
        GetEEPROM = bResult
    End Function
    ''' <summary>
    ''' Tries the learned chunk size first. Until some read or write has succeeded, a failure halves
    ''' the size and retries, for example 8, then 4, 2, 1 and finally 0, which drops the length
    ''' byte. The first size that works is kept for both reads and writes. A timeout ends the
    ''' search, and once the checked flag is set, later failures return False without probing.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean
        Dim iStep As Integer = m_iMaxEEPRomReadWriteLen

        bResult = GetEEPROM(iStep, iAddress, iLength, bDatas, iOffset)
        If Not bResult Then
            If Not m_bIsSupportEEPRomReadLenChecked Then
                Do While iStep > 0
                    If m_oGNetPlus.LastErrorCode = GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then Exit Do
                    iStep = iStep >> 1
                    bResult = GetEEPROM(iStep, iAddress, iLength, bDatas, iOffset)
                    If bResult Then
                        m_iMaxEEPRomReadWriteLen = iStep
                        Exit Do
                    End If
                Loop
            End If
        End If
        If bResult Then
            m_bIsSupportEEPRomReadLenChecked = True
        End If
        GetEEPROM = bResult
    End Function

    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        Dim bResult() As Byte

        bResult = Nothing
        ' Returns a new array of iLength bytes, or Nothing for a negative address, a non-positive
        ' length or a failed read.
        If iAddress >= 0 AndAlso iLength > 0 Then
            ReDim bResult(iLength - 1)
            If Not GetEEPROM(iAddress, iLength, bResult, 0) Then bResult = Nothing
        End If
        GetEEPROM = bResult
    End Function

    Public Function GetEEPROM(ByVal bIsFromRAM As Boolean, ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        ' Only the low 15 address bits are kept, and bit 15 selects RAM: RAM address 5 becomes
        ' &H8005, while EEPROM address &H8005 becomes 5.
        iAddress = iAddress And &H7FFF
        If bIsFromRAM Then
            iAddress = iAddress Or &H8000
        End If
        GetEEPROM = GetEEPROM(iAddress, iLength)
    End Function

    ''' <summary>
    ''' Builds an Integer from up to four bytes, little-endian by default. bIsBigEndian reverses
    ''' them first, so 12 34 reads as &amp;H1234 instead of &amp;H3412. Bytes past the fourth are
    ''' dropped by the resize to four.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean
        Dim bDatas() As Byte
        Dim bResult As Boolean

        ReDim bDatas(iLength - 1)
        bResult = GetEEPROM(iAddress, iLength, bDatas, 0)
        If bResult Then
            If (bIsBigEndian) AndAlso (bDatas.Length > 1) Then
                Array.Reverse(bDatas)
            End If
            ReDim Preserve bDatas(3)
            iData = BitConverter.ToInt32(bDatas, 0)
        End If
        GetEEPROM = bResult
    End Function

    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef szData As String) As Boolean
        Dim bDatas() As Byte
        Dim bResult As Boolean
        Dim iLengthRead As Integer
        Dim iIndex As Integer

        szData = Nothing
        ReDim bDatas(iLength - 1)
        bResult = GetEEPROM(iAddress, iLength, bDatas, 0)
        If bResult Then
            iLengthRead = iLength
            For iIndex = 0 To iLength - 1
                ' Text ends at the first zero or &HFF byte, so an area that is all &HFF reads as
                ' an empty string. Decoding uses the system default encoding.
                If (bDatas(iIndex) = &HFF) OrElse (bDatas(iIndex) = 0) Then
                    iLengthRead = iIndex
                    Exit For
                End If
            Next
            szData = System.Text.Encoding.Default.GetString(bDatas, 0, iLengthRead)
        End If
        GetEEPROM = bResult
    End Function

    ''' <summary>
    ''' Reads a single byte without the chunking or probing of the other overloads. When length
    ''' frames are enabled, it asks for length 1.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByRef bData As Byte) As Boolean
        Dim bResult As Boolean
        Dim bSendDatas() As Byte

        bResult = False
        With m_oGNetPlus
            If m_iMaxEEPRomReadWriteLen > 0 Then
                ReDim bSendDatas(2)
                bSendDatas(2) = 1 'need read length
            Else
                ReDim bSendDatas(1)
            End If
            bSendDatas(0) = iAddress >> 8 And &HFF
            bSendDatas(1) = iAddress And &HFF
            If .Query(36, bSendDatas, -1, 0, 0, 0, -1) Then
                If (.GetReplyValue(bData)) Then
                    bResult = True
                End If
            End If
        End With
        GetEEPROM = bResult
    End Function

    ''' <summary>
    ''' Writes in chunks, each frame holding address high, address low and up to iMaxEEPRomWriteLen
    ''' data bytes. The chunk size is forced into 1..MAX_EEPROM_READ_WRITE_LEN, so a size of 0 means
    ''' one byte per frame rather than a different frame layout as in reads.
    ''' </summary>
    Private Function SetEEPROM(ByVal iMaxEEPRomWriteLen As Integer, ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bCmdParams() As Byte
        Dim iPos As Integer
        Dim iLengthToWrite As Integer
        Dim iAddressEnd As Integer
        Dim bResult As Boolean
        Dim iStep As Integer

        iLengthToWrite = 0
        If (Not bDatas Is Nothing) Then
            iLengthToWrite = iOffset + iLength
            If (iLengthToWrite > bDatas.Length) Then
                iLengthToWrite = bDatas.Length - iOffset
            Else
                iLengthToWrite = iLength
            End If
        End If
        iLength = iLengthToWrite
        bResult = False
        If (iLength > 0) Then
            If (iMaxEEPRomWriteLen > MAX_EEPROM_READ_WRITE_LEN) Then
                iMaxEEPRomWriteLen = MAX_EEPROM_READ_WRITE_LEN
            End If
            If iMaxEEPRomWriteLen < 1 Then iMaxEEPRomWriteLen = 1
            iStep = CInt(iMaxEEPRomWriteLen)
            ReDim bCmdParams(2 + (iStep - 1))
            iAddressEnd = iAddress + iLength - 1
            For iPos = iAddress To iAddressEnd Step CInt(iStep)
                iLengthToWrite = CInt(iAddressEnd - iPos + 1)
                If iLengthToWrite > iStep Then iLengthToWrite = iStep
                ' The last, shorter chunk gets a smaller frame so no stale bytes from the previous
                ' chunk are sent. Example: writing the two profile bytes at 30 sends 00 1E
                ' followed by the two values.
                If iLengthToWrite < iStep Then ReDim bCmdParams(2 + (iLengthToWrite - 1))
                bCmdParams(0) = iPos >> 8 And &HFF
                bCmdParams(1) = iPos And &HFF
                Array.Copy(bDatas, iPos - iAddress + iOffset, bCmdParams, 2, iLengthToWrite)
                bResult = m_oGNetPlus.Query(34, bCmdParams, -1, 0, 0, 0, -1)
                If Not bResult Then Exit For
            Next
        End If
        SetEEPROM = bResult
    End Function

    ''' <summary>
    ''' True when the length-carrying EEPROM frames are in use. Setting it selects the maximum chunk
    ''' size or none, and clears the checked flag so the next failing read or write probes again.
    ''' </summary>
    Public Property IsEEPRomSupportLength As Boolean
        Get
            Return (m_iMaxEEPRomReadWriteLen > 0)
        End Get
        Set(ByVal bValue As Boolean)
            If bValue Then
                m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
            Else
                m_iMaxEEPRomReadWriteLen = 0
            End If
            m_bIsSupportEEPRomReadLenChecked = False
        End Set
    End Property
    ''' <summary>
    ''' Uses the same halving probe as the public GetEEPROM and shares m_iMaxEEPRomReadWriteLen and
    ''' m_bIsSupportEEPRomReadLenChecked with it, so a size learned by either applies to both.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean
        Dim iStep As Integer = m_iMaxEEPRomReadWriteLen

        bResult = SetEEPROM(iStep, iAddress, iLength, bDatas, iOffset)
        If Not bResult Then
            If Not m_bIsSupportEEPRomReadLenChecked Then
                Do While iStep > 0
                    If m_oGNetPlus.LastErrorCode = GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then Exit Do
                    iStep = iStep >> 1
                    bResult = SetEEPROM(iStep, iAddress, iLength, bDatas, iOffset)
                    If bResult Then
                        m_iMaxEEPRomReadWriteLen = iStep
                        Exit Do
                    End If
                Loop
            End If
        End If
        If bResult Then
            m_bIsSupportEEPRomReadLenChecked = True
        End If
        SetEEPROM = bResult
    End Function

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        Dim bResult As Boolean
        Dim iLength As Integer

        bResult = False
        iLength = 0
        ' A negative address or a Nothing array returns False without sending anything.
        If iAddress >= 0 AndAlso (Not bDatas Is Nothing) Then
            iLength = bDatas.Length
            bResult = SetEEPROM(iAddress, iLength, bDatas, 0)
        End If

        SetEEPROM = bResult
    End Function

    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        ' Applies the same RAM and EEPROM address mapping as the bIsFromRAM read.
        iAddress = iAddress And &H7FFF
        If bIsSetToRAM Then
            iAddress = iAddress Or &H8000
        End If
        SetEEPROM = SetEEPROM(iAddress, bDatas)
    End Function

    ''' <summary>
    ''' Single-byte write with the same bit-15 RAM address mapping.
    ''' </summary>
    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer, ByVal bData As Byte) As Boolean
        iAddress = iAddress And &H7FFF
        If bIsSetToRAM Then
            iAddress = iAddress Or &H8000
        End If
        SetEEPROM = SetEEPROM(iAddress, bData)
    End Function

End Class
End Namespace
