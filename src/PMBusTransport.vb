' Drives a USB-HID adapter that performs SMBus/PMBus and raw I2C transactions. Each request method
' builds a command packet whose first byte is a UsbCommand code and exchanges it with the adapter
' through sendAndReceive. It then checks the shared rxBuffer for the matching response code (the
' command with its high bit set) and a status byte. Discover enumerates HID devices into the
' shared Transports list, one numbered instance each. Request methods set Current_Request, take
' the shared mutex with Lock and leave through Release, which raises Warning on any non-success
' status and can throw RequestException. Cached PEC, bus speed and signal-line state let Recreate
' restore an adapter after it is plugged back in.
Imports System.Text
''' <summary>
''' Instances come only from Discover through the private constructor; the public parameterless
''' constructor throws, so New PMBusTransport() from outside always fails.
''' </summary>
Public Class PMBusTransport
    Implements IDisposable


    ''' <summary>
    ''' Optional setting to specify that exceptions should be thrown when errors are
    ''' encountered instead of simply returning an error code.  Instead of checking
    ''' the returned PMBusStatus type, one would need to establish a try-catch block,
    ''' where the catch portion catches the RequestException class, which has a Status
    ''' property with value as specified above.  However, all success status must still
    ''' be handled in code (e.g. inside the try section).
    ''' </summary>
    ''' <remarks>CAVEAT: there is no facility yet to distinguish between normal ACK result
    ''' and any type of error result if exceptions are allowed.  The reason is the driver
    ''' sometimes wants to explicitly check for NACK, ACK or some other error, e.g.,
    ''' when probing the bus looking for devices.  WIth exceptions, the ACK, NACK, and 
    ''' other errors are all handled inside try-catch blocks, and we wouldn't have the 
    ''' flexibility we need to handle these cases gracefully.</remarks>
    Public Shared Exceptions_On_Error As Boolean = False

    ''' <summary>
    ''' Shared events, so one handler serves every adapter; the Transport field of the arguments
    ''' tells which instance was detached or reattached.
    ''' </summary>
    Public Shared Event USBDetached(ByVal e As USBDetachedEventArgs)
    Public Shared Event USBReattached(ByVal e As USBReattachedEventArgs)

    ''' <summary>
    ''' Raised by Release(status) for each non-success result and by Release() when the mutex cannot
    ''' be released, so subscribers see NACKs and driver errors even when Exceptions_On_Error is
    ''' False.
    ''' </summary>
    Public Shared Event Warning(ByVal e As WarningEventArgs)
    ''' <summary>
    ''' Raised from getSignal and setControl only when a line's new level differs from the cached
    ''' one in mOldSignalLines, or when nothing is cached for that line yet.
    ''' </summary>
    Public Shared Event ControlLineUpdated(ByVal e As ControlLineUpdatedEventArgs)
    Public Shared Event SMBusAlertLineUpdated(ByVal e As SMBusAlertLineUpdatedEventArgs)

    ''' <summary>
    ''' Friend so that code elsewhere in the assembly that notices the device leaving or returning
    ''' can raise the shared events with this instance attached.
    ''' </summary>
    Friend Sub OnDetached()
        RaiseEvent USBDetached(New USBDetachedEventArgs(Me))
    End Sub
    Friend Sub OnReattached()
        RaiseEvent USBReattached(New USBReattachedEventArgs(Me))
    End Sub

    ''' <summary>
    ''' Shared because the mutex release path and request failures both report through it without
    ''' needing an instance.
    ''' </summary>
    Friend Shared Sub OnWarning(ByVal warning_type As WarningType, ByVal msg As String)
        Dim args As New WarningEventArgs
        args.Warning_Type = warning_type
        args.Message = msg
        RaiseEvent Warning(args)
    End Sub

    Public Enum TransportType
        Stub ' a stub API, doesn't really do anything
        UsbHid ' typically the SAA evaluation board
        Ev2300 ' the dev board found in the BQ product EVMs
    End Enum

    ''' <summary>
    ''' Byte 0 of every packet. Each response code is the request code with bit 7 set, e.g. readWord
    ''' 0x06 answers as readWordResponse 0x86, which is how each method checks that the reply
    ''' matches its request.
    ''' </summary>
    Public Enum UsbCommand As Byte
        version = &H0
        sendByte = &H1
        receiveByte = &H2
        writeByte = &H3
        writeWord = &H4
        readByte = &H5
        readWord = &H6
        processCall = &H7
        blockWrite = &H8
        blockRead = &H9
        blockReadProcessCall = &HA
        groupCommand = &HB
        setControl = &HC
        setReset = &HD
        setWriteProtect = &HE
        pollPmbusSignalLines = &HF

        enablePec = &H11
        blockWrite96 = &H12
        blockRead96 = &H13
        i2cWrite = &H14
        i2cRead = &H15
        gpioReadWrite = &H16
        ezScale = &H17
        eepromBlockWrite = &H18
        eepromBlockRead = &H19
        setPullUps = &H1A
        setBusSpeed = &H1B
        i2cWriteGeneric = &H1C
        i2cReadGeneric = &H1D

        runTestProgram = &H7F

        versionResponse = &H80
        sendByteResponse = &H81
        receiveByteResponse = &H82
        writeByteResponse = &H83
        writeWordResponse = &H84
        readByteResponse = &H85
        readWordResponse = &H86
        processCallResponse = &H87
        blockWriteResponse = &H88
        blockReadResponse = &H89
        blockReadProcessCallResponse = &H8A
        groupCommandResponse = &H8B
        setControlResponse = &H8C
        setResetResponse = &H8D
        setWriteProtectResponse = &H8E
        pollPmbusSignalLinesResponse = &H8F
        alertLineAction = &H90

        enablePecResponse = &H91
        blockWrite96Response = &H92
        blockRead96Response = &H93
        i2cWriteResponse = &H94
        i2cReadResponse = &H95
        gpioReadWriteResponse = &H96
        ezScaleResponse = &H97
        eepromBlockWriteResponse = &H98
        eepromBlockReadResponse = &H99
        setPullUpsResponse = &H9A
        setBusSpeedResponse = &H9B
        i2cWriteGenericResponse = &H9C
        i2cReadGenericResponse = &H9D

        runTestProgramResponse = &HFF
    End Enum

    <Serializable()> _
    Public Enum BusSpeed
        Speed100KHz
        Speed400KHz
    End Enum

    
    ''' <summary>
    ''' setPullUps sends the ordinal of each value as one byte: OpenDrain 0, Ohm22k 1, Ohm1k 2,
    ''' Ohm668 3.
    ''' </summary>
    Public Enum ResistorValue
        OpenDrain
        Ohm22k
        Ohm1k
        Ohm668
    End Enum

    ''' <summary>
    ''' Filled by Discover in the order FindHids returns devices and emptied by Undiscover; the
    ''' property hands out this same list, so callers who modify it change the registry itself.
    ''' </summary>
    Private Shared mTransports As New List(Of PMBusTransport)
    Public Shared ReadOnly Property Transports() As List(Of PMBusTransport)
        Get
            Return mTransports
        End Get
    End Property
    ''' <summary>
    ''' First discovered adapter, or Nothing when Discover found none or has not run.
    ''' </summary>
    Public Shared ReadOnly Property Transport() As PMBusTransport
        Get
            If PMBusTransport.Transports.Count = 0 Then Return Nothing
            Return PMBusTransport.Transports(0)
        End Get
    End Property

    ''' <summary>
    ''' Replaced by Recreate when the device comes back; every exchange and the attach check go
    ''' through whichever object is held here at the time.
    ''' </summary>
    Friend mUsbHid As UsbHid

    ''' <summary>
    ''' Updated only after the adapter accepts setPecEnabled, so it reflects the last confirmed
    ''' setting and is what Recreate replays.
    ''' </summary>
    Private mPecEnabled As Boolean
    ''' <summary>
    ''' Set to zero by the constructor and at the start of each sendAndReceive.
    ''' </summary>
    Private mRetries As Integer

    ''' <summary>
    ''' True only while mDebugFile is open; debug and debug_buffer test it before writing, so the
    ''' writer is never touched while this is False.
    ''' </summary>
    Private mDebugCapture As Boolean
    Private mDebugFile As System.IO.StreamWriter


    ''' <summary>
    ''' Local record of the speed; it changes only when setBusSpeed gets the matching response, and
    ''' Recreate sends it again after reattach.
    ''' </summary>
    Private mBusSpeed As BusSpeed
    ''' <summary>
    ''' Counters raised only on success paths, apart from the i2cRead error counters;
    ''' clearStatistics zeroes them and getStatistics copies them out.
    ''' </summary>
    Private mStats As StatsBlock
    ''' <summary>
    ''' One-based position assigned by Discover; ToString shows it.
    ''' </summary>
    Private mNumber As Integer
    Public ReadOnly Property Number() As Integer
        Get
            Return mNumber
        End Get
    End Property

    ''' <summary>
    ''' in the case when the USB HID is unplugged
    ''' we cache the pathname and destroy the reference
    ''' to the UsbHid object.  When re-plugged in, we
    ''' re-create this object and also re-initialize
    ''' the UsbHid interface.
    ''' </summary>
    Public ReadOnly Property usbPathname() As String
        Get
            ' Read from the current mUsbHid; Recreate reads it before swapping objects so it can
            ' search for the same device path.
            Return mUsbHid.MyDevicePathName
        End Get
    End Property
    ''' <summary>
    ''' Checked first by sendAndReceive, which returns AdapterDetached without touching the device
    ''' when this is False.
    ''' </summary>
    Public ReadOnly Property isAttached() As Boolean
        Get
            Return Not mUsbHid.MyDeviceHasBeenDetached
        End Get
    End Property

