Imports System.Management
Imports daltaRa.Common
Imports daltaRa.ElectronicSignatures
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' Small helpers the forms share: releasing controls, task numbering, the interface lock state,
''' the PC's device ID and electronic signatures.
''' </summary>
Public Module Helpers

#Region "Dispose"

    ''' <summary>
    ''' Disposes the object (a control leaves its parent) and lets go of the reference.
    ''' </summary>
    Public Sub SafeDispose(ByRef obj As Object)
        If obj Is Nothing Then Return
        If TypeOf obj Is IDisposable Then DirectCast(obj, IDisposable).Dispose()
        obj = Nothing
    End Sub

    ''' <summary>
    ''' Disposes every element of an array or list, then lets go of it.
    ''' </summary>
    Public Sub SafeDisposeArray(ByRef obj As Object)
        If obj Is Nothing Then Return
        For Each item As Object In DirectCast(obj, IEnumerable)
            If TypeOf item Is IDisposable Then DirectCast(item, IDisposable).Dispose()
        Next
        obj = Nothing
    End Sub

    Public Sub SafeDisposeList(ByRef obj As Object)
        SafeDisposeArray(obj)
    End Sub

    ''' <summary>
    ''' A list of lists (or arrays): every inner element is disposed.
    ''' </summary>
    Public Sub SafeDispose2DList(ByRef obj As Object)
        If obj Is Nothing Then Return
        For Each inner As Object In DirectCast(obj, IEnumerable)
            If inner IsNot Nothing Then SafeDisposeArray(inner)
        Next
        obj = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' The letter of a task inside its group: 0 gives "a", 1 "b", ..., 25 "z", 26 "aa".
    ''' </summary>
    Public Function GetSequentialTaskLetter(ByVal taskIndex As Integer) As String
        Dim letters As String = ""
        Dim n As Integer = taskIndex
        Do
            letters = ChrW(AscW("a"c) + (n Mod 26)) & letters
            n = n \ 26 - 1
        Loop While n >= 0
        Return letters
    End Function

#Region "Interface lock"

    ''' <summary>
    ''' True while the interface is locked; with showMessage the lock screen is brought back over
    ''' the page, so the caller stops what it was doing.
    ''' </summary>
    Public Function SoftwareLocked(Optional ByVal showMessage As Boolean = False) As Boolean
        If Not ActiveSession.User.IsLocked Then Return False
        If showMessage Then BringHideHeaderFormToFrontIfLocked()
        Return True
    End Function

    ''' <summary>
    ''' While the interface is locked, a page or dialog brought forward must not cover the lock
    ''' screen and its header cover: they are raised above it again.
    ''' </summary>
    Public Sub BringHideHeaderFormToFrontIfLocked()
        If Not ActiveSession.User.IsLocked Then Return
        If IsNothing(screen_lock) OrElse screen_lock.IsDisposed Then Return
        screen_lock.BringToFront()
        Dim cover As HideHeaderForm = screen_lock.GetHideHeaderForm()
        If cover IsNot Nothing AndAlso Not cover.IsDisposed Then cover.BringToFront()
    End Sub

#End Region

    ''' <summary>
    ''' The PC's hardware ID (the UUID of the computer system product), or "Unknown" where WMI
    ''' can't give it.
    ''' </summary>
    Public Function GetDeviceID() As String
        Try
            Using searcher As New ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct")
                For Each item As ManagementObject In searcher.Get()
                    Dim uuid As Object = item("UUID")
                    If uuid IsNot Nothing AndAlso uuid.ToString.Trim <> "" Then Return uuid.ToString.Trim
                Next
            End Using
        Catch ex As Exception
            DebugHelper.WriteDebugError("GetDeviceID: " & ex.Message)
        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' A build whose version carries a custom text (e.g. "Beta") is test software: the user is
    ''' told once per start that it is not for production use.
    ''' </summary>
    Public Sub ManageTestSoftwareUsageWarning(ByVal owner As Form)
        If String.IsNullOrEmpty(AppGlobals.softwareVersionCustomString) Then Return
        FrmDialog.DisplayMessage("Test Software" & Environment.NewLine & Environment.NewLine &
                                 "This version (" & AppGlobals.softwareVersionCustomString & ") is test software and is not for production use.",
                                 "OK", owner)
        FrmDialog.ShowDialog(owner)
    End Sub

#Region "Electronic signatures"

    ''' <summary>
    ''' The signing log-in: the user signs with account, reason and comment, and the signature is
    ''' saved against the record. False when the user cancels.
    ''' </summary>
    Public Function SignDocument(ByVal owner As Form, ByVal description As String, ByVal recordId As String,
                                 ByVal recordType As ElectronicRecordType, ByVal timeStamp As String) As Boolean
        Msg.dialogMessage = ""
        Msg.dialogReply = DialogResult.None
        LogIn.LoadForm(owner, LogIn.EnumLoginType.ElectronicSignature, description)
        LogIn.ShowDialog(owner)

        ' The log-in hands back "user|reason|comment".
        Dim reply As String = Msg.dialogMessage
        Msg.dialogMessage = ""
        If String.IsNullOrEmpty(reply) OrElse Not reply.Contains("|") Then Return False
        Dim parts As String() = reply.Split("|"c)
        Dim comment As String = parts(1)
        If parts.Length > 2 AndAlso parts(2).Trim <> "" Then comment &= ": " & parts(2)

        SigningManager.AddSignEvent(timeStamp, recordType, recordId, parts(0), comment,
                                    Environment.UserName, GetDeviceID(), Environment.MachineName, AppGlobals.serialNumber)
        SigningManager.SaveSignEventsToDB()
        Return True
    End Function

    ''' <summary>
    ''' Records can be signed: electronic signatures are on and a user is logged in.
    ''' </summary>
    Public Function CanSign(ByVal owner As Form) As Boolean
        Return ActiveSession.User.IsLoggedIn AndAlso SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue
    End Function

    ''' <summary>
    ''' Lists the signatures saved against a record.
    ''' </summary>
    Public Sub ShowSignatures(ByVal owner As Form, ByVal description As String, ByVal recordId As String)
        Dim table As New DataTable
        For Each header As SigningColumnHeader In SigningManager.GetColumnHeaders()
            If header.Show Then table.Columns.Add(header.Name)
        Next
        For Each ev As SignEvent In SigningManager.GetFilteredSignEventsFromDatabase(recordId)
            Dim row As DataRow = table.NewRow()
            For Each header As SigningColumnHeader In SigningManager.GetColumnHeaders()
                If Not header.Show Then Continue For
                Dim prop = GetType(SignEvent).GetProperty(header.DataPropertyName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If prop IsNot Nothing Then row(header.Name) = Convert.ToString(prop.GetValue(ev, Nothing))
            Next
            table.Rows.Add(row)
        Next

        Dim text As String = "Signatures" & Environment.NewLine & description
        If table.Rows.Count = 0 Then text &= Environment.NewLine & Environment.NewLine & "This record has not been signed."
        FrmDialog.DisplayMessage(text, "OK", owner, dataTable_:=table)
        FrmDialog.ShowDialog(owner)
    End Sub

#End Region

End Module
