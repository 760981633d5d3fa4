Namespace com.cyteren
    Friend Class BleCommon
        Inherits AgentBase

        ''' <summary>
        ''' Cached chip info, filled on first use by the getters, reloaded after a successful rename
        ''' and reset by ClearMemory. A failed read leaves it Nothing, so the next getter sends the
        ''' command again.
        ''' </summary>
        Private _bleInfo As BLEChipInfo

        Friend Sub New(ByVal um800l As UM800L)
            MyBase.New(um800l)

            _bleInfo = Nothing
        End Sub

        ''' <summary>
        ''' Sends GetBLEInfo through ExtraCommand and parses the reply. It returns Nothing when the
        ''' command or reply read fails, the reply is shorter than 8 bytes, byte 6 is not &amp;H20,
        ''' the text has no space after its first character, or parsing throws.
        ''' </summary>
        Private Function GetBleInfo() As BLEChipInfo
            Dim bleInfo As BLEChipInfo = Nothing

            If _um800l.ExtraCommand(UM800L.ExtraIdConstants.BLE, {BLEChipInfo.BLECommands.GetBLEInfo}) Then
                Dim replySize As Int32 = 0
                Dim reply As Byte() = Nothing

                If _um800l.GNetPlus.GetReplyValue(reply, -1, 0) Then
                    ' Extract
                    ' 1) BLE mac address of 6 bytes.
                    ' 2) BLE device name
                    ' 3) BLE chip ROM information
                    If (reply IsNot Nothing) AndAlso (8 <= reply.Length) Then
                        ' Expected layout is bytes 0..5 for the MAC, &H20 at byte 6 and text from
                        ' byte 7 on. A nonzero replySize is the only signal that the reply passed
                        ' these checks.
                        If &H20 = reply(6) Then
                            replySize = reply.Length()
                        End If
                    End If
                End If

                If 0 < replySize Then
                    Try
                        ' The six MAC bytes become colon-separated hex pairs, such as
                        ' 00:11:22:33:44:55.
                        Dim macAddress As String = BitConverter.ToString(reply, 0, 6).Replace("-", ":")
                        ' Encoding.Default is the system ANSI code page; for a 20-byte reply the
                        ' text covers bytes 7 to 19.
                        Dim detail As String = System.Text.Encoding.Default.GetString(reply, 7, replySize - 7)
                        Dim positionOfSpace As Int32 = detail.IndexOf(" "c)

                        ' The first space splits name from ROM version, so a name cannot contain a
                        ' space. A space at position 0, or none at all, yields no info.
                        If 0 < positionOfSpace Then
                            Dim deviceName As String = detail.Substring(0, positionOfSpace)
                            Dim romVersion As String = detail.Substring(positionOfSpace + 1)

                            bleInfo = New BLEChipInfo(macAddress, deviceName, romVersion)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            Return bleInfo
        End Function

        ''' <summary>
        ''' Reads from the cache and queries the chip only when nothing is cached, returning Nothing
        ''' when the query fails. GetBleRomVersion and GetBleDeviceName work the same way.
        ''' </summary>
        Friend Function GetBleMacAddress() As String
            If _bleInfo Is Nothing Then
                _bleInfo = GetBleInfo()
            End If

            If _bleInfo IsNot Nothing Then
                Return _bleInfo.MacAddress
            Else
                Return Nothing
            End If
        End Function

        Friend Function GetBleRomVersion() As String
            If _bleInfo Is Nothing Then
                _bleInfo = GetBleInfo()
            End If

            If _bleInfo IsNot Nothing Then
                Return _bleInfo.RomVersion
            Else
                Return Nothing
            End If
        End Function

        Friend Function SetBleDeviceName(ByVal name As String) As Boolean
            ' The leading space only reserves byte 0, which is then overwritten with the
            ' SetBLEName command code, so the name follows the command in one payload.
            Dim payload As Byte() = System.Text.Encoding.Default.GetBytes(" " & name)
            Dim isSuccess As Boolean

            payload(0) = BLEChipInfo.BLECommands.SetBLEName
            isSuccess = _um800l.ExtraCommand(UM800L.ExtraIdConstants.BLE, payload)

            ' After a successful rename the cache is reloaded from the chip, so later getters
            ' report what the chip holds. If that read fails the cache becomes Nothing and the
            ' next getter retries.
            If isSuccess Then
                _bleInfo = GetBleInfo()
            End If

            Return isSuccess
        End Function

        Friend Function GetBleDeviceName() As String
            If _bleInfo Is Nothing Then
                _bleInfo = GetBleInfo()
            End If

            If _bleInfo IsNot Nothing Then
                Return _bleInfo.DeviceName
            Else
                Return Nothing
            End If
        End Function

        Friend Function GetBleSettings() As Parameters.BLESettings
            Dim bleSettings As New Parameters.BLESettings()

            bleSettings.Name = GetBleDeviceName()

            ' VB string equality treats Nothing and an empty string alike, so a failed read
            ' returns Nothing rather than a settings object with no name.
            If bleSettings.Name = Nothing Then
                bleSettings = Nothing
            End If

            Return bleSettings
        End Function

        Friend Overrides Sub ClearMemory()
            _bleInfo = Nothing
        End Sub

        Private Class BLEChipInfo
            Friend Enum BLECommands As Byte
                GetBLEInfo = &H30
                SetBLEName = &H31
            End Enum

            Friend Sub New(ByVal macAddress As String, ByVal deviceName As String, ByVal romVersion As String)
                _MacAddress = macAddress
                _DeviceName = deviceName
                _RomVersion = romVersion
            End Sub

            Friend ReadOnly Property DeviceName As String

            Friend ReadOnly Property MacAddress As String

            Friend ReadOnly Property RomVersion As String
        End Class
    End Class
End Namespace
