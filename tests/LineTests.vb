Imports Xunit

''' <summary>
''' The control, SMBALERT#, write-protect and reset lines, on adapter 2.
''' </summary>
<Collection("Adapters")> _
Public Class LineTests
    ''' <summary>
    ''' Index 1 is adapter 2, whose Number appears as 2 in the event strings; every test here drives
    ''' this one shared transport.
    ''' </summary>
    Private ReadOnly saa As PMBusTransport = PMBusTransport.Transports(1)

    <Fact> Public Sub Control_lines_follow_setControl_and_raise_events_on_change_only()
        Dim events As New List(Of String)
        Dim onControl As PMBusTransport.ControlLineUpdatedEventHandler = _
            Sub(e) events.Add(e.Transport.Number & ":" & e.Line & "=" & e.Value.ToString)
        saa.getControl(3)
        AddHandler PMBusTransport.ControlLineUpdated, onControl
        Try
            Assert.Equal(PMBusStatus.Success, saa.setControl(3, LogicLevel.Low))
            Assert.Equal(LogicLevel.Low, saa.getControl(3))
            ' A second Low is no change, so it must add no event.
            Assert.Equal(PMBusStatus.Success, saa.setControl(3, LogicLevel.Low))
            ' The Boolean overload: True reads back as High and adds the second event.
            Assert.Equal(PMBusStatus.Success, saa.setControl(3, True))
            Assert.Equal(LogicLevel.High, saa.getControl(3))
            Assert.Equal({"2:3=Low", "2:3=High"}, events.ToArray)
        Finally
            ' The event is Shared, so the handler is removed even when an assert fails, or it
            ' would keep collecting from other tests.
            RemoveHandler PMBusTransport.ControlLineUpdated, onControl
        End Try
    End Sub

    <Fact> Public Sub SMBALERT_idles_high_and_raises_its_event_on_the_first_reading_only()
        Dim alerts As New List(Of PMBusTransport.SMBusAlertLineUpdatedEventArgs)
        Dim onAlert As PMBusTransport.SMBusAlertLineUpdatedEventHandler = Sub(e) alerts.Add(e)
        AddHandler PMBusTransport.SMBusAlertLineUpdated, onAlert
        Try
            ' The handler is attached before this first reading, which counts as a change; the
            ' second reading at the same level raises nothing.
            Assert.Equal(LogicLevel.High, saa.getSMBusAlert())
            Assert.Equal(LogicLevel.High, saa.getSMBusAlert())
        Finally
            RemoveHandler PMBusTransport.SMBusAlertLineUpdated, onAlert
        End Try
        REM Only the first reading is a change.
        Dim alert As PMBusTransport.SMBusAlertLineUpdatedEventArgs = Assert.Single(alerts)
        ' The event carries the transport instance itself.
        Assert.Same(saa, alert.Transport)
        Assert.Equal(LogicLevel.High, alert.Value)
    End Sub

    <Fact> Public Sub Write_protect_reads_back_what_was_set()
        Dim level As LogicLevel
        Assert.Equal(PMBusStatus.Success, saa.setWriteProtect(LogicLevel.High))
        Assert.Equal(PMBusStatus.Success, saa.getWriteProtect(level))
        Assert.Equal(LogicLevel.High, level)
        Assert.Equal(PMBusStatus.Success, saa.setWriteProtect(LogicLevel.Low))
        Assert.Equal(PMBusStatus.Success, saa.getWriteProtect(level))
        Assert.Equal(LogicLevel.Low, level)
    End Sub

    <Fact> Public Sub Reset_reads_back_what_was_set()
        Dim level As LogicLevel
        ' Each test sets both levels, so a read-back that passes by chance on one level would fail
        ' on the other.
        Assert.Equal(PMBusStatus.Success, saa.setReset(LogicLevel.Low))
        Assert.Equal(PMBusStatus.Success, saa.getReset(level))
        Assert.Equal(LogicLevel.Low, level)
        Assert.Equal(PMBusStatus.Success, saa.setReset(LogicLevel.High))
        Assert.Equal(PMBusStatus.Success, saa.getReset(level))
        Assert.Equal(LogicLevel.High, level)
    End Sub

End Class
