Imports System.Runtime.InteropServices

''' <summary>
''' The stand-in's controls: unplug or replug adapter N, and read the settings it holds.
''' </summary>
Friend Module Stand_In
    <DllImport("winstub")> Public Function stub_plug(ByVal adapter As Integer, ByVal present As Integer) As Integer
    End Function
    <DllImport("winstub")> Public Function stub_bus_speed(ByVal adapter As Integer) As Integer
    End Function
    <DllImport("winstub")> Public Function stub_pec(ByVal adapter As Integer) As Integer
    End Function
End Module
