' Finds child rows whose foreign-key values point to no parent row, using the relation metadata in
' a DBDefinitionFile, then generates and runs SQL scripts that repair them. RepairRelationData has
' CreateRepairForeignKeyDataScript write a numbered script, runs it, and repeats with the next
' number until a run reports no affected rows. Each script first sets nullable foreign-key columns
' to NULL where they hold the literal CreateSqlFixStatement builds or the column default. Per
' relation, it then deletes the orphaned child rows or nulls their references, found by a LEFT
' OUTER JOIN to the parent table aliased PKTbl. Building a script also reads the live database:
' counts decide which fixes are written, and orphan rows are loaded and may be saved as CSV beside
' the script. Columns listed in ExcludeColumns are ignored when choosing between DELETE and
' UPDATE.
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports Ixtelix.Core
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Entity.DBShema

Public Module DataRepairExtensions

    ''' <summary>
    ''' Header written above each generated fix or delete. It starts with -- so the script treats it
    ''' as a SQL comment, and {3} receives either the count query result or the number of orphan
    ''' rows loaded.
    ''' </summary>
    Private Const PrintStmnt As String = "-- FK-Table: {0}, PK-Table: {1}, Rel-Name: {2}, Rowcount: {3}"

    ''' <summary>
    ''' Columns matched case-insensitively by SkipWhereCol. They are left out of the
    ''' DELETE-or-UPDATE decision, the SET lists and the fix statements, but CreateJoinStmnt still
    ''' joins on them, so a relation on (CompanyNr, CustomerId) matches parents on both columns.
    ''' </summary>
    Private ReadOnly ExcludeColumns As New Collections.ObjectModel.Collection(Of String) From {"CompanyNr"}

    ''' <summary>
    ''' Entfehrnt nicht aufgelöste Beziehungen.
    ''' Existiert eine Spalte dan es wird stets ein Kind-Datensatz fallengelassen. 
    ''' Im Falle einer bestehenden Beziehung vor Entfernung wird ein Import(update) der Daten vorgenommen. 
    ''' </summary>
    Public Function RepairRelationData(dbdf As DBDefinitionFile, dbInfo As DatabaseInfo, scriptPath As String, providerName As ProviderName, connStr As String) As Boolean
        ' Generates and runs passes until one affects no rows. Each pass rebuilds its script from
        ' the current data, so rows left orphaned after the previous pass's deletes are caught by
        ' the next one. A failed run throws, and no further scripts are written. Returns True
        ' whenever it returns at all.
        If dbdf Is Nothing Then Throw New ArgumentNullException(NameOf(dbdf))
        If dbInfo Is Nothing Then Throw New ArgumentNullException(NameOf(dbInfo))
        If String.IsNullOrWhiteSpace(scriptPath) Then Throw New ArgumentNullException(NameOf(scriptPath))
        ' Only the folder is checked. A bare file name such as fix.sql has an empty folder part
        ' and is rejected here, and the scripts and CSV backups are all written into this folder.
        If Not Directory.Exists(Path.GetDirectoryName(scriptPath)) Then Throw New DirectoryNotFoundException($"Der Ordner ""{Path.GetDirectoryName(scriptPath)}"" konnte nicht gefunden werden.")
        If providerName = Nothing Then Throw New ArgumentNullException(NameOf(providerName))
        If String.IsNullOrWhiteSpace(connStr) Then Throw New ArgumentNullException(NameOf(connStr))


        Dim fileNumber As Integer = 1
        Dim scriptPathFixLoop As String

        ' Pass one writes to 01_<name>. The same counter prefixes that pass's CSV backups, keeping
        ' each pass's files together.
        scriptPathFixLoop = AddNumberToFileName(scriptPath, fileNumber)

        ' Erstes Fix-Skript  Anlegen

        CreateRepairForeignKeyDataScript(dbdf, scriptPathFixLoop, fileNumber, providerName, connStr, False)

        ' Generation reads through a separate DatabaseInfo built from providerName and connStr,
        ' not through dbInfo. The two must describe the same database for the generated statements
        ' to match the data they run against.
        Using script As New ExecuteSqlScript(dbInfo, scriptPathFixLoop)


            ' erstes Fix-Skript ausführen
            If Not script.Run(False) Then
                ' A False result from Run is turned into an exception carrying ErrText and
                ' ExecException, which ends the repair.
                Throw New InvalidOperationException(script.ErrText, script.ExecException)
            End If

            ' The loop ends only when a run reports zero affected rows. For example, pass 2
            ' deletes 4 rows, so pass 3 is generated; it finds nothing to change and the loop
            ' stops.
            Do While script.TotalRecordsAffected > 0
                fileNumber = fileNumber + 1
                scriptPathFixLoop = AddNumberToFileName(scriptPath, fileNumber)

                ' Fix-Skript generien
                CreateRepairForeignKeyDataScript(dbdf, scriptPathFixLoop, fileNumber, providerName, connStr, False)

                ' Fix-Skript ausführen
                script.ScriptFilePath = Nothing
                ' The runner object is reused for every pass; only its script path changes before
                ' the next Run.
                script.ScriptFilePath = scriptPathFixLoop
                If Not script.Run(False) Then
                    Throw New InvalidOperationException(script.ErrText, script.ExecException)
                End If
            Loop


        End Using

        Return True
    End Function

    ''' <summary>
    ''' Prefixes the file name with the pass number padded to two digits. For example,
    ''' (C:\fix\repair.sql, 3) gives C:\fix\03_repair.sql, while 120 gives 120_repair.sql because 00
    ''' is only a minimum width.
    ''' </summary>
    Private Function AddNumberToFileName(filePath As String, number As Integer) As String
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))
        Dim pth As String, fname As String
        pth = IO.Path.GetDirectoryName(filePath)
        fname = Path.GetFileName(filePath)
        Return Path.Combine(pth, $"{number.ToString("00")}_{fname}")
    End Function

    ''' <summary>
    ''' Entfehrnt nicht aufgelöste Beziehungen.
    ''' Existiert eine Spalte dan es wird stets ein Kind-Datensatz fallengelassen. 
    ''' </summary>
    Public Sub CreateRepairForeignKeyDataScript(dbdf As DBDefinitionFile, scriptPath As String, fileNumber As Integer, providerName As ProviderName, connStr As String, withCheckStmnt As Boolean)
        ' Writes one script in two sections. The first holds fix statements for nullable FK
        ' columns; the second holds the DELETE or UPDATE per relation from CreateDataDelStmnt,
        ' grouped under a banner per table. Fixes come first, so those values are already NULL
        ' before orphans are handled. Both sections query the database while generating.
        If dbdf Is Nothing Then Throw New ArgumentNullException(NameOf(dbdf))
        If providerName = Nothing Then Throw New ArgumentNullException(NameOf(providerName))
        If String.IsNullOrWhiteSpace(connStr) Then Throw New ArgumentNullException(NameOf(connStr))

        Dim backupCopyDir As String
        ' A DatabaseInfo owned by this call; the Using block below disposes its connection
        ' together with the command and the writer.
        Dim dbInfo As New DatabaseInfo(providerName, connStr, False, False)
        Dim destTables As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)

        ' Backups go to the script's folder and reach CreateDataDelStmnt through
        ' RelationDataCheckArgs.
        backupCopyDir = Path.GetDirectoryName(scriptPath)

        ' The file is overwritten, not appended, so regenerating a pass with the same number
        ' replaces its script.
        Using sw As New StreamWriter(scriptPath, append:=False), command As DbCommand = dbInfo.CreateDbCommand(300), connection As DbConnection = dbInfo.Connection
            sw.WriteLine("--" & StrDup(80, "-"c))
            sw.WriteLine("-- Auto generated Script")
            sw.WriteLine("-- Erstellt am " & DateTime.Now.ToString)
            sw.WriteLine("--" & StrDup(80, "-"c))

            ' The same table list and relation order drive both sections of the script.
            destTables = dbdf.LastVersionWithAllTables.ActiveTables
            command.CommandType = CommandType.Text
            ' Must be open before either loop, because CreateDataFixStmnt and CreateDataDelStmnt
            ' execute queries through command while the script is built.
            dbInfo.Connection.Open()

            sw.WriteLine("--" & StrDup(80, "-"c))
            sw.WriteLine("-- Korrekturen ausführen")
            sw.WriteLine("--" & StrDup(80, "-"c))

            For Each tbl As Table In destTables
                Dim rels = tbl.GetRelations(True)
                For Each rel As Relation In rels
                    Dim cmdStmnt = CreateDataFixStmnt(rel, command)
                    ' Nothing or an empty string means no column needed fixing or the relation
                    ' cascades, so no GO is written for it.
                    If String.IsNullOrWhiteSpace(cmdStmnt) Then Continue For
                    sw.WriteLine(cmdStmnt)
                    sw.WriteLine("GO")
                Next

            Next
            sw.Flush()

            For Each tbl As Table In destTables
                Dim rels = tbl.GetRelations(True)
                ' Tables without relations get no banner. A table whose relations all return empty
                ' text still gets its banner.
                If rels.Count = 0 Then Continue For

                sw.WriteLine()
                sw.WriteLine("--" & StrDup(80, "="c))
                sw.WriteLine("--" & tbl.Name)
                sw.WriteLine("--" & StrDup(80, "="c))
                For Each rel As Relation In rels
                    ' A new RelationDataCheckArgs per relation carries the shared command, the
                    ' provider, the backup folder and the pass number. CreateDataDelStmnt runs its
                    ' SELECT and may write a CSV file as a side effect.
                    Dim cmdStmnt = CreateDataDelStmnt(rel, New RelationDataCheckArgs(command, providerName, backupCopyDir, fileNumber), withCheckStmnt)
                    If Not String.IsNullOrWhiteSpace(cmdStmnt) Then
                        sw.WriteLine(cmdStmnt)
                        sw.WriteLine("GO")
                    End If
                    ' Flushing after each relation keeps what was already written on disk if a
                    ' later relation's query throws.
                    sw.Flush()
                Next
            Next
            sw.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Erstellt alle SQL-Statements um missverstaendliche Daten zu korrigieren
    ''' </summary>
    Friend Function CreateDataFixStmnt(relation As Relation, command As DbCommand) As String
        ' Writes fixes only for columns that currently hold matching values. Each candidate first
        ' runs a SELECT Count(*) through command, and only a positive count produces the UPDATE,
        ' headed by PrintStmnt with that count. Several columns are separated by a blank line and
        ' GO; the caller adds the final GO.
        If relation Is Nothing Then Throw New ArgumentNullException(NameOf(relation))
        If command Is Nothing Then Throw New ArgumentNullException(NameOf(command))

        ' Returns Nothing when no non-excluded FK column is nullable, since such relations have
        ' nothing to set to NULL.
        If Not FKHasColAllowNull(relation) Then Return Nothing

        Dim strBuilder As New StringBuilder
        For Each relCol As RelationColumn In relation.RelationColumns
            ' Cascading relations give an empty string rather than Nothing; callers treat both as
            ' nothing to write.
            If relation.DependencyDataAction = Ixtelix.Core.DependencyUpdateAction.Cascade Then Continue For
            If Not relCol.FkColumn.AllowNull Then Continue For

            Dim dataFixStmnt As String
            ' Statement mit Count ausführen
            dataFixStmnt = CreateSqlFixStatement(relCol, True)
            If String.IsNullOrWhiteSpace(dataFixStmnt) Then Continue For


            command.CommandText = dataFixStmnt
            ' The count runs now, during generation. For example, a count of 12 writes the header
            ' ending in Rowcount: 12, followed by the UPDATE.
            Dim cnt = command.ExecuteScalar

            'Nur wenn Count > 0 dann das Skript kreieren
            If cnt Is Nothing OrElse CInt(cnt) <= 0 Then Continue For

            ' Same WHERE clause as the count, now as an UPDATE that sets the column to NULL.
            dataFixStmnt = CreateSqlFixStatement(relCol, False)
            If String.IsNullOrWhiteSpace(dataFixStmnt) Then Continue For
            If strBuilder.Length > 0 Then
                strBuilder.AppendLine()
                strBuilder.AppendLine("GO")
            End If
            strBuilder.AppendLine(String.Format(PrintStmnt, relation.FkTable.Name, relation.PkTable.Name, relation.Name, cnt))
            strBuilder.Append(dataFixStmnt)
        Next

        Return strBuilder.ToString
    End Function


    ''' <summary>
    ''' Builds the same UPDATE statements without querying, so every nullable non-excluded column
    ''' gets one whatever the data holds. The statements are joined by ';' and a blank line instead
    ''' of GO.
    ''' </summary>
    Friend Function CreateDataFixStmnt(relation As Relation) As String
        If relation Is Nothing Then Throw New ArgumentNullException(NameOf(relation))

        If Not FKHasColAllowNull(relation) Then Return Nothing

        Dim strBuilder As New StringBuilder
        For Each relCol As RelationColumn In relation.RelationColumns
            If relation.DependencyDataAction = Ixtelix.Core.DependencyUpdateAction.Cascade Then Continue For
            If Not relCol.FkColumn.AllowNull Then Continue For

            Dim dataFixStmnt As String
            dataFixStmnt = CreateSqlFixStatement(relCol, False)
            If String.IsNullOrWhiteSpace(dataFixStmnt) Then Continue For
            If strBuilder.Length > 0 Then
                strBuilder.AppendLine(";")
                strBuilder.AppendLine()
            End If
            strBuilder.Append(dataFixStmnt)
        Next

        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Builds either a SELECT Count(*) or an UPDATE ... SET col = NULL over the FK table; both
    ''' share one WHERE. The column must equal the literal SqlGetValueString builds from an empty
    ''' value or, when a default is defined, equal the default; UniqueIdentifier columns compare
    ''' only with the fixed literal and ignore the default. Returns Nothing for excluded or
    ''' non-nullable columns.
    ''' </summary>
    Private Function CreateSqlFixStatement(relCol As RelationColumn, createCount As Boolean) As String
        If relCol Is Nothing Then Throw New ArgumentNullException(NameOf(relCol))
        If SkipWhereCol(relCol.FkColumn) Then Return Nothing
        If Not relCol.FkColumn.AllowNull Then Return Nothing

        Dim strBuilder As New StringBuilder

        If createCount Then
            strBuilder.Append("SELECT ")
            strBuilder.Append("Count(*)")
            strBuilder.Append(" FROM ")
            strBuilder.Append(DBInfoConstants.GetQuotedString(relCol.Relation.FkTable.Name))
        Else
            strBuilder.Append("UPDATE ")
            strBuilder.Append(DBInfoConstants.GetQuotedString(relCol.Relation.FkTable.Name))
            strBuilder.Append(" SET ")
            strBuilder.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
            strBuilder.Append(" = NULL ")
        End If
        strBuilder.Append(" WHERE ")
        strBuilder.Append("(")
        strBuilder.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
        If relCol.FkColumn.DataType = DataType.UniqueIdentifier Then
            strBuilder.Append(" = '00000000-0000-0000-0000-000000000000'")
        Else
            strBuilder.Append(" = " & SqlSringHelper.SqlGetValueString("", relCol.FkColumn.DataType.GetNetType))
            If Not String.IsNullOrWhiteSpace(relCol.FkColumn.DefaultValue) Then
                strBuilder.Append(" OR ")
                strBuilder.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
                strBuilder.Append(" = " & SqlSringHelper.SqlGetValueString(relCol.FkColumn.DefaultValue, relCol.FkColumn.DataType.GetNetType))
            End If
        End If

        strBuilder.Append(")")
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Erstellt das Löschstatement für die die gegebene Beziehung
    ''' </summary>
    ''' <remarks>
    ''' Existiert eine Spalte dan es wird stets ein Kind-Datensatz fallengelassen.
    ''' </remarks>
    Friend Function CreateDataDelStmnt(relation As Relation, dataCheckArgs As RelationDataCheckArgs, Optional withCheckStmnt As Boolean = False) As String
        ' Loads the orphaned child rows of one relation and returns the script text for them. That
        ' text holds a PrintStmnt header with the row count, optionally the SELECT itself as a
        ' check, a backup note, and the statement from the one-argument overload. Returns an empty
        ' string when no orphans exist, so nothing is written for that relation.
        If relation Is Nothing Then Throw New ArgumentNullException(NameOf(relation))
        If dataCheckArgs Is Nothing Then Throw New ArgumentNullException(NameOf(dataCheckArgs))

        'Wenn Cascade Delete aktiv, dann wird nichts gesetzt
        If relation.DependencyDataAction = Ixtelix.Core.DependencyUpdateAction.Cascade Then
            ' Cascading relations return before any query runs.
            Return Nothing
        End If

        Dim strBuilderResult As New StringBuilder
        Dim strBuilderSelectInto As New StringBuilder
        strBuilderSelectInto.Append("SELECT ")
        strBuilderSelectInto.Append(DBInfoConstants.GetQuotedString(relation.FkTable.Name))
        strBuilderSelectInto.AppendLine(".* ")
        ' The join and WHERE are the same ones the DELETE or UPDATE uses, so the loaded rows are
        ' the rows that statement targets at generation time.
        strBuilderSelectInto.AppendLine(CreateJoinStmnt(relation))
        strBuilderSelectInto.Append(CreateWhereStmnt(relation))

        ' The caller's shared command is reused; its text is overwritten for each relation.
        dataCheckArgs.Command.CommandText = strBuilderSelectInto.ToString

        Using dt As DataTable = CreateDataTable(dataCheckArgs.ProviderName, dataCheckArgs.Command)
            If dt Is Nothing Then Return strBuilderResult.ToString
            If dt.Rows.Count = 0 Then Return strBuilderResult.ToString

            ' For example, 7 orphans in Orders for FK_Orders_Customers give the header line with
            ' FK-Table: Orders, PK-Table: Customers and Rowcount: 7.
            Dim headerStmnt As String = String.Format(PrintStmnt, relation.FkTable.Name, relation.PkTable.Name, relation.Name, dt.Rows.Count)

            strBuilderResult.Append(headerStmnt)

            If withCheckStmnt Then
                ' ORDER BY DateEdited DESC is added only to the check SELECT written to the
                ' script. It is added after the query has run, so it does not change the row order
                ' in the backup.
                Dim orderStmnt As String = CreateOrderBy(relation.FkTable)
                If Not String.IsNullOrWhiteSpace(orderStmnt) Then
                    strBuilderSelectInto.AppendLine()
                    strBuilderSelectInto.Append(orderStmnt)
                End If
                If strBuilderResult.Length > 0 Then strBuilderResult.AppendLine()
                strBuilderResult.AppendLine(strBuilderSelectInto.ToString)
                ' The check SELECT forms its own batch, ended by GO, ahead of the backup note and
                ' the modifying statement.
                strBuilderResult.Append("GO")
            End If

            ' A backup is written when at least one non-excluded FK column cannot be NULL, or when
            ' all are excluded. That covers the DELETE case and also mixed relations that get an
            ' UPDATE. It is written at generation time, so it exists even if the script later fails
            ' or is never run.
            If Not FKColsAllowNull(relation) Then
                Dim backupFileName As String
                If dataCheckArgs.FileNumber > 0 Then
                    ' For example, pass 3 and relation FK_Orders_Customers give
                    ' 03_FK_Orders_Customers.csv in the script folder. A FileNumber of 0 or less
                    ' drops the prefix.
                    backupFileName = System.IO.Path.Combine(dataCheckArgs.BackupDir, dataCheckArgs.FileNumber.ToString("00") & "_" & relation.Name & ".csv")
                Else
                    backupFileName = System.IO.Path.Combine(dataCheckArgs.BackupDir, relation.Name & ".csv")
                End If
                BackupData(dt, backupFileName)
                If strBuilderResult.Length > 0 Then strBuilderResult.AppendLine()
                strBuilderResult.Append("-- Daten wurden gesichert in " & backupFileName)
            End If
            ' Built from the metadata alone; nothing more is queried.
            Dim relationDelStmnt As String = CreateDataDelStmnt(relation)
            If Not String.IsNullOrWhiteSpace(relationDelStmnt) Then
                If strBuilderResult.Length > 0 Then strBuilderResult.AppendLine()
                strBuilderResult.Append(relationDelStmnt)
            End If

        End Using


        Return strBuilderResult.ToString
    End Function

    ''' <summary>
    ''' Erstellt das Lösch- bzw. Update-Statement für die gegebene Beziehung
    ''' </summary>
    Friend Function CreateDataDelStmnt(relation As Relation) As String
        ' Chooses by nullability. With no non-excluded nullable FK column, the orphan rows are
        ' deleted; otherwise they are updated. The result is a three-line banner comment followed
        ' by a statement in the DELETE/UPDATE ... FROM ... LEFT OUTER JOIN form, so its WHERE can
        ' test PKTbl.
        If relation Is Nothing Then Throw New ArgumentNullException(NameOf(relation))

        'Wenn Cascade Delete aktiv, dann wird nichts gesetzt
        If relation.DependencyDataAction = Ixtelix.Core.DependencyUpdateAction.Cascade Then Return Nothing

        Dim strBuilderResult As New StringBuilder
        Dim strBuilderStmnt As New StringBuilder

        If Not FKHasColAllowNull(relation) Then
            strBuilderResult.AppendLine("--" & StrDup(80, "-"c))
            strBuilderResult.AppendLine("--!!LÖSCHEN!!")
            strBuilderResult.Append("--" & StrDup(80, "-"c))
            strBuilderStmnt.Append("DELETE ")
            strBuilderStmnt.AppendLine(DBInfoConstants.GetQuotedString(relation.FkTable.Name))
            strBuilderStmnt.AppendLine(CreateJoinStmnt(relation))
            strBuilderStmnt.Append(CreateWhereStmnt(relation))
        Else
            Dim strBuilderSet As New StringBuilder
            ' Nullable non-excluded columns become NULL, non-nullable ones with a default get that
            ' default, and non-nullable ones without a default keep their value. For example,
            ' (CompanyNr, CustomerId nullable, StoreId not null with default 1) gives SET
            ' CustomerId = NULL, StoreId = the literal built from 1, and leaves CompanyNr
            ' untouched.
            For Each relCol As RelationColumn In relation.RelationColumns
                If SkipWhereCol(relCol.FkColumn) Then Continue For
                If relCol.FkColumn.AllowNull Then
                    If strBuilderSet.Length > 0 Then strBuilderSet.Append(", ")
                    strBuilderSet.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
                    strBuilderSet.Append(" = NULL")
                ElseIf Not String.IsNullOrWhiteSpace(relCol.FkColumn.DefaultValue) Then
                    If strBuilderSet.Length > 0 Then strBuilderSet.Append(", ")
                    strBuilderSet.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
                    strBuilderSet.Append(" = ")
                    strBuilderSet.Append(SqlSringHelper.SqlGetValueString(relCol.FkColumn.DefaultValue, relCol.FkColumn.DataType.GetNetType))
                End If
            Next

            ' Always true in this branch: FKHasColAllowNull found a non-excluded nullable column,
            ' and the loop turned it into a NULL assignment.
            If strBuilderSet.Length > 0 Then
                strBuilderResult.AppendLine("--" & StrDup(80, "-"c))
                strBuilderResult.AppendLine("--!!UPDATEN!!")
                strBuilderResult.Append("--" & StrDup(80, "-"c))
                strBuilderStmnt.Append("UPDATE ")
                strBuilderStmnt.Append(DBInfoConstants.GetQuotedString(relation.FkTable.Name))
                strBuilderStmnt.Append(" SET ")
                strBuilderStmnt.AppendLine(strBuilderSet.ToString)
                strBuilderStmnt.AppendLine(CreateJoinStmnt(relation))
                strBuilderStmnt.Append(CreateWhereStmnt(relation))
            End If
        End If

        If strBuilderStmnt.Length > 0 Then
            If strBuilderResult.Length > 0 Then strBuilderResult.AppendLine()
            strBuilderResult.Append(strBuilderStmnt.ToString)
        End If

        Return strBuilderResult.ToString
    End Function

    ''' <summary>
    ''' Joins on every relation column, excluded ones included, combined with AND. The PKTbl alias
    ''' keeps the parent side distinct even when a relation refers to its own table. A child without
    ''' a matching parent gets NULL in all PKTbl columns.
    ''' </summary>
    Private Function CreateJoinStmnt(rel As Relation) As String
        If rel Is Nothing Then Throw New ArgumentNullException("rel")

        Dim strBuilder As New StringBuilder
        strBuilder.Append("FROM ")
        strBuilder.Append(DBInfoConstants.GetQuotedString(rel.FkTable.Name))
        strBuilder.Append(" LEFT OUTER JOIN ")
        strBuilder.Append(DBInfoConstants.GetQuotedString(rel.PkTable.Name))
        strBuilder.Append(" AS PKTbl")
        strBuilder.Append(" ON ")
        Dim strBuilderRelCols As New StringBuilder
        For Each relCol As RelationColumn In rel.RelationColumns
            If strBuilderRelCols.Length > 0 Then
                strBuilderRelCols.Append(" AND ")
            End If
            strBuilderRelCols.Append(DBInfoConstants.GetQuotedString(rel.FkTable.Name))
            strBuilderRelCols.Append(".")
            strBuilderRelCols.Append(DBInfoConstants.GetQuotedString(relCol.FkColumn.Name))
            strBuilderRelCols.Append(" = ")
            strBuilderRelCols.Append("PKTbl")
            strBuilderRelCols.Append(".")
            strBuilderRelCols.Append(DBInfoConstants.GetQuotedString(relCol.PkColumn.Name))
        Next
        strBuilder.Append(strBuilderRelCols.ToString)
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns WHERE (FK values set) AND (parent missing). With a non-excluded nullable column,
    ''' both groups use OR over the nullable columns, excluded nullable ones included, since these
    ''' loops test only AllowNull. Otherwise both groups use AND over every relation column. For
    ''' example, a nullable CustomerId gives ((Orders.CustomerId IS NOT NULL AND ...)) AND (PKTbl.Id
    ''' IS NULL).
    ''' </summary>
    Private Function CreateWhereStmnt(rel As Relation) As String
        If rel Is Nothing Then Throw New ArgumentNullException(NameOf(rel))

        Dim strBuilder As New StringBuilder
        strBuilder.Append("WHERE ")
        Dim strBuilderPart As New StringBuilder

        strBuilder.Append("(")
        If FKHasColAllowNull(rel) Then
            For Each relCol As RelationColumn In rel.RelationColumns
                If Not relCol.FkColumn.AllowNull Then Continue For
                If strBuilderPart.Length > 0 Then
                    strBuilderPart.Append(" OR ")
                End If
                strBuilderPart.Append(CreateWhereExpression(relCol))
            Next
        Else
            For Each relCol As RelationColumn In rel.RelationColumns
                If strBuilderPart.Length > 0 Then strBuilderPart.Append(" AND ")
                strBuilderPart.Append(CreateWhereExpression(relCol))
            Next
        End If
        strBuilder.Append(strBuilderPart.ToString)
        strBuilder.Append(")")
        strBuilder.Append(" AND ")
        strBuilder.Append("(")
        ' The builder is reused for the parent-side group, so it has to be cleared first.
        strBuilderPart.Clear()
        If FKHasColAllowNull(rel) Then
            For Each relCol As RelationColumn In rel.RelationColumns
                If Not relCol.FkColumn.AllowNull Then Continue For
                If strBuilderPart.Length > 0 Then
                    strBuilderPart.Append(" OR ")
                End If
                strBuilderPart.Append("PKTbl")
                strBuilderPart.Append(".")
                strBuilderPart.Append(DBInfoConstants.GetQuotedString(relCol.PkColumn.Name))
                strBuilderPart.Append(" IS NULL")
            Next
        Else
            For Each relCol As RelationColumn In rel.RelationColumns
                If strBuilderPart.Length > 0 Then strBuilderPart.Append(" AND ")
                strBuilderPart.Append("PKTbl")
                strBuilderPart.Append(".")
                strBuilderPart.Append(DBInfoConstants.GetQuotedString(relCol.PkColumn.Name))
                strBuilderPart.Append(" IS NULL")
            Next
        End If

        strBuilder.Append(strBuilderPart.ToString)
        strBuilder.Append(")")

        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' A non-nullable column gives just (col IS NOT NULL). A nullable one must also differ from the
    ''' fixed literal or the empty-value literal and, when a default is defined, from the default.
    ''' Those are the values CreateSqlFixStatement sets to NULL, so they are not counted as orphans.
    ''' </summary>
    Private Function CreateWhereExpression(rcol As RelationColumn) As String
        If rcol Is Nothing Then Throw New ArgumentNullException(NameOf(rcol))
        Dim strBuilder As New StringBuilder
        strBuilder.Append("(")

        strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.Relation.FkTable.Name))
        strBuilder.Append(".")
        strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.FkColumn.Name))
        strBuilder.Append(" IS NOT NULL")
        If rcol.FkColumn.AllowNull Then
            If strBuilder.Length > 0 Then strBuilder.Append(" AND ")
            strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.Relation.FkTable.Name))
            strBuilder.Append(".")
            strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.FkColumn.Name))
            If rcol.FkColumn.DataType = DataType.UniqueIdentifier Then
                strBuilder.Append(" <> '00000000-0000-0000-0000-000000000000'")
            Else
                strBuilder.Append(" <> " & SqlSringHelper.SqlGetValueString("", rcol.FkColumn.DataType.GetNetType))
                If Not String.IsNullOrWhiteSpace(rcol.FkColumn.DefaultValue) Then
                    If strBuilder.Length > 0 Then strBuilder.Append(" AND ")
                    strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.Relation.FkTable.Name))
                    strBuilder.Append(".")
                    strBuilder.Append(DBInfoConstants.GetQuotedString(rcol.FkColumn.Name))
                    strBuilder.Append(" <> ")
                    strBuilder.Append(SqlSringHelper.SqlGetValueString(rcol.FkColumn.DefaultValue, rcol.FkColumn.DataType.GetNetType))
                End If
            End If
        End If

        strBuilder.Append(")")
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns an empty string when the table has no DateEdited column, and the caller then adds no
    ''' ORDER BY.
    ''' </summary>
    Private Function CreateOrderBy(table As Table) As String
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        If Not table.Columns.Exists("DateEdited") Then Return ""

        Dim strBuilder As New StringBuilder
        strBuilder.Append("ORDER BY ")
        strBuilder.Append(DBInfoConstants.GetQuotedString(table.Name))
        strBuilder.Append(".")
        strBuilder.Append(DBInfoConstants.GetQuotedString("DateEdited"))
        strBuilder.Append(" DESC")
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Fills a new DataTable named Temp; MissingSchemaAction.Add creates its columns from the
    ''' result. Fill leaves an already open connection open, so the same connection serves the next
    ''' relation.
    ''' </summary>
    Private Function CreateDataTable(provider As ProviderName, selectCommand As System.Data.Common.DbCommand) As System.Data.DataTable
        If selectCommand Is Nothing Then Throw New ArgumentNullException(NameOf(selectCommand))
        Dim dt As New DataTable("Temp") With {.Locale = Globalization.CultureInfo.InvariantCulture}
        Using da As DbDataAdapter = provider.CreateDbDataAdapter()
            da.AcceptChangesDuringFill = True
            da.MissingSchemaAction = MissingSchemaAction.Add
            da.FillLoadOption = LoadOption.OverwriteChanges
            da.SelectCommand = selectCommand
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Thin validating wrapper: the backup is the plain CSV export of the loaded orphan rows.
    ''' </summary>
    Private Sub BackupData(dt As DataTable, filePath As String)
        If dt Is Nothing Then Throw New ArgumentNullException(NameOf(dt))
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))

        ExportToCsv(dt, filePath)
    End Sub

    ''' <summary>
    ''' Writes a semicolon-separated file in UTF-8 with a byte order mark. Header names are
    ''' unquoted, numbers are unquoted, and everything else is quoted, inner quotes doubled, with line
    ''' breaks removed so each row stays on one line.
    ''' </summary>
    Public Sub ExportToCsv(dataTable As DataTable, filePath As String)
        ' For example, columns Id and Note with the row (5, say "hi") give the lines Id;Note and
        ' 5;"say ""hi""". Dates use the current culture's format and numbers their default
        ' ToString, so the date and decimal formats depend on the machine.
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))

        Using sw As New StreamWriter(filePath, False, System.Text.Encoding.UTF8)
            Dim strBuilder As New StringBuilder
            For Each col As DataColumn In dataTable.Columns
                If strBuilder.Length > 0 Then strBuilder.Append(";")
                strBuilder.Append(col.ColumnName)
            Next
            sw.WriteLine(strBuilder.ToString)
            strBuilder.Clear()
            For Each row As DataRow In dataTable.Rows
                ' Cells are read by index, so they line up with the header order.
                For colNr As Integer = 0 To (dataTable.Columns.Count - 1)
                    If strBuilder.Length > 0 Then strBuilder.Append(";")
                    ' The type tests use the runtime type of each value through IsDateType and
                    ' IsNumericType, not the column's declared type.
                    If row(colNr).GetType.IsDateType Then
                        strBuilder.Append(CDate(row(colNr)).ToString(Globalization.DateTimeFormatInfo.CurrentInfo))
                    ElseIf row(colNr).GetType.IsNumericType Then
                        strBuilder.Append(row(colNr).ToString)
                    Else
                        strBuilder.Append(""""c)
                        strBuilder.Append(row(colNr).ToString.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace("""", """"""))
                        strBuilder.Append(""""c)
                    End If
                Next
                sw.WriteLine(strBuilder.ToString)
                strBuilder.Clear()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Prüft ob die Beziehung laut Definition durch die Beziehungsauflösung gelöscht oder geupdated werden kann
    ''' </summary>
    Friend Function FKHasColAllowNull(rel As Relation) As Boolean
        ' True when any non-excluded FK column is nullable, which selects UPDATE over DELETE. For
        ' example, (CompanyNr, CustomerId nullable) gives True, while a relation on CompanyNr
        ' alone gives False and its orphans are deleted.
        If rel Is Nothing Then Throw New ArgumentNullException(NameOf(rel))
        'Spaltenname "CompanyNr" ausschliessen
        Return rel.RelationColumns.Where(Function(itm) Not SkipWhereCol(itm.FkColumn)).ToList.Where(Function(itm) If(itm.FkColumn?.AllowNull, False)).Count > 0
    End Function

    ''' <summary>
    ''' True when every non-excluded FK column is nullable. It is False when all columns are
    ''' excluded, as their rows are then deleted. Example: (CompanyNr, CustomerId) with
    ''' CustomerId nullable gives True, so no backup is written.
    ''' </summary>
    Private Function FKColsAllowNull(rel As Relation) As Boolean
        ' For example, (OrderId not null, LineId nullable) gives False here but True in
        ' FKHasColAllowNull, so the rows are backed up and then updated.
        If rel Is Nothing Then Throw New ArgumentNullException(NameOf(rel))

        Dim list = rel.RelationColumns.Where(Function(itm) Not SkipWhereCol(itm.FkColumn)).ToList()
        Return list.Count > 0 AndAlso list.Where(Function(itm) If(itm.FkColumn?.AllowNull, False)).Count = list.Count
    End Function

    ''' <summary>
    ''' Throws for a missing column. Matching is case-insensitive, so companynr is skipped as well.
    ''' </summary>
    Private Function SkipWhereCol(col As Column) As Boolean
        If col Is Nothing Then Throw New ArgumentNullException(NameOf(col))
        'Wenn Spalte gesucht Skippen
        Return ExcludeColumns.Where(Function(itm) String.Equals(itm, col.Name, StringComparison.InvariantCultureIgnoreCase)).Count <> 0
    End Function
End Module
