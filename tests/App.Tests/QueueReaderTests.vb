Imports System.Messaging
Imports System.Windows.Forms
Imports QueueReaderDEMO

Public Class QueueReaderTests

    <Fact>
    Public Sub Form1ListsQueuedMessagesInOrderAndTakesThem()
        Environment.SetEnvironmentVariable("SERVICETOOLKIT_QUEUES", IO.Path.Combine(IO.Path.GetTempPath(), "QueueReaderTest" & Guid.NewGuid().ToString("N")))
        Dim queue As MessageQueue = MessageQueue.Create(".\PRIVATE$\FilesChanged")
        queue.Send(New System.Messaging.Message() With {.Label = "File Created", .Body = "Created: /tmp/a.txt"})
        queue.Send(New System.Messaging.Message() With {.Label = "File Deleted", .Body = "Deleted: /tmp/a.txt"})

        Dim form As New Form1()
        form.Show()
        Dim list As ListBox = form.Controls.OfType(Of ListBox)().Single()
        Assert.Equal(New String() {"File Created: Created: /tmp/a.txt", "File Deleted: Deleted: /tmp/a.txt"}, list.Items.Cast(Of String)())
        Assert.Throws(Of MessageQueueException)(Function() queue.Receive(TimeSpan.Zero))
        form.Close()
    End Sub
End Class
