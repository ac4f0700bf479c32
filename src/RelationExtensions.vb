' Builds T-SQL script text that drops or creates foreign-key constraints, with syntax that differs
' for SqlCe and SQL Server. Each plural builder walks a Relations collection and joins the
' per-relation scripts with a "GO" line between items but none after the last. Every drop is
' guarded by an OBJECT_ID existence test. On SQL Server, each create adds the constraint WITH
' CHECK or WITH NOCHECK and then, in a separate batch, sets the constraint's checking the same
' way; SqlWithNoCheck decides both.
Imports System.Text
Imports Entity.DBShema
Imports Ixtelix.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Data.Core

Public Module RelationExtensions
#Region "DROP"
    ''' <summary>
    ''' An empty collection returns an empty string. For three relations the result is drop1,
    ''' newline, GO, drop2, newline, GO, drop3, so the caller must separate this text from whatever
    ''' follows it.
    ''' </summary>
    Public Function SqlDropRelations(relations As Relations, dbAppType As DBAppType) As String
        If relations Is Nothing Then Throw New ArgumentNullException("relations")

        If relations.Count = 0 Then
            Return ""
        End If
        Dim sb As New StringBuilder
        Dim n As Integer = 0
        For Each relation As Relation In relations
            n = n + 1
            sb.Append(SqlDropRelation(relation, dbAppType))
            ' n counts the items written so far, so the separator goes only between items.
            If n < relations.Count Then
                sb.AppendLine()
                sb.AppendLine("GO")
            End If
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds the ALTER TABLE prefix from the relation's foreign-key table and hands it to the
    ''' shared private overload.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function SqlDropRelation(relation As Relation, dbAppType As DBAppType) As String
        If relation Is Nothing Then Throw New ArgumentNullException("relation")
        Return SqlDropRelation(relation.Name, TableExtensions.SqlAlterTable(relation.FkTable, dbAppType, False), dbAppType)
    End Function
    ''' <summary>
    ''' The same drop for a foreign key that the live database reports.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function SqlDropRelation(foreignKey As ForeignKey, dbAppType As DBAppType) As String
        If foreignKey Is Nothing Then Throw New ArgumentNullException("foreignKey")
        Return SqlDropRelation(foreignKey.Name, Utilities.SqlAlterTable(foreignKey, dbAppType), dbAppType)
    End Function
    ''' <summary>
    ''' The existence test goes on its own line and the tab-indented ALTER ... DROP follows as the
    ''' body of that IF. SqlCe gets DROP FOREIGN KEY; every other type gets DROP CONSTRAINT.
    ''' </summary>
    Private Function SqlDropRelation(relationName As String, alterTable As String, dbAppType As DBAppType) As String
        Dim sb As New StringBuilder
        sb.AppendLine(SqlIsExistsRelation(relationName, dbAppType, False))
        sb.Append(vbTab)
        sb.Append(alterTable)
        sb.Append(" DROP ")
        If dbAppType = DBAppType.SqlCe Then
            sb.Append("FOREIGN KEY ")
        Else
            sb.Append("CONSTRAINT ")
        End If
        sb.Append(DBInfoConstants.GetQuotedString(relationName))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' The relation name goes unquoted inside the OBJECT_ID string literal, after the schema. On
    ''' SQL Server the 'F' argument limits the match to foreign keys, while SqlCe passes no type.
    ''' isNotExists switches the test to IS NULL, but every caller here passes False.
    ''' </summary>
    Private Function SqlIsExistsRelation(relationName As String, dbAppType As DBAppType, isNotExists As Boolean) As String
        Dim sb As New StringBuilder()
        sb.Append("IF OBJECT_ID('")
        sb.Append(DBInfoConstants.DBSchema(dbAppType))
        sb.Append(".")
        sb.Append(relationName)
        If dbAppType = DBAppType.SqlCe Then
            sb.Append("') ")
        Else
            sb.Append("', 'F') ")
        End If
        If isNotExists = True Then
            sb.Append("IS NULL")
        Else
            sb.Append("IS NOT NULL")
        End If
        Return sb.ToString
    End Function
#End Region
    ''' <summary>
    ''' The joining works as in SqlDropRelations, except that on SQL Server each item already holds
    ''' its own inner GO.
    ''' </summary>
    Public Function SqlCreateRelations(relations As Relations, dbAppType As DBAppType, Optional noCheck As Boolean = False) As String
        If relations Is Nothing Then Throw New ArgumentNullException("relations")

        If relations.Count = 0 Then
            Return ""
        End If
        Dim sb As New StringBuilder
        Dim n As Integer = 0
        For Each relation As Relation In relations
            n = n + 1
            sb.Append(SqlCreateRelation(relation, dbAppType, noCheck))
            If n < relations.Count Then
                sb.AppendLine()
                sb.AppendLine("GO")
            End If
        Next
        Return sb.ToString
    End Function
    <Runtime.CompilerServices.Extension()>
    Friend Function SqlCreateRelation(relation As Relation, dbAppType As DBAppType, Optional noCheck As Boolean = False) As String
        If relation Is Nothing Then Throw New ArgumentNullException("relation")
        Dim sb As New StringBuilder
        sb.AppendLine(SqlCreateRelationCore(relation, dbAppType, noCheck))
        ' On SQL Server the result is the ADD statement, a GO, then the CHECK/NOCHECK CONSTRAINT
        ' statement. Other types get only the ADD statement with a trailing newline.
        If dbAppType = DBAppType.SqlServer Then
            sb.AppendLine("GO")
            sb.Append(SqlCheckNoCheckRelation(relation, dbAppType, noCheck))
        End If
        Return sb.ToString
    End Function
    Private Function SqlCreateRelationCore(relation As Relation, dbAppType As DBAppType, Optional noCheck As Boolean = False) As String
        If relation Is Nothing Then Throw New ArgumentNullException("relation")
        Dim sb As New StringBuilder
        Dim n As Integer
        Dim nCol As Integer = relation.RelationColumns.Count
        sb.AppendLine(TableExtensions.SqlAlterTable(relation.FkTable, dbAppType, False))
        sb.Append(vbTab)
        ' Only SQL Server gets a WITH CHECK or WITH NOCHECK clause, and it must come before ADD
        ' CONSTRAINT.
        If dbAppType = DBAppType.SqlServer Then
            If SqlWithNoCheck(relation, noCheck) = True Then
                sb.Append("WITH NOCHECK ")
            Else
                sb.Append("WITH CHECK ")
            End If
        End If
        sb.Append("ADD CONSTRAINT ")
        sb.AppendLine(DBInfoConstants.GetQuotedString(relation.Name))
        sb.Append(vbTab)
        sb.Append("FOREIGN KEY")
        sb.Append("(")
        n = 0
        ' Foreign-key columns are written in RelationColumns order, and the REFERENCES list below
        ' uses the same order, so position i in one list pairs with position i in the other.
        For Each col As RelationColumn In relation.RelationColumns
            n = n + 1
            If Not col.FkColumn Is Nothing Then
                sb.Append(DBInfoConstants.GetQuotedString(col.FkColumn.Name))
                If n < nCol Then
                    sb.Append(",")
                End If
            End If
        Next
        sb.AppendLine(")")
        sb.Append(vbTab)
        sb.Append("REFERENCES ")
        ' The referenced table is qualified with the quoted schema for this database type.
        sb.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        sb.Append(".")
        sb.Append(DBInfoConstants.GetQuotedString(relation.PkTable.Name))
        sb.Append("(")
        n = 0
        For Each col As RelationColumn In relation.RelationColumns
            n = n + 1
            If Not col.PkColumn Is Nothing Then
                sb.Append(DBInfoConstants.GetQuotedString(col.PkColumn.Name))
                If n < nCol Then
                    sb.Append(",")
                End If
            End If
        Next
        sb.AppendLine(")")
        Dim sDefaultAction As String
        ' ON DELETE and ON UPDATE share one action, RESTRICT for SqlCe and NO ACTION otherwise, so
        ' no change cascades.
        If dbAppType = DBAppType.SqlCe Then
            sDefaultAction = "RESTRICT"
        Else
            sDefaultAction = "NO ACTION"
        End If
        sb.Append(vbTab)
        sb.AppendLine("ON DELETE " & sDefaultAction)
        sb.Append(vbTab)
        sb.Append("ON UPDATE " & sDefaultAction)
        Return sb.ToString
    End Function
    Private Function SqlCheckNoCheckRelation(relation As Relation, dbAppType As DBAppType, Optional noCheck As Boolean = False) As String
        If relation Is Nothing Then Throw New ArgumentNullException("relation")
        ' The only caller already limits this to SQL Server, so the Nothing return is not reached
        ' through it.
        If dbAppType <> DBAppType.SqlServer Then
            Return Nothing
        End If
        Dim sb As New StringBuilder

        sb.Append(TableExtensions.SqlAlterTable(relation.FkTable, dbAppType, False))
        If SqlWithNoCheck(relation, noCheck) = True Then
            sb.Append(" NOCHECK CONSTRAINT ")
        Else
            sb.Append(" CHECK CONSTRAINT ")
        End If
        sb.Append(DBInfoConstants.GetQuotedString(relation.Name))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns True when the caller asks for noCheck or when the relation's DependencyDataAction is
    ''' Set. For example, noCheck False with Set gives WITH NOCHECK in the ADD statement and NOCHECK
    ''' CONSTRAINT in the follow-up statement.
    ''' </summary>
    Private Function SqlWithNoCheck(relation As Relation, noCheck As Boolean) As Boolean
        If relation Is Nothing Then Throw New ArgumentNullException("relation")
        If noCheck = True Then
            Return True
        End If
        If relation.DependencyDataAction = DependencyUpdateAction.Set Then
            Return True
        End If
        Return False
    End Function
End Module