#Region "initialization and instance management"

    Private mOldSignalLines(6) As Nullable(Of LogicLevel)

    ''' <summary>
    ''' Always throws; Discover is the only way to get instances.
    ''' </summary>
    Public Sub New()
        Throw New System.Exception("do not call a constructor; invoke PMBusTransport.Discover(); see class-level comment/documentation")
    End Sub
    ''' <summary>
    ''' Records 100 kHz locally but sends nothing to the adapter, so getBusSpeed reports 100 kHz
    ''' until setBusSpeed succeeds. mPecEnabled keeps its default of False.
    ''' </summary>
    Private Sub New(ByVal usb_hid As UsbHid, ByVal number As Integer)
        mNumber = number
        mUsbHid = usb_hid
        mRetries = 0
        mDebugCapture = False
        mBusSpeed = BusSpeed.Speed100KHz
        clearStatistics()
        Clear_Signal_Cache()
    End Sub

    ''' <summary>
    ''' Count of the shared Transports list, i.e. the number of adapters found by the last Discover.
    ''' </summary>
    Public Shared ReadOnly Property Num_Adapters() As Integer
        Get
            Return Transports.Count
        End Get
    End Property
    ''' <summary>
    ''' Calling Undiscover first disposes and drops earlier instances, so repeated calls replace the
    ''' list instead of adding duplicates. Numbers start at 1 and rise by one per device found; the
    ''' return value is the new list count, 0 when nothing is found.
    ''' </summary>
    Public Shared Function Discover() As Integer
        'deallocate self if previously detected
        Undiscover()

        Dim num As Integer = 1

        For Each usb_hid As UsbHid In UsbHid.FindHids("")
            PMBusTransport.Transports.Add(New PMBusTransport(usb_hid, num))
            num = num + 1
        Next
        Return PMBusTransport.Num_Adapters
    End Function
    ''' <summary>
    ''' Disposes every instance before clearing the list. Each Dispose also disposes the shared
    ''' message filter, so after this no instance relies on it.
    ''' </summary>
    Public Shared Sub Undiscover()
        If PMBusTransport.Transports IsNot Nothing Then
            For Each adapter As PMBusTransport In PMBusTransport.Transports
                adapter.Dispose()
            Next
            PMBusTransport.Transports.Clear()
        End If
    End Sub

    ''' <summary>
    ''' One filter shared by all instances; Dispose disposes it.
    ''' </summary>
    Private Shared mUSBMessageFilter As New USBMessageFilter
    ''' <summary>
    ''' Set at the end of Dispose(Boolean) so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region "request methods"
    ''' <summary>
    ''' Per-instance label assigned at the start of each request so Release(status) can name the
    ''' failing request in the Warning text and in RequestException.
    ''' </summary>
    Private Current_Request As Request


    ''' <summary>
    ''' Receive Byte has no command code; the packet carries only the read address, and the returned
    ''' byte is in rxBuffer(2).
    ''' </summary>
    Public Function receiveByte(ByVal devAddr As Byte, ByRef data As Byte) As PMBusStatus
        Current_Request = New AddressRequest("receiveByte", devAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.receiveByte
        ' The 7-bit address is shifted left one bit and bit 0 is set for a read: devAddr 0x40
        ' becomes 0x80 for writes and 0x81 for reads. validateAddress limits devAddr to 1..0x7F,
        ' so 0x7F gives 0xFE and 0xFF, still within a byte.
        txBuffer(1) = CByte(devAddr * 2 + 1)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        ' The same response rule holds throughout. A different response code returns DriverError,
        ' while the right code with a nonzero status byte returns InvalidResponse, which
        ' codeToString shows as NACK.
        If rxBuffer(0) = UsbCommand.receiveByteResponse Then
            If rxBuffer(1) = 0 Then
                data = rxBuffer(2)
                mStats.numReceiveByte += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Packet order is write address, command code, then read address for the read phase; the
    ''' adapter returns the data byte in rxBuffer(2).
    ''' </summary>
    Public Function readByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef data As Byte) As PMBusStatus
        Current_Request = New CommandRequest("readByte", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.readByte
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        txBuffer(3) = CByte(devAddr * 2 + 1)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.readByteResponse Then
            If rxBuffer(1) = 0 Then
                data = rxBuffer(2)
                mStats.numReadByte += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Same packet layout as readByte; on failure it also writes the offending byte and the whole
    ''' rxBuffer to the trace output.
    ''' </summary>
    Public Function readWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef dataHi As Byte, ByRef dataLo As Byte) As PMBusStatus
        Current_Request = New CommandRequest("readWord", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.readWord
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        txBuffer(3) = CByte(devAddr * 2 + 1)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.readWordResponse Then
            If rxBuffer(1) = 0 Then
                ' The word arrives low byte first: rxBuffer(2) is the low byte and rxBuffer(3) the
                ' high byte.
                dataHi = rxBuffer(3)
                dataLo = rxBuffer(2)
                mStats.numReadWord += 1
                Return Release(PMBusStatus.Success)
            End If
            System.Diagnostics.Trace.WriteLine("readWord error: rxbuffer[1] has 0x" & rxBuffer(1).ToString("X2") & " instead of expected 0x0")
            Trace_RxBuffer()
            Return Release(PMBusStatus.InvalidResponse)
        End If
        System.Diagnostics.Trace.WriteLine("readWord error: rxbuffer[0] has 0x" & rxBuffer(0).ToString("X2") & " instead of expected 0x" & CByte(UsbCommand.readWordResponse).ToString("X2"))
        Trace_RxBuffer()
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Standard form limited to a 32-byte block; see the block96 overload.
    ''' </summary>
    Public Function readBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef len As Integer, _
                                  ByRef data() As Byte) As PMBusStatus
        Return readBlock(devAddr, regAddr, len, data, False)
    End Function
    ''' <summary>
    ''' With block96 False, one request returns up to 32 bytes plus a count in len. With True, two
    ''' segment requests fill 96 bytes.
    ''' </summary>
    Public Function readBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef len As Integer, _
                                  ByRef data() As Byte, ByVal block96 As Boolean) As PMBusStatus
        Current_Request = New CommandRequest("readBlock", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        If Not block96 Then
            Dim txBuffer(64) As Byte
            txBuffer(0) = UsbCommand.blockRead
            txBuffer(1) = CByte(devAddr * 2)
            txBuffer(2) = regAddr
            txBuffer(3) = CByte(devAddr * 2 + 1)
            Dim status As PMBusStatus = sendAndReceive(txBuffer)
            If status <> PMBusStatus.Success Then
                Return Release(status)
            End If
            If rxBuffer(0) = UsbCommand.blockReadResponse Then
                If rxBuffer(1) = 0 Then
                    ' len comes from the device's count byte and is assigned before the range
                    ' check, so after an InvalidLength return it still holds the rejected count.
                    ' On success data must have room for len bytes, at most 32.
                    len = rxBuffer(2)
                    If len > 32 Then
                        debug("readBlock: invalid block length from target: " & CStr(len))
                        Return Release(PMBusStatus.InvalidLength)
                    End If
                    For i As Integer = 0 To len - 1
                        data(i) = rxBuffer(i + 3)
                    Next
                    mStats.numReadBlock += 1
                    Return Release(PMBusStatus.Success)
                End If
                Return Release(PMBusStatus.InvalidResponse)
            End If
            Return Release(PMBusStatus.DriverError)
        End If

        ' In the 96-byte path regAddr is not placed in the packet: byte 2 is fixed at 2 and byte 4
        ' names the segment, 1 or 2. Each segment yields 48 bytes from rxBuffer(3) onward, so data
        ' must hold 96 bytes, and len is left unchanged here.
        Dim blockBuffer(98) As Byte
        Dim segStatus As PMBusStatus
        blockBuffer(0) = UsbCommand.blockRead96
        blockBuffer(1) = CByte(devAddr * 2)
        blockBuffer(2) = 2
        blockBuffer(3) = CByte(devAddr * 2 + 1)
        blockBuffer(4) = 1
        segStatus = sendAndReceive(blockBuffer)
        If segStatus <> PMBusStatus.Success Then
            Return Release(segStatus)
        End If
        If rxBuffer(0) <> UsbCommand.blockRead96Response Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            Return Release(PMBusStatus.InvalidResponse)
        End If
        ' The adapter echoes the segment number in rxBuffer(2); a mismatch stops the read before
        ' any data from that reply is copied.
        If rxBuffer(2) <> 1 Then
            debug("readBlock: wrong segment response from adapter")
            Return Release(PMBusStatus.DriverError)
        End If
        For j As Integer = 0 To 47
            data(j) = rxBuffer(j + 3)
        Next

        ' The second segment lands in data(48) to data(95), after the first segment's bytes are
        ' already in place. A failure here leaves data half filled.
        blockBuffer(0) = UsbCommand.blockRead96
        blockBuffer(1) = CByte(devAddr * 2)
        blockBuffer(2) = 2
        blockBuffer(3) = CByte(devAddr * 2 + 1)
        blockBuffer(4) = 2
        segStatus = sendAndReceive(blockBuffer)
        If segStatus <> PMBusStatus.Success Then
            Return Release(segStatus)
        End If
        If rxBuffer(0) <> UsbCommand.blockRead96Response Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            Return Release(PMBusStatus.InvalidResponse)
        End If
        If rxBuffer(2) <> 2 Then
            debug("readBlock: wrong segment from adapter")
            Return Release(PMBusStatus.DriverError)
        End If
        For j As Integer = 0 To 47
            data(j + 48) = rxBuffer(j + 3)
        Next
        ' Counted once for the whole 96-byte read, not once per segment.
        mStats.numReadBlock += 1
        Return Release(PMBusStatus.Success)
    End Function

    ''' <summary>
    ''' Send Byte carries only the write address and one command code, with no data bytes.
    ''' </summary>
    Public Function sendByte(ByVal devAddr As Byte, ByVal command_code As Byte) As PMBusStatus
        Current_Request = New CommandRequest("sendByte", devAddr, command_code)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.sendByte
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = command_code
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.sendByteResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numSendByte += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' regAddr goes out as the command byte and command_code as the single data byte that follows
    ''' it.
    ''' </summary>
    Public Function writeByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal command_code As Byte) As PMBusStatus
        Current_Request = New CommandRequest("writeByte", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.writeByte
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        txBuffer(3) = command_code
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.writeByteResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numWriteByte += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Words go out low byte first, so dataLo is placed before dataHi, the same order readWord
    ''' reads them back.
    ''' </summary>
    Public Function writeWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte) As PMBusStatus
        Current_Request = New CommandRequest("writeWord", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.writeWord
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        txBuffer(3) = dataLo
        txBuffer(4) = dataHi
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.writeWordResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numWriteWord += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    Public Function writeBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal len As Integer, _
                                    ByVal data() As Byte) As PMBusStatus
        Return writeBlock(devAddr, regAddr, len, data, False)
    End Function
    ''' <summary>
    ''' Lengths 1 to 32 go out in one blockWrite packet. 192 and 194 use blockWrite96 segments, four
    ''' when blockWorkaround is False and two when it is True.
    ''' </summary>
    Public Function writeBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal len As Integer, _
                                    ByVal data() As Byte, ByVal blockWorkaround As Boolean) As PMBusStatus
        Current_Request = New CommandRequest("writeBlock", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        ' Allowed values are 1 to 32, 192 and 194; for example 0, 33 and 96 return InvalidLength.
        If (len < 1 Or len > 32) And Not (len = 192) And Not (len = 194) Then
            Return Release(PMBusStatus.InvalidLength)
        End If

        ' After the length check only 1 to 32 reach this branch. The packet holds code, write
        ' address, register, count, then data from byte 4, so 32 bytes end at index 35.
        If len < 96 Then
            Dim txBuffer(64) As Byte
            txBuffer(0) = UsbCommand.blockWrite
            txBuffer(1) = CByte(devAddr * 2)
            txBuffer(2) = regAddr
            txBuffer(3) = CByte(len)
            For i As Integer = 0 To len - 1
                txBuffer(i + 4) = data(i)
            Next
            Dim status As PMBusStatus = sendAndReceive(txBuffer)
            If status <> PMBusStatus.Success Then
                Return Release(status)
            End If
            If rxBuffer(0) = UsbCommand.blockWriteResponse Then
                If rxBuffer(1) = 0 Then
                    mStats.numWriteBlock += 1
                    Return Release(PMBusStatus.Success)
                End If
                Return Release(PMBusStatus.InvalidResponse)
            End If
            Return Release(PMBusStatus.DriverError)
        End If

        ' Segment packets carry register in byte 2, segment number in byte 3 and data from byte 4.
        ' The first segment always takes data(0) to data(47).
        Dim blockBuffer(64) As Byte
        Dim segStatus As PMBusStatus
        blockBuffer(0) = UsbCommand.blockWrite96
        blockBuffer(1) = CByte(devAddr * 2)
        blockBuffer(2) = regAddr
        blockBuffer(3) = 1
        For j As Integer = 0 To 47
            blockBuffer(j + 4) = data(j)
        Next
        segStatus = sendAndReceive(blockBuffer)
        If segStatus <> PMBusStatus.Success Then
            Return Release(segStatus)
        End If
        If rxBuffer(0) <> UsbCommand.blockWrite96Response Then
            Return Release(PMBusStatus.DriverError)
        End If
        ' In the segment replies only a status byte of exactly 1 stops the write with
        ' InvalidResponse; other values let the next segment go out.
        If rxBuffer(1) = 1 Then
            Return Release(PMBusStatus.InvalidResponse)
        End If

        ' Four segments: 48 + 48 + 48 + 50 bytes, covering data(0) to data(193). The fourth always
        ' reads up to data(193), so data must hold 194 bytes whether len is 192 or 194.
        If Not blockWorkaround Then
            blockBuffer(0) = UsbCommand.blockWrite96
            blockBuffer(1) = CByte(devAddr * 2)
            blockBuffer(2) = regAddr
            blockBuffer(3) = 2
            For j As Integer = 0 To 47
                blockBuffer(j + 4) = data(j + 48)
            Next
            segStatus = sendAndReceive(blockBuffer)
            If segStatus <> PMBusStatus.Success Then
                Return Release(segStatus)
            End If
            If rxBuffer(0) <> UsbCommand.blockWrite96Response Then
                Return Release(PMBusStatus.DriverError)
            End If
            If rxBuffer(1) = 1 Then
                Return Release(PMBusStatus.InvalidResponse)
            End If

            blockBuffer(0) = UsbCommand.blockWrite96
            blockBuffer(1) = CByte(devAddr * 2)
            blockBuffer(2) = regAddr
            blockBuffer(3) = 3
            For j As Integer = 0 To 47
                blockBuffer(j + 4) = data(j + 96)
            Next
            segStatus = sendAndReceive(blockBuffer)
            If segStatus <> PMBusStatus.Success Then
                Return Release(segStatus)
            End If
            If rxBuffer(0) <> UsbCommand.blockWrite96Response Then
                Return Release(PMBusStatus.DriverError)
            End If
            If rxBuffer(1) = 1 Then
                Return Release(PMBusStatus.InvalidResponse)
            End If

            blockBuffer(0) = UsbCommand.blockWrite96
            blockBuffer(1) = CByte(devAddr * 2)
            blockBuffer(2) = regAddr
            blockBuffer(3) = 4
            For j As Integer = 0 To 49
                blockBuffer(j + 4) = data(j + 144)
            Next
            segStatus = sendAndReceive(blockBuffer)
            If segStatus <> PMBusStatus.Success Then
                Return Release(segStatus)
            End If
            If rxBuffer(0) <> UsbCommand.blockWrite96Response Then
                Return Release(PMBusStatus.DriverError)
            End If
            If rxBuffer(1) = 1 Then
                Return Release(PMBusStatus.InvalidResponse)
            End If
            ' The mutex is still held during this 30 ms pause, so no other request reaches any
            ' adapter until it ends.
            System.Threading.Thread.Sleep(30)
            mStats.numWriteBlock += 1
            Return Release(PMBusStatus.Success)
        End If

        ' With blockWorkaround only two segments go out. The second carries 50 bytes, data(48) to
        ' data(97), so 98 bytes are sent in total and data must hold at least 98. There is no
        ' trailing pause.
        blockBuffer(0) = UsbCommand.blockWrite96
        blockBuffer(1) = CByte(devAddr * 2)
        blockBuffer(2) = regAddr
        blockBuffer(3) = 2
        For j As Integer = 0 To 49
            blockBuffer(j + 4) = data(j + 48)
        Next
        segStatus = sendAndReceive(blockBuffer)
        If segStatus <> PMBusStatus.Success Then
            Return Release(segStatus)
        End If
        If rxBuffer(0) <> UsbCommand.blockWrite96Response Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 1 Then
            Return Release(PMBusStatus.InvalidResponse)
        End If
        mStats.numWriteBlock += 1
        Return Release(PMBusStatus.Success)
    End Function
    ''' <summary>
    ''' The outgoing word is sent low byte first with a read address appended; the reply word comes
    ''' back low byte first in rxBuffer(2) and rxBuffer(3).
    ''' </summary>
    Public Function processCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte, _
                                ByRef inDataHi As Byte, ByRef inDataLo As Byte) As PMBusStatus
        Current_Request = New CommandRequest("processCall", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.processCall
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        txBuffer(3) = dataLo
        txBuffer(4) = dataHi
        txBuffer(5) = CByte(devAddr * 2 + 1)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.processCallResponse Then
            If rxBuffer(1) = 0 Then
                inDataLo = rxBuffer(2)
                inDataHi = rxBuffer(3)
                mStats.numProcessCall += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Write data starts at byte 5 after the count and read address, so the 31-byte limit puts the
    ''' last data byte at index 35. The reply count and data start at rxBuffer(2).
    ''' </summary>
    Public Function blockWriteBlockReadProcessCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal byteCount As Integer, _
                                ByVal data() As Byte, ByRef inByteCount As Integer, ByRef inData() As Byte) As PMBusStatus
        Current_Request = New CommandRequest("blockWriteBlockReadProcessCall", devAddr, regAddr)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        If byteCount > 31 Then
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        Dim i As Integer
        txBuffer(0) = UsbCommand.blockReadProcessCall
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = regAddr
        ' CByte raises OverflowException for a negative byteCount.
        txBuffer(3) = CByte(byteCount)
        txBuffer(4) = CByte(devAddr * 2 + 1)
        For i = 0 To byteCount - 1
            txBuffer(i + 5) = data(i)
        Next
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.blockReadProcessCallResponse Then
            If rxBuffer(1) = 0 Then
                ' The count comes from the device's count byte, so inData must have room for
                ' rxBuffer(2) bytes, up to 255.
                inByteCount = rxBuffer(2)
                For i = 0 To inByteCount - 1
                    inData(i) = rxBuffer(i + 3)
                Next
                mStats.numBlockWriteBlockReadProcessCall += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function


