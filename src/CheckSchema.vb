Imports Entity.DBShema
Imports Ixtelix.Data.Info

''' <summary>
''' Compares a table of the model with the live database.
''' </summary>
Public Module CheckSchema

    ''' <summary>
    ''' Nothing when the table is not in the database; else the state of its primary and its
    ''' unique key.
    ''' </summary>
    Public Function CheckPkAndUk(table As Table, dbInfo As DatabaseInfo) As ShemaDiffList
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        If dbInfo Is Nothing Then Throw New ArgumentNullException(NameOf(dbInfo))
        If Not dbInfo.ExistsTable(table.Name) Then Return Nothing

        Return New ShemaDiffList(
            CompareKey(table.Name, table.CreatePrimaryKeyName(), table.GetPKColumnNames(), dbInfo.GetPrimaryKeyName(table.Name), dbInfo),
            CompareKey(table.Name, table.CreateUniqueKeyName(), table.GetUKColumnNames(), dbInfo.GetUniqueKeyName(table.Name), dbInfo))
    End Function

    ''' <summary>
    ''' None on both sides: None; model only: Create; live only: Delete; another name or other
    ''' columns: Changed.
    ''' </summary>
    Private Function CompareKey(tableName As String, modelName As String, modelColumns As List(Of String), liveName As String, dbInfo As DatabaseInfo) As DiffInfo
        Dim status As DiffStatus
        If String.IsNullOrWhiteSpace(liveName) Then
            status = If(String.IsNullOrWhiteSpace(modelName), DiffStatus.None, DiffStatus.Create)
        ElseIf String.IsNullOrWhiteSpace(modelName) Then
            status = DiffStatus.Delete
        ElseIf Not String.Equals(modelName, liveName, StringComparison.OrdinalIgnoreCase) OrElse
                Not dbInfo.GetKeyColumnNames(tableName, liveName).SequenceEqual(modelColumns, StringComparer.OrdinalIgnoreCase) Then
            status = DiffStatus.Changed
        Else
            status = DiffStatus.None
        End If
        Return New DiffInfo(status, liveName)
    End Function

End Module
