Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Linq

Namespace com.cyteren
    ''' <summary>
    ''' Queries and configures the reader's Wi-Fi module by sending text commands through the
    ''' ExtraCommand methods of _um800l and reading reply values back from its GNetPlus object. Most
    ''' queries raise the timeouts for the exchange and write the values read beforehand back
    ''' afterwards. The query and set methods catch every exception and return whatever result they
    ''' had reached, so callers see Nothing, False or a partial result instead of an exception.
    ''' </summary>
    Friend Class WiFiCommon : Inherits AgentBase

        ''' <summary>
        ''' MAC address cached by GetWiFiMacAddress. Nothing means it has not been read yet or the
        ''' last read found no quoted value, so the next call queries the module again.
        ''' </summary>
        Private _wifiMacAddress As String = Nothing


        Friend Sub New(ByVal um800l As UM800L)
            MyBase.New(um800l)
        End Sub

        Friend Overrides Sub ClearMemory()
            ' Dropping the cache makes the next GetWiFiMacAddress call send +CIPSTAMAC_CUR? again
            ' instead of returning the stored value.
            _wifiMacAddress = Nothing
        End Sub

        ''' <summary>
        ''' Puts a backslash before each backslash, quote and comma so the value can sit between
        ''' quotes in a command.
        ''' </summary>
        Private Shared Function EscapeCommandValue(ByVal value As String) As String
            If value Is Nothing Then Return Nothing
            Return value.Replace("\", "\\").Replace("""", "\""").Replace(",", "\,")
        End Function

        ''' <summary>
        ''' Returns the address in upper case, or Nothing when there is no reader, the command fails
        ''' or no reply value holds a quoted string. A successful command stores the result even
        ''' when it is Nothing, which leaves the cache empty so that a later call retries.
        ''' </summary>
        Friend Function GetWiFiMacAddress() As String
            GetWiFiMacAddress = Nothing
            Try
                If (_wifiMacAddress Is Nothing) Then
                    Dim extraSuccess As Boolean
                    Const CommandToGetMacAddress As String = "+CIPSTAMAC_CUR?"

                    If (_um800l IsNot Nothing) Then
                        Dim oldTimeout As Integer = _um800l.GNetPlus.Timeout
                        Dim oldWaitMultipleTimeout As Integer = _um800l.GNetPlus.WaitMultipleReplyTimeout
                        ' Both waits are 5000 for this one exchange; the values captured just
                        ' above are written back after the reply is parsed.
                        _um800l.Timeout = 5000
                        _um800l.WaitMultipleReplyTimeout = 5000
                        Try
                        extraSuccess = _um800l.ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetMacAddress)
                        If extraSuccess Then
                            Dim tmp As String
                            With _um800l.GNetPlus
                                Dim count As Integer = .GetReplyValuesCount()
                                ' Keeps the first reply value that yields a non-empty quoted
                                ' string.
                                For index As Integer = 0 To count - 1
                                    tmp = Nothing
                                    If (.GetReplyValues(index, tmp)) Then
                                        If (tmp IsNot Nothing) Then
                                            If tmp.StartsWith("""") Then
                                                ' Position 2 is the first character after the
                                                ' opening quote, since Mid and InStr count from 1.
                                                ' For "aa:bb:cc:dd:ee:ff" the closing quote is at
                                                ' 19, so Mid takes 17 characters and UCase gives
                                                ' AA:BB:CC:DD:EE:FF.
                                                Dim tempIndex1 As Integer = 2
                                                Dim tempIndex2 As Integer = InStr(tempIndex1, tmp, """")
                                                ' Empty quotes put the closing quote at 2 and a
                                                ' missing one makes InStr return 0; both fail this
                                                ' test and the loop moves on.
                                                If (tempIndex2 > tempIndex1) Then
                                                    GetWiFiMacAddress = UCase(Mid(tmp, tempIndex1, tempIndex2 - tempIndex1))
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End With

                            ' Stored only after a successful command, so a failed exchange never
                            ' fills the cache.
                            _wifiMacAddress = GetWiFiMacAddress
                        End If

                        Finally
                        _um800l.Timeout = oldTimeout
                        _um800l.WaitMultipleReplyTimeout = oldWaitMultipleTimeout
                        End Try
                    End If
                Else
                    GetWiFiMacAddress = _wifiMacAddress
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Clears the saved access point with +CWQAP, then sends +CWJAP_DEF with the SSID and
        ''' password placed between quotes as given. The join is sent only if the clear succeeded,
        ''' and the result is False as soon as either command fails.
        ''' </summary>
        Friend Function SetAp(ByVal ssid As String, ByVal password As String) As Boolean
            SetAp = True
            Const CommandToResetWiFiList As String = "+CWQAP"
            Dim concateCommand As String = "+CWJAP_DEF=""" + EscapeCommandValue(ssid) + """,""" + EscapeCommandValue(password) + """"

            Try
                With _um800l
                    Dim oldTimeout As Integer = .Timeout
                    ' The clear is given 1000 and the join 10000; the timeout held before the call
                    ' is written back at the end.
                    .Timeout = 1000
                    Try
                    SetAp = .ExtraCommand(UM800L.ExtraIdConstants.None, CommandToResetWiFiList)
                    If (SetAp) Then
                        .Timeout = 10000
                        ' The join goes through the byte overload as UTF-8, with the GNetPlus
                        ' address and its current WaitMultipleReplyTimeout.
                        Dim byteData As Byte() = Encoding.UTF8.GetBytes(concateCommand)
                        SetAp = .ExtraCommand(_um800l.GNetPlus.CurrentAddress, UM800L.ExtraIdConstants.None, UM800L.ExtraCommandType.Request, byteData, _um800l.GNetPlus.WaitMultipleReplyTimeout)
                    End If

                    Finally
                    .Timeout = oldTimeout
                    End Try
                End With
            Catch ex As Exception
                SetAp = False

            End Try
        End Function

        ''' <summary>
        ''' Sets the addresses first and joins the access point only if that succeeded. With DHCP
        ''' enabled three Nothing values are passed, which the three-address overload maps to its
        ''' DHCP command. An empty or Nothing SSID skips the join and keeps the address step's
        ''' result.
        ''' </summary>
        Friend Function SetWiFiSettings(ByVal wifi As Parameters.WiFiSettings) As Boolean
            SetWiFiSettings = True
            Try
                If wifi.DHCPEnabled Then
                    SetWiFiSettings = SetWiFiSettings(Nothing, Nothing, Nothing)
                Else
                    SetWiFiSettings = SetWiFiSettings(wifi.StaticIP, wifi.Gateway, wifi.SubnetMask)
                End If
                If SetWiFiSettings Then
                    If Not String.IsNullOrEmpty(wifi.SSID) Then
                        SetWiFiSettings = SetAp(wifi.SSID, wifi.Password)
                    End If
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Reads the DHCP state with +CWDHCP_CUR? and the stored address, gateway and mask with
        ''' +CIPSTA_DEF?. Returns Nothing when there is no reader, when the second command fails or
        ''' returns no value, or when anything throws. If only the first command fails, DHCPEnabled
        ''' keeps the value a new WiFiSettings starts with.
        ''' </summary>
        Friend Function GetWiFiSettings() As Parameters.WiFiSettings
            GetWiFiSettings = New Parameters.WiFiSettings()
            Dim wifiMacAddress As String = Nothing
            Dim extraSuccess As Boolean = False
            Const CommandToGetDHCPSettings As String = "+CWDHCP_CUR?"
            Const CommandToGetWifiSettings As String = "+CIPSTA_DEF?"
            Dim currentIpAddress As IPAddress = Nothing

            Try
                If _um800l IsNot Nothing Then
                    Dim oldTimeout As Integer = _um800l.GNetPlus.Timeout
                    Dim oldWaitMultipleTimeout As Integer = _um800l.GNetPlus.WaitMultipleReplyTimeout
                    _um800l.Timeout = 5000
                    _um800l.WaitMultipleReplyTimeout = 5000
                    Try
                    extraSuccess = _um800l.ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetDHCPSettings)
                    If (extraSuccess) Then
                        Dim tmp As String
                        With _um800l.GNetPlus
                            Dim count As Integer = .GetReplyValuesCount()
                            For index As Integer = 0 To count - 1
                                tmp = Nothing
                                If (.GetReplyValues(index, tmp)) Then
                                    If (tmp IsNot Nothing) Then
                                        ' Bit 1 (mask 2) of each value decides DHCPEnabled, so 3
                                        ' gives True and 1 gives False; the last value read wins.
                                        ' A non-numeric value throws, and the catch makes the
                                        ' whole result Nothing.
                                        Dim mode As Int32 = Convert.ToInt32(tmp)
                                        If (mode And &H2) > 0 Then
                                            GetWiFiSettings.DHCPEnabled = True
                                        Else
                                            GetWiFiSettings.DHCPEnabled = False
                                        End If
                                    End If
                                End If
                            Next
                        End With

                    End If

                    extraSuccess = _um800l.ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetWifiSettings)
                    If (extraSuccess) Then
                        ' Reset so that only a reply with at least one non-Nothing value counts as
                        ' success for the final check.
                        extraSuccess = False
                        With _um800l.GNetPlus
                            Dim count As Integer = .GetReplyValuesCount()
                            Dim ipPattern As Regex = New Regex("(\d{1,3}\.){3}\d{1,3}")
                            For index As Integer = 0 To count - 1
                                Dim tmp As String = Nothing
                                If (.GetReplyValues(index, tmp)) Then
                                    If (tmp IsNot Nothing) Then
                                        extraSuccess = True
                                        Dim ipMatch As Match = ipPattern.Match(tmp)
                                        If (ipMatch.Success) Then
                                            currentIpAddress = IPAddress.Parse(ipMatch.Value)
                                            ' The value's position picks the field: 0 is the
                                            ' address, 1 the gateway and 2 the mask. Later values
                                            ' are ignored, and a value with no match leaves its
                                            ' field unset.
                                            If (index = 0) Then
                                                GetWiFiSettings.StaticIP = currentIpAddress
                                            ElseIf (index = 1) Then
                                                GetWiFiSettings.Gateway = currentIpAddress
                                            ElseIf (index = 2) Then
                                                GetWiFiSettings.SubnetMask = currentIpAddress
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End With
                    End If

                    Finally
                    _um800l.Timeout = oldTimeout
                    _um800l.WaitMultipleReplyTimeout = oldWaitMultipleTimeout
                    End Try
                End If
            Catch ex As Exception
                extraSuccess = False

            End Try

            ' Also reached when _um800l is Nothing, because extraSuccess then stays False.
            If (Not extraSuccess) Then
                GetWiFiSettings = Nothing
            End If
        End Function

        ''' <summary>
        ''' Three Nothing arguments send only +CWDHCP=1,1. Any other input sends +CIPSTA_DEF with
        ''' the three addresses, then +CWDHCP=1,0 only if that succeeded, so the addresses are
        ''' stored first. The result is False when a command that was sent fails.
        ''' </summary>
        Friend Function SetWiFiSettings(ByVal ip As IPAddress, ByVal gateway As IPAddress, ByVal subnetMask As IPAddress) As Boolean
            SetWiFiSettings = True
            Try
                Dim dhcpCommand As String
                Dim concatenateCommand As String
                If ip Is Nothing AndAlso gateway Is Nothing AndAlso subnetMask Is Nothing Then
                    dhcpCommand = "+CWDHCP=1,1"
                    concatenateCommand = Nothing
                Else
                    dhcpCommand = "+CWDHCP=1,0"
                    concatenateCommand = "+CIPSTA_DEF=""" + ip.ToString + """,""" + gateway.ToString + """,""" + subnetMask.ToString + """"
                End If

                With _um800l
                    If (SetWiFiSettings) Then
                        If concatenateCommand IsNot Nothing Then
                            SetWiFiSettings = .ExtraCommand(UM800L.ExtraIdConstants.None, concatenateCommand)
                        End If
                    End If
                    If (SetWiFiSettings) Then
                        SetWiFiSettings = .ExtraCommand(UM800L.ExtraIdConstants.None, dhcpCommand)

                    End If
                End With
            Catch ex As Exception
                SetWiFiSettings = False

            End Try
        End Function
        ''' <summary>
        ''' Lists distinct, non-empty SSIDs from +CWLAP in reply order. Returns Nothing when the
        ''' command fails, and an empty list when no value has at least three comma-separated fields
        ''' with a non-empty second field.
        ''' </summary>
        Friend Function GetWiFiApList() As List(Of String)
            GetWiFiApList = New List(Of String)
            Try
                Const CommandToGetAPList As String = "+CWLAP"
                Dim oldTimeout As Integer
                Dim oldWaitMultipleTimeout As Integer
                Dim extraSuccess As Boolean
                With _um800l
                    oldTimeout = .Timeout
                    oldWaitMultipleTimeout = .WaitMultipleReplyTimeout
                    ' The scan gets a 6000 timeout and a 5000 multiple-reply wait; the earlier
                    ' values are written back once the list is built.
                    .Timeout = 6000
                    .WaitMultipleReplyTimeout = 5000
                    Try
                    extraSuccess = .ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetAPList)
                    If extraSuccess Then
                        Dim replyValues As String()
                        Dim replyValuesString As String
                        Dim replyValuesBytes As Byte() = Nothing
                        Dim WiFiSSIDTemp As String = String.Empty
                        Dim WiFiSignalTemp As Integer = 0
                        Dim count As Integer = .GetReplyValuesCount()
                        Dim index As Integer
                        For index = 0 To count - 1
                            replyValuesString = Nothing
                            ' Each value is read as bytes and decoded as UTF-8; a value that
                            ' cannot be read stays Nothing and is skipped.
                            If (.GetReplyValues(index, replyValuesBytes, -1, 0)) Then
                                replyValuesString = Encoding.UTF8.GetString(replyValuesBytes)
                            End If
                            If (replyValuesString IsNot Nothing) Then
                                ' 3,"Lab",-60 splits into three fields. Stripping the quotes from
                                ' the second gives Lab, and the third is parsed as a signal that
                                ' this list does not keep.
                                replyValues = replyValuesString.Split(","c)
                                If replyValues.Length < 3 Then
                                Else
                                    WiFiSSIDTemp = replyValues(1).Replace("""", "")
                                    Try
                                        WiFiSignalTemp = Convert.ToInt32(replyValues(2))
                                    Catch
                                    End Try
                                    If WiFiSSIDTemp <> String.Empty Then
                                        ' Each SSID appears once even when several access points
                                        ' report it. The comparison is case-sensitive, so Lab and
                                        ' lab are both kept.
                                        If Not GetWiFiApList.Contains(WiFiSSIDTemp) Then
                                            GetWiFiApList.Add(WiFiSSIDTemp)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    Else
                        GetWiFiApList = Nothing
                    End If

                    Finally
                    .Timeout = oldTimeout
                    .WaitMultipleReplyTimeout = oldWaitMultipleTimeout
                    End Try
                End With
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Runs the same scan and parsing as GetWiFiApList, but keeps each SSID together with its
        ''' signal as a WiFiAp. Returns Nothing when +CWLAP fails.
        ''' </summary>
        Friend Function GetWiFiApDetailList() As List(Of WiFiAp)
            GetWiFiApDetailList = New List(Of WiFiAp)
            Try
                Const CommandToGetAPList As String = "+CWLAP"
                Dim oldTimeout As Integer
                Dim oldWaitMultipleTimeout As Integer
                Dim extraSuccess As Boolean
                With _um800l
                    oldTimeout = .Timeout
                    oldWaitMultipleTimeout = .WaitMultipleReplyTimeout
                    .Timeout = 6000
                    .WaitMultipleReplyTimeout = 5000
                    Try
                    extraSuccess = .ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetAPList)
                    If extraSuccess Then
                        Dim replyValues As String()
                        Dim replyValuesString As String
                        Dim replyValuesBytes As Byte() = Nothing
                        Dim WiFiSSIDTemp As String = String.Empty
                        Dim WiFiSignalTemp As Integer = 0
                        Dim count As Integer = .GetReplyValuesCount()
                        Dim index As Integer
                        Dim wifiAp As WiFiAp
                        For index = 0 To count - 1
                            replyValuesString = Nothing
                            If (.GetReplyValues(index, replyValuesBytes, -1, 0)) Then
                                replyValuesString = Encoding.UTF8.GetString(replyValuesBytes)
                            End If
                            If (replyValuesString IsNot Nothing) Then
                                replyValues = replyValuesString.Split(","c)
                                If replyValues.Length < 3 Then
                                Else
                                    WiFiSSIDTemp = replyValues(1).Replace("""", "")
                                    Try
                                        ' A third field that is not an integer leaves the signal
                                        ' at the previous entry's value, or 0 for the first entry.
                                        WiFiSignalTemp = Convert.ToInt32(replyValues(2))
                                    Catch
                                    End Try

                                    If WiFiSSIDTemp <> String.Empty Then

                                        wifiAp = New WiFiAp(WiFiSSIDTemp, WiFiSignalTemp)
                                        ' List.Contains uses WiFiAp's Equals, so whether the same
                                        ' SSID with another signal counts as a duplicate depends
                                        ' on that type.
                                        If Not GetWiFiApDetailList.Contains(wifiAp) Then
                                            GetWiFiApDetailList.Add(wifiAp)
                                        End If
                                    End If


                                End If
                            End If
                        Next
                    Else
                        GetWiFiApDetailList = Nothing
                    End If

                    Finally
                    .Timeout = oldTimeout
                    .WaitMultipleReplyTimeout = oldWaitMultipleTimeout
                    End Try
                End With
            Catch ex As Exception

            End Try
        End Function


        ''' <summary>
        ''' Returns the station address from +CIFSR, or Nothing when there is no reader, the command
        ''' fails, no value starts with the field STAIP, or the address fails to parse.
        ''' </summary>
        Friend Function GetIpAddress() As IPAddress
            Dim stationIpAddress As String = Nothing
            Dim extraSuccess As Boolean = False

            Const CommandToGetIpAddress As String = "+CIFSR"
            Dim stationIp As IPAddress = Nothing
            Try
                If _um800l IsNot Nothing Then
                    Dim oldTimeout As Integer = _um800l.GNetPlus.Timeout
                    Dim oldWaitMultipleTimeout As Integer = _um800l.GNetPlus.WaitMultipleReplyTimeout
                    _um800l.Timeout = 5000
                    _um800l.WaitMultipleReplyTimeout = 5000
                    Try
                    extraSuccess = _um800l.ExtraCommand(UM800L.ExtraIdConstants.None, CommandToGetIpAddress)
                    If (extraSuccess) Then
                        Dim tmp As String
                        With _um800l.GNetPlus
                            Dim count As Integer = .GetReplyValuesCount()
                            For index As Integer = 0 To count - 1
                                tmp = Nothing
                                If (.GetReplyValues(index, tmp)) Then
                                    If (tmp IsNot Nothing) Then
                                        Dim tempCommand As String() = tmp.Split(","c)
                                        If (tempCommand.Length >= 2 AndAlso tempCommand(0) = "STAIP") Then
                                            stationIpAddress = tempCommand(1).Replace("""", "")
                                            IPAddress.TryParse(stationIpAddress, stationIp)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End With
                    End If

                    Finally
                    _um800l.Timeout = oldTimeout
                    _um800l.WaitMultipleReplyTimeout = oldWaitMultipleTimeout
                    End Try
                End If
            Catch ex As Exception

            End Try

            GetIpAddress = stationIp

        End Function


    End Class
End Namespace
