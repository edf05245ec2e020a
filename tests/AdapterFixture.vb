Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Discovers the stand-in's adapters once, on a thread that then pumps messages, since the
''' notification window is made on the thread that first touches PMBusTransport. Every test
''' shares these adapters, one test at a time. At the end Undiscover disposes the window on that
''' same thread, before the process ends.
''' </summary>
Public Class AdapterFixture
    Implements IDisposable

    Private messageLoopContext As SynchronizationContext

    Public Sub New()
        Dim ready As New ManualResetEvent(False)
        Dim messageLoop As New Thread(Sub()
                                          PMBusTransport.Discover()
                                          messageLoopContext = New WindowsFormsSynchronizationContext()
                                          ready.Set()
                                          Application.Run()
                                      End Sub)
        messageLoop.IsBackground = True
        messageLoop.Start()
        ready.WaitOne()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        messageLoopContext.Send(Sub(state) PMBusTransport.Undiscover(), Nothing)
    End Sub
End Class

<CollectionDefinition("Adapters")> _
Public Class AdaptersCollection
    Implements ICollectionFixture(Of AdapterFixture)
End Class