#End Region

#Region "methods that use class variables"
    ''' <summary>
    ''' Returns the cached flag only; the adapter is not queried.
    ''' </summary>
    Public Function pecEnabled() As Boolean
        Return mPecEnabled
    End Function
    ''' <summary>
    ''' Only the status byte in rxBuffer(1) is checked, not the response code. mPecEnabled changes
    ''' only when that byte is 0, so a failed call keeps the old cached setting.
    ''' </summary>
    Public Function setPecEnabled(ByVal enabled As Boolean) As PMBusStatus
        Current_Request = New Request("setPecEnabled")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.enablePec
        If enabled Then
            txBuffer(1) = 1
        Else
            txBuffer(1) = 0
        End If
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(1) = 0 Then
            mPecEnabled = enabled
            Return Release(PMBusStatus.Success)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' The check is on the array length; one longer than 64 is refused before anything is sent.
    ''' </summary>
    Public Function groupCommand(ByVal buf() As Byte) As PMBusStatus
        Current_Request = New Request("groupCommand")
        Lock()
        ' The buffer is sent exactly as the caller built it, so it must already start with the
        ' groupCommand code.
        If buf.Length > 64 Then
            debug("groupCommand: more than 64 bytes")
            Return Release(PMBusStatus.DriverError)
        End If
        Dim status As PMBusStatus = sendAndReceive(buf)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.groupCommandResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numGroupCommand += 1
                Return Release(PMBusStatus.Success)
            End If
            Return Release(PMBusStatus.InvalidResponse)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
