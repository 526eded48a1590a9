Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RendaVik.MachPanel.DBCore

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs Test.aspx, which uses the project's Site.master, in an ASP.NET host of this process.</summary>
Public Class PageHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' One host serves every test. Tests must not run in parallel, because the ASP.NET runtime and
    ''' this shared host are per process.
    ''' </summary>
    Private Shared Host As PageHost

    ''' <summary>The page's output for the query; the site is laid out in a temporary folder once.</summary>
    Public Shared Function Render(ByVal Query As String) As String
        If Host Is Nothing Then
            Dim Base As String = AppDomain.CurrentDomain.BaseDirectory
            ' A fresh folder named by a GUID keeps each run's copy of the site apart from earlier
            ' runs.
            Dim Root As String = Path.Combine(Path.GetTempPath(), "workflows-site-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(Path.Combine(Root, "bin"))
            ' The hosted application loads assemblies from its own bin folder, including the one
            ' holding PageHost and TestPage, so every DLL of the test output is copied there.
            For Each Dll As String In Directory.GetFiles(Base, "*.dll")
                File.Copy(Dll, Path.Combine(Root, "bin", Path.GetFileName(Dll)))
            Next
            File.Copy(Path.Combine(Base, "Site.master"), Path.Combine(Root, "Site.master"))
            ' The test assembly's config becomes the site's web.config, so the hosted application
            ' reads the same settings as the tests.
            File.Copy(Path.Combine(Base, "Workflows.Tests.dll.config"), Path.Combine(Root, "web.config"))
            ' A minimal page on the project's master, with an empty content area, so the output
            ' holds only what TestPage writes and the master's markup.
            File.WriteAllText(Path.Combine(Root, "Test.aspx"), "<%@ Page MasterPageFile=""~/Site.master"" Inherits=""Workflows.TestPage"" %><asp:Content ContentPlaceHolderID=""MainContent"" runat=""server"" />")
            ' The host lives in a new application domain. Host is a proxy to an instance there,
            ' which is why PageHost derives from MarshalByRefObject.
            Host = ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", Root)
        End If
        Return Host.Run(Query)
    End Function

    Public Function Run(ByVal Query As String) As String
        Using Writer As New StringWriter
            ' The request is processed in the host's domain, and its response goes into the
            ' writer.
            HttpRuntime.ProcessRequest(New SimpleWorkerRequest("Test.aspx", Query, Writer))
            Return Writer.ToString
        End Using
    End Function

    ''' <summary>
    ''' Returning Nothing gives the remoting proxy an unlimited lease, so the shared host does not
    ''' expire between tests.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' The page a caller of the library would be: it sets the session as the login does, calls the job
''' named by "job" with the query's values, and writes what the job gives back before its markup.
''' </summary>
Public Class TestPage
    Inherits Page

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The role comes from the "role" query value, and "" is passed for the no-role case.
        Session("AuditAccount") = "tester"
        Session("LoginRole") = Request("role")
        Dim Arg As Func(Of String, String) = Function(Name) Request.QueryString(Name)
        Select Case Arg("job")
            Case "AddressError"
                ' With "inner" present, the outer exception has an empty message and wraps one
                ' that carries the text.
                Dim Failure As Exception = If(Arg("inner") Is Nothing, New Exception(Arg("msg")), New Exception("", New Exception(Arg("inner"))))
                ExchangeHelper.HandleAddEmailAddressError(Failure, Master)
            Case "ContactError"
                ExchangeHelper.HandleMailContactError(New Exception(Arg("msg")), Master, "ext@partner.test", "primary@acme.test")
            Case "AddDL", "AddDLPicker", "RemoveDL"
                ' Items arrive as a comma-separated list. Empty entries are dropped, and the
                ' picker gets the same items on both of its sides.
                Dim Items As String() = If(Arg("items"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Picker As New SelectableUserControl
                Picker.FillSelectable(Items.Select(Function(v) New ListItem(v, v)), Items.Select(Function(v) New ListItem(v, v)))
                Dim Result As Boolean
                ' AddDL passes a plain ListBox and AddDLPicker the picker. The remaining arguments
                ' are fixed ids shared by all three jobs.
                If Arg("job") = "AddDL" Then
                    Dim LBX As New ListBox
                    LBX.Items.AddRange(Items.Select(Function(v) New ListItem(v, v)).ToArray)
                    Result = ExchangeHelper.AddDLMembers(Arg("list"), Me, True, LBX, "1", "10", "7", "100", "tester")
                ElseIf Arg("job") = "AddDLPicker" Then
                    Result = ExchangeHelper.AddDLMembers(Arg("list"), Me, True, Picker, "1", "10", "7", "100", "tester")
                Else
                    Result = ExchangeHelper.RemoveDLMembers(Arg("list"), Me, True, Picker, "1", "10", "7", "100", "tester")
                End If
                Response.Write("[result=" & Result & "]")
            Case "Outlook"
                ExchangeHelper.OutLookProfile(Arg("mailbox"), "16.0", Me, "1", "1", Arg("domain"))
                ' Results are written as bracketed markers ahead of the page markup, so tests can
                ' find them with Contains.
                Response.Write("[fileUrl=" & Session("fileUrl") & "][base=" & RendaVik.MachPanel.Utility.Utility.GetBaseFolderPath() & "]")
            Case "Quota"
                Response.Write("[result=" & ExchangeHelper.AddMailboxAllowed(Arg("type"), "7", "1", "10", Arg("client") = "1", Me) & "]")
            Case "ExportPermissions"
                ' Each table is written as [name:columns:rows], the shape ExportTests searches
                ' for.
                For Each Table As KeyValuePair(Of String, DataTable) In ExchangeHelper.GetDataToExportMailboxPermissions(Arg("org"), CustomerId:=CInt(Arg("customer")))
                    Response.Write("[" & Table.Key & ":" & TestDb.Columns(Table.Value) & ":" & Table.Value.Rows.Count & "]")
                Next
            Case "ExportForwarding"
                Dim Table As DataTable = ExchangeHelper.GetDataToExportMailboxForwarding(Arg("hosting"), CustomerId:=CInt(Arg("customer")))
                Response.Write("[" & TestDb.Columns(Table) & ":" & Table.Rows.Count & "]")
        End Select
    End Sub
End Class

''' <summary>Reads and changes the test database behind the SQL Server stand-in.</summary>
Public Module TestDb
    ''' <summary>
    ''' Values are read in name and value pairs, so their count must be even.
    ''' </summary>
    Public Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
        Using Cn As SqlConnection = General.GetConnection(), Da As New SqlDataAdapter(Sql, Cn)
            For i As Integer = 0 To Values.Length - 1 Step 2
                Da.SelectCommand.Parameters.AddWithValue(Values(i), Values(i + 1))
            Next
            Dim Result As New DataTable
            Da.Fill(Result)
            Return Result
        End Using
    End Function

    Public Sub Execute(ByVal Sql As String)
        ' Fill also runs statements that return no rows, so Execute reuses Query and ignores its
        ' empty table.
        Query(Sql)
    End Sub

    ''' <summary>The table's column names joined by "|".</summary>
    Public Function Columns(ByVal Table As DataTable) As String
        Return String.Join("|", Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Function
End Module
