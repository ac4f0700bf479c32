Imports System.IO

''' <summary>
''' The jobs that read a live schema or run SQL, on the PostgreSQL database that .ci/test sets up
''' (it stands in for SQL Server). They fail, never skip, without it.
''' </summary>
Public Class LiveDatabaseTests

    ''' <summary>
    ''' Read once per test run. When the variable is unset this holds Nothing; only NewDbInfo checks
    ''' it, so a test that opens a connection first fails with a connection error rather than with
    ''' the message below.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("DBMIGRATION_TEST_CONNECTION")

    Private Shared Function NewDbInfo() As DatabaseInfo
        ' Fails with a readable message before any generator code gets a connection string it
        ' cannot use.
        Assert.False(String.IsNullOrWhiteSpace(ConnectionString), "DBMIGRATION_TEST_CONNECTION is not set: run the tests through .ci/test.")
        Return New DatabaseInfo(ProviderName.Npgsql, ConnectionString, False, False)
    End Function

    ''' <summary>
    ''' Runs SQL of the test's own, outside the code under test, and returns the first value.
    ''' </summary>
    Private Shared Function Sql(text As String) As Object
        ' Each call opens and disposes its own connection, so the test's checks run in a separate
        ' session from the code under test and see only what that code committed. ExecuteScalar
        ' returns the first column of the first row. PostgreSQL's COUNT(*) is bigint, which is why
        ' the counts below are compared with Long values such as 0L.
        Using connection As New Npgsql.NpgsqlConnection(ConnectionString), command As New Npgsql.NpgsqlCommand(text, connection)
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub CreateTables(ParamArray statements As String())
        ' Clears every table the tests touch, so each test starts from the same state whatever an
        ' earlier test left behind. IF EXISTS lets this run on an empty database. CASCADE removes
        ' the Orders-to-Customer foreign keys that would otherwise block the drop. Names are
        ' quoted so their mixed case matches the quoted names the generators write.
        Sql("DROP TABLE IF EXISTS dbo.""Orders"", dbo.""Customer"", dbo.""KeyCheck"", dbo.""ScriptRun"" CASCADE")
        For Each statement As String In statements
            Sql(statement)
        Next
    End Sub

    ''' <summary>
    ''' A fresh random folder per call keeps the scripts and CSV files of different tests apart. The
    ''' folder is not removed afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub ExecuteSqlScript_RunsTheBatchesInOneTransaction()
        ' Called with no statements only to drop a ScriptRun table left by an earlier run.
        CreateTables()
        Dim folder As String = NewFolder()
        Dim goodPath As String = Path.Combine(folder, "good.sql")
        ' Three batches separated by lines holding GO. The CREATE TABLE spans two lines, and the
        ' second begins with "GOAL". If that line were taken as a separator the statement would be
        ' split and the run would fail. The final empty part puts a line break after the last GO.
        File.WriteAllText(goodPath, Lines("CREATE TABLE ""ScriptRun""(""Id"" int,", "GOAL int)", "GO", "INSERT INTO ""ScriptRun"" VALUES(1)", "GO", "INSERT INTO ""ScriptRun"" VALUES(2)", "GO", ""))
        Dim badPath As String = Path.Combine(folder, "bad.sql")
        ' The first batch is valid. The second fails on VALUE, so this script checks that the
        ' first batch's CREATE TABLE is undone as well.
        File.WriteAllText(badPath, Lines("CREATE TABLE ""ScriptRun""(""Id"" int)", "GO", "INSERT INTO ""ScriptRun"" VALUE(1)"))
        ' Counting in INFORMATION_SCHEMA works whether or not the table exists, unlike a SELECT
        ' from the table itself.
        Dim tableCount As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'ScriptRun'"

        Using script As New ExecuteSqlScript(NewDbInfo(), goodPath)
            ' Run(True) must report success yet leave no table behind, so with this argument
            ' nothing the script does is kept.
            Assert.True(script.Run(True))
            Assert.Equal(0L, Sql(tableCount))

            ' The same object runs again, this time keeping its work. TotalRecordsAffected is 2,
            ' one row for each INSERT; the CREATE TABLE adds nothing to it.
            Assert.True(script.Run())
            Assert.Equal(2, script.TotalRecordsAffected)
            Assert.Equal(2L, Sql("SELECT COUNT(*) FROM dbo.""ScriptRun"""))
        End Using
        Sql("DROP TABLE dbo.""ScriptRun""")

        ' A script path that does not exist counts as nothing to run: Run succeeds and no commands
        ' are read.
        Using script As New ExecuteSqlScript(NewDbInfo(), Path.Combine(folder, "missing.sql"))
            Assert.True(script.Run())
            Assert.Empty(script.CommandStrings)
        End Using

        ' The script text is set directly and no DatabaseInfo is given. Run then returns False
        ' with this error text instead of throwing.
        Using script As New ExecuteSqlScript() With {.SqlScriptText = "SELECT 1"}
            Assert.False(script.Run())
            Assert.Equal("Es wurde kein DBInfo-Objekt angegeben.", script.ErrText)
        End Using

        Using script As New ExecuteSqlScript(NewDbInfo(), badPath)
            Dim statuses As New List(Of ExecuteStatus)
            ' Records the status of each Execute event in the order it is raised.
            AddHandler script.Execute, Sub(sender, e) statuses.Add(e.Status)

            ' The run fails, and the table count stays 0, so the first batch's CREATE was rolled
            ' back too. ErrText names the failing statement. The events show Start and Success for
            ' batch one, then Start and Error for batch two.
            Assert.False(script.Run())
            Assert.Equal(0L, Sql(tableCount))
            Assert.Contains("INSERT INTO ""ScriptRun"" VALUE(1)", script.ErrText)
            Assert.Equal({ExecuteStatus.Start, ExecuteStatus.Success, ExecuteStatus.Start, ExecuteStatus.Error}, statuses)
        End Using
    End Sub

    <Fact>
    Public Sub SqlUpdatePkAndUk_ComparesTheKeysWithTheLiveTable()
        ' The model wants Id as the primary key and Code as the unique key. The expected
        ' constraint names follow the pattern PK_ and UIX_ plus the table name.
        Dim table As New Table("KeyCheck")
        table.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        table.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "Code", .DataType = DataType.NVarChar, .Size = 20, .IsUniqueKey = True})
        table.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "Other", .DataType = DataType.Int})
        Dim addPk As String = Lines("ALTER TABLE ""dbo"".""KeyCheck""", vbTab & "ADD CONSTRAINT ""PK_KeyCheck""", vbTab & "PRIMARY KEY CLUSTERED (""Id"")")
        Dim addUk As String = Lines("ALTER TABLE ""dbo"".""KeyCheck""", vbTab & "ADD CONSTRAINT ""UIX_KeyCheck""", vbTab & "UNIQUE NONCLUSTERED (""Code"")")
        Dim dbInfo As DatabaseInfo = NewDbInfo()

        ' Primary key under another name, unique key on other columns.
        CreateTables("CREATE TABLE dbo.""KeyCheck""(""Id"" int CONSTRAINT ""PK_Old"" PRIMARY KEY, ""Code"" varchar(20), ""Other"" int CONSTRAINT ""UIX_KeyCheck"" UNIQUE)")
        ' The live primary key has another name (PK_Old), so it is dropped and re-added as
        ' PK_KeyCheck. The live UIX_KeyCheck has the right name but sits on Other instead of Code,
        ' so it is dropped and re-added as well; the columns are compared, not only the names.
        ' Output order: drop PK, add PK, drop UK, add UK, with GO between them.
        Assert.Equal(Lines("ALTER TABLE ""dbo"".""KeyCheck""", vbTab & "DROP CONSTRAINT ""PK_Old""", "GO", addPk, "GO",
                           "ALTER TABLE ""dbo"".""KeyCheck""", vbTab & "DROP CONSTRAINT ""UIX_KeyCheck""", "GO", addUk),
                     TableExtensions.SqlUpdatePkAndUk(table, dbInfo, DBAppType.SqlServer))

        ' With no live keys, only the two ADD statements are produced.
        CreateTables("CREATE TABLE dbo.""KeyCheck""(""Id"" int, ""Code"" varchar(20), ""Other"" int)")
        Assert.Equal(Lines(addPk, "GO", addUk), TableExtensions.SqlUpdatePkAndUk(table, dbInfo, DBAppType.SqlServer))

        ' When names and columns both match, the result is an empty string.
        CreateTables("CREATE TABLE dbo.""KeyCheck""(""Id"" int CONSTRAINT ""PK_KeyCheck"" PRIMARY KEY, ""Code"" varchar(20) CONSTRAINT ""UIX_KeyCheck"" UNIQUE, ""Other"" int)")
        Assert.Equal("", TableExtensions.SqlUpdatePkAndUk(table, dbInfo, DBAppType.SqlServer))

        ' A live unique key that the model no longer has.
        table.Columns(1).IsUniqueKey = False
        ' With no unique column left in the model, only the DROP of the live unique key remains,
        ' with no GO after it.
        Assert.Equal(Lines("ALTER TABLE ""dbo"".""KeyCheck""", vbTab & "DROP CONSTRAINT ""UIX_KeyCheck"""),
                     TableExtensions.SqlUpdatePkAndUk(table, dbInfo, DBAppType.SqlServer))
    End Sub

    <Fact>
    Public Sub SqlUpdateTable_WithDbInfo_ReadsTheLiveColumnsAndKeys()
        ' The live Orders table carries names that differ from the model's: primary key
        ' PK_Orders_Live and foreign key FK_Live. It also has a default on State and Code as int.
        CreateTables("CREATE TABLE dbo.""Customer""(""Id"" int CONSTRAINT ""PK_Customer"" PRIMARY KEY, ""Name"" varchar(100))",
                     "CREATE TABLE dbo.""Orders""(""Id"" int CONSTRAINT ""PK_Orders_Live"" PRIMARY KEY, " &
                     """CustNo"" int CONSTRAINT ""FK_Live"" REFERENCES dbo.""Customer"", ""State"" int DEFAULT 0, ""Code"" int)")
        Dim model As DBDefinitionFile = TestModel.Build()
        Dim orders As Table = model.Tables(1)
        ' The model gains Code as nullable nvarchar(20). The old definition has int Code, so the
        ' copy below must convert it.
        orders.Columns.Add(New Column With {.Id = 4, .Number = 4, .Name = "Code", .DataType = DataType.NVarChar, .Size = 20, .AllowNull = True})
        Dim oldOrders As New Table("Orders")
        oldOrders.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int})
        ' CustNo shares Id and Number 2 with the model's CustomerId, and it is the column selected
        ' to fill CustomerId in the copy.
        oldOrders.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "CustNo", .DataType = DataType.NVarChar})
        oldOrders.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "State", .DataType = DataType.Int})
        oldOrders.Columns.Add(New Column With {.Id = 4, .Number = 4, .Name = "Code", .DataType = DataType.NVarChar})

        ' With a DatabaseInfo, the constraint names come from the live database. FK_Live is
        ' dropped and PK_Orders_Live is renamed, where the test without DatabaseInfo uses
        ' PK_Orders. The table is then rebuilt through Tmp_Orders, and the model's
        ' FK_Orders_Customer is added at the end.
        AssertInOrder(TableExtensions.SqlUpdateTable(orders, oldOrders, False, False, NewDbInfo(), DBAppType.SqlServer),
            Lines("IF OBJECT_ID('dbo.FK_Live', 'F') IS NOT NULL", vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT ""FK_Live""", "GO"),
            Lines("IF OBJECT_ID('DF_Orders_State', 'D') IS NOT NULL", vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT [DF_Orders_State]", "GO"),
            Lines("EXEC sp_rename 'dbo.PK_Orders_Live', 'old_PK_Orders_Live'", "GO"),
            "CREATE TABLE ""dbo"".""Tmp_Orders""(",
            vbTab & vbTab & "SELECT ""Id"", ""CustNo"", ISNULL(""State"", 0), TRY_CONVERT(nvarchar(20), ""Code"")",
            "EXEC sp_rename 'dbo.Tmp_Orders', 'Orders'",
            "WITH CHECK ADD CONSTRAINT ""FK_Orders_Customer""")

        ' For a table absent from the live database, this message is returned in place of a
        ' script, so callers can only tell the two apart by the text.
        Assert.Equal("Tabelle in Zieldatenbank nicht vorhanden, update nicht möglich!",
                     TableExtensions.SqlUpdateTable(New Table("Missing"), New Table("Missing"), False, False, NewDbInfo(), DBAppType.SqlServer))
    End Sub

    <Fact>
    Public Sub SqlDropRelations_WithDbInfo_DropsEachLiveForeignKey()
        ' The live Orders table has two foreign keys. Neither of them is the model's
        ' FK_Orders_Customer.
        CreateTables("CREATE TABLE dbo.""Customer""(""Id"" int PRIMARY KEY)",
                     "CREATE TABLE dbo.""Orders""(""Id"" int PRIMARY KEY, ""CustomerId"" int CONSTRAINT ""FK_A"" REFERENCES dbo.""Customer"", " &
                     """State"" int CONSTRAINT ""FK_B"" REFERENCES dbo.""Customer"")")

        ' With a DatabaseInfo, the drops follow the live foreign keys, one guarded block each,
        ' joined by GO with none after the last. The model's relation name does not appear.
        Assert.Equal(Lines("IF OBJECT_ID('dbo.FK_A', 'F') IS NOT NULL", vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT ""FK_A""", "GO",
                           "IF OBJECT_ID('dbo.FK_B', 'F') IS NOT NULL", vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT ""FK_B"""),
                     TestModel.Build().Relations.SqlDropRelations(NewDbInfo()))
    End Sub

    <Fact>
    Public Sub RepairRelationData_SetsEmptyForeignKeysToNullPassByPass()
        ' Orders rows cover three cases: CustomerId 1 has a customer, 0 has none, and NULL is
        ' already empty.
        CreateTables("CREATE TABLE dbo.""Customer""(""Id"" int PRIMARY KEY, ""Name"" varchar(100))",
                     "CREATE TABLE dbo.""Orders""(""Id"" int PRIMARY KEY, ""CustomerId"" int NULL, ""State"" int DEFAULT 0)",
                     "INSERT INTO dbo.""Customer"" VALUES (1, 'a')",
                     "INSERT INTO dbo.""Orders"" VALUES (1, 1, 0), (2, 0, 0), (3, NULL, 0)")
        Dim folder As String = NewFolder()

        ' CustomerId is nullable in this model, so the repair sets the broken reference to NULL
        ' instead of deleting the row. Numbered scripts are written next to the given path.
        Assert.True(DataRepairExtensions.RepairRelationData(TestModel.Build(customerIdAllowNull:=True), NewDbInfo(),
                                                            Path.Combine(folder, "repair.sql"), ProviderName.Npgsql, ConnectionString))

        ' Two NULLs: row 3 already had one, and row 2's 0 was set to NULL. Row 1 keeps its
        ' customer.
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM dbo.""Orders"" WHERE ""CustomerId"" IS NULL"))
        ' The first pass writes 01_repair.sql. The expected UPDATE has two spaces before WHERE,
        ' and the match is exact.
        Assert.Contains("UPDATE ""Orders"" SET ""CustomerId"" = NULL  WHERE (""CustomerId"" = 0)", File.ReadAllText(Path.Combine(folder, "01_repair.sql")))
        ' A second pass writes 02_repair.sql.
        Assert.True(File.Exists(Path.Combine(folder, "02_repair.sql")))
    End Sub

    <Fact>
    Public Sub CreateRepairForeignKeyDataScript_DeletesOrphansAfterABackup()
        ' Order 2 points at customer 5, which does not exist. There is no foreign key constraint,
        ' so the orphan row can be inserted.
        CreateTables("CREATE TABLE dbo.""Customer""(""Id"" int PRIMARY KEY, ""Name"" varchar(100))",
                     "CREATE TABLE dbo.""Orders""(""Id"" int PRIMARY KEY, ""CustomerId"" int NOT NULL, ""State"" int DEFAULT 0)",
                     "INSERT INTO dbo.""Customer"" VALUES (1, 'a')",
                     "INSERT INTO dbo.""Orders"" VALUES (1, 1, 0), (2, 5, 0)")
        Dim folder As String = NewFolder()
        Dim scriptPath As String = Path.Combine(folder, "repair.sql")

        ' The number 1 becomes the 01_ prefix of the backup CSV. Pooling=false and the application
        ' name make the method's own session visible, and countable, in pg_stat_activity.
        DataRepairExtensions.CreateRepairForeignKeyDataScript(TestModel.Build(), scriptPath, 1, ProviderName.Npgsql, ConnectionString & ";Pooling=false;Application Name=repair", False)

        ' Its own connection is closed again; without pooling that ends the session.
        Dim sessions As String = "SELECT COUNT(*) FROM pg_stat_activity WHERE application_name = 'repair'"
        ' Polls up to 50 times, 100 ms apart (about 5 seconds), because the server may list the
        ' session for a short while after the client has closed it.
        For wait As Integer = 1 To 50
            If CLng(Sql(sessions)) = 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(0L, Sql(sessions))

        ' The script notes the relation and its one orphan row, then the backup file, then a
        ' DELETE that joins to Customer and removes the rows whose key finds no match.
        AssertInOrder(File.ReadAllText(scriptPath),
                      "-- FK-Table: Orders, PK-Table: Customer, Rel-Name: FK_Orders_Customer, Rowcount: 1",
                      "-- Daten wurden gesichert in " & Path.Combine(folder, "01_FK_Orders_Customer.csv"),
                      Lines("DELETE ""Orders""", "FROM ""Orders"" LEFT OUTER JOIN ""Customer"" AS PKTbl ON ""Orders"".""CustomerId"" = PKTbl.""Id""",
                            "WHERE ((""Orders"".""CustomerId"" IS NOT NULL)) AND (PKTbl.""Id"" IS NULL)"))
        ' The backup holds a semicolon-separated header and the one deleted row.
        Assert.Equal({"Id;CustomerId;State", "2;5;0"}, File.ReadAllLines(Path.Combine(folder, "01_FK_Orders_Customer.csv")))

        ' With the excluded CompanyNr as the only foreign key column the rows are deleted too, after a backup.
        Sql("ALTER TABLE dbo.""Orders"" RENAME COLUMN ""CustomerId"" TO ""CompanyNr""")
        Dim model As DBDefinitionFile = TestModel.Build()
        model.Tables(1).Columns(1).Name = "CompanyNr"
        ' Number 2 gives the 02_ backup name. The same script path is written again, and the check
        ' below reads it fresh.
        DataRepairExtensions.CreateRepairForeignKeyDataScript(model, scriptPath, 2, ProviderName.Npgsql, ConnectionString, False)
        Assert.Contains("DELETE ""Orders""", File.ReadAllText(scriptPath))
        Assert.Equal({"Id;CompanyNr;State", "2;5;0"}, File.ReadAllLines(Path.Combine(folder, "02_FK_Orders_Customer.csv")))
    End Sub

End Class
