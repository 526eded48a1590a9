''' <summary>
''' Declares read-write integer properties for a workflow type identifier, customer identifier and
''' company identifier that implementers must supply.
''' </summary>
Public Interface IWorkflowUserControl
    Property WorkflowTypeId() As Integer
    Property CustomerId() As Integer
    Property CompanyId() As Integer
End Interface
