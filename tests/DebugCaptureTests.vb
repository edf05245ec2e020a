Imports Xunit

<Collection("Adapters")> _
Public Class DebugCaptureTests

    <Fact> Public Sub Capture_writes_each_requests_report_and_reply_to_the_file()
        Dim saa As PMBusTransport = PMBusTransport.Transports(1)
        Dim file As String = IO.Path.GetTempFileName()
        Dim hi, lo As Byte
        Try
            saa.writeWord(&H40, &H22, &HC3, &H3C)
            Assert.True(saa.debugCapture(True, file))
            saa.readWord(&H40, &H22, hi, lo)
            Assert.True(saa.debugCapture(False, file))
            Dim lines() As String = IO.File.ReadAllLines(file)
            Assert.Equal("IO Debug:", lines(0))
            Assert.StartsWith("out: 06-80-22-81-00-", lines(1))
            Assert.StartsWith("in: 86-00-3C-C3-00-", lines(2))
            Assert.Equal(3, lines.Length)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
