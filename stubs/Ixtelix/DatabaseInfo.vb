' Stand-in for DatabaseInfo of the maker's framework library Ixtelix.Data.Info, which no package
' registry serves. It reads the live schema through INFORMATION_SCHEMA in the DBSchema schema,
' values as parameters, so the same SQL serves SQL Server and PostgreSQL (which stands in for SQL
' Server on machines without one).

Namespace Ixtelix.Data.Info

    Public Class DatabaseInfo

        ''' <summary>
        ''' The callers pass False for b1 and b2; what they switch is not known from the callers,
        ''' and this stand-in uses neither.
        ''' </summary>
        Public Sub New(providerName As ProviderName, connectionString As String, b1 As Boolean, b2 As Boolean)
            _Connection = GetFactory(providerName).CreateConnection()
            _Connection.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' SqlServer for both providers: PostgreSQL stands in for SQL Server here.
        ''' </summary>
        Public ReadOnly Property DBAppType As DBAppType = DBAppType.SqlServer
        Public ReadOnly Property Connection As DbConnection
        Public ReadOnly Property Transaction As DbTransaction
        Public ReadOnly Property ConnErrText As String

        ''' <summary>
        ''' True when the connection is open or can be opened; else ConnErrText tells why not.
        ''' </summary>
        Public ReadOnly Property ConnectionIsValid As Boolean
            Get
                If Connection.State = ConnectionState.Open Then Return True
                Try
                    Connection.Open()
                    Connection.Close()
                    _ConnErrText = Nothing
                    Return True
                Catch ex As Exception
                    _ConnErrText = ex.Message
                    Return False
                End Try
            End Get
        End Property

        Public Sub BeginTransaction()
            If Connection.State <> ConnectionState.Open Then Connection.Open()
            _Transaction = Connection.BeginTransaction()
        End Sub

        ''' <summary>
        ''' Commit and rollback clear Transaction, so a later BeginTransaction starts a new one.
        ''' </summary>
        Public Sub CommitTransaction()
            If Transaction Is Nothing Then Return
            Transaction.Commit()
            Transaction.Dispose()
            _Transaction = Nothing
        End Sub

        Public Sub RollbackTransaction()
            If Transaction Is Nothing Then Return
            Transaction.Rollback()
            Transaction.Dispose()
            _Transaction = Nothing
        End Sub

        ''' <summary>
        ''' A command on this connection, bound to the open transaction if there is one.
        ''' </summary>
        Public Function CreateDbCommand(timeout As Integer) As DbCommand
            Dim command As DbCommand = Connection.CreateCommand()
            command.CommandTimeout = timeout
            command.Transaction = Transaction
            Return command
        End Function

        Public Function ExistsTable(tableName As String) As Boolean
            Return ReadRows("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1",
                            DBInfoConstants.DBSchema(DBAppType), tableName).Count > 0
        End Function

        ''' <summary>
        ''' The live column, or Nothing when the table has no column of that name.
        ''' </summary>
        Public Function GetColumn(tableName As String, columnName As String) As ShemaColumn
            Dim rows As List(Of Object()) = ReadRows(
                "SELECT COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1 AND COLUMN_NAME = @p2",
                DBInfoConstants.DBSchema(DBAppType), tableName, columnName)
            If rows.Count = 0 Then Return Nothing

            Dim row As Object() = rows(0)
            Dim maxLength As Integer = If(IsDBNull(row(2)), 0, Convert.ToInt32(row(2)))
            Dim dataType As AtDataType = DataTypeConversion.ConvertSqlDataTypeToDataType(CStr(row(1)), maxLength, DBAppType)
            Dim size As Integer = 0
            Dim scale As Integer = 0
            Select Case dataType
                Case AtDataType.NVarChar, AtDataType.VarChar
                    size = maxLength
                Case AtDataType.Decimal
                    size = If(IsDBNull(row(3)), 0, Convert.ToInt32(row(3)))
                    scale = If(IsDBNull(row(4)), 0, Convert.ToInt32(row(4)))
            End Select
            Return New ShemaColumn(CStr(row(0)), New AtDataTypeInfo(dataType, size, scale))
        End Function

        ''' <summary>
        ''' The live foreign keys of the given tables, one entry a key, ordered by table and name.
        ''' </summary>
        Public Function GetForeignKeys(ParamArray tableNames As String()) As ReadOnlyCollection(Of ForeignKey)
            Dim keys As New List(Of ForeignKey)
            If tableNames Is Nothing OrElse tableNames.Length = 0 Then Return keys.AsReadOnly()

            Dim values As New List(Of String) From {DBInfoConstants.DBSchema(DBAppType), "FOREIGN KEY"}
            Dim names As New List(Of String)
            For Each tableName As String In tableNames
                names.Add("@p" & values.Count)
                values.Add(tableName)
            Next
            For Each row As Object() In ReadRows(
                    "SELECT CONSTRAINT_NAME, TABLE_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS " &
                    "WHERE TABLE_SCHEMA = @p0 AND CONSTRAINT_TYPE = @p1 AND TABLE_NAME IN (" & String.Join(", ", names) & ") " &
                    "ORDER BY TABLE_NAME, CONSTRAINT_NAME", values.ToArray())
                keys.Add(New ForeignKey(CStr(row(0)), CStr(row(1))))
            Next
            Return keys.AsReadOnly()
        End Function

        ''' <summary>
        ''' The live column defaults of a table, named DF_&lt;table&gt;_&lt;column&gt; as the
        ''' scripts name them, with the default as Definition.
        ''' </summary>
        Public Function GetConstraints(tableName As String) As ReadOnlyCollection(Of Constraint)
            Dim constraints As New List(Of Constraint)
            For Each row As Object() In ReadRows(
                    "SELECT COLUMN_NAME, COLUMN_DEFAULT FROM INFORMATION_SCHEMA.COLUMNS " &
                    "WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1 AND COLUMN_DEFAULT IS NOT NULL ORDER BY ORDINAL_POSITION",
                    DBInfoConstants.DBSchema(DBAppType), tableName)
                constraints.Add(New Constraint("DF_" & tableName & "_" & CStr(row(0)), tableName, CStr(row(1))))
            Next
            Return constraints.AsReadOnly()
        End Function

        Public Function GetPrimaryKeyName(tableName As String) As String
            Return GetKeyNames(tableName, "PRIMARY KEY").FirstOrDefault()
        End Function

        Public Function GetUniqueKeyName(tableName As String) As String
            Return GetKeyNames(tableName, "UNIQUE").FirstOrDefault()
        End Function

        Public Function ExistsPrimaryKey(tableName As String, keyName As String) As Boolean
            Return GetKeyNames(tableName, "PRIMARY KEY").Contains(keyName)
        End Function

        Public Function ExistsUniqueKey(tableName As String, keyName As String) As Boolean
            Return GetKeyNames(tableName, "UNIQUE").Contains(keyName)
        End Function

        ''' <summary>
        ''' The columns of a live key, in key order.
        ''' </summary>
        Public Function GetKeyColumnNames(tableName As String, keyName As String) As List(Of String)
            Return ReadRows("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE " &
                            "WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1 AND CONSTRAINT_NAME = @p2 ORDER BY ORDINAL_POSITION",
                            DBInfoConstants.DBSchema(DBAppType), tableName, keyName).Select(Function(row) CStr(row(0))).ToList()
        End Function

        Private Function GetKeyNames(tableName As String, constraintType As String) As List(Of String)
            Return ReadRows("SELECT CONSTRAINT_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS " &
                            "WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1 AND CONSTRAINT_TYPE = @p2 ORDER BY CONSTRAINT_NAME",
                            DBInfoConstants.DBSchema(DBAppType), tableName, constraintType).Select(Function(row) CStr(row(0))).ToList()
        End Function

        ''' <summary>
        ''' Runs a query with the values as parameters @p0, @p1, ... inside the open transaction if
        ''' there is one; a connection that was closed is closed again afterwards.
        ''' </summary>
        Private Function ReadRows(sql As String, ParamArray values As String()) As List(Of Object())
            Dim opened As Boolean = Connection.State <> ConnectionState.Open
            If opened Then Connection.Open()
            Try
                Using command As DbCommand = CreateDbCommand(30)
                    command.CommandText = sql
                    For index As Integer = 0 To values.Length - 1
                        Dim parameter As DbParameter = command.CreateParameter()
                        parameter.ParameterName = "@p" & index
                        parameter.Value = values(index)
                        command.Parameters.Add(parameter)
                    Next
                    Dim rows As New List(Of Object())
                    Using reader As DbDataReader = command.ExecuteReader()
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(row)
                        End While
                    End Using
                    Return rows
                End Using
            Finally
                If opened Then Connection.Close()
            End Try
        End Function

    End Class

End Namespace
