Imports CALTERIX.PMBus

''' <summary>
''' Lists the SAA adapters with their versions, then writes a word to the device at &amp;H40 on the
''' first one and reads it back.
''' </summary>
Module Program
    Sub Main()
        Console.WriteLine(PMBusTransport.Discover() & " adapter(s)")
        For Each t As PMBusTransport In PMBusTransport.Transports
            Console.WriteLine(t.ToString() & " version " & t.Version.ToString())
        Next
        If PMBusTransport.Transport IsNot Nothing Then
            Dim hi, lo As Byte
            Dim status As PMBusStatus = PMBusTransport.Transport.writeWord(&H40, &H21, &H12, &H34)
            If status = PMBusStatus.Success Then status = PMBusTransport.Transport.readWord(&H40, &H21, hi, lo)
            Console.WriteLine("writeWord/readWord 0x21: " & PMBusTransport.codeToString(status) & " 0x" & hi.ToString("X2") & lo.ToString("X2"))
        End If
        REM Disposes the hidden notification window on this thread, before the program ends.
        PMBusTransport.Undiscover()
    End Sub
End Module
