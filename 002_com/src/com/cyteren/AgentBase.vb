Namespace com.cyteren
    ''' <summary>
    ''' Base for the device agents: it holds the shared UM800L and exposes two error events that
    ''' derived classes raise through the protected helpers.
    ''' </summary>
    Friend MustInherit Class AgentBase


        Friend Delegate Sub OnErrorEventHandler(ByVal error1 As ErrorEventArgs)
        Friend Event OnError As OnErrorEventHandler
        Friend Delegate Sub OnUM800LErrorEventHandler()
        Friend Event OnUM800LError As OnUM800LErrorEventHandler

        ''' <summary>
        ''' Set once by the constructor and used by every derived class for its device calls.
        ''' </summary>
        Protected _um800l As UM800L = Nothing

        Friend Sub New(ByVal um800l As UM800L)
            _um800l = um800l
        End Sub

        Protected Sub RaiseOnError(ByVal error1 As ErrorEventArgs)
            RaiseEvent OnError(error1)
        End Sub

        Protected Sub RaiseOnUM800LError()
            RaiseEvent OnUM800LError()
        End Sub

        Friend MustOverride Sub ClearMemory()
    End Class
End Namespace
