Imports System.Windows.Forms

Namespace CYTEREN.UHF
    ''' <summary>
    ''' A list of channels together with the timing values of one profile. The timing fields are
    ''' read-only, so adding or removing channels never changes them.
    ''' </summary>
    <DebuggerDisplay("Count: {Count}, ProfileID: {ProfileID}, ListeningTime: {ListeningTime}, MaxAllocationTime: {MaxAllocationTime}, IdleTime: {IdleTime}")> _
    <DebuggerNonUserCodeAttribute()> _
    Public Class UHFFrequencyList
        Inherits List(Of UHFFrequency)

#Region "Constants..."

        ''' <summary>Enum of UHF frequency profile ID.</summary>
        ''' <remarks>Note: The supported profile ID is based on Reader device firmware version.</remarks>
        Public Enum FrequencyProfileIDConstants As Byte
            ''' <summary>Single frequency.</summary>
            SingleFrequency = &H0

            ''' <summary>Europe.<br/>865.7 - 867.5MHz<br/>0.6MHz increment</summary>
            Europe = &H1

            ''' <summary>Default frequency profile for Europe.<br/>865.7 - 867.5MHz<br/>0.6MHz increment</summary>
            Europe_Default = &HFF

            ''' <summary>Japan.<br/>952.4 - 953.6MHz<br/>1.2MHz increment</summary>
            Japan = &H2
            ''' <summary>Japan.<br/>952.4 - 953.6MHz<br/>1.2MHz increment</summary>
            Japan_952_4 = &H2

            ''' <summary>USA.<br/>902.75 - 927.25MHz<br/>0.5MHz increment</summary>
            USA = &H3

            ''' <summary>China 920.<br/>920.625 - 924.375MHz<br/>0.75MHz increment</summary>
            China920 = &H4
            ''' <summary>China 920.<br/>920.625 - 924.375MHz<br/>0.75MHz increment</summary>
            China_920_625 = &H4

            ''' <summary>China 840.<br/>840.125 - 844.875MHz<br/>0.25MHz increment</summary>
            China840 = &H5
            ''' <summary>China 840.<br/>840.125 - 844.875MHz<br/>0.25MHz increment</summary>
            China_840_125 = &H5

            ''' <summary>Korea.<br/>917.3 - 920.3MHz<br/>0.6MHz increment</summary>
            Korea = &H6

            ''' <summary>Taiwan.<br/>922.25 - 927.75MHz<br/>0.5MHz increment</summary>
            Taiwan = &H7
            ''' <summary>Taiwan.<br/>922.25 - 927.75MHz<br/>0.5MHz increment</summary>
            Taiwan_922_25 = &H7

            ''' <summary>Brazil.<br/>902.27 - 906.86MHz<br/>0.27MHz increment<br/>915.5 - 927.92MHz<br/>0.27MHz increment<br/></summary>
            Brazil = &H8

            ''' <summary>Uruguay.<br/>916.25 - 927.25MHz<br/>0.5MHz increment</summary>
            Uruguay = &H9

            ''' <summary>Israel.<br/>915.7 - 916.1MHz<br/>0.2MHz increment</summary>
            Israel = &HA

            ''' <summary>Japan.<br/>916.8 - 920.4MHz<br/>1.2MHz increment</summary>
            Japan_916_8 = &HB

            ''' <summary>Japan.<br/>920.4 - 923.4MHz<br/>0.2MHz increment<br/>RSSI Threshhold: -74dBm</summary>
            Japan_920_4 = &HC

            ''' <summary>Japan.<br/>916.8 - 919.2MHz<br/>1.2MHz increment (RSSI Threshhold: -74dBm)<br/>920.4 - 923.2MHz<br/>0.2MHz increment (RSSI Threshhold: -74dBm)</summary>
            Japan_916_8_923_2 = &HD

            ''' <summary>Japan.<br/>916.8 - 919.2MHz<br/>1.2MHz increment (RSSI Threshhold: -74dBm)<br/>920.4 - 922.2MHz<br/>0.2MHz increment (RSSI Threshhold: -74dBm)</summary>
            Japan_916_8_922_2 = &HE

            ''' <summary>Taiwan.<br/>920.25 - 927.75MHz<br/>0.5MHz increment</summary>
            Taiwan_920_25 = &HF

            ''' <summary>User defined.</summary>
            UserDefine = &HFE
        End Enum

        ''' <summary>List sort order.</summary>
        Public Enum SortOrderConstants
            ''' <summary>List ordered randomly.</summary>
            Random = 0
            ''' <summary>List ordered Ascending.</summary>
            Ascending = 1
            ''' <summary>List ordered descending.</summary>
            Descending = 2
        End Enum

