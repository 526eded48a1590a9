' STAND-IN: the Exchange server is not rebuilt here. This plain stand-in answers the mailbox export
' and import request commands that the data layer sends (new, suspend, resume, remove, status) and
' keeps the requests in memory, one set per server name, so that the PST job code can run. A
' request stays in the state the commands leave it in; SetRequestStatus plays the server's own
' progress (InProgress, Completed, Failed, AutoSuspended), and a completed export writes its file.

''' <summary>One Exchange server, found by name, with its mailbox export and import requests.</summary>
Public Class ExchangeServer
    Private Shared ReadOnly Servers As New Dictionary(Of String, ExchangeServer)(StringComparer.OrdinalIgnoreCase)

    Private Class MailboxRequest
        Public Kind As String
        Public Mailbox As String
        Public FilePath As String
        Public Status As String = "Queued"
    End Class

    Private ReadOnly Requests As New Dictionary(Of String, MailboxRequest)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Connect(ByVal ServerName As String) As ExchangeServer
        SyncLock Servers
            If Not Servers.ContainsKey(ServerName) Then
                Servers(ServerName) = New ExchangeServer
            End If
            Return Servers(ServerName)
        End SyncLock
    End Function

    ''' <summary>New-MailboxExportRequest or New-MailboxImportRequest: Kind is "Export" or "Import".</summary>
    Public Sub NewRequest(ByVal Kind As String, ByVal Name As String, ByVal Mailbox As String, ByVal FilePath As String)
        SyncLock Requests
            If Requests.ContainsKey(Name) Then
                Throw New InvalidOperationException("The request '" & Name & "' already exists.")
            End If
            Requests(Name) = New MailboxRequest With {.Kind = Kind, .Mailbox = Mailbox, .FilePath = FilePath}
        End SyncLock
    End Sub

    Public Function GetRequestStatus(ByVal Name As String) As String
        Return Find(Name).Status
    End Function

    Public Sub SuspendRequest(ByVal Name As String)
        Dim Request As MailboxRequest = Find(Name)
        If Request.Status = "Completed" OrElse Request.Status = "Failed" Then
            Throw New InvalidOperationException("The request '" & Name & "' is " & Request.Status & " and can't be suspended.")
        End If
        Request.Status = "Suspended"
    End Sub

    ''' <summary>A request that is not suspended or failed is left as it is.</summary>
    Public Sub ResumeRequest(ByVal Name As String)
        Dim Request As MailboxRequest = Find(Name)
        If Request.Status = "Suspended" OrElse Request.Status = "AutoSuspended" OrElse Request.Status = "Failed" Then
            Request.Status = "Queued"
        End If
    End Sub

    Public Sub RemoveRequest(ByVal Name As String)
        Find(Name)
        SyncLock Requests
            Requests.Remove(Name)
        End SyncLock
    End Sub

    ''' <summary>The server's own progress on a request; a completed export writes its file.</summary>
    Public Sub SetRequestStatus(ByVal Name As String, ByVal Status As String)
        Dim Request As MailboxRequest = Find(Name)
        Request.Status = Status
        If Status = "Completed" AndAlso Request.Kind = "Export" Then
            IO.File.WriteAllText(Request.FilePath, "PST export of " & Request.Mailbox)
        End If
    End Sub

    Private Function Find(ByVal Name As String) As MailboxRequest
        SyncLock Requests
            If Not Requests.ContainsKey(Name) Then
                Throw New InvalidOperationException("The request '" & Name & "' couldn't be found.")
            End If
            Return Requests(Name)
        End SyncLock
    End Function
End Class
