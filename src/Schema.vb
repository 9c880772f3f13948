Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient

''' <summary>
''' Shared entry points for loading, saving, reading live, merging and upgrading schemas. Live reads
''' use the given connection and optional transaction.
''' </summary>
Public MustInherit Class Schema

    ''' <summary>
    ''' Load a database schema xml file and deserialise it as a Database object
    ''' </summary>
    ''' <param name="xdSchema">Database schema xml document to process</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchema(xdSchema As XmlDocument) As Database
        Return Database.Load(xdSchema)
    End Function

    ''' <summary>
    ''' Load database schema xml (string) and deserialise it as a Database object
    ''' </summary>
    ''' <param name="strSchemaXml">Database schema Xml string</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchemaFromString(strSchemaXml As String) As Database
        Dim xd As New XmlDocument
        xd.LoadXml(strSchemaXml)
        Return Database.Load(xd)
    End Function

    ''' <summary>
    ''' Load a database schema xml file and deserialise it as a Database object
    ''' </summary>
    ''' <param name="sStream">Stream to load database schema from</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchema(sStream As Stream) As Database
        Dim xd As New XmlDocument
        xd.Load(sStream)
        Return Database.Load(xd)
    End Function

    ''' <summary>
    ''' Load a database schema xml file and deserialise it as a Database object
    ''' </summary>
    ''' <param name="trReader">TextReader to load database schema from</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchema(trReader As TextReader) As Database
        Dim xd As New XmlDocument
        xd.Load(trReader)
        Return Database.Load(xd)
    End Function

    ''' <summary>
    ''' Load a database schema xml file and deserialise it as a Database object
    ''' </summary>
    ''' <param name="xrReader">XmlReader to load database schema from</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchema(xrReader As XmlReader) As Database
        Dim xd As New XmlDocument
        xd.Load(xrReader)
        Return Database.Load(xd)
    End Function

    ''' <summary>
    ''' Load a database schema xml file and deserialise it as a Database object
    ''' </summary>
    ''' <param name="strFile">Path and filename to load database schema from</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function LoadSchemaFromFile(strFile As String) As Database
        Dim xd As New XmlDocument
        xd.Load(strFile)
        Return Database.Load(xd)
    End Function

    ''' <summary>
    ''' Serialise a Database object to an XmlDocument
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <returns>XmlDocument of database schema</returns>
    Public Shared Function SaveSchemaXmlDocument(dDatabase As Database) As XmlDocument
        Return dDatabase.Save()
    End Function

    ''' <summary>
    ''' Serialise a Database object to utf-8 encoded XML string
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <returns>UTF-8 string of database schema</returns>
    Public Shared Function SaveSchemaXmlString(dDatabase As Database) As String
        Dim xd As XmlDocument = dDatabase.Save()
        Dim bytSchema As Byte()
        ' The document is written to bytes as in SaveSchema(Stream), then read back as UTF-8 text.
        Using ms As New MemoryStream
            xd.Save(ms)
            bytSchema = ms.ToArray()
        End Using
        Return System.Text.Encoding.UTF8.GetString(bytSchema)
    End Function

    ''' <summary>
    ''' Serialise a Database object to an output stream
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <param name="sStream">Stream to write database schema to</param>
    Public Shared Sub SaveSchema(dDatabase As Database, sStream As Stream)
        ' Each call to Save builds a new XmlDocument from the Database object.
        dDatabase.Save.Save(sStream)
    End Sub

    ''' <summary>
    ''' Serialise a Database object to an output stream
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <param name="twWriter">TextWriter to output database schema to</param>
    Public Shared Sub SaveSchema(dDatabase As Database, twWriter As TextWriter)
        dDatabase.Save.Save(twWriter)
    End Sub

    ''' <summary>
    ''' Serialise a Database object to an output stream
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <param name="xwWriter">XmlWriter to output database schema to</param>
    Public Shared Sub SaveSchema(dDatabase As Database, xwWriter As XmlWriter)
        dDatabase.Save.Save(xwWriter)
    End Sub

    ''' <summary>
    ''' Serialise a Database object
    ''' </summary>
    ''' <param name="dDatabase">Database object to serialise</param>
    ''' <param name="strFile">File to output database schema to</param>
    Public Shared Sub SaveSchemaToFile(dDatabase As Database, strFile As String)
        dDatabase.Save.Save(strFile)
    End Sub

    ''' <summary>
    ''' Generate upgrade scripts to upgrade the given database to the given schema template
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="dNewSchema">New database schema</param>
    ''' <returns>A generic list containing forward upgrade scripts</returns>
    Public Shared Function GenerateUpgradeScripts(scConnection As SqlConnection, stTransaction As SqlTransaction, dNewSchema As Database) As List(Of String)
        Dim uUpgrader As New Upgrader
        ' The current schema is read from every table in the live database, so tables not in
        ' dNewSchema are also compared.
        Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
        Return uUpgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema)
    End Function

    ''' <summary>
    ''' Generate upgrade scripts to upgrade the given database to the given schema template
    ''' </summary>
    ''' <param name="dCurrentSchema">Current database schema</param>
    ''' <param name="dNewSchema">New database schema</param>
    ''' <returns>A generic list containing forward upgrade scripts</returns>
    Public Shared Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database) As List(Of String)
        Dim uUpgrader As New Upgrader
        Return uUpgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema)
    End Function

    ''' <summary>
    ''' Generate upgrade scripts to upgrade the given database to the given schema template
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="dNewSchema">New database schema</param>
    ''' <param name="lstChangeLog">Used to generate a change log which outlines the changes which have been made.</param>
    ''' <returns>A generic list containing forward upgrade scripts</returns>
    Public Shared Function GenerateUpgradeScripts(scConnection As SqlConnection, stTransaction As SqlTransaction, dNewSchema As Database, ByVal lstChangeLog As List(Of String)) As List(Of String)
        Dim uUpgrader As New Upgrader
        Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
        ' lstChangeLog is passed through unchanged, so the caller's own list is what the Upgrader
        ' receives.
        Return uUpgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog)
    End Function

    ''' <summary>
    ''' Generate upgrade scripts to upgrade the given database to the given schema template
    ''' </summary>
    ''' <param name="dCurrentSchema">Current database schema</param>
    ''' <param name="dNewSchema">New database schema</param>
    ''' <param name="lstChangeLog">Used to generate a change log which outlines the changes which have been made.</param>
    ''' <returns>A generic list containing forward upgrade scripts</returns>
    Public Shared Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database, ByVal lstChangeLog As List(Of String)) As List(Of String)
        Dim uUpgrader As New Upgrader
        Return uUpgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog)
    End Function

    ''' <summary>
    ''' Get the schema for the current database
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <returns>Database schema object</returns>
    Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction) As Database
        Dim lstTables As List(Of String) = modDatabase.GetListOfTables(scConnection, stTransaction)
        Return GetDatabaseSchema(scConnection, stTransaction, lstTables)
    End Function

    ''' <summary>
    ''' Get the schema for the current database
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="dMatchingDatabase">Only the tables which exist in the specified Database object will be included in the schema. This can be used as a subset of database tables.</param>
    ''' <returns>Database schema object</returns>
    Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction, dMatchingDatabase As Database) As Database
        ' Names are matched without regard to case, but the live database's spelling and table
        ' order are kept. Tables in dMatchingDatabase that do not exist live are silently skipped.
        Dim lstMatchingTables As New List(Of String)
        Dim lstCurrentTables As List(Of String)
        Dim lstTablesTidied As New List(Of String)
        For Each tTable As Table In dMatchingDatabase.Tables
            lstMatchingTables.Add(tTable.TableName.ToLower)
        Next
        lstCurrentTables = modDatabase.GetListOfTables(scConnection, stTransaction)
        For Each strTable As String In lstCurrentTables
            If lstMatchingTables.Contains(strTable.ToLower) Then
                lstTablesTidied.Add(strTable)
            End If
        Next
        Return GetDatabaseSchema(scConnection, stTransaction, lstTablesTidied)
    End Function

    ''' <summary>
    ''' Get the schema for the current database
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="lstTables">List of tables to include in the schema definition</param>
    ''' <returns>Database schema object</returns>
    Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction, lstTables As List(Of String)) As Database
        Return GetDatabaseSchema(scConnection, stTransaction, lstTables.ToArray())
    End Function

    ''' <summary>
    ''' Get the schema for the current database
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="astrTables">Array of tables to include in the schema definition</param>
    ''' <returns>Database schema object</returns>
    Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction, astrTables As String()) As Database
        Dim dDatabase As New Database
        Dim tTable As Table
        ' Names that yield no table from BuildTable are skipped, so the result may hold fewer
        ' tables than were requested.
        For Each strTable As String In astrTables
            tTable = BuildTable(scConnection, stTransaction, strTable)
            If tTable IsNot Nothing Then
                dDatabase.Tables.Add(tTable)
            End If
        Next
        Return dDatabase
    End Function

    ''' <summary>
    ''' Combine schema defintions. All tables and columns of the first database are kept, in the first database's table names.
    ''' Where a table and column also exist in the second database, the field names, data types and defaults are taken from the second database.
    ''' </summary>
    ''' <param name="dDatabase1">First database schema</param>
    ''' <param name="dDatabase2">Second database schema</param>
    ''' <returns>Combined database schema</returns>
    Public Shared Function CombineSchema(
                ByVal dDatabase1 As Database, _
                ByVal dDatabase2 As Database _
            ) As Database

        Dim dCombine As New Database
        Dim blnFound As Boolean
        ' Tables found only in the second database are left out of the result. A first-database
        ' table with no match is added as the same object, not a copy, so later changes to it show
        ' in both schemas.
        For Each t1 As Table In dDatabase1.Tables
            blnFound = False
            For Each t2 As Table In dDatabase2.Tables
                If t2.TableName.Equals(t1.TableName, StringComparison.OrdinalIgnoreCase) Then
                    ' Arguments go second-database table first, so inside CombineTables tTable2 is
                    ' the first database's table.
                    dCombine.Tables.Add(CombineTables(t2, t1))
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then
                dCombine.Tables.Add(t1)
            End If
        Next
        Return dCombine
    End Function

    ''' <summary>
    ''' Combine the two table definitions as specified in CombineSchema(). Columns of the second table which do not exist
    ''' in the first table are kept as they are.
    ''' </summary>
    ''' <param name="tTable1">First table schema definition</param>
    ''' <param name="tTable2">Second table schema definition</param>
    ''' <returns>Combined table schema definition</returns>
    Private Shared Function CombineTables( _
                ByVal tTable1 As Table, _
                ByVal tTable2 As Table _
            ) As Table
        Dim tCombine As New Table
        tCombine.TableName = tTable2.TableName
        Dim blnFound As Boolean
        For Each c1 As Column In tTable2.Columns
            blnFound = False
            For Each c2 As Column In tTable1.Columns
                If c2.FieldName.Equals(c1.FieldName, StringComparison.OrdinalIgnoreCase) Then
                    tCombine.Columns.Add(CombineColumn(c2, c1))
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then
                tCombine.Columns.Add(c1)
            End If
        Next
        tCombine.PrimaryKeys.AddRange(tTable2.PrimaryKeys)
        tCombine.ForeignKeys.AddRange(tTable2.ForeignKeys)
        Return tCombine
    End Function

    ''' <summary>
    ''' Merges one column pair, where cColumn1 is the column from the second database and cColumn2
    ''' the one from the first. Name, type and default come from cColumn1. Either side being
    ''' nullable or identity makes the result so. DefaultValueConstraintName is never copied, so a
    ''' merged column carries no constraint name.
    ''' </summary>
    Private Shared Function CombineColumn( _
                ByVal cColumn1 As Column, _
                ByVal cColumn2 As Column _
            ) As Column

        Dim cCombine As New Column
        ' Types are compared as exact strings, and BuildColumn stores them lower-cased. Any
        ' difference stops the whole merge with an exception rather than picking one side.
        If cColumn1.FieldType <> cColumn2.FieldType Then
            Throw New Exception("Field type mismatch on column """ & cColumn1.FieldName & """")
        End If
        cCombine.FieldName = cColumn1.FieldName
        cCombine.FieldType = cColumn1.FieldType
        cCombine.DefaultValue = cColumn1.DefaultValue
        If cColumn1.IsNullable OrElse cColumn2.IsNullable Then
            cCombine.IsNullable = True
        Else
            cCombine.IsNullable = False
        End If
        If cColumn1.IsIdentity OrElse cColumn2.IsIdentity Then
            cCombine.IsIdentity = True
        Else
            cCombine.IsIdentity = False
        End If
        ' Param1 is set only when the first database's column has one, even if cColumn1 has a
        ' value. A size of -1 (MAX) on either side wins; otherwise the larger size is kept. For
        ' example, 50 and 100 gives 100, and 50 and -1 gives -1.
        If cColumn2.FieldTypeParam1 IsNot Nothing Then
            If cColumn1.FieldTypeParam1 IsNot Nothing AndAlso cColumn1.FieldTypeParam1.Value = -1 Then
                cCombine.FieldTypeParam1 = cColumn1.FieldTypeParam1.Value
            ElseIf cColumn2.FieldTypeParam1.Value = -1 Then
                cCombine.FieldTypeParam1 = cColumn2.FieldTypeParam1.Value
            Else
                If cColumn1.FieldTypeParam1 IsNot Nothing AndAlso cColumn1.FieldTypeParam1.Value > cColumn2.FieldTypeParam1.Value Then
                    cCombine.FieldTypeParam1 = cColumn1.FieldTypeParam1.Value
                Else
                    cCombine.FieldTypeParam1 = cColumn2.FieldTypeParam1.Value
                End If
            End If
        End If
        ' Param2 (scale) keeps the larger of the two values. For example, decimal(10,2) merged
        ' with decimal(10,4) keeps a scale of 4.
        If cColumn2.FieldTypeParam2 IsNot Nothing Then
            If cColumn1.FieldTypeParam2 IsNot Nothing AndAlso cColumn1.FieldTypeParam2.Value > cColumn2.FieldTypeParam2.Value Then
                cCombine.FieldTypeParam2 = cColumn1.FieldTypeParam2.Value
            Else
                cCombine.FieldTypeParam2 = cColumn2.FieldTypeParam2.Value
            End If
        End If
        Return cCombine
    End Function

    ''' <summary>
    ''' Routine to build the current database structure from a SQL connection
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <returns>Database schema object</returns>
    Private Shared Function BuildDatabase(scConnection As SqlConnection, stTransaction As SqlTransaction) As Database
        Dim lstTables As List(Of String)
        Dim strTable As String
        Dim dictTables As New Dictionary(Of String, Table)
        Dim tTable As Table
        Dim dDatabase As Database

        lstTables = modDatabase.GetListOfTables(scConnection, stTransaction)
        dDatabase = New Database
        For Each strTable In lstTables
            tTable = BuildTable(scConnection, stTransaction, strTable)
            If tTable IsNot Nothing Then
                dDatabase.Tables.Add(tTable)
                dictTables.Add(tTable.TableName.ToLower, tTable)
            End If
        Next

        Return dDatabase
    End Function

    ''' <summary>
    ''' Routine to build the table structures
    ''' </summary>
    ''' <param name="scConnection">SqlConnection for the SQL Server database</param>
    ''' <param name="stTransaction">Optional transaction object if part of an existing transaction</param>
    ''' <param name="strTableName">Current table name</param>
    ''' <returns>Table schema object of the given table name</returns>
    Private Shared Function BuildTable(scConnection As SqlConnection, stTransaction As SqlTransaction, strTableName As String) As Table
        Dim dtColumns As DataTable = modDatabase.GetTableColumns(scConnection, stTransaction, strTableName)
        Dim tTable As Table
        Dim cColumn As Column
        Dim iIndex As Index
        ' A table that returns no column rows is treated as absent. Callers skip Nothing, so it
        ' never appears in the schema.
        If dtColumns.Rows.Count = 0 Then
            Return Nothing
        End If
        tTable = New Table
        tTable.TableName = strTableName
        For Each dr As DataRow In dtColumns.Rows
            cColumn = BuildColumn(dr)
            tTable.Columns.Add(cColumn)
        Next
        tTable.PrimaryKeys = modDatabase.GetTablePrimaryKeyColumns(scConnection, stTransaction, strTableName)
        tTable.PrimaryKeyConstraint = modDatabase.GetTablePrimaryKeyConstraint(scConnection, stTransaction, strTableName)
        ' Each index's columns are fetched in a separate query per index, so the cost grows with
        ' the number of indexes.
        For Each i As modDatabase.IndexDesc In modDatabase.GetTableIndexes(scConnection, stTransaction, strTableName)
            iIndex = New Index
            iIndex.IndexName = i.Name
            iIndex.IsUnique = i.IsUnique
            iIndex.Columns = modDatabase.GetTableIndexColumns(scConnection, stTransaction, i)
            tTable.Indexes.Add(iIndex)
        Next
        tTable.ForeignKeys = modDatabase.GetTableForeignKeys(scConnection, stTransaction, strTableName)
        Return tTable
    End Function

    ''' <summary>
    ''' Routine to build the column data
    ''' </summary>
    ''' <param name="drColumn">Data row containing column description from SQL Server's system tables</param>
    ''' <returns>Column schema object of the given column name</returns>
    Private Shared Function BuildColumn(drColumn As DataRow) As Column
        Dim cColumn As New Column
        Dim strDefault As String
        Dim intDepth As Integer
        Dim blnQuoted As Boolean
        cColumn.FieldName = CType(drColumn("name"), String)
        ' The data type decides which of precision, scale or size is read into the two type
        ' parameters. Types with no parameters leave both as Nothing.
        Select Case modDatabase.GetColumnTypeParams(CType(drColumn("datatype"), String).ToLower)
            Case modDatabase.TypeParams.None
            Case modDatabase.TypeParams.Precision
                'Precision (8,0)
                cColumn.FieldTypeParam1 = CType(drColumn("precision"), Integer)
            Case modDatabase.TypeParams.PrecisionScale
                'Precision & Scale (4,2)
                cColumn.FieldTypeParam1 = CType(drColumn("precision"), Integer)
                cColumn.FieldTypeParam2 = CType(drColumn("scale"), Integer)
            Case modDatabase.TypeParams.Scale
                'Scale (7)
                cColumn.FieldTypeParam1 = CType(drColumn("scale"), Integer)
            Case modDatabase.TypeParams.Size
                'Size (50/max)
                cColumn.FieldTypeParam1 = CType(drColumn("size"), Integer)
        End Select
        If drColumn.IsNull("is_nullable") = False Then
            cColumn.IsNullable = CType(drColumn("is_nullable"), Boolean)
        End If
        If drColumn.IsNull("is_identity") = False Then
            cColumn.IsIdentity = CType(drColumn("is_identity"), Boolean)
        End If
        If drColumn.IsNull("datatype") = False Then
            cColumn.FieldType = CType(drColumn("datatype"), String).ToLower
        End If
        If drColumn.IsNull("default") = False Then
            strDefault = CType(drColumn("default"), String)
            ' SQL Server wraps default definitions in brackets, often twice. Matching outer pairs
            ' are stripped, so "((0))" is stored as "0" and "('abc')" as "'abc'". A first bracket that
            ' closes before the end, outside quotes, is not an outer pair, so "((1)+(2))" is stored
            ' as "(1)+(2)".
            Do While strDefault.StartsWith("(") AndAlso strDefault.EndsWith(")")
                intDepth = 0
                blnQuoted = False
                For intPos As Integer = 0 To strDefault.Length - 2
                    If strDefault(intPos) = "'"c Then blnQuoted = Not blnQuoted
                    If Not blnQuoted AndAlso strDefault(intPos) = "("c Then intDepth += 1
                    If Not blnQuoted AndAlso strDefault(intPos) = ")"c Then intDepth -= 1
                    If intDepth = 0 Then Exit Do
                Next
                strDefault = strDefault.Substring(1, strDefault.Length - 2)
            Loop
            cColumn.DefaultValue = strDefault
            ' The constraint name is read only when a default exists; columns without a default
            ' keep no constraint name.
            cColumn.DefaultValueConstraintName = CType(drColumn("default_constraint"), String)
        End If
        Return cColumn
    End Function

    ''' <summary>
    ''' Routine to adjust the local database based on the required schema
    ''' </summary>
    ''' <param name="dLocal">Current database schema</param>
    ''' <param name="dRequired">New database schema</param>
    ''' <returns>Database schema object containing changes</returns>
    Public Shared Function AdjustDatabaseSchema(dLocal As Database, dRequired As Database) As Database
        ' The Upgrader works out the adjusted schema; this method only forwards the two schemas to
        ' it.
        Dim uUpgrader As New Upgrader
        Return uUpgrader.AdjustDatabaseSchema(dLocal, dRequired)
    End Function

    ''' <summary>
    ''' Searches for a table by name within the schema and removes it from the list if it exists
    ''' </summary>
    ''' <param name="dDatabase">Database schema</param>
    ''' <param name="strTableName">Table name to remove</param>
    Public Shared Sub RemoveTableIfExists(ByVal dDatabase As Database, ByVal strTableName As String)
        ' Matches are collected first, because removing items while enumerating the same
        ' collection would break the For Each. Every case-insensitive match is removed, duplicates
        ' included, and no match leaves the schema unchanged.
        Dim lstTablesToRemove As New List(Of Table)
        For Each tTable As Table In dDatabase.Tables
            If tTable.TableName.Equals(strTableName, StringComparison.OrdinalIgnoreCase) Then
                lstTablesToRemove.Add(tTable)
            End If
        Next
        For Each tTable As Table In lstTablesToRemove
            dDatabase.Tables.Remove(tTable)
        Next
    End Sub

End Class
