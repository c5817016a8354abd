Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common

''' <summary>
''' The steps the App tests share: the program's members reached by name, the dialogs answered as
''' they open, the log-in, a data folder copied.
''' </summary>
Friend Module TestSteps
    Friend Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Friend Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>Sets the field, or the property where no field has the name.</summary>
    Friend Sub SetField(target As Object, name As String, value As Object)
        Dim t As Type = target.GetType()
        Dim f As FieldInfo = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        If f IsNot Nothing Then
            f.SetValue(target, value)
        Else
            t.GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).SetValue(target, value)
        End If
    End Sub

    Friend Sub CopyFolder(from As String, [to] As String)
        Directory.CreateDirectory([to])
        For Each file As String In Directory.GetFiles(from)
            IO.File.Copy(file, Path.Combine([to], Path.GetFileName(file)), True)
        Next
        For Each folder As String In Directory.GetDirectories(from)
            CopyFolder(folder, Path.Combine([to], Path.GetFileName(folder)))
        Next
    End Sub

    ''' <summary>All the controls the parent holds, at any depth.</summary>
    Friend Function FindAll(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(FindAll(c)))
    End Function

    ''' <summary>The texts of the control and of all the controls it holds, at any depth.</summary>
    Friend Function AllText(control As Control) As String
        Return control.Text & String.Concat(control.Controls.Cast(Of Control)().Select(Function(c) AllText(c)))
    End Function

    ''' <summary>
    ''' Answers the next dialog of type T once it shows (everyOne: each one, until stopped).
    ''' </summary>
    Friend Function WhenOpen(Of T As Form)(answer As Action(Of T), Optional everyOne As Boolean = False) As Timer
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                                   If dialog Is Nothing Then Return
                                   If Not everyOne Then timer.Stop()
                                   answer(dialog)
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' The log-in form's steps for a user: the name, the password (a temporary one with a new
    ''' password for a new account), then Log In. True when the user is logged in after.
    ''' </summary>
    Friend Function LogInAs(userName As String, password As String, newPassword As String, temporary As Boolean) As Boolean
        Dim login As New daltaRa.LogIn()
        login.LoadForm(Nothing, daltaRa.LogIn.EnumLoginType.StartupLogin)
        Invoke(login, "UserSelected", userName, False)
        If temporary Then Invoke(login, "CheckUserPassword", password, True)
        SetField(login, "PassWord", password)
        SetField(login, "PassWord_new", newPassword)
        SetField(login, "PassWord_confirm", newPassword)
        login.ButMainFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "LogIn"}, EventArgs.Empty)
        Return ActiveSession.User.Username = userName
    End Function

    ''' <summary>
    ''' Closes the program's message boxes (FrmDialog) as they open, as a user pressing OK.
    ''' </summary>
    Friend Class DialogCloser
        Implements IDisposable
        Private ReadOnly timer As New Timer With {.Interval = 200}

        Public Sub New()
            AddHandler timer.Tick, Sub()
                                       For Each dialog As daltaRa.FrmDialog In Application.OpenForms.OfType(Of daltaRa.FrmDialog)().ToList()
                                           If dialog.Visible Then dialog.Close()
                                       Next
                                   End Sub
            timer.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class
End Module
