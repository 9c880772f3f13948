''' <summary>
''' Works out the T-SQL statements, built with <see cref="Sql"/>, that upgrade one schema to
''' another, and the adjusted schema of <see cref="Schema.AdjustDatabaseSchema"/>. Tables,
''' columns, indexes and keys are matched by name ignoring case.
''' </summary>
Friend Class Upgrader

    ''' <summary>
    ''' Shared by GenerateUpgradeScripts and AddScript and reset at the start of each run, so one
    ''' Upgrader must not generate two upgrades at once.
    ''' </summary>
    Private lstScripts As List(Of String)
    Private lstLog As List(Of String)

    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database) As List(Of String)
        Return GenerateUpgradeScripts(dCurrentSchema, dNewSchema, Nothing)
    End Function

    ''' <summary>
    ''' Statements that turn a database with schema dCurrentSchema into one with schema dNewSchema,
    ''' in an order that SQL Server runs: foreign keys are dropped first and added last.
    ''' </summary>
    ''' <param name="lstChangeLog">When not Nothing, one line a change is appended to it</param>
    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database, ByVal lstChangeLog As List(Of String)) As List(Of String)
        ' Rebuilt table names are held lowercased so that Contains, which compares exactly,
        ' matches names that differ only in case.
        Dim lstRebuilt As New List(Of String)
        ' Holds the current schema's own ForeignKey objects; the last step finds them by
        ' reference, as ForeignKey does not override Equals.
        Dim lstDroppedKeys As New List(Of ForeignKey)
        Dim tNew As Table
        lstScripts = New List(Of String)
        lstLog = lstChangeLog

        ' ALTER COLUMN cannot change IDENTITY, so a table whose column changes it is rebuilt.
        For Each tCurrent As Table In dCurrentSchema.Tables
            tNew = FindTable(dNewSchema, tCurrent.TableName)
            ' Only a column present in both schemas counts: current Id int without identity and
            ' new Id int with identity marks the table, while an added identity column does not.
            If tNew IsNot Nothing AndAlso tCurrent.Columns.Exists(Function(c) FindColumn(tNew, c.FieldName) IsNot Nothing AndAlso FindColumn(tNew, c.FieldName).IsIdentity <> c.IsIdentity) Then
                lstRebuilt.Add(tCurrent.TableName.ToLower)
            End If
        Next

        ' A key is dropped when its table or the key itself is gone, when its definition changed,
        ' or when its own or its referenced table is rebuilt, since DROP TABLE fails while a key
        ' still references the table.
        For Each tCurrent As Table In dCurrentSchema.Tables
            tNew = FindTable(dNewSchema, tCurrent.TableName)
            For Each fkCurrent As ForeignKey In tCurrent.ForeignKeys
                Dim fkNew As ForeignKey = If(tNew Is Nothing, Nothing, FindForeignKey(tNew, fkCurrent.Name))
                If fkNew Is Nothing OrElse ForeignKeyDiffers(fkCurrent, fkNew) OrElse lstRebuilt.Contains(tCurrent.TableName.ToLower) OrElse lstRebuilt.Contains(fkCurrent.ReferencedTableName.ToLower) Then
                    AddScript(Sql.GenerateDropForeignKey(tCurrent, fkCurrent), "Dropped foreign key [" & tCurrent.TableName & "].[" & fkCurrent.Name & "]")
                    lstDroppedKeys.Add(fkCurrent)
                End If
            Next
        Next

        ' New tables and their indexes come before any existing table is changed; their foreign
        ' keys wait for the last step, so new tables may reference one another in any order.
        For Each tTable As Table In dNewSchema.Tables
            If FindTable(dCurrentSchema, tTable.TableName) Is Nothing Then
                AddScript(Sql.GenerateAddTable(tTable), "Added table [" & tTable.TableName & "]")
                For Each iIndex As Index In tTable.Indexes
                    AddScript(Sql.GenerateAddIndex(tTable, iIndex), "Added index [" & tTable.TableName & "].[" & iIndex.IndexName & "]")
                Next
            End If
        Next

        For Each tCurrent As Table In dCurrentSchema.Tables
            tNew = FindTable(dNewSchema, tCurrent.TableName)
            If tNew Is Nothing Then
                Continue For
            ElseIf lstRebuilt.Contains(tCurrent.TableName.ToLower) Then
                RebuildTable(tCurrent, tNew)
            Else
                UpgradeTable(tCurrent, tNew)
            End If
        Next

        ' Removed tables go last, after the first step has dropped every foreign key they own.
        For Each tCurrent As Table In dCurrentSchema.Tables
            If FindTable(dNewSchema, tCurrent.TableName) Is Nothing Then
                AddScript(Sql.GenerateDropTable(tCurrent), "Dropped table [" & tCurrent.TableName & "]")
            End If
        Next

        ' Keys that are new, changed, or dropped above for a rebuilt table are added last.
        For Each tTable As Table In dNewSchema.Tables
            Dim tCurrent As Table = FindTable(dCurrentSchema, tTable.TableName)
            For Each fkNew As ForeignKey In tTable.ForeignKeys
                Dim fkCurrent As ForeignKey = If(tCurrent Is Nothing, Nothing, FindForeignKey(tCurrent, fkNew.Name))
                ' For example, a key whose DeleteAction changed from NoAction to Cascade was
                ' dropped in the first step and is added here with its new definition; an
                ' unchanged key of a kept table is left alone.
                If fkCurrent Is Nothing OrElse lstDroppedKeys.Contains(fkCurrent) Then
                    AddScript(Sql.GenerateAddForeignKey(tTable, fkNew), "Added foreign key [" & tTable.TableName & "].[" & fkNew.Name & "]")
                End If
            Next
        Next
        Return lstScripts
    End Function

    ''' <summary>
    ''' Recreates the table under a temporary name, copies the rows, drops the old table and
    ''' renames the new one to its name.
    ''' </summary>
    Private Sub RebuildTable(tCurrent As Table, tNew As Table)
        ' The table is built as Tmp_ plus its new name, e.g. Tmp_Order for Order, so that name
        ' must be free; the primary key and indexes come only after the rename.
        Dim strTempName As String = "Tmp_" & tNew.TableName
        ' Identity values are copied as they are, which needs IDENTITY_INSERT.
        Dim blnIdentityInsert As Boolean = tNew.Columns.Exists(Function(c) c.IsIdentity AndAlso FindColumn(tCurrent, c.FieldName) IsNot Nothing)
        AddScript(Sql.GenerateAddTable(tNew, False, strTempName), "Rebuilt table [" & tNew.TableName & "]")
        If blnIdentityInsert Then AddScript("SET IDENTITY_INSERT [" & modDatabase.EscapeTableName(strTempName) & "] ON;", Nothing)
        AddScript(Sql.GenerateTableDataCopy(tCurrent, tNew, True, Nothing, strTempName), Nothing)
        If blnIdentityInsert Then AddScript("SET IDENTITY_INSERT [" & modDatabase.EscapeTableName(strTempName) & "] OFF;", Nothing)
        ' The old table can be dropped here because the first step dropped the foreign keys from
        ' and to every rebuilt table.
        AddScript(Sql.GenerateDropTable(tCurrent), Nothing)
        ' Names are escaped for a quoted string, as sp_rename takes them as string literals.
        AddScript("EXEC sp_rename '" & modDatabase.EscapeTableNameForQuotedString(strTempName) & "', '" & modDatabase.EscapeTableNameForQuotedString(tNew.TableName) & "';", Nothing)
        If tNew.PrimaryKeys.Count > 0 Then
            AddScript(Sql.GenerateAddPrimaryKeyConstraint(tNew), Nothing)
        End If
        For Each iIndex As Index In tNew.Indexes
            AddScript(Sql.GenerateAddIndex(tNew, iIndex), Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Changes the indexes, primary key and columns of a table that exists in both schemas.
    ''' </summary>
    Private Sub UpgradeTable(tCurrent As Table, tNew As Table)
        Dim strTable As String = "[" & tCurrent.TableName & "]."
        ' Compared in order, so a key on (A, B) changed to (B, A) counts as changed, while a
        ' change of case alone does not.
        Dim blnKeyChanged As Boolean = NamesDiffer(tCurrent.PrimaryKeys, tNew.PrimaryKeys)
        ' Changed or removed indexes and the old key are dropped before columns are dropped or
        ' altered, as SQL Server refuses to drop or alter a column that an index or key depends
        ' on; changed ones are added back at the end.
        For Each iIndex As Index In tCurrent.Indexes
            Dim iNew As Index = FindIndex(tNew, iIndex.IndexName)
            If iNew Is Nothing OrElse IndexDiffers(iIndex, iNew) Then
                AddScript(Sql.GenerateDropIndex(tCurrent, iIndex), "Dropped index " & strTable & "[" & iIndex.IndexName & "]")
            End If
        Next
        If blnKeyChanged AndAlso tCurrent.PrimaryKeys.Count > 0 Then
            AddScript(Sql.GenerateDropPrimareKeyConstraint(tCurrent), "Dropped primary key of [" & tCurrent.TableName & "]")
        End If
        For Each cColumn As Column In tCurrent.Columns
            If FindColumn(tNew, cColumn.FieldName) Is Nothing Then
                ' A column's default constraint has to go before the column itself can be dropped.
                If cColumn.DefaultValue IsNot Nothing Then
                    AddScript(Sql.GenerateDropDefaultConstraint(tCurrent, cColumn), Nothing)
                End If
                AddScript(Sql.GenerateDropColumn(tCurrent, cColumn), "Dropped column " & strTable & "[" & cColumn.FieldName & "]")
            End If
        Next
        For Each cColumn As Column In tNew.Columns
            If FindColumn(tCurrent, cColumn.FieldName) Is Nothing Then
                AddScript(Sql.GenerateAddColumn(tNew, cColumn), "Added column " & strTable & "[" & cColumn.FieldName & "]")
            End If
        Next
        For Each cCurrent As Column In tCurrent.Columns
            Dim cNew As Column = FindColumn(tNew, cCurrent.FieldName)
            If cNew Is Nothing Then Continue For
            ' IsIdentity is not compared, as identity changes take the rebuild path; parameters
            ' compare as Nullable, so Nothing equals Nothing but not 0. E.g. nvarchar(50) to
            ' nvarchar(100) gives one ALTER COLUMN.
            If Not cNew.FieldType.Equals(cCurrent.FieldType, StringComparison.OrdinalIgnoreCase) OrElse
                    Not Nullable.Equals(cNew.FieldTypeParam1, cCurrent.FieldTypeParam1) OrElse
                    Not Nullable.Equals(cNew.FieldTypeParam2, cCurrent.FieldTypeParam2) OrElse
                    cNew.IsNullable <> cCurrent.IsNullable Then
                AddScript(Sql.GenerateAlterColumn(tNew, cNew), "Altered column " & strTable & "[" & cNew.FieldName & "]")
            End If
            ' Defaults compare as text ignoring case, so 0 to 1 drops the old constraint and adds
            ' a new one, while Nothing to 'x' only adds.
            If Not String.Equals(cNew.DefaultValue, cCurrent.DefaultValue, StringComparison.OrdinalIgnoreCase) Then
                If cCurrent.DefaultValue IsNot Nothing Then
                    AddScript(Sql.GenerateDropDefaultConstraint(tCurrent, cCurrent), "Dropped default of column " & strTable & "[" & cCurrent.FieldName & "]")
                End If
                If cNew.DefaultValue IsNot Nothing Then
                    AddScript(Sql.GenerateAddDefaultConstraint(tNew, cNew), "Added default of column " & strTable & "[" & cNew.FieldName & "]")
                End If
            End If
        Next
        ' The key is added after the columns so that new key columns exist and altered ones, such
        ' as a column made NOT NULL, already have their final definition.
        If blnKeyChanged AndAlso tNew.PrimaryKeys.Count > 0 Then
            AddScript(Sql.GenerateAddPrimaryKeyConstraint(tNew), "Added primary key of [" & tCurrent.TableName & "]")
        End If
        ' Indexes go last for the same reason; an index found by name with the same uniqueness and
        ' columns is kept as it is.
        For Each iIndex As Index In tNew.Indexes
            Dim iCurrent As Index = FindIndex(tCurrent, iIndex.IndexName)
            If iCurrent Is Nothing OrElse IndexDiffers(iCurrent, iIndex) Then
                AddScript(Sql.GenerateAddIndex(tNew, iIndex), "Added index " & strTable & "[" & iIndex.IndexName & "]")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Routine to adjust the local database based on the required schema, without removing
    ''' anything: shared columns, the primary key, indexes and foreign keys take the required
    ''' definition, and what only the required schema has is added. Neither argument is changed.
    ''' </summary>
    Public Function AdjustDatabaseSchema(dLocal As Database, dRequired As Database) As Database
        ' The result shares objects with the arguments: local-only and required-only tables, and
        ' the columns, indexes and keys taken over, are the same instances, so changing the result
        ' can change either argument.
        Dim dAdjusted As New Database
        For Each tLocal As Table In dLocal.Tables
            Dim tRequired As Table = FindTable(dRequired, tLocal.TableName)
            If tRequired Is Nothing Then
                dAdjusted.Tables.Add(tLocal)
                Continue For
            End If
            Dim tAdjusted As New Table
            tAdjusted.TableName = tLocal.TableName
            For Each cColumn As Column In tLocal.Columns
                ' Column order follows the local table with required definitions swapped in, then
                ' required-only columns: local (Id, Name, Extra) and required (Id, Name, Email)
                ' give Id and Name from required, Extra from local, then Email from required.
                tAdjusted.Columns.Add(If(FindColumn(tRequired, cColumn.FieldName), cColumn))
            Next
            For Each cColumn As Column In tRequired.Columns
                If FindColumn(tLocal, cColumn.FieldName) Is Nothing Then tAdjusted.Columns.Add(cColumn)
            Next
            ' The key, indexes and foreign keys are those of the required table as they stand,
            ' with none of the local table's kept.
            tAdjusted.PrimaryKeys.AddRange(tRequired.PrimaryKeys)
            tAdjusted.PrimaryKeyConstraint = tRequired.PrimaryKeyConstraint
            tAdjusted.Indexes.AddRange(tRequired.Indexes)
            tAdjusted.ForeignKeys.AddRange(tRequired.ForeignKeys)
            dAdjusted.Tables.Add(tAdjusted)
        Next
        For Each tRequired As Table In dRequired.Tables
            If FindTable(dLocal, tRequired.TableName) Is Nothing Then dAdjusted.Tables.Add(tRequired)
        Next
        Return dAdjusted
    End Function

    ''' <summary>
    ''' Adds a statement, and its line to the change log when there is a log and a line.
    ''' </summary>
    Private Sub AddScript(strSql As String, strLogLine As String)
        ' Every statement is kept even without a log line, so a rebuild adds several statements
        ' but only one line.
        lstScripts.Add(strSql)
        If lstLog IsNot Nothing AndAlso strLogLine IsNot Nothing Then lstLog.Add(strLogLine)
    End Sub

    Private Shared Function FindTable(dDatabase As Database, strName As String) As Table
        ' Find returns Nothing when no name matches, and the first match when two names differ
        ' only in case.
        Return dDatabase.Tables.Find(Function(t) t.TableName.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function FindColumn(tTable As Table, strName As String) As Column
        Return tTable.Columns.Find(Function(c) c.FieldName.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function FindIndex(tTable As Table, strName As String) As Index
        Return tTable.Indexes.Find(Function(i) i.IndexName.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function FindForeignKey(tTable As Table, strName As String) As ForeignKey
        Return tTable.ForeignKeys.Find(Function(fk) fk.Name.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function NamesDiffer(lstNames1 As List(Of String), lstNames2 As List(Of String)) As Boolean
        ' Equal only with the same count and the same names in the same order, ignoring case.
        Return Not lstNames1.SequenceEqual(lstNames2, StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function IndexDiffers(iIndex1 As Index, iIndex2 As Index) As Boolean
        Return iIndex1.IsUnique <> iIndex2.IsUnique OrElse NamesDiffer(iIndex1.Columns, iIndex2.Columns)
    End Function

    Private Shared Function ForeignKeyDiffers(fkKey1 As ForeignKey, fkKey2 As ForeignKey) As Boolean
        ' The key's own name is not compared, since keys are matched by it; each pair is joined as
        ' child]referenced, e.g. CustomerId]Id, so pairs compare in order.
        Return Not fkKey1.ReferencedTableName.Equals(fkKey2.ReferencedTableName, StringComparison.OrdinalIgnoreCase) OrElse
            fkKey1.UpdateAction <> fkKey2.UpdateAction OrElse fkKey1.DeleteAction <> fkKey2.DeleteAction OrElse
            NamesDiffer(fkKey1.References.ConvertAll(Function(r) r.ChildColumn & "]" & r.ReferencedColumn),
                        fkKey2.References.ConvertAll(Function(r) r.ChildColumn & "]" & r.ReferencedColumn))
    End Function

End Class
