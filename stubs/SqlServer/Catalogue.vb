''' <summary>
''' Stand-in for SQL Server: the in-memory catalogue of one database (tables with their columns,
''' primary key, defaults, indexes and foreign keys; no rows). It runs the DDL that the library
''' writes and computes the rows of the catalogue queries of modDatabase from what it holds.
''' Defaults are kept as SQL Server stores them, such as ((0)) or ('abc').
''' </summary>
Public Class Catalogue

    Public Property Db As New Database
    Private intNextName As Integer = &H1A2B3C00
    Private lstTokens As List(Of String)
    Private intPos As Integer
    ''' <summary>
    ''' The included columns of each index, which the library's Index does not hold; a rollback
    ''' forgets them.
    ''' </summary>
    Private dictIncluded As New Dictionary(Of Index, List(Of String))

    ''' <summary>
    ''' Runs a batch or an sp_executesql statement. Returns the rows of a catalogue query, or
    ''' Nothing for statements that change the catalogue.
    ''' </summary>
    Public Function Execute(strSql As String, dictParams As Dictionary(Of String, Object), sSession As Session) As ResultSet
        Dim rsResult As ResultSet = Query(strSql, dictParams)
        If rsResult IsNot Nothing Then Return rsResult
        lstTokens = Regex.Matches(strSql, "\[(?:[^\]]|\]\])*\]|N?'(?:[^']|'')*'|[\w@#]+|\S").Cast(Of Match).Select(Function(m) m.Value).ToList
        intPos = 0
        Do While intPos < lstTokens.Count
            If Not Accept(";") Then RunStatement(sSession)
        Loop
        Return Nothing
    End Function

    Private Sub RunStatement(sSession As Session)
        Dim tTable As Table
        Dim strVerb As String = NextToken().ToUpper
        If strVerb = "CREATE" AndAlso Accept("TABLE") Then
            tTable = New Table With {.TableName = NextName()}
            If ObjectExists(tTable.TableName) Then Throw New ServerError(2714, "There is already an object named '" & tTable.TableName & "' in the database.")
            Dim lstKey As New List(Of String)
            Expect("(")
            Do
                ' Only an unnamed PRIMARY KEY table constraint is read; CONSTRAINT name PRIMARY
                ' KEY, which SQL Server accepts, is parsed here as a column named CONSTRAINT and
                ' then fails with error 102.
                If Accept("PRIMARY") Then
                    Expect("KEY")
                    Accept("CLUSTERED")
                    lstKey = NameList()
                Else
                    AddColumn(tTable, ParseColumn())
                End If
            Loop While Accept(",")
            Expect(")")
            If lstKey.Count > 0 Then SetPrimaryKey(tTable, lstKey)
            Db.Tables.Add(tTable)
        ElseIf strVerb = "CREATE" Then
            Dim iIndex As New Index With {.IsUnique = Accept("UNIQUE")}
            ' Only NONCLUSTERED or no option is read; CREATE CLUSTERED INDEX, valid in SQL Server,
            ' fails here with error 102.
            Accept("NONCLUSTERED")
            Expect("INDEX")
            iIndex.IndexName = NextName()
            Expect("ON")
            tTable = FindTable(NextName())
            iIndex.Columns = Columns(tTable, NameList())
            If Accept("INCLUDE") Then dictIncluded(iIndex) = Columns(tTable, NameList())
            ' The filegroup after ON is skipped unchecked, where SQL Server rejects one that does
            ' not exist.
            If Accept("ON") Then NextToken()
            If tTable.Indexes.Exists(Function(i) Same(i.IndexName, iIndex.IndexName)) Then Throw New ServerError(1913, "The operation failed because an index or statistics with name '" & iIndex.IndexName & "' already exists on table '" & tTable.TableName & "'.")
            tTable.Indexes.Add(iIndex)
        ElseIf strVerb = "DROP" AndAlso Accept("TABLE") Then
            tTable = FindTable(NextName(), 3701, "Cannot drop the table '{0}', because it does not exist or you do not have permission.")
            If Db.Tables.Exists(Function(t) t IsNot tTable AndAlso t.ForeignKeys.Exists(Function(fk) Same(fk.ReferencedTableName, tTable.TableName))) Then Throw New ServerError(3726, "Could not drop object '" & tTable.TableName & "' because it is referenced by a FOREIGN KEY constraint.")
            Db.Tables.Remove(tTable)
        ElseIf strVerb = "DROP" AndAlso Accept("INDEX") Then
            Dim strIndex As String = NextName()
            Expect("ON")
            tTable = FindTable(NextName())
            ' There is no check for a foreign key that relies on the index; SQL Server refuses to
            ' drop such an index with error 3723.
            If tTable.Indexes.RemoveAll(Function(i) Same(i.IndexName, strIndex)) = 0 Then Throw New ServerError(3701, "Cannot drop the index '" & tTable.TableName & "." & strIndex & "', because it does not exist or you do not have permission.")
        ElseIf strVerb = "ALTER" AndAlso Accept("TABLE") Then
            AlterTable(FindTable(NextName(), 4902, "Cannot find the object ""{0}"" because it does not exist or you do not have permissions."))
        ElseIf strVerb = "INSERT" Then
            Expect("INTO")
            tTable = FindTable(NextName())
            Dim lstColumns As List(Of String) = Columns(tTable, NameList())
            Dim lstSelect As New List(Of String)
            Expect("SELECT")
            Do
                lstSelect.Add(NextToken())
            Loop While Accept(",")
            Expect("FROM")
            Dim tSource As Table = FindTable(NextName())
            If Accept("WITH") Then Expression()
            Columns(tSource, lstSelect.Where(Function(s) Not Same(s, "NULL")).Select(AddressOf Unbracket).ToList)
            ' No rows are held, so nothing is copied and no value is checked against types or NOT
            ' NULL as SQL Server would; only the names and IDENTITY_INSERT are checked.
            If Not Same(sSession.IdentityInsert, tTable.TableName) AndAlso tTable.Columns.Exists(Function(c) c.IsIdentity AndAlso lstColumns.Contains(c.FieldName)) Then
                Throw New ServerError(544, "Cannot insert explicit value for identity column in table '" & tTable.TableName & "' when IDENTITY_INSERT is set to OFF.")
            End If
        ElseIf strVerb = "SET" AndAlso Accept("IDENTITY_INSERT") Then
            tTable = FindTable(NextName())
            If Not tTable.Columns.Exists(Function(c) c.IsIdentity) Then Throw New ServerError(8106, "Table '" & tTable.TableName & "' does not have the identity property. Cannot perform SET operation.")
            ' SQL Server lets only one table per session have IDENTITY_INSERT ON and fails with
            ' error 8107 when another already has it; here the setting is simply replaced.
            sSession.IdentityInsert = If(Accept("ON"), tTable.TableName, Nothing)
            If sSession.IdentityInsert Is Nothing Then Expect("OFF")
        ElseIf (strVerb = "EXEC" OrElse strVerb = "EXECUTE") AndAlso Accept("sp_rename") Then
            Dim strOld As String = Unquote(NextToken())
            Expect(",")
            Dim strNew As String = Unquote(NextToken())
            tTable = FindTable(strOld, 15248, "Either the parameter @objname is ambiguous or the claimed @objtype (OBJECT) is wrong.")
            If ObjectExists(strNew) Then Throw New ServerError(15335, "Error: The new name '" & strNew & "' is already in use as a OBJECT name and would cause a duplicate that is not permitted.")
            For Each fkKey As ForeignKey In Db.Tables.SelectMany(Function(t) t.ForeignKeys).Where(Function(fk) Same(fk.ReferencedTableName, tTable.TableName))
                fkKey.ReferencedTableName = strNew
            Next
            tTable.TableName = strNew
        Else
            Throw Syntax(strVerb)
        End If
    End Sub

    Private Sub AlterTable(tTable As Table)
        Dim cColumn As Column
        If Accept("ADD") Then
            If Accept("PRIMARY") Then
                Expect("KEY")
                Accept("CLUSTERED")
                SetPrimaryKey(tTable, NameList())
            ElseIf Accept("DEFAULT") Then
                Dim strDefault As String = StoredDefault(Expression())
                Expect("FOR")
                cColumn = FindColumn(tTable, NextName())
                If cColumn.DefaultValue IsNot Nothing Then Throw New ServerError(1781, "Column already has a DEFAULT bound to it.")
                cColumn.DefaultValue = strDefault
                cColumn.DefaultValueConstraintName = NewName("DF", tTable.TableName, cColumn.FieldName)
            ElseIf Accept("CONSTRAINT") Then
                AddForeignKey(tTable)
            Else
                Do
                    AddColumn(tTable, ParseColumn())
                Loop While Accept(",")
            End If
        ElseIf Accept("ALTER") Then
            Expect("COLUMN")
            Dim cNew As Column = ParseColumn()
            If cNew.IsIdentity Then Throw Syntax("IDENTITY")
            cColumn = FindColumn(tTable, cNew.FieldName, "ALTER TABLE ALTER COLUMN")
            cColumn.FieldType = cNew.FieldType
            cColumn.FieldTypeParam1 = cNew.FieldTypeParam1
            cColumn.FieldTypeParam2 = cNew.FieldTypeParam2
            ' A DEFAULT in the new definition is parsed and ignored, where SQL Server gives a
            ' syntax error, and a column in the key or an index is altered freely, where SQL
            ' Server fails with error 5074.
            cColumn.IsNullable = cNew.IsNullable
        ElseIf Accept("DROP") Then
            If Accept("COLUMN") Then
                cColumn = FindColumn(tTable, NextName(), "ALTER TABLE DROP COLUMN")
                ' A column that a default, the primary key or an index depends on cannot be dropped.
                Dim strDependent As String = If(cColumn.DefaultValueConstraintName, If(tTable.PrimaryKeys.Contains(cColumn.FieldName), tTable.PrimaryKeyConstraint, tTable.Indexes.Find(Function(i) i.Columns.Contains(cColumn.FieldName))?.IndexName))
                If strDependent IsNot Nothing Then Throw New ServerError(5074, "The object '" & strDependent & "' is dependent on column '" & cColumn.FieldName & "'.")
                tTable.Columns.Remove(cColumn)
            Else
                Expect("CONSTRAINT")
                DropConstraint(tTable, NextName())
            End If
        Else
            Throw Syntax(Peek())
        End If
    End Sub

    Private Sub DropConstraint(tTable As Table, strName As String)
        ' The key is dropped even when a foreign key references it, which SQL Server refuses with
        ' error 3725.
        If Same(tTable.PrimaryKeyConstraint, strName) Then
            tTable.PrimaryKeys = New List(Of String)
            tTable.PrimaryKeyConstraint = Nothing
            Return
        End If
        Dim cColumn As Column = tTable.Columns.Find(Function(c) Same(c.DefaultValueConstraintName, strName))
        If cColumn IsNot Nothing Then
            cColumn.DefaultValue = Nothing
            cColumn.DefaultValueConstraintName = Nothing
        ElseIf tTable.ForeignKeys.RemoveAll(Function(fk) Same(fk.Name, strName)) = 0 Then
            Throw New ServerError(3728, "'" & strName & "' is not a constraint.")
        End If
    End Sub

    Private Sub AddForeignKey(tTable As Table)
        Dim fkKey As New ForeignKey With {.Name = NextName()}
        If ObjectExists(fkKey.Name) Then Throw New ServerError(2714, "There is already an object named '" & fkKey.Name & "' in the database.")
        Expect("FOREIGN", "KEY")
        Dim lstChild As List(Of String) = Columns(tTable, NameList())
        Expect("REFERENCES")
        Dim tReferenced As Table = FindTable(NextName())
        Dim lstReferenced As List(Of String) = Columns(tReferenced, NameList())
        If Not tReferenced.PrimaryKeys.SequenceEqual(lstReferenced) AndAlso Not tReferenced.Indexes.Exists(Function(i) i.IsUnique AndAlso i.Columns.SequenceEqual(lstReferenced)) Then
            Throw New ServerError(1776, "There are no primary or candidate keys in the referenced table '" & tReferenced.TableName & "' that match the referencing column list in the foreign key '" & fkKey.Name & "'.")
        End If
        fkKey.ReferencedTableName = tReferenced.TableName
        ' Columns are paired by position without checking their counts or types, both of which SQL
        ' Server checks.
        For intColumn As Integer = 0 To lstChild.Count - 1
            fkKey.References.Add(New ForeignKeyReference(lstChild(intColumn), lstReferenced(intColumn)))
        Next
        Do While Accept("ON")
            Dim blnUpdate As Boolean = Accept("UPDATE")
            If Not blnUpdate Then Expect("DELETE")
            Dim caAction As CascadeAction = CascadeAction.Cascade
            If Accept("NO") Then
                Expect("ACTION")
                caAction = CascadeAction.NoAction
            ElseIf Accept("SET") Then
                caAction = If(Accept("NULL"), CascadeAction.SetNull, CascadeAction.SetDefault)
                If caAction = CascadeAction.SetDefault Then Expect("DEFAULT")
            Else
                Expect("CASCADE")
            End If
            If blnUpdate Then fkKey.UpdateAction = caAction Else fkKey.DeleteAction = caAction
        Loop
        tTable.ForeignKeys.Add(fkKey)
    End Sub

    Private Function ParseColumn() As Column
        Dim cColumn As New Column With {.FieldName = NextName(), .FieldType = NextName().ToLower, .IsNullable = True}
        If Accept("(") Then
            cColumn.FieldTypeParam1 = If(Accept("MAX"), -1, CInt(NextToken()))
            If Accept(",") Then cColumn.FieldTypeParam2 = CInt(NextToken())
            Expect(")")
        End If
        Do
            If Accept("NOT") Then
                Expect("NULL")
                cColumn.IsNullable = False
            ElseIf Accept("NULL") Then
                cColumn.IsNullable = True
            ElseIf Accept("DEFAULT") Then
                cColumn.DefaultValue = StoredDefault(Expression())
            ElseIf Accept("IDENTITY") Then
                ' Only IDENTITY(1,1) is read; another seed or increment, or IDENTITY with no
                ' arguments, all valid in SQL Server, fail here with error 102.
                Expect("(", "1", ",", "1", ")")
                cColumn.IsIdentity = True
                cColumn.IsNullable = False
            Else
                Return cColumn
            End If
        Loop
    End Function

    Private Sub AddColumn(tTable As Table, cColumn As Column)
        ' A second identity column in one table is accepted, where SQL Server fails with error
        ' 2744.
        If FindColumnOrNothing(tTable, cColumn.FieldName) IsNot Nothing Then Throw New ServerError(2705, "Column names in each table must be unique. Column name '" & cColumn.FieldName & "' in table '" & tTable.TableName & "' is specified more than once.")
        If cColumn.DefaultValue IsNot Nothing Then cColumn.DefaultValueConstraintName = NewName("DF", tTable.TableName, cColumn.FieldName)
        tTable.Columns.Add(cColumn)
    End Sub

    Private Sub SetPrimaryKey(tTable As Table, lstColumns As List(Of String))
        If tTable.PrimaryKeyConstraint IsNot Nothing Then Throw New ServerError(1779, "Table '" & tTable.TableName & "' already has a primary key defined on it.")
        tTable.PrimaryKeys = Columns(tTable, lstColumns)
        If tTable.Columns.Exists(Function(c) c.IsNullable AndAlso tTable.PrimaryKeys.Contains(c.FieldName)) Then Throw New ServerError(8111, "Cannot define PRIMARY KEY constraint on nullable column in table '" & tTable.TableName & "'.")
        tTable.PrimaryKeyConstraint = NewName("PK", tTable.TableName)
    End Sub

    ''' <summary>
    ''' A server-made constraint name, unique in the database, such as PK__Customer__1A2B3C01.
    ''' </summary>
    Private Function NewName(ParamArray astrParts As String()) As String
        intNextName += 1
        Return String.Join("__", astrParts) & "__" & Hex(intNextName)
    End Function

    ''' <summary>
    ''' SQL Server keeps a default in brackets, and a number in two pairs.
    ''' </summary>
    Private Shared Function StoredDefault(strExpression As String) As String
        Return If(IsNumeric(strExpression), "((" & strExpression & "))", "(" & strExpression & ")")
    End Function

    ''' <summary>
    ''' The text of a bracketed expression, without its outer brackets.
    ''' </summary>
    Private Function Expression() As String
        Dim sbExpression As New StringBuilder
        Dim intDepth As Integer = 1
        Expect("(")
        Do
            Dim strToken As String = NextToken()
            intDepth += If(strToken = "(", 1, If(strToken = ")", -1, 0))
            If intDepth = 0 Then Return sbExpression.ToString
            If sbExpression.Length > 0 AndAlso Char.IsLetterOrDigit(sbExpression(sbExpression.Length - 1)) AndAlso Char.IsLetterOrDigit(strToken(0)) Then sbExpression.Append(" ")
            sbExpression.Append(strToken)
        Loop
    End Function

    Private Function ObjectExists(strName As String) As Boolean
        Return Db.Tables.Exists(Function(t) Same(t.TableName, strName) OrElse Same(t.PrimaryKeyConstraint, strName) OrElse
            t.Columns.Exists(Function(c) Same(c.DefaultValueConstraintName, strName)) OrElse t.ForeignKeys.Exists(Function(fk) Same(fk.Name, strName)))
    End Function

    Private Function FindTable(strName As String, Optional intNumber As Integer = 208, Optional strMessage As String = "Invalid object name '{0}'.") As Table
        Dim tTable As Table = Db.Tables.Find(Function(t) Same(t.TableName, strName))
        If tTable Is Nothing Then Throw New ServerError(intNumber, String.Format(strMessage, strName))
        Return tTable
    End Function

    Private Shared Function FindColumnOrNothing(tTable As Table, strName As String) As Column
        Return tTable.Columns.Find(Function(c) Same(c.FieldName, strName))
    End Function

    Private Shared Function FindColumn(tTable As Table, strName As String, Optional strStatement As String = Nothing) As Column
        Dim cColumn As Column = FindColumnOrNothing(tTable, strName)
        If cColumn IsNot Nothing Then Return cColumn
        If strStatement Is Nothing Then Throw New ServerError(207, "Invalid column name '" & strName & "'.")
        Throw New ServerError(4924, strStatement & " failed because column '" & strName & "' does not exist in table '" & tTable.TableName & "'.")
    End Function

    ''' <summary>
    ''' The columns' names as the table spells them.
    ''' </summary>
    Private Shared Function Columns(tTable As Table, lstNames As List(Of String)) As List(Of String)
        Return lstNames.ConvertAll(Function(s) FindColumn(tTable, s).FieldName)
    End Function

    Private Function NameList() As List(Of String)
        Dim lstNames As New List(Of String)
        Expect("(")
        Do
            lstNames.Add(NextName())
            Accept("ASC")
        Loop While Accept(",")
        Expect(")")
        Return lstNames
    End Function

    Private Function Peek() As String
        Return If(intPos < lstTokens.Count, lstTokens(intPos), "")
    End Function

    Private Function NextToken() As String
        If intPos >= lstTokens.Count Then Throw Syntax(lstTokens.LastOrDefault)
        intPos += 1
        Return lstTokens(intPos - 1)
    End Function

    Private Function NextName() As String
        Return Unbracket(NextToken())
    End Function

    Private Function Accept(strWord As String) As Boolean
        If Not Same(Peek(), strWord) Then Return False
        intPos += 1
        Return True
    End Function

    Private Sub Expect(ParamArray astrWords As String())
        For Each strWord As String In astrWords
            If Not Accept(strWord) Then Throw Syntax(Peek())
        Next
    End Sub

    Private Shared Function Syntax(strToken As String) As ServerError
        Return New ServerError(102, "Incorrect syntax near '" & strToken & "'.")
    End Function

    Private Shared Function Unbracket(strToken As String) As String
        Return If(strToken.StartsWith("["), strToken.Substring(1, strToken.Length - 2).Replace("]]", "]"), strToken)
    End Function

    Private Shared Function Unquote(strToken As String) As String
        Return strToken.Substring(strToken.IndexOf("'"c) + 1, strToken.Length - strToken.IndexOf("'"c) - 2).Replace("''", "'")
    End Function

    Private Shared Function Same(strName1 As String, strName2 As String) As Boolean
        Return String.Equals(strName1, strName2, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The rows of one of the catalogue queries of modDatabase, told apart by the catalogue views
    ''' they read; Nothing for any other statement. object_id of a table is its place in the
    ''' catalogue plus one, index_id of an index its place plus two (1 is the clustered key).
    ''' </summary>
    Private Function Query(strSql As String, dictParams As Dictionary(Of String, Object)) As ResultSet
        Dim rsResult As ResultSet
        Dim tTable As Table = Nothing
        If dictParams IsNot Nothing AndAlso dictParams.ContainsKey("@TableID") Then
            tTable = Db.Tables.ElementAtOrDefault(CInt(dictParams("@TableID")) - 1)
        ElseIf dictParams IsNot Nothing Then
            tTable = Db.Tables.Find(Function(t) Same(t.TableName, dictParams.Values.First))
        End If
        If strSql.Contains("[sysobjects]") Then
            rsResult = New ResultSet("name", "s")
            For Each strName As String In Db.Tables.Select(Function(t) t.TableName).OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase)
                rsResult.Rows.Add({strName})
            Next
        ElseIf strSql.Contains("INFORMATION_SCHEMA.COLUMNS") Then
            rsResult = New ResultSet("name,precision,scale,size,is_nullable,is_identity,datatype,default,default_constraint", "sttibbsss")
            For Each cColumn As Column In If(tTable?.Columns, New List(Of Column))
                Dim aintPrecisionScale As Integer() = PrecisionScale(cColumn)
                rsResult.Rows.Add({cColumn.FieldName, aintPrecisionScale(0), aintPrecisionScale(1), Size(cColumn), cColumn.IsNullable, cColumn.IsIdentity, cColumn.FieldType, cColumn.DefaultValue, cColumn.DefaultValueConstraintName})
            Next
        ElseIf strSql.Contains("_column_usage") Then
            ' The key's order comes only from ORDINAL_POSITION, which constraint_column_usage
            ' lacks: unordered, the rows come in column order.
            rsResult = New ResultSet("COLUMN_NAME", "s")
            Dim lstKey As List(Of String) = If(tTable?.PrimaryKeys, New List(Of String))
            If Not strSql.Contains("[ORDINAL_POSITION]") Then lstKey = lstKey.OrderBy(Function(s) tTable.Columns.FindIndex(Function(c) c.FieldName = s)).ToList
            For Each strName As String In lstKey
                rsResult.Rows.Add({strName})
            Next
        ElseIf strSql.Contains("table_constraints") Then
            rsResult = New ResultSet("CONSTRAINT_NAME", "s")
            If tTable?.PrimaryKeyConstraint IsNot Nothing Then rsResult.Rows.Add({tTable.PrimaryKeyConstraint})
        ElseIf strSql.Contains("sys.index_columns") Then
            rsResult = New ResultSet("name", "s")
            Dim iIndex As Index = tTable?.Indexes.ElementAtOrDefault(CInt(dictParams("@IndexID")) - 2)
            Dim lstRows As New List(Of String)
            If iIndex IsNot Nothing Then
                ' Included columns have key_ordinal 0, so they sort first unless the query leaves
                ' them out.
                If dictIncluded.ContainsKey(iIndex) AndAlso Not strSql.Contains("[is_included_column] = 0") Then lstRows.AddRange(dictIncluded(iIndex))
                lstRows.AddRange(iIndex.Columns)
            End If
            For Each strName As String In lstRows
                rsResult.Rows.Add({strName})
            Next
        ElseIf strSql.Contains("i.is_unique") Then
            rsResult = New ResultSet("object_id,index_id,name,is_unique", "iisb")
            For Each iIndex As Index In If(tTable?.Indexes, New List(Of Index))
                rsResult.Rows.Add({Db.Tables.IndexOf(tTable) + 1, tTable.Indexes.IndexOf(iIndex) + 2, iIndex.IndexName, iIndex.IsUnique})
            Next
        ElseIf strSql.Contains("[sys].[foreign_keys]") Then
            rsResult = New ResultSet("object_id,name,referenced,delete_referential_action,update_referential_action,parent_column,referenced_column", "issttss")
            For Each fkKey As ForeignKey In If(tTable?.ForeignKeys, New List(Of ForeignKey))
                For Each fkReference As ForeignKeyReference In fkKey.References
                    rsResult.Rows.Add({(Db.Tables.IndexOf(tTable) + 1) * 1000 + tTable.ForeignKeys.IndexOf(fkKey), fkKey.Name, fkKey.ReferencedTableName, fkKey.DeleteAction, fkKey.UpdateAction, fkReference.ChildColumn, fkReference.ReferencedColumn})
                Next
            Next
        Else
            Return Nothing
        End If
        Return rsResult
    End Function

    ''' <summary>
    ''' sys.columns precision and scale, as SQL Server reports them for each type.
    ''' </summary>
    Private Shared Function PrecisionScale(cColumn As Column) As Integer()
        Dim intScale As Integer = If(cColumn.FieldTypeParam1, 7)
        Select Case cColumn.FieldType
            Case "decimal", "numeric" : Return {If(cColumn.FieldTypeParam1, 18), If(cColumn.FieldTypeParam2, 0)}
            Case "datetime2" : Return {If(intScale > 0, 20 + intScale, 19), intScale}
            Case "time" : Return {If(intScale > 0, 9 + intScale, 8), intScale}
            Case "datetimeoffset" : Return {If(intScale > 0, 27 + intScale, 26), intScale}
            Case "datetime" : Return {23, 3}
            Case "smalldatetime" : Return {16, 0}
            Case "date" : Return {10, 0}
            Case "money" : Return {19, 4}
            Case "smallmoney" : Return {10, 4}
            Case "float" : Return {53, 0}
            Case "real" : Return {24, 0}
            Case "bigint" : Return {19, 0}
            Case "int" : Return {10, 0}
            Case "smallint" : Return {5, 0}
            Case "tinyint" : Return {3, 0}
            Case "bit" : Return {1, 0}
            Case Else : Return {0, 0}
        End Select
    End Function

    ''' <summary>
    ''' INFORMATION_SCHEMA.COLUMNS CHARACTER_MAXIMUM_LENGTH: -1 for MAX, Nothing for types
    ''' without a length.
    ''' </summary>
    Private Shared Function Size(cColumn As Column) As Object
        Select Case cColumn.FieldType
            Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary" : Return If(cColumn.FieldTypeParam1, 1)
            Case "text", "image" : Return Integer.MaxValue
            Case "ntext" : Return 1073741823
            Case "xml" : Return -1
            Case Else : Return Nothing
        End Select
    End Function

End Class

''' <summary>
''' Stand-in for SQL Server: a failure, sent to the client as an ERROR token with its number.
''' </summary>
Public Class ServerError
    Inherits Exception

    Public ReadOnly Property Number As Integer

    Public Sub New(intNumber As Integer, strMessage As String)
        MyBase.New(strMessage)
        Number = intNumber
    End Sub

End Class

''' <summary>
''' Stand-in for SQL Server: the rows of a catalogue query. Types has one letter a column:
''' s nvarchar, i int, t tinyint, b bit.
''' </summary>
Public Class ResultSet

    Public ReadOnly Property Names As String()
    Public ReadOnly Property Types As String
    Public ReadOnly Property Rows As New List(Of Object())

    Public Sub New(strNames As String, strTypes As String)
        Names = strNames.Split(","c)
        Types = strTypes
    End Sub

End Class

''' <summary>
''' Stand-in for SQL Server: what one connection keeps, its IDENTITY_INSERT table and the
''' catalogue as it was when its transaction began.
''' </summary>
Public Class Session

    Public Property IdentityInsert As String
    Public Property Snapshot As Database

End Class
