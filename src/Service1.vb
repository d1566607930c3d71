' A Windows service whose timer fires every TimeOut minutes and runs SaveSIPOrder only while the
' current hour lies between the Hours and HoursTo settings. SaveSIPOrder copies each due
' systematic order into shared fields. It then either records a dummy debit, or checks the balance
' and debits the account. An integration ID of 13 uses the core banking library for both steps;
' any other ID uses the GetBalance and DebitInstruct classes. PassDebitInstruction reuses an
' earlier bank reply found in the packet table, today's response file or the in-memory
' dsorderprocess cache before sending a new debit. UpdateOrderStatus turns the final response code
' into the order's status.
Imports System.ServiceProcess
Imports System.Text
Imports System.IO
Imports System.Configuration
Imports System.Threading
Imports System.Net.Mail
Imports System.Xml
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Kept in a field so the timer stays referenced for the life of the service; a
    ''' System.Threading.Timer with no live reference can be garbage collected and stop firing.
    ''' </summary>
    Dim oTimer As System.Threading.Timer
    Dim oCallback As System.Threading.TimerCallback
    Public arrSpParameterValue() As String
    Public sJobParameterValue As String
    Public arrJobParameterValue() As String
    Public ClientName As String
    Public sFilePath As String
    Public strMIS As String
    ''' <summary>
    ''' Set by GetBankBalance on the integration 13 route or by ReadXML from the balance response
    ''' otherwise. Only the integration 13 route compares it with OrderAmount; the other route just
    ''' logs it.
    ''' </summary>
    Public AccountBalance As Decimal
    Public AccountName As String
    ''' <summary>
    ''' These per-order fields are overwritten from each row of usp_get_systematicorders. Helpers
    ''' such as PassDebitInstruction and UpdateOrderStatus read AccountNo and OrderAmount from here
    ''' instead of from parameters, so they must run while the row that set them is still current.
    ''' </summary>
    Public OrderNoSIP As Integer
    Public OrderDate As DateTime
    Public OrderAmount As Decimal
    Public SystematicCode As Integer
    Public BankName As String
    Public Dividend As String
    Public AccountNo As String
    Public SchemeCode As String
    Public ClientCode As String
    Public BackOfficeCode As String
    Public EnteredBy As String
    Public ClientUCC As String
    Public PMSClient As String
    ''' <summary>
    ''' A value of 1 makes the integration 13 route require the balance to cover the order amount
    ''' before the transfer; any other value sends the transfer without that test.
    ''' </summary>
    Private CheckClientCashonOrder As Integer
    Private BatchNo As Integer = 0
    Private strmerchantid As String
    Private objcon As SqlConnection
    ''' <summary>
    ''' Set for the length of one timer callback so that a tick arriving while a run is still in
    ''' progress returns without processing.
    ''' </summary>
    Private wip As Boolean = False
    ''' <summary>
    ''' Field initialisers run in declaration order, and intIntegrationID below reads from this
    ''' object, so it must stay declared above that field.
    ''' </summary>
    Dim objcom As Common = New Common()
    ''' <summary>
    ''' Cache of debit replies in an OrderProcess table of OrderNo, ResponseXML and ResponseCode
    ''' strings, filled by PassDebitInstruction and searched by
    ''' GetOrderPreviousResponseCodeFromDataset. OnTimedEvent drops it outside the processing hours
    ''' and SaveSIPOrder recreates it, so it lasts for one daily window.
    ''' </summary>
    Public dsorderprocess As DataSet = New DataSet()
    ''' <summary>
    ''' Set to OrderProcess by SaveSIPOrder. PassDebitInstruction also uses that name as a literal
    ''' when adding rows, so the two must match.
    ''' </summary>
    Public OrderTableName As String
    Private objCoreBanking As CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration
    ''' <summary>
    ''' Starts as Success and is passed to BalanceEnquiry and ProcessOrderInCoreBanking. The code
    ''' checks it for Failure after those calls, and nothing resets it between orders.
    ''' </summary>
    Private intIntegrationStatus As CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuIntegrationStatus = CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuIntegrationStatus.Success
    ''' <summary>
    ''' Read once from Common when the service object is built. SaveSIPOrder compares it with 13 to
    ''' choose the route, and MoneyTransferSBI calls the library only when it is above zero.
    ''' </summary>
    Private intIntegrationID As Integer = objcom.CoreBankingIntegration
    ''' <summary>
    ''' Replaced with a fresh command from Common.GetCommandObject at the start of GetBankBalance
    ''' and MoneyTransferSBI and handed to the core banking library.
    ''' </summary>
    Private objSQLCom As SqlCommand = New SqlCommand


    Public Sub New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' ServiceBase.Run hands the service to the service control manager and does not return
        ' until the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    ''' <summary>
    ''' Only creates the timer, so the service reports started at once; all order work runs later on
    ''' thread-pool threads through OnTimedEvent.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            oCallback = New TimerCallback(AddressOf Me.OnTimedEvent)
            ' A due time of 0 fires the first tick immediately, then the period repeats; for
            ' example TimeOut 5 gives 5 × 60000 = 300000 ms between ticks.
            oTimer = New Timer(oCallback, Nothing, 0, Convert.ToInt32(System.Configuration.ConfigurationSettings.AppSettings("TimeOut")) * 60000)
        Catch ex As System.Threading.ThreadAbortException
            'Catch any exceptions and exit
        Catch ex As Exception
            ' A non-numeric TimeOut fails the conversion and ends here with no timer created. A
            ' missing TimeOut converts to 0, and a zero period makes the timer fire only once.
            objcom.WriteLogFile("OnStart", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. The wip flag makes an overlapping tick skip its turn instead of starting a
    ''' second pass over the same orders.
    ''' </summary>
    Private Sub OnTimedEvent(ByVal state As Object)
        Try
            ' Avoid re-entrancy: if WorkInProgress is True then don't do processing...instead leave
            ' so that another thread can come in and do the work.
            If Me.wip = False Then

                Me.wip = True

                ' The window is half-open. With Hours 9 and HoursTo 18, ticks from 09:00 to 17:59
                ' process orders and an 18:05 tick does not. A HoursTo at or below Hours gives no
                ' window at all.
                If DateTime.Now.Hour >= System.Configuration.ConfigurationSettings.AppSettings("Hours") And DateTime.Now.Hour < System.Configuration.ConfigurationSettings.AppSettings("HoursTo") Then
                    objcom.WriteLogFile("Hours", "", 0, " Source : " & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                    SaveSIPOrder()
                Else
                    ' Outside the window the response cache is released, so each day's window
                    ' starts with an empty cache.
                    If (dsorderprocess Is Nothing) Then
                    Else
                        dsorderprocess = Nothing
                    End If
                End If

                ' SaveSIPOrder catches its own exceptions, so a run that fails inside it still
                ' reaches this reset.
                Me.wip = False
            End If

        Catch ex As System.Threading.ThreadAbortException
            'Catch any exceptions and exit
        Catch ex As Exception
            objcom.WriteLogFile("OnTimedEvent", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
    End Sub

    ''' <summary>
    ''' Works through every row from usp_get_systematicorders in order. Each row has its own Try, so
    ''' a failing row is logged with its index and the loop moves on. Only a failure outside the
    ''' loop, such as the query itself, ends the run early.
    ''' </summary>
    Private Sub SaveSIPOrder()

        Dim dtmain As New DataTable
        Dim rowcntr As Integer
        Dim NarrationStr As String = ""
        rowcntr = 0
        Try
            ' Recreated here because OnTimedEvent sets it to Nothing between windows, and the
            ' debit helpers index its Tables collection.
            If (dsorderprocess Is Nothing) Then
                dsorderprocess = New DataSet()
            End If

            ' The stored procedure decides which orders are due; an empty result leaves the loop
            ' with nothing to do.
            dtmain = objcom.GetTableBySqlQuery("usp_get_systematicorders", "usp_get_systematicorders", 0)

            ' Must be set before PassDebitInstruction or GetOrderPreviousResponseCodeFromDataset
            ' look up the cache table by this name.
            OrderTableName = "OrderProcess"

            For rowcntr = 0 To dtmain.Rows.Count - 1
                Try
                    OrderNoSIP = Convert.ToInt32(dtmain.Rows(rowcntr)("OrderNo"))
                    objcom.WriteLogFile("Record found : " & Convert.ToString(rowcntr), "", Err.Number, " Order No : " & Convert.ToString(OrderNoSIP), ConfigurationSettings.AppSettings("ErrorLog"), "", "")

                    OrderDate = Convert.ToDateTime(dtmain.Rows(rowcntr)("SystematicDate"))
                    OrderAmount = Convert.ToDecimal(dtmain.Rows(rowcntr)("SystematicAmount"))
                    BankName = Convert.ToString(dtmain.Rows(rowcntr)("BankMainName"))
                    AccountNo = Convert.ToString(dtmain.Rows(rowcntr)("bankaccountno"))
                    Dividend = Convert.ToString(dtmain.Rows(rowcntr)("dividend"))
                    SchemeCode = Convert.ToString(dtmain.Rows(rowcntr)("SchemeCode"))
                    ClientCode = Convert.ToString(dtmain.Rows(rowcntr)("ClientCode"))
                    BackOfficeCode = Convert.ToString(dtmain.Rows(rowcntr)("Backofficecode"))
                    EnteredBy = Convert.ToString(dtmain.Rows(rowcntr)("EnteredBy"))
                    ' The string is converted to the Integer field implicitly, so a non-numeric
                    ' code throws and the row is skipped by the Catch below.
                    SystematicCode = Convert.ToString(dtmain.Rows(rowcntr)("SystematicCode"))
                    ClientUCC = Convert.ToString(dtmain.Rows(rowcntr)("ClientUCC"))
                    PMSClient = Convert.ToString(dtmain.Rows(rowcntr)("PMSClient"))
                    ' Convert.ToInt64 throws on a DBNull, which skips the row. The result is then
                    ' narrowed into the Integer field.
                    CheckClientCashonOrder = Convert.ToInt64(dtmain.Rows(rowcntr)("CheckClientCash"))
                    ' ReadFrom 1 selects real bank calls. Any other value takes the Else branch,
                    ' which accepts the order with dummy packets and makes no bank call.
                    If (ConfigurationSettings.AppSettings("ReadFrom") = 1) Then

                        '08/08/2015 If Account No is null or empty then not to call any API
                        If AccountNo = "" Then
                            ' Both a request (R) and a response (P) packet are stored with the
                            ' same message, but the order status is not changed. Because a P
                            ' packet now exists, a later PassDebitInstruction call for this order
                            ' finds it and neither debits nor updates the status.
                            objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & Convert.ToString(OrderNoSIP) & "',@OrderDate='" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='R' ,@PacketDetail= '<XML><Message>Default bank account is not updated</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")
                            objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & Convert.ToString(OrderNoSIP) & "',@OrderDate='" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='P' ,@PacketDetail= '<XML><Message>Default bank account is not updated</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")
                        Else
                            Dim TransactionType As String = ""
                            If (Convert.ToString(dtmain.Rows(rowcntr)("sipstpswp")) = "I") Then
                                TransactionType = "S"
                            End If

                            ' Narration is type-lname-Productcode-OrderNo/OrderDate. For example,
                            ' type S, lname X, product P1, order 101 and order date D give
                            ' S-X-P1-101/D.
                            NarrationStr = TransactionType & "-" & Convert.ToString(dtmain.Rows(rowcntr)("lname")) & "-" _
                                                                       & Convert.ToString(dtmain.Rows(rowcntr)("Productcode")) _
                                                                       & "-" & Convert.ToString(dtmain.Rows(rowcntr)("OrderNo")) & "/" _
                                                                       & Convert.ToString(dtmain.Rows(rowcntr)("OrderDate"))
                            objcom.WriteLogFile("Narration", "", "", "Narration = " & NarrationStr, ConfigurationSettings.AppSettings("ErrorLog"), "", "")

                            ' 13 routes the order through the core banking library for both
                            ' balance and transfer. Any other ID uses the GetBalance and
                            ' DebitInstruct classes, and only that route uses the narration.
                            If (intIntegrationID = "13") Then
                                AccountBalance = GetBankBalance(ClientUCC, AccountNo, EnteredBy)
                                objcom.WriteLogFile("Balance and Order Amount", "", "", "Balance = " & Convert.ToString(AccountBalance) & " Order Amount = " & Convert.ToString(OrderAmount), ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                                ' With the cash check on, a short balance is only logged and the
                                ' status is left as it was. For example, balance 4999.50 against
                                ' amount 5000 is skipped, while balance 5000 passes because the
                                ' test is >=.
                                If (CheckClientCashonOrder = 1) Then
                                    If (AccountBalance >= OrderAmount) Then
                                        If (MoneyTransferSBI(OrderNoSIP, PMSClient, EnteredBy)) Then
                                            ' The Boolean from MoneyTransferSBI is stored as code
                                            ' 000 or 999, which UpdateOrderStatus turns into
                                            ' status A or N.
                                            UpdateOrderStatus("000", OrderNoSIP)
                                        Else
                                            UpdateOrderStatus("999", OrderNoSIP)
                                        End If
                                    Else
                                        objcom.WriteLogFile("Order Amount is less than Balance : ", "", "", "Balance = " & Convert.ToString(AccountBalance) & " Order Amount = " & Convert.ToString(OrderAmount), ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                                    End If
                                Else
                                    ' With the cash check off, the transfer is sent whatever
                                    ' balance was fetched above; that balance is only logged.
                                    If (MoneyTransferSBI(OrderNoSIP, PMSClient, EnteredBy)) Then
                                        UpdateOrderStatus("000", OrderNoSIP)
                                    Else
                                        UpdateOrderStatus("999", OrderNoSIP)
                                    End If
                                End If
                            Else
                                Dim objBalance As New GetBalance
                                Dim balResp As String = ""
                                ' The returned string is the bank's balance reply as XML, which
                                ' LogXML and ReadXML consume below.
                                balResp = objBalance.GetAccBalance(AccountNo, Convert.ToString(OrderAmount), OrderNoSIP, OrderDate)
                                objcom.WriteLogFile("GetBalance Executed", "", "", "AccountNo = " & AccountNo, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                                ' Next the reply is appended to RequestXML.txt and parsed by
                                ' ReadXML. A reply that is not well-formed XML makes LoadXml
                                ' throw, and the row's Catch then skips the debit for this order.
                                objBalance = Nothing

                                ''Call Log Request xml
                                LogXML(balResp)
                                ''Read responce xml
                                ReadXML(balResp)

                                ' On this route AccountBalance is logged but never compared with
                                ' OrderAmount. The debit instruction below is always sent, and the
                                ' bank's response code decides the status.
                                objcom.WriteLogFile("Balance and Order Amount", "", "", "Balance = " & Convert.ToString(AccountBalance) & " Order Amount = " & Convert.ToString(OrderAmount), ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                                'call debit
                                PassDebitInstruction(NarrationStr, OrderNoSIP, TransactionType, Convert.ToString(OrderDate))
                            End If
                        End If

                    Else
                        ' Marks the order A with an empty response code and records dummy R and P
                        ' packets, with no balance or debit call.
                        objcom.ExecQuiery("usp_update_mforder_portal @status='A',@responsecode='',@orderno=" & Convert.ToString(OrderNoSIP))

                        objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & Convert.ToString(OrderNoSIP) & "',@OrderDate='" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='R' ,@PacketDetail= '<XML><Message>Dummy debit</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")
                        objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & Convert.ToString(OrderNoSIP) & "',@OrderDate='" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='B' ,@PacketType='P' ,@PacketDetail= '<XML><Message>Dummy debit</Message></XML>',@ApplicationType='SIP Recurring Service',@Source='MF'")
                    End If

                Catch ex As Exception
                    ' Logs the row index and AccountNo, then continues with the next row.
                    objcom.WriteLogFile("Error In Loop " + Convert.ToString(rowcntr), "", "", ex.Message & " : AccountNo = " & AccountNo, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                End Try
            Next rowcntr
        Catch ex As Exception
            objcom.WriteLogFile("SaveSIPOrder", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, System.Configuration.ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends the reply between dashed separator lines with a timestamp. FolderLocation is joined
    ''' to the file name with no separator, so the setting needs a trailing backslash.
    ''' </summary>
    Sub LogXML(ByVal fsXmlContent As String)
        objcom.WriteLogFile("Inside LogXML", "", "", "Start Log XML = ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        Dim newfs As String = ConfigurationSettings.AppSettings("FolderLocation") & "RequestXML.txt"
        Dim sw_newfs As TextWriter = New StreamWriter(newfs, True)
        sw_newfs.WriteLine("------------------------------------------------------------------")
        sw_newfs.WriteLine(DateTime.Now)
        sw_newfs.WriteLine(fsXmlContent)
        sw_newfs.WriteLine("------------------------------------------------------------------")
        sw_newfs.Close()
        objcom.WriteLogFile("Inside LogXML", "", "", "End Log XML = ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
    End Sub

    ''' <summary>
    ''' Copies the available balance and account name from the balance reply into AccountBalance and
    ''' AccountName. If several ActBalance or AcctDetails nodes exist, the last one wins. With none,
    ''' the balance becomes 0 and the name empty.
    ''' </summary>
    Sub ReadXML(ByVal fsXmlContent As String)
        Dim strAvailableBalance As String = String.Empty
        Dim strAcctName As String = String.Empty
        Dim doc As New XmlDocument

        objcom.WriteLogFile("Inside Read XML", "", "", "Start Read XML = ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        ' Malformed XML throws here, uncaught, and ends the current order in SaveSIPOrder's
        ' per-row Catch.
        doc.LoadXml(fsXmlContent)
        objcom.WriteLogFile("Checking", "Check", "0", doc.InnerXml, "", "", "")
        Dim xnList As XmlNodeList
        xnList = doc.SelectNodes("/XML/AddnDataPvt48/ActBalance")
        For Each xn As XmlNode In xnList
            objcom.WriteLogFile("Inside xnList", "", "", "Inside available balance", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            Try
                ' Strips the plus sign and round-trips through Double, so +00012345.67 becomes
                ' 12345.67. A missing AvailableBalance child or a non-numeric value is caught and
                ' gives 0.
                strAvailableBalance = Convert.ToString(Convert.ToDouble(xn("AvailableBalance").InnerText.Replace("+", "")))
            Catch ex As Exception
                strAvailableBalance = "0"
                objcom.WriteLogFile("Error in getbalance", "", "", ex.Message, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            End Try
        Next

        xnList = doc.SelectNodes("/XML/PvtDataField125/AcctDetails")
        For Each xn As XmlNode In xnList
            Try
                objcom.WriteLogFile("Inside xnList", "", "", "Inside AcctDetails", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                ' A missing AccountName child throws and is logged; the name keeps any earlier
                ' value.
                strAcctName = xn("AccountName").InnerText
            Catch ex As Exception
                objcom.WriteLogFile("Inside xnList", "", "", ex.Message, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            End Try

        Next

        objcom.WriteLogFile("Available Balance", "", "", "Balance = " & strAvailableBalance, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        ' No ActBalance node leaves the string empty, which would fail Convert.ToDecimal below, so
        ' it is set to 0.
        If String.IsNullOrEmpty(strAvailableBalance) Then
            strAvailableBalance = "0"
        End If

        objcom.WriteLogFile("Available Balance", "", "", "Balance = " & strAvailableBalance, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        AccountBalance = Convert.ToDecimal(strAvailableBalance)
        objcom.WriteLogFile("Checking", "Check", "0", "WorkingFine", "", "", ConfigurationSettings.AppSettings("ErrorLog"))
        AccountName = strAcctName
        objcom.WriteLogFile("Checking", "ReCheckWorking", "0", strAcctName, "", "", ConfigurationSettings.AppSettings("ErrorLog"))
        objcom.WriteLogFile("Inside Read XML", "", "", "End Read XML = ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")

    End Sub

    ''' <summary>
    ''' Unlike LogXML, this StreamWriter is opened without append, so each call replaces
    ''' NewDebitResponseXML.txt with the latest debit reply.
    ''' </summary>
    Sub LogXMLDebit(ByVal fsXmlContent As String)

        Dim newfs As String = ConfigurationSettings.AppSettings("FolderLocation") & "/NewDebitResponseXML.txt"
        Dim sw_newfs As TextWriter = New StreamWriter(newfs)
        sw_newfs.WriteLine("------------------------------------------------------------------")
        sw_newfs.WriteLine(DateTime.Now)
        sw_newfs.WriteLine(fsXmlContent)
        sw_newfs.WriteLine("------------------------------------------------------------------")
        sw_newfs.Close()

    End Sub


    ''' <summary>
    ''' Returns the text of the first ActCode element anywhere under a root element named XML; for
    ''' example, &lt;XML&gt;&lt;ActCode&gt;000&lt;/ActCode&gt;&lt;/XML&gt; gives 000. If the XML is
    ''' malformed, the root has another name, or there is no ActCode, the result is an empty string.
    ''' A missing ActCode makes .InnerText throw on Nothing, and the Catch logs it.
    ''' </summary>
    Function GetCodeFromResponseXML(ByVal ResponseXML As String) As String
        Dim actcode As String = ""
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(ResponseXML)
            Dim xnList As XmlNodeList = doc.SelectNodes("XML")
            Dim actStatement As XmlElement
            For Each xn As XmlNode In xnList
                actStatement = CType(xn, XmlElement)
                actcode = actStatement.GetElementsByTagName("ActCode")(0).InnerText
            Next
        Catch ex As Exception
            objcom.WriteLogFile("GetCodeFromResponseXML: ", "", "0", ex.Message & " ResponseXML : " & ResponseXML & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
        Return actcode
    End Function

    ''' <summary>
    ''' Looks the order up in today's OrderwiseResponseCode file, whose lines are orderno|code.
    ''' Because the file name carries today's date, codes from earlier days are never found. When
    ''' the order appears on several lines, the last match wins.
    ''' </summary>
    Function GetOrderPreviousResponseCodeFromFile(ByVal Orderno As String) As String
        Dim actcode As String = ""
        ' Creating the folder and file here lets PassDebitInstruction and
        ' GetOrderPreviousResponseCodeFromDataset later append to the dated file. Both reach those
        ' appends only after this lookup has run.
        If Not IO.Directory.Exists(ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse") Then
            IO.Directory.CreateDirectory(ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse")
        End If
        If Not IO.File.Exists(ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse\OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt") Then
            ' A missing file is created empty, and the lookup returns an empty string at once.
            IO.File.AppendText(ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse\OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt").Close()
        Else
            Try

                Dim sr As StreamReader = New StreamReader(ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse\OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt")
                Dim fileStr As String = sr.ReadToEnd()
                ' Converting the two-character CR LF string to a Char keeps only CR, so the split
                ' is on CR alone. For example, 101|000 CR LF 102|116 CR LF splits into 101|000, LF
                ' 102|116 and a lone LF.
                Dim sDocLines() As String = fileStr.Split(New Char() {CType(vbCrLf, Char)})
                For Each sLine As String In sDocLines
                    Try
                        ' The LF left at the start of each line is removed before the exact
                        ' comparison; any line that throws is skipped by the inner Catch.
                        If (sLine.Split("|"c)(0).Replace(vbLf, "") = Orderno) Then
                            actcode = sLine.Split("|"c)(1)
                            objcom.WriteLogFile("GetOrderPreviousResponseCodeFromFile:1", "", "1", " Orderno : " & Orderno & ": Response:" & actcode & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                        End If
                    Catch ex As Exception
                        ' do nothing as a Blank/Nonexistent line(s) are encountered
                    End Try
                Next
                sr.Close()
            Catch ex As Exception

            End Try

        End If
        Return actcode
    End Function

    ''' <summary>
    ''' Searches every cache table for rows with this order number and returns their response code.
    ''' If no row holds a code but one kept its XML, the code is parsed again from that XML and
    ''' written back to the rows. Any non-empty result is appended to today's response file, so the
    ''' next file lookup finds it first.
    ''' </summary>
    Function GetOrderPreviousResponseCodeFromDataset(ByVal Orderno As String) As String
        Dim Actcode As String = ""
        Dim ResponseXML As String = ""
        Try
            objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:5", "", "5", " Dataset Table Count : " & dsorderprocess.Tables.Count.ToString() & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            For dtinc = 0 To dsorderprocess.Tables.Count - 1
                objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:dsloop:" & dtinc.ToString(), "", "6", " Dataset Table Count : " & dsorderprocess.Tables.Count.ToString() & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                For Each drOrderProcess As DataRow In dsorderprocess.Tables(dtinc).Select("OrderNo = " & Orderno.ToString())
                    ' Once a code is held, a later row with an empty code is ignored so it cannot
                    ' wipe it; otherwise the row's code replaces the held one. For example, rows
                    ' (000, XML a) then (empty, XML b) leave 000 and a.
                    If (Actcode <> "" And drOrderProcess("ResponseCode").ToString() = "") Then

                    Else
                        ' Both branches take the row's XML whenever it is non-empty, so the last
                        ' non-empty XML seen is kept.
                        If (ResponseXML = "" And drOrderProcess("ResponseXML").ToString() <> "") Then
                            ResponseXML = drOrderProcess("ResponseXML").ToString()
                        ElseIf (ResponseXML <> "" And drOrderProcess("ResponseXML").ToString() <> "") Then
                            ResponseXML = drOrderProcess("ResponseXML").ToString()
                        End If
                        Actcode = drOrderProcess("ResponseCode").ToString()
                    End If
                    objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:1" & dtinc.ToString(), "", "1", " Orderno : " & Orderno & ": Response:" & Actcode & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                Next
            Next
            objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:2", "", "2", " Orderno : " & Orderno & ": Response:" & Actcode & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")

            ' Parses the kept XML again and writes the result to every matching row of the
            ' OrderProcess table. If parsing still gives an empty string, those rows get an empty
            ' code.
            If Actcode = "" And ResponseXML <> "" Then
                Try


                    objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:3", "", "3", " Orderno : " & Orderno & ": ResponseXML:" & ResponseXML & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                    Actcode = GetCodeFromResponseXML(ResponseXML)
                    objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:3", "", "3", " Orderno : " & Orderno & ": Response:" & Actcode & "", ConfigurationSettings.AppSettings("ErrorLog"), "", "")

                    Dim drOrderProcessUpdate() As DataRow = dsorderprocess.Tables(OrderTableName).Select("OrderNo = " & Orderno.ToString())
                    Dim rowfindupdate As Integer
                    For rowfindupdate = 0 To drOrderProcessUpdate.Length - 1
                        Dim dr = drOrderProcessUpdate(rowfindupdate)
                        dr("ResponseXML") = ResponseXML
                        dr("ResponseCode") = Actcode
                    Next
                    dsorderprocess.Tables(OrderTableName).AcceptChanges()
                Catch ex As Exception
                    objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:0", "", "0", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                End Try
            End If
            Try
                ' Only a non-empty code is written, so this path never adds a line with an empty
                ' code to the file.
                If Actcode <> "" Then
                    Dim filesave As String = ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse\OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt"
                    Dim sw_newfs As TextWriter = New StreamWriter(filesave, True)
                    sw_newfs.NewLine = vbCrLf
                    sw_newfs.WriteLine(Orderno.ToString() & "|" & Actcode)
                    sw_newfs.Close()
                End If
            Catch ex As Exception
                objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset:7", "", "7", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            End Try
        Catch ex As Exception
            objcom.WriteLogFile("GetOrderPreviousResponseCodeFromDataset", "", "1", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
        Return Actcode

    End Function

    ''' <summary>
    ''' If a P packet already exists for the order, its code is read and nothing else happens: no
    ''' debit and no status update. Otherwise the code comes from today's response file, else the
    ''' cache, else a new debit through DebitInstruct. UpdateOrderStatus is then applied, so a
    ''' repeat run within the day reuses the earlier reply instead of debiting again.
    ''' </summary>
    Sub PassDebitInstruction(ByVal Narration As String, ByVal orderno As Integer, ByVal trantype As String, ByVal ODate As String)
        Try
            Dim ActCode As String = ""
            Dim dtpre As New DataTable
            Dim ResponseXML As String = ""
            Try
                ' A failing query is swallowed and leaves dtpre as the empty table created above,
                ' which counts as no stored packet.
                dtpre = objcom.GetTableBySqlQuery("Select * from hdr_mforder_PacketDetail with (nolock) where OrderNo ='" & Convert.ToString(orderno) & "' and PacketType='P'", "hdr_mforder_PacketDetail", 0)
            Catch ex As Exception
            End Try

            If dtpre.Rows.Count > 0 Then
                ResponseXML = dtpre.Rows(0)("PacketDetail").ToString()
                ActCode = GetCodeFromResponseXML(ResponseXML)
            Else
                ActCode = GetOrderPreviousResponseCodeFromFile(orderno.ToString())
                If ActCode = "" Then
                    ActCode = GetOrderPreviousResponseCodeFromDataset(orderno.ToString())
                    ' In VB string comparison Nothing equals an empty string, so this is also true
                    ' when the cache returned an empty string.
                    If (ActCode = Nothing) Then
                        Dim Amount As Decimal = OrderAmount
                        ' The order amount is scaled by 100 to whole paise, so 1500.5 becomes 150050.
                        If (Amount > 0) Then
                            Amount = Decimal.Truncate(Amount * 100)
                        End If
                        objcom.WriteLogFile("LI Amount", "", "", "LI Amount = " & Convert.ToString(Amount), ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                        Dim objDebitIns = New DebitInstruct
                        ResponseXML = objDebitIns.PassDebitInstruct(AccountNo, Convert.ToString(Amount), Narration, orderno, ODate, objcon)
                        objDebitIns = Nothing
                        Try
                            ' Any exception in this block is swallowed and leaves ActCode as last
                            ' set. The packet insert and status update below still run.
                            ActCode = GetCodeFromResponseXML(ResponseXML)

                            Try

                                ' The first debit of a window creates the table with three string
                                ' columns and adds a row. Later debits update the rows for the
                                ' same order number or add one, so each order keeps a single
                                ' entry.
                                If dsorderprocess.Tables.Count = 0 Then
                                    dsorderprocess.Tables.Add(OrderTableName)
                                    dsorderprocess.Tables(OrderTableName).Columns.Add("OrderNo", Type.GetType("System.String"))
                                    dsorderprocess.Tables(OrderTableName).Columns.Add("ResponseXML", Type.GetType("System.String"))
                                    dsorderprocess.Tables(OrderTableName).Columns.Add("ResponseCode", Type.GetType("System.String"))

                                    Dim row As DataRow
                                    row = dsorderprocess.Tables("OrderProcess").NewRow()
                                    row("OrderNo") = orderno.ToString()
                                    row("ResponseXML") = ResponseXML
                                    row("ResponseCode") = ActCode
                                    dsorderprocess.Tables("OrderProcess").Rows.Add(row)
                                Else

                                    Dim dvOrderProcess As New DataView(dsorderprocess.Tables(OrderTableName))
                                    dvOrderProcess.RowFilter = "OrderNo = " & orderno.ToString()
                                    If dvOrderProcess.Count > 0 Then
                                        Dim drOrderProcessUpdate() As DataRow = dsorderprocess.Tables(OrderTableName).Select("OrderNo = " & orderno.ToString())
                                        For rowfindupdate = 0 To drOrderProcessUpdate.Length - 1
                                            Dim dr = drOrderProcessUpdate(rowfindupdate)
                                            dr("ResponseXML") = ResponseXML
                                            dr("ResponseCode") = ActCode
                                        Next
                                    Else
                                        Dim row As DataRow
                                        row = dsorderprocess.Tables("OrderProcess").NewRow()
                                        row("OrderNo") = orderno.ToString()
                                        row("ResponseXML") = ResponseXML
                                        row("ResponseCode") = ActCode
                                        dsorderprocess.Tables("OrderProcess").Rows.Add(row)
                                    End If
                                End If
                                dsorderprocess.Tables(OrderTableName).AcceptChanges()
                            Catch ex As Exception
                            End Try

                            ' The line is written even when ActCode is empty. An orderno| line
                            ' then makes the file lookup return an empty string, the same as an
                            ' absent order.
                            Dim filesave As String = ConfigurationSettings.AppSettings("FolderLocation") & "OrderwiseResponse\OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt"
                            ' Lines end in CR LF on every platform, as GetOrderPreviousResponseCodeFromFile splits them.
                            Dim sw_newfs As TextWriter = New StreamWriter(filesave, True)
                            sw_newfs.NewLine = vbCrLf
                            sw_newfs.WriteLine(orderno.ToString() & "|" & ActCode)
                            sw_newfs.Close()

                            LogXMLDebit(ResponseXML)
                        Catch ex As Exception
                        End Try

                        ' Single quotes are doubled so the type and reply stay inside the SQL
                        ' string literals. This P packet is what the first check in a later call
                        ' finds, so after this insert the order is no longer debited or updated by
                        ' this method.
                        objcom.ExecQuiery("uspInsertMFOrderPacketDetail @OrderNo='" & Convert.ToString(orderno) & "',@OrderDate='" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss.ff") & "', @Transactiontype='" & trantype.Replace("'", "''") & "' ,@PacketType='P' ,@PacketDetail= '" & ResponseXML.Replace("'", "''") & "',@ApplicationType='SIP Recurring Service',@Source='MF'")
                    End If
                End If
                ' Reached from the file, cache and new-debit paths, but not when a P packet
                ' already existed.
                UpdateOrderStatus(ActCode, orderno)
            End If

        Catch ex As Exception
            objcom.WriteLogFile("PassDebitInstruction", "", "0", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Maps code 000 to status A and 116 to C. Every other code, including an empty one and 999
    ''' from a failed transfer, gives N and is logged with the current AccountNo.
    ''' </summary>
    Private Sub UpdateOrderStatus(ByVal responseCode As String, ByVal orderno As Integer)


        If responseCode = "000" Then
            objcom.ExecQuiery("usp_update_mforder_portal @status='A',@responsecode='" & responseCode.Replace("'", "''") & "',@orderno=" & Convert.ToString(orderno))
        ElseIf responseCode = "116" Then


            objcom.ExecQuiery("usp_update_mforder_portal @status='C',@responsecode='" & responseCode.Replace("'", "''") & "',@orderno=" & Convert.ToString(orderno))
        Else


            objcom.ExecQuiery("usp_update_mforder_portal @status='N',@responsecode='" & responseCode.Replace("'", "''") & "',@orderno=" & Convert.ToString(orderno))
            objcom.WriteLogFile("Transaction Unsucessful for Account " & AccountNo.ToString, "", "0", " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        End If

    End Sub

    ''' <summary>
    ''' Asks the core banking library for the balance, using a new command from Common. It returns 0
    ''' when the library reports Failure or throws, so with the cash check on, any positive order
    ''' amount then fails the balance test and the order is left unchanged.
    ''' </summary>
    Private Function GetBankBalance(ByVal strUCCCode As String, ByVal strBankAccountNo As String, ByVal strUser As String) As Decimal

        Dim decAccountBalance As Decimal = Decimal.Zero
        Dim strError As String = ""
        objSQLCom = objcom.GetCommandObject()

        Try

            objCoreBanking = New CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration(intIntegrationID, objSQLCom)
            decAccountBalance = objCoreBanking.BalanceEnquiry(strUCCCode, strBankAccountNo, strUser, intIntegrationStatus, strError)

            If (intIntegrationStatus = CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuIntegrationStatus.Failure) Then
                objcom.WriteLogFile("GetBankBalance", "", "0", " Source : " & "GetBankBalance Failure:", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                decAccountBalance = 0
            End If

            objcom.WriteLogFile("GetBankBalance", "", "0", " Source : " & "GetBankBalance Success:", ConfigurationSettings.AppSettings("ErrorLog"), "", "")

        Catch ex As Exception
            objcom.WriteLogFile("GetBankBalance", "", "0", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
        Finally
            objcom.DisposeCommandObject(objSQLCom)
        End Try

        Return decAccountBalance

    End Function

    ''' <summary>
    ''' PMSClient E sends the order at stage Processed and P at stage Confirmed. Any other flag, or
    ''' an integration ID of zero or less, sends nothing. In that case the result depends on the
    ''' status field as it was before this call. False is returned only for a Failure status or an
    ''' exception.
    ''' </summary>
    Private Function MoneyTransferSBI(ByVal orderno As Long, ByVal pmsclient As String, ByVal userid As String) As Boolean
        Dim strError As String = ""
        Try

            objSQLCom = objcom.GetCommandObject()

            If (intIntegrationID > 0) Then
                objCoreBanking = New CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration(intIntegrationID, objSQLCom)
                If (pmsclient = "E") Then
                    objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking Start Exe:" & strError, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                    objCoreBanking.ProcessOrderInCoreBanking("MF", orderno, CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuOrderStage.Processed, 0, 0, userid, intIntegrationStatus, strError)
                    objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking End Exe:" & strError, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                Else
                    If (pmsclient = "P") Then
                        objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking Start POA:" & strError, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                        objCoreBanking.ProcessOrderInCoreBanking("MF", orderno, CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuOrderStage.Confirmed, 0, 0, userid, intIntegrationStatus, strError)
                        objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking End POA:" & strError, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                    End If
                End If
            End If

            If (intIntegrationStatus = CoreBankingIntegrationLib.CoreBankingIntegrationLib.clsCoreBankingIntegration.enuIntegrationStatus.Failure) Then
                objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking Failure:" & strError, ConfigurationSettings.AppSettings("ErrorLog"), "", "")
                Return False
            End If

            objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", " Source : " & "ProcessOrderInCoreBanking Success:", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            Return True
        Catch ex As Exception
            objcom.WriteLogFile("ProcessOrderInCoreBanking", "", "0", ex.Message & " Source : ", ConfigurationSettings.AppSettings("ErrorLog"), "", "")
            Return False
        Finally
            objcom.DisposeCommandObject(objSQLCom)
        End Try

    End Function

End Class
