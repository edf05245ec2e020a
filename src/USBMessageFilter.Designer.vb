Partial Class USBMessageFilter
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New DisposeDelegate(AddressOf Dispose), New Object() {disposing})
        Else
            Unregister()

            If (disposing) Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End If
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'USBMessageFilter
        '
        Me.components = New System.ComponentModel.Container()
        Me.Text = "EventHandler"

    End Sub

End Class
