Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' OnGNetPlusError and OnGNetError pass the broken frame with its start byte restored.
	''' </summary>
	Public Delegate Sub OnGNetErrorHandler(ByVal sender As Object, ByVal bBuffer As Byte())
	Public Delegate Sub OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
	Public Delegate Sub OnPortOpenHandler(ByVal sender As Object, ByVal bIsPortOpened As Boolean)
	''' <summary>
	''' Signature of OnPostEvent, which PostEvent passes to BeginInvoke.
	''' </summary>
	Private Delegate Sub OnPostEventHandler()
	Public Delegate Sub OnReplyWithoutQueryHandler(ByVal sender As Object, ByVal e As OnReplyWithoutQueryArgs)

	Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
	Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
	''' <summary>
	''' Every event here is raised from OnPostEvent on the thread that owns the WinMsg object;
	''' OnMonitor is also raised directly for outgoing data.
	''' </summary>
	Public Event OnGNetPlus(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer As Byte())
	Public Event OnGNetEvent As OnGNetEventHandler
	Public Event OnGNetPlusError As OnGNetErrorHandler
	Public Event OnGNetError As OnGNetErrorHandler
	Public Event OnMonitor(ByVal sender As Object, ByVal iType As CommMonitorTypeConstants, ByVal iEvent As CommMonitorEventConstants, ByVal bBuffer As Byte())
	''' <summary>
	''' Lets a handler claim a reply that arrived with no query waiting.
	''' </summary>
	Public Event OnReplyWithoutQuery As OnReplyWithoutQueryHandler
End Class
End Namespace
