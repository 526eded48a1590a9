Imports System.Diagnostics
Imports System.Linq
Imports System.Web.UI.WebControls

''' <summary>
''' The library used the way a page's code uses it: starts the SQL Server stand-in with the schema
''' and Sample.sql, fills a ListBox with the mailboxes of Northwind (200), and prints them and the
''' organization's distribution list export. Run from the repository root (see the README).
''' </summary>
Module Example
    Sub Main()
        Dim Server As Process = Process.Start(New ProcessStartInfo("dotnet", "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14340 db/Schema.sql example/Sample.sql") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Server.StandardOutput.ReadLine()
            Dim Mailboxes As New ListBox
            ExchangeHelper.PopulateMailboxes(Mailboxes, "200")
            Console.WriteLine("Mailboxes offered for Northwind:")
            For Each Item As ListItem In Mailboxes.Items
                Console.WriteLine("  " & Item.Text & "  [" & Item.Value & "]")
            Next
            Console.WriteLine("Distribution lists of Northwind:")
            Dim Lists As DataTable = ExchangeHelper.GetDataToExportDistributionList(200)
            For Each Row As DataRow In Lists.Rows
                Console.WriteLine("  " & String.Join("; ", Lists.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & Row(c).ToString)))
            Next
        Finally
            Server.Kill()
        End Try
    End Sub
End Module
