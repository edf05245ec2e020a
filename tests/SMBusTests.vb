Imports Xunit

''' <summary>
''' SMBus transfers, process calls, group commands and PEC, on adapter 2 with the stand-in's
''' target at &amp;H40.
''' </summary>
<Collection("Adapters")> _
Public Class SMBusTests
    Private ReadOnly saa As PMBusTransport = PMBusTransport.Transports(1)
    ''' <summary>
    ''' ByRef outputs; xUnit builds a new instance per test, so values never carry over between
    ''' tests.
    ''' </summary>
    Private hi, lo, b As Byte

    <Fact> Public Sub Byte_and_word_reads_return_what_the_writes_left()
        Assert.Equal(PMBusStatus.Success, saa.writeByte(&H40, &H10, &H5A))
        Assert.Equal(PMBusStatus.Success, saa.readByte(&H40, &H10, b))
        Assert.Equal(&H5A, b)
        Assert.Equal(PMBusStatus.Success, saa.writeByte(&H40, &H11, &HA5))
        ' sendByte selects command &H10, so receiveByte returns its &H5A rather than the &HA5 just
        ' written to &H11.
        Assert.Equal(PMBusStatus.Success, saa.sendByte(&H40, &H10))
        Assert.Equal(PMBusStatus.Success, saa.receiveByte(&H40, b))
        Assert.Equal(&H5A, b)
        ' The high byte comes first in both calls: &H12 and &H34 read back as hi and lo.
        Assert.Equal(PMBusStatus.Success, saa.writeWord(&H40, &H12, &H12, &H34))
        Assert.Equal(PMBusStatus.Success, saa.readWord(&H40, &H12, hi, lo))
        Assert.Equal({&H12, &H34}, {hi, lo})
    End Sub

    <Fact> Public Sub Block_writes_are_read_back_whole_and_in_two_48_byte_segments()
        ' data holds 1 to 194.
        Dim data(193) As Byte
        For i As Integer = 0 To 193
            data(i) = CByte(i + 1)
        Next
        Dim len As Integer
        Dim block(31) As Byte
        Assert.Equal(PMBusStatus.Success, saa.writeBlock(&H40, &H13, 32, data))
        ' Only the 32 bytes written come back, so len is 32 and block equals data(0) to data(31).
        Assert.Equal(PMBusStatus.Success, saa.readBlock(&H40, &H13, len, block))
        Assert.Equal(32, len)
        Assert.Equal(data.Take(32), block)

        REM The 96-byte read takes command 2, where the segmented writes go here.
        Dim block96(95) As Byte
        Assert.Equal(PMBusStatus.Success, saa.writeBlock(&H40, 2, 194, data))
        ' With True the read fills all 96 bytes, expected as 1 to 96 from the 194-byte write.
        Assert.Equal(PMBusStatus.Success, saa.readBlock(&H40, 2, len, block96, True))
        Assert.Equal(data.Take(96), block96)

        REM blockWorkaround sends two segments: 48 bytes, then 50 from offset 48.
        Dim other(193) As Byte
        ' Only indexes 0 to 97, the 98 bytes the two segments carry, get 200 down to 103; the rest
        ' stay 0.
        For i As Integer = 0 To 97
            other(i) = CByte(200 - i)
        Next
        Assert.Equal(PMBusStatus.Success, saa.writeBlock(&H40, 2, 192, other, True))
        Assert.Equal(PMBusStatus.Success, saa.readBlock(&H40, 2, len, block96, True))
        ' The first 96 read back are 200 down to 105, so the earlier 1 to 96 were replaced.
        Assert.Equal(other.Take(96), block96)
    End Sub

    <Fact> Public Sub Process_calls_write_then_read_the_reply()
        ' The reply echoes the written pair: &HBE as hi, &HEF as lo.
        Assert.Equal(PMBusStatus.Success, saa.processCall(&H40, &H14, &HBE, &HEF, hi, lo))
        Assert.Equal({&HBE, &HEF}, {hi, lo})

        Dim reply(2) As Byte
        Dim count As Integer
        Assert.Equal(PMBusStatus.Success, saa.blockWriteBlockReadProcessCall(&H40, &H15, 3, New Byte() {7, 8, 9}, count, reply))
        Assert.Equal(3, count)
        Assert.Equal(New Byte() {7, 8, 9}, reply)
    End Sub

    <Fact> Public Sub Group_command_sends_the_callers_buffer()
        REM A report's 64 bytes; the stand-in reads {write address, data count, command, data} until address 0.
        Dim buf(63) As Byte
        ' After the command code come two entries: address &H80 (target &H40 shifted left one)
        ' with command &H16 and data &H11 &H22, then &H80 with command &H17 and &H33; the zeros
        ' left in buf end the list.
        Dim segments() As Byte = {PMBusTransport.UsbCommand.groupCommand, &H80, 2, &H16, &H11, &H22, &H80, 1, &H17, &H33}
        segments.CopyTo(buf, 0)
        Dim stats As PMBusTransport.StatsBlock
        ' Cleared first so numGroupCommand counts just this call.
        saa.clearStatistics()
        Assert.Equal(PMBusStatus.Success, saa.groupCommand(buf))
        saa.getStatistics(stats)
        Assert.Equal(1, stats.numGroupCommand)
        Assert.Equal(PMBusStatus.Success, saa.readWord(&H40, &H16, hi, lo))
        ' The first data byte lands low: &H11 then &H22 reads back as hi &H22, lo &H11.
        Assert.Equal({&H22, &H11}, {hi, lo})
        Assert.Equal(PMBusStatus.Success, saa.readByte(&H40, &H17, b))
        Assert.Equal(&H33, b)
    End Sub

    <Fact> Public Sub PEC_setting_reaches_the_adapter()
        Try
            Assert.Equal(PMBusStatus.Success, saa.setPecEnabled(True))
            Assert.True(saa.pecEnabled())
            ' stub_pec reads the setting adapter 2 now holds.
            Assert.Equal(1, Stand_In.stub_pec(2))
        Finally
            ' Turned off even when an assert fails, so later tests on this shared adapter run
            ' without PEC.
            saa.setPecEnabled(False)
        End Try
        Assert.False(saa.pecEnabled())
        Assert.Equal(0, Stand_In.stub_pec(2))
    End Sub

End Class
