' Provides a window that receives Windows messages and republishes them as .NET events.
' MessageWindow creates its handle at construction and lets other threads queue a message into its
' own WndProc through BeginInvoke. WinMsgMgr decodes device-change notifications into DeviceChange
' and DeviceNodesChange, hands every message to WindowProc subscribers, and keeps two
' WM_USER-based messages away from default processing.
Imports System.Windows.Forms

Namespace CYTEREN.UHF
Friend Class MessageWindow
    Inherits Form
    Private Delegate Sub WndProcDelegate(ByRef oMsg As Message)

    Private m_oWndProcDelegate As New WndProcDelegate(AddressOf WndProc)

    Public ReadOnly hWnd As Integer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)

        ' Exceptions from default processing are printed and swallowed, so they do not propagate
        ' into the message loop.
        Try
            MyBase.WndProc(oMsg)
        Catch ex As Exception
            Debug.Print("MessageWindow.WndProc - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reading Handle forces the native window to be created on the constructing thread, so the
    ''' instance can receive messages right after construction.
    ''' </summary>
    Public Sub New()
        Me.Capture = True
        Me.Capture = False

        hWnd = Me.Handle.ToInt32()
    End Sub

    ''' <summary>
    ''' Queues the message for asynchronous processing by WndProc on the thread that owns the window
    ''' and returns at once. Because the delegate targets the overridable WndProc, a WinMsgMgr
    ''' instance runs its own override; changes handlers make to the message are not seen by the
    ''' caller.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub PostMessage(ByVal oMsg As Message)

        Me.BeginInvoke(m_oWndProcDelegate, oMsg)
    End Sub

End Class


<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class WinMsgMgr
    Inherits MessageWindow

    Public Const WM_USER = &H400

    ''' <summary>
    ''' Ban tin UHF truyen cho thu vien mang Forward thong qua cua so nay 
    ''' </summary>
    Public Const WM_GNET_EVENT = WM_USER + 1
    ''' <summary>
    ''' Ban tin UHF se xu lý đc Forward thong qua của sổ nay
    ''' </summary>
    Public Const WM_GNET_POST_EVENT = WM_USER + 2


    ''' <summary>
    ''' Managed mirror of a port device-change broadcast, with the name held as a fixed 32-character
    ''' buffer.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Private Structure DEV_BROADCAST_PORT
        Public DBCP_Size As Integer
        Public DBCP_DeviceType As Integer
        Public DBCP_Reserved As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=32)> Public DBCP_Names As String
    End Structure

    Private Const WM_DEVICECHANGE As Int32 = &H219

    Private Const DBT_DEVTYP_OEM As Int32 = 0
    Private Const DBT_DEVTYP_DEVNODE As Int32 = 1
    Private Const DBT_DEVTYP_VOLUME As Int32 = 2
    Private Const DBT_DEVTYP_PORT As Int32 = 3
    Private Const DBT_DEVTYP_NET As Int32 = 4

    Private Const DBT_DEVNODES_CHANGED As Int32 = 7

    Private Const DBT_DEVICEARRIVAL As Int32 = &H8000
    Private Const DBT_DEVICEQUERYREMOVE As Int32 = &H8001
    Private Const DBT_DEVICEQUERYREMOVEFAILED As Int32 = &H8002
    Private Const DBT_DEVICEREMOVEPENDING As Int32 = &H8003
    Private Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004
    Private Const DBT_DEVICETYPESPECIFIC As Int32 = &H8005

    ''' <summary>
    ''' Same values as the private DBT constants, exposed so event handlers can tell arrival from
    ''' removal.
    ''' </summary>
    Public Enum DeviceChangeConstants
        DBT_DEVICEARRIVAL = 32768  ' &H8000
        DBT_DEVICEREMOVECOMPLETE = 32772  ' &H8004
    End Enum

    Public Event WindowProc(ByRef oMsg As System.Windows.Forms.Message)
    Public Event DeviceChange(ByVal szDevice As String, _
                                ByVal iAction As DeviceChangeConstants)
    Public Event DeviceNodesChange()


    ''' <summary>
    ''' Raises typed events for device changes first, then passes every message, decoded ones
    ''' included, to WindowProc. Handler exceptions are swallowed so one failing subscriber does not
    ''' stop dispatch. The two GNET messages skip base processing; everything else continues to
    ''' MessageWindow.WndProc.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)
        Dim tDEV_BROADCAST_PORT As DEV_BROADCAST_PORT
        Dim szDevice As String = Nothing

        Select Case oMsg.Msg
            Case WM_DEVICECHANGE
                Select Case oMsg.WParam.ToInt32()
                    Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE

                        ' LParam is read as a port broadcast for both arrival and removal, and the
                        ' type field is checked before any event is raised.
                        tDEV_BROADCAST_PORT = System.Runtime.InteropServices.Marshal.PtrToStructure(oMsg.LParam, GetType(DEV_BROADCAST_PORT))
                        With tDEV_BROADCAST_PORT

                            If .DBCP_DeviceType = DBT_DEVTYP_PORT Then
                                ' The name is copied only when the reported size exceeds 14;
                                ' otherwise handlers receive Nothing.
                                If .DBCP_Size > 14 Then szDevice = .DBCP_Names

                                Try
                                    If oMsg.WParam.ToInt32() = DBT_DEVICEARRIVAL Then
                                        RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEARRIVAL)
                                    Else
                                        RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End With
                    Case DBT_DEVNODES_CHANGED
                        Try
                            RaiseEvent DeviceNodesChange()
                        Catch ex As Exception
                        End Try
                End Select
        End Select

        Try
            RaiseEvent WindowProc(oMsg)
        Catch ex As Exception
        End Try

        If oMsg.Msg <> WM_GNET_EVENT And oMsg.Msg <> WM_GNET_POST_EVENT Then
            MyBase.WndProc(oMsg)
        End If
    End Sub

End Class
End Namespace
