''' <summary>
''' Asks the bank switch for an account's balance with a 1200 message of balance-enquiry ProcCode
''' 310000, in the XML style of DebitInstruct.FormXML.
''' </summary>
Public Class GetBalance
    Dim objcom As New Common

    ''' <summary>
    ''' Returns the switch's XML reply. When the switch cannot be reached the reply is an XML message
    ''' with no balance, so that the order still goes on to its debit.
    ''' </summary>
    Public Function GetAccBalance(ByVal fsAccNo As String, ByVal fsAmount As String, ByVal orderno As Integer, ByVal orderdate As Date) As String
        Dim XmlBuider As New StringBuilder
        XmlBuider.Append("<XML>")
        XmlBuider.Append("<MessageType DEFAULT=""1200"" DT=""numeric"" LSP=""0"" MNL=""4"" MXL=""4"" PL=""4"" PRE=""mandatory"">1200</MessageType>")
        XmlBuider.Append("<CustID DT=""numeric"" IND=""2"" LSP=""2"" MNL=""12"" MXL=""19"" PL=""19"" PRE=""optional"">" + System.Security.SecurityElement.Escape(fsAccNo) + "</CustID>")
        XmlBuider.Append("<ProcCode DEFAULT=""310000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">310000</ProcCode>")
        XmlBuider.Append("<TRANAMT DT=""numeric"" IND=""4"" LSP=""0"" MNL=""16"" MXL=""16"" PL=""16"" PRE=""mandatory"">" + fsAmount + "</TRANAMT>")
        XmlBuider.Append("<LocalTxnDtTime DT=""numeric"" IND=""12"" LSP=""0"" MNL=""14"" MXL=""14"" PL=""14"" PRE=""mandatory"">" + DateTime.Now.ToString("yyyyMMddHHmmss") + "</LocalTxnDtTime>")
        XmlBuider.Append("<AccNum DT=""alphabetnumericspaces"" IND=""102"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" + System.Security.SecurityElement.Escape(fsAccNo) + "</AccNum>")
        XmlBuider.Append("<DeliveryChannelCtrlID DT=""alphabetnumericspecial"" IND=""123"" LSP=""3"" MNL=""1"" MXL=""999"" PL=""3"" PRE=""mandatory"">" + System.Security.SecurityElement.Escape(System.Configuration.ConfigurationSettings.AppSettings("DeliveryChannelCtrlID")) + "</DeliveryChannelCtrlID>")
        XmlBuider.Append("</XML>")
        Try
            Dim sk As New Sockets()
            Return sk.SocketClient(Convert.ToInt32(System.Configuration.ConfigurationSettings.AppSettings("TRAN_PORT")), System.Configuration.ConfigurationSettings.AppSettings("TRAN_IP"), XmlBuider.ToString, orderno, orderdate.ToString())
        Catch ex As Exception
            objcom.WriteLogFile("GetAccBalance", ex.StackTrace, "0", ex.Message & " Source : " & ex.Source, System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            Return "<XML><Message>Finacle integration is off</Message></XML>"
        End Try
    End Function

End Class
