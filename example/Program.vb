' Builds a two-table model and prints the scripts that create it.
Module Program

    Sub Main()
        Dim model As New DBDefinitionFile()

        Dim customer As New Table("Customer")
        customer.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        ' Size 100 gives nvarchar(100) in GetSqlDataType, where a size of 0 would give
        ' nvarchar(max).
        customer.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "Name", .DataType = DataType.NVarChar, .Size = 100,
                                              .IsUniqueKey = True, .Description = "Kunde <caption=Name> <nosearch>"})
        ' Tables.Add sets the table's DBDefinitionFile, which Table.GetRelations needs; a table
        ' never added finds no relations.
        model.Tables.Add(customer)

        Dim orders As New Table("Orders")
        orders.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        orders.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "CustomerId", .DataType = DataType.Int})
        ' Int maps to Integer, a numeric type, so the default "0" is written bare as 0, not
        ' quoted.
        orders.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "State", .DataType = DataType.Int, .DefaultValue = "0"})
        model.Tables.Add(orders)

        Dim relation As New Relation With {.Name = "FK_Orders_Customer", .FkTable = orders, .PkTable = customer}
        ' Indexes are zero-based: Columns(1) is CustomerId and Columns(0) is the customer's Id,
        ' with the foreign side first.
        relation.RelationColumns.Add(New RelationColumn(orders.Columns(1), customer.Columns(0)))
        model.Relations.Add(relation)

        Console.WriteLine(TableExtensions.SqlCreateAndDrop(customer, True, DBAppType.SqlServer))
        ' GO ends a batch for SQL Server tools, so each script runs on its own.
        Console.WriteLine("GO")
        Console.WriteLine(TableExtensions.SqlCreateAndDrop(orders, True, DBAppType.SqlServer))
        Console.WriteLine("GO")
        ' The relations come after both tables, because a foreign key needs its two tables to
        ' exist.
        Console.WriteLine(RelationExtensions.SqlCreateRelations(model.Relations, DBAppType.SqlServer))
        Console.WriteLine("GO")

        Dim comment As New CommentTagParser(customer.Columns(1).Description)
        Console.WriteLine($"-- Name: caption ""{comment.GetCaption()}"", text ""{comment.TextOnly}"", nosearch {comment.GetNoSearch()}")
    End Sub

End Module
