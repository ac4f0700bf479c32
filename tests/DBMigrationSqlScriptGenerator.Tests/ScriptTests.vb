Imports Ixtelix.Core

''' <summary>
''' The script generators, which need no database.
''' </summary>
Public Class ScriptTests

    <Fact>
    Public Sub CommentTagParser_ReadsTagsAndRebuildsFullText()
        ' Tags stand in angle brackets after the plain text.
        Dim parser As New CommentTagParser("Kunde <caption=Name> <nosearch>")

        ' GetCaption returns a tag's value, GetNoSearch reports whether a flag tag is present, and
        ' TextOnly is the text without tags or the trailing space.
        Assert.Equal("Name", parser.GetCaption())
        Assert.True(parser.GetNoSearch())
        Assert.Equal("Kunde", parser.TextOnly)

        ' The tag is given as "Sort" but appears as "sort" in FullText. It is added after the
        ' remaining tags, and the removed tag is gone.
        parser.SetTag("Sort", "10")
        parser.RemoveTag("nosearch")
        Assert.Equal("Kunde <caption=Name> <sort=10>", parser.FullText)
    End Sub

    <Fact>
    Public Sub SqlCreateTable_WritesColumnsKeysAndDescriptions()
        Dim model As DBDefinitionFile = TestModel.Build()

        ' The key column is NOT NULL and the AllowNull column is NULL. The description's
        ' apostrophe is doubled inside the N'...' literal. The extended property follows the table
        ' after GO.
        Assert.Equal(Lines(
            "CREATE TABLE ""dbo"".""Customer""(",
            vbTab & """Id"" int NOT NULL,",
            vbTab & """Name"" nvarchar(100) NULL,",
            vbTab & "CONSTRAINT ""PK_Customer"" PRIMARY KEY CLUSTERED (""Id""),",
            vbTab & "CONSTRAINT ""UIX_Customer"" UNIQUE NONCLUSTERED (""Name"")",
            ")",
            "GO",
            "EXEC sys.sp_addextendedproperty",
            vbTab & "@name=N'MS_Description',",
            vbTab & "@value=N'it''s the name',",
            vbTab & "@level0type=N'SCHEMA',@level0name=N'dbo',",
            vbTab & "@level1type=N'TABLE',@level1name=N'Customer',",
            vbTab & "@level2type=N'COLUMN',@level2name=N'Name'"),
            TableExtensions.SqlCreateTable(model.Tables(0), False, DBAppType.SqlServer))

        ' SqlCreateAndDrop puts a guarded DROP before the CREATE. State's default constraint is
        ' named DF_Orders_State, and the relation is added after the table.
        AssertInOrder(TableExtensions.SqlCreateAndDrop(model.Tables(1), False, DBAppType.SqlServer),
            Lines("IF OBJECT_ID('dbo.Orders', 'U') IS NOT NULL", vbTab & "DROP TABLE ""dbo"".""Orders""", "GO", "CREATE TABLE ""dbo"".""Orders""("),
            vbTab & """State"" int NOT NULL CONSTRAINT [DF_Orders_State] DEFAULT(0),",
            Lines(")", "GO", "ALTER TABLE ""dbo"".""Orders""", vbTab & "WITH CHECK ADD CONSTRAINT ""FK_Orders_Customer"""))

        ' For Oracle the expression GETDATE() becomes current_timestamp, and the description
        ' becomes COMMENT ON COLUMN with the apostrophe doubled.
        model.Tables(0).Columns(1).DefaultValueExpression = "GETDATE()"
        AssertInOrder(TableExtensions.SqlCreateTable(model.Tables(0), False, DBAppType.Oracle),
            vbTab & """Name"" nvarchar(100) NOT NULL DEFAULT current_timestamp,",
            Lines("GO", "COMMENT ON COLUMN ""dbo"".""Customer"".""Name""", "IS 'it''s the name'"))
    End Sub

    <Fact>
    Public Sub KeyScripts_AddAndDropKeys_AndNothingWithoutKey()
        Dim model As DBDefinitionFile = TestModel.Build()
        Dim customer As Table = model.Tables(0)

        ' Each key script is one ALTER TABLE statement with no trailing GO.
        Assert.Equal(Lines("ALTER TABLE ""dbo"".""Customer""", vbTab & "ADD CONSTRAINT ""PK_Customer""", vbTab & "PRIMARY KEY CLUSTERED (""Id"")"),
                     TableExtensions.SqlCreatePrimaryKey(customer, False, DBAppType.SqlServer))
        Assert.Equal(Lines("ALTER TABLE ""dbo"".""Customer""", vbTab & "ADD CONSTRAINT ""UIX_Customer""", vbTab & "UNIQUE NONCLUSTERED (""Name"")"),
                     TableExtensions.SqlCreateUniqueKey(customer, False, DBAppType.SqlServer))
        Assert.Equal(Lines("ALTER TABLE ""dbo"".""Customer""", vbTab & "DROP CONSTRAINT ""UIX_Customer"""),
                     TableExtensions.SqlDropPrimaryUniqueKey(customer, "UIX_Customer", DBAppType.SqlServer))

        ' With no key column, the result is Nothing, not an empty string. Orders has no unique
        ' column, so its unique key script is Nothing too.
        customer.Columns(0).IsKey = False
        Assert.Null(TableExtensions.SqlCreatePrimaryKey(customer, False, DBAppType.SqlServer))
        Assert.Null(TableExtensions.SqlCreateUniqueKey(model.Tables(1), False, DBAppType.SqlServer))
    End Sub

    <Fact>
    Public Sub RelationScripts_CreateWithCheckOrNoCheck_AndDrop()
        Dim model As DBDefinitionFile = TestModel.Build()

        ' By default the relation is created WITH CHECK, followed by a CHECK CONSTRAINT statement,
        ' with NO ACTION for both delete and update.
        Assert.Equal(Lines(
            "ALTER TABLE ""dbo"".""Orders""",
            vbTab & "WITH CHECK ADD CONSTRAINT ""FK_Orders_Customer""",
            vbTab & "FOREIGN KEY(""CustomerId"")",
            vbTab & "REFERENCES ""dbo"".""Customer""(""Id"")",
            vbTab & "ON DELETE NO ACTION",
            vbTab & "ON UPDATE NO ACTION",
            "GO",
            "ALTER TABLE ""dbo"".""Orders"" CHECK CONSTRAINT ""FK_Orders_Customer"""),
            RelationExtensions.SqlCreateRelations(model.Relations, DBAppType.SqlServer))

        ' Setting DependencyDataAction to Set switches both places to NOCHECK.
        model.Relations(0).DependencyDataAction = DependencyUpdateAction.Set
        AssertInOrder(RelationExtensions.SqlCreateRelations(model.Relations, DBAppType.SqlServer),
                      "WITH NOCHECK ADD CONSTRAINT", """Orders"" NOCHECK CONSTRAINT ""FK_Orders_Customer""")

        ' The drop is guarded by OBJECT_ID with type 'F', so it does nothing when the key is
        ' absent.
        Assert.Equal(Lines("IF OBJECT_ID('dbo.FK_Orders_Customer', 'F') IS NOT NULL",
                           vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT ""FK_Orders_Customer"""),
                     RelationExtensions.SqlDropRelations(model.Relations, DBAppType.SqlServer))
    End Sub

    <Fact>
    Public Sub DatabaseExtensions_DropTables_AndDropRelationsWithoutDbInfo()
        Dim model As DBDefinitionFile = TestModel.Build()

        ' Tables are dropped in model order, each guarded with type 'U', with GO between them and
        ' none after the last.
        Assert.Equal(Lines("IF OBJECT_ID('dbo.Customer', 'U') IS NOT NULL", vbTab & "DROP TABLE ""dbo"".""Customer""", "GO",
                           "IF OBJECT_ID('dbo.Orders', 'U') IS NOT NULL", vbTab & "DROP TABLE ""dbo"".""Orders"""),
                     model.Tables.SqlDropTables(DBAppType.SqlServer))
        ' Passing Nothing as DatabaseInfo falls back to the model's relation names.
        Assert.Equal(RelationExtensions.SqlDropRelations(model.Relations, DBAppType.SqlServer),
                     model.Relations.SqlDropRelations(Nothing))
    End Sub

    <Fact>
    Public Sub SqlUpdateTable_WithoutDbInfo_RebuildsThroughTempTableAndCopiesData()
        Dim model As DBDefinitionFile = TestModel.Build()
        Dim orders As Table = model.Tables(1)
        orders.Columns.Add(New Column With {.Id = 4, .Number = 4, .Name = "Code", .DataType = DataType.NVarChar, .Size = 20, .AllowNull = True})
        Dim oldOrders As New Table("Orders")
        oldOrders.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        oldOrders.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "CustNo", .DataType = DataType.Int})
        ' State has default 0 in the old definition, and Code is int where the model wants
        ' nvarchar(20).
        oldOrders.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "State", .DataType = DataType.Int, .DefaultValue = "0"})
        oldOrders.Columns.Add(New Column With {.Id = 4, .Number = 4, .Name = "Code", .DataType = DataType.Int, .AllowNull = True})

        ' Order of steps: drop the default, rename the old primary key so its name is free, create
        ' Tmp_Orders and add PK_Orders to it, copy any rows under a table lock, drop Orders,
        ' rename Tmp_Orders, then add the foreign key. The copy fills State with ISNULL(..., 0)
        ' from the default and converts Code with TRY_CONVERT.
        AssertInOrder(TableExtensions.SqlUpdateTable(orders, oldOrders, False, False, Nothing, DBAppType.SqlServer),
            Lines("IF OBJECT_ID('DF_Orders_State', 'D') IS NOT NULL", vbTab & "ALTER TABLE ""dbo"".""Orders"" DROP CONSTRAINT [DF_Orders_State]", "GO"),
            Lines("EXEC sp_rename 'dbo.PK_Orders', 'old_PK_Orders'", "GO"),
            Lines("CREATE TABLE ""dbo"".""Tmp_Orders""("),
            Lines("ALTER TABLE ""dbo"".""Tmp_Orders""", vbTab & "ADD CONSTRAINT ""PK_Orders"""),
            Lines("IF EXISTS(SELECT * FROM ""dbo"".""Orders"")",
                  vbTab & "EXEC('INSERT INTO ""dbo"".""Tmp_Orders""(""Id"", ""CustomerId"", ""State"", ""Code"")",
                  vbTab & vbTab & "SELECT ""Id"", ""CustNo"", ISNULL(""State"", 0), TRY_CONVERT(nvarchar(20), ""Code"")",
                  "FROM ""dbo"".""Orders"" With (HOLDLOCK TABLOCKX)",
                  "ORDER BY ""Id""')", "GO"),
            Lines("IF OBJECT_ID('dbo.Orders', 'U') IS NOT NULL", vbTab & "DROP TABLE ""dbo"".""Orders""", "GO"),
            Lines("EXEC sp_rename 'dbo.Tmp_Orders', 'Orders'", "GO"),
            "WITH CHECK ADD CONSTRAINT ""FK_Orders_Customer""")
    End Sub

    <Fact>
    Public Sub ExportToCsv_WritesNumbersBareAndTextQuotedOnOneLine()
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add("Created", GetType(DateTime))
        table.Columns.Add("Note", GetType(String))
        table.Columns.Add("Empty", GetType(String))
        table.Columns.Add("Stamp", GetType(DateTimeOffset))
        Dim created As New DateTime(2026, 12, 15, 8, 30, 0)
        Dim stamp As New DateTimeOffset(created, TimeSpan.FromHours(1))
        ' The note holds a CR LF and a double quote, and Empty is DBNull.
        table.Rows.Add(7, created, "first" & vbCrLf & "sec""ond", DBNull.Value, stamp)
        Dim path As String = IO.Path.GetTempFileName()

        DataRepairExtensions.ExportToCsv(table, path)

        ' Numbers are written bare, and DateTime is written unquoted in the current culture's
        ' format. Text is quoted, with its line break removed and its inner quote doubled. DBNull
        ' is written as an empty quoted value, and the DateTimeOffset is quoted. Each row stays on
        ' one line.
        Assert.Equal({"Id;Created;Note;Empty;Stamp", $"7;{created.ToString(Globalization.DateTimeFormatInfo.CurrentInfo)};""firstsec""""ond"";"""";""{stamp}"""},
                     IO.File.ReadAllLines(path))
        IO.File.Delete(path)
    End Sub

End Class
