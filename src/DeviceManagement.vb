Imports System.Runtime.InteropServices

''' <summary>
''' Finds the device interfaces of a class through setupapi, and matches WM_DEVICECHANGE
''' broadcasts against a device path.
''' </summary>
Friend Class DeviceManagement

    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As System.Guid
        Public Flags As Integer
        Public Reserved As IntPtr
    End Structure

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, EntryPoint:="SetupDiGetClassDevsW", SetLastError:=True)> _
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, ByVal Enumerator As String, _
        ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, _
        ByRef InterfaceClassGuid As System.Guid, ByVal MemberIndex As Integer, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, EntryPoint:="SetupDiGetDeviceInterfaceDetailW", SetLastError:=True)> _
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, _
        ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, _
        ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Fills devicePathName with the paths of the present devices of the interface class
    ''' myGuid, as many as it holds. True when at least one was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        Dim DeviceFound As Boolean = False
        Dim DeviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, Nothing, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        If DeviceInfoSet = New IntPtr(FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then Return False
        Try
            Dim MemberIndex As Integer = 0
            Do While MemberIndex <= UBound(devicePathName)
                Dim InterfaceData As New SP_DEVICE_INTERFACE_DATA
                InterfaceData.cbSize = Marshal.SizeOf(InterfaceData)
                If Not SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, myGuid, MemberIndex, InterfaceData) Then Exit Do

                REM The first call only asks for the size of the detail data.
                Dim BufferSize As Integer
                SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, InterfaceData, IntPtr.Zero, 0, BufferSize, IntPtr.Zero)
                Dim DetailData As IntPtr = Marshal.AllocHGlobal(BufferSize)
                Try
                    REM cbSize is that of the fixed part: a DWORD and one character, padded to 8 on 64-bit.
                    Marshal.WriteInt32(DetailData, If(IntPtr.Size = 8, 8, 6))
                    If SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, InterfaceData, DetailData, BufferSize, BufferSize, IntPtr.Zero) Then
                        devicePathName(MemberIndex) = Marshal.PtrToStringUni(New IntPtr(DetailData.ToInt64 + 4))
                        DeviceFound = True
                    End If
                Finally
                    Marshal.FreeHGlobal(DetailData)
                End Try
                MemberIndex += 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(DeviceInfoSet)
        End Try
        Return DeviceFound
    End Function

    ''' <summary>
    ''' True when m.LParam is a device-interface broadcast whose name is mydevicePathName. Windows
    ''' may give the name in another case than the enumeration did.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As System.Windows.Forms.Message, ByVal mydevicePathName As String) As Boolean
        If m.LParam = IntPtr.Zero Then Return False
        Dim Header As New USBMessageFilter.DEV_BROADCAST_HDR
        Marshal.PtrToStructure(m.LParam, Header)
        If Header.dbcc_devicetype <> USBMessageFilter.DBT_DEVTYP_DEVICEINTERFACE Then Return False

        REM The UTF-16 name fills the rest of dbcc_size after the fixed fields. It is read in place,
        REM since not every runtime marshals the structure's Char array as Unicode.
        Dim NameOffset As Integer = Marshal.OffsetOf(GetType(USBMessageFilter.DEV_BROADCAST_DEVICEINTERFACE1), "dbcc_name").ToInt32
        Dim DeviceName As String = Marshal.PtrToStringUni(New IntPtr(m.LParam.ToInt64 + NameOffset), (Header.dbcc_size - NameOffset) \ 2)
        Return String.Compare(DeviceName.TrimEnd(ControlChars.NullChar), mydevicePathName, True) = 0
    End Function

End Class
