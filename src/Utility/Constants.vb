Namespace Global.RendaVik.MachPanel.Utility.Constants
    Public Enum DistributionListType As Integer
        DistributionGroup = 0
        SecurityGroup = 2
        DynamicDL = 3
        RoomList = 4
    End Enum

    ''' <summary>The kind of account an Exchange group job or a permission member is.</summary>
    Public Enum ExchangeGroupActionsAccountType As Integer
        Mailbox = 1
        DistributionList = 2
        MailContact = 3
        MailUser = 4
    End Enum

    ''' <summary>The state of a PST export or import request, stored by name.</summary>
    Public Enum MailboxPSTJobStatus As Integer
        Queued = 0
        Processing = 1
        Suspended = 2
        SuspendedSystem = 3
        Completed = 4
        Failed = 5
        Removed = 6
    End Enum

    ''' <summary>The state of a queued Exchange group job; 0, 1 and 4 are still running.</summary>
    Public Enum GroupOperationStatus As Integer
        Pending = 0
        Processing = 1
        Completed = 2
        Failed = 3
        Suspended = 4
        Cancelled = 5
    End Enum
End Namespace