#End Region

#Region "signal line methods"

    ''' <summary>
    ''' SMBALERT is signal index 5 in the polled line byte.
    ''' </summary>
    Public Function getSMBusAlert() As LogicLevel?
        Return getSignal(5)
    End Function
    Public Function getControl(ByVal control_line_number As Integer) As LogicLevel?
        Return getSignal(control_line_number - 1)
    End Function


    Public Function getControl() As LogicLevel?
        Return getSignal(0)
    End Function
    ''' <summary>
    ''' One poll returns every line as bits of rxBuffer(1); the requested bit gives the level. The
    ''' whole byte is cached in mLastControl for setControl. Failure returns Nothing instead of a
    ''' status, after Release has issued the warning.
    ''' </summary>
    Public Function getSignal(ByVal signal_line_index As Integer) As Nullable(Of LogicLevel)
        Current_Request = New Request("getSignal")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.pollPmbusSignalLines
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        Dim level As LogicLevel
        Dim mask As Byte
        Dim changed As Boolean
        Dim alertArgs As SMBusAlertLineUpdatedEventArgs
        Dim controlArgs As ControlLineUpdatedEventArgs
        If status <> PMBusStatus.Success Then
            Release(status)
            Return Nothing
        End If
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            mLastControl = rxBuffer(1)
            ' The mask is 2 raised to the index: index 0 gives 0x01, index 2 gives 0x04, index 5
            ' gives 0x20.
            mask = CByte(2 ^ signal_line_index)
            If (rxBuffer(1) And mask) <> 0 Then
                level = LogicLevel.High
            Else
                level = LogicLevel.Low
            End If
            changed = False
            ' Change detection against the per-line cache; a line that has never been read, or was
            ' cleared by Clear_Signal_Cache, always counts as changed.
            If Not mOldSignalLines(signal_line_index).HasValue Then
                changed = True
            Else
                changed = Not (mOldSignalLines(signal_line_index).Value = level)
            End If
            mOldSignalLines(signal_line_index) = level
            If changed Then
                ' Index 5 raises SMBusAlertLineUpdated, 0 to 4 raise ControlLineUpdated with Line
                ' one-based, and index 6 is cached without any event.
                If signal_line_index = 5 Then
                    alertArgs = New SMBusAlertLineUpdatedEventArgs
                    alertArgs.Transport = Me
                    alertArgs.Value = level
                    RaiseEvent SMBusAlertLineUpdated(alertArgs)
                ElseIf signal_line_index >= 0 And signal_line_index <= 4 Then
                    controlArgs = New ControlLineUpdatedEventArgs
                    controlArgs.Transport = Me
                    controlArgs.Value = level
                    controlArgs.Line = signal_line_index + 1
                    RaiseEvent ControlLineUpdated(controlArgs)
                End If
            End If
            ' Success leaves through the status-free Release, so no Warning is raised for it.
            Release()
            Return level
        End If
        Release(PMBusStatus.DriverError)
        Return Nothing
    End Function
    ''' <summary>
    ''' 0xFF marks a control byte that has not been read yet; setControl polls once while it still
    ''' holds this value.
    ''' </summary>
    Private mLastControl As Byte = &HFF

#End Region

