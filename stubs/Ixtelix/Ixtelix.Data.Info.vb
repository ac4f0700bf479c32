' Stand-in for the maker's framework library Ixtelix.Data.Info, which no package registry serves.
' Only the members that DBMigration.SqlScriptGenerator calls are here, written from those calls.
' DatabaseInfo, the live-database part of this library, is in DatabaseInfo.vb.

Namespace Ixtelix.Data.Info

    ''' <summary>
    ''' The target database. MSSql and Microsoft name SqlServer, Firebird names Oracle.
    ''' </summary>
    Public Enum DBAppType
        SqlServer
        SqlCe
        Oracle
        MSSql = SqlServer
        Microsoft = SqlServer
        Firebird = Oracle
    End Enum

    Public NotInheritable Class DBInfoConstants

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Wraps a name in ANSI double quotes, which SQL Server and PostgreSQL both read.
        ''' </summary>
        Public Shared Function GetQuotedString(name As String) As String
            Return """" & name & """"
        End Function

        Public Shared Function DBSchema(dbAppType As DBAppType) As String
            Return "dbo"
        End Function

    End Class

    ''' <summary>
    ''' Same members with the same values as Entity.DBShema.DataType: the two are cast by value.
    ''' </summary>
    Public Enum AtDataType
        None
        Bit
        Int
        [Decimal]
        NVarChar
        VarChar
        NText
        Text
        [Date]
        Time
        DateTime
        DateTimeOffset
        UniqueIdentifier
    End Enum

    Public Class AtDataTypeInfo

        Public Sub New(dataType As AtDataType, size As Integer, scale As Integer)
            Me.DataType = dataType
            Me.Size = size
            Me.Scale = scale
        End Sub

        Public ReadOnly Property DataType As AtDataType
        Public ReadOnly Property Size As Integer
        Public ReadOnly Property Scale As Integer

    End Class

    Public NotInheritable Class DataTypeConversion

        Private Sub New()
        End Sub

        Public Shared Function GetSqlDataType(dataType As AtDataType, dbAppType As DBAppType) As String
            Return GetSqlDataType(New AtDataTypeInfo(dataType, 0, 0), dbAppType)
        End Function

        ''' <summary>
        ''' The SQL type of a column: nvarchar(n), or nvarchar(max) for a size of 0 or less,
        ''' decimal(p,s), int and so on. None gives Nothing.
        ''' </summary>
        Public Shared Function GetSqlDataType(dataTypeInfo As AtDataTypeInfo, dbAppType As DBAppType) As String
            Select Case dataTypeInfo.DataType
                Case AtDataType.None
                    Return Nothing
                Case AtDataType.NVarChar, AtDataType.VarChar
                    Return dataTypeInfo.DataType.ToString().ToLowerInvariant() &
                        If(dataTypeInfo.Size > 0, $"({dataTypeInfo.Size})", "(max)")
                Case AtDataType.Decimal
                    If dataTypeInfo.Size <= 0 Then Return "decimal"
                    Return $"decimal({dataTypeInfo.Size},{dataTypeInfo.Scale})"
                Case Else
                    ' bit, int, ntext, text, date, time, datetime, datetimeoffset, uniqueidentifier
                    Return dataTypeInfo.DataType.ToString().ToLowerInvariant()
            End Select
        End Function

        ''' <summary>
        ''' The way back from a type name that the database reports, SQL Server's and
        ''' PostgreSQL's INFORMATION_SCHEMA names alike. An unknown name gives None.
        ''' </summary>
        Public Shared Function ConvertSqlDataTypeToDataType(sqlDataType As String, maxLength As Integer, dbAppType As DBAppType) As AtDataType
            Select Case If(sqlDataType, "").Trim().ToLowerInvariant()
                Case "bit", "boolean"
                    Return AtDataType.Bit
                Case "int", "integer", "smallint", "tinyint", "bigint"
                    Return AtDataType.Int
                Case "decimal", "numeric", "money"
                    Return AtDataType.Decimal
                Case "nvarchar", "nchar", "character varying", "character"
                    Return AtDataType.NVarChar
                Case "varchar", "char"
                    Return AtDataType.VarChar
                Case "ntext"
                    Return AtDataType.NText
                Case "text"
                    Return AtDataType.Text
                Case "date"
                    Return AtDataType.Date
                Case "time", "time without time zone"
                    Return AtDataType.Time
                Case "datetime", "datetime2", "smalldatetime", "timestamp", "timestamp without time zone"
                    Return AtDataType.DateTime
                Case "datetimeoffset", "timestamp with time zone"
                    Return AtDataType.DateTimeOffset
                Case "uniqueidentifier", "uuid"
                    Return AtDataType.UniqueIdentifier
                Case Else
                    Return AtDataType.None
            End Select
        End Function

    End Class

    ''' <summary>
    ''' A constraint of a live table; Definition holds what it enforces, for a default its value.
    ''' </summary>
    Public Class Constraint

        Public Sub New(name As String, tableName As String, definition As String)
            Me.Name = name
            Me.TableName = tableName
            Me.Definition = definition
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property Definition As String

    End Class

    Public Class ForeignKey
        Inherits Constraint

        Public Sub New(name As String, tableName As String)
            MyBase.New(name, tableName, Nothing)
        End Sub

    End Class

    ''' <summary>
    ''' A column of a live table, as the database reports it.
    ''' </summary>
    Public Class ShemaColumn

        Private ReadOnly _dataTypeInfo As AtDataTypeInfo

        Public Sub New(columnName As String, dataTypeInfo As AtDataTypeInfo)
            Me.ColumnName = columnName
            _dataTypeInfo = dataTypeInfo
        End Sub

        Public ReadOnly Property ColumnName As String

        Public Function GetAtDataTypeInfo() As AtDataTypeInfo
            Return _dataTypeInfo
        End Function

    End Class

End Namespace
