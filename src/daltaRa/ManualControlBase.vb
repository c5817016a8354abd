Public Class ManualControlBase
    ''' <summary>
    ''' Returns Nothing when type MC_&lt;accessoryName&gt; or method accMethod is not found, or when
    ''' any step throws. Errors are swallowed.
    ''' </summary>
    Public Shared Function ManualControls(paramaterArray As Object(), accMethod As String, accessoryName As String) As Object
        Dim result As Object = Nothing

        Try
            Dim accessoryClassName As String = String.Format("MC_{0}", accessoryName)
            Dim accessoryClassType As Type = Type.GetType(accessoryClassName)
            If Not accessoryClassType Is Nothing Then
                Dim sett As Object = Activator.CreateInstance(accessoryClassType)

                Dim MethodInfo As System.Reflection.MethodInfo = accessoryClassType.GetMethod(accMethod)

                result = MethodInfo.Invoke(sett, paramaterArray)
            End If
        Catch
        End Try

        Return result
    End Function
End Class
