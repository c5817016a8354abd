Namespace Common

    ''' <summary>
    ''' The lists of files and records the selectors show: a workflow run as the reports list it,
    ''' and the flag that makes the workflow list load again after a workflow is saved.
    ''' </summary>
    Public Class FileList

        ''' <summary>
        ''' Set when a workflow is saved; the workflow selector reloads its list and clears it.
        ''' </summary>
        Public Shared Force_WF_FileReLoad As Boolean = False

        Public Class WorkflowRunListItem
            Public Property WorkflowID As String
            Public Property WorkflowName As String
            Public Property WorkflowRunID As String
            Public Property UserAccountID As String
            Public Property StartTime As Date
            Public Property EndTime As Date
            Public Property AuditLog As String
            Public Property SearchLastModifiedDate As Date

            ''' <summary>
            ''' The run as the audit trail names it.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Format("{0} [{1}]", WorkflowName, WorkflowRunID)
            End Function
        End Class

    End Class

End Namespace
