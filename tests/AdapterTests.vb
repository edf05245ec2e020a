Imports Xunit

''' <summary>
''' The adapter's own features, on adapter 2: GPIO, EZ scale, pull-ups, its test program, bus
''' speed, statistics and EEPROM.
''' </summary>
<Collection("Adapters")> _
Public Class AdapterTests
    Private ReadOnly saa As PMBusTransport = PMBusTransport.Transports(1)

    <Fact> Public Sub GPIO_drives_the_bits_outside_the_read_mask()
        Dim read As Byte
        Assert.Equal(PMBusStatus.Success, saa.gpioReadWrite(&H0, &H5A, read))
        Assert.Equal(PMBusStatus.Success, saa.gpioReadWrite(&HF0, &HF, read))
        Assert.Equal(&H5F, read)
    End Sub

    <Fact> Public Sub EZ_scale_is_acknowledged()
        Assert.Equal(PMBusStatus.Success, saa.sendEZScale())
    End Sub

    <Fact> Public Sub Test_program_is_acknowledged()
        Assert.Equal(PMBusStatus.Success, saa.runTestProgram())
    End Sub

    <Fact> Public Sub Pull_ups_outside_the_adapters_range_fail()
        Assert.Equal(PMBusStatus.Success, saa.setPullUps(PMBusTransport.ResistorValue.Ohm1k, PMBusTransport.ResistorValue.Ohm668))
        Assert.Equal(PMBusStatus.GeneralFailure, saa.setPullUps(PMBusTransport.ResistorValue.Ohm1k, CType(4, PMBusTransport.ResistorValue)))
    End Sub

    <Fact> Public Sub Bus_speed_reaches_the_adapter()
        Try
            Assert.Equal(PMBusStatus.Success, saa.setBusSpeed(PMBusTransport.BusSpeed.Speed400KHz))
            Assert.Equal(PMBusTransport.BusSpeed.Speed400KHz, saa.getBusSpeed())
            Assert.Equal(1, Stand_In.stub_bus_speed(2))
        Finally
            saa.setBusSpeed(PMBusTransport.BusSpeed.Speed100KHz)
        End Try
        Assert.Equal(0, Stand_In.stub_bus_speed(2))
    End Sub

    <Fact> Public Sub Statistics_count_successful_transfers_until_cleared()
        Dim hi, lo As Byte
        Dim stats As PMBusTransport.StatsBlock
        saa.clearStatistics()
        saa.writeWord(&H40, &H20, 1, 2)
        saa.readWord(&H40, &H20, hi, lo)
        saa.readWord(&H41, &H20, hi, lo)
        saa.sendEZScale()
        saa.getStatistics(stats)
        Assert.Equal({1, 1, 1}, {stats.numWriteWord, stats.numReadWord, stats.numSendEZScale})
        saa.clearStatistics()
        saa.getStatistics(stats)
        Assert.Equal({0, 0}, {stats.numWriteWord, stats.numReadWord})
    End Sub

    <Fact> Public Sub EEPROM_reads_back_up_to_its_last_byte_and_refuses_beyond()
        Dim data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}
        Dim read(31) As Byte
        Assert.Equal(PMBusStatus.Success, saa.writeEeprom(8180, 12, data))
        Assert.Equal(PMBusStatus.Success, saa.readEeprom(8180, 12, read))
        Assert.Equal(data, read.Take(12))
        Assert.Equal(PMBusStatus.InvalidLength, saa.writeEeprom(8180, 13, data))
        Assert.Equal(PMBusStatus.InvalidLength, saa.readEeprom(0, 33, read))
        Assert.Equal(PMBusStatus.InvalidAddress, saa.readEeprom(8192, 1, read))
        Assert.Equal(PMBusStatus.InvalidAddress, saa.writeEeprom(-1, 1, data))
    End Sub

End Class
