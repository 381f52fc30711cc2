Imports System.Messaging
Imports System.Windows.Forms
Imports QueueReaderDEMO

Public Class QueueReaderTests

    <Fact>
    Public Sub Form1ListsQueuedMessagesInOrderAndTakesThem()
        ' A fresh path under the temp folder, unique per run through the GUID, so the queue
        ' created next starts with no old messages.
        Environment.SetEnvironmentVariable("SERVICETOOLKIT_QUEUES", IO.Path.Combine(IO.Path.GetTempPath(), "QueueReaderTest" & Guid.NewGuid().ToString("N")))
        Dim queue As MessageQueue = MessageQueue.Create(".\PRIVATE$\FilesChanged")
        queue.Send(New System.Messaging.Message() With {.Label = "File Created", .Body = "Created: /tmp/a.txt"})
        queue.Send(New System.Messaging.Message() With {.Label = "File Deleted", .Body = "Deleted: /tmp/a.txt"})

        Dim form As New Form1()
        form.Show()
        Dim list As ListBox = form.Controls.OfType(Of ListBox)().Single()
        ' Items must keep send order, each shown as label, colon, body.
        Assert.Equal(New String() {"File Created: Created: /tmp/a.txt", "File Deleted: Deleted: /tmp/a.txt"}, list.Items.Cast(Of String)())
        ' A receive with zero timeout throws on an empty queue, which shows the form took both
        ' messages and did not only peek.
        Assert.Throws(Of MessageQueueException)(Function() queue.Receive(TimeSpan.Zero))
        form.Close()

        ' Started with no queue, the reader shows the Missing Queue box; Refresh List then lists
        ' what was queued since.
        Environment.SetEnvironmentVariable("SERVICETOOLKIT_QUEUES", IO.Path.Combine(IO.Path.GetTempPath(), "QueueReaderTest" & Guid.NewGuid().ToString("N")))
        ' The Missing Queue box would block Show; ticks still fire while it is open, so this timer
        ' closes it and Show returns.
        Dim missing As New Timer() With {.Interval = 100}
        AddHandler missing.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Missing Queue").ToList().ForEach(Sub(f) f.Close())
        missing.Start()
        form = New Form1()
        form.Show()
        missing.Stop()
        queue = MessageQueue.Create(".\PRIVATE$\FilesChanged")
        queue.Send(New System.Messaging.Message() With {.Label = "File Changed", .Body = "Changed: /tmp/b.txt"})
        ' The form's one button is Refresh List.
        form.Controls.OfType(Of Button)().Single().PerformClick()
        ' Only the message sent after the form opened is listed.
        Assert.Equal(New String() {"File Changed: Changed: /tmp/b.txt"}, form.Controls.OfType(Of ListBox)().Single().Items.Cast(Of String)())
        form.Close()
    End Sub
End Class
