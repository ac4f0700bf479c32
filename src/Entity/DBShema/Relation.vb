Namespace Global.Entity.DBShema

    ''' <summary>
    ''' A foreign key: the columns of FkTable that point at the key of PkTable.
    ''' </summary>
    Public Class Relation

        Public Sub New()
            ' Passing Me lets the collection stamp this relation onto every pair added.
            RelationColumns = New RelationColumns(Me)
        End Sub

        Public Property Name As String
        ''' <summary>
        ''' Table.GetRelations matches FkTable and PkTable by reference, so they must be the same
        ''' instances the model's Tables hold.
        ''' </summary>
        Public Property FkTable As Table
        Public Property PkTable As Table
        Public ReadOnly Property RelationColumns As RelationColumns
        ''' <summary>
        ''' Left unset, it is NoAction, the enum's zero member.
        ''' </summary>
        Public Property DependencyDataAction As Ixtelix.Core.DependencyUpdateAction

    End Class

    Public Class RelationColumn

        ''' <summary>
        ''' The foreign side comes first, and the pair cannot be changed after construction.
        ''' </summary>
        Public Sub New(fkColumn As Column, pkColumn As Column)
            Me.FkColumn = fkColumn
            Me.PkColumn = pkColumn
        End Sub

        Public ReadOnly Property FkColumn As Column
        Public ReadOnly Property PkColumn As Column

        ''' <summary>
        ''' The relation that holds the column pair; RelationColumns.Add sets it.
        ''' </summary>
        Public Property Relation As Relation

    End Class

    Public Class RelationColumns
        Inherits System.Collections.ObjectModel.Collection(Of RelationColumn)

        Private ReadOnly _relation As Relation

        Friend Sub New(relation As Relation)
            _relation = relation
        End Sub

        ''' <summary>
        ''' Add and Insert both pass through here, so Relation is set before the pair is stored.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As RelationColumn)
            item.Relation = _relation
            MyBase.InsertItem(index, item)
        End Sub

    End Class

    Public Class Relations
        Inherits System.Collections.ObjectModel.Collection(Of Relation)

        ''' <summary>
        ''' Adding here sets nothing on the relation; the collection only keeps the file, which
        ''' GetRelations hands on to its filtered copy.
        ''' </summary>
        Friend Sub New(dbDefinitionFile As DBDefinitionFile)
            Me.DBDefinitionFile = dbDefinitionFile
        End Sub

        Public ReadOnly Property DBDefinitionFile As DBDefinitionFile

    End Class

End Namespace
