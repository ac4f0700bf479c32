Namespace Global.Entity.DBShema

    ''' <summary>
    ''' A schema model: its tables and the relations between them.
    ''' </summary>
    Public Class DBDefinitionFile

        Public Sub New()
            Tables = New Tables(Me)
            Relations = New Relations(Me)
            LastVersionWithAllTables = New DBVersion(Me)
        End Sub

        Public ReadOnly Property Tables As Tables
        Public ReadOnly Property Relations As Relations

        ''' <summary>
        ''' The newest version of the model, which holds every table of the file.
        ''' </summary>
        Public ReadOnly Property LastVersionWithAllTables As DBVersion

        Public Function GetAllTableNames() As List(Of String)
            Return Tables.Select(Function(table) table.Name).ToList()
        End Function

    End Class

    Public Class DBVersion

        Private ReadOnly _dbDefinitionFile As DBDefinitionFile

        Friend Sub New(dbDefinitionFile As DBDefinitionFile)
            _dbDefinitionFile = dbDefinitionFile
        End Sub

        Public ReadOnly Property ActiveTables As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)
            Get
                Return _dbDefinitionFile.Tables.ToList().AsReadOnly()
            End Get
        End Property

    End Class

End Namespace
