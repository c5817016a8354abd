Module Auditx
    Public AuditFilename As String
    Dim AuditWriter As System.IO.StreamWriter

     ''' <summary>
     ''' Any failure, such as an unwritable audit path, is swallowed, so auditing never throws into
     ''' the caller.
     ''' </summary>
     Public Sub WriteAudit(ByVal Text As String)
        Try
            If SystemSettings.AuditMode Then
                AuditFilename = SystemSettings.AuditPath & "Audit " & Format(Now, "yyyy MMM dd") & ".txt"
                ' One file per calendar day, opened in append mode so earlier entries survive.
                AuditWriter = New System.IO.StreamWriter(AuditFilename, True)
                Text = Format(Now, "HH:mm:ss").PadRight(10) & Text
                Text = daltaRa.Common.Crypto.CheckEncrypt(Text, True, False)
                AuditWriter.WriteLine(Text)
                AuditWriter.Flush()
                AuditWriter.Close()
            End If
        Catch ex As Exception
            Try
                If AuditWriter IsNot Nothing Then AuditWriter.Dispose()
            Catch
            End Try
        End Try
    End Sub

End Module
