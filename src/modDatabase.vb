''' <summary>
''' Reads SQL Server schema metadata (tables, columns, primary keys, nonclustered indexes, foreign
''' keys) from catalog views and INFORMATION_SCHEMA. Every query runs on the caller's connection and
''' transaction with a 15-second timeout, and the module keeps no state between calls.
''' GetListOfTables gives bare table names that the per-table functions take as input.
''' GetTableIndexes returns IndexDesc values whose ids GetTableIndexColumns needs, so it must be
''' called first. GetColumnTypeParams maps a type name to the length, precision or scale arguments
''' it takes, and the two escape helpers prepare names for bracketed identifiers or quoted literals.
''' </summary>
Friend Module modDatabase
	''' <summary>
	''' Timeout in seconds, set on every SqlCommand in this module.
	''' </summary>
	Private Const BUILD_COMMAND_TIMEOUT As Integer = 15

	''' <summary>
	''' One nonclustered index as read by GetTableIndexes; TableID and IndexID hold sys.indexes
	''' object_id and index_id, the pair GetTableIndexColumns filters on.
	''' </summary>
	Friend Structure IndexDesc
		Dim TableID As Integer
		Dim IndexID As Integer
		Dim Name As String
		Dim IsUnique As Boolean
	End Structure

	''' <summary>
	''' Which parenthesised arguments a type name takes: nvarchar is Size as in nvarchar(50),
	''' decimal is PrecisionScale as in decimal(10,2), datetime2 is Scale as in datetime2(7).
	''' </summary>
	Friend Enum TypeParams
		None
		Size
		Precision
		Scale
		PrecisionScale
	End Enum

	''' <summary>
	''' Doubles each closing bracket so the name can sit inside [ ] delimiters: a]b becomes a]]b,
	''' written as [a]]b]; opening brackets need no escape there.
	''' </summary>
	Friend Function EscapeTableName(ByVal strTableName As String) As String
		Return strTableName.Replace("]", "]]")
	End Function

	''' <summary>
	''' Doubles single quotes so the name can go inside a '...' literal, e.g. a'b becomes a''b.
	''' </summary>
	Friend Function EscapeTableNameForQuotedString(ByVal strTableName As String) As String
		Return strTableName.Replace("'", "''")
	End Function

	''' <summary>
	''' The connection must already be open, since ExecuteReader throws on a closed one; no user
	''' tables gives an empty list.
	''' </summary>
	Friend Function GetListOfTables(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Generic.List(Of String)
		Dim lstTables As New Generic.List(Of String)

		' Only user tables (xtype 'U') are listed, by bare name without schema, each name once
		' however many schemas hold it, sorted by name.
		Dim strSql As String = "SELECT DISTINCT [name] FROM [sysobjects] WHERE [xtype]='U' ORDER BY [name]"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					While sdrReader.Read()
						lstTables.Add(CType(sdrReader(0), String))
					End While
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return lstTables
	End Function

	''' <summary>
	''' One row per column with name, precision, scale, size (CHARACTER_MAXIMUM_LENGTH, null for
	''' non-character types), nullability, identity flag, datatype, default text and default
	''' constraint name. OBJECT_ID picks the object, but INFORMATION_SCHEMA rows are matched on
	''' TABLE_NAME equal to the passed string, so rows come back only for a bare table name. An
	''' unknown table gives a DataTable with columns but no rows.
	''' </summary>
	Friend Function GetTableColumns(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As DataTable
		Dim strSql As String = _
		"SELECT c.[name], c.[precision], c.[scale], isc.[CHARACTER_MAXIMUM_LENGTH] AS size, c.[is_nullable], c.[is_identity], isc.[DATA_TYPE] AS datatype, isc.[COLUMN_DEFAULT] AS [default], dc.[name] AS [default_constraint]
FROM sys.columns c
INNER JOIN INFORMATION_SCHEMA.COLUMNS isc ON isc.[TABLE_NAME] = @TableName AND isc.[TABLE_SCHEMA] = OBJECT_SCHEMA_NAME(c.[object_id]) AND isc.[COLUMN_NAME] = c.[name]
LEFT JOIN sys.indexes i ON i.[object_id] = c.[object_id] AND i.[index_id] = c.[column_id]
LEFT JOIN sys.default_constraints dc ON dc.[object_id] = c.[default_object_id]
WHERE c.[object_id] = OBJECT_ID(@TableName);"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using sdaAdapter As New SqlClient.SqlDataAdapter(scmCommand)
				Dim dtbResult As New DataTable()

				' Fill builds the DataTable's columns from the result set even when it returns no
				' rows.
				sdaAdapter.Fill(dtbResult)

				Return dtbResult
			End Using
		End Using
	End Function

	''' <summary>
	''' Returns an empty list when the table has no primary key or is not in dbo. For a key on (A,
	''' B) the result is A then B. The join on name, table and schema keeps the columns of this one
	''' constraint.
	''' </summary>
	Friend Function GetTablePrimaryKeyColumns(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As Generic.List(Of String)
		Dim lstColumns As New Generic.List(Of String)

		' Only primary keys in the dbo schema are read, in the key's column order.
		Dim strSql As String = _
		"SELECT kcu.[COLUMN_NAME]
FROM information_schema.table_constraints tc
INNER JOIN information_schema.key_column_usage kcu ON kcu.[CONSTRAINT_NAME] = tc.[CONSTRAINT_NAME] AND kcu.[TABLE_NAME] = tc.[TABLE_NAME] AND kcu.[TABLE_SCHEMA] = tc.[TABLE_SCHEMA]
WHERE tc.[CONSTRAINT_TYPE] = 'PRIMARY KEY' AND tc.[TABLE_SCHEMA] = 'dbo' AND tc.[TABLE_NAME] = @TableName
ORDER BY kcu.[ORDINAL_POSITION];"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					While sdrReader.Read()
						lstColumns.Add(CStr(sdrReader(0)))
					End While
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return lstColumns
	End Function

	''' <summary>
	''' Returns Nothing when no dbo primary key exists; a table holds at most one primary key, so
	''' reading the first row is enough.
	''' </summary>
	Friend Function GetTablePrimaryKeyConstraint(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As String
		Dim strResult As String = Nothing

		Dim strSql As String = _
		"SELECT [CONSTRAINT_NAME]
FROM information_schema.table_constraints
WHERE [CONSTRAINT_TYPE] = 'PRIMARY KEY' AND [TABLE_SCHEMA] = 'dbo' AND [TABLE_NAME] = @TableName;"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					If sdrReader.Read() Then
						strResult = CStr(sdrReader(0))
					End If
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return strResult
	End Function

	''' <summary>
	''' Returns an empty list when the table is unknown or has no qualifying index.
	''' </summary>
	Friend Function GetTableIndexes(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As Generic.List(Of IndexDesc)
		Dim lstIndexes As New Generic.List(Of IndexDesc)

		' Only nonclustered indexes (type 2) that are not the primary key are listed, so heaps
		' and clustered indexes are excluded. The table is the one OBJECT_ID finds for the name,
		' as in GetTableColumns.
		Dim strSql As String = _
		"SELECT t.[object_id], i.[index_id], i.[name], i.is_unique
FROM sys.objects t
INNER JOIN sys.indexes i ON i.[object_id] = t.[object_id]
WHERE t.[is_ms_shipped] <> 1
AND i.[index_id] > 0
AND i.[is_primary_key] = 0
AND t.[type] = 'U'
AND i.[type] = 2
AND t.[object_id] = OBJECT_ID(@TableName)
ORDER BY i.[index_id]"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					While sdrReader.Read()
						' All four fields are set on each pass, so no value carries over from the
						' previous row; Add stores a copy because IndexDesc is a structure.
						Dim idDesc As IndexDesc
						idDesc.TableID = CInt(sdrReader(0))
						idDesc.IndexID = CInt(sdrReader(1))
						idDesc.Name = CStr(sdrReader(2))
						idDesc.IsUnique = CBool(sdrReader(3))
						lstIndexes.Add(idDesc)
					End While
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return lstIndexes
	End Function

	Friend Function GetTableIndexColumns(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, idDesc As IndexDesc) As Generic.List(Of String)
		Dim lstColumns As New Generic.List(Of String)

		' Rows follow key_ordinal, which keeps the key column order of the index; included
		' columns are not key columns and are left out.
		Dim strSql As String = _
		"SELECT c.[name]
FROM sys.columns c
INNER JOIN sys.index_columns ic ON ic.[column_id] = c.[column_id]
WHERE c.[object_id] = @TableID
AND ic.[object_id] = @TableID
AND ic.[index_id] = @IndexID
AND ic.[is_included_column] = 0
ORDER BY ic.[key_ordinal]"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.Add("@TableID", SqlDbType.Int).Value = idDesc.TableID
			scmCommand.Parameters.Add("@IndexID", SqlDbType.Int).Value = idDesc.IndexID

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					While sdrReader.Read()
						lstColumns.Add(CStr(sdrReader(0)))
					End While
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return lstColumns
	End Function

	''' <summary>
	''' Rows come one per key column, ordered by object_id, so all rows of one key are adjacent; a
	''' change of object_id closes the key being built and starts another. Rows (k1,a),(k1,b),(k2,c)
	''' give two keys, the first with references a and b, the second with c. Disabled keys are
	''' skipped.
	''' </summary>
	Friend Function GetTableForeignKeys(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As Generic.List(Of ForeignKey)
		Dim lstKeys As New Generic.List(Of ForeignKey)

		Dim strSql As String

		Dim intPreviousObjectID As Integer = -1
		' Stays Nothing until the first row starts a key, which is how the loop knows there is no
		' earlier key to add.
		Dim fkCurrentKey As ForeignKey = Nothing

		strSql = _
		"SELECT fk.[object_id], fk.[name], OBJECT_NAME(fk.[referenced_object_id]), fk.[delete_referential_action], fk.[update_referential_action],
COL_NAME(fkc.[parent_object_id], fkc.[parent_column_id]), COL_NAME(fkc.[referenced_object_id], fkc.[referenced_column_id])
FROM [sys].[foreign_keys] fk
LEFT JOIN [sys].[foreign_key_columns] fkc ON fkc.[constraint_object_id] = fk.[object_id]
WHERE fk.[type] = 'F'
AND fk.[is_disabled] = 0
AND fk.[parent_object_id] = OBJECT_ID(@Table)
ORDER BY fk.[object_id]"

		Using scmCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scmCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
			scmCommand.Parameters.Add("@Table", SqlDbType.VarChar).Value = strTableName

			Using sdrReader As SqlClient.SqlDataReader = scmCommand.ExecuteReader()
				Try
					While sdrReader.Read()
						If sdrReader(0) <> intPreviousObjectID Then
							intPreviousObjectID = CInt(sdrReader(0))

							If fkCurrentKey IsNot Nothing Then
								lstKeys.Add(fkCurrentKey)
							End If

							fkCurrentKey = New ForeignKey()
							fkCurrentKey.Name = CStr(sdrReader(1))
							fkCurrentKey.ReferencedTableName = CStr(sdrReader(2))
							' The numeric action codes from sys.foreign_keys become CascadeAction
							' values by direct cast.
							fkCurrentKey.DeleteAction = CType(sdrReader(3), CascadeAction)
							fkCurrentKey.UpdateAction = CType(sdrReader(4), CascadeAction)
						End If
						' Each row adds one pair of referencing column and referenced column to
						' the current key, keeping its column pairs together.
						fkCurrentKey.References.Add(New ForeignKeyReference(CStr(sdrReader(5)), CStr(sdrReader(6))))
					End While

					' The last key has no following row to close it, so it is added here; with no
					' rows fkCurrentKey is still Nothing and the list stays empty.
					If fkCurrentKey IsNot Nothing Then
						lstKeys.Add(fkCurrentKey)
					End If
				Finally
					sdrReader.Close()
				End Try
			End Using
		End Using

		Return lstKeys
	End Function

	''' <summary>
	''' Matching is on the lower-cased name, so DECIMAL and decimal both give PrecisionScale.
	''' </summary>
	Friend Function GetColumnTypeParams(ByVal strDataType As String) As TypeParams
		Dim strType As String = strDataType.ToLower()

		Select Case strType
			Case "bigint"
				Return TypeParams.None

			Case "binary"
				Return TypeParams.Size

			Case "bit"
				Return TypeParams.None

			Case "char"
				Return TypeParams.Size

			Case "date"
				Return TypeParams.None

			Case "datetime"
				Return TypeParams.None

			Case "datetime2"
				Return TypeParams.Scale

			Case "datetimeoffset"
				Return TypeParams.Scale

			Case "decimal"
				Return TypeParams.PrecisionScale

			Case "float"
				Return TypeParams.None

			Case "geography"
				Return TypeParams.None

			Case "geometry"
				Return TypeParams.None

			Case "hierarchyid"
				Return TypeParams.None

			Case "image"
				Return TypeParams.None

			Case "int"
				Return TypeParams.None

			Case "money"
				Return TypeParams.None

			Case "nchar"
				Return TypeParams.Size

			Case "ntext"
				Return TypeParams.None

			Case "numeric"
				Return TypeParams.PrecisionScale

			Case "nvarchar"
				Return TypeParams.Size

			Case "real"
				Return TypeParams.None

			Case "smalldatetime"
				Return TypeParams.None

			Case "smallint"
				Return TypeParams.None

			Case "smallmoney"
				Return TypeParams.None

			Case "sql_variant"
				Return TypeParams.None

			Case "text"
				Return TypeParams.None

			Case "time"
				Return TypeParams.Scale

			Case "timestamp"
				Return TypeParams.None

			Case "tinyint"
				Return TypeParams.None

			Case "uniqueidentifier"
				Return TypeParams.None

			Case "varbinary"
				Return TypeParams.Size

			Case "varchar"
				Return TypeParams.Size

			Case "xml"
				Return TypeParams.None

			' Any unlisted name, an empty one included, gives None, the same as the listed types
			' that take no arguments.
			Case Else
				Return TypeParams.None
		End Select
	End Function
End Module
