Imports Xunit

''' <summary>
''' Raw I2C on adapter 2, with the stand-in's target at &amp;H40 (8-bit &amp;H80 and &amp;H81).
''' </summary>
<Collection("Adapters")> _
Public Class I2cTests
    Private ReadOnly saa As PMBusTransport = PMBusTransport.Transports(1)

    <Fact> Public Sub I2c_reads_return_what_the_writes_left_and_an_absent_address_is_tallied()
        Dim read(61) As Byte
        Assert.Equal(PMBusStatus.Success, saa.i2cWrite(&H40, &H30, 3, New Byte() {4, 5, 6}))
        Assert.Equal(PMBusStatus.Success, saa.i2cRead(&H40, &H30, 3, read))
        Assert.Equal({4, 5, 6}, read.Take(3).Select(Function(x) CInt(x)))

        Dim stats As PMBusTransport.StatsBlock
        saa.getStatistics(stats)
        Dim addrErrors As Integer = stats.numI2cReadAddrErrors
        Assert.Equal(PMBusStatus.GeneralFailure, saa.i2cRead(&H41, &H30, 3, read))
        saa.getStatistics(stats)
        Assert.Equal(addrErrors + 1, stats.numI2cReadAddrErrors)
    End Sub

    <Fact> Public Sub Generic_reads_return_what_the_generic_write_left()
        Dim read(61) As Byte
        Assert.Equal(PMBusStatus.Success, saa.i2cWriteGeneric(5, New Byte() {&H80, &H31, 7, 8, 9}))
        Assert.Equal(PMBusStatus.Success, saa.i2cReadGeneric(2, New Byte() {&H80, &H31}, &H81, 3, read))
        Assert.Equal({7, 8, 9}, read.Take(3).Select(Function(x) CInt(x)))

        REM Without a restart the read continues from the command last written.
        Array.Clear(read, 0, read.Length)
        Assert.Equal(PMBusStatus.Success, saa.i2cReadGenericNoRestart(&H81, 2, read))
        Assert.Equal({7, 8}, read.Take(2).Select(Function(x) CInt(x)))
        Assert.Equal(PMBusStatus.GeneralFailure, saa.i2cReadGenericNoRestart(&H83, 2, read))
    End Sub

End Class
