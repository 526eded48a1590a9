''' <summary>
''' The event data of QuotaFailedEventHandler: a quota check that failed.
''' </summary>
Public Class QuotaCheckEventArgs
    Inherits EventArgs
End Class