#End Region

        ''' <summary>Profile ID.</summary>
        Public ReadOnly ProfileID As FrequencyProfileIDConstants
        ''' <summary>Listening time in milliseconds.</summary>
        Public ReadOnly ListeningTime As Integer
        ''' <summary>Max allocation time.</summary>
        Public ReadOnly MaxAllocationTime As Integer
        ''' <summary>Idle time.</summary>
        Public ReadOnly IdleTime As Integer

        ''' <summary>Create empty frequency list.</summary>
        ''' <param name="bProfileID">Profile ID.</param>
        ''' <param name="iListeningTime">Listening time in milliseconds.</param>
        ''' <param name="iMaxAllocationTime">Max allocation time.</param>
        ''' <param name="iIdleTime">Idle time.</param>
        Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer)

            '////////
            '// Assign properties.
            '////////
            ProfileID = bProfileID
            ListeningTime = iListeningTime
            MaxAllocationTime = iMaxAllocationTime
            IdleTime = iIdleTime

        End Sub

        ''' <summary>Create empty frequency list.</summary>
        ''' <param name="bProfileID">Profile ID.</param>
        Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants)

            '////////
            '// Set properties values with profile ID.
            '////////
            ProfileID = bProfileID
            ' Cases match by byte value, so the alias names Japan_952_4, China_920_625,
            ' China_840_125 and Taiwan_922_25 take the timing of their twin. SingleFrequency,
            ' UserDefine and any unlisted value fall to Case Else.
            Select Case bProfileID

                Case FrequencyProfileIDConstants.Europe, FrequencyProfileIDConstants.Europe_Default
                    ListeningTime = 1
                    MaxAllocationTime = 4000
                    IdleTime = 100

                Case FrequencyProfileIDConstants.Japan, FrequencyProfileIDConstants.Japan_916_8, FrequencyProfileIDConstants.Japan_920_4, _
                     FrequencyProfileIDConstants.Japan_916_8_923_2, FrequencyProfileIDConstants.Japan_916_8_922_2
                    ListeningTime = 10
                    MaxAllocationTime = 4000
                    IdleTime = 100

                Case FrequencyProfileIDConstants.USA
                    ListeningTime = 1
                    MaxAllocationTime = 400
                    IdleTime = 0

                Case FrequencyProfileIDConstants.China920
                    ListeningTime = 1
                    MaxAllocationTime = 10000
                    IdleTime = 0

                Case FrequencyProfileIDConstants.China840
                    ListeningTime = 1
                    MaxAllocationTime = 10000
                    IdleTime = 0

                Case FrequencyProfileIDConstants.Korea
                    ListeningTime = 1
                    MaxAllocationTime = 10000
                    IdleTime = 0

                Case FrequencyProfileIDConstants.Taiwan, FrequencyProfileIDConstants.Taiwan_920_25
                    ListeningTime = 1
                    MaxAllocationTime = 400
                    IdleTime = 0

                Case FrequencyProfileIDConstants.Brazil
                    ListeningTime = 1
                    MaxAllocationTime = 400
                    IdleTime = 0

                Case FrequencyProfileIDConstants.Uruguay
                    ListeningTime = 1
                    MaxAllocationTime = 400
                    IdleTime = 0

                Case FrequencyProfileIDConstants.Israel
                    ListeningTime = 1
                    MaxAllocationTime = 10000
                    IdleTime = 0

                Case Else
                    ListeningTime = 1
                    MaxAllocationTime = 10000
                    IdleTime = 0
            End Select

        End Sub

        ''' <summary>Get array of frequency list items.</summary>
        Public ReadOnly Property Item() As UHFFrequency()
            Get
                Dim oFrequencyList() As UHFFrequency = Nothing

                '////////
                '// Get array of items.
                '////////
                If Count > 0 Then
                    ' Item returns Nothing, not an empty array, when the list is empty. The array
                    ' is separate from the list, so replacing an element in it does not change the
                    ' list.
                    ReDim oFrequencyList(0 To Count - 1)
                    CopyTo(oFrequencyList)
                End If

                '////////
                '// Return object.
                '////////
                Return oFrequencyList
            End Get
        End Property

        ''' <summary>Convert to Byte array.</summary>
        ''' <param name="bIsForRegister">True for configuration, false for normal command.</param>
        Public Overloads Function ToBytes(ByVal bIsForRegister As Boolean) As Byte()
            Return UHFFrequenciesToBytes(bIsForRegister, Me)
        End Function

        ''' <summary>Convert to Byte array.</summary>
        ''' <param name="bIsForRegister">True for configuration, false for normal command.</param>
        ''' <param name="bIsRSSIThreshHoldOnHead">Indicate if RSSI threshold is place on head of data bytes.</param>
        Public Overloads Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsRSSIThreshHoldOnHead As Boolean) As Byte()
            Return UHFFrequenciesToBytes(bIsForRegister, bIsRSSIThreshHoldOnHead, Me)
        End Function

#Region "Shared methods of converting UHFFrequency object to byte array..."

        ''' <summary>
        ''' Works on a copy, so the caller's list is neither emptied nor reordered. Returns Nothing
        ''' for a Nothing or empty list.
        ''' </summary>
        Public Overloads Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal bIsRSSIThreshHoldOnHead As Boolean, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Byte()
            Dim ackDataPacket() As Byte = Nothing
            Dim listBytes() As Byte

            '////////
            '// Prepare data.
            '////////
            If Not oUHFFrequencyList Is Nothing AndAlso oUHFFrequencyList.Count > 0 Then
                Dim UHFFrequencies As New List(Of UHFFrequency)
                Dim iIndex As Integer = 0
                Dim iByteCount As Integer = 0
                Dim bIsRSSIThreshHoldOnHead2 As Boolean

                ackDataPacket = Nothing
                UHFFrequencies.AddRange(oUHFFrequencyList)

                ' When the threshold is carried once at the head, each channel is converted with
                ' the opposite flag, and the other way round.
                bIsRSSIThreshHoldOnHead2 = Not bIsRSSIThreshHoldOnHead

                '////////
                '// Get frequencies in random order.
                '////////
                Do While UHFFrequencies.Count > 0
                    ' Picks a random remaining channel, so the packet order changes from call to
                    ' call. Timer is never negative, so Rnd returns from its sequence instead of
                    ' reseeding. Rnd is below 1, so the index stays within 0 to Count - 1.
                    Dim oUHFFrequency As UHFFrequency = UHFFrequencies(Int(UHFFrequencies.Count * Rnd(DateAndTime.Timer)))
                    listBytes = oUHFFrequency.ToBytes(bIsForRegister, bIsRSSIThreshHoldOnHead2)
                    UHFFrequencies.Remove(oUHFFrequency)

                    ' The buffer is sized once, from the first picked channel, so every channel
                    ' must give the same byte count as that first one.
                    If ackDataPacket Is Nothing Then
                        iByteCount = listBytes.Length
                        If bIsRSSIThreshHoldOnHead Then
                            ' Example: 3 channels of 4 bytes with the threshold on head give 13
                            ' bytes, indexes 0 to 12, and the channels start at index 1. Only the
                            ' first picked channel's threshold is written to the head byte.
                            ReDim ackDataPacket(0 To iByteCount * oUHFFrequencyList.Count - 1 + 1)
                            ackDataPacket(0) = oUHFFrequency.RSSIThreshHoldToByte()
                            iIndex = 1
                        Else
                            ' Without the head byte, 3 channels of 4 bytes give 12 bytes.
                            ReDim ackDataPacket(0 To iByteCount * oUHFFrequencyList.Count - 1)
                        End If
                    End If
                    Array.Copy(listBytes, 0, ackDataPacket, iIndex, iByteCount)
                    iIndex += iByteCount
                    listBytes = Nothing
                Loop
            End If

            Return ackDataPacket

        End Function

        ''' <summary>
        ''' This overload, and so both ToBytes overloads reached through it, always puts the
        ''' threshold at the head, whatever the profile.
        ''' </summary>
        Public Overloads Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Byte()
            Return UHFFrequenciesToBytes(bIsForRegister, True, oUHFFrequencyList)
        End Function

        Public Overloads Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal oUHFFrequencies() As UHFFrequency) As Byte()
            ' A Nothing array becomes an empty list, so the result is Nothing.
            Dim oUHFFrequencyList As New List(Of UHFFrequency)

            '////////
            '// Convert array to list.
            '////////
            If Not oUHFFrequencies Is Nothing Then
                oUHFFrequencyList.AddRange(oUHFFrequencies)
            End If

            '////////
            '// Convert list to byte array.
            '////////
            Return UHFFrequenciesToBytes(bIsForRegister, oUHFFrequencyList)
        End Function

#End Region

#Region "Shared methods of creating default frequency list..."

        ''' <summary>Create object with default value of frequency list (profile ID).</summary>
        ''' <param name="bProfileID">Profile ID.</param>
        Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants) As UHFFrequencyList
            Dim oFrequencyList As UHFFrequencyList = Nothing
            Dim dblStartFrequency As Double
            Dim dblEndFrequency As Double
            Dim dblIncrementFrequency As Double
            Dim iRSSIThreshHold As Integer
            Dim bIsValidProfile As Boolean = True

            ' Brazil joins two sub-ranges that share one step and threshold. Each call applies the
            ' limit to its own sub-list, not to the merged list, and AddRange keeps only the first
            ' list's profile and timing. Worked: 902.27 to 906.86 gives 17 stepped channels plus
            ' the end, 18. 915.5 to 927.92 gives 46 plus the end, 47. That is 65 in all, equal to
            ' the head-layout limit Brazil gets.
            If bProfileID = FrequencyProfileIDConstants.Brazil Then
                dblIncrementFrequency = 0.27
                iRSSIThreshHold = -40
                dblStartFrequency = 902.27
                dblEndFrequency = 906.86
                oFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                dblStartFrequency = 915.5
                dblEndFrequency = 927.92
                Dim oFrequencyList2 As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                oFrequencyList.AddRange(oFrequencyList2)

            ElseIf bProfileID = FrequencyProfileIDConstants.Japan_916_8_923_2 Then
                iRSSIThreshHold = -74
                dblStartFrequency = 916.8
                dblEndFrequency = 919.2
                dblIncrementFrequency = 1.2
                oFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                dblStartFrequency = 920.4
                dblEndFrequency = 923.2
                dblIncrementFrequency = 0.2
                Dim oFrequencyList2 As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                oFrequencyList.AddRange(oFrequencyList2)

            ElseIf bProfileID = FrequencyProfileIDConstants.Japan_916_8_922_2 Then
                iRSSIThreshHold = -74
                dblStartFrequency = 916.8
                dblEndFrequency = 919.2
                dblIncrementFrequency = 1.2
                oFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                dblStartFrequency = 920.4
                dblEndFrequency = 922.2
                dblIncrementFrequency = 0.2
                Dim oFrequencyList2 As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                oFrequencyList.AddRange(oFrequencyList2)

            Else

                Select Case bProfileID
                    Case FrequencyProfileIDConstants.Europe, FrequencyProfileIDConstants.Europe_Default
                        dblStartFrequency = 865.7
                        dblEndFrequency = 867.5
                        dblIncrementFrequency = 0.6
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Japan
                        dblStartFrequency = 952.4
                        dblEndFrequency = 953.6
                        dblIncrementFrequency = 1.2
                        iRSSIThreshHold = -87

                    Case FrequencyProfileIDConstants.USA
                        dblStartFrequency = 902.75
                        dblEndFrequency = 927.25
                        dblIncrementFrequency = 0.5
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.China920
                        dblStartFrequency = 920.625
                        dblEndFrequency = 924.375
                        dblIncrementFrequency = 0.75
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.China840
                        dblStartFrequency = 840.125
                        dblEndFrequency = 844.875
                        dblIncrementFrequency = 0.25
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Korea
                        dblStartFrequency = 917.3
                        dblEndFrequency = 920.3
                        dblIncrementFrequency = 0.6
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Taiwan
                        dblStartFrequency = 922.25
                        dblEndFrequency = 927.75
                        dblIncrementFrequency = 0.5
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Uruguay
                        dblStartFrequency = 916.25
                        dblEndFrequency = 927.25
                        dblIncrementFrequency = 0.5
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Israel
                        dblStartFrequency = 915.7
                        dblEndFrequency = 916.1
                        dblIncrementFrequency = 0.2
                        iRSSIThreshHold = -40

                    Case FrequencyProfileIDConstants.Japan_916_8
                        dblStartFrequency = 916.8
                        dblEndFrequency = 920.4
                        dblIncrementFrequency = 1.2
                        iRSSIThreshHold = -74

                    Case FrequencyProfileIDConstants.Japan_920_4
                        dblStartFrequency = 920.4
                        dblEndFrequency = 923.4
                        dblIncrementFrequency = 0.2
                        iRSSIThreshHold = -74

                    Case FrequencyProfileIDConstants.Taiwan_920_25
                        dblStartFrequency = 920.25
                        dblEndFrequency = 927.75
                        dblIncrementFrequency = 0.5
                        iRSSIThreshHold = -40

                    ' SingleFrequency, UserDefine and unlisted values leave the result Nothing, so
                    ' callers must check it.
                    Case Else
                        bIsValidProfile = False
                End Select

                If bIsValidProfile Then
                    oFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
                End If
            End If

            Return oFrequencyList

        End Function

        ''' <summary>Get maximum number of frequencies allow in a list.</summary>
        ''' <param name="bProfileID">Profile ID. RSSI threshhold is set at head of data for profile "Brazil", otherwise set at tail of data.</param>
        Public Shared Function GetProfileMaxFrequencyCount(bProfileID As FrequencyProfileIDConstants) As Integer
            ' Only Brazil gets the head layout and the larger limit here.
            Return GetProfileMaxFrequencyCount(bProfileID = FrequencyProfileIDConstants.Brazil)
        End Function

        ''' <summary>Get maximum number of frequencies allow in a list.</summary>
        ''' <param name="bIsRSSIThreshHoldOnHead">Indicate if RSSI threshold is place on head of data bytes.</param>
        Public Shared Function GetProfileMaxFrequencyCount(bIsRSSIThreshHoldOnHead As Boolean) As Integer
            ' The limit is 53 with the threshold at the tail and 65 with it at the head.
            Dim iCount As Integer = 53
            If bIsRSSIThreshHoldOnHead Then
                iCount = 65
            End If
            Return iCount
        End Function

        ''' <summary>
        ''' Appends to the list, so the limit check also counts channels already in it.
        ''' </summary>
        Private Shared Sub appendFrequencyToList(bProfileID As FrequencyProfileIDConstants, oUHFFrequencyList As UHFFrequencyList, dblStartFrequency As Double, dblEndFrequency As Double, dblIncrementFrequency As Double, iRSSIThreshHold As Integer)
            If Not oUHFFrequencyList Is Nothing Then
                Dim iMaxFrequencyCount As Integer = GetProfileMaxFrequencyCount(bProfileID)
                ' A zero, negative or near-zero step adds only the start, and also the end when it
                ' differs from the start by at least 0.000001 MHz. Not stepping here also keeps a
                ' zero Step from looping forever.
                If dblIncrementFrequency < 0.00000001 Then
                    oUHFFrequencyList.Add(New UHFFrequency(dblStartFrequency, iRSSIThreshHold))
                    If iMaxFrequencyCount > 1 AndAlso Math.Abs(dblStartFrequency - dblEndFrequency) >= 0.000001 Then
                        oUHFFrequencyList.Add(New UHFFrequency(dblEndFrequency, iRSSIThreshHold))
                    End If

                Else
                    ' The loop stops half a step short of the end so that rounding in the Double
                    ' counter cannot add a channel at, or just below, the end, which is added
                    ' after the loop. Example: Europe 865.7 to 867.5 by 0.6 runs only up to 867.2,
                    ' giving 865.7, 866.3 and 866.9, then 867.5. If the start is above the end,
                    ' the body never runs and only the end is added.
                    For dblFrequency As Double = dblStartFrequency To dblEndFrequency - (dblIncrementFrequency / 2) Step dblIncrementFrequency
                        'Make sure the number of frequency in a list does not exceed limit.
                        If oUHFFrequencyList.Count < (iMaxFrequencyCount - 1) Then
                            ' Stopping one below the limit leaves room for the end frequency, so a
                            ' new list holds at most the limit. When the loop is cut short, the
                            ' stepped channels between the last value and the end are skipped.
                            oUHFFrequencyList.Add(New UHFFrequency(dblFrequency, iRSSIThreshHold))
                        Else
                            Exit For
                        End If
                    Next

                    ' The end is always added, even when the loop ran zero times or stopped at the
                    ' limit. Example: USA 902.75 to 927.25 by 0.5 gives 49 stepped channels plus
                    ' the end, 50 in all, under the limit of 53.
                    oUHFFrequencyList.Add(New UHFFrequency(dblEndFrequency, iRSSIThreshHold))
                End If
            End If
        End Sub

        ''' <summary>Create object with frequency list data.</summary>
        ''' <param name="bProfileID">Profile ID.</param>
        ''' <param name="dblStartFrequency">Start frequency in MHz.</param>
        ''' <param name="dblEndFrequency">End frequency in MHz.</param>
        ''' <param name="dblIncrementFrequency">Increment frequency in MHz.</param>
        ''' <param name="iRSSIThreshHold">RSSI threshhold level.</param>
        Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants, _
                                                   ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, _
                                                   ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
            ' The one-argument constructor takes its timing from the profile.
            Dim oFrequencyList As New UHFFrequencyList(bProfileID)
            appendFrequencyToList(bProfileID, oFrequencyList, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            Return oFrequencyList
        End Function

        ''' <summary>Create object with profile ID setting.</summary>
        ''' <param name="bProfileID">Profile ID.</param>
        ''' <param name="iListeningTime">Listening time in milliseconds.</param>
        ''' <param name="iMaxAllocationTime">Max allocation time.</param>
        ''' <param name="iIdleTime">Idle time.</param>
        ''' <param name="dblStartFrequency">Start frequency in MHz.</param>
        ''' <param name="dblEndFrequency">End frequency in MHz.</param>
        ''' <param name="dblIncrementFrequency">Increment frequency in MHz.</param>
        ''' <param name="iRSSIThreshHold">RSSI threshhold level.</param>
        Public Shared Function createFrequencyList(bProfileID As FrequencyProfileIDConstants, iListeningTime As Integer, iMaxAllocationTime As Integer, iIdleTime As Integer, _
                                                   ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, _
                                                   ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
            ' The caller's timing is used instead of the profile's.
            Dim oFrequencyList As New UHFFrequencyList(bProfileID, iListeningTime, iMaxAllocationTime, iIdleTime)
            appendFrequencyToList(bProfileID, oFrequencyList, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            Return oFrequencyList
        End Function

#End Region

#Region "Shared methods of comparing frequency list data..."

        Public Shared Function IsFrequencyListEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList) As Boolean
            ' 255 is the value of Europe_Default, so a list tagged Europe_Default compares equal
            ' to one tagged Europe.
            Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, 255, FrequencyProfileIDConstants.Europe)
        End Function

        Public Shared Function IsFrequencyListEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList, ByVal iDefaultProfileIDValue As Integer, ByVal iDefaultProfileID As FrequencyProfileIDConstants) As Boolean
            Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, iDefaultProfileIDValue, iDefaultProfileID)
        End Function

        ''' <summary>Determine if two frequency list data are equals.</summary>
        ''' <param name="oUHFFrequencyListA">First frequency list data.</param>
        ''' <param name="oUHFFrequencyListB">Second frequency list data.</param>
        ''' <remarks>RSSI threshold is included in comparing.</remarks>
        Public Shared Function IsEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList) As Boolean
            Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, 255, FrequencyProfileIDConstants.Europe)
        End Function

        ''' <summary>Determine if two frequency list data are equals.</summary>
        ''' <param name="oUHFFrequencyListA">First frequency list data.</param>
        ''' <param name="oUHFFrequencyListB">Second frequency list data.</param>
        ''' <param name="iDefaultProfileIDValue">Default profile ID value to substitude.</param>
        ''' <param name="iDefaultProfileID">Default profile ID value.</param>
        ''' <remarks>RSSI threshold is included in comparing.</remarks>
        Public Shared Function IsEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList, ByVal iDefaultProfileIDValue As Integer, ByVal iDefaultProfileID As FrequencyProfileIDConstants) As Boolean
            Dim bIsEqual As Boolean = False

            ' Nothing on either side, or empty lists, always compare unequal, even when both lists
            ' are empty.
            If Not oUHFFrequencyListA Is Nothing AndAlso Not oUHFFrequencyListB Is Nothing Then
                Dim iCount As Integer = oUHFFrequencyListA.Count
                '////////
                '// Check if list counts are the same.
                '////////
                If iCount > 0 AndAlso iCount = oUHFFrequencyListB.Count Then
                    Dim oFrequencyList1 As List(Of UHFFrequency)
                    Dim oFrequencyList2 As List(Of UHFFrequency)
                    Dim oFrequencyA As UHFFrequency
                    Dim oFrequencyB As UHFFrequency
                    Dim iProfileIDA As FrequencyProfileIDConstants
                    Dim iProfileIDB As FrequencyProfileIDConstants
                    Dim iIndex As Integer

                    bIsEqual = True

                    '////////
                    '// Check if profile ID matches.
                    '////////
                    With oUHFFrequencyListA
                        iProfileIDA = .ProfileID
                        iProfileIDB = oUHFFrequencyListB.ProfileID
                        ' A value outside 0 to 255, such as -1, turns the substitution off. It is
                        ' applied to both sides before they are compared.
                        If iDefaultProfileIDValue >= 0 AndAlso iDefaultProfileIDValue <= 255 Then
                            If CInt(iProfileIDA) = iDefaultProfileIDValue Then iProfileIDA = iDefaultProfileID
                            If CInt(iProfileIDB) = iDefaultProfileIDValue Then iProfileIDB = iDefaultProfileID
                        End If
                        ' MaxAllocationTime is not part of the comparison.
                        If iProfileIDA <> iProfileIDB Then
                            bIsEqual = False

                            '////////
                            '// Check if Listening time matches.
                            '////////
                        ElseIf .ListeningTime <> oUHFFrequencyListB.ListeningTime Then
                            bIsEqual = False

                            '////////
                            '// Check if Idle time matches.
                            '////////
                        ElseIf .IdleTime <> oUHFFrequencyListB.IdleTime Then
                            bIsEqual = False
                        End If
                    End With

                    If bIsEqual Then
                        '////////
                        '// Sort list 1 and list 2 for comparing.
                        '////////
                        bIsEqual = False
                        ' Copies are sorted, so the callers' lists keep their order and channel
                        ' order does not affect the result.
                        oFrequencyList1 = New List(Of UHFFrequency)
                        oFrequencyList2 = New List(Of UHFFrequency)
                        oFrequencyList1.AddRange(oUHFFrequencyListA)
                        oFrequencyList2.AddRange(oUHFFrequencyListB)
                        SortFrequencyList(oFrequencyList1, SortOrderConstants.Ascending)
                        SortFrequencyList(oFrequencyList2, SortOrderConstants.Ascending)

                        '////////
                        '// Compare each frequency and it's threshold.
                        '////////
                        For iIndex = 0 To iCount - 1
                            ' Reset on every pass, so that Exit For on a mismatch leaves False.
                            ' Only a pass that finishes sets True.
                            bIsEqual = False
                            oFrequencyA = oFrequencyList1(iIndex)
                            oFrequencyB = oFrequencyList2(iIndex)
                            With oFrequencyA
                                ' Frequencies need only agree within 0.0001 MHz, which absorbs
                                ' Double rounding from stepped generation. Thresholds must match
                                ' exactly.
                                If Math.Abs(.FrequencyMHz - oFrequencyB.FrequencyMHz) > 0.0001 Then Exit For
                                If .RSSIThreshHold <> oFrequencyB.RSSIThreshHold Then Exit For
                            End With
                            bIsEqual = True
                        Next
                    End If
                End If
            End If

            Return bIsEqual

        End Function

#End Region

        ''' <summary>Sort frequency list items.</summary>
        ''' <param name="oUHFFrequencyList">Frequency List to sort.</param>
        ''' <param name="iSortOrder">Sort order.</param>
        Public Shared Sub SortFrequencyList(ByVal oUHFFrequencyList As List(Of UHFFrequency), ByVal iSortOrder As SortOrderConstants)
            ' Sorts in place. Any order other than Random and Ascending sorts descending. Nothing
            ' is ignored.
            If Not oUHFFrequencyList Is Nothing Then
                Dim iIndexA As Integer
                Dim iIndexB As Integer
                Dim oItemA As UHFFrequency
                Dim oItemB As UHFFrequency
                Dim bShowSort As Boolean
                Dim iCount As Integer

                With oUHFFrequencyList
                    iCount = .Count

                    If iSortOrder = SortOrderConstants.Random Then
                        '////////
                        '// Sort randomly.
                        '////////
                        For iIndexA = 0 To iCount - 1
                            ' Each position swaps with a random one. A draw of the same index is
                            ' retried once, and if it repeats, that position stays put for this
                            ' pass.
                            iIndexB = Int(iCount * Rnd(DateAndTime.Timer))
                            If iIndexA = iIndexB Then
                                iIndexB = Int(iCount * Rnd(DateAndTime.Timer))
                            End If

                            If iIndexA <> iIndexB Then
                                '////////
                                '// Remove items to sort
                                '////////
                                oItemA = .Item(iIndexA)
                                oItemB = .Item(iIndexB)
                                .Remove(oItemA)
                                .Remove(oItemB)

                                ' Both items were removed, so the list is two shorter. Inserting
                                ' at the smaller index first keeps the larger index pointing at
                                ' the right slot. Example: items at 2 and 5 are removed, one is
                                ' inserted at 2 and then the other at 5, and each ends up in the
                                ' other's old slot. The reverse order would shift the first insert
                                ' one place too far.
                                If iIndexA > iIndexB Then
                                    '////////
                                    '// Insert items by smaller index first.
                                    '////////
                                    .Insert(iIndexB, oItemA)
                                    .Insert(iIndexA, oItemB)
                                Else
                                    '////////
                                    '// Insert items by smaller index first.
                                    '////////
                                    .Insert(iIndexA, oItemB)
                                    .Insert(iIndexB, oItemA)
                                End If
                            End If
                        Next

                    Else
                        '////////
                        '// Sort in Ascending/Descending order.
                        '////////
                        For iIndexA = 0 To iCount - 2
                            ' Exchange sort with n*(n-1)/2 comparisons. Equal frequencies are
                            ' never swapped.
                            For iIndexB = iIndexA + 1 To iCount - 1
                                ' Read again on each pass, because a swap replaces the item at
                                ' iIndexA.
                                oItemA = .Item(iIndexA)
                                oItemB = .Item(iIndexB)
                                bShowSort = False

                                If iSortOrder = SortOrderConstants.Ascending Then
                                    If oItemA.FrequencyMHz > oItemB.FrequencyMHz Then
                                        bShowSort = True
                                    End If
                                Else
                                    If oItemA.FrequencyMHz < oItemB.FrequencyMHz Then
                                        bShowSort = True
                                    End If
                                End If

                                If bShowSort Then
                                    '////////
                                    '// Remove items to sort.
                                    '////////
                                    .Remove(oItemA)
                                    .Remove(oItemB)

                                    '////////
                                    '// Insert items by smaller index first.
                                    '////////
                                    .Insert(iIndexA, oItemB)
                                    .Insert(iIndexB, oItemA)
                                End If
                            Next
                        Next
                    End If
                End With
            End If
        End Sub

    End Class

    ''' <summary>Item object for Combo list.</summary>
    <DebuggerDisplay("IsDefault: {IsDefault}, Value: {Value}Text: {Text}")> _
    <DebuggerNonUserCodeAttribute()> _
    Public Class ComboBoxItem

        ''' <summary>True if an item is default value.</summary>
        Public ReadOnly IsDefault As Boolean
        ''' <summary>Item value.</summary>
        Public ReadOnly Value As Integer
        ''' <summary>Display text.</summary>
        Public ReadOnly Text As String

        ''' <summary>Initialize object.</summary>
        ''' <param name="bIsDefault">True if an item with default value.</param>
        ''' <param name="iValue">Item value.</param>
        ''' <param name="szText">Display text.</param>
        Public Sub New(ByVal bIsDefault As Boolean, ByVal iValue As Integer, ByVal szText As String)
            '////////
            '// Assign properties.
            '////////
            IsDefault = bIsDefault
            Value = iValue
            Text = szText
        End Sub

        ''' <summary>Initialize object.</summary>
        ''' <param name="iValue">Item value.</param>
        ''' <param name="szText">Display text.</param>
        Public Sub New(ByVal iValue As Integer, ByVal szText As String)
            Me.New(False, iValue, szText)
        End Sub

        ''' <summary>Return text value.</summary>
        Public Overrides Function ToString() As String
            ' The combobox shows this text when no DisplayMember is set.
            Return Text
        End Function

        ''' <summary>Get current value selected on combobox.</summary>
        ''' <param name="oComboBox">Combobox control to get item value.</param>
        Public Shared Function GetCurrentItemValue(ByVal oComboBox As ComboBox) As Integer
            ' -1 means there is no combobox, no selection and no default item, or that a failure
            ' occurred, such as an item that is not a ComboBoxItem.
            Dim iValue As Integer = -1

            If Not oComboBox Is Nothing Then
                Try
                    With oComboBox
                        Dim iIndex As Integer = .SelectedIndex

                        '////////
                        '// Check if any item is selected.
                        '////////
                        If iIndex = -1 Then
                            '////////
                            '// Check if any item is default item
                            '////////
                            Dim iItemIndex As Integer
                            Dim oItem As ComboBoxItem

                            ' With nothing selected, the value of the first default item is used.
                            For iItemIndex = 0 To .Items.Count - 1
                                oItem = CType(.Items(iItemIndex), ComboBoxItem)
                                If oItem.IsDefault Then
                                    iValue = oItem.Value
                                    Exit For
                                End If
                            Next
                        Else
                            '////////
                            '// Get item by index.
                            '////////
                            With CType(.Items(iIndex), ComboBoxItem)
                                iValue = .Value
                            End With
                        End If
                    End With
                Catch ex As Exception
                    Debug.Print("ComboBoxItem.GetCurrentItemValue - " & ex.ToString())
                End Try
            End If

            Return iValue

        End Function

        ''' <summary>Select combobox item with value.</summary>
        ''' <param name="oComboBox">Combobox object to set item.</param>
        ''' <param name="iValue">Item value.</param>
        ''' <returns>Index of item, return -1 if item is not found.</returns>
        Public Shared Function SelectItemByValue(oComboBox As ComboBox, iValue As Integer) As Integer
            Dim iCBIndex As Integer = -1
            Dim oCB As ComboBox

            '////////
            '// Check if combobox object is assigned.
            '////////
            If Not oComboBox Is Nothing Then
                oCB = oComboBox

                Try
                    ' The default is included, so an unknown value selects the default item. With
                    ' neither, the index -1 clears the selection.
                    iCBIndex = FindItemIndex(oComboBox, iValue, True)
                    oCB.SelectedIndex = iCBIndex
                Catch ex As Exception
                    Debug.Print("ComboBoxItem.SelectItemByValue - " & ex.ToString())
                End Try
            End If

            Return iCBIndex
        End Function

        ''' <summary>Select combobox item with default value.</summary>
        ''' <param name="oComboBox">Combobox object to set item.</param>
        ''' <returns>Index of item, return -1 if item is not found.</returns>
        Public Shared Function SelectDefaultItem(ByVal oComboBox As ComboBox) As Integer
            Dim iCBIndex As Integer = -1
            Dim iIndex As Integer
            Dim oCData As ComboBoxItem
            Dim oCB As ComboBox

            '////////
            '// Check if combobox object is assigned.
            '////////
            If Not oComboBox Is Nothing Then
                oCB = oComboBox

                Try
                    ' This picks the first default item, while FindItemIndex falls back to the
                    ' last one.
                    For iIndex = 0 To oCB.Items.Count - 1
                        oCData = CType(oCB.Items(iIndex), ComboBoxItem)
                        With oCData
                            If .IsDefault Then
                                '////////
                                '// Default item found, select it.
                                '////////
                                iCBIndex = iIndex
                                oCB.SelectedIndex = iCBIndex
                                Exit For
                            End If
                        End With
                    Next
                Catch ex As Exception
                    Debug.Print("ComboBoxItem.SelectDefaultItem - " & ex.ToString())
                End Try
            End If

            Return iCBIndex
        End Function

        ''' <summary>Get item index with specified value.</summary>
        ''' <param name="oComboBox">Combobox object to find item with value.</param>
        ''' <param name="iValue">Item value to search.</param>
        ''' <remarks>If item is not found and default item is existing on combobox, index of default item will be returned.</remarks>
        Public Shared Function FindItemIndex(ByVal oComboBox As ComboBox, iValue As Integer) As Integer
            Return FindItemIndex(oComboBox, iValue, True)
        End Function

        ''' <summary>Get item index with specified value.</summary>
        ''' <param name="oComboBox">Combobox object to find item with value.</param>
        ''' <param name="iValue">Item value to search.</param>
        ''' <param name="bIsIncludeDefault">Specify if default item index should be returned on item not found.</param>
        ''' <remarks>If item is not found and default item is existing on combobox, index of default item will be returned.</remarks>
        Public Shared Function FindItemIndex(ByVal oComboBox As ComboBox, ByVal iValue As Integer, ByVal bIsIncludeDefault As Boolean) As Integer
            Dim iCBIndex As Integer = -1
            Dim iIndex As Integer
            Dim oCData As ComboBoxItem
            Dim oCB As ComboBox

            '////////
            '// Check if combobox object is assigned.
            '////////
            If Not oComboBox Is Nothing Then
                oCB = oComboBox

                Try
                    ' An exact value match wins at once. A default item is only remembered, and a
                    ' later default replaces it, so the last default is returned when nothing
                    ' matches. An item that is not a ComboBoxItem makes the cast throw, and the
                    ' index found so far is returned.
                    For iIndex = 0 To oCB.Items.Count - 1
                        oCData = CType(oCB.Items(iIndex), ComboBoxItem)
                        With oCData
                            If iValue = .Value Then
                                '////////
                                '// Item with value is found.
                                '////////
                                iCBIndex = iIndex
                                Exit For
                            ElseIf bIsIncludeDefault AndAlso .IsDefault Then
                                iCBIndex = iIndex
                            End If
                        End With
                    Next
                Catch ex As Exception
                    Debug.Print("ComboBoxItem.FindItemIndex - " & ex.ToString())
                End Try
            End If

            Return iCBIndex
        End Function

        ''' <summary>Get combobox data item with specified value.</summary>
        ''' <param name="oComboBox">Combobox object to find item with value.</param>
        ''' <param name="iValue">Item value to search.</param>
        ''' <remarks>If item is not found and default item is existing on combobox, default data item will be returned.<br/><br/>The function return type is changed from Integer to ComboBoxItem after version 1.0.0.6</remarks>
        Public Shared Function FindItem(ByVal oComboBox As ComboBox, iValue As Integer) As ComboBoxItem
            Return FindItem(oComboBox, iValue, True)
        End Function

        ''' <summary>Get combobox data item with specified value.</summary>
        ''' <param name="oComboBox">Combobox object to find item with value.</param>
        ''' <param name="iValue">Item value to search.</param>
        ''' <param name="bIsIncludeDefault">Specify if default data item should be returned on item not found.</param>
        ''' <remarks>If item is not found and default item is existing on combobox, default data item will be returned.<br/><br/>The function return type is changed from Integer to ComboBoxItem after version 1.0.0.6</remarks>
        Public Shared Function FindItem(ByVal oComboBox As ComboBox, ByVal iValue As Integer, ByVal bIsIncludeDefault As Boolean) As ComboBoxItem
            Dim oCData As ComboBoxItem = Nothing
            If Not oComboBox Is Nothing Then
                Dim iCBIndex As Integer
                Dim oCB As ComboBox

                With oComboBox
                    oCB = oComboBox
                    iCBIndex = FindItemIndex(oComboBox, iValue, bIsIncludeDefault)
                    ' Nothing when there is no match and no default to fall back on.
                    If iCBIndex >= 0 Then
                        oCData = DirectCast(oCB.Items(iCBIndex), ComboBoxItem)
                    End If
                End With
            End If
            Return oCData
        End Function

        ''' <summary>Set combobox data item from Enum type and default value.</summary>
        ''' <param name="oComboBox">Combobox object to set item.</param>
        ''' <param name="oEnumType">Enum type.</param>
        ''' <param name="DefaultValue">Default value of Enum.</param>
        Public Shared Sub SetItems(ByVal oComboBox As ComboBox, ByVal oEnumType As Type, ByVal DefaultValue As Object)
            Dim oSelectedItem As String = Nothing
            Dim oValueList As Array
            Dim oItemNameList() As String
            Dim szItemName As String
            Dim szItemDescription As String
            Dim iIndex As Integer
            Dim oCustomAttribute As Object
            Dim oAttribute As System.ComponentModel.DescriptionAttribute
            Dim oField As System.Reflection.FieldInfo
            Dim iItemValue As Integer
            Dim ex As Exception

            '////////
            '// Check if combobox object is assigned.
            '////////
            If Not oComboBox Is Nothing AndAlso Not oEnumType Is Nothing Then
                ' If the type is not an Enum, or DefaultValue is of another type, these calls
                ' throw. Both lists then become Nothing, and the combobox is left empty after the
                ' Clear below.
                Try
                    If Not DefaultValue Is Nothing Then
                        '////////
                        '// Get current selected item name.
                        '////////
                        If [Enum].IsDefined(oEnumType, DefaultValue) Then
                            ' When several names share this value, GetName returns one of them,
                            ' and only that name is marked as the default item.
                            oSelectedItem = [Enum].GetName(oEnumType, DefaultValue)
                        End If
                    End If
                    '////////
                    '// Get list of items.
                    '////////
                    oItemNameList = [Enum].GetNames(oEnumType)
                    oValueList = [Enum].GetValues(oEnumType)
                Catch ex
                    '////////
                    '// Error.
                    '////////
                    oItemNameList = Nothing
                    oValueList = Nothing
                End Try

                With oComboBox
                    With .Items
                        '////////
                        '// Remove old items.
                        '////////
                        .Clear()

                        If Not oItemNameList Is Nothing AndAlso oValueList.Length = oItemNameList.Length Then
                            For iIndex = 0 To CInt(oItemNameList.Length - 1)
                                'Get name of item.
                                szItemName = oItemNameList(iIndex)

                                ' The member name is the fallback text when no
                                ' DescriptionAttribute is set.
                                szItemDescription = szItemName

                                If Not szItemName Is Nothing Then
                                    '////////
                                    '// Get the name and string value of the description attribute if the
                                    '// [Description()] attribute has been applied to this member
                                    '////////
                                    oField = oEnumType.GetField(szItemName)

                                    If Not oField Is Nothing Then
                                        oCustomAttribute = Attribute.GetCustomAttribute(oField, GetType(System.ComponentModel.DescriptionAttribute))

                                        If Not oCustomAttribute Is Nothing Then
                                            oAttribute = DirectCast(oCustomAttribute, System.ComponentModel.DescriptionAttribute)
                                            '////////
                                            '// Set Description text as item display name.
                                            '////////
                                            szItemDescription = oAttribute.Description()
                                        End If
                                    End If
                                End If

                                Try
                                    '////////
                                    '// Get Enum value.
                                    '////////
                                    iItemValue = CInt(oValueList(iIndex))

                                    ' Names are matched ignoring case.
                                    If Not oSelectedItem Is Nothing AndAlso String.Compare(szItemName, oSelectedItem, True) = 0 Then
                                        '////////
                                        '// Add item and select it as default item.
                                        '////////
                                        oComboBox.SelectedIndex = .Add(New ComboBoxItem(True, iItemValue, szItemDescription))

                                    Else
                                        '////////
                                        '// Add item.
                                        '////////
                                        .Add(New ComboBoxItem(iItemValue, szItemDescription))
                                    End If
                                Catch ex
                                    Debug.Print("ComboBoxItem.SetItems: " & ex.ToString())
                                End Try
                            Next
                        End If
                    End With
                End With
            End If
        End Sub

    End Class

    ''' <summary>Item object for Listbox list.</summary>
    <DebuggerDisplay("IsDefault: {IsDefault}, Value: {Value}Text: {Text}")> _
    <DebuggerNonUserCodeAttribute()> _
    Public Class ListValueItem
        Inherits ComboBoxItem

        ''' <summary>
        ''' The argument order is text then value, the reverse of ComboBoxItem.
        ''' </summary>
        Public Sub New(ByVal szText As String, ByVal iValue As Integer)
            MyBase.New(iValue, szText)
        End Sub

        Public Sub New(ByVal bIsDefault As Boolean, ByVal szText As String, ByVal iValue As Integer)
            MyBase.New(bIsDefault, iValue, szText)
        End Sub

        ''' <summary>
        ''' Every item must be a ListValueItem, and a Nothing list throws, because errors are not
        ''' caught here. A value match ends the search. An item equal to iDefaultValue is kept as a
        ''' fallback, and a later one replaces it. When iValue equals iDefaultValue, the first case
        ''' wins and the first such item is returned.
        ''' </summary>
        Public Shared Function FindItem(oList As IList, iValue As Integer, iDefaultValue As Integer) As ListValueItem
            Dim oItem As ListValueItem = Nothing
            Dim oListItem As ListValueItem
            Dim iIndex As Integer

            With oList
                For iIndex = 0 To .Count - 1
                    oListItem = DirectCast(.Item(iIndex), ListValueItem)
                    Select Case oListItem.Value
                        Case iValue
                            oItem = oListItem
                            Exit For
                        Case iDefaultValue
                            oItem = oListItem
                    End Select
                Next
            End With

            Return oItem

        End Function

        ''' <summary>
        ''' Same rules as FindItem, returning the index instead, or -1 when neither value is found.
        ''' </summary>
        Public Shared Function FindItemIndex(oList As IList, iValue As Integer, iDefaultValue As Integer) As Integer
            Dim iItemIndex As Integer = -1
            Dim iIndex As Integer

            With oList
                For iIndex = 0 To .Count - 1
                    Select Case DirectCast(.Item(iIndex), ListValueItem).Value
                        Case iValue
                            iItemIndex = iIndex
                            Exit For

                        Case iDefaultValue
                            iItemIndex = iIndex
                    End Select
                Next
            End With

            Return iItemIndex

        End Function
    End Class


End Namespace
