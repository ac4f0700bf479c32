Namespace Global.Entity.DBShema

    ''' <summary>
    ''' Same members with the same values as Ixtelix.Data.Info.AtDataType: the two are cast by
    ''' value.
    ''' </summary>
    Public Enum DataType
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

    ''' <summary>
    ''' A type with its size (length, or precision for Decimal) and scale.
    ''' </summary>
    Public Class DataTypeInfo

        Public Sub New(dataType As DataType, size As Integer, scale As Integer)
            Me.DataType = dataType
            Me.Size = size
            Me.Scale = scale
        End Sub

        Public ReadOnly Property DataType As DataType
        Public ReadOnly Property Size As Integer
        Public ReadOnly Property Scale As Integer

    End Class

    Public Module DataTypeExtensions

        ''' <summary>
        ''' The .NET type that holds a value of the column type; Object for None.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function GetNetType(dataType As DataType) As Type
            Select Case dataType
                Case DataType.Bit
                    Return GetType(Boolean)
                Case DataType.Int
                    Return GetType(Integer)
                Case DataType.Decimal
                    Return GetType(Decimal)
                Case DataType.NVarChar, DataType.VarChar, DataType.NText, DataType.Text
                    Return GetType(String)
                Case DataType.Date, DataType.DateTime
                    Return GetType(DateTime)
                Case DataType.Time
                    Return GetType(TimeSpan)
                Case DataType.DateTimeOffset
                    Return GetType(DateTimeOffset)
                Case DataType.UniqueIdentifier
                    Return GetType(Guid)
                Case Else
                    Return GetType(Object)
            End Select
        End Function

    End Module

End Namespace
