Imports System.Data.Common
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer.Debug

Namespace DBMigration

    ''' <summary>
    ''' Brings the databases of an earlier version up to this one at start. A new version adds
    ''' tables and columns to the mapped classes; migration adds those the database files lack.
    ''' </summary>
    Public Module DBMigration

        Public Enum MigrationStatus
            Success
            NoUpgradeRequired
            DatabaseNotOpen
            Failed
        End Enum

        ''' <summary>
        ''' The main database. Reads the version of the last run (the LastRunSoftwareVersion
        ''' setting; empty on a clean install) into AppGlobals beside this version; when they
        ''' differ, the tables and columns this version maps are added where missing.
        ''' </summary>
        Public Function DoDatabaseMigration() As MigrationStatus
            If SysData.Database() Is Nothing Then Return MigrationStatus.DatabaseNotOpen

            AppGlobals.softwareVersionNumber = GetCurrentVersionAsString()
            Dim lastRun As DbSetting = SysData.UofW.Settings.GetSingle(SysSettings.K_LASTRUNSOFTWAREVERSION)
            AppGlobals.lastRunSoftwareVersionNumber = If(lastRun Is Nothing OrElse lastRun.Value Is Nothing, "", lastRun.Value.Trim)

            If AppGlobals.lastRunSoftwareVersionNumber = AppGlobals.softwareVersionNumber Then Return MigrationStatus.NoUpgradeRequired

            Try
                Using builder As New DbBuilder(SysData.Database().GetConnection())
                    AddMissingTablesAndColumns(builder)
                End Using
                DebugHelper.WriteDebugInfo($"Database migrated from version '{AppGlobals.lastRunSoftwareVersionNumber}' to '{AppGlobals.softwareVersionNumber}'")
                Return MigrationStatus.Success
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex)
                Return MigrationStatus.Failed
            End Try
        End Function

        ''' <summary>
        ''' The workflow reports database, opened by WFData: failures are fatal like the main
        ''' database's.
        ''' </summary>
        Public Sub DoReportsDatabaseMigration()
            Dim db As daltaRaWFRunDatabase = WFData.Database()
            If db Is Nothing Then Return
            Try
                Using builder As New DbWFRunBuilder(db.GetConnection())
                    AddMissingTablesAndColumns(builder)
                End Using
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs of earlier versions were logged to the WFRunLog database; this version logs to
        ''' WFRunDataBase. An old log is taken over when no new one exists yet, so its runs stay
        ''' in the reports.
        ''' </summary>
        Public Sub DoOldWFRunDatabaseMaintenance()
            Dim oldLog As String = IO.Path.Combine(daltaRaSpecialFolders.wfReportsFolder, "WFRunLog.sdf")
            Dim current As String = IO.Path.Combine(daltaRaSpecialFolders.wfReportsFolder, "WFRunDataBase.sdf")
            If IO.File.Exists(oldLog) AndAlso Not IO.File.Exists(current) Then
                IO.File.Move(oldLog, current)
                DebugHelper.WriteDebugInfo("The workflow run log WFRunLog.sdf became WFRunDataBase.sdf")
            End If
        End Sub

        ''' <summary>
        ''' The AuditTrailDescriptions table of the audit trails database, where the open found
        ''' it missing.
        ''' </summary>
        Public Sub CreateAuditTrailsDescriptionsTableIfNotExist()
            Using builder As New DbAuditTrailsBuilder(AuditTrailsData.Database().GetConnection())
                AddMissingTable(builder, builder.Mapping.GetTable(GetType(DbAuditTrailDescription)))
            End Using
        End Sub

        ''' <summary>
        ''' The AuditTrails table of the audit trails database, where the open found it missing.
        ''' </summary>
        Public Sub UpdateDBWithAuditTrailsTable()
            Using builder As New DbAuditTrailsBuilder(AuditTrailsData.Database().GetConnection())
                AddMissingTable(builder, builder.Mapping.GetTable(GetType(DbAuditTrails)))
            End Using
        End Sub

        ''' <summary>
        ''' Help files waiting in the help folder replace the entries of the same key: those are
        ''' removed from the help database before the import adds the files again.
        ''' </summary>
        Public Sub RemoveRTFEntriesFromHelpDatabase(ByVal files As IO.FileInfo())
            Dim db As New daltaRaHelpDatabase()
            If Not IO.File.Exists(db.FilePath) Then Return
            Using uow As New DbUnitOfWorkHelp(db)
                For Each fi As IO.FileInfo In files
                    Dim helpKey As String = IO.Path.GetFileNameWithoutExtension(fi.Name).Split("["c)(0).Trim
                    If uow.Help.Contains(helpKey) Then uow.Help.Delete(uow.Help.GetSingle(helpKey))
                Next
                uow.Help.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' This version becomes the last run's, in the setting and in AppGlobals.
        ''' </summary>
        Public Sub UpdateLastRunVersion()
            Dim version As String = GetCurrentVersionAsString()
            Dim setting As DbSetting = SysData.UofW.Settings.GetSingle(SysSettings.K_LASTRUNSOFTWAREVERSION)
            If setting IsNot Nothing AndAlso setting.Value <> version Then
                setting.Value = version
                SysData.UofW.Settings.SaveChanges()
            End If
            AppGlobals.lastRunSoftwareVersionNumber = version
        End Sub

        ''' <summary>
        ''' This program's version, four parts (e.g. "1.40.0.0").
        ''' </summary>
        Public Function GetCurrentVersionAsString() As String
            Return My.Application.Info.Version.ToString
        End Function

        Private Sub AddMissingTablesAndColumns(ByVal context As DataContext)
            For Each table As MetaTable In context.Mapping.GetTables()
                If Not AddMissingTable(context, table) Then AddMissingColumns(context, table)
            Next
        End Sub

        ''' <summary>
        ''' Creates the table when the database lacks it; True when it was created.
        ''' </summary>
        Private Function AddMissingTable(ByVal context As DataContext, ByVal table As MetaTable) As Boolean
            If GetColumnNames(context, table.TableName) IsNot Nothing Then Return False
            Dim columns As New List(Of String)
            For Each member As MetaDataMember In table.RowType.PersistentDataMembers
                If Not member.IsAssociation Then columns.Add($"[{member.MappedName}] {ColumnType(member)}")
            Next
            context.ExecuteCommand($"CREATE TABLE [{table.TableName}] ({String.Join(", ", columns)})")
            Dim keys = table.RowType.IdentityMembers.Select(Function(m) $"[{m.MappedName}]").ToList
            If keys.Count > 0 Then
                context.ExecuteCommand($"ALTER TABLE [{table.TableName}] ADD CONSTRAINT [PK_{table.TableName}] PRIMARY KEY ({String.Join(", ", keys)})")
            End If
            DebugHelper.WriteDebugInfo($"Database migration: table {table.TableName} added")
            Return True
        End Function

        Private Sub AddMissingColumns(ByVal context As DataContext, ByVal table As MetaTable)
            Dim existing As List(Of String) = GetColumnNames(context, table.TableName)
            For Each member As MetaDataMember In table.RowType.PersistentDataMembers
                If member.IsAssociation OrElse existing.Contains(member.MappedName, StringComparer.OrdinalIgnoreCase) Then Continue For
                ' A column added to rows that exist cannot be NOT NULL without a default.
                Dim type As String = ColumnType(member).Replace("NOT NULL", "NULL")
                context.ExecuteCommand($"ALTER TABLE [{table.TableName}] ADD [{member.MappedName}] {type}")
                DebugHelper.WriteDebugInfo($"Database migration: column {table.TableName}.{member.MappedName} added")
            Next
        End Sub

        ''' <summary>
        ''' The column names of a table, or Nothing when the database has no such table.
        ''' </summary>
        Private Function GetColumnNames(ByVal context As DataContext, ByVal tableName As String) As List(Of String)
            Dim connection As DbConnection = context.Connection
            If connection.State <> ConnectionState.Open Then connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = $"SELECT * FROM [{tableName}] WHERE 1 = 0"
                Try
                    Using reader As DbDataReader = command.ExecuteReader()
                        Dim names As New List(Of String)
                        For i As Integer = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                        Return names
                    End Using
                Catch ex As System.Data.Common.DbException
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' The column's database type as its mapping names it, or the type LINQ to SQL gives its
        ''' .NET type.
        ''' </summary>
        Private Function ColumnType(ByVal member As MetaDataMember) As String
            If Not String.IsNullOrEmpty(member.DbType) Then Return member.DbType
            Dim t As Type = If(Nullable.GetUnderlyingType(member.Type), member.Type)
            Dim sqlType As String
            Select Case True
                Case t Is GetType(String) : sqlType = "nvarchar(4000)"
                Case t Is GetType(Integer), t.IsEnum : sqlType = "int"
                Case t Is GetType(Long) : sqlType = "bigint"
                Case t Is GetType(Short) : sqlType = "smallint"
                Case t Is GetType(Byte) : sqlType = "tinyint"
                Case t Is GetType(Boolean) : sqlType = "bit"
                Case t Is GetType(DateTime) : sqlType = "datetime"
                Case t Is GetType(Double) : sqlType = "float"
                Case t Is GetType(Single) : sqlType = "real"
                Case t Is GetType(Decimal) : sqlType = "numeric(18,4)"
                Case t Is GetType(Guid) : sqlType = "uniqueidentifier"
                Case t Is GetType(Byte()), t Is GetType(Binary) : sqlType = "image"
                Case Else : sqlType = "nvarchar(4000)"
            End Select
            Return sqlType & If(member.CanBeNull, " NULL", " NOT NULL")
        End Function

    End Module

End Namespace
