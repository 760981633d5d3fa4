Namespace com.cyteren
Friend Class TriggerTypeTS800Series

    ''' <summary>
    ''' Each trigger source is one bit within bits 0–2, and a setting byte may combine several.
    ''' </summary>
    Private Enum TriggerType As Byte
        Command = 1
        DigitalInput = 2
        Sensor = 4
    End Enum

    Friend Shared Function CheckIsValid(value As HashSet(Of Byte)) As CheckValidResult
        Dim result As New CheckValidResult()
        result.SetValid()
        ' Nothing and an empty set both fail. Each member must be exactly 1, 2 or 4, so a combined
        ' value such as 3 is rejected.
        If value IsNot Nothing AndAlso value.Count > 0 Then
            For Each item As Byte In value
                Dim trigger As TriggerType = CType(item, TriggerType)
                If [Enum].IsDefined(GetType(TriggerType), trigger) = False Then
                    result.SetInvalid(String.Format("Trigger Type ({0}) is not defined.", trigger))
                    Exit For
                End If
            Next
        Else
            result.SetInvalid("Trigger Type can not be null or empty.")
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(value As Byte) As HashSet(Of Byte)
        Dim triggerTypes As New HashSet(Of Byte)()
        ' Each set bit among bits 0–2 becomes its own member, and bits 3–7 are ignored. For
        ' example, 0x07 gives {1, 2, 4} and 0x0C gives {4}.
        For i As Integer = 0 To 2 Step 1
            If ((value >> i) And &H1) <> 0 Then
                triggerTypes.Add(CByte(1 << i))
            End If
        Next
        Return triggerTypes
    End Function

    Friend Shared Function ValueToByte(triggerType As HashSet(Of Byte)) As Byte
        Dim result As Byte = 0
        For Each item As TriggerType In triggerType
            ' ORs the members together, so {1, 4} gives 5 and an empty set gives 0.
            result = result Or item
        Next
        Return result
    End Function

End Class
End Namespace
