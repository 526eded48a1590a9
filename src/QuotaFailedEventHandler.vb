''' <summary>
''' Handler signature taking the raising object and a QuotaCheckEventArgs instance, following the
''' standard sender-plus-event-arguments event pattern.
''' </summary>
Public Delegate Sub QuotaFailedEventHandler(ByVal sender As Object, ByVal e As QuotaCheckEventArgs)
