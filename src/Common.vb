' Runs SQL text against the database named by the DbConnectionStringMain app setting and appends
' error lines to a log file. Each query method opens its own connection from that setting and
' passes the SQL through sqlInjectionQueryCheck first. Any failure is rethrown as an
' ApplicationException that carries the original exception's full text. GetCommandObject and
' DisposeCommandObject form a pair: the first returns a command on an open connection set to read
' uncommitted, and the caller hands that command to the second to close the connection, as
' ExecScalerString does.
Imports System.Data.SqlClient
Imports System.Data

Public Class Common

    ''' <summary>
    ''' Reassigned by each query method with a new connection; ExecQuiery and GetTableBySqlQuery set
    ''' it back to Nothing when they finish.
    ''' </summary>
    Dim objcon As SqlConnection
    ''' <summary>
    ''' Holds the command last built by GetCommandObject, which ExecScalerString fills with its own
    ''' SQL.
    ''' </summary>
    Dim cmdDAL As New SqlCommand

    Public Function ExecQuiery(ByVal strSQL As String) As Integer

        Dim dbcmd As New SqlCommand

        Try
            objcon = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("DbConnectionStringMain"))
            objcon.Open()

            strSQL = sqlInjectionQueryCheck(strSQL)

            With dbcmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            dbcmd.Connection = objcon

            ExecQuiery = dbcmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString())
        Finally
            dbcmd.Dispose()
            ' Runs on success and on failure; the guard covers a failure before the connection
            ' object was created.
            If objcon IsNot Nothing Then objcon.Close()
            objcon = Nothing
        End Try
    End Function

    Private Function sqlInjectionQueryCheck(ByVal query As String) As String
        Try
            ' Each pattern matches a whole single-quoted literal first and puts it back unchanged
            ' through $1, so only -- or ; outside quotes is removed. Example: select 'a;b'; x
            ' becomes select 'a;b' x.
            query = System.Text.RegularExpressions.Regex.Replace(query, "('[^']*')|--", "$1")
            query = System.Text.RegularExpressions.Regex.Replace(query, "('[^']*')|;", "$1")
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
        End Try

        ' If a replacement throws, the Catch blocks swallow it and the text as it stood at that
        ' point is returned.
        Return query
    End Function

    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal strTableName As String, Optional ByVal commandtimeout As Double = 0) As DataTable
        Dim dbCmd As New SqlCommand
        Dim dbAdapter As SqlDataAdapter
        Dim dbDset As DataSet
        Dim tblResult As New DataTable

        Try
            objcon = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("DbConnectionStringMain"))

            strSql = sqlInjectionQueryCheck(strSql)

            dbCmd = New SqlCommand(strSql)
            dbCmd.Connection = objcon
            ' The default of zero lets the command run with no time limit.
            dbCmd.CommandTimeout = commandtimeout

            dbAdapter = New SqlDataAdapter(dbCmd)
            dbDset = New DataSet

            ' The connection is not opened here; Fill opens it for the read and closes it again
            ' because it was closed on entry.
            dbAdapter.Fill(dbDset, strTableName)

            tblResult = dbDset.Tables(strTableName)

            GetTableBySqlQuery = tblResult

        Catch ex1 As System.Threading.ThreadAbortException
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString())
        Finally
            ' Only drops the reference; Fill has already closed the connection.
            objcon = Nothing
        End Try

    End Function

    Public Function GetCommandObject() As SqlCommand
        Try
            objcon = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("DbConnectionStringMain"))
            objcon.Open()

            cmdDAL = New SqlCommand
            cmdDAL.Connection = objcon
            ' Zero removes the time limit for the SET statement and for whatever the caller runs
            ' next on this command.
            cmdDAL.CommandTimeout = 0
            cmdDAL.CommandType = CommandType.Text
            ' The isolation level stays on the open session, so later statements on this
            ' connection, such as the one ExecScalerString puts in the same command, read
            ' uncommitted data.
            cmdDAL.CommandText = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED"

            cmdDAL.ExecuteNonQuery()
            ' The connection stays open; the caller must pass this command to
            ' DisposeCommandObject.
            Return cmdDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString())
        End Try
    End Function

    Public Sub DisposeCommandObject(ByRef oCommParam As SqlCommand)
        Try
            ' Does nothing when the command or its connection is Nothing.
            If IsNothing(oCommParam) = False AndAlso IsNothing(oCommParam.Connection) = False Then
                oCommParam.Connection.Close()
                oCommParam.Dispose()
                oCommParam.Connection.Dispose()
            End If
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString())
        End Try
    End Sub

    Public Function ExecScalerString(ByVal strSQL As String) As String
        Try
            cmdDAL = GetCommandObject()
            strSQL = sqlInjectionQueryCheck(strSQL)

            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            ' ExecuteScalar yields the first column of the first row, or Nothing when no row comes
            ' back.
            Return CType(cmdDAL.ExecuteScalar, String)
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString())
        Finally
            ' Runs on success and on failure, closing the connection that GetCommandObject opened.
            DisposeCommandObject(cmdDAL)
        End Try

    End Function

    Public Function CoreBankingIntegration() As Integer
        Dim ParaValue As Integer
        ' Val reads the leading digits of the returned text and gives 0 when there are none, so an
        ' empty result counts as 0.
        ParaValue = Val(ExecScalerString("Select dbo.ufn_GetParaValueByParaCode('FAW_MWICoreBankingIntegration_Order_0032', 'DEVFA')"))
        Return ParaValue
    End Function

    ''' <summary>
    ''' Appends a dated line to the log file, the 5th argument or, when that is empty, the 7th. A
    ''' failed write is swallowed so that logging never stops an order.
    ''' </summary>
    Public Sub WriteLogFile(ByVal strFunctionName As String, ByVal strStackTrace As String, ByVal strErrNumber As String, ByVal strMessage As String, ByVal strLogFile As String, ByVal strDetail As String, ByVal strAltLogFile As String)
        Try
            If strLogFile = "" Then strLogFile = strAltLogFile
            If strLogFile = "" Then Exit Sub
            ' Locking on the Common type makes appends from every instance in the process take
            ' turns, so concurrent lines do not interleave.
            SyncLock GetType(Common)
                ' Writes one line: the time as dd/MM/yyyy HH:mm:ss, then the function, error
                ' number, message, detail and stack trace, separated by " | ".
                File.AppendAllText(strLogFile, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " | " & strFunctionName & " | " & strErrNumber & " | " & strMessage & " | " & strDetail & " | " & strStackTrace & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class
