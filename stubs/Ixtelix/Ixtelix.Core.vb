' Stand-in for the maker's framework library Ixtelix.Core, which no package registry serves.
' Only the members that DBMigration.SqlScriptGenerator calls are here, written from those calls.

Namespace Ixtelix.Core

    ''' <summary>
    ''' What happens to dependent rows when the referenced row changes. NoAction is the default.
    ''' </summary>
    Public Enum DependencyUpdateAction
        NoAction
        Cascade
        [Set]
    End Enum

    Public Module TypeExtensions

        ''' <summary>
        ''' Encloses a text in brackets: AddBrackets("it''s", "'"c) gives 'it''s'. Without a
        ''' closing char the opening char closes the text too.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function AddBrackets(value As String, opening As Char, Optional closing As Char = ChrW(0)) As String
            If closing = ChrW(0) Then closing = opening
            Return opening & value & closing
        End Function

        ''' <summary>
        ''' True for DateTime only: the caller hands such a value to CDate.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function IsDateType(type As Type) As Boolean
            Return type Is GetType(DateTime)
        End Function

        ''' <summary>
        ''' True for the integral and floating types and Decimal.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function IsNumericType(type As Type) As Boolean
            If type Is Nothing OrElse type.IsEnum Then Return False
            Select Case Type.GetTypeCode(type)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Module

End Namespace
