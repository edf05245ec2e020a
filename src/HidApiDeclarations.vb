Imports System.Runtime.InteropServices

''' <summary>
''' hid.dll calls and structures used to identify an HID and size its reports.
''' </summary>
Friend Module HidApiDeclarations

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As Int16
        Public ProductID As Int16
        Public VersionNumber As Int16
    End Structure

    ''' <summary>
    ''' Reserved covers the structure's 17 reserved values and its 10 link-collection, button,
    ''' value and data-index counts, which nothing here reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=27)> _
        Public Reserved() As Int16
    End Structure

    <DllImport("hid.dll")> _
    Public Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_GetAttributes(ByVal HidDeviceObject As Integer, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_GetPreparsedData(ByVal HidDeviceObject As Integer, ByRef PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Integer
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_FlushQueue(ByVal HidDeviceObject As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_SetNumInputBuffers(ByVal HidDeviceObject As Integer, ByVal NumberBuffers As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_SetFeature(ByVal HidDeviceObject As Integer, ByVal lpReportBuffer() As Byte, _
        ByVal ReportBufferLength As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Function HidD_GetFeature(ByVal HidDeviceObject As Integer, ByVal lpReportBuffer() As Byte, _
        ByVal ReportBufferLength As Integer) As Boolean
    End Function

End Module
