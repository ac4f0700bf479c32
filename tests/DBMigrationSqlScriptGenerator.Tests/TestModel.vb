''' <summary>
''' The model the tests share: Customer (Id key, Name unique and described) and Orders (Id key,
''' CustomerId pointing at Customer, State with a default).
''' </summary>
Friend Module TestModel

    ''' <summary>
    ''' Returns a fresh model on every call, so tests may change it freely. Tables(0) is Customer
    ''' and Tables(1) is Orders. customerIdAllowNull decides whether the repair test sets broken
    ''' references to NULL instead of deleting rows.
    ''' </summary>
    Function Build(Optional customerIdAllowNull As Boolean = False) As DBDefinitionFile
        Dim model As New DBDefinitionFile()
        Dim customer As New Table("Customer")
        customer.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        customer.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "Name", .DataType = DataType.NVarChar, .Size = 100,
                                              .AllowNull = True, .IsUniqueKey = True, .Description = "it's the name"})
        model.Tables.Add(customer)
        Dim orders As New Table("Orders")
        orders.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .DataType = DataType.Int, .IsKey = True})
        orders.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "CustomerId", .DataType = DataType.Int, .AllowNull = customerIdAllowNull})
        orders.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "State", .DataType = DataType.Int, .DefaultValue = "0"})
        model.Tables.Add(orders)
        Dim relation As New Relation With {.Name = "FK_Orders_Customer", .FkTable = orders, .PkTable = customer}
        ' Pairs Orders.CustomerId, the foreign key column, with Customer.Id, the primary key
        ' column.
        relation.RelationColumns.Add(New RelationColumn(orders.Columns(1), customer.Columns(0)))
        model.Relations.Add(relation)
        Return model
    End Function

    Function Lines(ParamArray parts As String()) As String
        ' No line break follows the last part, so expected texts must end exactly as the generated
        ' ones do.
        Return String.Join(Environment.NewLine, parts)
    End Function

    ''' <summary>
    ''' Each part stands in the text, after the one before it.
    ''' </summary>
    Sub AssertInOrder(text As String, ParamArray parts As String())
        Dim position As Integer = 0
        For Each part As String In parts
            ' Ordinal comparison, starting just past the previous match, so the parts must occur
            ' in the given order and cannot overlap. On failure the message shows the whole text.
            Dim found As Integer = text.IndexOf(part, position, StringComparison.Ordinal)
            Assert.True(found >= 0, $"Not found after position {position}: {part}{Environment.NewLine}in:{Environment.NewLine}{text}")
            position = found + part.Length
        Next
    End Sub

End Module
