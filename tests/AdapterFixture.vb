Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Discovers the stand-in's adapters once, on a thread that then pumps messages, since the
''' notification window is made on the thread that first touches PMBusTransport. Every test
''' shares these adapters, one test at a time.
''' </summary>
Public Class AdapterFixture
    Public Sub New()
        Dim ready As New ManualResetEvent(False)
        Dim messageLoop As New Thread(Sub()
                                          PMBusTransport.Discover()
                                          ready.Set()
                                          Application.Run()
                                      End Sub)
        messageLoop.IsBackground = True
        messageLoop.Start()
        ready.WaitOne()
    End Sub
End Class

<CollectionDefinition("Adapters")> _
Public Class AdaptersCollection
    Implements ICollectionFixture(Of AdapterFixture)
End Class
