Option Explicit On
Option Infer Off
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Text
Imports Ixtelix.Data.Info
Imports Entity.DBShema

Public Module DatabaseExtensions

    ''' <summary>
    ''' Fügt das Drop Script zu einer DB-Relation auf Basis der 
    ''' definierten Relation als Script hinzu. Es werden alle
    ''' Relationen berücksichtigt, bei denen eine Spalten-Kreu-
    ''' zung vorliegt. Das Script wird nur erzeugt, wenn DbMigrator() 
    ''' (mit IntegrationType.All) durchlaufen wird.</summary>
    ''' 
    ''' <param name="relations">Die Relationen.</param>
    ''' <param name="dbInfo">Die Applikation, in der das Script ausgeführt wird. Kann
    ''' Nothing sein.</param>
    ''' <returns>Das Script oder String.Empty.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlDropRelations(relations As Relations, dbInfo As DatabaseInfo) As String

        If relations Is Nothing Then Throw New ArgumentNullException(NameOf(relations))

        'Die Datenbank der relations muss nicht zwangswirig die Datanbank von
        'dbShema sein.

        If dbInfo Is Nothing Then Return RelationExtensions.SqlDropRelations(relations, DBAppType.SqlServer)

        ' Foreign keys are looked up through dbInfo for every table name in the relations'
        ' definition file.
        Dim constraints As ReadOnlyCollection(Of ForeignKey) = dbInfo.GetForeignKeys(relations.DBDefinitionFile.GetAllTableNames().ToArray())

        ' With no foreign keys, an empty string is returned.
        If constraints.Count = 0 Then Return String.Empty

        Dim strBldDropRelations As New StringBuilder
        Dim preRelName As String = ""
        Dim cnt As Integer = 0

        For Each foreignKey As ForeignKey In constraints

            cnt += 1

            ' Entries with the same name as the previous entry are skipped, so a key spanning
            ' several columns is dropped once. This relies on such entries being adjacent.
            If preRelName = foreignKey.Name Then Continue For

            preRelName = foreignKey.Name

            Dim extScript As String = foreignKey.SqlDropRelation(dbInfo.DBAppType)

            If Not String.IsNullOrWhiteSpace(extScript) Then

                strBldDropRelations.Append(extScript)

                ' A GO separator follows each entry except the last, so the batches run
                ' separately.
                If cnt < constraints.Count Then
                    strBldDropRelations.AppendLine()
                    strBldDropRelations.AppendLine("GO")
                End If

            End If

        Next

        Return strBldDropRelations.ToString

    End Function

    ''' <summary>
    ''' Fügt das Drop Script zu DB-Tabellen auf Basis der 
    ''' definierten Tabelle als Script hinzu. Es werden alle
    ''' Tabellen berücksichtigt, die laut Script neu erstellt
    ''' werden sollen.</summary>
    ''' <param name="tables">Die zu bearbeitende Tabelle.</param>
    ''' <param name="dbAppType">Die Applikation, für die das Script erzeugt werden soll.</param>
    ''' <returns>Das Script.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlDropTables(tables As Tables, dbAppType As DBAppType) As String

        If tables Is Nothing Then Throw New ArgumentNullException(NameOf(tables))

        Dim strBld As New StringBuilder
        Dim cnt As Integer = 0

        For Each table As Table In tables

            cnt += 1

            ' Tables are dropped in collection order.
            strBld.Append(table.SqlDropTable(dbAppType, False))

            ' A GO follows each table except the last, so each drop runs in its own batch.
            If cnt < tables.Count Then
                strBld.AppendLine()
                strBld.AppendLine("GO")
            End If

        Next

        Return strBld.ToString()

    End Function

End Module
