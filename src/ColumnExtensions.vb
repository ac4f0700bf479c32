Option Explicit On
Option Infer Off
Option Strict On

Imports System.Text
Imports Ixtelix.Core.TypeExtensions
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Data.Info.AtDataTypeExtensions
Imports Ixtelix.Data.Info.DBInfoConstants
Imports Entity.DBShema
Imports Entity.DBShema.ColumnExtensions
Imports Entity.DBShema.DataTypeExtensions

''' <summary>Stellt Erweiterungsmethoden für column bereit.</summary>
Friend Module ColumnExtensions

    ''' <summary>Erweiterungsmethoden von Entity.DBShema.Column für Scripte im Format SQL Server.</summary>
    ''' <param name="column">Spalte.</param>
    ''' <returns>Script</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlScriptCol(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        Dim strBld As New StringBuilder()

        'Name und Typ
        strBld.Append(vbTab)
        ' Each definition is one tab-indented line: name, SQL type, NOT NULL or NULL, then an
        ' optional default, e.g. "<name> <type> NOT NULL CONSTRAINT [DF_<table>_<name>]
        ' DEFAULT(<value>)" on SQL Server.
        strBld.Append(GetQuotedString(column.Name))
        strBld.Append(" ")
        strBld.Append(Utilities.DbmGetSqlDataType(column.GetDataTypeInfo, dbAppType))
        strBld.Append(" ")

        'NULL / NOT NULL
        If column.AllowNull = False Then
            strBld.Append("NOT ")
        Else
            ' On Oracle a unique-key column is always emitted NOT NULL, even when AllowNull is
            ' True; on SQL Server the nullable flag is kept as it is.
            If dbAppType = DBAppType.Oracle AndAlso column.IsUniqueKey Then
                strBld.Append("NOT ")
            End If
        End If
        ' Appended in both branches, so the fragment always reads either "NOT NULL" or "NULL".
        strBld.Append("NULL")

        'Default
        Dim defValue As String = GetDefaultValueWhenRequired(column, dbAppType)
        ' A default is added only when one is required; on Oracle a getdate() default has
        ' already been mapped to "current_timestamp" here.
        If Not String.IsNullOrWhiteSpace(defValue) Then
            ' The returned fragment starts with a space, so no separator is appended before
            ' it.
            strBld.Append(SqlCreateDFConstraint(column, defValue, dbAppType))
        End If

        Return strBld.ToString()

    End Function

    ''' <summary>
    ''' Erzeugt die Sql-Syntax für eine Constraint-Konstruktion.
    ''' </summary>
    ''' <param name="column">Column.</param>
    ''' <param name="defaultValue">Defaultwert.</param>
    ''' <returns>CONSTRAINT ... DEFAULT ....</returns>
    ''' <remarks>Im Oracle gibt es keinen Namen für einen Standardwert.</remarks>
    Private Function SqlCreateDFConstraint(column As Column, defaultValue As String, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        Dim strBld As New StringBuilder()

        'Nur DBAppType.MSSql unterstützt DEFAULT-Restriktionen mit Namen.
        If dbAppType = DBAppType.MSSql Then
            ' SQL Server defaults get the fixed name DF_<table>_<column>, e.g. table Orders
            ' and column State give [DF_Orders_State]. SqlDropConstraint(Column) rebuilds the
            ' same name, so both places must change together.
            strBld.Append(" CONSTRAINT ")
            strBld.Append("["c)
            strBld.Append("DF_")
            ' column.Table must be set, or this line throws.
            strBld.Append(column.Table.Name)
            strBld.Append("_")
            strBld.Append(column.Name)
            strBld.Append("]"c)
        End If

        ' Oracle takes the value without parentheses (" DEFAULT current_timestamp"); SQL
        ' Server wraps it (" DEFAULT(getdate())").
        strBld.Append(" DEFAULT")
        If dbAppType = DBAppType.Oracle Then
            strBld.Append(" ")
            strBld.Append(defaultValue)
        Else
            strBld.Append("(")
            strBld.Append(defaultValue)
            strBld.Append(")")
        End If

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Erweiterungsmethoden von Entity.DBShema.Column für Scripte im Format SQL Server/Oracle.
    ''' </summary>
    ''' <param name="column">Spalte.</param>
    ''' <returns>Script</returns>
    ''' <remarks>Gilt für DbAppType.MSSql und DbAppType.Oracle.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlDropConstraint(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        Dim strBld As New StringBuilder()

        ' The drop is emitted only for columns that get a default in SqlScriptCol; otherwise
        ' an empty string is returned.
        If Not String.IsNullOrWhiteSpace(GetDefaultValueWhenRequired(column, dbAppType)) Then

            ' OBJECT_ID with type 'D' matches only a default constraint, so the script still
            ' runs when the constraint is absent. The name must match the one built in
            ' SqlCreateDFConstraint.
            strBld.Append("IF OBJECT_ID('")
            strBld.Append("DF_")
            strBld.Append(column.Table.Name)
            strBld.Append("_")
            strBld.Append(column.Name)
            ' AppendLine puts the ALTER TABLE on its own tab-indented line below the IF, which
            ' is the statement the IF guards.
            strBld.AppendLine("', 'D') IS NOT NULL")
            strBld.Append(vbTab)
            strBld.Append(TableExtensions.SqlAlterTable(column.Table, dbAppType, False))
            strBld.Append(" DROP CONSTRAINT ")
            strBld.Append("["c)
            strBld.Append("DF_")
            strBld.Append(column.Table.Name)
            strBld.Append("_")
            strBld.Append(column.Name)
            strBld.Append("]"c)
        End If

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Erweiterungsmethoden von Info.Constraint für Scripte im Format SQL Server/Oracle.
    ''' </summary>
    ''' <param name="constraint">Constraint.</param>
    ''' <returns>Script</returns>
    ''' <remarks>Gilt für DbAppType.MSSql und DbAppType.Oracle.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlDropConstraint(constraint As Constraint, dbAppType As DBAppType) As String

        If constraint Is Nothing Then Throw New ArgumentNullException(NameOf(constraint))

        Dim strBld As New StringBuilder()

        ' Constraints without a definition produce an empty string.
        If Not String.IsNullOrWhiteSpace(constraint.Definition) Then

            strBld.Append("IF OBJECT_ID('")
            strBld.Append(constraint.Name)
            ' The existence check uses type 'D', so the drop runs only when the name belongs
            ' to a default constraint.
            strBld.AppendLine("', 'D') IS NOT NULL")
            strBld.Append(vbTab)
            strBld.Append(Utilities.SqlAlterTable(constraint, dbAppType))
            strBld.Append(" DROP CONSTRAINT ")
            strBld.Append("["c)
            strBld.Append(constraint.Name)
            strBld.Append("]"c)

        End If

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Fügt eine Beschreibung für ein Column ein.
    ''' </summary>
    ''' <param name="column">Column.</param>
    ''' <param name="dbAppType">DB-Applikationstyp.</param>
    ''' <returns>sp_addextendedproperty oder NULL</returns>
    ''' <remarks>DBInfoConstants.SchemaDerError ergibt ggf. eine Fehlermeldung.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlAddMsDescription(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        ' Returns Nothing, not an empty string, when there is no description. No dbAppType
        ' check is made here, so the same sp_addextendedproperty call is built for every type.
        If String.IsNullOrWhiteSpace(column.Description) Then Return Nothing

        Return Utilities.SqlScrAddExtendedProperty("MS_Description", column.Description, DBInfoConstants.DBSchema(dbAppType),
                                                   column.Table.Name, column.Name)
    End Function

    ''' <summary>Fügt eine Beschreibung für ein Column ein.</summary>
    ''' <param name="column">Column.</param>
    ''' <param name="dbAppType">DB-Applikationstyp.</param>
    ''' <returns>COMMENT ON COLUMN oder NULL</returns>
    ''' <remarks>DBInfoConstants.SchemaDerError ergibt ggf. eine Fehlermeldung.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function SqlAddAnyDescription(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        ' Other types get Nothing; the extended-property form is built by SqlAddMsDescription.
        If dbAppType <> DBAppType.Oracle Then Return Nothing

        If String.IsNullOrWhiteSpace(column.Description) Then Return Nothing

        Dim strBld As New StringBuilder

        'SQL-Syntax: https://docs.oracle.com/cd/B19306_01/server.102/b14200/statements_4009.htm

        strBld.Append("COMMENT ")
        strBld.Append("ON COLUMN ")
        strBld.Append(GetQuotedString(DBInfoConstants.DBSchema(dbAppType)))
        strBld.Append(".")
        strBld.Append(GetQuotedString(column.Table.Name))
        strBld.Append(".")
        ' AppendLine puts the IS clause on the next line; no statement terminator is appended.
        strBld.AppendLine(GetQuotedString(column.Name))
        strBld.Append("IS ")
        ' Single quotes are doubled so the description stays one string literal, e.g. it's
        ' becomes it''s.
        strBld.Append(AddBrackets(column.Description.Replace("'", "''"), "'"c))

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Erzeugt ein Script zum Umbenennen einer Column.
    ''' </summary>
    ''' <param name="column">Die Spalte.</param>
    ''' <param name="oldName">Der alte Name.</param>
    ''' <param name="newName">Der neue Name.</param>
    ''' <returns>Script.</returns>
    Public Function SqlRename(column As Column, oldName As String, newName As String, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))
        ' Blank or whitespace-only names also raise ArgumentNullException.
        If String.IsNullOrWhiteSpace(oldName) Then Throw New ArgumentNullException(NameOf(oldName))
        If String.IsNullOrWhiteSpace(newName) Then Throw New ArgumentNullException(NameOf(newName))

        Dim strBld As New StringBuilder()

        ' sp_rename is emitted for every dbAppType; only the schema from DBSchema differs. The
        ' parts are not quoted, e.g. EXEC sp_rename '<schema>.<table>.<old>', '<new>',
        ' 'COLUMN'. The new name is passed bare because sp_rename takes only the column name
        ' there.
        strBld.Append("EXEC sp_rename '")
        strBld.Append(DBInfoConstants.DBSchema(dbAppType))
        strBld.Append(".")
        strBld.Append(column.Table.Name)
        strBld.Append(".")
        strBld.Append(oldName)
        strBld.Append("', '")
        strBld.Append(newName)
        strBld.Append("', 'COLUMN'")

        Return strBld.ToString()

    End Function

    ''' <summary>
    ''' Gibt den Standardwert zu einer Column zurück. Ist kein
    ''' Defaultwert nötig wird NULL zurückgegeben.
    ''' </summary>
    ''' <param name="column">Column.</param>
    ''' <param name="dbAppType">DB-Applikaionstyp.</param>
    ''' <returns>Defaultwert oder NULL.</returns>
    <CLSCompliant(False)>
    Friend Function GetDefaultValueWhenRequired(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException("entityMember")

        ' The call is fully qualified so it reaches the Entity.DBShema extension and not this
        ' same-named function, which would recurse.
        Dim defValue As String = Entity.DBShema.ColumnExtensions.GetDefaultValueWhenRequired(column)

        ' The comparison ignores case, so GETDATE() is mapped as well. Every other value,
        ' including Nothing, is returned unchanged.
        If dbAppType = DBAppType.Oracle AndAlso
                String.Equals(defValue, "getdate()", StringComparison.InvariantCultureIgnoreCase) Then
            Return "current_timestamp"
        Else
            Return defValue
        End If

    End Function

    ''' <summary>
    ''' Erzeugt einen Konvertierungs-Ausdruck (TRY_CONVERT), wenn der Datentyp von
    ''' zwei Spalten ungleich oder die Größe des Zieldatentyps kleiner der Quelle ist.
    ''' Der Ausdruck wrid während des laufenden Programmes nur für DBMappingStyle.EntityType
    ''' benötigt.
    ''' </summary>
    ''' <param name="destColumn">Zielspalte.</param>
    ''' <param name="srcColumn">Quellspalte.</param>
    ''' <param name="dbAppType">DB-Applikaionstyp.</param>
    ''' <returns>Spaltenname oder TRY_CONVERT().</returns>
    <CLSCompliant(False)>
    <Runtime.CompilerServices.Extension()>
    Friend Function AddConvertWhenNeeded(destColumn As Column, srcColumn As ShemaColumn, dbAppType As DBAppType) As String

        If destColumn Is Nothing Then Throw New ArgumentNullException(NameOf(destColumn))
        If srcColumn Is Nothing Then Throw New ArgumentNullException(NameOf(srcColumn))

        Dim destDtInfo As Entity.DBShema.DataTypeInfo = destColumn.GetDataTypeInfo()
        Dim srcAtDtInfo As AtDataTypeInfo = srcColumn.GetAtDataTypeInfo()

        ' The source type is mapped into the Entity DataType enum, with size and scale carried
        ' over, so both sides are compared in the same type system.
        Dim srcDtInfo As New Entity.DBShema.DataTypeInfo(Utilities.ConvertToDataType(srcAtDtInfo.DataType), srcAtDtInfo.Size, srcAtDtInfo.Scale)

        ' The ShemaColumn's ColumnName is the expression that gets converted.
        Return AddConvertWhenNeeded(destDtInfo, srcDtInfo, srcColumn.ColumnName, dbAppType)

    End Function

    ''' <summary>
    ''' Erzeugt einen Konvertierungs-Ausdruck (TRY_CONVERT), wenn der Datentyp von
    ''' zwei Spalten ungleich oder die Größe des Zieldatentyps kleiner der Quelle ist.
    ''' Der Ausdruck wird während des laufenden Programmes nur für DBMappingStyle.EntityType
    ''' benötigt.
    ''' </summary>
    ''' <param name="destColumn">Zielspalte.</param>
    ''' <param name="srcColumn">Quellspalte.</param>
    ''' <param name="dbAppType">DB-Applikaionstyp.</param>
    ''' <returns>Spaltenname oder TRY_CONVERT().</returns>
    <CLSCompliant(False)>
    <Runtime.CompilerServices.Extension()>
    Friend Function AddConvertWhenNeeded(destColumn As Column, srcColumn As Column, dbAppType As DBAppType) As String

        If destColumn Is Nothing Then Throw New ArgumentNullException(NameOf(destColumn))
        If srcColumn Is Nothing Then Throw New ArgumentNullException(NameOf(srcColumn))

        Dim destDtInfo As Entity.DBShema.DataTypeInfo = destColumn.GetDataTypeInfo()
        Dim srcDtInfo As Entity.DBShema.DataTypeInfo = srcColumn.GetDataTypeInfo()

        Return AddConvertWhenNeeded(destDtInfo, srcDtInfo, srcColumn.Name, dbAppType)

    End Function

    Private Function AddConvertWhenNeeded(dstDtInfo As Entity.DBShema.DataTypeInfo, srcDtInfo As Entity.DBShema.DataTypeInfo,
                                          colName As String, dbAppType As DBAppType) As String

        ' DataType.None is rejected on both sides, and a blank column name is rejected as
        ' well. This is why CreateTryConvertFunc never returns an empty string for calls from
        ' here.
        If dstDtInfo.DataType = DataType.None Then Throw New ArgumentException($"{DataType.None} ist nicht erlaubt", $"{NameOf(dstDtInfo)}.{NameOf(dstDtInfo.DataType)}")
        If srcDtInfo.DataType = DataType.None Then Throw New ArgumentException($"{DataType.None} ist nicht erlaubt", $"{NameOf(srcDtInfo)}.{NameOf(srcDtInfo.DataType)}")
        If String.IsNullOrWhiteSpace(colName) Then Throw New ArgumentException("Es muss ein Spaltenname angegeben werden", NameOf(colName))

        ' Matching types always yield the plain quoted column name, whatever the sizes.
        If dstDtInfo.DataType = srcDtInfo.DataType Then

            If dstDtInfo.Size = srcDtInfo.Size Then
                Return GetQuotedString(colName)
            Else
                If dstDtInfo.DataType = DataType.NVarChar Then

                    If dstDtInfo.Size > srcDtInfo.Size Then
                        Return GetQuotedString(colName)
                    Else
                        Return GetQuotedString(colName)
                    End If
                Else
                    Return GetQuotedString(colName)
                End If

            End If

        Else

            ' Each target type lists the source types it accepts. Any other pair returns the
            ' literal "NULL", so the new column receives no data from the old one. The Boolean
            ' selects TRY_CONVERT (True) or CONVERT (False); Oracle always gets CONVERT.
            Select Case dstDtInfo.DataType
                ' NText and Bit accept only Text as a source, and it is copied without
                ' conversion.
                Case DataType.NText
                    If srcDtInfo.DataType = DataType.Text Then
                        Return GetQuotedString(colName)
                    Else
                        Return "NULL"
                    End If
                Case DataType.Bit
                    If srcDtInfo.DataType = DataType.Text Then
                        Return GetQuotedString(colName)
                    Else
                        Return "NULL"
                    End If
                Case DataType.Date
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Text, DataType.VarChar, DataType.DateTimeOffset
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.DateTime
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.DateTime
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Text, DataType.VarChar, DataType.DateTimeOffset
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.Date
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.DateTimeOffset
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Date, DataType.DateTime
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.Text, DataType.VarChar, DataType.Time
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.VarChar
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Date, DataType.DateTime
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.Text, DataType.DateTimeOffset, DataType.Time
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.Time
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Date, DataType.DateTime
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.Text, DataType.VarChar, DataType.DateTimeOffset
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.Text
                    Select Case srcDtInfo.DataType
                        Case DataType.NVarChar, DataType.Date, DataType.DateTime
                            Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                        Case DataType.VarChar, DataType.DateTimeOffset, DataType.Time
                            Return CreateTryConvertFunc(dstDtInfo, colName, False, dbAppType)
                        Case Else
                            Return "NULL"
                    End Select
                Case DataType.UniqueIdentifier
                    If srcDtInfo.DataType = DataType.NVarChar Then
                        Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                    Else
                        Return "NULL"
                    End If
                ' A Decimal target never takes data from a column of a different type.
                Case DataType.Decimal
                    Return "NULL"
                ' NVarChar accepts every source type except Decimal, always through
                ' TRY_CONVERT.
                Case DataType.NVarChar
                    If srcDtInfo.DataType <> DataType.Decimal Then
                        Return CreateTryConvertFunc(dstDtInfo, colName, True, dbAppType)
                    Else
                        Return "NULL"
                    End If
            End Select

        End If

        ' Reached for target types that have no Case above.
        Return "NULL"

    End Function

    ''' <summary>
    ''' Erzeugt einen CONVERT()- oder TRY_CONVERT()-Funktionsaufruf.
    ''' </summary>
    ''' <param name="dtInfo">Der Ziel-Datentyp.</param>
    ''' <param name="colName">Der Name der Spalte oder der Ausdruck.</param>
    ''' <param name="tryConvert">TRUE = TRY_Convert, FALSE = CONVERT.</param>
    ''' <returns>Convertierungs-Ausdruck oder Leerstring.</returns>
    Private Function CreateTryConvertFunc(dtInfo As Entity.DBShema.DataTypeInfo, colName As String, tryConvert As Boolean,
                                          dbAppType As DBAppType) As String

        ' Returns an empty string, not "NULL", when the target type is None or the name is
        ' blank.
        If dtInfo.DataType = Entity.DBShema.DataType.None Then Return ""
        If String.IsNullOrWhiteSpace(colName) Then Return ""

        'Oracle verfügt bei der Klammernkonstruktion über kein
        'TRY_CONVERT. Dieses Verhalten muss mit der Anweisung
        'CASE WHEN <conditon1> THEN <expression1>
        '     WHEN <conditon2> THEN <expression2>...
        '     ELSE <final_expression>
        'END
        'bzw. 
        'DECODE (expression, condition1, expression1, 
        '        condition2, expression2,...
        '        final_expression)
        'emuliert werden. Hier muss dann aber der komplette Gleichheitsausdruck
        'für jede Konvertierungsmöglichkeit angelegt werden (CASE)
        'bzw. in gerader Folge die Bedingungen angegeben werden (DECODE). Beides
        'ist in diesem Zusammenhang nicht zwingend wegen TO_CHAR(num_expr, 'FM0')
        'bzw. Vergleich(Bedingung) als Testbedingung per TRUNC(). So hätte man mit
        'maximal zwei Bedingungen auszukommen. Bedingungen, die einen negativen Wert
        'enthalten, führen jedoch zu Fehlern.
        'Nach Diskussion mit der Projektleitung wird deshalb vorerst auf das 
        'TRY_CONVERT-Verhalten beim Konvertieren fehlerhafter Werte verzichtet.

        If dbAppType = DBAppType.Oracle Then tryConvert = False

        Dim strBld As New StringBuilder

        ' tryConvert was forced to False for Oracle above, so Oracle always gets
        ' CONVERT(<type>, <column>).
        If tryConvert Then
            strBld.Append("TRY_CONVERT")
        Else
            strBld.Append("CONVERT")
        End If

        strBld.Append("(")
        ' The type text comes from the same mapping used for column definitions, so the
        ' conversion target matches the declared new column.
        strBld.Append(Utilities.DbmGetSqlDataType(dtInfo, dbAppType))
        strBld.Append(", ")
        strBld.Append(GetQuotedString(colName))
        strBld.Append(")")

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Erzeugt einen ISNULL()-Funktionsaufruf, wenn für einen Column
    ''' n mit Oracle ein Default-Wert angegeben werden muss.
    ''' </summary>
    ''' <param name="column">Column.</param>
    ''' <param name="check_expression">Ausdruck, der auf NULL geprüft werden soll.</param>
    ''' <param name="dbAppType">Die Applikation, für die das Script erzeugt werden soll.</param>
    ''' <returns>ISNULL oder der unveränderte check_expression.</returns>
    <CLSCompliant(False)>
    <Runtime.CompilerServices.Extension()>
    Friend Function AddIsNullWhenNeeded(column As Column, check_expression As String, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        ' A blank expression falls back to the column's own name, as in the other overload.
        If String.IsNullOrWhiteSpace(check_expression) Then
            Return AddIsNullWhenNeeded(column, dbAppType)
        End If

        Dim defValue As String = GetDefaultValueWhenRequired(column, dbAppType)

        ' A column without a required default keeps the expression unchanged, NULLs included.
        If String.IsNullOrWhiteSpace(defValue) Then
            Return check_expression
        End If

        ' The literal "NULL" that AddConvertWhenNeeded returns for unconvertible pairs is
        ' replaced by the default itself, not wrapped as ISNULL(NULL, x). The comparison is
        ' exact and case-sensitive.
        If check_expression = "NULL" Then
            Return defValue
        End If

        ' For example, a default of 0 gives ISNULL(TRY_CONVERT(<type>, <col>), 0).
        Return CreateIsNullFunc(check_expression, defValue)

    End Function

    ''' <summary>
    ''' Erzeugt einen ISNULL()-Funktionsaufruf, wenn für einen Column
    ''' n mit Oracle ein Default-Wert angegeben werden muss.
    ''' </summary>
    ''' <param name="column">Column.</param>
    ''' <param name="dbAppType">Die Applikation, für die das Script erzeugt werden soll.</param>
    ''' <returns>ISNULL oder der Spaltenname.</returns>
    <CLSCompliant(False)>
    Friend Function AddIsNullWhenNeeded(column As Column, dbAppType As DBAppType) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

        Dim defValue As String = GetDefaultValueWhenRequired(column, dbAppType)

        ' Without a default, the result is just the quoted column name.
        If String.IsNullOrWhiteSpace(defValue) Then Return GetQuotedString(column.Name)

        Return CreateIsNullFunc(GetQuotedString(column.Name), defValue)

    End Function

    ''' <summary>
    ''' Erzeugt einen ISNULL()-Funktionsaufruf.
    ''' </summary>
    ''' <param name="check_expression">Ausdruck, der auf NULL geprüft werden soll.</param>
    ''' <param name="replacement_value">NULL-ersetzender Wert.</param>
    ''' <returns>ISNULL oder Leerstring.</returns>
    Private Function CreateIsNullFunc(check_expression As String, replacement_value As String) As String

        ' Either blank argument gives an empty string. Callers here check the default
        ' beforehand, so that case does not reach this function from them.
        If String.IsNullOrWhiteSpace(check_expression) Then Return ""
        If String.IsNullOrWhiteSpace(replacement_value) Then Return ""

        Dim strBld As New StringBuilder()

        ' ISNULL is emitted for every dbAppType; nothing here switches to another function for
        ' Oracle.
        strBld.Append("ISNULL")
        strBld.Append("(")
        strBld.Append(check_expression)
        strBld.Append(", ")
        strBld.Append(replacement_value)
        strBld.Append(")")

        Return strBld.ToString

    End Function

    ''' <summary>
    ''' Prüft, ob in einer Column ein GUID gespeichert wird. Mit SQL Server kann
    ''' Guid.Empty in NULL konvertiert werden. Ist die Spalte als NOT NULL definiert, wird
    ''' defRetString unverändert zurückgegeben. Die Ersetzung umschließt defRetString.
    ''' </summary>
    ''' <param name="column">Die Spalte.</param>
    ''' <param name="srcCol">Die Quellspalte.</param>
    ''' <param name="dbAppType">DB-Applikationstyp.</param>
    ''' <param name="defRetString">Der Default-Rückgabewert.</param>
    ''' <returns>CASE-Ausdruck oder defRetString.</returns>
    ''' <remarks>Es wird mit CASE WHEN als 'CREATE VIEW'-Bedingung gearbeitet, weil dieses
    ''' Klassenmodul nicht mit AtProvider zusammenarbeitet und hier die Realisierung
    ''' von IF ... ELSIF nicht ohne Weiteres machbar ist.</remarks>
    <CLSCompliant(False)>
    <Runtime.CompilerServices.Extension()>
    Friend Function CheckUniqueidentifier(column As Column, srcCol As ShemaColumn,
                                          dbAppType As DBAppType, defRetString As String) As String

        If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))
        If srcCol Is Nothing Then Throw New ArgumentNullException(NameOf(srcCol))

        ' Oracle output is never wrapped in the CASE.
        If dbAppType = DBAppType.Oracle Then
            Return defRetString
        End If

        ' Only a nullable UniqueIdentifier target can take NULL, so non-GUID and NOT NULL
        ' columns keep defRetString unchanged.
        If column.DataType <> Entity.DBShema.DataType.UniqueIdentifier OrElse column.AllowNull = False Then
            Return defRetString
        End If

        Dim strBld As New StringBuilder

        strBld.Append("CASE WHEN ")
        ' The test reads the source column, while defRetString is the ELSE branch: CASE WHEN
        ' <src> = '<Guid.Empty>' THEN NULL ELSE <defRetString> END.
        strBld.Append(GetQuotedString(srcCol.ColumnName))
        strBld.Append(" = '" & Guid.Empty.ToString & "' ")
        strBld.Append("THEN NULL ELSE ")
        strBld.Append(defRetString)
        strBld.Append(" END")

        Return strBld.ToString

    End Function

End Module
