Imports System.Text
Imports System.Data.SqlClient
Imports Ixtelix.Data.Info

Friend Module Utilities
	''' <summary>
	''' Passes the type only, without size or scale; use the DataTypeInfo overload when those
	''' matter.
	''' </summary>
	Friend Function DbmGetSqlDataType(dataType As Entity.DBShema.DataType, dbAppType As DBAppType) As String
		Return Ixtelix.Data.Info.DataTypeConversion.GetSqlDataType(ConvertToAtDataType(dataType), dbAppType)
	End Function

	''' <summary>
	''' Size and Scale travel with the type into the conversion.
	''' </summary>
	Friend Function DbmGetSqlDataType(dtInfo As Entity.DBShema.DataTypeInfo, dbAppType As DBAppType) As String
		Return Ixtelix.Data.Info.DataTypeConversion.GetSqlDataType(
			New Ixtelix.Data.Info.AtDataTypeInfo(ConvertToAtDataType(dtInfo.DataType), dtInfo.Size, dtInfo.Scale), dbAppType)
	End Function

	''' <summary>
	''' Goes through AtDataType and maps back with ConvertToDataType.
	''' </summary>
	Friend Function DbmConvertSqlDataTypeToDataType(sqlDataType As String, maxLength As Integer, dbAppType As DBAppType) As Entity.DBShema.DataType
		Return ConvertToDataType(Ixtelix.Data.Info.DataTypeConversion.ConvertSqlDataTypeToDataType(sqlDataType, maxLength, dbAppType))
	End Function

	''' <summary>
	''' Konvertiert einen Datentyp nach <see cref="Ixtelix.Data.Info.AtDataType"/>.
	''' </summary>
	''' <param name="dataType">Ein zu konvertierender Typ.</param>
	''' <returns>Konvertierter Typ.</returns>
	''' <remarks>Zum Test eignet sich die Methode <see cref="ConvertToDataType"/>.</remarks>
	Friend Function ConvertToAtDataType(dataType As Entity.DBShema.DataType) As AtDataType
		' CType between enums maps by numeric value, not name, so DataType and AtDataType must
		' keep identical values; an unmatched value passes through unchecked.
		Return CType(dataType, AtDataType)
	End Function

	''' <summary>
	''' Konvertiert einen Datentyp nach <see cref="Entity.DBShema.DataType"/>.
	''' </summary>
	''' <param name="atDataType">Ein zu konvertierender Typ.</param>
	''' <returns>Konvertierter Typ.</returns>
	''' <remarks>Zum Test eignet sich die Methode <see cref="ConvertToAtDataType"/>.</remarks>
	Friend Function ConvertToDataType(atDataType As AtDataType) As Entity.DBShema.DataType
		Return CType(atDataType, Entity.DBShema.DataType)
	End Function

	''' <summary>
	''' Erstellt den Anfang eines ALTER TABLE Statements.
	''' </summary>
	''' <param name="constraint">Ein <see cref="Ixtelix.Data.Info.Constraint"/> mit den Informationen zur Tabelle.</param>
	''' <param name="dbAppType">Ein <see cref="DBAppType"/> Enum.</param>
	''' <returns>Ein ALTER TABLE Statement.</returns>
	''' <exception cref="System.ArgumentNullException">Wird geworfen, wenn <paramref name="constraint"/> null ist.</exception>
	Friend Function SqlAlterTable(constraint As Ixtelix.Data.Info.Constraint, dbAppType As DBAppType) As String
		If constraint Is Nothing Then
			Throw New ArgumentNullException(NameOf(constraint))
		End If

		Dim sqls As New System.Text.StringBuilder

		sqls.Append("ALTER TABLE ")
		sqls.Append(DBInfoConstants.GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
		sqls.Append(".")
		sqls.Append(DBInfoConstants.GetQuotedString(constraint.TableName))

		' No trailing space is added, so the caller must supply the separator before the
		' following clause.
		Return sqls.ToString
	End Function

	''' <summary>
	''' Fügt eine Extended Property hinzu mit der Prozedur sys.sp_addextendedproperty.
	''' </summary>
	''' <param name="propertyName">Der Name der Property.</param>
	''' <param name="value">Der Inhalt der Property.</param>
	''' <param name="schema">[Optional] Das Schema. Wenn dieser Angeben ist, muss auch <paramref name="tableName"/> angeben werden.</param>
	''' <param name="tableName">[Optional] Der Tabellenname. Wenn dieser Angeben ist, muss auch <paramref name="schema"/> angeben werden.</param>
	''' <param name="columnName">[Optional] Der Spaltename. Wenn dieser Angeben ist, müssen auch <paramref name="schema"/> und<paramref name="tableName"/> angeben werden.</param>
	''' <returns>SQLString</returns>
	''' <exception cref="http://msdn.microsoft.com/de-de/library/ms180047.aspx">Siehe MSDN Seite.</exception>
	Public Function SqlScrAddExtendedProperty(propertyName As String, value As String, schema As String, tableName As String, columnName As String) As String
		' Whitespace-only names are rejected too, though the exception type reports them as
		' null.
		If String.IsNullOrWhiteSpace(propertyName) Then
			Throw New ArgumentNullException("propertyName")
		End If

		Dim builder = New StringBuilder

		builder.AppendLine("EXEC sys.sp_addextendedproperty")
		builder.Append(vbTab)
		builder.Append("@name=N'")
		' Doubling quotes keeps the N'...' literal closed, e.g. O'Brien becomes O''Brien.
		builder.Append(propertyName.Replace("'", "''"))
		builder.AppendLine("',")

		builder.Append(vbTab)
		builder.Append("@value=N'")
		' value must not be Nothing, because Replace is called on it without a check.
		builder.Append(value.Replace("'", "''"))
		builder.Append("'")

		' Each level is added only when non-blank, in level0, level1, level2 order; the comma
		' goes before each added level, so the last argument never ends with one.
		If Not String.IsNullOrWhiteSpace(schema) Then
			builder.AppendLine(",")
			builder.Append(vbTab)
			builder.Append("@level0type=N'SCHEMA',@level0name=N'")
			builder.Append(schema.Replace("'", "''"))
			builder.Append("'")
		End If

		If Not String.IsNullOrWhiteSpace(tableName) Then
			builder.AppendLine(",")
			builder.Append(vbTab)
			builder.Append("@level1type=N'TABLE',@level1name=N'")
			builder.Append(tableName.Replace("'", "''"))
			builder.Append("'")
		End If

		If Not String.IsNullOrWhiteSpace(columnName) Then
			builder.AppendLine(",")
			builder.Append(vbTab)
			builder.Append("@level2type=N'COLUMN',@level2name=N'")
			builder.Append(columnName.Replace("'", "''"))
			builder.Append("'")
		End If

		Return builder.ToString
	End Function

	''' <summary>
	''' Gibt <c>TRUE</c> zurück, wenn <paramref name="sqlException"/> die <paramref name="number"/> enthält.
	''' </summary>
	''' <param name="sqlException">Eine <see cref="SqlException"/>.</param>
	''' <param name="number">Eine zu suchende Error-NUmmer.</param>
	''' <returns><c>TRUE</c> wenn es die Error-NUmmer gibt, oderst <c>FALSE</c>.</returns>
	''' <remarks>
	''' Somit wird gewehrleistet, dass bei der Abfrage nicht die Reihenfolge zu beachten ist, die SQL-Server intern generiert in 2008 OK mit 8 Fehlern. In 2000 oder 2005 mit einem Fehlermeldung funst die normale Abfrage mit ExCode und Errors(0).
	''' </remarks>
	Friend Function CheckSqlErrNumber(sqlException As SqlException, number As Integer) As Boolean
		If sqlException Is Nothing Then
			Throw New ArgumentNullException("sqlException")
		End If

		' Zero or negative numbers are rejected, so they can never be searched for.
		If number <= 0 Then
			Throw New ArgumentException("Die Nummer darf nicht 0 oder kleiner sein.")
		End If

		If sqlException.Errors Is Nothing OrElse sqlException.Errors.Count = 0 Then
			Return False
		Else
			' Every error in the collection is checked, so a match counts wherever it sits,
			' not only at Errors(0).
			For Each sqlError As SqlError In sqlException.Errors
				If sqlError.Number = number Then
					Return True
				End If
			Next

			Return False
		End If
	End Function

End Module
