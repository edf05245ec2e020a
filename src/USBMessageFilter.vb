Imports System.Runtime.InteropServices

''' <summary>
''' A form used as the window that receives WM_DEVICECHANGE messages for USB attach and detach.
''' </summary>
Public Class USBMessageFilter

    REM Registers this window with Windows for device change notifications
    REM and handles the resulting window messages.
    REM The registration is removed when the form is disposed.

    Public Const WM_DEVICECHANGE As Integer = &H219
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = &H0
    Public Const DEVICE_NOTIFY_SERVICE_HANDLE As Integer = &H1
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    ''' <summary>
    ''' Register sets this to the HID interface class GUID and copies it into the filter, so
    ''' notifications arrive for every HID, the adapters among them.
    ''' </summary>
    Public Shared GUID_DEVINTERFACE_USB_DEVICE As System.Guid
    <StructLayout(LayoutKind.Sequential)> _
    Public Class DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        Public dbcc_classguid As Guid
        ''' <summary>
        ''' A single character stands in for the variable-length name, so dbcc_size covers the fixed
        ''' fields plus that one character.
        ''' </summary>
        Public dbcc_name As Int16
    End Class

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Class DEV_BROADCAST_DEVICEINTERFACE1
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, _
         ArraySubType:=UnmanagedType.U1)> _
        Public dbcc_classguid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> _
        Public dbcc_name() As Char
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Public Class DEV_BROADCAST_HDR
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
    End Class

    Dim Notification_Handle As IntPtr


    <DllImport("user32.DLL", SetLastError:=True)> _
    Public Shared Function RegisterDeviceNotification( _
                          ByVal IntPtr As IntPtr, _
                          ByVal NotificationFilter As IntPtr, _
                          ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Shared Function UnregisterDeviceNotification( _
                            ByVal Handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.DLL")> _
    Public Shared Function GetLastError() As Integer
    End Function

    Public Sub New()
        InitializeComponent()
        ' Register passes Me.Handle, and reading Handle here forces the window to be created
        ' before registration.
        Register()
    End Sub


    REM Delegate for Windows.Forms.Control.Invoke
    Public Delegate Sub DisposeDelegate(ByVal disposing As Boolean)

    Private Sub Register()
        Dim devBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        Dim devBroadcastDeviceInterfaceBuffer As IntPtr
        Dim size As Int32

        size = Marshal.SizeOf(devBroadcastDeviceInterface)
        devBroadcastDeviceInterface.dbcc_size = size
        devBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        devBroadcastDeviceInterface.dbcc_reserved = 0
        HidApiDeclarations.HidD_GetHidGuid(GUID_DEVINTERFACE_USB_DEVICE)
        devBroadcastDeviceInterface.dbcc_classguid = GUID_DEVINTERFACE_USB_DEVICE


        devBroadcastDeviceInterfaceBuffer = Marshal.AllocHGlobal(size)
        Marshal.StructureToPtr(devBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, True)
        Notification_Handle = RegisterDeviceNotification(Me.Handle, devBroadcastDeviceInterfaceBuffer, _
        DEVICE_NOTIFY_WINDOW_HANDLE)

        Marshal.PtrToStructure(devBroadcastDeviceInterfaceBuffer, devBroadcastDeviceInterface)
        Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)

        ' A zero handle means registration failed and no attach or detach messages will arrive.
        ' Only a warning is raised; construction still completes.
        If Notification_Handle = IntPtr.Zero Then PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, "error registering for USB attach/detach events")
    End Sub

    Private Sub Unregister()
        UnregisterDeviceNotification(Notification_Handle)
    End Sub

    ''' <summary>
    ''' Exceptions from transport handlers are swallowed for each transport in turn, so that one
    ''' bad transport cannot stop message dispatch or the handling of the others.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If m.Msg = WM_DEVICECHANGE Then
                '  WParam and LParam have additional message information.
                Select Case m.WParam.ToInt32
                    Case DBT_DEVICEARRIVAL
                        PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, "a USB device has been attached")

                        REM Check this new device against each adapter that we are tracking

                        For Each t As PMBusTransport In PMBusTransport.Transports
                            Try
                                ' An arrival or removal message can be for any USB device, so only
                                ' transports whose stored path matches are acted on.
                                If (UsbHid.MyDeviceManagement.DeviceNameMatch(m, t.usbPathname)) Then
                                    PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, "SAA #" & t.Number.ToString & " re-attached; " & t.usbPathname)
                                    ' Recreate runs before OnReattached, so handlers are notified only
                                    ' after Recreate returns.
                                    t.Recreate()
                                    t.OnReattached()
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    Case DBT_DEVICEREMOVECOMPLETE
                        PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, "a USB device has been removed")

                        REM Check this device against each adapter that we are tracking

                        For Each t As PMBusTransport In PMBusTransport.Transports
                            Try
                                If (UsbHid.MyDeviceManagement.DeviceNameMatch(m, t.usbPathname)) Then
                                    PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, "SAA #" & t.Number.ToString & " detached; " & t.usbPathname)
                                    ' The detached flag is set before OnDetached, so during these
                                    ' handlers isAttached is False and requests answer AdapterDetached.
                                    t.mUsbHid.MyDeviceHasBeenDetached = True
                                    t.OnDetached()
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                End Select
            End If
        Catch ex As Exception
        End Try
        ' The base handler must still run for every message, including WM_DEVICECHANGE.
        MyBase.WndProc(m)
    End Sub

End Class
