Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class ProfileCommon

    ''' <summary>
    ''' Parses the profile block: byte 0 is the profile ID and byte 1 the frequency count. Bytes
    ''' 2–3, 4–5 and 6–7 hold the three timings, byte 9 holds the signed RSSI threshold, and each
    ''' frequency takes three bytes from offset 10 on. Nothing passed in gives Nothing back.
    ''' </summary>
    Friend Shared Function BytesToValue(bytes As Byte()) As Profile
        Dim result As Profile = Nothing
        If bytes IsNot Nothing Then
            Dim profileId As Integer = bytes.GetMsbInt(0, 1)
            Dim frequencyCount As Integer = bytes.GetMsbInt(1, 1)
            Dim listeningTime As Integer = bytes.GetMsbInt(2, 2)
            Dim allocationTime As Integer = bytes.GetMsbInt(4, 2)
            Dim timeoutToIdle As Integer = bytes.GetMsbInt(6, 2)
            Dim rssiThreshold As SByte = bytes.GetSByte(9)
            Dim frequencies As New HashSet(Of Decimal)
            For i As Integer = 0 To frequencyCount - 1 Step 1
                ' Each frequency is stored as its value times 1000, so the bytes 0x0D, 0xC6, 0x5E
                ' (902750) read back as 902.75. A repeated frequency collapses into one entry of
                ' the HashSet.
                Dim frequency As Decimal = bytes.GetMsbInt(10 + (i * 3), 3) / 1000D
                frequencies.Add(frequency)
            Next
            result = New Profile(profileId, listeningTime, allocationTime, timeoutToIdle, rssiThreshold, frequencies)
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(profile As Profile) As Byte()

        ' 220 bytes are 10 header bytes plus room for 70 frequencies of three bytes each. Byte 8
        ' is never written and stays 0.
        Dim result(219) As Byte
        result.SetMsbInt(0, 1, profile.ProfileID)
        result.SetMsbInt(1, 1, profile.Frequencies.Count)
        result.SetMsbInt(2, 2, profile.ListeningTime)
        result.SetMsbInt(4, 2, profile.AllocationTime)
        result.SetMsbInt(6, 2, profile.IdleTime)
        result.SetSByte(9, profile.RssiThreshold)
        Dim iAmount As Integer = profile.Frequencies.Count
        'Max frequency set is 70
        If iAmount > 70 Then iAmount = 70
        Dim hopFrequency((iAmount * 3) - 1) As Byte
        Dim cFrqencies(profile.Frequencies.Count - 1) As Decimal
        profile.Frequencies.CopyTo(cFrqencies)
        ' Frequencies are written in ascending order, whatever order the set enumerates them in.
        Array.Sort(cFrqencies)
        If iAmount > 0 Then
            If iAmount > 70 Then iAmount = 70
            For iIndex As Integer = 0 To iAmount - 1 Step 1
                Dim iTemp As Integer = CInt(cFrqencies(iIndex) * 1000)
                hopFrequency(iIndex * 3) = ((iTemp >> 16) And &HFF)
                hopFrequency((iIndex * 3) + 1) = ((iTemp >> 8) And &HFF)
                hopFrequency((iIndex * 3) + 2) = ((iTemp) And &HFF)
            Next
        End If
        Array.Copy(hopFrequency, 0, result, 10, hopFrequency.Length)
        'End of Hop and 0xFF fill up
        For i As Integer = (10 + hopFrequency.Length) To result.Length - 1 Step 1
            result(i) = 255
        Next
        Return result
    End Function

End Class
End Namespace
