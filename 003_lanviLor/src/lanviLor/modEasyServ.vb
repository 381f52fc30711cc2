Option Explicit On
Namespace lanviLor
Module modEasyServ

    ' This array contains objects each of which handles sending
    ' data back to the client in a background thread for just one
    ' session.  The objects in this array are instances of the
    ' SocketConnectionHolder class and each one has a backthreadobject
    ' property which is the background thread for just one session.
    '
    ' Since the Items in the Array aren't removed unless the background
    ' finishes, or there is an error, it is possible that a malicious
    ' attempt could fill the array and prevent any connections.  Therefore
    ' the intent is that the background thread completion should remove
    ' itself from the array and if that completes the item is removed
    ' from the array and that sessions resources are freed.
    Public BackThreadArray As New ArrayList

    ''' <summary>
    ''' Builds a full HTTP reply, header plus HTML body, and holds the calling thread five seconds
    ''' before returning it, so each session stays in the list at least that long.
    ''' </summary>
    Public Function GetResponseData() As String

        Dim strReturnData As String
        Dim strHeader As String
        Dim strData As String ' of return data
        Dim strQuote As String

        strQuote = Chr(34) ' makes it easier to read in the code

        ' Only one thread builds the page body at a time.
        SyncLock TimeLockObject
            strData = "<html>" & vbCrLf & "<head>" & vbCrLf & _
            "<title>TinyWeb Response</title></head>" & vbCrLf & vbCrLf & _
            "<body>" & vbCrLf & "<p><b><i><font size=" & strQuote & _
            "5" & strQuote & " color=" & strQuote & "#FF0000" & _
            strQuote & ">This is a response from the Northwind TinyWeb2 " & _
            "Service Example " & Now.ToString & "</font></i></b></p>" & _
            vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf & vbCrLf
        End SyncLock

        ' Len counts characters. The reply is ASCII-encoded at one byte per character, so this
        ' matches the body's byte count. The closing blank line ends the header block.
        strHeader = "HTTP/1.1 200 OK" & vbCrLf & _
            "Server: Northwind TinyWeb2 Server example" & vbCrLf & _
            "Content-Type: text/html" & vbCrLf & _
            "Content-Length:" & Len(strData).ToString() & vbCrLf & vbCrLf

        strReturnData = strHeader & strData

        ' Sleep to simulate a long response when the client is over the
        ' internet, a local browser will respond immediately!
        System.Threading.Thread.Sleep(5000)

        GetResponseData = strReturnData

    End Function

    Public ReadOnly TimeLockObject As String = "LockNowFunction"

End Module
End Namespace