#Region "control w/ convenience wrappers"
    Public Function setControl(ByVal logic_level As LogicLevel) As PMBusStatus
        Return setControl(1, logic_level)
    End Function
    ''' <summary>
    ''' True maps to High and False to Low through Logic_Level.
    ''' </summary>
    Public Function setControl(ByVal control_on As Boolean) As PMBusStatus
        Return setControl(Logic_Level(control_on))
    End Function
    Public Function setControl(ByVal control_line_number As Integer, ByVal control_on As Boolean) As PMBusStatus
        Return setControl(control_line_number, Logic_Level(control_on))
    End Function
    ''' <summary>
    ''' Builds the new control byte from the cached mLastControl so the other lines keep their last
    ''' known levels, changing only the bit for control_line_number.
    ''' </summary>
    Public Function setControl(ByVal control_line_number As Integer, ByVal logic_level As LogicLevel) As PMBusStatus
        Current_Request = New Request("setControl")
        ' getControl takes and releases the mutex itself and replaces Current_Request with its own
        ' label, so later warnings from this call carry the getSignal name when this branch runs.
        If mLastControl = &HFF Then
            getControl()
        End If
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.setControl
        ' Example: control_line_number 3 gives mask 0x04. Clearing it from a cached 0x1F sends
        ' 0x1B, and setting it on 0x1B sends 0x1F.
        Dim mask As Byte = CByte(2 ^ (control_line_number - 1))
        ' While the cache still reads 0xFF the OR branch is taken, so the byte sent is 0xFF
        ' whatever level was requested.
        If logic_level = LogicLevel.High Or mLastControl = &HFF Then
            txBuffer(1) = mLastControl Or mask
        Else
            txBuffer(1) = mLastControl And Not mask
        End If
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.setControlResponse Then
            ' The sent byte becomes the new cache once the response code matches, so the next
            ' setControl builds on it without polling again.
            mLastControl = txBuffer(1)
            Dim changed As Boolean = False
            ' Same change test as getSignal, applied to the requested level, so an unchanged write
            ' raises no ControlLineUpdated event.
            If Not mOldSignalLines(control_line_number - 1).HasValue Then
                changed = True
            Else
                changed = Not (mOldSignalLines(control_line_number - 1).Value = logic_level)
            End If
            mOldSignalLines(control_line_number - 1) = logic_level
            If changed Then
                Dim args As New ControlLineUpdatedEventArgs
                args.Transport = Me
                args.Value = logic_level
                args.Line = control_line_number
                RaiseEvent ControlLineUpdated(args)
            End If
            Return Release(PMBusStatus.Success)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
#End Region

#Region "write protect new-2013-08-09"
    ''' <summary>
    ''' Write protect is bit 7 (0x80) of the polled line byte in rxBuffer(1); the signal-line cache
    ''' and events are left untouched.
    ''' </summary>
    Public Function getWriteProtect(ByRef level As LogicLevel) As PMBusStatus
        Current_Request = New Request("getWriteProtect")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.pollPmbusSignalLines
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If (rxBuffer(1) And &H80) <> 0 Then
                level = LogicLevel.High
            Else
                level = LogicLevel.Low
            End If
            Return Release(PMBusStatus.Success)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Sends 1 for High and 0 for anything else. A nonzero status byte is reported as
    ''' GeneralFailure rather than InvalidResponse.
    ''' </summary>
    Public Function setWriteProtect(ByVal level As LogicLevel) As PMBusStatus
        Current_Request = New Request("setWriteProtect")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.setWriteProtect
        If level = LogicLevel.High Then
            txBuffer(1) = 1
        Else
            txBuffer(1) = 0
        End If
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.setWriteProtectResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("setWriteProtect: error from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
#End Region

#Region "debug methods"
    ''' <summary>
    ''' Sends a command byte followed by dataLen data bytes to the write address; data must hold
    ''' dataLen bytes.
    ''' </summary>
    Public Function i2cWrite(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As PMBusStatus
        Current_Request = New CommandRequest("i2cWrite", devAddr, command)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        ' The header takes bytes 0 to 3, so data starts at byte 4 and 60 bytes fill the 64 sent.
        If dataLen < 1 Or dataLen > 60 Then
            debug("i2cWrite: invalid length: " & CStr(dataLen))
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.i2cWrite
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = command
        txBuffer(3) = CByte(dataLen)
        For i As Integer = 0 To dataLen - 1
            txBuffer(i + 4) = data(i)
        Next
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.i2cWriteResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            mStats.numI2cWrite += 1
            Return Release(PMBusStatus.Success)
        End If
        debug("i2cWrite: error from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' A nonzero status byte selects one of the i2cRead error counters for codes 2 to 9; any other
    ''' code only returns GeneralFailure. On success data starts at rxBuffer(2).
    ''' </summary>
    Public Function i2cRead(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As PMBusStatus
        Current_Request = New CommandRequest("i2cRead", devAddr, command)
        Lock()
        Dim addrStatus As PMBusStatus = validateAddress(devAddr)
        If addrStatus <> PMBusStatus.Success Then
            Return Release(addrStatus)
        End If
        ' Reply data starts at index 2, so 61 bytes end at index 62 of the 64 exchanged.
        If dataLen < 1 Or dataLen > 61 Then
            debug("i2cRead: invalid length: " & CStr(dataLen))
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.i2cRead
        txBuffer(1) = CByte(devAddr * 2)
        txBuffer(2) = command
        txBuffer(3) = CByte(devAddr * 2 + 1)
        txBuffer(4) = CByte(dataLen)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.i2cReadResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            debug("i2cRead: error received from target device")
            Select Case rxBuffer(1)
                Case 2
                    mStats.numI2cReadAddrErrors += 1
                Case 3
                    mStats.numI2cReadStartErrors += 1
                Case 4
                    mStats.numI2cReadWriteByte1Errors += 1
                Case 5
                    mStats.numI2cReadRestartErrors += 1
                Case 6
                    mStats.numI2cReadWriteByte2Errors += 1
                Case 7
                    mStats.numI2cReadReadByteErrors += 1
                Case 8
                    mStats.numI2cReadStopErrors += 1
                Case 9
                    mStats.numI2cBusBusyErrors += 1
            End Select
            Return Release(PMBusStatus.GeneralFailure)
        End If
        For i As Integer = 0 To dataLen - 1
            data(i) = rxBuffer(i + 2)
        Next
        mStats.numI2cRead += 1
        Return Release(PMBusStatus.Success)
    End Function
    ''' <summary>
    ''' Bytes go out as given, starting at index 2 with no address added by this method; 62 bytes
    ''' end at index 63. Successes count toward numI2cWrite, the same counter i2cWrite uses.
    ''' </summary>
    Public Function i2cWriteGeneric(ByVal dataLen As Integer, ByVal data() As Byte) As PMBusStatus
        Current_Request = New Request("i2cWriteGeneric")
        Lock()
        If dataLen < 2 Or dataLen > 62 Then
            debug("i2cWriteGeneric: invalid length: " & CStr(dataLen))
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.i2cWriteGeneric
        txBuffer(1) = CByte(dataLen)
        For i As Integer = 0 To dataLen - 1
            txBuffer(i + 2) = data(i)
        Next
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.i2cWriteGenericResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            mStats.numI2cWrite += 1
            Return Release(PMBusStatus.Success)
        End If
        debug("i2cWriteGeneric: error from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' Layout: byte 1 is the write count, write data from byte 2, byte 62 lastWriteByte and byte 63
    ''' the read count. Reply data starts at rxBuffer(2), so dataRead must hold numBytesToRead
    ''' bytes.
    ''' </summary>
    Public Function i2cReadGeneric(ByVal numBytesToWrite As Integer, ByVal dataWrite() As Byte, ByVal lastWriteByte As Byte, _
                                ByVal numBytesToRead As Integer, ByRef dataRead() As Byte) As PMBusStatus
        Current_Request = New Request("i2cReadGeneric")
        Lock()
        ' At most 60 write bytes occupy indices 2 to 61, which keeps them clear of the fixed
        ' fields at 62 and 63.
        If numBytesToWrite < 2 Or numBytesToWrite > 60 Then
            debug("i2cReadGeneric: invalid write length: " & CStr(numBytesToWrite))
            Return Release(PMBusStatus.InvalidLength)
        End If
        If numBytesToRead < 1 Or numBytesToRead > 62 Then
            debug("i2cReadGeneric: invalid read length: " & CStr(numBytesToRead))
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.i2cReadGeneric
        txBuffer(1) = CByte(numBytesToWrite)
        For i As Integer = 0 To numBytesToWrite - 1
            txBuffer(i + 2) = dataWrite(i)
        Next
        txBuffer(62) = lastWriteByte
        txBuffer(63) = CByte(numBytesToRead)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.i2cReadGenericResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            debug("i2cReadGeneric: error received from target device")
            Return Release(PMBusStatus.GeneralFailure)
        End If
        For i As Integer = 0 To numBytesToRead - 1
            dataRead(i) = rxBuffer(i + 2)
        Next
        Return Release(PMBusStatus.Success)
    End Function
    ''' <summary>
    ''' Uses the i2cReadGeneric packet with the write count in byte 1 left at zero, so no write
    ''' bytes go out. address is sent as given in byte 62, with no doubling or read bit added.
    ''' </summary>
    Public Function i2cReadGenericNoRestart(ByVal address As Byte, ByVal numBytesToRead As Integer, ByRef data() As Byte) As PMBusStatus
        Current_Request = New AddressRequest("i2cReadGenericNoRestart", address)
        Lock()
        If address < 1 Or address > 255 Then
            Return Release(PMBusStatus.InvalidAddress)
        End If
        If numBytesToRead < 1 Or numBytesToRead > 62 Then
            debug("i2cReadGenericNoRestart: invalid read length: " & CStr(numBytesToRead))
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.i2cReadGeneric
        txBuffer(62) = address
        txBuffer(63) = CByte(numBytesToRead)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.i2cReadGenericResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            debug("i2cReadGenericNoRestart: error received from target device")
            Return Release(PMBusStatus.GeneralFailure)
        End If
        For i As Integer = 0 To numBytesToRead - 1
            data(i) = rxBuffer(i + 2)
        Next
        Return Release(PMBusStatus.Success)
    End Function
    ''' <summary>
    ''' readMask and writeData go to the adapter unchanged and one byte comes back in rxBuffer(2). A
    ''' success increments numGpioReadWrite.
    ''' </summary>
    Public Function gpioReadWrite(ByVal readMask As Byte, ByVal writeData As Byte, ByRef readData As Byte) As PMBusStatus
        Current_Request = New Request("gpioReadWrite")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.gpioReadWrite
        txBuffer(1) = readMask
        txBuffer(2) = writeData
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.gpioReadWriteResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) <> 0 Then
            debug("gpioReadWrite: error received from target device")
            Return Release(PMBusStatus.GeneralFailure)
        End If
        readData = rxBuffer(2)
        mStats.numGpioReadWrite += 1
        Return Release(PMBusStatus.Success)
    End Function
    ''' <summary>
    ''' A bare command with no parameters; only the response code and status byte are checked.
    ''' </summary>
    Public Function sendEZScale() As PMBusStatus
        Current_Request = New Request("sendEZScale")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.ezScale
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.ezScaleResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            mStats.numSendEZScale += 1
            Return Release(PMBusStatus.Success)
        End If
        debug("sendEZScale: error received from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' Enabling while capture is already on returns True and keeps the open file, ignoring
    ''' filename. If the file cannot be opened, capture stays off and the result is False. Disabling
    ''' while off returns True. The result is set by assigning to the function name.
    ''' </summary>
    Public Function debugCapture(ByVal enabled As Boolean, ByVal filename As String) As Boolean
        If enabled Then
            If mDebugCapture Then
                Return True
            End If
            mDebugCapture = True
            Try
                mDebugFile = New System.IO.StreamWriter(filename)
                mDebugFile.WriteLine("IO Debug:")
                debugCapture = True
            Catch ex As Exception
                If mDebugFile IsNot Nothing Then mDebugFile.Close()
                mDebugCapture = False
                debugCapture = False
            End Try
        Else
            If Not mDebugCapture Then
                Return True
            End If
            mDebugFile.Close()
            mDebugCapture = False
            debugCapture = True
        End If
    End Function
    ''' <summary>
    ''' Reset is bit 6 (0x40) of rxBuffer(3), read as active low: a set bit reports Low and a clear
    ''' bit reports High.
    ''' </summary>
    Public Function getReset(ByRef level As LogicLevel) As PMBusStatus
        Current_Request = New Request("getReset")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.pollPmbusSignalLines
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If (rxBuffer(3) And &H40) <> 0 Then
                level = LogicLevel.Low
            Else
                level = LogicLevel.High
            End If
            Return Release(PMBusStatus.Success)
        End If
        Return Release(PMBusStatus.DriverError)
    End Function
    ''' <summary>
    ''' Sends 1 for High and 0 otherwise; getReset reads the level back from the poll reply.
    ''' </summary>
    Public Function setReset(ByVal level As LogicLevel) As PMBusStatus
        Current_Request = New Request("setReset")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.setReset
        If level = LogicLevel.High Then
            txBuffer(1) = 1
        Else
            txBuffer(1) = 0
        End If
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.setResetResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("setReset: error received from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' All three values share one packet; alertValue defaults to Ohm22k when omitted.
    ''' </summary>
    Public Function setPullUps(ByVal sdaValue As ResistorValue, ByVal sclValue As ResistorValue, _
                            Optional ByVal alertValue As ResistorValue = ResistorValue.Ohm22k) As PMBusStatus
        Current_Request = New Request("setPullUps")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.setPullUps
        txBuffer(1) = CByte(sdaValue)
        txBuffer(2) = CByte(sclValue)
        txBuffer(3) = CByte(alertValue)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.setPullUpsResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("setPullUps: error received from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' Maps statuses to display text; DriverError and GeneralFailure share one string, and statuses
    ''' not listed fall back to their enum name in upper case.
    ''' </summary>
    Public Shared Function codeToString(ByVal pmbus_status As PMBusStatus) As String
        Select Case pmbus_status
            Case PMBusStatus.Success
                Return "ACK"
            Case PMBusStatus.InvalidResponse
                Return "NACK"
            Case PMBusStatus.Skipped
                Return "SKIPPED, DEPENDENCY NOT MET"
            Case PMBusStatus.InvalidLength
                Return "BAD DATA LENGTH"
            Case PMBusStatus.AdapterDetached
                Return "SAA DETACHED"
            Case PMBusStatus.DriverError, PMBusStatus.GeneralFailure
                Return "USB/SAA ERROR"
            Case PMBusStatus.InvalidAddress
                Return "BAD SMBUS ADDRESS"
            Case PMBusStatus.SimulatedError
                Return "SIMULATED ERROR"
            Case PMBusStatus.BadEncoding
                Return "DECODE ERROR"
            Case PMBusStatus.WriteReadBackMismatch
                Return "WRITE VERIFICATION READ BACK MISMATCH"
            Case PMBusStatus.WriteReadBackNACKed
                Return "WRITE VERIFICATION READ BACK FAILED"
            Case Else
                Return pmbus_status.ToString.ToUpper
        End Select
        Return Nothing
    End Function

    ' 0x7F
    Public Function runTestProgram() As PMBusStatus
        Current_Request = New Request("runTestProgram")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.runTestProgram
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.runTestProgramResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("runTestProgram: received error from adapter")
        Return Release(PMBusStatus.GeneralFailure)
    End Function

#End Region

#Region "more model-specific methods and members"
    Private _Version As System.Version = Nothing
    ''' <summary>
    ''' Loaded on first read and kept afterwards. If getVersion fails it returns Nothing, so the
    ''' field stays empty and the next read asks the adapter again.
    ''' </summary>
    Public ReadOnly Property Version() As System.Version
        Get
            If _Version Is Nothing Then
                _Version = getVersion()
            End If
            Return _Version
        End Get
    End Property

#End Region

#Region "commands used at low-level"
#Region "version and bus speed (400KHz vs 100KHz)"
    ''' <summary>
    ''' Builds the version from rxBuffer(1), (2) and (3) as major, minor and build; for example
    ''' bytes 1, 2, 3 give 1.2.3. Failures return Nothing after Release has warned.
    ''' </summary>
    Public Function getVersion() As System.Version
        Current_Request = New Request("adapter")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.version
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Release(status)
            Return Nothing
        End If
        If rxBuffer(0) <> UsbCommand.versionResponse Then
            Release(PMBusStatus.DriverError)
            Return Nothing
        End If
        Release()
        Return New System.Version(rxBuffer(1), rxBuffer(2), rxBuffer(3))
    End Function
    ''' <summary>
    ''' Returns the cached speed without asking the adapter.
    ''' </summary>
    Public Function getBusSpeed() As BusSpeed
        Return mBusSpeed
    End Function
    ''' <summary>
    ''' The cache is updated once the response code matches; the status byte is not examined.
    ''' </summary>
    Public Function setBusSpeed(ByVal speed As BusSpeed) As PMBusStatus
        Current_Request = New Request("setBusSpeed")
        Lock()
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.setBusSpeed
        If speed = BusSpeed.Speed100KHz Then
            txBuffer(1) = 0
        Else
            txBuffer(1) = 1
        End If
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.setBusSpeedResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        mBusSpeed = speed
        Return Release(PMBusStatus.Success)
    End Function

#End Region

#Region "statistics"
    ''' <summary>
    ''' Zeroes every counter in mStats; the constructor calls it so each new instance starts from
    ''' zero.
    ''' </summary>
    Public Sub clearStatistics()
        mStats.numReceiveByte = 0
        mStats.numReadByte = 0
        mStats.numReadWord = 0
        mStats.numReadBlock = 0
        mStats.numSendByte = 0
        mStats.numWriteByte = 0
        mStats.numWriteWord = 0
        mStats.numWriteBlock = 0
        mStats.numProcessCall = 0
        mStats.numBlockWriteBlockReadProcessCall = 0
        mStats.numGroupCommand = 0
        mStats.numI2cWrite = 0
        mStats.numI2cRead = 0
        mStats.numGpioReadWrite = 0
        mStats.numSendEZScale = 0
        mStats.numI2cReadAddrErrors = 0
        mStats.numI2cReadStartErrors = 0
        mStats.numI2cReadWriteByte1Errors = 0
        mStats.numI2cReadRestartErrors = 0
        mStats.numI2cReadWriteByte2Errors = 0
        mStats.numI2cReadReadByteErrors = 0
        mStats.numI2cReadStopErrors = 0
        mStats.numI2cBusBusyErrors = 0
    End Sub
    ''' <summary>
    ''' StatsBlock is a Structure, so the assignment copies it and later requests do not change the
    ''' caller's copy.
    ''' </summary>
    Public Sub getStatistics(ByRef s As StatsBlock)
        s = mStats
    End Sub
    ''' <summary>
    ''' Success counters for each request kind, plus i2cRead failure counters keyed by the adapter's
    ''' status codes 2 to 9.
    ''' </summary>
    Public Structure StatsBlock
        Public numReceiveByte As Integer
        Public numReadByte As Integer
        Public numReadWord As Integer
        Public numReadBlock As Integer
        Public numSendByte As Integer
        Public numWriteByte As Integer
        Public numWriteWord As Integer
        Public numWriteBlock As Integer
        Public numProcessCall As Integer
        Public numBlockWriteBlockReadProcessCall As Integer
        Public numGroupCommand As Integer

        Public numI2cWrite As Integer
        Public numI2cRead As Integer

        Public numGpioReadWrite As Integer
        Public numSendEZScale As Integer

        Public numI2cReadAddrErrors As Integer
        Public numI2cReadStartErrors As Integer
        Public numI2cReadWriteByte1Errors As Integer
        Public numI2cReadRestartErrors As Integer
        Public numI2cReadWriteByte2Errors As Integer
        Public numI2cReadReadByteErrors As Integer
        Public numI2cReadStopErrors As Integer
        Public numI2cBusBusyErrors As Integer
    End Structure
#End Region

#Region "EEPROM"
    ''' <summary>
    ''' The address covers 0 to 8191 and one write moves at most 32 bytes that must not run past
    ''' 8191.
    ''' </summary>
    Public Function writeEeprom(ByVal address As Integer, ByVal numBytes As Integer, ByVal data() As Byte) As PMBusStatus
        Current_Request = New Request("writeEeprom")
        Lock()
        If address < 0 Or address >= 8192 Then
            debug("writeEeprom: invalid address: " & CStr(address))
            Return Release(PMBusStatus.InvalidAddress)
        End If
        If numBytes < 1 Or numBytes > 32 Then
            debug("writeEeprom: invalid numBytes " & CStr(numBytes))
            Return Release(PMBusStatus.InvalidLength)
        End If
        ' Example: address 8180 leaves 12 bytes, so numBytes 20 is refused while 12 passes.
        If numBytes > 8192 - address Then
            debug("writeEeprom: invalid length")
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.eepromBlockWrite
        ' The address goes high byte first: 4660 (0x1234) is sent as 0x12 then 0x34.
        txBuffer(1) = CByte((address >> 8) And &HFF)
        txBuffer(2) = CByte(address And &HFF)
        txBuffer(3) = CByte(numBytes)
        For i As Integer = 0 To numBytes - 1
            txBuffer(i + 4) = data(i)
        Next
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.eepromBlockWriteResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("writeEeprom: error received from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function
    ''' <summary>
    ''' Same address and length rules as writeEeprom; reply data starts at rxBuffer(2).
    ''' </summary>
    Public Function readEeprom(ByVal address As Integer, ByVal numBytes As Integer, ByRef data() As Byte) As PMBusStatus
        Current_Request = New Request("readEeprom")
        Lock()
        If address < 0 Or address >= 8192 Then
            debug("readEeprom: invalid address: " & CStr(address))
            Return Release(PMBusStatus.InvalidAddress)
        End If
        If numBytes < 1 Or numBytes > 32 Then
            debug("readEeprom: invalid numBytes: " & CStr(numBytes))
            Return Release(PMBusStatus.InvalidLength)
        End If
        If numBytes > 8192 - address Then
            debug("readEeprom: invalid numBytes")
            Return Release(PMBusStatus.InvalidLength)
        End If
        Dim txBuffer(64) As Byte
        txBuffer(0) = UsbCommand.eepromBlockRead
        txBuffer(1) = CByte((address >> 8) And &HFF)
        txBuffer(2) = CByte(address And &HFF)
        txBuffer(3) = CByte(numBytes)
        Dim status As PMBusStatus = sendAndReceive(txBuffer)
        If status <> PMBusStatus.Success Then
            Return Release(status)
        End If
        If rxBuffer(0) <> UsbCommand.eepromBlockReadResponse Then
            Return Release(PMBusStatus.DriverError)
        End If
        ' data is filled before the status byte is checked, so it is overwritten even when
        ' GeneralFailure is returned.
        For i As Integer = 0 To numBytes - 1
            data(i) = rxBuffer(i + 2)
        Next
        If rxBuffer(1) = 0 Then
            Return Release(PMBusStatus.Success)
        End If
        debug("readEeprom: error received from target device")
        Return Release(PMBusStatus.GeneralFailure)
    End Function

#End Region
#End Region

#Region "class overrides and overloads"
    ''' <summary>
    ''' Number and path are concatenated with no separator, e.g. adapter 1 shows as "SAA  # [ 1"
    ''' followed directly by the path and " ]".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "SAA  # [ " + Number.ToString() + usbPathname + " ]"
    End Function

#End Region

#Region "add-ons"
    ''' <summary>
    ''' Resets indices 0 to 5, so the next read or write of each of those lines raises its update
    ''' event.
    ''' </summary>
    Private Sub Clear_Signal_Cache()
        Dim i As Integer
        For i = 0 To 5
            mOldSignalLines(i) = Nothing
        Next i
    End Sub


#End Region

#Region " Communicate with the Usb Hid Device "

    ''' <summary>
    ''' Looks up the old device path. With exactly one match it swaps in the new HID object and
    ''' sends the cached bus speed and PEC setting again. It then clears the signal cache so the
    ''' next poll reports fresh levels. No match returns False and more than one throws.
    ''' </summary>
    Friend Function Recreate() As Boolean
        Dim list As ArrayList = UsbHid.FindHids(usbPathname)
        If list.Count = 1 Then
            mUsbHid = list(0)
            setBusSpeed(mBusSpeed)
            setPecEnabled(mPecEnabled)
            Clear_Signal_Cache()
            Return True
        ElseIf list.Count = 0 Then
            Return False
        Else
            Throw New System.Exception("expected 0 or 1 USB-HID adapters to be found under the old pathname " + usbPathname + ", but found " + list.Count.ToString + " instead")
        End If
    End Function

    ''' <summary>
    ''' Shared by every instance, so only the shared mutex keeps one adapter's reply from
    ''' overwriting another's. Callers read it after sendAndReceive and before Release. Dim with 64
    ''' gives 65 bytes, indices 0 to 64.
    ''' </summary>
    Friend Shared rxBuffer(64) As Byte

    ''' <summary>
    ''' Takes no lock itself; callers must already hold the mutex. The length passed is always 64,
    ''' whatever the size of inBuf.
    ''' </summary>
    Private Function sendAndReceive(ByVal inBuf() As Byte) As PMBusStatus
        If Not isAttached Then
            Return PMBusStatus.AdapterDetached
        End If

        mRetries = 0

        ' Clears indices 0 to 63 so bytes from an earlier reply cannot pass as part of this one.
        For idx As Integer = 0 To 63
            rxBuffer(idx) = 0
        Next

        Dim result As Boolean = False
        debug_buffer("out: ", inBuf)
        ' A False result becomes DriverError; the reply is logged only when the exchange succeeds.
        result = mUsbHid.ExchangeInputAndOutputReports(inBuf, 64, rxBuffer, 0)

        If result Then
            debug_buffer("in: ", rxBuffer)
            Return PMBusStatus.Success
        End If

        Return PMBusStatus.DriverError

    End Function
    ''' <summary>
    ''' Writes only while capture is on.
    ''' </summary>
    Private Sub debug(ByVal str As String)
        If mDebugCapture Then mDebugFile.WriteLine(str)
    End Sub
    ''' <summary>
    ''' Each byte is written as two hex digits followed by a hyphen, e.g. 0x06 and 0x80 appear as
    ''' "06-80-" after the label.
    ''' </summary>
    Private Sub debug_buffer(ByVal descr As String, ByVal buffer() As Byte)
        If Not mDebugCapture Then Return
        Dim str As New StringBuilder
        str.Append(descr)
        Dim b As Byte
        For Each b In buffer
            str.Append(b.ToString("X2") + "-")
        Next
        debug(str.ToString)
    End Sub
#End Region


#Region " Mutex-Key for Near-Queued Control-Transfers "

    ''' <summary>
    ''' One mutex for all instances, so requests are serialized across every adapter, as the shared
    ''' rxBuffer needs. A Threading.Mutex can be re-entered by the thread that owns it.
    ''' </summary>
    Private Shared Mutex As New Threading.Mutex

    ''' <summary>
    ''' Blocks until the mutex is free; every request path that calls it must leave through Release.
    ''' </summary>
    Private Sub Lock()
        Mutex.WaitOne()
    End Sub
    ''' <summary>
    ''' A release by a thread that does not own the mutex throws; the error is turned into a Warning
    ''' event.
    ''' </summary>
    Private Sub Release()
        Try
            Mutex.ReleaseMutex()
        Catch ex As Exception
            OnWarning(WarningType.Request, "Mutex release error")
        End Try
    End Sub
    ''' <summary>
    ''' Frees the mutex before warning or throwing, so a handler or catch block can start a new
    ''' request without deadlocking. Every non-success status, NACK included, raises Warning.
    ''' </summary>
    Private Function Release(ByVal status As PMBusStatus) As PMBusStatus
        Release()
        If status <> PMBusStatus.Success Then
            Dim message As String = Me.Current_Request.ToString & " error: " & status.ToString
            OnWarning(WarningType.Request, message)
            If Exceptions_On_Error Then
                Throw New RequestException(status, Me.Current_Request.Name, message)
            End If
        End If
        Return status
    End Function
    ''' <summary>
    ''' Carries the failing status and request name; Message returns the text built by Release.
    ''' </summary>
    Public Class RequestException
        Inherits System.Exception
        Public Status As PMBusStatus
        Public Request As String
        Private _Message As String
        Public Overrides ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property
        Public Sub New(ByVal status As PMBusStatus, ByVal request As String, ByVal message As String)
            Me.Status = status
            Me.Request = request
            Me._Message = message
        End Sub
    End Class


#End Region


#Region " usb action events "
    ''' <summary>
    ''' Warning_Type is USB or Request; Release always uses Request.
    ''' </summary>
    Public Class WarningEventArgs ' Contains Hid Data               
        Public Message As String
        Public Warning_Type As WarningType
    End Class
    ''' <summary>
    ''' Base for the detach and reattach arguments; Transport identifies which adapter the event
    ''' concerns.
    ''' </summary>
    Public MustInherit Class USBEventEventArgs
        Public Transport As PMBusTransport
    End Class
    Public Class USBDetachedEventArgs
        Inherits USBEventEventArgs
        Public Sub New(ByVal transport As PMBusTransport)
            Me.Transport = transport
        End Sub
    End Class
    Public Class USBReattachedEventArgs
        Inherits USBEventEventArgs
        Public Sub New(ByVal transport As PMBusTransport)
            Me.Transport = transport
        End Sub
    End Class
#End Region


    ''' <summary>
    ''' Writes all 65 bytes of the shared buffer as hyphen-separated hex to the trace output.
    ''' </summary>
    Protected Sub Trace_RxBuffer()
        System.Diagnostics.Trace.WriteLine("rxBuffer: " & BitConverter.ToString(rxBuffer))
    End Sub

#Region "supporting classes"
    ''' <summary>
    ''' stores label and optional address/command_code for error descriptions/debugging information
    ''' </summary>
    Private Class Request
        Public Name As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal request_name As String)
            Name = request_name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
    ''' <summary>
    ''' ToString adds the address in decimal with a d suffix, e.g. "receiveByte(address=64d)".
    ''' </summary>
    Private Class AddressRequest
        Inherits Request

        Public Address As Byte

        Public Sub New()
        End Sub
        Public Sub New(ByVal request_name As String, ByVal addr As Byte)
            Name = request_name
            Address = addr
        End Sub
        Public Overrides Function ToString() As String
            Return Name & "(address=" & Address.ToString & "d)"
        End Function
    End Class
    ''' <summary>
    ''' The command code is shown in hex, e.g. "readWord(address=64d, command=0x8B)".
    ''' </summary>
    Private Class CommandRequest
        Inherits AddressRequest
        Public Code As Byte
        Public Sub New(ByVal request_name As String, ByVal addr As Byte, ByVal command_code As Byte)
            Name = request_name
            Address = addr
            Code = command_code
        End Sub
        Public Overrides Function ToString() As String
            Return Name & "(address=" & Address.ToString & "d, command=0x" & Code.ToString("X2") & ")"
        End Function
    End Class
#End Region


    ''' <summary>
    ''' Closes any open debug capture and disposes the shared message filter; disposedValue makes
    ''' later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            debugCapture(False, Nothing)
            mUSBMessageFilter.Dispose()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Dispose(Boolean) already does all the cleanup, so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "convenience static helper methods"
    ''' <summary>
    ''' True maps to High and False to Low.
    ''' </summary>
    Private Shared Function Logic_Level(ByVal bool_level As Boolean) As LogicLevel
        If bool_level Then Return LogicLevel.High
        Return LogicLevel.Low
    End Function
    ''' <summary>
    ''' Accepts 7-bit addresses 1 to 0x7F; 0 and values above 0x7F return InvalidAddress and end the
    ''' request before anything is sent.
    ''' </summary>
    Private Function validateAddress(ByVal devAddr As Byte) As PMBusStatus
        If devAddr < 1 Or devAddr > &H7F Then
            Return PMBusStatus.InvalidAddress
        End If
    End Function
#End Region


#Region "nested supporting types"
    ''' <summary>
    ''' Kinds of warning raised through OnWarning.
    ''' </summary>
    Public Enum WarningType
        USB
        Request
    End Enum
    ''' <summary>
    ''' Names the five control lines, CONTROL_1 to CONTROL_5.
    ''' </summary>
    Public Enum ControlLine
        CONTROL_1
        CONTROL_2
        CONTROL_3
        CONTROL_4
        CONTROL_5
    End Enum
    ''' <summary>
    ''' Value holds the new level; Is_Low and Is_High compare it against LogicLevel.
    ''' </summary>
    Public Class SignalLineUpdatedEventArgs
        Public Value As LogicLevel
        Public Transport As PMBusTransport
        Public ReadOnly Property Is_Low() As Boolean
            Get
                Return (Value = LogicLevel.Low)
            End Get
        End Property
        Public ReadOnly Property Is_High() As Boolean
            Get
                Return (Value = LogicLevel.High)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Line is one-based, 1 to 5, matching the control_line_number used by setControl.
    ''' </summary>
    Public Class ControlLineUpdatedEventArgs
        Inherits SignalLineUpdatedEventArgs
        Public Line As Integer
    End Class
    ''' <summary>
    ''' Carries only the inherited level and transport, because SMBALERT is a single line.
    ''' </summary>
    Public Class SMBusAlertLineUpdatedEventArgs
        Inherits SignalLineUpdatedEventArgs
    End Class
#End Region

End Class
