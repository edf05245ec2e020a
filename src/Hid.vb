Imports System.Runtime.InteropServices

''' <summary>
''' One HID's attributes and capabilities, and the reads and writes of its reports.
''' </summary>
Friend Class Hid

    REM Filled by UsbHid.FindHids.
    Public DeviceAttributes As HidApiDeclarations.HIDD_ATTRIBUTES
    Public Capabilities As HidApiDeclarations.HIDP_CAPS

    ''' <summary>
    ''' Reads the report lengths and the usage from the device's preparsed data.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As Integer) As HidApiDeclarations.HIDP_CAPS
        Dim PreparsedData As IntPtr
        Dim Caps As New HidApiDeclarations.HIDP_CAPS
        If HidApiDeclarations.HidD_GetPreparsedData(hidHandle, PreparsedData) Then
            HidApiDeclarations.HidP_GetCaps(PreparsedData, Caps)
            HidApiDeclarations.HidD_FreePreparsedData(PreparsedData)
        End If
        Return Caps
    End Function

    ''' <summary>
    ''' Names the top-level usage page and usage, for example "UsagePage FF00, Usage 0001".
    ''' </summary>
    Public Function GetHIDUsage(ByVal MyCapabilities As HidApiDeclarations.HIDP_CAPS) As String
        Return "UsagePage " & MyCapabilities.UsagePage.ToString("X4") & ", Usage " & MyCapabilities.Usage.ToString("X4")
    End Function

    Public Function FlushQueue(ByVal hidHandle As Integer) As Boolean
        Return HidApiDeclarations.HidD_FlushQueue(hidHandle)
    End Function

    Public Function SetNumberOfInputBuffers(ByVal hidHandle As Integer, ByVal numberBuffers As Integer) As Boolean
        Return HidApiDeclarations.HidD_SetNumInputBuffers(hidHandle, numberBuffers)
    End Function

    ''' <summary>
    ''' Writes an Output report, report ID in byte 0, on the non-overlapped write handle.
    ''' </summary>
    Public Class OutputReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal writeHandle As Integer) As Boolean
            Dim BytesWritten As Integer
            Return FileIOApiDeclarations.WriteFile(writeHandle, reportBuffer, reportBuffer.Length, BytesWritten, IntPtr.Zero)
        End Function
    End Class

    ''' <summary>
    ''' Reads one Input report on the overlapped read handle. A report that has not arrived within
    ''' ReadTimeout milliseconds is cancelled and success is False.
    ''' </summary>
    Public Class InputReport
        Private Const ReadTimeout As Integer = 3000

        Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, _
            ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
            Dim Overlapped As New FileIOApiDeclarations.OVERLAPPED
            Dim EventHandle As Integer = FileIOApiDeclarations.CreateEvent(IntPtr.Zero, False, False, Nothing)
            Dim UnmanagedBuffer As IntPtr = Marshal.AllocHGlobal(readBuffer.Length)
            Dim UnmanagedOverlapped As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Overlapped))
            Dim BytesRead As Integer
            Try
                Overlapped.hEvent = New IntPtr(EventHandle)
                Marshal.StructureToPtr(Overlapped, UnmanagedOverlapped, False)
                success = False
                If FileIOApiDeclarations.ReadFile(readHandle, UnmanagedBuffer, readBuffer.Length, BytesRead, UnmanagedOverlapped) _
                    OrElse Marshal.GetLastWin32Error() = FileIOApiDeclarations.ERROR_IO_PENDING Then
                    If FileIOApiDeclarations.WaitForSingleObject(EventHandle, ReadTimeout) = FileIOApiDeclarations.WAIT_OBJECT_0 Then
                        Marshal.Copy(UnmanagedBuffer, readBuffer, 0, readBuffer.Length)
                        success = True
                    Else
                        FileIOApiDeclarations.CancelIo(readHandle)
                    End If
                End If
                myDeviceDetected = success
            Finally
                FileIOApiDeclarations.CloseHandle(EventHandle)
                Marshal.FreeHGlobal(UnmanagedOverlapped)
                Marshal.FreeHGlobal(UnmanagedBuffer)
            End Try
        End Sub
    End Class

    Public Class OutFeatureReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal hidHandle As Integer) As Boolean
            Return HidApiDeclarations.HidD_SetFeature(hidHandle, reportBuffer, reportBuffer.Length)
        End Function
    End Class

    Public Class InFeatureReport
        Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, _
            ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
            success = HidApiDeclarations.HidD_GetFeature(hidHandle, readBuffer, readBuffer.Length)
            myDeviceDetected = success
        End Sub
    End Class

End Class
