Imports Xunit

<Collection("Adapters")> _
Public Class DiscoveryTests

    <Fact> Public Sub Discover_finds_the_two_SAA_adapters_only_numbered_from_1()
        Assert.Equal(2, PMBusTransport.Num_Adapters)
        Dim first As PMBusTransport = PMBusTransport.Transports(0)
        Dim second As PMBusTransport = PMBusTransport.Transports(1)
        Assert.Same(first, PMBusTransport.Transport)
        Assert.Equal({1, 2}, {first.Number, second.Number})
        Assert.Contains("vid_0451&pid_5f00", first.usbPathname)
        Assert.Contains("vid_0451&pid_5f00", second.usbPathname)
        Assert.NotEqual(first.usbPathname, second.usbPathname)
        Assert.True(first.isAttached)
        Assert.Equal("SAA  # [ 2" & second.usbPathname & " ]", second.ToString())
    End Sub

    <Fact> Public Sub Version_reads_major_minor_and_build_from_the_adapter()
        Assert.Equal(New Version(2, 3, 1), PMBusTransport.Transports(1).getVersion())
        Assert.Equal(New Version(2, 3, 1), PMBusTransport.Transport.Version)
    End Sub

End Class
