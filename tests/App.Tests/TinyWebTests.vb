Imports System.Net
Imports System.Windows.Forms
Imports lanviLor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TinyWebTests

    ''' <summary>
    ''' The request ends with the blank line that ReadCallback waits for; ReadToEnd returns only
    ''' once the server closes the connection.
    ''' </summary>
    Private Shared Function Request(ByVal port As Integer) As String
        Using client As New TcpClient("127.0.0.1", port)
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            client.GetStream().Write(bytes, 0, bytes.Length)
            Return New IO.StreamReader(client.GetStream(), System.Text.Encoding.ASCII).ReadToEnd()
        End Using
    End Function

    Private Shared Sub AssertReply(ByVal reply As String)
        Assert.StartsWith("HTTP/1.1 200 OK", reply)
        Dim split As Integer = reply.IndexOf(vbCrLf & vbCrLf)
        ' 15 is the length of "Content-Length:"; "Content-Length: 42" & vbCr gives " 42", which
        ' CInt reads as 42.
        Dim length As Integer = CInt(reply.Substring(reply.IndexOf("Content-Length:") + 15).Split(CChar(vbCr))(0))
        ' The 4 skips the blank line itself, so the body must be exactly Content-Length
        ' characters.
        Assert.Equal(length, reply.Length - split - 4)
    End Sub

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' 200 tries of 50 ms give about ten seconds; the last check reports the failure.
        For i As Integer = 1 To 200
            If condition() Then Exit Sub
            Thread.Sleep(50)
        Next
        Assert.True(condition())
    End Sub

    <Fact>
    Public Sub ClsBackSendsTheReplyAndCompletes()
        ' Port 0 lets the system pick a free port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim client As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim back As New clsBack()
        Dim completed As Boolean = False
        AddHandler back.SendComplete, Sub() completed = True
        back.SetSocket(listener.AcceptSocket())
        back.ExecuteBackground()
        ' ReadToEnd returns only when clsBack closes the socket.
        AssertReply(New IO.StreamReader(client.GetStream()).ReadToEnd())
        Assert.True(completed)

        ' A peer that resets the connection before the reply still gets the socket closed and
        ' the completion raised.
        Dim reset As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim accepted As Socket = listener.AcceptSocket()
        ' A linger time of zero makes Close reset the connection instead of closing it normally.
        reset.LingerState = New LingerOption(True, 0)
        reset.Close()
        completed = False
        back.SetSocket(accepted)
        back.ExecuteBackground()
        Assert.True(completed)
        ' Reading Available on a closed socket throws ObjectDisposedException, which shows clsBack
        ' closed it.
        Assert.Throws(Of ObjectDisposedException)(Function() accepted.Available)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub HostRunsTinyWebAndAnswersParallelRequests()
        ' A fixed port works because test parallelization is turned off for the assembly.
        Const port As Integer = 18080
        Dim exitCode As Integer = -1
        ' The port goes in as a string and reaches OnStart as its startup parameter.
        Dim host As New Thread(Sub() exitCode = Module1.Main(New String() {GetType(TinyWeb2).Assembly.Location, port.ToString()}))
        ' The host shows Windows Forms, so its thread uses a single-threaded apartment.
        host.SetApartmentState(ApartmentState.STA)
        host.Start()
        WaitFor(Function() Application.OpenForms.Count > 0)
        WaitFor(Function() Module1.GetServiceMode() = 4)
        Dim replies(1) As String
        Dim first As New Thread(Sub() replies(0) = Request(port))
        Dim second As New Thread(Sub() replies(1) = Request(port))
        first.Start()
        second.Start()
        ' And, not AndAlso, so both joins run; two clients at once exercise the accept being
        ' started again.
        Assert.True(first.Join(20000) And second.Join(20000))
        AssertReply(replies(0))
        AssertReply(replies(1))
        ' Holders leave BackThreadArray after their reply, so an empty array means both finished.
        WaitFor(Function() BackThreadArray.Count = 0)

        ' Stop in the simulator window ends the program.
        Dim form As Form = Application.OpenForms(0)
        ' cmdStop_Click is private, so it is found by reflection and run on the form's thread
        ' through Invoke.
        form.Invoke(Sub() form.GetType().GetMethod("cmdStop_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, New Object() {form, EventArgs.Empty}))
        Assert.True(host.Join(10000))
        Assert.Equal(0, exitCode)
    End Sub
End Class
