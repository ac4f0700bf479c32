' Stand-in for the maker's framework library Ixtelix.Data.Core, which no package registry serves.
' Only the members that DBMigration.SqlScriptGenerator calls are here, written from those calls.

Namespace Ixtelix.Data.Core

    ''' <summary>
    ''' The ADO.NET provider behind a connection. Npgsql (PostgreSQL) stands in for SQL Server on
    ''' machines without one.
    ''' </summary>
    Public Enum ProviderName
        None
        SqlClient
        Npgsql
    End Enum

    Public Module ProviderNameExtensions

        Friend Function GetFactory(providerName As ProviderName) As System.Data.Common.DbProviderFactory
            Select Case providerName
                Case ProviderName.SqlClient
                    Return System.Data.SqlClient.SqlClientFactory.Instance
                Case ProviderName.Npgsql
                    Return Global.Npgsql.NpgsqlFactory.Instance
                Case Else
                    Throw New ArgumentException("Es muss ein Provider angegeben werden.", NameOf(providerName))
            End Select
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Function CreateDbDataAdapter(providerName As ProviderName) As System.Data.Common.DbDataAdapter
            Return GetFactory(providerName).CreateDataAdapter()
        End Function

    End Module

    Public Module SqlSringHelper

        ''' <summary>
        ''' The SQL literal of a value for a .NET type: numbers and Boolean bare (blank gives 0),
        ''' everything else quoted with ' doubled (blank gives '').
        ''' </summary>
        Public Function SqlGetValueString(value As String, netType As Type) As String
            If netType IsNot Nothing AndAlso (netType.IsNumericType() OrElse netType Is GetType(Boolean)) Then
                If String.IsNullOrWhiteSpace(value) Then Return "0"
                Return value.Trim()
            End If
            Return If(value, "").Replace("'", "''").AddBrackets("'"c)
        End Function

    End Module

End Namespace
