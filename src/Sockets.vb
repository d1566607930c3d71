''' <summary>
''' One request a connection to the bank switch: the XML packet is sent as UTF-8, the sending side is
''' shut to mark its end, and the reply is read until the switch closes the connection.
''' </summary>
Public Class Sockets
    Dim objcom As New Common

    ''' <summary>
    ''' Throws when the switch cannot be reached, so that the caller records the failure.
    ''' </summary>
    Public Function SocketClient(ByVal PortNumber As Integer, ByVal serverIP As String, ByVal strPacket As String, ByVal orderno As Integer, ByVal orderdate As String) As String
        Using client As New TcpClient(serverIP, PortNumber)
            Dim stream As NetworkStream = client.GetStream()
            Dim bytPacket() As Byte = Encoding.UTF8.GetBytes(strPacket)
            stream.Write(bytPacket, 0, bytPacket.Length)
            client.Client.Shutdown(SocketShutdown.Send)
            Dim strReply As String = New StreamReader(stream, Encoding.UTF8).ReadToEnd()
            objcom.WriteLogFile("SocketClient", "", "0", " Order No : " & orderno.ToString() & " Order Date : " & orderdate & " Reply : " & strReply, System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            Return strReply
        End Using
    End Function

End Class
