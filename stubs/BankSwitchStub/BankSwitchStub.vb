' Stand-in for the bank's switch, which is not to be had here. It listens on 127.0.0.1, takes one XML
' request a connection (ended by the client shutting its sending side) and answers a balance
' enquiry or a 480000 debit from its own accounts, loaded from a file of lines
' AccountNo|AccountName|Balance. Balances last for the life of the process.
' Run: mono BankSwitchStub.exe PORT accounts.txt
Imports System.Globalization
Imports System.Net
Imports System.Threading
Imports System.Xml

Module BankSwitchStub
    Private ReadOnly names As New Dictionary(Of String, String)
    Private ReadOnly balances As New Dictionary(Of String, Decimal)

    Sub Main(ByVal args() As String)
        For Each strLine As String In File.ReadAllLines(args(1))
            Dim fields() As String = strLine.Split("|"c)
            If fields.Length < 3 Then Continue For
            names(fields(0)) = fields(1)
            balances(fields(0)) = Decimal.Parse(fields(2), CultureInfo.InvariantCulture)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, Convert.ToInt32(args(0)))
        listener.Start()
        Console.WriteLine("Bank switch stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim request As New XmlDocument
                request.LoadXml(New StreamReader(stream, Encoding.UTF8).ReadToEnd())
                Dim bytReply() As Byte = Encoding.UTF8.GetBytes(Answer(request))
                stream.Write(bytReply, 0, bytReply.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("Request failed: " & ex.Message)
        End Try
    End Sub

    ' ProcCode 480000 debits TRANAMT / 100 from CustID's account: 000 done, 116 not enough money,
    ' 114 no such account. Any other ProcCode is a balance enquiry.
    Function Answer(ByVal request As XmlDocument) As String
        Dim strAccount As String = request.SelectSingleNode("/XML/CustID").InnerText.Trim()
        Dim strProcCode As String = request.SelectSingleNode("/XML/ProcCode").InnerText.Trim()
        Dim strReply As String = "<XML><MessageType>1210</MessageType><ProcCode>" & strProcCode & "</ProcCode><CustID>" & strAccount & "</CustID>"
        SyncLock balances
            If Not balances.ContainsKey(strAccount) Then Return strReply & "<ActCode>114</ActCode></XML>"
            If strProcCode = "480000" Then
                Dim decAmount As Decimal = Decimal.Parse(request.SelectSingleNode("/XML/TRANAMT").InnerText.Trim(), CultureInfo.InvariantCulture) / 100
                If decAmount > balances(strAccount) Then Return strReply & "<ActCode>116</ActCode></XML>"
                balances(strAccount) -= decAmount
                Return strReply & "<ActCode>000</ActCode></XML>"
            End If
            Return strReply & "<ActCode>000</ActCode><AddnDataPvt48><ActBalance><AvailableBalance>" & balances(strAccount).ToString("+000000000000.00", CultureInfo.InvariantCulture) &
                "</AvailableBalance></ActBalance></AddnDataPvt48><PvtDataField125><AcctDetails><AccountName>" & System.Security.SecurityElement.Escape(names(strAccount)) & "</AccountName></AcctDetails></PvtDataField125></XML>"
        End SyncLock
    End Function

End Module
