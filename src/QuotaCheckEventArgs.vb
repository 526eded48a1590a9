''' <summary>
''' Carries the quota check that failed to the handlers of QuotaFailedEventHandler.
''' </summary>
Public Class QuotaCheckEventArgs
    Inherits EventArgs

    Public Property ResourceName As String
    Public Property Message As String

    Public Sub New(ByVal ResourceName As String, ByVal Message As String)
        Me.ResourceName = ResourceName
        Me.Message = Message
    End Sub
End Class
