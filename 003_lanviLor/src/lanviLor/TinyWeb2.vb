Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports Ralnorix.ServiceToolkit

Namespace lanviLor
''' <summary>
''' The TinyWeb2 service: listens on the port given as startup parameter (80 when none) and
''' answers each request through a SocketConnectionHolder kept in BackThreadArray.
''' </summary>
Public Class TinyWeb2
    Implements IlanviLorice

    ''' <summary>
    ''' Created and bound in OnStart and closed by OnStop or OnShutdown; closing it makes the
    ''' pending EndAccept in AcceptCallback throw ObjectDisposedException, which ends the accept
    ''' loop.
    ''' </summary>
    Private m_listener As Socket

    Public Function OnStart(ByVal ControlObject As IdwServiceCtl) As Integer Implements IlanviLorice.OnStart
        Dim port As Integer = 80
        If Not String.IsNullOrEmpty(ControlObject.StartupParameters) Then
            ' CInt throws on text that is not a number, so a bad startup parameter fails the
            ' start; "8080" gives port 8080.
            port = CInt(ControlObject.StartupParameters)
        End If
        m_listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        m_listener.Bind(New IPEndPoint(IPAddress.Any, port))
        ' Up to 100 connections may wait in the queue before they are accepted.
        m_listener.Listen(100)
        ' The accept is asynchronous, so OnStart returns 0 at once; AcceptCallback then takes each
        ' connection as it arrives.
        m_listener.BeginAccept(AddressOf AcceptCallback, m_listener)
        Return 0
    End Function

    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim listener As Socket = CType(ar.AsyncState, Socket)
        Dim holder As New SocketConnectionHolder()
        Try
            holder.SetSocket(listener.EndAccept(ar))
        Catch ex As ObjectDisposedException
            ' The listener was closed by OnStop or OnShutdown.
            Exit Sub
        End Try
        ' The next accept is started before this connection is read, so other clients can connect
        ' meanwhile; without it only one connection would ever be served.
        listener.BeginAccept(AddressOf AcceptCallback, listener)
        ' Callbacks run on pool threads, so adding to the shared BackThreadArray is done under its
        ' SyncRoot lock.
        SyncLock BackThreadArray.SyncRoot
            BackThreadArray.Add(holder)
        End SyncLock
        ' Bytes land in holder.buffer, at most BufferSize per call; ReadCallback carries the
        ' holder along as state.
        holder.GetSocket.BeginReceive(holder.buffer, 0, SocketConnectionHolder.BufferSize, SocketFlags.None, AddressOf ReadCallback, holder)
    End Sub

    ' The request is read until its blank line, then the reply goes out in the background.
    Private Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim holder As SocketConnectionHolder = CType(ar.AsyncState, SocketConnectionHolder)
        ' Zero bytes means the peer closed its side, which also ends the reading below.
        Dim bytesRead As Integer = holder.GetSocket.EndReceive(ar)
        ' ASCII decoding turns bytes above 127 into '?'.
        holder.RecString.Append(System.Text.Encoding.ASCII.GetString(holder.buffer, 0, bytesRead))
        ' The whole text so far is searched, so a blank line split over two reads still counts:
        ' "...Host: x" & vbCrLf, then vbCrLf, matches on the second read. Reading also stops on a
        ' closed peer, and whatever arrived is used.
        If bytesRead > 0 AndAlso Not holder.RecString.ToString().Contains(vbCrLf & vbCrLf) Then
            holder.GetSocket.BeginReceive(holder.buffer, 0, SocketConnectionHolder.BufferSize, SocketFlags.None, AddressOf ReadCallback, holder)
            Exit Sub
        End If
        ' The request text is fixed here, before the send starts in the background.
        holder.RequestString = holder.RecString.ToString()
        holder.StartBackgroundSend()
    End Sub

    Public Function OnStop(ByVal ControlObject As IdwServiceCtl) As Integer Implements IlanviLorice.OnStop
        ' Only the listener is closed; holders already in BackThreadArray are left alone here.
        m_listener.Close()
        Return 0
    End Function

    Public Function OnShutdown(ByVal ControlObject As IdwServiceCtl, ByRef StopPending As Boolean) As Integer Implements IlanviLorice.OnShutdown
        ' StopPending is left as the caller passed it.
        m_listener.Close()
        Return 0
    End Function

    Public Sub OnTimer(ByVal ControlObject As IdwServiceCtl) Implements IlanviLorice.OnTimer
    End Sub

    ''' <summary>
    ''' Pausing changes nothing, so connections are still accepted while paused.
    ''' </summary>
    Public Function OnPause(ByVal ControlObject As IdwServiceCtl) As Integer Implements IlanviLorice.OnPause
        Return 0
    End Function

    Public Function OnContinue(ByVal ControlObject As IdwServiceCtl) As Integer Implements IlanviLorice.OnContinue
        Return 0
    End Function

    Public Sub OnUserControlCode(ByVal ControlObject As IdwServiceCtl, ByVal ControlCode As Short) Implements IlanviLorice.OnUserControlCode
    End Sub

    Public Sub WaitComplete(ByVal ControlObject As IdwServiceCtl, ByVal ThreadID As Integer, ByVal CompletionType As Integer, ByVal ObjectIndex As Integer) Implements IlanviLorice.WaitComplete
    End Sub

    Public Sub OnParamChange(ByVal ControlObject As IdwServiceCtl) Implements IlanviLorice.OnParamChange
    End Sub

    Public Function OnDeviceEvent(ByVal ControlObject As IdwServiceCtl, ByVal EventType As Integer, ByVal EventData As Integer) As Boolean Implements IlanviLorice.OnDeviceEvent
        Return False
    End Function

    Public Function OnHardwareProfileChange(ByVal ControlObject As IdwServiceCtl, ByVal ChangeType As Integer, ByVal ChangeData As Integer) As Boolean Implements IlanviLorice.OnHardwareProfileChange
        Return False
    End Function

    Public Function OnPowerRequest(ByVal ControlObject As IdwServiceCtl, ByVal APMMessage As Integer, ByVal Flags As Integer) As Boolean Implements IlanviLorice.OnPowerRequest
        Return False
    End Function
End Class
End Namespace
