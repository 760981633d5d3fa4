Namespace com.cyteren.Parameters.TS800_60

    ''' <summary>
    ''' All the output interfaces under TS800(60) coming from C-Shop
    ''' </summary>
	Public Class OutputInterfaces

        Public Property Auto As Boolean = False '' When the reader powers up, it will detect a keyboard inserted or a USB cable inserted. Then this will be true.
        Public Property KeyboardSimulation As KeyboardSimulation     '' If "Auto" is True then KeyboardSimulation will be False
        ''' <summary>
        ''' Stream is created empty with each instance. Being a HashSet, it holds each
        ''' OutputInterface at most once; adding one already present returns False and changes
        ''' nothing.
        ''' </summary>
        Public Property Stream As New HashSet(Of OutputInterface)

    End Class
End Namespace
