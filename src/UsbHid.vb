REM 	To meet requirements of specific projects, 
REM 	modify the code to detect only your device.
REM  Caution:  If you have more than one model of HID, make sure you
REM			get the vendor ID and product ID for the right device.

Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps one HID adapter. FindHids opens three handles: HIDHandle for attribute, capability and
''' feature calls, an overlapped ReadHandle, and a WriteHandle.
''' </summary>
Public Class UsbHid
    Implements IDisposable


    ''' <summary>
    ''' Shared, and also used by USBMessageFilter to match device change messages against stored
    ''' paths.
    ''' </summary>
    Friend Shared MyDeviceManagement As New DeviceManagement
    Private DeviceNotificationHandle As IntPtr
    Private ExclusiveAccess As Boolean
    Private HIDHandle As Integer
    Private HIDUsage As String
    Private MyDeviceDetected As Boolean
    Public MyDevicePathName As String
    Private MyHID As New Hid
    Private ReadHandle As Integer
    Private WriteHandle As Integer

    ''' <summary>
    ''' Set by USBMessageFilter on removal. This class never clears it, so once it is True,
    ''' ExchangeInputAndOutputReports returns False on every call.
    ''' </summary>
    Public MyDeviceHasBeenDetached As Boolean = False

    REM Use GUID for Class "HIDClass".

    Public Shared hidGuid As System.Guid

    Dim MyDebugging As New TextProcessing

    Public Sub New()
        MyHID = New Hid
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Finalize()
    End Sub

    REM Purpose  :   Find and return unused HIDs that match the vendor and product IDs,
    REM              optionally limited to a specified device path.

    REM Accepts   :   A device path name, or an empty string to search for all devices.

    REM Returns   :  An ArrayList of detected HIDs.
    REM     a) If search_for_device_pathname is empty, returns all matching HIDs that could be opened.
    REM     b) If search_for_device_pathname is provided, returns the matching HID with that path.
    REM         :  If no matching devices are found, returns an empty ArrayList.

    Public Shared Function FindHids(ByVal search_for_device_pathname As String) As ArrayList

        ' Dim x(127) gives 128 slots, indexes 0 through 127. The search loop visits every slot,
        ' filled or not.
        Const MAX_DEVICES As Integer = 127
        REM Will hold the device path names.
        Dim Device_path_names(MAX_DEVICES) As String

        Dim found_at_least_one As Boolean
        Dim HidsFound As New ArrayList

        Dim Result As Boolean

        REM Will hold the security structure needed to allow non-exclusive access.

        Dim Security_Att As FileIOApiDeclarations.SECURITY_ATTRIBUTES

        Try
            REM Initialize/declare variables.

            REM Set the Security_Att structure to allow non-exclusive access.

            REM Get the GUID that Windows assigns to HIDs.

            Dim MyHidGuid As System.Guid
            MyHidGuid = System.Guid.Empty
            found_at_least_one = False
            Security_Att.lpSecurityDescriptor = 0
            ' CInt(True) is -1 in VB. Any nonzero bInheritHandle makes the handles inheritable.
            Security_Att.bInheritHandle = CInt(True)
            Security_Att.nLength = Len(Security_Att)

            ' Only devices that report exactly this vendor and product ID pair are kept. Both
            ' values must change to support another model.
            Dim MyVendorID As Int16 = &H451
            Dim MyProductID As Int16 = &H5F00
            Dim index As Integer

            HidApiDeclarations.HidD_GetHidGuid(MyHidGuid)

            REM Save the GUID so you can pass it to Windows later to receive device notifications.

            hidGuid = MyHidGuid

            REM Fill an array with the device path names of all attached HIDs.

            Result = MyDeviceManagement.FindDeviceFromGuid(MyHidGuid, Device_path_names)

            REM Look through all the matching devices until you find one that matches the vendor ID and product ID.

            If Result = True Then

                index = 0
                Do

                    REM Open handles to the device.
                    Dim NextHID As New UsbHid

                    REM You must set the FILE_SHARE_READ and/or FILE_SHARE_WRITE flags in the dwShareMode parameter of the call to CreateFile().

                    NextHID.HIDHandle = FileIOApiDeclarations.CreateFile(Device_path_names(index), 0, FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, Security_Att, FileIOApiDeclarations.OPEN_EXISTING, 0, 0)

                    ' The first handle is opened with access 0, which allows HidD_ attribute
                    ' queries without read or write rights. It is kept as HIDHandle.
                    If NextHID.HIDHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE Then
                        REM The returned handle is valid,
                        REM so try to get the HID's attributes.

                        REM Set the Size property of DeviceAttributes to the number of bytes in the structure.
                        NextHID.MyHID.DeviceAttributes.Size = Marshal.SizeOf(NextHID.MyHID.DeviceAttributes)
                        Dim success As Boolean
                        success = HidApiDeclarations.HidD_GetAttributes(NextHID.HIDHandle, NextHID.MyHID.DeviceAttributes)
                        If success = True Then

                            REM Do the VendorID and ProductID match
                            REM the information you're looking for?
                            If (NextHID.MyHID.DeviceAttributes.VendorID = MyVendorID) And (NextHID.MyHID.DeviceAttributes.ProductID = MyProductID) Then

                                REM Yes, they match.
                                NextHID.MyDeviceDetected = False
                                NextHID.MyDevicePathName = Device_path_names(index)


                                ' When a path is requested, a device with matching IDs but a
                                ' different path is closed and dropped. The path comparison is
                                ' exact string equality.
                                If Not (search_for_device_pathname = "") And Not (NextHID.MyDevicePathName = search_for_device_pathname) Then
                                    FileIOApiDeclarations.CloseHandle(NextHID.HIDHandle)
                                    NextHID = Nothing
                                End If

                            Else
                                REM No match.
                                NextHID.MyDeviceDetected = False
                                FileIOApiDeclarations.CloseHandle(NextHID.HIDHandle)
                                NextHID = Nothing
                            End If
                        Else
                            REM There was a communication error
                            REM when trying to get information from the device.

                            NextHID.MyDeviceDetected = True

                            REM Close the open handle.

                            FileIOApiDeclarations.CloseHandle(NextHID.HIDHandle)
                            NextHID = Nothing
                        End If
                    Else
                        REM The handle is invalid. Ignore this device.
                        NextHID = Nothing
                    End If
                    ' Only devices that matched the IDs, and the path if one was given, reach here
                    ' with HIDHandle still open.
                    If Not (NextHID Is Nothing) Then

                        REM Get a device's capabilities.
                        NextHID.MyHID.Capabilities = NextHID.MyHID.GetDeviceCapabilities(NextHID.HIDHandle)

                        NextHID.HIDUsage = NextHID.MyHID.GetHIDUsage(NextHID.MyHID.Capabilities)

                        REM set the Input report buffer size
                        NextHID.GetInputReportBufferSize()

                        REM open a read handle to the device
                        NextHID.ReadHandle = FileIOApiDeclarations.CreateFile( _
                            NextHID.MyDevicePathName, _
                            FileIOApiDeclarations.GENERIC_READ, _
                            FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, _
                            Security_Att, FileIOApiDeclarations.OPEN_EXISTING, _
                            FileIOApiDeclarations.FILE_FLAG_OVERLAPPED, 0)

                        If NextHID.ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE Then
                            ' If the read handle cannot be opened, for example because another
                            ' process holds the device, the device is not added to the result
                            ' and its attribute handle is closed.
                            NextHID.ExclusiveAccess = True
                            FileIOApiDeclarations.CloseHandle(NextHID.HIDHandle)
                        Else
                            REM open a write handle to the device
                            REM to enable writing to the device
                            NextHID.WriteHandle = FileIOApiDeclarations.CreateFile( _
                                NextHID.MyDevicePathName, _
                                FileIOApiDeclarations.GENERIC_WRITE, _
                                FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, _
                                Security_Att, FileIOApiDeclarations.OPEN_EXISTING, _
                                0, 0)

                            REM Flush any waiting reports in the input buffer.

                            NextHID.MyHID.FlushQueue(NextHID.ReadHandle)

                            ' Input reports are flushed before the device is returned, so the
                            ' first read gets a fresh report.
                            HidsFound.Add(NextHID)

                        End If

                    End If

                    REM Get the next device.

                    index = index + 1
                    ' With a path given, the search stops at the first kept device. With an empty
                    ' string, all 128 slots are scanned.
                    If search_for_device_pathname <> "" And HidsFound.Count = 1 Then Exit Do

                Loop While index <> UBound(Device_path_names) + 1
            End If


            ' The list is empty when no device matched or the GUID lookup failed.
            Return HidsFound

        Catch ex As Exception
            REM Pass a message to the exception handler.
            HandleException("FindTheHid()", ex)
            REM Return an empty ArrayList and allow the caller to decide what to do.
            Return New ArrayList
        End Try
    End Function

    REM <summary>
    REM Returns  :  True if the device is still attached, false if it's been detached
    REM </summary>
    Public Function MyAdapterIsAttatched() As Boolean
        ' This reflects only removal notifications, not the state of the handles.
        Return Not MyDeviceHasBeenDetached
    End Function

    REM Exchange Feature Reports

    REM Writes a Feature Report that contains the information the device needs,
    REM then reads a Feature Report from the device.

    Private Sub ExchangeFeatureReports(ByVal buf() As Byte, ByVal length As Integer)

        Try
            REM Send a Feature report to the device.
            REM Read a Feature report from the device.

            REM declare a buffer for the report to receive it
            Dim In_Feature_Report_Buffer() As Byte
            Dim My_In_Feature_Report As New Hid.InFeatureReport
            Dim My_Out_Feature_Report As New Hid.OutFeatureReport

            If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                Dim new_out_feature_report() As Byte
                ReDim new_out_feature_report(MyHID.Capabilities.FeatureReportByteLength - 1)

                Dim i As Integer
                ' Copies buf(0) through buf(length), which is length+1 bytes. The copy must fit in
                ' FeatureReportByteLength; if it does not, the IndexOutOfRange is caught and
                ' reported as a warning.
                For i = 0 To length
                    new_out_feature_report(i) = buf(i)
                Next

                Dim success As Boolean
                success = My_Out_Feature_Report.Write(new_out_feature_report, HIDHandle)

                REM Read a Feature report from a device.

                REM Create a buffer for a Feature report of the proper size.
                REM The first byte is the report number.

                If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                    ReDim In_Feature_Report_Buffer(MyHID.Capabilities.FeatureReportByteLength - 1)
                End If

                My_In_Feature_Report.Read(ReadHandle, HIDHandle, WriteHandle, MyDeviceDetected, In_Feature_Report_Buffer, success)

            End If

        Catch ex As Exception
            REM Pass a message to the exception handler.
            HandleException("ExchangeFeatureReports()", ex)
        End Try
    End Sub

    REM <summary>
    REM Writes an Output report to the HID, then reads an Input report
    REM and copies the received bytes into the transport's receive buffer.
    REM Checks that both read and write handles have been opened.
    REM </summary>
    REM <returns>
    REM True if the Input report was read successfully.
    REM </returns>
    Public Function ExchangeInputAndOutputReports(ByVal buf() As Byte, ByVal length As Integer, ByRef InputReportBuffer() As Byte, Optional ByVal inLength As Integer = 0) As Boolean
        ' After a removal notification the handles are not touched at all.
        If MyDeviceHasBeenDetached Then Return False

        REM The first report byte is the report number; it is removed
        REM and the remaining bytes are sent back to the application.

        Try

            Dim myIndex As Integer
            Dim deviceDetected As Boolean

            Dim My_Success As Boolean = False

            REM exit if the adapter is detached
            If Not (ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) And Not (WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then

                ' If OutputReportByteLength is 0, nothing is written, but an Input report is still
                ' read.
                If MyHID.Capabilities.OutputReportByteLength > 0 Then
                    ' Fixed 65-byte buffer, indexes 0 to 64, regardless of OutputReportByteLength.
                    ' Byte 0 is report ID 0 and the payload goes to 1..length, so length must be
                    ' at most 64. For example, length 3 fills bytes 1 to 3 and leaves the rest
                    ' zero.
                    Dim new_out_report_buffer(64) As Byte
                    Dim i As Integer

                    new_out_report_buffer(0) = CByte(0)
                    For i = 1 To length
                        new_out_report_buffer(i) = buf(i - 1)
                    Next

                    Dim My_Out_Report As New Hid.OutputReport
                    My_Success = My_Out_Report.Write(new_out_report_buffer, WriteHandle)

                End If


                REM Read an Input report from the device.

                My_Success = False

                ' My_Success was reset before the read, so the return value reflects only the
                ' Input report read.
                If MyHID.Capabilities.InputReportByteLength > 0 Then
                    ' The caller's array is replaced with a new one sized to
                    ' InputReportByteLength.
                    ReDim InputReportBuffer(MyHID.Capabilities.InputReportByteLength - 1)
                    REM Read a report from the device.
                    REM The My_In_Report assigns a value to deviceDetected 
                    REM by reference.
                    REM The value is not used elsewhere.
                    Dim My_In_Report As New Hid.InputReport

                    My_In_Report.Read(ReadHandle, HIDHandle, WriteHandle, deviceDetected, InputReportBuffer, My_Success)

                End If

                If My_Success = True Then
                    REM read succeeded. 
                    REM stuff the bytes read into the global receive buffer.
                    REM The report number is removed.
                    For myIndex = 1 To UBound(InputReportBuffer)
                        ' Byte 0, the report ID, is dropped. A 65-byte report fills rxBuffer(0) to
                        ' rxBuffer(63), so rxBuffer must hold at least InputReportByteLength - 1
                        ' bytes.
                        PMBusTransport.rxBuffer(myIndex - 1) = InputReportBuffer(myIndex)
                    Next

                    Return True

                Else

                    REM read failed.
                End If 'MySuccess is false
            End If 'device is attached
        Catch ex As Exception
            REM Pass a message to the exception handler.
            HandleException("ExchangeInputAndOutputReports", ex)
        End Try
        REM If we get here, then something failed.
        Return False

    End Function

    REM Set Input Report Buffer Size

    REM Accepts :  None. Designed to be called once for each device of interest.

    Private Sub GetInputReportBufferSize()

        ' Asks the HID driver to queue up to 64 Input reports for this device.
        Try

            REM Set the Input Report buffer size to 64 reports.

            MyHID.SetNumberOfInputBuffers(HIDHandle, 64)

        Catch ex As Exception
            REM Pass a message to the exception handler.
            HandleException("GetInputReportBufferSize()", ex)
        End Try
    End Sub

    REM Get Input report data

    REM Completes an asynchronous read of an Input report and copies
    REM the received bytes into the transport's receive buffer.

    Private Delegate Sub ReadInputReportDelegate(ByVal readHandle As Integer, _
     ByVal hidHandle As Integer, ByVal writeHandle As Int32, _
     ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)

    ''' <summary>
    ''' Callback for BeginInvoke on a ReadInputReportDelegate, and that delegate must be passed as
    ''' the async state. EndInvoke writes the ByRef arguments back, including MyDeviceDetected.
    ''' </summary>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)

        Try

            Dim success As Boolean
            Dim iReport() As Byte


            Dim a As Integer
            Dim rd As UsbHid.ReadInputReportDelegate
            rd = CType(ar.AsyncState, ReadInputReportDelegate)

            rd.EndInvoke(MyDeviceDetected, iReport, success, ar)

            REM If the read succeeded, copy the bytes returned
            If ar.IsCompleted And success Then
                REM The first byte returned is the report number and
                REM is not copied.
                For a = 1 To UBound(iReport)
                    ' As with the synchronous read, the report ID in byte 0 is skipped.
                    PMBusTransport.rxBuffer(a - 1) = iReport(a)
                Next
            End If
        Catch ex As Exception
            REM Pass a message to the exception handler.
            HandleException("GetInputReportData()", ex)
        End Try
    End Sub

    REM Exception handler

    REM Purpose        :     Reports a warning when an exception occurs.

    REM Accepts          :
    REM A string that identifies the function that generated the exception.
    REM The exception.

    REM Returns:   	Nothing.

    Public Shared Sub HandleException(ByVal moduleName As String, ByVal ex As Exception)
        ' The exception becomes a USB warning prefixed with the caller name, for example
        ' "GetInputReportBufferSize(): " followed by the message.
        PMBusTransport.OnWarning(PMBusTransport.WarningType.USB, moduleName + ": " + ex.Message)
    End Sub

    ''' <summary>
    ''' Checks only that both handles were opened, not the detached flag.
    ''' </summary>
    Private Function deviceAttached() As Boolean
        If Not (ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) _
        And Not (WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
