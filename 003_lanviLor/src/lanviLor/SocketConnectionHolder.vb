' Sends a fixed HTTP reply over an accepted socket on a worker thread, then closes the socket.
' SocketConnectionHolder keeps the socket, and StartBackgroundSend hands it to a new clsBack
' running on its own thread. When clsBack raises SendComplete, the holder removes itself from the
' shared BackThreadArray under that list's SyncRoot. SetSocket must be called before
' StartBackgroundSend; otherwise clsBack sends nothing and only raises SendComplete.
Option Explicit On
Imports System.Threading
Imports System.Net.Sockets


Namespace lanviLor
Public Class clsBack
    Public Event SendComplete()
    Private m_sockethandler As Socket

    Public Sub SetSocket(ByVal skt As Socket)
        m_sockethandler = skt
    End Sub

    Public Sub ExecuteBackground()

        Dim reply() As Byte
        If m_sockethandler IsNot Nothing Then

            If m_sockethandler.Connected Then
                ' GetResponseData sleeps five seconds, which blocks only this worker thread and
                ' not the caller of StartBackgroundSend.
                reply = System.Text.Encoding.ASCII.GetBytes(GetResponseData())
                ' A peer that has reset the connection makes Send or Shutdown throw; the socket is
                ' closed all the same.
                Try
                    m_sockethandler.Send(reply, 0, reply.Length(), SocketFlags.None)
                    m_sockethandler.Shutdown(SocketShutdown.Both)
                Catch ex As SocketException
                End Try
                m_sockethandler.Close()
            End If
        End If
        ' This is raised on every path shown here, including a null or disconnected socket, so the
        ' holder still leaves BackThreadArray.
        RaiseEvent SendComplete()

    End Sub
End Class


Public Class SocketConnectionHolder
    Public Const BufferSize As Integer = 1024
    Private backthreadobject As Thread
    Private backobj As clsBack
    ''' <summary>
    ''' VB array bounds are upper indices, so this holds BufferSize + 1 = 1025 bytes.
    ''' </summary>
    Public buffer(BufferSize) As Byte
    Dim m_handler As Socket
    Public RecString As New System.Text.StringBuilder()
    Public RequestString As String

#Region "Properties"
    Public ReadOnly Property GetSocket() As Socket
        Get
            GetSocket = m_handler
        End Get
    End Property
#End Region

#Region "Public Methods"

    Public Sub SetSocket(ByVal skt As Socket)
        m_handler = skt
    End Sub

    ''' <summary>
    ''' Sends the reply on a background thread through a clsBack, whose SendComplete takes this
    ''' session out of BackThreadArray again.
    ''' </summary>
    Public Sub StartBackgroundSend()
        backobj = New clsBack()
        backobj.SetSocket(m_handler)
        AddHandler backobj.SendComplete, AddressOf BackgroundSendComplete
        backthreadobject = New Thread(AddressOf backobj.ExecuteBackground)
        backthreadobject.Start()
    End Sub

#End Region

#Region "Private and Protected Members"

Private Sub BackgroundSendComplete()
    ' The handler runs on the worker thread, so the shared list is changed only while holding its
    ' SyncRoot.
    SyncLock BackThreadArray.SyncRoot
        BackThreadArray.Remove(Me)
    End SyncLock
End Sub


#End Region

End Class

End Namespace
