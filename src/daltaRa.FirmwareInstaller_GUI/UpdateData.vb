Public Class UpdateData
    Public ClassID As Integer
    Public ListID As Integer        'unique entry in the list, for linking info from different databases e.g. Download and Data, where ClassID is the same
    Public DownloadURL As String
    Public Title As String
    Public Detail As String
    ''' <summary>
    ''' Defaults to True, so each new entry is marked for updating until cleared.
    ''' </summary>
    Public DoUpdate As Boolean = True
    Public HashString As String
    Public Graphic As String
    Public IsBitmap As Boolean
    Public InstallDir As String
End Class

Public Class DownloadDetails
    Public Count As Integer
    ''' <summary>
    ''' Long, so totals beyond 2 GB still fit.
    ''' </summary>
    Public DownloadSize As Long
End Class
