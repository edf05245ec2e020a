Imports Xunit

''' <summary>
''' How requests fail: address and length checks, a NACK with its Warning, and exceptions.
''' </summary>
<Collection("Adapters")> _
Public Class ErrorTests
    Private ReadOnly saa As PMBusTransport = PMBusTransport.Transports(1)
    Private hi, lo As Byte

    Private Function Warnings(ByVal request As Action) As List(Of String)
        Dim messages As New List(Of String)
        Dim onWarning As PMBusTransport.WarningEventHandler = _
            Sub(e) messages.Add(e.Warning_Type.ToString & ": " & e.Message)
        AddHandler PMBusTransport.Warning, onWarning
        Try
            request()
        Finally
            RemoveHandler PMBusTransport.Warning, onWarning
        End Try
        Return messages
    End Function

    <Fact> Public Sub Addresses_outside_1_to_7F_are_refused()
        Dim b As Byte
        Assert.Equal(PMBusStatus.InvalidAddress, saa.readByte(0, 1, b))
        Assert.Equal(PMBusStatus.InvalidAddress, saa.writeWord(&H80, 1, 0, 0))
        Assert.Equal(PMBusStatus.InvalidAddress, saa.i2cReadGenericNoRestart(0, 1, New Byte(0) {}))
    End Sub

    <Fact> Public Sub Lengths_outside_each_requests_range_are_refused()
        Dim data(193) As Byte
        Dim len As Integer
        Assert.Equal(PMBusStatus.InvalidLength, saa.writeBlock(&H40, 1, 0, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.writeBlock(&H40, 1, 33, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.writeBlock(&H40, 1, 96, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.blockWriteBlockReadProcessCall(&H40, 1, 32, data, len, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.i2cWrite(&H40, 1, 61, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.i2cRead(&H40, 1, 0, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.i2cWriteGeneric(1, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.i2cReadGeneric(61, data, &H81, 1, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.i2cReadGeneric(2, data, &H81, 63, data))

        REM A block longer than SMBus allows, left by a segmented write, is refused when read.
        Assert.Equal(PMBusStatus.Success, saa.writeBlock(&H40, &H21, 194, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.readBlock(&H40, &H21, len, data))
    End Sub

    <Fact> Public Sub A_NACK_returns_InvalidResponse_and_raises_a_Warning_naming_the_request()
        Dim status As PMBusStatus
        Dim messages As List(Of String) = Warnings(Sub() status = saa.readWord(&H41, &H8B, hi, lo))
        Assert.Equal(PMBusStatus.InvalidResponse, status)
        Assert.Equal({"Request: readWord(address=65d, command=0x8B) error: InvalidResponse"}, messages.ToArray)
        messages = Warnings(Sub() status = saa.writeByte(&H41, &H10, &H80))
        Assert.Equal({"Request: writeByte(address=65d, command=0x10) error: InvalidResponse"}, messages.ToArray)
    End Sub

    <Fact> Public Sub An_oversize_group_command_fails_like_every_other_request()
        Dim status As PMBusStatus
        Dim messages As List(Of String) = Warnings(Sub() status = saa.groupCommand(New Byte(64) {}))
        Assert.Equal(PMBusStatus.DriverError, status)
        Assert.Equal({"Request: groupCommand error: DriverError"}, messages.ToArray)
        PMBusTransport.Exceptions_On_Error = True
        Try
            Assert.Equal(PMBusStatus.DriverError, Assert.Throws(Of PMBusTransport.RequestException)(Sub() saa.groupCommand(New Byte(64) {})).Status)
        Finally
            PMBusTransport.Exceptions_On_Error = False
        End Try
    End Sub

    <Fact> Public Sub Exceptions_On_Error_throws_RequestException_and_releases_the_adapter()
        PMBusTransport.Exceptions_On_Error = True
        Try
            Dim ex As PMBusTransport.RequestException = Assert.Throws(Of PMBusTransport.RequestException)(Sub() saa.sendByte(&H41, 1))
            Assert.Equal(PMBusStatus.InvalidResponse, ex.Status)
            Assert.Equal("sendByte", ex.Request)
            Assert.Equal("sendByte(address=65d, command=0x01) error: InvalidResponse", ex.Message)
        Finally
            PMBusTransport.Exceptions_On_Error = False
        End Try
        REM Another thread gets the lock that the failed request held.
        Dim other As New Threading.Thread(Sub() saa.sendByte(&H40, 1))
        other.IsBackground = True
        other.Start()
        Assert.True(other.Join(5000))
    End Sub

    <Fact> Public Sub codeToString_names_each_status()
        Assert.Equal("ACK", PMBusTransport.codeToString(PMBusStatus.Success))
        Assert.Equal("NACK", PMBusTransport.codeToString(PMBusStatus.InvalidResponse))
        Assert.Equal("SAA DETACHED", PMBusTransport.codeToString(PMBusStatus.AdapterDetached))
        Assert.Equal("USB/SAA ERROR", PMBusTransport.codeToString(PMBusStatus.DriverError))
        Assert.Equal("UNSUPPORTEDFEATURE", PMBusTransport.codeToString(PMBusStatus.UnsupportedFeature))
    End Sub

End Class
