' Sends a debit instruction for an order to a transaction server and records the exchange in the
' database. PassDebitInstruct builds the XML request with FormXML and stores it as a request
' packet through Common.ExecQuiery. It then sends the request with Sockets.SocketClient to the
' host and port from the TRAN_IP and TRAN_PORT settings and returns that call's result. When
' sending throws, two fixed packets are stored instead and an empty string is returned; other
' failures are written to the ErrorLog file. FormXML also overwrites a text copy of each request
' in the folder named by the FolderLocation setting.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class DebitInstruct
    ''' <summary>
    ''' One Common per DebitInstruct, used for every database write and log line here.
    ''' </summary>
    Dim objcom As New Common
    Public Function PassDebitInstruct(ByVal fsAccNo As String, ByVal fsAmount As String, ByVal Narration As String, ByVal orderno As Integer, ByVal orderdate As String, ByVal objcon As SqlConnection) As String
        Dim fsStrResult = String.Empty
        Try

            Dim strPacketDetail As String
            Dim PortNumber As Integer
            Dim serverIP As String


            strPacketDetail = FormXML(fsAccNo, fsAmount, Narration)

            ' Convert.ToInt32 gives 0 for a missing setting and throws on non-numeric text; the
            ' outer Catch logs that, and the method returns an empty string.
            PortNumber = Convert.ToInt32(System.Configuration.ConfigurationSettings.AppSettings("TRAN_PORT"))
            serverIP = System.Configuration.ConfigurationSettings.AppSettings("TRAN_IP")

            ' The request is recorded before it is sent, so a row exists even when sending fails.
            ' Doubling single quotes keeps the packet inside one literal: ExecQuiery's quote
            ' pattern matches 'a''b' as 'a' and 'b', so any ; or -- in the XML survives. The
            ' stored date is the current time, not orderdate.
            objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & orderno.ToString() & "',@OrderDate='" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='R' ,@PacketDetail= '" & strPacketDetail.Replace("'", "''") & "',@ApplicationType='SIP Recurring Service',@Source='MF'")

            '-------------------------------------------------------------------------------------------------------
            ' The Debit Instruct is sent in the new format for image clearing.
            '-------------------------------------------------------------------------------------------------------

            Try
                Dim sk As Sockets = New Sockets()

                fsStrResult = sk.SocketClient(PortNumber, serverIP, strPacketDetail, orderno, orderdate)
                sk = Nothing

            Catch Ex As Exception
                ' When sending throws, the same fixed message is stored as both a request ('R')
                ' and a reply ('P') packet, and fsStrResult stays empty.
                objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & orderno.ToString() & "',@OrderDate='" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='R' ,@PacketDetail= '<XML><Message>Finacle integration is off</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")

                objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & orderno.ToString() & "',@OrderDate='" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='P' ,@PacketDetail= '<XML><Message>Finacle integration is off</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")
            End Try


        Catch ex As Exception
            ' Errors from building the request, recording it or the fallback inserts end up here
            ' and are only logged; the caller gets an empty string.
            objcom.WriteLogFile("PassDebitInstruction:1:", "", "0", ex.Message + " Source : ", System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
        Return fsStrResult
    End Function

    ''' <summary>
    ''' Returns the request XML. The attributes on each element give that field's data type and
    ''' length limits, and the values come from the arguments, the clock, a setting and fixed text.
    ''' </summary>
    Public Function FormXML(ByVal fsAccNo As String, ByVal fsAmount As String, ByVal Narration As String) As String
        Dim XmlBuider As New StringBuilder
        Try

            Dim saveFILE As String
            XmlBuider.Append("<XML>")
            XmlBuider.Append("<MessageType DEFAULT=""1200"" DT=""numeric"" LSP=""0"" MNL=""4"" MXL=""4"" PL=""4"" PRE=""mandatory"">1200</MessageType>")
            ' Caller text goes through SecurityElement.Escape, so characters such as & or < cannot
            ' break the XML.
            XmlBuider.Append("<CustID DT=""numeric"" IND=""2"" LSP=""2"" MNL=""12"" MXL=""19"" PL=""19"" PRE=""optional"">" + System.Security.SecurityElement.Escape(fsAccNo) + "</CustID>")
            XmlBuider.Append("<ProcCode DEFAULT=""480000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">480000</ProcCode>")
            XmlBuider.Append("<TRANAMT DT=""numeric"" IND=""4"" LSP=""0"" MNL=""16"" MXL=""16"" PL=""16"" PRE=""mandatory"">" + fsAmount + "</TRANAMT>")
            XmlBuider.Append("<AuthNum DT=""alphabetnumericspaces"" IND=""11"" LSP=""0"" MNL=""12"" MXL=""12"" PL=""12"" PRE=""mandatory"">191007075072</AuthNum>")
            ' Both timestamps come from the clock when the XML is built, not from the order.
            XmlBuider.Append("<LocalTxnDtTime DT=""numeric"" IND=""12"" LSP=""0"" MNL=""14"" MXL=""14"" PL=""14"" PRE=""mandatory"">" + DateTime.Now.ToString("yyyyMMddHHmmss") + "</LocalTxnDtTime>")
            XmlBuider.Append("<CaptureDt DT=""date"" IND=""17"" LSP=""0"" MNL=""8"" MXL=""8"" PL=""8"" PRE=""mandatory"">" + DateTime.Now.ToString("yyyyMMdd") + "</CaptureDt>")
            XmlBuider.Append("<FuncCode DT=""numeric"" IND=""24"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">200</FuncCode>")
            XmlBuider.Append("<AcqInstIdenCode DT=""numeric"" IND=""32"" LSP=""2"" MNL=""1"" MXL=""11"" PL=""6"" PRE=""mandatory"">504642</AcqInstIdenCode>")
            XmlBuider.Append("<INR DT=""alphabet"" IND=""49"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">INR</INR>")
            ' Joins a fixed prefix, the first four characters of the account and the full account,
            ' with spaces between them. For 123456789012 the value is ICI, spaces, 1234, spaces,
            ' 123456789012; Left returns the whole string when it is shorter than four characters.
            XmlBuider.Append("<AccNum DT=""alphabetnumericspaces"" IND=""102"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" + System.Security.SecurityElement.Escape("ICI        " + Left(fsAccNo, 4) + "    " + fsAccNo) + "</AccNum>")
            XmlBuider.Append("<DeliveryChannelCtrlID DT=""alphabetnumericspecial"" IND=""123"" LSP=""3"" MNL=""1"" MXL=""999"" PL=""3"" PRE=""mandatory"">" + System.Security.SecurityElement.Escape(System.Configuration.ConfigurationSettings.AppSettings("DeliveryChannelCtrlID")) + "</DeliveryChannelCtrlID>")
            ' A space is written after the narration, inside the element.
            XmlBuider.Append("<AddnDataPvt125 MXL=""999"" MNL=""1"" DT=""alphabetnumericspecialspaces"" PL=""720"" LSP=""3"" IND=""125"" PRE=""optional"">" + System.Security.SecurityElement.Escape(Narration) + " </AddnDataPvt125>")
            XmlBuider.Append("</XML>")

            ' The setting is joined to the file name as it stands, so it must end with a path
            ' separator.
            saveFILE = System.Configuration.ConfigurationSettings.AppSettings("FolderLocation") + "DebitRequestXML.txt"

            ' A StreamWriter built from only a path overwrites the file, so the file holds just
            ' the latest request.
            Dim objWriter As System.IO.TextWriter = New System.IO.StreamWriter(saveFILE)
            objWriter.WriteLine("------------------------------------------------------------------")
            objWriter.WriteLine(Date.Now)
            objWriter.WriteLine(XmlBuider.ToString)

            objWriter.WriteLine("------------------------------------------------------------------")

            objWriter.Close()

        Catch ex As Exception
            ' A failure here, such as an unwritable copy file, is only logged; the complete XML is
            ' still returned because it was built before the file step.
            objcom.WriteLogFile("PassDebitInstruction:FormXML:", "", "0", ex.Message + " Source : ", System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try

        Return XmlBuider.ToString
    End Function

End Class
