Namespace Global.Entity.DBShema

    Public Class Column

        ''' <summary>
        ''' Stays the same across versions of the model, so a renamed column is found by it.
        ''' </summary>
        Public Property Id As Integer
        Public Property Number As Integer
        Public Property Name As String

        ''' <summary>
        ''' The table that holds the column; Columns.Add sets it.
        ''' </summary>
        Public Property Table As Table
        Public Property DataType As DataType
        Public Property Size As Integer
        Public Property Scale As Integer
        Public Property AllowNull As Boolean
        Public Property IsKey As Boolean
        Public Property IsUniqueKey As Boolean
        Public Property Deleted As Boolean

        ''' <summary>
        ''' A value, written as an SQL literal of the column's type.
        ''' </summary>
        Public Property DefaultValue As String

        ''' <summary>
        ''' An SQL expression such as getdate(), written as it is; it wins over DefaultValue.
        ''' </summary>
        Public Property DefaultValueExpression As String
        Public Property Description As String

    End Class

    Public Class Columns
        Inherits System.Collections.ObjectModel.Collection(Of Column)

        Private ReadOnly _table As Table

        Friend Sub New(table As Table)
            _table = table
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Column)
            item.Table = _table
            MyBase.InsertItem(index, item)
        End Sub

        ''' <summary>
        ''' The column with that Number, or Nothing.
        ''' </summary>
        Public Function Find(number As Integer) As Column
            Return Items.FirstOrDefault(Function(column) column.Number = number)
        End Function

        Public Function ItemById(id As Integer) As Column
            Return Items.FirstOrDefault(Function(column) column.Id = id)
        End Function

        Public Function Exists(name As String) As Boolean
            Return Items.Any(Function(column) String.Equals(column.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    Public Module ColumnExtensions

        <Runtime.CompilerServices.Extension()>
        Public Function GetDataTypeInfo(column As Column) As DataTypeInfo
            Return New DataTypeInfo(column.DataType, column.Size, column.Scale)
        End Function

        ''' <summary>
        ''' The DefaultValueExpression, else the DefaultValue as an SQL literal, else Nothing.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function GetDefaultValueWhenRequired(column As Column) As String
            If Not String.IsNullOrWhiteSpace(column.DefaultValueExpression) Then Return column.DefaultValueExpression
            If String.IsNullOrWhiteSpace(column.DefaultValue) Then Return Nothing
            Return Ixtelix.Data.Core.SqlSringHelper.SqlGetValueString(column.DefaultValue, column.DataType.GetNetType())
        End Function

    End Module

End Namespace
