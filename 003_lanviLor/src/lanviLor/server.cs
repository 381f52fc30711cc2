/*
 * Builds a complete HTTP 200 reply whose HTML body is stamped with the current local time, and
 * defines a per-connection holder for asynchronous reads. The holder pairs a socket with a fixed
 * 1024-byte buffer and a builder that accumulates received text.
 */
using System;   
using System.Text;   
using System.Net;   
using System.Net.Sockets;   

namespace lanviLor
{
    class WebResponse
    {
        internal static string GetResponseData()
        {
            string response;
            string content;

            // Verbatim literal with a doubled quote, so HT holds one double-quote character used
            // to wrap the HTML attribute values.
            string HT = @"""";

            content="<html>\r\n<head>\r\n<title>TinyWeb Response</title></head>\r\n\r\n<body>\r\n<p><b><i><font size=" + HT + "5" + HT 
                + @" color="
                + HT + @"#FF0000" + HT + @">This is a response from the Northwind TinyWeb Service Example "
                + System.DateTime.Now.ToString()
                + "</font></i></b></p>\r\n</body>\r\n</html>\r\n\r\n";

            // Content-Length is the body's character count, and the blank line ends the header
            // block.
            response="HTTP/1.1 200 OK\r\nServer: Northwind TinyWeb Server example\r\n"
                    +"Content-Type: text/html\r\n"
                    +"Content-Length:"
                    + content.Length.ToString() 
                    +"\r\n\r\n";

            return response+content;
        }
    }

    // State object for reading client data asynchronously  
    public class StateObject
    {
        // Client  socket.  
        public Socket workSocket = null;
        // Size of receive buffer.  
        public const int BufferSize = 1024;
        // Receive buffer.  
        public byte[] buffer = new byte[BufferSize];
        // Received data string.  
        public StringBuilder sb = new StringBuilder();
    }
}
