' Removes every message from a local private queue and lists each message's label and string body
' in a list box. The queue object is created when the form loads. The list is filled on load and
' again on each button click. Because reading takes messages off the queue, each fill shows only
' messages that arrived since the previous one.
Option Strict On


Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private m_mq As System.Messaging.MessageQueue
    Private Shared m_q_path As String = ".\PRIVATE$\FilesChanged"
    Private Shared m_q_label As String = "List of changed files"


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Clear first, since earlier entries belong to messages already removed from the queue.
        ListBox1.Items.Clear()
        UpdateQueueList()
    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_mq = New System.Messaging.MessageQueue(m_q_path)
        m_mq.MessageReadPropertyFilter.SetDefaults()

        If Not (System.Messaging.MessageQueue.Exists(m_q_path)) Then
            MessageBox.Show("The Specified Private Message Queue " & m_q_path & " does not exist", "Missing Queue")
            Exit Sub
        End If

        UpdateQueueList()
    End Sub

    Private Sub UpdateQueueList()
        If Not (System.Messaging.MessageQueue.Exists(m_q_path)) Then
            MessageBox.Show("The Specified Private Message Queue " & m_q_path & " does not exist", "Missing Queue")
            Exit Sub
        End If

        ' We get a message from the queue until we have processed all of the
        ' messages in the queue
        Dim oMsg As System.Messaging.Message
        Dim c As Integer = 0

        ' Message bodies are read as XML-serialized strings. A body of any other type throws
        ' InvalidOperationException when read, which ends the loop.
        m_mq.Formatter = New System.Messaging.XmlMessageFormatter(New System.Type() {GetType(String)})

        Do
            Try
                ' Waits up to one second and removes the message. If none arrives, a
                ' MessageQueueException ends the loop.
                oMsg = m_mq.Receive(New System.TimeSpan(0, 0, 1))
                c += 1
                ListBox1.Items.Add(oMsg.Label.ToString & ": " & CStr(oMsg.Body))
            Catch mqExcept As System.Messaging.MessageQueueException
                ' c counts the messages read in this pass, so the empty notice appears only when
                ' the first receive timed out.
                If c = 0 Then
                    MessageBox.Show("There are no messages in the queue", "Empty Queue")
                End If
                Exit Do

            Catch invalidexcept As System.InvalidOperationException
                MessageBox.Show("The message removed from the queue is not a string. This sample can only extract string data from the queue.", "Unknown Data Type")
                Exit Do
            End Try
        Loop Until oMsg Is Nothing

        m_mq.Close()

    End Sub

End Class
