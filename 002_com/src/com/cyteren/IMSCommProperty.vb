Imports com.cyteren

Namespace com.cyteren
    Interface IMSCommProperty
        ''' <summary>
        ''' Implementers apply their setting to the port object passed in and return a Boolean
        ''' outcome.
        ''' </summary>
        Function SetProperty(ByVal oIMSComm As com.cyteren.IMSComm) As Boolean
    End Interface
End Namespace
