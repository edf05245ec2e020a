Imports System.Threading
Imports Xunit

<Collection("Adapters")> _
Public Class HotPlugTests

    <Fact> Public Sub Unplug_detaches_the_adapter_and_replug_recreates_it_with_its_settings()
        Dim first As PMBusTransport = PMBusTransport.Transports(0)
        Dim second As PMBusTransport = PMBusTransport.Transports(1)
        Dim hi, lo As Byte
        Assert.Equal(PMBusStatus.Success, first.setBusSpeed(PMBusTransport.BusSpeed.Speed400KHz))
        Assert.Equal(PMBusStatus.Success, first.setPecEnabled(True))

        Dim detached As New List(Of String)
        Dim reattached As New List(Of String)
        Dim gone As New ManualResetEvent(False)
        Dim back As New ManualResetEvent(False)
        Dim onDetached As PMBusTransport.USBDetachedEventHandler = _
            Sub(e)
                detached.Add(e.Transport.Number & " " & e.Transport.isAttached & " " & e.Transport.readWord(&H40, 1, hi, lo).ToString)
                gone.Set()
            End Sub
        Dim onReattached As PMBusTransport.USBReattachedEventHandler = _
            Sub(e)
                reattached.Add(e.Transport.Number & " " & e.Transport.isAttached)
                back.Set()
            End Sub
        AddHandler PMBusTransport.USBDetached, onDetached
        AddHandler PMBusTransport.USBReattached, onReattached
        Try
            stub_plug(1, 0)
            Assert.True(gone.WaitOne(10000), "no USBDetached")
            Assert.Equal({"1 False AdapterDetached"}, detached.ToArray)
            Assert.False(first.isAttached)
            Assert.Equal(PMBusStatus.AdapterDetached, first.readWord(&H40, 1, hi, lo))
            Assert.Equal(PMBusStatus.Success, second.readWord(&H40, 1, hi, lo))
            Assert.Equal(0, stub_bus_speed(1))

            stub_plug(1, 1)
            Assert.True(back.WaitOne(10000), "no USBReattached")
            Assert.Equal({"1 True"}, reattached.ToArray)
            Assert.Equal({1, 1}, {stub_bus_speed(1), stub_pec(1)})
            Assert.Equal(PMBusStatus.Success, first.writeWord(&H40, 1, &HAB, &HCD))
            Assert.Equal(PMBusStatus.Success, first.readWord(&H40, 1, hi, lo))
            Assert.Equal({&HAB, &HCD}, {hi, lo})
        Finally
            RemoveHandler PMBusTransport.USBDetached, onDetached
            RemoveHandler PMBusTransport.USBReattached, onReattached
            stub_plug(1, 1)
            first.setBusSpeed(PMBusTransport.BusSpeed.Speed100KHz)
            first.setPecEnabled(False)
        End Try
    End Sub

End Class
