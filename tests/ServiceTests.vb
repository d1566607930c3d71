' Drives Service1 as the program runs it (OnStart, and the timer's OnTimedEvent that reaches
' SaveSIPOrder) against PostgreSQL through stubs/SqlServerStub and the bank switch stand-in.
Imports System.Configuration
Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports NUnit.Framework

''' <summary>
''' All tests share one database, today's response file, the request log and the balances held by
''' the running switch stub. Those balances are never reset here, so every balance check reads the
''' balance before the tick and compares the difference.
''' </summary>
<TestFixture>
Public Class ServiceTests
    ''' <summary>
    ''' Static is included because Setting reads ConfigurationManager's static configSystem field.
    ''' The other flags reach Service1's private OnStart, OnTimedEvent, wip and oTimer.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' Both numbers must be accounts in the switch stub's accounts file. RichAccount must cover
    ''' every debit made from it in a run, the largest being 100000.01. PoorAccount must hold less
    ''' than 5000, the amount that is expected to be refused with 116.
    ''' </summary>
    Private Const RichAccount As String = "100010001000"
    Private Const PoorAccount As String = "100010002000"
    Private strFolder As String
    Private strResponseFile As String

    ''' <summary>
    ''' Runs before every test. The settings are put back because Setting changes them for the whole
    ''' process. Every order and packet is deleted and every mst_parameter value becomes '0'. The
    ''' files are deleted so each assertion on their text sees only what this test wrote.
    ''' </summary>
    <SetUp>
    Public Sub ResetOrdersFilesAndSettings()
        strFolder = ConfigurationSettings.AppSettings("FolderLocation")
        ' ReadFrom 1 sends debits through the switch on TRAN_PORT 15055, where the switch stub is
        ' expected to listen. Hours 0 to HoursTo 24 keeps the whole day inside the hours window.
        Setting("ReadFrom", "1") : Setting("Hours", "0") : Setting("HoursTo", "24") : Setting("TRAN_PORT", "15055")
        Sql("delete from hdr_mforder; delete from hdr_mforder_PacketDetail; update mst_parameter set ParaValue = '0'")
        Directory.CreateDirectory(Path.Combine(strFolder, "OrderwiseResponse"))
        ' The name carries today's date as ddMMyyyy, the file that the program appends order codes
        ' to.
        strResponseFile = Path.Combine(strFolder, "OrderwiseResponse", "OrderwiseResponseCode" & Date.Now.ToString("ddMMyyyy") & ".txt")
        ' RequestXML.txt is joined by plain concatenation, so FolderLocation is expected to end
        ' with a path separator. File.Delete does nothing when a file is absent.
        For Each strFile As String In {strResponseFile, strFolder & "RequestXML.txt", ConfigurationSettings.AppSettings("ErrorLog")}
            File.Delete(strFile)
        Next
    End Sub

    ''' <summary>
    ''' Starts the service the way the program does, with OnStart called through reflection and no
    ''' arguments. The test then polls for the result instead of ticking by hand.
    ''' </summary>
    <Test>
    Public Sub StartTicksAtOnceAndOnlyInsideTheHoursWindow()
        ' With ReadFrom 2 the order is expected to be accepted through a dummy debit, with no
        ' reply code.
        Setting("ReadFrom", "2")
        Dim intOrder As Integer = AddOrder(RichAccount, 10D)
        Dim svc As New Service1()
        GetType(Service1).GetMethod("OnStart", Hidden).Invoke(svc, New Object() {New String() {}})
        Dim dtmUntil As Date = Date.Now.AddSeconds(30)
        ' Polls every 100 ms until the order leaves the pending status and the wip flag is clear.
        ' It gives up after 30 seconds, so a service that never ticks fails the assertion rather
        ' than hanging the run.
        While (Status(intOrder) = "P|" OrElse CBool(GetType(Service1).GetField("wip", Hidden).GetValue(svc))) AndAlso Date.Now < dtmUntil
            Threading.Thread.Sleep(100)
        End While
        ' Disposing the timer stops further ticks, so none can race with the manual tick below.
        CType(GetType(Service1).GetField("oTimer", Hidden).GetValue(svc), Threading.Timer).Dispose()
        Assert.AreEqual("A|", Status(intOrder))
        Assert.AreEqual("R:<XML><Message>Dummy debit</Message></XML> P:<XML><Message>Dummy debit</Message></XML>", Packets(intOrder))

        ' With Hours 0 and HoursTo 0 no time of day falls inside the window. The tick is therefore
        ' expected to leave the new order pending and write no packets.
        Setting("HoursTo", "0")
        Dim intLater As Integer = AddOrder(RichAccount, 10D)
        Tick(svc)
        Assert.AreEqual("P|", Status(intLater))
        Assert.AreEqual("", Packets(intLater))
    End Sub

    <Test>
    Public Sub OrderWithoutBankAccountGetsPacketsAndKeepsItsStatus()
        ' An empty account number is expected to write both packets with the default-account
        ' message and to leave the status pending.
        Dim intOrder As Integer = AddOrder("", 10D)
        Tick(New Service1())
        Assert.AreEqual("P|", Status(intOrder))
        Assert.AreEqual("R:<XML><Message>Default bank account is not updated</Message></XML> P:<XML><Message>Default bank account is not updated</Message></XML>", Packets(intOrder))
    End Sub

    <Test>
    Public Sub DebitThroughTheSwitchAcceptsTheOrderAndRecordsItsReplies()
        Dim decBefore As Decimal = SwitchBalance(RichAccount)
        ' A lakh with paise is sent whole, and markup in the narration is escaped.
        Dim intOrder As Integer = AddOrder(RichAccount, 100000.01D)
        ' The ampersand checks that the narration built from lname is XML-escaped in the debit
        ' request.
        Sql("update hdr_mforder set lname = 'Rao & Sons' where OrderNo = @OrderNo", "@OrderNo", intOrder)
        Tick(New Service1())
        Assert.AreEqual("A|000", Status(intOrder))
        Assert.AreEqual(decBefore - 100000.01D, SwitchBalance(RichAccount))
        ' 100000.01 goes out as TRANAMT 10000001, the amount times 100 with no point. The stub
        ' divides by 100 again, which gives the fall of 100000.01 checked above. The narration
        ' reads S-, then the escaped lname, then -P1- from the Productcode that AddOrder sets.
        StringAssert.IsMatch("^R:<XML><MessageType DEFAULT=""1200"".*<ProcCode [^>]*>480000</ProcCode><TRANAMT [^>]*>10000001</TRANAMT>.*>S-Rao &amp; Sons-P1-.*</XML> P:<XML>.*<ActCode>000</ActCode></XML>$", Packets(intOrder))
        ' Today's response file gets a line of order number and reply code, such as 42|000.
        StringAssert.Contains(intOrder.ToString() & "|000", File.ReadAllText(strResponseFile))
        ' Asha Rao must be RichAccount's name in the stub's accounts file. The name reaches
        ' RequestXML.txt from the balance reply.
        StringAssert.Contains("<AccountName>Asha Rao</AccountName>", File.ReadAllText(strFolder & "RequestXML.txt"))
        StringAssert.Contains("| GetBalance Executed |", File.ReadAllText(ConfigurationSettings.AppSettings("ErrorLog")))
    End Sub

    ''' <summary>
    ''' The stub answers 116 when the amount exceeds the balance and 114 for any account missing
    ''' from its file, which covers both the unknown and the three-digit number. 116 is expected to
    ''' give status C and 114 status N, and PoorAccount must keep its balance.
    ''' </summary>
    <Test>
    Public Sub ReplyCodeSetsTheStatusOfShortAndUnknownAccounts()
        Dim decBefore As Decimal = SwitchBalance(PoorAccount)
        Dim intShort As Integer = AddOrder(PoorAccount, 5000D)
        Dim intUnknown As Integer = AddOrder("999999999999", 10D)
        Dim intTooShort As Integer = AddOrder("123", 10D)
        Tick(New Service1())
        Assert.AreEqual("C|116", Status(intShort))
        Assert.AreEqual("N|114", Status(intUnknown))
        Assert.AreEqual("N|114", Status(intTooShort))
        Assert.AreEqual(decBefore, SwitchBalance(PoorAccount))
    End Sub

    ''' <summary>
    ''' Uses one Service1 for four ticks. After the first tick the status is pushed back to pending
    ''' three times, each time with different evidence of the debit left behind.
    ''' </summary>
    <Test>
    Public Sub OrderIsNotDebitedTwice()
        Dim decBefore As Decimal = SwitchBalance(RichAccount)
        Dim intOrder As Integer = AddOrder(RichAccount, 20D)
        Dim svc As New Service1()
        Tick(svc)
        ' Due again: its P packet stops the debit and leaves the status as it is.
        Sql("update hdr_mforder set Status = 'P' where OrderNo = @OrderNo", "@OrderNo", intOrder)
        Tick(svc)
        Assert.AreEqual("P|000", Status(intOrder))
        ' Without the packet, today's response file gives the code; without the file too, the cache.
        For Each blnDropFile As Boolean In {False, True}
            Sql("delete from hdr_mforder_PacketDetail where OrderNo = @OrderNo; update hdr_mforder set Status = 'P', ResponseCode = null where OrderNo = @OrderNo", "@OrderNo", intOrder)
            If blnDropFile Then File.Delete(strResponseFile)
            Tick(svc)
            Assert.AreEqual("A|000", Status(intOrder))
        Next
        ' Four ticks produce only one fall of 20 in the switch balance.
        Assert.AreEqual(decBefore - 20D, SwitchBalance(RichAccount))
    End Sub

    ''' <summary>
    ''' Nothing is expected to listen on port 15999, so GetAccBalance catches the connection failure
    ''' and returns its integration-off message. That message goes into both packets, with status N
    ''' and no code.
    ''' </summary>
    <Test>
    Public Sub DebitWithTheSwitchDownRecordsThatIntegrationIsOff()
        Setting("TRAN_PORT", "15999")
        Dim intOrder As Integer = AddOrder(RichAccount, 10D)
        Tick(New Service1())
        Assert.AreEqual("N|", Status(intOrder))
        ' Contains rather than AreEqual, so packets written after these two do not fail the test.
        StringAssert.Contains("R:<XML><Message>Finacle integration is off</Message></XML> P:<XML><Message>Finacle integration is off</Message></XML>", Packets(intOrder))
    End Sub

    <Test>
    Public Sub IntegrationThirteenGoesThroughTheCoreBankingLibrary()
        ' ParaValue 13 makes the service debit through the core-banking library against
        ' cbs_account, where CB1 starts at 1000 and CB2 at 5.
        Sql("update mst_parameter set ParaValue = '13'; delete from cbs_transaction; delete from cbs_account; insert into cbs_account values ('CB1', 'Asha Rao', 1000), ('CB2', 'Vikram Shah', 5)")
        Dim intEnough As Integer = AddOrder("CB1", 300D, 1, "E")
        Dim intShort As Integer = AddOrder("CB2", 300D, 1, "E")
        Dim intUnknown As Integer = AddOrder("CB9", 10D, 0, "E")
        Dim intConfirmed As Integer = AddOrder("CB2", 300D, 0, "P")
        Tick(New Service1())
        Assert.AreEqual("A|000", Status(intEnough))
        ' CB2 holds 5, below 300, so the library's balance check fails and the order is expected
        ' to stay pending with no code.
        Assert.AreEqual("P|", Status(intShort))
        Assert.AreEqual("N|999", Status(intUnknown))
        Assert.AreEqual("A|000", Status(intConfirmed))
        ' CB1 ends at 700 because 1000 − 300 = 700. CB2 keeps 5: its short order was refused and
        ' its confirmed order only records the confirmation. The two decimals come from the
        ' column's scale.
        Assert.AreEqual("700.00 5.00", Join(Sql("select Balance from cbs_account order by AccountNo"), " "))
        ' Only the two successful library calls leave rows, because a failed check exits before
        ' the insert.
        Assert.AreEqual(intEnough & ":Processed " & intConfirmed & ":Confirmed", Join(Sql("select OrderNo || ':' || Stage from cbs_transaction order by TranID"), " "))
    End Sub

    ' The program reads its settings through ConfigurationSettings; under Mono they are held in the
    ' configuration system's Configuration object, which is changed here.
    Private Shared Sub Setting(ByVal strKey As String, ByVal strValue As String)
        ' The key must already exist in the configuration file. Settings gives Nothing for an
        ' unknown key, and the assignment then throws.
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", Hidden).GetValue(Nothing)
        CType(system.GetType().GetField("cfg", Hidden).GetValue(system), Configuration).AppSettings.Settings(strKey).Value = strValue
    End Sub

    ''' <summary>
    ''' Calls OnTimedEvent directly with a null state, running one tick on the test thread instead
    ''' of waiting for the timer.
    ''' </summary>
    Private Shared Sub Tick(ByVal svc As Service1)
        GetType(Service1).GetMethod("OnTimedEvent", Hidden).Invoke(svc, New Object() {Nothing})
    End Sub

    ''' <summary>
    ''' Opens a new SqlClient connection for every call, which goes through the SQL Server stub to
    ''' PostgreSQL. That is why PostgreSQL syntax such as returning and || works here. Parameter
    ''' names are passed with their @. Only the first result set is loaded, and statements without
    ''' rows give an empty table.
    ''' </summary>
    Private Shared Function Sql(ByVal strSql As String, ByVal ParamArray nameValues() As Object) As DataTable
        Using con As New SqlConnection(ConfigurationSettings.AppSettings("DbConnectionStringMain")), cmd As New SqlCommand(strSql, con)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                cmd.Parameters.AddWithValue(nameValues(i).ToString(), nameValues(i + 1))
            Next
            con.Open()
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Private Shared Function Join(ByVal table As DataTable, ByVal strSeparator As String) As String
        ' Takes the first column of each row, formatted in invariant culture so decimals keep a
        ' point whatever the machine's culture.
        Return String.Join(strSeparator, table.Rows.Cast(Of DataRow).Select(Function(row) Convert.ToString(row(0), CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Fixes the client, product, narration and plan values, and leaves CheckClientCash and
    ''' PMSClient to the caller because the core-banking test varies them. It returns the OrderNo
    ''' that PostgreSQL generates.
    ''' </summary>
    Private Shared Function AddOrder(ByVal strAccount As String, ByVal decAmount As Decimal, Optional ByVal intCheckCash As Integer = 0, Optional ByVal strPMSClient As String = "E") As Integer
        Return CInt(Sql("insert into hdr_mforder (SystematicAmount, bankaccountno, ClientCode, EnteredBy, SystematicCode, ClientUCC, PMSClient, CheckClientCash, sipstpswp, lname, Productcode) " &
                        "values (@Amount, @Account, 'C1', 'admin', 7, 'UCC1', @PMSClient, @CheckCash, 'I', 'Rao', 'P1') returning OrderNo",
                        "@Amount", decAmount, "@Account", strAccount, "@PMSClient", strPMSClient, "@CheckCash", intCheckCash).Rows(0)(0))
    End Function

    ' The order's status and response code, as "A|000".
    Private Shared Function Status(ByVal intOrder As Integer) As String
        ' A null ResponseCode becomes empty, so an order with no code reads as P|.
        Return Join(Sql("select Status || '|' || coalesce(ResponseCode, '') from hdr_mforder where OrderNo = @OrderNo", "@OrderNo", intOrder), "")
    End Function

    ' The order's packets in the order they were written, as "R:detail P:detail".
    Private Shared Function Packets(ByVal intOrder As Integer) As String
        ' Sorting by PacketID puts the R packet, written first, ahead of the P packet.
        Return Join(Sql("select PacketType || ':' || coalesce(PacketDetail, '') from hdr_mforder_PacketDetail where OrderNo = @OrderNo order by PacketID", "@OrderNo", intOrder), " ")
    End Function

    ''' <summary>
    ''' Asks the switch with amount 0 and order 0. The stub formats 1000 as +000000001000.00, and
    ''' Decimal.Parse accepts the leading sign, giving 1000. When the switch is down, the reply has
    ''' no AvailableBalance node and this throws.
    ''' </summary>
    Private Shared Function SwitchBalance(ByVal strAccount As String) As Decimal
        Dim reply As New XmlDocument
        reply.LoadXml(New GetBalance().GetAccBalance(strAccount, "0", 0, Date.Now))
        Return Decimal.Parse(reply.SelectSingleNode("/XML/AddnDataPvt48/ActBalance/AvailableBalance").InnerText, CultureInfo.InvariantCulture)
    End Function

End Class
