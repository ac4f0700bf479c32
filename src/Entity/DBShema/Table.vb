Namespace Global.Entity.DBShema

    Public Class Table

        Public Sub New(name As String)
            Me.Name = name
            Columns = New Columns(Me)
        End Sub

        Public Property Name As String
        Public Property Description As String

        ''' <summary>
        ''' The key is the column that Columns.Find(0) returns, not the columns flagged IsKey.
        ''' </summary>
        Public Property CompositeKey As Boolean
        Public ReadOnly Property Columns As Columns

        ''' <summary>
        ''' The file that holds the table; Tables.Add sets it.
        ''' </summary>
        Public Property DBDefinitionFile As DBDefinitionFile

        ''' <summary>
        ''' The columns that are not deleted, by Number.
        ''' </summary>
        Public ReadOnly Property ActiveColumns As System.Collections.ObjectModel.ReadOnlyCollection(Of Column)
            Get
                Return Columns.Where(Function(column) Not column.Deleted).OrderBy(Function(column) column.Number).ToList().AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' fkOnly True: the relations whose FkTable is this table; False: every relation that names
        ''' it as FkTable or PkTable.
        ''' </summary>
        Public Function GetRelations(fkOnly As Boolean) As Relations
            Dim result As New Relations(DBDefinitionFile)
            If DBDefinitionFile Is Nothing Then Return result
            For Each relation As Relation In DBDefinitionFile.Relations
                If relation.FkTable Is Me OrElse (Not fkOnly AndAlso relation.PkTable Is Me) Then result.Add(relation)
            Next
            Return result
        End Function

    End Class

    Public Class Tables
        Inherits System.Collections.ObjectModel.Collection(Of Table)

        Friend Sub New(dbDefinitionFile As DBDefinitionFile)
            Me.DBDefinitionFile = dbDefinitionFile
        End Sub

        Public ReadOnly Property DBDefinitionFile As DBDefinitionFile

        Protected Overrides Sub InsertItem(index As Integer, item As Table)
            item.DBDefinitionFile = DBDefinitionFile
            MyBase.InsertItem(index, item)
        End Sub

    End Class

End Namespace
