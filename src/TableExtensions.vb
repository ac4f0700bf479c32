' Generates SQL script text that creates, drops, renames and rebuilds database tables described by
' a Table model, branching on DBAppType between Firebird syntax and the other dialect. Statements
' are built with StringBuilder and joined by "GO" lines as batch separators. Helpers return
' Nothing or an empty string when they have nothing to emit, and callers test with
' IsNullOrWhiteSpace before appending. The main update path starts in SqlUpdateTable, which builds
' the copy statement first and passes it to SqlUpdateTableStatement. That method drops foreign
' keys and defaults, frees the old key names, creates a "Tmp_" copy with its keys, copies the
' rows, drops the old table, renames the copy, and restores relations and descriptions. When a
' DatabaseInfo is supplied, names and existence checks come from the live database; otherwise they
' are derived from the model.
Imports System.Collections.ObjectModel
Imports System.Text
Imports Ixtelix.Core
Imports Ixtelix.Data.Info
Imports Entity.DBShema

Public Module TableExtensions
#Region "Drop Table"

    ''' <summary>
    ''' Builds the existence guard placed before a DROP. The object name sits unquoted inside the
    ''' literal, prefixed with the schema, and dropTemp checks the "Tmp_" name instead. Example for
    ''' a table Orders on the non-Firebird branch: IF OBJECT_ID('&lt;schema&gt;.Orders', 'U') IS NOT
    ''' NULL. The Firebird branch leaves out the 'U' type argument.
    ''' </summary>
    Private Function SqlIfExistTable(ByVal table As Table, ByVal dbAppType As DBAppType, Optional ByVal dropTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.Append("IF OBJECT_ID('")
        sb.Append(DBInfoConstants.DBSchema(dbAppType))
        sb.Append(".")
        If dropTemp Then
            sb.Append(CreateTempName(table))
        Else
            sb.Append(table.Name)
        End If
        If dbAppType = DBAppType.Firebird Then
            sb.Append("')")
        Else
            sb.Append("', 'U')")
        End If
        sb.Append(" IS NOT NULL")

        Return sb.ToString()
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function SqlDropTable(ByVal table As Table, ByVal dbAppType As DBAppType, Optional ByVal dropTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.AppendLine(SqlIfExistTable(table, dbAppType, dropTemp))
        sb.Append(vbTab)
        sb.Append("DROP TABLE ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        If dropTemp Then
            sb.Append(DBInfoConstants.GetQuotedString(CreateTempName(table)))
        Else
            sb.Append(DBInfoConstants.GetQuotedString(table.Name))
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Rename Table"

    ''' <summary>
    ''' Table-level rename. It validates the arguments and delegates to the string overload without
    ''' a tableName. On Firebird that yields ALTER TABLE ... RENAME, and on the other branch an
    ''' sp_rename call. The table argument is only checked for null.
    ''' </summary>
    Private Function SqlRename(ByVal table As Table, ByVal oldName As String, ByVal newName As String, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If String.IsNullOrWhiteSpace(oldName) Then
            Throw New ArgumentNullException(NameOf(oldName))
        End If

        If String.IsNullOrWhiteSpace(newName) Then
            Throw New ArgumentNullException(NameOf(newName))
        End If

        Return SqlRename(oldName, newName, dbAppType)
    End Function

    ''' <summary>
    ''' Renames a table or, when tableName is set, a key on that table. objType 1 marks a primary
    ''' key, and any other value takes the index path. The non-Firebird branch ignores tableName and
    ''' objType and always renames oldName within the schema. The result may be Nothing, so callers
    ''' test it before appending.
    ''' </summary>
    Private Function SqlRename(ByVal oldName As String, ByVal newName As String, ByVal dbAppType As DBAppType, Optional ByVal tableName As String = Nothing, Optional ByVal objType As Integer = 0) As String
        If String.IsNullOrWhiteSpace(oldName) Then
            Throw New ArgumentNullException(NameOf(oldName))
        End If

        If String.IsNullOrWhiteSpace(newName) Then
            Throw New ArgumentNullException(NameOf(newName))
        End If

        Dim sb As New StringBuilder()

        If dbAppType = DBAppType.Firebird Then
            If String.IsNullOrWhiteSpace(tableName) Then
                sb.Append("ALTER TABLE ")
                sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
                sb.Append(".")
                sb.Append(DBInfoConstants.GetQuotedString(oldName))
                sb.Append(" RENAME ")
                sb.Append(DBInfoConstants.GetQuotedString(newName))
            Else
                ' On Firebird a primary key is not renamed but dropped outright, so the "old_"
                ' newName passed by SqlUpdateTableStatement is not used on this path.
                sb.Append("ALTER ")
                If objType = 1 Then ' Primary key
                    sb.Append("TABLE ")
                    sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
                    sb.Append(".")
                    sb.Append(DBInfoConstants.GetQuotedString(tableName))
                    sb.Append(" DROP PRIMARY KEY")
                Else
                    ' Index names that begin with "ASA" (case-insensitive) produce no statement,
                    ' and the caller then appends nothing for this key.
                    If oldName.StartsWith("ASA", StringComparison.InvariantCultureIgnoreCase) Then
                        Return Nothing
                    End If
                    sb.Append("INDEX ")
                    sb.Append(DBInfoConstants.GetQuotedString(oldName))
                    sb.Append(" ON ")
                    sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
                    sb.Append(".")
                    sb.Append(DBInfoConstants.GetQuotedString(tableName))
                    sb.Append(" RENAME ")
                    sb.Append("TO ")
                    sb.Append(DBInfoConstants.GetQuotedString(newName))
                End If
            End If
        Else
            ' sp_rename takes the names as string literals, so oldName and newName are embedded
            ' unquoted, and only the old name gets the schema prefix. Example: key PK_Orders
            ' renamed for a rebuild gives EXEC sp_rename '<schema>.PK_Orders', 'old_PK_Orders'.
            sb.Append("EXEC sp_rename '")
            sb.Append(DBInfoConstants.DBSchema(dbAppType))
            sb.Append(".")
            sb.Append(oldName)
            sb.Append("', '")
            sb.Append(newName)
            sb.Append("'")
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Create Table"

    ''' <summary>
    ''' Produces a full recreate script: a conditional drop, a GO, then the complete CREATE TABLE
    ''' script from SqlCreateTable, including keys and, unless noRelations is set, foreign keys and
    ''' descriptions.
    ''' </summary>
    Public Function SqlCreateAndDrop(ByVal table As Table, ByVal noRelations As Boolean, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.AppendLine(SqlDropTable(table, dbAppType))
        sb.AppendLine("GO")

        sb.Append(SqlCreateTable(table, noRelations, dbAppType))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds CREATE TABLE with the active columns and inline primary and unique key constraints,
    ''' then adds foreign keys and description properties as separate GO batches. With createTemp
    ''' the table gets the "Tmp_" name and no keys, relations or descriptions.
    ''' SqlUpdateTableStatement adds the keys afterwards with ALTER TABLE and the rest after the
    ''' rename.
    ''' </summary>
    Public Function SqlCreateTable(ByVal table As Table, ByVal noRelations As Boolean, ByVal dbAppType As DBAppType, Optional ByVal createTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.Append("CREATE TABLE ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        If createTemp = True Then
            sb.Append(DBInfoConstants.GetQuotedString(CreateTempName(table)))
        Else
            sb.Append(DBInfoConstants.GetQuotedString(table.Name))
        End If

        sb.Append("(")
        sb.AppendLine()

        ' The key clauses are built before the column loop because the last column's trailing
        ' comma depends on whether a primary key clause follows.
        Dim pkStmt As String = ""
        Dim ukStmt As String = ""

        If createTemp = False Then
            pkStmt = SqlCreatePrimaryKey(table, True, dbAppType)
        End If
        If createTemp = False Then
            ukStmt = SqlCreateUniqueKey(table, True, dbAppType)
        End If

        ' Every column except the last ends with a comma and a line break. The last column gets a
        ' bare comma only if a primary key follows. Example with three columns and a key: "c1,"
        ' and "c2," on their own lines, then "c3," followed by a new line, a tab and the PK
        ' clause.
        Dim index As Integer = 0
        Dim indexCount As Integer = table.ActiveColumns.Count
        For Each col As Column In table.ActiveColumns
            index += 1
            sb.Append(col.SqlScriptCol(dbAppType))
            If index < indexCount Then
                sb.AppendLine(",")
            ElseIf Not String.IsNullOrWhiteSpace(pkStmt) Then
                sb.Append(",")
            End If
        Next

        If Not String.IsNullOrWhiteSpace(pkStmt) Then
            sb.AppendLine()
            sb.Append(vbTab)
            sb.Append(pkStmt)
        End If

        ' The unique key brings its own leading comma. That comma also separates it from the last
        ' column when there is no primary key, because that column then has no trailing comma.
        If Not String.IsNullOrWhiteSpace(ukStmt) Then
            sb.AppendLine(",")
            sb.Append(vbTab)
            sb.Append(ukStmt)
        End If

        sb.AppendLine()
        sb.Append(")")

        ' Foreign keys and descriptions come after the closing parenthesis, each in its own GO
        ' batch, and only for the real table. fkOnly is True here, while the update path passes
        ' False. fkStmt is reused to hold the description script.
        If createTemp = False Then
            Dim fkStmt As String = ""
            If noRelations = False Then
                fkStmt = SqlCreateForeignKeys(table, dbAppType, True)
                If Not String.IsNullOrWhiteSpace(fkStmt) Then
                    sb.AppendLine()
                    sb.AppendLine("GO")
                    sb.Append(fkStmt)
                End If
            End If

            fkStmt = AddMsDescriptionProps(table, dbAppType)
            If Not String.IsNullOrWhiteSpace(fkStmt) Then
                sb.AppendLine()
                sb.AppendLine("GO")
                sb.Append(fkStmt)
            End If
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Alter Table"

    ''' <summary>
    ''' Returns only "ALTER TABLE" plus the quoted schema and name; callers append the action on the
    ''' following line.
    ''' </summary>
    Friend Function SqlAlterTable(ByVal table As Table, ByVal dbAppType As DBAppType, Optional ByVal createTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.Append("ALTER TABLE ")
        sb.Append(SqlGetTableName(table, dbAppType, createTemp))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Quoted schema-qualified table name; createTemp substitutes the "Tmp_" name, e.g. Orders
    ''' gives the quoted schema, a dot and the quoted Tmp_Orders.
    ''' </summary>
    Friend Function SqlGetTableName(ByVal table As Table, ByVal dbAppType As DBAppType, Optional ByVal createTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        If createTemp Then
            sb.Append(DBInfoConstants.GetQuotedString(CreateTempName(table)))
        Else
            sb.Append(DBInfoConstants.GetQuotedString(table.Name))
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Create Primary Key"

    ''' <summary>
    ''' Builds a PRIMARY KEY CLUSTERED constraint. With included True it returns a bare "CONSTRAINT
    ''' name PRIMARY KEY ..." fragment for use inside CREATE TABLE. With False it returns a
    ''' standalone ALTER TABLE ... ADD statement over tab-indented lines. It returns Nothing when no
    ''' key columns are found, and callers use that to omit the clause.
    ''' </summary>
    Public Function SqlCreatePrimaryKey(ByVal table As Table,
                                        ByVal included As Boolean,
                                        ByVal dbAppType As DBAppType,
                                        Optional ByVal createTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim keyColumns As ReadOnlyCollection(Of Column) = Nothing
        ' When CompositeKey is set, the key consists only of the single column returned by
        ' Columns.Find(0); if Find gives Nothing, no constraint is emitted. Otherwise the key uses
        ' the active IsKey columns in Number order.
        If table.CompositeKey Then
            Dim col As Column = table.Columns.Find(0)
            If col IsNot Nothing Then
                keyColumns = New ReadOnlyCollection(Of Column)(New Column() {col})
            End If
        Else
            keyColumns = GetPKColumns(table)
        End If
        If keyColumns Is Nothing OrElse keyColumns.Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        If Not included Then
            sb.AppendLine(SqlAlterTable(table, dbAppType, createTemp))
            sb.Append(vbTab)
            sb.Append("ADD ")
        End If

        sb.Append("CONSTRAINT ")
        ' The constraint name comes from the real table name even when createTemp targets the
        ' "Tmp_" table. The temporary copy therefore carries the final key name, which is why the
        ' rebuild renames or drops the old table's key first.
        sb.Append(DBInfoConstants.GetQuotedString(CreatePrimaryKeyName(table)))
        If Not included Then
            sb.AppendLine()
            sb.Append(vbTab)
        Else
            sb.Append(" ")
        End If
        sb.Append("PRIMARY KEY CLUSTERED (")
        Dim index As Integer = 0
        ' Key columns are comma-joined without spaces, e.g. ("Id","Pos") once quoted.
        For Each keyCol As Column In keyColumns
            index += 1
            sb.Append(DBInfoConstants.GetQuotedString(keyCol.Name))
            If index < keyColumns.Count Then
                sb.Append(",")
            End If
        Next
        sb.Append(")")

        Return sb.ToString()
    End Function

#End Region

#Region "Create Unique Key"

    ''' <summary>
    ''' Builds a UNIQUE NONCLUSTERED constraint over the IsUniqueKey columns, named "UIX_" plus the
    ''' table name, in the same included/standalone shapes as SqlCreatePrimaryKey. GetUKColumns
    ''' never returns Nothing, so Count is read directly, and an empty list yields Nothing.
    ''' </summary>
    Public Function SqlCreateUniqueKey(ByVal table As Table,
                                       ByVal included As Boolean,
                                       ByVal dbAppType As DBAppType,
                                       Optional ByVal createTemp As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim keyColumns As ReadOnlyCollection(Of Column) = GetUKColumns(table)
        If keyColumns.Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        If Not included Then
            sb.AppendLine(SqlAlterTable(table, dbAppType, createTemp))
            sb.Append(vbTab)
            sb.Append("ADD ")
        End If

        sb.Append("CONSTRAINT ")
        sb.Append(DBInfoConstants.GetQuotedString(CreateUniqueKeyName(table)))
        If Not included Then
            sb.AppendLine()
            sb.Append(vbTab)
        Else
            sb.Append(" ")
        End If
        sb.Append("UNIQUE NONCLUSTERED (")
        Dim index As Integer = 0
        For Each keyCol As Column In keyColumns
            index += 1
            sb.Append(DBInfoConstants.GetQuotedString(keyCol.Name))
            If index < keyColumns.Count Then
                sb.Append(",")
            End If
        Next
        sb.Append(")")

        Return sb.ToString()
    End Function

#End Region

#Region "Drop Primary or Unique Key"

    ''' <summary>
    ''' Drops a constraint by the name the caller passes, typically the name recorded in the
    ''' database, rather than deriving it. A blank name yields Nothing, so nothing is appended.
    ''' </summary>
    Public Function SqlDropPrimaryUniqueKey(ByVal table As Table,
                                            ByVal ukName As String,
                                            ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If String.IsNullOrWhiteSpace(ukName) Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        sb.AppendLine(SqlAlterTable(table, dbAppType))
        sb.Append(vbTab)
        sb.Append("DROP CONSTRAINT ")
        sb.Append(DBInfoConstants.GetQuotedString(ukName))

        Return sb.ToString()
    End Function

#End Region

#Region "Drop Constraints"

    ''' <summary>
    ''' Drops constraints of the existing table. With a DatabaseInfo, the constraint list for
    ''' oldTable.Name is read from the database and each non-blank drop statement is joined with GO.
    ''' Without one, it falls back to the model-based overload, which covers only columns with
    ''' default values.
    ''' </summary>
    Private Function SqlDropConstraints(ByVal oldTable As Table, ByVal dbInfo As DatabaseInfo, ByVal dbAppType As DBAppType) As String
        If oldTable Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        If dbInfo IsNot Nothing Then
            Dim sb As New StringBuilder()
            Dim constraintList As ReadOnlyCollection(Of Constraint) = dbInfo.GetConstraints(oldTable.Name)
            For Each dbConstraint In constraintList
                Dim statement As String = dbConstraint.SqlDropConstraint(dbAppType)
                If Not String.IsNullOrWhiteSpace(statement) Then
                    If sb.Length > 0 Then
                        sb.AppendLine()
                        sb.AppendLine("GO")
                    End If
                    sb.Append(statement)
                End If
            Next
            Return sb.ToString()
        End If

        Return SqlDropConstraints(oldTable, dbAppType)
    End Function

    ''' <summary>
    ''' Model-only fallback that collects columns with a default value or default expression and
    ''' joins each column's drop statement with GO. It returns Nothing when no column has a default.
    ''' </summary>
    Private Function SqlDropConstraints(ByVal table As Table, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim defaultColumns As List(Of Column) = table.Columns.Where(
            Function(itm As Column)
                Return (Not String.IsNullOrWhiteSpace(itm.DefaultValueExpression)) OrElse (Not String.IsNullOrWhiteSpace(itm.DefaultValue))
            End Function
        ).ToList()
        If defaultColumns.Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()
        For Each col In defaultColumns
            Dim statement As String = col.SqlDropConstraint(dbAppType)
            If Not String.IsNullOrWhiteSpace(statement) Then
                If sb.Length > 0 Then
                    sb.AppendLine()
                    sb.AppendLine("GO")
                End If
                sb.Append(statement)
            End If
        Next

        Return sb.ToString()
    End Function

#End Region

#Region "Copy Data"

    ''' <summary>
    ''' Builds the INSERT ... SELECT that copies rows from the existing table into the "Tmp_" table.
    ''' Columns are paired by Id, so a column renamed in the model still reads from its old column.
    ''' New columns without an Id match, and columns marked deleted in the old model, are skipped.
    ''' </summary>
    Private Function SqlCopyData(ByVal newTable As Table, ByVal oldTable As Table, ByVal dbInfo As DatabaseInfo, ByVal dbAppType As DBAppType) As String
        If newTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(newTable))
        End If

        If oldTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(oldTable))
        End If

        ' If the model renamed the table and a table with the new name already exists in the
        ' database, that table becomes the source. If the old table is missing from the database,
        ' "" is returned, which SqlUpdateTable reports as not updatable.
        If (newTable.Name <> oldTable.Name) AndAlso dbInfo IsNot Nothing AndAlso dbInfo.ExistsTable(newTable.Name) Then
            oldTable = newTable
        ElseIf dbInfo IsNot Nothing AndAlso Not dbInfo.ExistsTable(oldTable.Name) Then
            Return ""
        End If

        Dim sbDest As New StringBuilder()
        Dim sbSource As New StringBuilder()
        Dim sbOrderCols As New StringBuilder()

        For Each newCol As Column In newTable.ActiveColumns
            Dim oldCol As Column = oldTable.Columns.ItemById(newCol.Id)
            If oldCol Is Nothing OrElse oldCol.Deleted Then
                Continue For
            End If

            If dbInfo IsNot Nothing Then
                ' The live column is looked up by the new name first, then by the old name to
                ' cover a renamed column. If neither exists in the database, the column is left
                ' out of both lists.
                Dim colDbInfo As ShemaColumn = dbInfo.GetColumn(oldTable.Name, newCol.Name)
                If colDbInfo Is Nothing Then
                    ' Vielleicht die Spalte umbenannt
                    colDbInfo = dbInfo.GetColumn(oldTable.Name, oldCol.Name)
                End If
                If colDbInfo IsNot Nothing Then
                    ' The source expression is wrapped in this order: AddConvertWhenNeeded against
                    ' the database column, then AddIsNullWhenNeeded, then CheckUniqueidentifier. A
                    ' blank result leaves the column out of both lists.
                    Dim srcCol As String = newCol.CheckUniqueidentifier(colDbInfo, dbAppType, newCol.AddIsNullWhenNeeded(newCol.AddConvertWhenNeeded(colDbInfo, dbAppType), dbAppType))
                    If Not String.IsNullOrWhiteSpace(srcCol) Then
                        ' sbDest and sbSource grow in lockstep, so the n-th destination column
                        ' always pairs with the n-th source expression.
                        If sbDest.Length > 0 Then
                            sbDest.Append(", ")
                        End If
                        If sbSource.Length > 0 Then
                            sbSource.Append(", ")
                        End If
                        sbDest.Append(DBInfoConstants.GetQuotedString(newCol.Name))
                        sbSource.Append(srcCol)
                    End If
                End If
            Else
                ' Without a DatabaseInfo, the conversion is decided against the old model column
                ' instead of a live column, and CheckUniqueidentifier is not applied.
                Dim srcCol As String = newCol.AddIsNullWhenNeeded(newCol.AddConvertWhenNeeded(oldCol, dbAppType), dbAppType)
                If Not String.IsNullOrWhiteSpace(srcCol) Then
                    If sbDest.Length > 0 Then
                        sbDest.Append(", ")
                    End If
                    If sbSource.Length > 0 Then
                        sbSource.Append(", ")
                    End If
                    sbDest.Append(DBInfoConstants.GetQuotedString(newCol.Name))
                    sbSource.Append(srcCol)
                End If
            End If
        Next

        ' Rows are read ordered by the new table's primary key columns; with no key columns the
        ' builder stays empty and no ORDER BY is written.
        For Each col As Column In GetPKColumns(newTable)
            If sbOrderCols.Length > 0 Then
                sbOrderCols.Append(", ")
            End If
            sbOrderCols.Append(DBInfoConstants.GetQuotedString(col.Name))
        Next

        ' The destination is always the temp name of the new table. The source is oldTable.Name,
        ' which may now be the new table's name after the substitution above.
        Return SqlCreateCopyDataStatement(CreateTempName(newTable), oldTable.Name, sbDest, sbSource, sbOrderCols, dbAppType)
    End Function

    ''' <summary>
    ''' Wraps the copy in a dynamic statement guarded by a check that the source table has rows. On
    ''' the Microsoft branch it first sets table-level lock escalation on the temp table and reads
    ''' the source under an exclusive table lock. Firebird uses IF ... THEN EXECUTE(...) END IF, and
    ''' the other branch uses IF EXISTS(...) EXEC(...).
    ''' </summary>
    Private Function SqlCreateCopyDataStatement(ByVal destTableName As String,
                                                ByVal srcTableName As String,
                                                ByVal destCols As StringBuilder,
                                                ByVal srcCols As StringBuilder,
                                                ByVal orderCols As StringBuilder,
                                                ByVal dbAppType As DBAppType) As String
        If String.IsNullOrWhiteSpace(destTableName) Then
            Throw New ArgumentNullException(NameOf(destTableName))
        End If

        If String.IsNullOrWhiteSpace(srcTableName) Then
            Throw New ArgumentNullException(NameOf(srcTableName))
        End If

        If destCols Is Nothing Then
            Throw New ArgumentNullException(NameOf(destCols))
        End If

        If srcCols Is Nothing Then
            Throw New ArgumentNullException(NameOf(srcCols))
        End If

        Dim sb As New StringBuilder()

        If dbAppType = DBAppType.Microsoft Then
            sb.Append("ALTER TABLE ")
            sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
            sb.Append(".")
            sb.Append(DBInfoConstants.GetQuotedString(destTableName))
            sb.AppendLine(" SET (LOCK_ESCALATION = TABLE)")
            sb.AppendLine("GO")
        End If

        sb.Append("IF EXISTS(SELECT * FROM ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        sb.Append(DBInfoConstants.GetQuotedString(srcTableName))
        If dbAppType = DBAppType.Firebird Then
            sb.AppendLine(") THEN")
        Else
            sb.AppendLine(")")
        End If
        sb.Append(vbTab)
        If dbAppType = DBAppType.Firebird Then
            sb.Append("EXECUTE('")
        Else
            sb.Append("EXEC('")
        End If
        sb.Append("INSERT INTO ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        sb.Append(DBInfoConstants.GetQuotedString(destTableName))
        sb.Append("(")
        sb.Append(destCols.ToString())
        sb.AppendLine(")")
        sb.Append(vbTab)
        sb.Append(vbTab)
        sb.Append("SELECT ")
        ' The INSERT text sits inside a single-quoted string, so quotes in the source expressions
        ' are doubled; a literal 'x' becomes ''x''.
        sb.AppendLine(srcCols.ToString().Replace("'", "''"))
        sb.Append("FROM ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        sb.Append(DBInfoConstants.GetQuotedString(srcTableName))
        If dbAppType = DBAppType.Microsoft Then
            sb.Append(" With (HOLDLOCK TABLOCKX)")
        End If
        ' orderCols is read directly, so callers must pass a builder, left empty when there is no
        ' ordering.
        If orderCols.Length > 0 Then
            sb.AppendLine()
            sb.Append("ORDER BY ")
            sb.Append(orderCols.ToString())
        End If
        sb.Append("')")
        If dbAppType = DBAppType.Firebird Then
            sb.AppendLine()
            sb.Append("END IF")
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Add Ms Table and Column Description"

    ''' <summary>
    ''' Builds description statements for the table and for each active column that has a
    ''' description, separated by GO. Firebird uses COMMENT ON statements; other targets use the
    ''' MS_Description extended property through Utilities and the column helper. Returns "" when
    ''' nothing has a description.
    ''' </summary>
    Private Function AddMsDescriptionProps(ByVal table As Table, dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        Dim index As Integer = 0
        Dim descColumns As List(Of Column) = table.ActiveColumns.Where(
            Function(itm As Column)
                Return (Not String.IsNullOrWhiteSpace(itm.Description))
            End Function
        ).ToList()
        Dim columnCount As Integer = descColumns.Count

        If Not String.IsNullOrWhiteSpace(table.Description) Then
            If dbAppType = DBAppType.Firebird Then
                sb.Append(SqlAddAnyDescription(table, dbAppType))
            Else
                sb.Append(Utilities.SqlScrAddExtendedProperty("MS_Description", table.Description, DBInfoConstants.DBSchema(dbAppType), table.Name, Nothing))
            End If
            ' The GO after the table description is written only when column descriptions follow,
            ' so the script never ends with a separator.
            If columnCount > 0 Then
                sb.AppendLine()
                sb.AppendLine("GO")
            End If
        End If

        For Each col In descColumns
            index += 1
            If Not String.IsNullOrWhiteSpace(col.Description) Then
                If dbAppType = DBAppType.Firebird Then
                    sb.Append(col.SqlAddAnyDescription(dbAppType))
                Else
                    sb.Append(col.SqlAddMsDescription(dbAppType))
                End If
                ' index counts only described columns because the list is pre-filtered, so no GO
                ' follows the last one.
                If index < columnCount Then
                    sb.AppendLine()
                    sb.AppendLine("GO")
                End If
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Firebird-only table comment of the form COMMENT ON TABLE schema.name IS 'text'. Single
    ''' quotes inside the description are doubled before AddBrackets wraps it in quotes. Returns
    ''' Nothing for other targets or a blank description.
    ''' </summary>
    Private Function SqlAddAnyDescription(ByVal table As Table, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If dbAppType <> DBAppType.Firebird Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(table.Description) Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        sb.Append("COMMENT ")
        sb.Append("ON TABLE ")
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        sb.AppendLine(DBInfoConstants.GetQuotedString(table.Name))
        sb.Append("IS ")
        sb.Append(table.Description.Replace("'", "''").AddBrackets("'"c))

        Return sb.ToString()
    End Function

#End Region

#Region "Create Names"

    ''' <summary>
    ''' Name of the staging table used during rebuilds: "Tmp_" plus the table name, e.g. Orders
    ''' becomes Tmp_Orders. The copy, create, drop and final rename steps all use this same
    ''' derivation, so they always address the same table.
    ''' </summary>
    Private Function CreateTempName(ByVal table As Table) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()

        sb.Append("Tmp_")
        sb.Append(table.Name)

        Return sb.ToString()
    End Function

#End Region

#Region "Update Primary or Unique Key"

    ''' <summary>
    ''' Emits only the key changes that CheckSchema.CheckPkAndUk finds between the model and the
    ''' database, without rebuilding the table. Returns Nothing when there is no DatabaseInfo or no
    ''' diff list, and "" when both statuses are None.
    ''' </summary>
    Public Function SqlUpdatePkAndUk(ByVal table As Table, ByVal dbInfo As DatabaseInfo, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If dbInfo Is Nothing Then
            Return Nothing
        End If

        Dim diffList As ShemaDiffList = CheckSchema.CheckPkAndUk(table, dbInfo)
        If diffList Is Nothing Then
            Return Nothing
        End If

        ' Primary
        Dim pkDiffInfo As DiffInfo = diffList.PrimaryKeyStatus
        ' Unique
        Dim ukDiffInfo As DiffInfo = diffList.UniqueKeyStatus

        Dim sb As New StringBuilder()

        Select Case pkDiffInfo.DiffStatus
            Case DiffStatus.None
            Case DiffStatus.Create
                sb.Append(SqlCreatePrimaryKey(table, False, dbAppType))
            ' A changed key is dropped under its old database name and then recreated under the
            ' generated name. If the old name differs and a key with the generated name also
            ' exists, that key is dropped too. Example on Orders: old PK_Order_1 plus an existing
            ' PK_Orders means both are dropped, then PK_Orders is created.
            Case DiffStatus.Changed
                sb.Append(SqlDropPrimaryUniqueKey(table, pkDiffInfo.OldValue, dbAppType))
                If pkDiffInfo.OldValue <> CreatePrimaryKeyName(table) Then
                    If dbInfo.ExistsPrimaryKey(table.Name, CreatePrimaryKeyName(table)) Then
                        sb.AppendLine()
                        sb.AppendLine("GO")
                        sb.Append(SqlDropPrimaryUniqueKey(table, CreatePrimaryKeyName(table), dbAppType))
                    End If
                End If
                sb.AppendLine()
                sb.AppendLine("GO")
                sb.Append(SqlCreatePrimaryKey(table, False, dbAppType))
            Case DiffStatus.Delete
                sb.Append(SqlDropPrimaryUniqueKey(table, pkDiffInfo.OldValue, dbAppType))
        End Select

        ' A GO separates the unique key batch from any primary key output. The unique key cases
        ' mirror the primary key ones, using UIX_ names.
        If ukDiffInfo.DiffStatus <> DiffStatus.None Then
            If sb.Length > 0 Then
                sb.AppendLine()
                sb.AppendLine("GO")
            End If
            Select Case ukDiffInfo.DiffStatus
                Case DiffStatus.Create
                    sb.Append(SqlCreateUniqueKey(table, False, dbAppType))
                Case DiffStatus.Changed
                    sb.Append(SqlDropPrimaryUniqueKey(table, ukDiffInfo.OldValue, dbAppType))
                    If ukDiffInfo.OldValue <> CreateUniqueKeyName(table) Then
                        If dbInfo.ExistsUniqueKey(table.Name, CreateUniqueKeyName(table)) Then
                            sb.AppendLine()
                            sb.AppendLine("GO")
                            sb.Append(SqlDropPrimaryUniqueKey(table, CreateUniqueKeyName(table), dbAppType))
                        End If
                    End If
                    sb.AppendLine()
                    sb.AppendLine("GO")
                    sb.Append(SqlCreateUniqueKey(table, False, dbAppType))
                Case DiffStatus.Delete
                    sb.Append(SqlDropPrimaryUniqueKey(table, ukDiffInfo.OldValue, dbAppType))
            End Select
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Update Table"

    ''' <summary>
    ''' Entry point for rebuilding a table to match the model. The copy statement is built first. A
    ''' blank result, which happens only when the old table is absent from the database, returns a
    ''' fixed message text instead of SQL, so callers get a string either way.
    ''' </summary>
    Public Function SqlUpdateTable(ByVal table As Table,
                                   ByVal oldTable As Table,
                                   ByVal noRelations As Boolean,
                                   ByVal deleteRelations As Boolean,
                                   ByVal dbInfo As DatabaseInfo,
                                   ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If oldTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(oldTable))
        End If

        Dim copy As String = SqlCopyData(table, oldTable, dbInfo, dbAppType)
        If Not String.IsNullOrWhiteSpace(copy) Then
            Return SqlUpdateTableStatement(table, oldTable, copy, noRelations, deleteRelations, dbInfo, dbAppType)
        End If

        Return "Tabelle in Zieldatenbank nicht vorhanden, update nicht möglich!"
    End Function

    ''' <summary>
    ''' Assembles the rebuild script in a fixed order, each step its own GO batch. It drops foreign
    ''' keys and constraints, moves the old key names aside, drops any leftover temp table, then
    ''' creates the temp table and its keys. It then copies the data, drops the old table, renames
    ''' the temp table, and recreates foreign keys and descriptions. Keys are freed before the temp
    ''' table is created because the temp table reuses the same generated key names.
    ''' </summary>
    Private Function SqlUpdateTableStatement(ByVal newTable As Table,
                                             ByVal oldTable As Table,
                                             ByVal updateStatement As String,
                                             ByVal noRelations As Boolean,
                                             ByVal deleteRelations As Boolean,
                                             ByVal dbInfo As DatabaseInfo,
                                             ByVal dbAppType As DBAppType) As String
        If newTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(newTable))
        End If

        If oldTable Is Nothing Then
            Throw New ArgumentNullException(NameOf(oldTable))
        End If

        If String.IsNullOrWhiteSpace(updateStatement) Then
            Throw New ArgumentNullException(NameOf(updateStatement))
        End If

        Dim sb As New StringBuilder()

        ' An invalid connection returns the connection error text instead of a script.
        If dbInfo IsNot Nothing AndAlso Not dbInfo.ConnectionIsValid Then
            Return dbInfo.ConnErrText
        End If

        ' Applies the same source substitution as SqlCopyData, so the drop steps and the copy act
        ' on the same table.
        If (newTable.Name <> oldTable.Name) AndAlso dbInfo IsNot Nothing AndAlso dbInfo.ExistsTable(newTable.Name) Then
            oldTable = newTable
        ElseIf dbInfo IsNot Nothing AndAlso Not dbInfo.ExistsTable(oldTable.Name) Then
            Return ""
        End If

        ' Delete foreign key
        Dim script As String
        ' Foreign keys are dropped when relations are handled, and also when deleteRelations is
        ' set even though noRelations is True.
        If noRelations = False OrElse deleteRelations Then
            script = SqlDropForeignKeys(oldTable, dbInfo, dbAppType)
            If Not String.IsNullOrWhiteSpace(script) Then
                sb.AppendLine(script)
                sb.AppendLine("GO")
            End If
        End If

        ' Drop Constraints (Defaultvalues...)
        If dbAppType = DBAppType.Microsoft Then
            ' Default-value constraints are dropped only on the Microsoft branch.
            script = SqlDropConstraints(oldTable, dbInfo, dbAppType)
            If Not String.IsNullOrWhiteSpace(script) Then
                sb.AppendLine(script)
                sb.AppendLine("GO")
            End If
        End If

        ' Drop Primary key
        Dim keyName As String = CreatePrimaryKeyName(oldTable)
        ' The database's actual key name overrides the generated PK_ name. A blank name, meaning
        ' no key, skips this step.
        If dbInfo IsNot Nothing Then
            keyName = dbInfo.GetPrimaryKeyName(oldTable.Name)
        End If
        If Not String.IsNullOrWhiteSpace(keyName) Then
            ' objType 1 makes SqlRename rename the key to "old_" plus its name, or on Firebird
            ' drop the primary key, freeing the name for the temp table's key.
            script = SqlRename(keyName, "old_" & keyName, dbAppType, oldTable.Name, 1)
            If Not String.IsNullOrWhiteSpace(script) Then
                sb.AppendLine(script)
                sb.AppendLine("GO")
            End If
        End If

        ' Drop Unique key
        keyName = CreateUniqueKeyName(oldTable)
        If dbInfo IsNot Nothing Then
            keyName = dbInfo.GetUniqueKeyName(oldTable.Name)
        End If
        If Not String.IsNullOrWhiteSpace(keyName) Then
            ' objType 2 takes the index path of SqlRename; on Firebird, names beginning with "ASA"
            ' yield no statement here.
            script = SqlRename(keyName, "old_" & keyName, dbAppType, oldTable.Name, 2)
            If Not String.IsNullOrWhiteSpace(script) Then
                sb.AppendLine(script)
                sb.AppendLine("GO")
            End If
        End If

        ' Drop temp. Table when exists
        If dbInfo IsNot Nothing AndAlso dbInfo.ExistsTable(CreateTempName(newTable)) Then
            ' A temp table left from an earlier run is dropped first, but only when the database
            ' reports it; without a DatabaseInfo no such drop is emitted.
            sb.AppendLine(SqlDropTable(newTable, dbAppType, True))
            sb.AppendLine("GO")
        End If

        ' Create Table
        sb.AppendLine(SqlCreateTable(newTable, noRelations, dbAppType, True))
        sb.AppendLine("GO")

        ' Create Primary key
        script = SqlCreatePrimaryKey(newTable, False, dbAppType, True)
        ' The temp table was created without keys, so they are added here by ALTER TABLE against
        ' the "Tmp_" name, already under the final PK_ and UIX_ names.
        If Not String.IsNullOrWhiteSpace(script) Then
            sb.AppendLine(script)
            sb.AppendLine("GO")
        End If

        ' Create Unique key
        script = SqlCreateUniqueKey(newTable, False, dbAppType, True)
        If Not String.IsNullOrWhiteSpace(script) Then
            sb.AppendLine(script)
            sb.AppendLine("GO")
        End If

        ' Copy data
        sb.AppendLine(updateStatement)
        sb.AppendLine("GO")

        ' Drop old table
        sb.AppendLine(SqlDropTable(oldTable, dbAppType))
        sb.AppendLine("GO")

        ' Rename table temp. to table
        sb.Append(SqlRename(newTable, CreateTempName(newTable), newTable.Name, dbAppType))

        ' After the rename the table has its final name, so foreign keys are recreated against it,
        ' with fkOnly False.
        If noRelations = False Then
            ' Create foreign key
            script = SqlCreateForeignKeys(newTable, dbAppType, False)
            If Not String.IsNullOrWhiteSpace(script) Then
                sb.AppendLine()
                sb.AppendLine("GO")
                sb.Append(script)
            End If
        End If

        ' Add Ms Description Properties
        script = AddMsDescriptionProps(newTable, dbAppType)
        ' Descriptions are attached last, to the renamed table.
        If Not String.IsNullOrWhiteSpace(script) Then
            sb.AppendLine()
            sb.AppendLine("GO")
            sb.Append(script)
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Drop Foreign"

    ''' <summary>
    ''' Drops the table's foreign keys. Without a DatabaseInfo it uses the model's relations from
    ''' GetRelations(False). With one, it reads the foreign keys recorded in the database for the
    ''' table name.
    ''' </summary>
    Private Function SqlDropForeignKeys(ByVal table As Table, ByVal dbInfo As DatabaseInfo, ByVal dbAppType As DBAppType) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim sb As New StringBuilder()
        If dbInfo Is Nothing Then
            Dim relationList As Relations = table.GetRelations(False)
            If relationList.Count = 0 Then
                Return sb.ToString()
            End If
            For Each item As Relation In relationList
                Dim script As String = item.SqlDropRelation(dbAppType)
                If Not String.IsNullOrWhiteSpace(script) Then
                    If sb.Length > 0 Then
                        sb.AppendLine()
                        sb.AppendLine("GO")
                    End If
                    sb.Append(script)
                End If
            Next
            Return sb.ToString()
        Else
            Dim foreignKeys As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeys(table.Name)

            If foreignKeys.Count = 0 Then
                Return ""
            End If

            Dim constraintName As String = ""
            ' Consecutive entries with the same name produce a single drop statement, so the list
            ' must arrive grouped by name. A name that repeats after a different one would be
            ' dropped again.
            For Each fKey In foreignKeys
                If constraintName <> fKey.Name Then
                    constraintName = fKey.Name
                    Dim script As String = fKey.SqlDropRelation(dbAppType)
                    If Not String.IsNullOrWhiteSpace(script) Then
                        If sb.Length > 0 Then
                            sb.AppendLine()
                            sb.AppendLine("GO")
                        End If
                        sb.Append(script)
                    End If
                End If
            Next
            Return sb.ToString()
        End If
    End Function

#End Region

#Region "Create Foreign"

    ''' <summary>
    ''' Creates each relation returned by GetRelations(fkOnly) through SqlCreateRelation, joined
    ''' with GO with no separator after the last. Returns "" when there are none.
    ''' </summary>
    Private Function SqlCreateForeignKeys(ByVal table As Table, ByVal dbAppType As DBAppType, Optional ByVal fkOnly As Boolean = False) As String
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim relationList As Relations = table.GetRelations(fkOnly)
        If relationList.Count = 0 Then
            Return ""
        End If

        Dim sb As New StringBuilder()
        Dim index As Integer
        For Each rel In relationList
            index += 1
            sb.Append(rel.SqlCreateRelation(dbAppType, False))
            If index < relationList.Count Then
                sb.AppendLine()
                sb.AppendLine("GO")
            End If
        Next

        Return sb.ToString()
    End Function

#End Region

#Region "Columns and Name of Primary or Unique Keys"

    ''' <summary>
    ''' Unique key columns are the active columns flagged IsUniqueKey, ordered by Number so the
    ''' constraint column order is stable. Always returns a collection, empty when there are none.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetUKColumns(ByVal table As Table) As ReadOnlyCollection(Of Column)
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If table.ActiveColumns.Count = 0 Then
            Return New ReadOnlyCollection(Of Column)(New List(Of Column))
        End If

        Dim keyColumns As IEnumerable(Of Column) = table.ActiveColumns.Where(
            Function(itm As Column)
                Return itm.IsUniqueKey
            End Function
        )
        Return New ReadOnlyCollection(Of Column)(keyColumns.OrderBy(
                                       Function(itm As Column)
                                           Return itm.Number
                                       End Function
                                   ).ToList())
    End Function

    ''' <summary>
    ''' Names of the unique key columns, in the same Number order as GetUKColumns.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetUKColumnNames(ByVal table As Table) As List(Of String)
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim keys As New List(Of String)()

        If table.ActiveColumns.Count = 0 Then
            Return keys
        End If

        For Each key In table.GetUKColumns()
            keys.Add(key.Name)
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Liefert den Namen der Unique Key
    ''' </summary>
    ''' <param name="table">Table columns</param>
    <Runtime.CompilerServices.Extension>
    Public Function CreateUniqueKeyName(ByVal table As Table) As String
        ' Gives "UIX_" plus the table name, e.g. Orders becomes UIX_Orders. Returns Nothing when
        ' there are no unique key columns, which makes SqlDropPrimaryUniqueKey emit nothing for
        ' that name.
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If table.ActiveColumns.Count = 0 Then
            Return Nothing
        End If

        If table.GetUKColumns().Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        sb.Append("UIX_")
        sb.Append(table.Name)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Primary key columns are the active IsKey columns ordered by Number, and the result is never
    ''' Nothing. Unlike SqlCreatePrimaryKey, this method ignores CompositeKey, so SqlCopyData orders
    ''' rows by these columns either way.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetPKColumns(ByVal table As Table) As ReadOnlyCollection(Of Column)
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If table.ActiveColumns.Count = 0 Then
            Return New ReadOnlyCollection(Of Column)(New List(Of Column))
        End If

        Dim keyColumns As IEnumerable(Of Column) = table.ActiveColumns.Where(
            Function(itm As Column)
                Return itm.IsKey
            End Function
        )
        Return New ReadOnlyCollection(Of Column)(keyColumns.OrderBy(
                                       Function(itm As Column)
                                           Return itm.Number
                                       End Function
                                   ).ToList())
    End Function

    ''' <summary>
    ''' Names of the primary key columns, in the same Number order as GetPKColumns.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetPKColumnNames(ByVal table As Table) As List(Of String)
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        Dim keys As New List(Of String)()

        If table.ActiveColumns.Count = 0 Then
            Return keys
        End If

        For Each key In table.GetPKColumns()
            keys.Add(key.Name)
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Liefert den Namen der Primary Key
    ''' </summary>
    ''' <param name="table">Table columns</param>
    <Runtime.CompilerServices.Extension>
    Public Function CreatePrimaryKeyName(ByVal table As Table) As String
        ' Gives "PK_" plus the table name, or Nothing when no IsKey columns exist. Without a
        ' DatabaseInfo, that Nothing makes SqlUpdateTableStatement skip its key rename step.
        If table Is Nothing Then
            Throw New ArgumentNullException(NameOf(table))
        End If

        If table.ActiveColumns.Count = 0 Then
            Return Nothing
        End If

        If table.GetPKColumns().Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()

        sb.Append("PK_")
        sb.Append(table.Name)

        Return sb.ToString()
    End Function

#End Region

End Module
