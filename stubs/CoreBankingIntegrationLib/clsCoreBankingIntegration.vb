' Stand-in for the core-banking integration library, which is not to be had here. It keeps its
' accounts in the cbs_account table of corebanking.sql and works through the SqlCommand it is handed.
Namespace CoreBankingIntegrationLib

    Public Class clsCoreBankingIntegration

        Public Enum enuIntegrationStatus
            Success
            Failure
        End Enum

        Public Enum enuOrderStage
            Processed
            Confirmed
        End Enum

        Private intIntegrationID As Integer
        Private objCommand As SqlCommand

        Public Sub New(ByVal integrationID As Integer, ByVal command As SqlCommand)
            intIntegrationID = integrationID
            objCommand = command
        End Sub

        Public Function BalanceEnquiry(ByVal strUCCCode As String, ByVal strAccountNo As String, ByVal strUser As String, ByRef status As enuIntegrationStatus, ByRef strError As String) As Decimal
            Dim balance As Object = Execute("select Balance from cbs_account where AccountNo = @AccountNo", "AccountNo", strAccountNo)
            If balance Is Nothing Then
                status = enuIntegrationStatus.Failure
                strError = "Account " & strAccountNo & " not found"
                Return 0
            End If
            status = enuIntegrationStatus.Success
            strError = ""
            Return Convert.ToDecimal(balance)
        End Function

        ''' <summary>
        ''' At Processed the order's amount is taken from the order's account; at Confirmed the
        ''' confirmation is recorded. Either stage is kept in cbs_transaction.
        ''' </summary>
        Public Sub ProcessOrderInCoreBanking(ByVal strModule As String, ByVal lngOrderNo As Long, ByVal stage As enuOrderStage, ByVal decCharges As Decimal, ByVal decTax As Decimal, ByVal strUser As String, ByRef status As enuIntegrationStatus, ByRef strError As String)
            Dim strAccountNo As String = Convert.ToString(Execute("select bankaccountno from hdr_mforder where OrderNo = @OrderNo", "OrderNo", lngOrderNo))
            Dim decAmount As Decimal = Convert.ToDecimal(Execute("select SystematicAmount from hdr_mforder where OrderNo = @OrderNo", "OrderNo", lngOrderNo))
            Dim strCheck As String = "select count(*) from cbs_account where AccountNo = @AccountNo"
            If stage = enuOrderStage.Processed Then strCheck &= " and Balance >= @Amount"
            If Convert.ToInt32(Execute(strCheck, "AccountNo", strAccountNo, "Amount", decAmount)) = 0 Then
                status = enuIntegrationStatus.Failure
                strError = "Account " & strAccountNo & " not found or balance below " & decAmount.ToString()
                Exit Sub
            End If
            If stage = enuOrderStage.Processed Then
                Execute("update cbs_account set Balance = Balance - @Amount where AccountNo = @AccountNo", "AccountNo", strAccountNo, "Amount", decAmount)
            End If
            Execute("insert into cbs_transaction (OrderNo, Stage, AccountNo, Amount, UserID) values (@OrderNo, @Stage, @AccountNo, @Amount, @UserID)", "OrderNo", lngOrderNo, "Stage", stage.ToString(), "AccountNo", strAccountNo, "Amount", decAmount, "UserID", strUser)
            status = enuIntegrationStatus.Success
            strError = ""
        End Sub

        ' Runs one statement with its parameters given as name and value pairs; returns the first value.
        Private Function Execute(ByVal strSql As String, ByVal ParamArray nameValues() As Object) As Object
            objCommand.CommandText = strSql
            objCommand.Parameters.Clear()
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                If strSql.Contains("@" & nameValues(i).ToString()) Then objCommand.Parameters.AddWithValue("@" & nameValues(i).ToString(), nameValues(i + 1))
            Next
            Return objCommand.ExecuteScalar()
        End Function

    End Class

End Namespace
