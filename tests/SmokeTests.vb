Imports System.Data.SqlClient
Imports RendaVik.MachPanel.DBCore

Public Class SmokeTests
    <Fact>
    Public Sub StandInAnswers()
        Using Cn = General.GetConnection()
            Cn.Open()
            Dim Cmd As New SqlCommand("SELECT MailboxID, MailboxDisplayName, 1.5 AS F, COUNT(*) AS N FROM Mailboxes WHERE OrganizationID = @o GROUP BY MailboxID, MailboxDisplayName", Cn)
            Cmd.Parameters.AddWithValue("@o", "100")
            Using R = Cmd.ExecuteReader()
                While R.Read()
                    Console.WriteLine(R(0).GetType.Name & " " & R(1) & " " & R(2) & " " & R(3).GetType.Name)
                End While
            End Using
            Dim T = Cn.BeginTransaction()
            Dim C2 As New SqlCommand("UPDATE Packages SET DisplayIndex = @i WHERE PackageId = 1", Cn, T)
            C2.Parameters.AddWithValue("@i", 9)
            Console.WriteLine("updated " & C2.ExecuteNonQuery())
            T.Rollback()
            Dim C3 As New SqlCommand("SELECT DisplayIndex, @d AS D, @n AS N FROM Packages WHERE PackageId = 1", Cn)
            C3.Parameters.AddWithValue("@d", Now)
            C3.Parameters.AddWithValue("@n", DBNull.Value)
            Using R = C3.ExecuteReader()
                R.Read()
                Console.WriteLine("after rollback " & R(0) & " " & R(1) & " " & IsDBNull(R(2)))
            End Using
        End Using
    End Sub
End Class
