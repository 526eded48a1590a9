Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.RendaVik.MachPanel.DBCore
    ''' <summary>
    ''' The panel database connection, read from the "PanelDB" connection string, and the command
    ''' helpers the data layer shares. A member given a command runs on that command's connection
    ''' and transaction; given Nothing, it uses a connection of its own.
    ''' </summary>
    Public Class General
        ''' <summary>
        ''' Each call returns a new, unopened connection built from the "PanelDB" connection string,
        ''' and the caller opens and closes it; when that connection string is absent from the
        ''' configuration, the lookup yields Nothing and reading ConnectionString throws.
        ''' </summary>
        Public Shared Function GetConnection() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("PanelDB").ConnectionString)
        End Function

        ''' <summary>
        ''' A Nothing connection is ignored, and closing a connection that is already closed raises
        ''' no error, so this can sit in a Finally block whether or not the open succeeded.
        ''' </summary>
        Public Shared Sub CloseConnection(ByVal Cn As SqlConnection)
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Sub

        ''' <summary>Values come as name, value pairs: "@Id", 5, "@Name", "x".</summary>
        Friend Shared Function NewCommand(ByVal Cmd As SqlCommand, ByVal Sql As String, ByVal Values() As Object) As SqlCommand
            ' With a caller's command that has a connection, the new command shares its connection
            ' and transaction, so the statement joins that transaction. Otherwise it gets an
            ' unopened connection of its own, which GetReader and Execute open and
            ' SqlDataAdapter.Fill opens and closes.
            Dim NewCmd As New SqlCommand(Sql)
            If Cmd IsNot Nothing AndAlso Cmd.Connection IsNot Nothing Then
                NewCmd.Connection = Cmd.Connection
                NewCmd.Transaction = Cmd.Transaction
            Else
                NewCmd.Connection = GetConnection()
            End If
            ' Values are read in pairs. For example, ("@Id", 5, "@Name", Nothing) gives i = 0 and
            ' 2, which adds @Id = 5 and @Name = DBNull. An empty array adds nothing, and an odd
            ' count throws on Values(i + 1).
            For i As Integer = 0 To Values.Length - 1 Step 2
                ' A parameter whose value is Nothing is not sent by SqlClient and is reported as
                ' missing, so Nothing is turned into DBNull to pass SQL NULL.
                NewCmd.Parameters.AddWithValue(Values(i), If(Values(i + 1), DBNull.Value))
            Next
            Return NewCmd
        End Function

        ''' <summary>An open reader that closes its own connection.</summary>
        Friend Shared Function GetReader(ByVal Sql As String, ByVal ParamArray Values() As Object) As SqlDataReader
            Dim Cmd As SqlCommand = NewCommand(Nothing, Sql, Values)
            Cmd.Connection.Open()
            ' The connection opened just above stays open until the caller closes the returned
            ' reader, which then closes it too; a reader left unclosed keeps its connection.
            Return Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        Friend Shared Function GetTable(ByVal Cmd As SqlCommand, ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Dt As New DataTable
            Using Da As New SqlDataAdapter(NewCommand(Cmd, Sql, Values))
                ' Fill opens a closed connection and closes it again afterwards, but leaves an
                ' open one open. A caller's open connection and its transaction therefore survive
                ' the call.
                Da.Fill(Dt)
            End Using
            Return Dt
        End Function

        ''' <summary>Like GetTable, but no rows throw "No records found.".</summary>
        Friend Shared Function GetRecords(ByVal Cmd As SqlCommand, ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Dt As DataTable = GetTable(Cmd, Sql, Values)
            ' Callers that only need to know whether rows exist can match this message, which
            ' Common.GetJobByAccountIdAndActionType throws as well.
            If Dt.Rows.Count = 0 Then
                Throw New Exception("No records found.")
            End If
            Return Dt
        End Function

        Friend Shared Function GetScalar(ByVal Cmd As SqlCommand, ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
            Dim Dt As DataTable = GetTable(Cmd, Sql, Values)
            ' This is the first column of the first row. No rows give Nothing, while a row whose
            ' value is SQL NULL gives DBNull.Value, so callers must test for both.
            Return If(Dt.Rows.Count = 0, Nothing, Dt.Rows(0)(0))
        End Function

        Friend Shared Function Execute(ByVal Cmd As SqlCommand, ByVal Sql As String, ByVal ParamArray Values() As Object) As Integer
            Dim NewCmd As SqlCommand = NewCommand(Cmd, Sql, Values)
            ' Only a connection found not open is opened and closed here. With Cmd = Nothing, the
            ' new connection is Closed, so it is opened, used and closed. A caller's open
            ' connection is left open for the rest of its transaction.
            Dim OwnConnection As Boolean = NewCmd.Connection.State <> ConnectionState.Open
            If OwnConnection Then NewCmd.Connection.Open()
            Try
                ' This is the number of rows the statement affected, for example 0 when an UPDATE
                ' matches nothing.
                Return NewCmd.ExecuteNonQuery()
            Finally
                If OwnConnection Then NewCmd.Connection.Close()
            End Try
        End Function
    End Class

    Public Class SystemSettings
        Public Shared Sub InsertAuditLog(ByVal LogDate As DateTime, ByVal ModuleId As Integer, ByVal ActionId As Integer, ByVal LogMessage As String, ByVal LogDetailedMessage As String, ByVal LogStatus As Integer, ByVal AuditAccount As String)
            ' Passing Nothing gives the insert a connection of its own, outside any transaction
            ' the caller holds, so a rollback there does not remove the log row.
            General.Execute(Nothing, "INSERT INTO AuditLog (LogDate, ModuleId, ActionId, LogMessage, LogDetailedMessage, LogStatus, AuditAccount) VALUES (@LogDate, @ModuleId, @ActionId, @LogMessage, @LogDetailedMessage, @LogStatus, @AuditAccount)",
                            "@LogDate", LogDate, "@ModuleId", ModuleId, "@ActionId", ActionId, "@LogMessage", LogMessage, "@LogDetailedMessage", LogDetailedMessage, "@LogStatus", LogStatus, "@AuditAccount", AuditAccount)
        End Sub

        Public Shared Function GetCountryById(ByVal CountryId As String) As SqlDataReader
            ' The caller must close the returned reader to release its connection.
            Return General.GetReader("SELECT CountryId, CountryName FROM Countries WHERE CountryId = @CountryId", "@CountryId", CountryId)
        End Function
    End Class

    Public Class Common
        ''' <summary>The account's newest job of that action type; "No records found." when none.</summary>
        Public Shared Function GetJobByAccountIdAndActionType(ByVal AccountId As String, ByVal ActionType As Integer) As SqlDataReader
            Dim DR As SqlDataReader = General.GetReader("SELECT JobId, Comments, StatusId, LastLogEntry FROM ExchangeGroupJobs WHERE AccountId = @AccountId AND ActionType = @ActionType ORDER BY JobDate DESC", "@AccountId", AccountId, "@ActionType", ActionType)
            ' HasRows is tested before any Read, so the caller's first Read gets the newest job.
            ' When there are none, the reader is closed first, which also closes its connection,
            ' and then the exception is thrown.
            If Not DR.HasRows Then
                DR.Close()
                Throw New Exception("No records found.")
            End If
            Return DR
        End Function
    End Class

    Public Class Subscriptions
        ''' <summary>The reseller's TotalQuota of the resource: -1 unlimited, 0 when none is allocated.</summary>
        Public Shared Function GetResellerAllocation(ByVal CompanyId As String, ByVal ResourceInternalId As String, ByVal PackageTypeId As String, ByVal ProviderId As String, ByVal MailboxResourceInternalId As String) As SqlDataReader
            ' An aggregate without GROUP BY always returns exactly one row, and COALESCE turns the
            ' NULL of an empty match into 0. Matches of 10 and 25 give 25, and no match gives 0.
            Return General.GetReader("SELECT COALESCE(MAX(TotalQuota), 0) AS TotalQuota FROM ResellerAllocations WHERE CompanyId = @CompanyId AND ResourceInternalId = @ResourceInternalId AND PackageTypeId = @PackageTypeId AND ProviderId = @ProviderId",
                                     "@CompanyId", CompanyId, "@ResourceInternalId", ResourceInternalId, "@PackageTypeId", PackageTypeId, "@ProviderId", ProviderId)
        End Function
    End Class

    Public Class Products
        Public Shared Sub UpdatePackageDisplayIndex(ByVal Cmd As SqlCommand, ByVal PackageId As String, ByVal DisplayIndex As String, ByVal CategoryId As Integer)
            ' Given the caller's command, the update runs inside that command's transaction and
            ' leaves its connection open.
            General.Execute(Cmd, "UPDATE Packages SET DisplayIndex = @DisplayIndex WHERE PackageId = @PackageId AND CategoryId = @CategoryId", "@DisplayIndex", DisplayIndex, "@PackageId", PackageId, "@CategoryId", CategoryId)
        End Sub
    End Class
End Namespace
