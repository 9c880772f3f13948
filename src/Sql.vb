''' <summary>
''' Turns Table, Column, Index and ForeignKey schema objects into SQL Server T-SQL statement
''' strings; nothing is executed here, so callers run or collect the returned text. Every generator
''' is a standalone Shared function. Table names are bracketed after passing through
''' modDatabase.EscapeTableName; outside the data copy, column, index and constraint names are
''' bracketed unchanged. The add-column, alter-column and create-table generators share one
''' type-parameter rule: two values give "(p1,p2)", one gives "(p1)", and -1 gives "(MAX)". Each
''' statement ends with a semicolon.
''' </summary>
Public MustInherit Class Sql

    ''' <summary>
    ''' Together with MustInherit, this private constructor stops any instance from being created,
    ''' so the members can only be reached through the class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds one INSERT ... SELECT that copies rows between tables, matching columns by FieldName.
    ''' The override names, when not Nothing, replace the table names, so one definition can be
    ''' copied from or into a differently named table.
    ''' </summary>
    Public Shared Function GenerateTableDataCopy(
                ByVal tSource As Table,
                ByVal tDest As Table,
                ByVal blnUseTableLock As Boolean,
                Optional ByVal strSourceTableOverride As String = Nothing,
                Optional ByVal strDestTableOverride As String = Nothing) As String

        Dim dictSourceColumns As New Dictionary(Of String, Column)
        Dim dictDestColumns As New Dictionary(Of String, Column)
        Dim lstSourceColumns As New List(Of String)
        Dim lstDestColumns As New List(Of String)
        ' Dictionary.Add throws on a repeated key, so field names within each table must be
        ' distinct. Lookups use the default case-sensitive comparer, so "Id" and "ID" do not
        ' match.
        For Each cSource As Column In tSource.Columns
            dictSourceColumns.Add(cSource.FieldName, cSource)
        Next
        For Each cDest As Column In tDest.Columns
            dictDestColumns.Add(cDest.FieldName, cDest)
        Next
        ' Walking destination columns in order keeps both lists aligned position by position. For
        ' example, destination (Id, Name, Flag) and source (Id, Name), with Flag nullable and no
        ' default, give INSERT INTO [T] ([Id], [Name], [Flag]) SELECT [Id], [Name], NULL FROM [S];
        For Each cDest As Column In tDest.Columns
            If dictSourceColumns.ContainsKey(cDest.FieldName) Then
                lstSourceColumns.Add("[" & modDatabase.EscapeTableName(cDest.FieldName) & "]")
                lstDestColumns.Add("[" & modDatabase.EscapeTableName(cDest.FieldName) & "]")
            Else
                ' A missing source column that has a default is left out of both lists, so SQL
                ' Server fills it in. A nullable one without a default gets an explicit NULL, and
                ' any other case throws.
                If String.IsNullOrEmpty(cDest.DefaultValue) Then
                    If cDest.IsNullable Then
                        lstSourceColumns.Add("NULL")
                        lstDestColumns.Add("[" & modDatabase.EscapeTableName(cDest.FieldName) & "]")
                    Else
                        Throw New Exception("Failed to generate database table copy: Destination column " & cDest.FieldName & " has no source, is not nullable and has no default value.")
                    End If
                End If
            End If
        Next
        ' If(override, name) falls back only when the override is Nothing; an empty string would
        ' still be used as the table name.
        Dim strSql As String = "INSERT INTO [" & modDatabase.EscapeTableName(If(strDestTableOverride, tDest.TableName)) & "] (" & String.Join(", ", lstDestColumns) & ")" & vbNewLine
        strSql &= "SELECT " & String.Join(", ", lstSourceColumns) & " FROM [" & modDatabase.EscapeTableName(If(strSourceTableOverride, tSource.TableName)) & "]"
        If blnUseTableLock Then
            ' The hint follows the FROM table, so it locks the source table for the read.
            strSql &= vbNewLine & "WITH (HOLDLOCK TABLOCKX)"
        End If
        strSql &= ";"
        Return strSql
    End Function


    Public Shared Function GenerateAddColumn(tTable As Table, cColumn As Column)
        Dim strSql As String = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD " &
                    "[" & cColumn.FieldName & "] " &
                    "[" & cColumn.FieldType.ToUpper & "]"
        ' With both parameters, a decimal(18,2) column gives "[DECIMAL](18,2)". With only Param1,
        ' an nvarchar of -1 gives "[NVARCHAR](MAX)" and 50 gives "(50)". Param2 on its own adds
        ' nothing.
        If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
            strSql &= "(" & cColumn.FieldTypeParam1.Value & "," & cColumn.FieldTypeParam2.Value & ")"
        ElseIf cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue = False Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                strSql &= "(MAX)"
            Else
                strSql &= "(" & cColumn.FieldTypeParam1.Value & ")"
            End If
        End If
        If cColumn.IsNullable Then
            strSql &= " NULL"
        Else
            ' A non-nullable column is declared NOT NULL only when a default or identity can
            ' supply values for existing rows. Otherwise it is added as NULL, because adding a NOT
            ' NULL column with no value fails on a populated table.
            If cColumn.DefaultValue IsNot Nothing OrElse cColumn.IsIdentity Then
                strSql &= " NOT NULL"
            Else
                strSql &= " NULL"
            End If
        End If
        ' DefaultValue is inserted as raw SQL text, such as "0" or "'abc'", in the form
        ' BuildColumn stores after stripping the outer brackets.
        If cColumn.DefaultValue IsNot Nothing Then
            strSql &= " DEFAULT (" & cColumn.DefaultValue & ")"
        End If
        If cColumn.IsIdentity Then
            strSql &= " IDENTITY(1,1)"
        End If
        strSql &= ";"
        Return strSql
    End Function

    ''' <summary>
    ''' Unlike the add form, this emits no DEFAULT clause; defaults are changed through the separate
    ''' default constraint generators.
    ''' </summary>
    Public Shared Function GenerateAlterColumn(tTable As Table, cColumn As Column) As String
        Dim strSql As String = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ALTER COLUMN " &
                    "[" & cColumn.FieldName & "] " &
                    "[" & cColumn.FieldType.ToUpper & "]"
        If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
            strSql &= "(" & cColumn.FieldTypeParam1.Value & "," & cColumn.FieldTypeParam2.Value & ")"
        ElseIf cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue = False Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                strSql &= "(MAX)"
            Else
                strSql &= "(" & cColumn.FieldTypeParam1.Value & ")"
            End If
        End If
        ' An identity column is always declared NOT NULL here, whatever IsNullable says.
        If cColumn.IsNullable AndAlso cColumn.IsIdentity = False Then
            strSql &= " NULL"
        Else
            strSql &= " NOT NULL"
        End If
        If cColumn.IsIdentity Then
            strSql &= " IDENTITY(1,1)"
        End If
        strSql &= ";"
        Return strSql
    End Function

    Public Shared Function GenerateDropColumn(tTable As Table, cColumn As Column) As String
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP COLUMN [" & cColumn.FieldName & "];"
    End Function

    ''' <summary>
    ''' Every column is indexed ascending and the index is placed on the PRIMARY filegroup. The
    ''' unique form gives no clustering keyword, so SQL Server creates it nonclustered.
    ''' </summary>
    Public Shared Function GenerateAddIndex(tTable As Table, iIndex As Index) As String
        Dim strSql As String
        Dim lstColumns As New List(Of String)
        For Each strColumn As String In iIndex.Columns
            lstColumns.Add("[" & strColumn & "] ASC")
        Next
        If iIndex.IsUnique Then
            strSql = "CREATE UNIQUE INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "] (" & String.Join(", ", lstColumns.ToArray) & ") ON [PRIMARY];"
        Else
            strSql = "CREATE NONCLUSTERED INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "] (" & String.Join(", ", lstColumns.ToArray) & ") ON [PRIMARY];"
        End If
        Return strSql
    End Function

    Public Shared Function GenerateDropIndex(tTable As Table, iIndex As Index) As String
        Return "DROP INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "];"
    End Function

    ''' <summary>
    ''' Emits a single CREATE TABLE statement. Passing blnIncludePrimaryKeys as False lets the key
    ''' be added later through GenerateAddPrimaryKeyConstraint.
    ''' </summary>
    Public Shared Function GenerateAddTable(
                ByVal tTable As Table,
                Optional ByVal blnIncludePrimaryKeys As Boolean = True,
                Optional ByVal strTableNameOverride As String = Nothing) As String

        Dim strSql As String
        Dim lstColumns As New List(Of String)
        For Each cColumn As Column In tTable.Columns
            ' strSql serves as the buffer for each column definition before holding the final
            ' statement.
            strSql = "[" + cColumn.FieldName + "] [" + cColumn.FieldType.ToUpper + "]"
            If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
                strSql &= "(" & cColumn.FieldTypeParam1.Value & "," & cColumn.FieldTypeParam2.Value & ")"
            ElseIf cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue = False Then
                If cColumn.FieldTypeParam1.Value = -1 Then
                    strSql &= "(MAX)"
                Else
                    strSql &= "(" & cColumn.FieldTypeParam1.Value & ")"
                End If
            End If
            ' Same nullability rule as the alter form. Unlike adding a column, NOT NULL without a
            ' default is allowed here because the new table has no rows.
            If cColumn.IsNullable AndAlso cColumn.IsIdentity = False Then
                strSql &= " NULL"
            Else
                strSql &= " NOT NULL"
            End If
            If cColumn.DefaultValue IsNot Nothing Then
                strSql &= " DEFAULT (" & cColumn.DefaultValue & ")"
            End If
            If cColumn.IsIdentity Then
                strSql &= " IDENTITY(1,1)"
            End If
            lstColumns.Add(strSql)
        Next
        If blnIncludePrimaryKeys Then
            'Include primary key definition in table definition
            Dim lstPrimaryKeys As New List(Of String)
            For Each strColumn As String In tTable.PrimaryKeys
                lstPrimaryKeys.Add("[" & strColumn & "] ASC")
            Next
            ' An empty PrimaryKeys list produces no key clause at all.
            If lstPrimaryKeys.Count > 0 Then
                lstColumns.Add("PRIMARY KEY CLUSTERED (" & String.Join(", ", lstPrimaryKeys.ToArray) & ")")
            End If
        End If
        strSql = "CREATE TABLE [" & modDatabase.EscapeTableName(If(strTableNameOverride, tTable.TableName)) & "] (" & String.Join(", ", lstColumns.ToArray) & ");"
        Return strSql
    End Function

    Public Shared Function GenerateDropTable(tTable As Table) As String
        Return "DROP TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "];"
    End Function

    Public Shared Function GenerateAddPrimaryKeyConstraint(tTable As Table) As String
        Dim strSql As String
        Dim lstColumns As New List(Of String)
        For Each strColumn As String In tTable.PrimaryKeys
            lstColumns.Add("[" & strColumn & "] ASC")
        Next
        ' No constraint name is given, so SQL Server generates one. Dropping it later needs
        ' PrimaryKeyConstraint, which BuildTable reads back from the database.
        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD PRIMARY KEY (" & String.Join(", ", lstColumns.ToArray) & ");"
        Return strSql
    End Function

    Public Shared Function GenerateDropPrimareKeyConstraint(tTable As Table) As String
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & tTable.PrimaryKeyConstraint & "];"
    End Function

    Public Shared Function GenerateAddDefaultConstraint(tTable As Table, cColumn As Column) As String
        ' Adds an unnamed default constraint. A DefaultValue of "0" becomes DEFAULT (0), matching
        ' the bracket stripping done in BuildColumn.
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD DEFAULT (" & cColumn.DefaultValue & ") FOR [" & cColumn.FieldName & "];"
    End Function

    Public Shared Function GenerateDropDefaultConstraint(tTable As Table, cColumn As Column) As String
        ' DefaultValueConstraintName is filled by BuildColumn only for columns read with a
        ' default, so this suits only schemas built from a live database.
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & cColumn.DefaultValueConstraintName & "];"
    End Function

    Public Shared Function GenerateDropForeignKey(tTable As Table, fkKey As ForeignKey) As String
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & fkKey.Name & "];"
    End Function

    Public Shared Function GenerateAddForeignKey(tTable As Table, fkKey As ForeignKey) As String
        Dim listChildColumns As New List(Of String)
        Dim listReferencedColumns As New List(Of String)
        ' Child and referenced columns are paired by position: the i-th child column references
        ' the i-th referenced column.
        For Each fkReference As ForeignKeyReference In fkKey.References
            listChildColumns.Add(fkReference.ChildColumn)
            listReferencedColumns.Add(fkReference.ReferencedColumn)
        Next
        Return "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] " &
                    "ADD CONSTRAINT [" & fkKey.Name & "] " &
                    "FOREIGN KEY ([" & String.Join("], [", listChildColumns) & "]) " &
                    "REFERENCES [" & modDatabase.EscapeTableName(fkKey.ReferencedTableName) & "] ([" & String.Join("], [", listReferencedColumns) & "]) " &
                        "ON UPDATE " & CascadeActionString(fkKey.UpdateAction) & " " &
                        "ON DELETE " & CascadeActionString(fkKey.DeleteAction) & ";"
    End Function

    ''' <summary>
    ''' Maps a CascadeAction to its ON UPDATE or ON DELETE keyword text.
    ''' </summary>
    Private Shared Function CascadeActionString(caAction As CascadeAction) As String
        Select Case caAction
            Case CascadeAction.NoAction
                Return "NO ACTION"
            Case CascadeAction.Cascade
                Return "CASCADE"
            Case CascadeAction.SetNull
                Return "SET NULL"
            Case CascadeAction.SetDefault
                Return "SET DEFAULT"
            Case Else
                'Undefined cascade actions default to NO ACTION
                Return "NO ACTION"
        End Select
    End Function

End Class
