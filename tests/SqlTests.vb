''' <summary>
''' Pins the exact T-SQL text each Sql generator returns: identifiers in brackets with a closing
''' bracket doubled, upper-cased type names, length, precision and identity clauses, and where
''' constraint names appear. It also fixes how GenerateTableDataCopy fills destination columns the
''' source lacks, and when GenerateAddColumn may write NOT NULL.
''' </summary>
Public Class SqlTests

    <Fact>
    Public Sub WritesSingleStatements()
        Dim tCustomer As Table = Sample().Tables(1)
        Dim cName As Column = tCustomer.Columns(1)
        cName.DefaultValueConstraintName = "DF_Name"
        tCustomer.PrimaryKeyConstraint = "PK_Customer"
        ' The ] in this name shows escaping: it is written as ]] inside the brackets.
        Dim tCopy As New Table With {.TableName = "Old]Customer"}
        tCopy.Columns.AddRange({NewColumn("Id", "int"), NewColumn("Name", "nvarchar", 100)})

        ' Traced: Notes with Param1 -1 becomes (MAX), Price gives (10,2), Id gets IDENTITY(1,1),
        ' Name's default is inlined without its constraint name, and the key is an inline PRIMARY
        ' KEY CLUSTERED without PK_Customer.
        Assert.Equal("CREATE TABLE [Customer] ([Id] [INT] NOT NULL IDENTITY(1,1), [Name] [NVARCHAR](100) NOT NULL DEFAULT (''), [Price] [DECIMAL](10,2) NULL, [Notes] [NVARCHAR](MAX) NULL, [RegionId] [INT] NULL, PRIMARY KEY CLUSTERED ([Id] ASC));", Sql.GenerateAddTable(tCustomer))
        ' The last argument replaces the table name in the statement; tCopy has no key, so no key
        ' clause follows.
        Assert.Equal("CREATE TABLE [Tmp] ([Id] [INT] NULL, [Name] [NVARCHAR](100) NULL);", Sql.GenerateAddTable(tCopy, False, "Tmp"))
        Assert.Equal("DROP TABLE [Old]]Customer];", Sql.GenerateDropTable(tCopy))
        ' The trailing argument names the destination in place of tCopy's own name, and True
        ' appends the WITH (HOLDLOCK TABLOCKX) hint on its own line.
        Assert.Equal("INSERT INTO [Customer] ([Id], [Name])" & vbCrLf & "SELECT [Id], [Name] FROM [Old]]Customer]" & vbCrLf & "WITH (HOLDLOCK TABLOCKX);", Sql.GenerateTableDataCopy(tCopy, tCopy, True, Nothing, "Customer"))
        Assert.Equal("ALTER TABLE [Customer] ADD [Price] [DECIMAL](10,2) NULL;", CStr(Sql.GenerateAddColumn(tCustomer, tCustomer.Columns(2))))
        ' ALTER COLUMN leaves out Name's default; defaults get their own add and drop statements
        ' below.
        Assert.Equal("ALTER TABLE [Customer] ALTER COLUMN [Name] [NVARCHAR](100) NOT NULL;", Sql.GenerateAlterColumn(tCustomer, cName))
        Assert.Equal("ALTER TABLE [Customer] DROP COLUMN [Name];", Sql.GenerateDropColumn(tCustomer, cName))
        Assert.Equal("CREATE NONCLUSTERED INDEX [IX_Customer_Name] ON [Customer] ([Name] ASC) ON [PRIMARY];", Sql.GenerateAddIndex(tCustomer, tCustomer.Indexes(0)))
        tCustomer.Indexes(0).IsUnique = True
        ' IsUnique swaps NONCLUSTERED for UNIQUE.
        Assert.Equal("CREATE UNIQUE INDEX [IX_Customer_Name] ON [Customer] ([Name] ASC) ON [PRIMARY];", Sql.GenerateAddIndex(tCustomer, tCustomer.Indexes(0)))
        Assert.Equal("DROP INDEX [IX_Customer_Name] ON [Customer];", Sql.GenerateDropIndex(tCustomer, tCustomer.Indexes(0)))
        Assert.Equal("ALTER TABLE [Customer] ADD PRIMARY KEY ([Id] ASC);", Sql.GenerateAddPrimaryKeyConstraint(tCustomer))
        ' Dropping the key and the default uses the constraint names set at the top, while the add
        ' statements write no name.
        Assert.Equal("ALTER TABLE [Customer] DROP CONSTRAINT [PK_Customer];", Sql.GenerateDropPrimareKeyConstraint(tCustomer))
        Assert.Equal("ALTER TABLE [Customer] ADD DEFAULT ('') FOR [Name];", Sql.GenerateAddDefaultConstraint(tCustomer, cName))
        Assert.Equal("ALTER TABLE [Customer] DROP CONSTRAINT [DF_Name];", Sql.GenerateDropDefaultConstraint(tCustomer, cName))
        Assert.Equal("ALTER TABLE [Customer] ADD CONSTRAINT [FK_Customer_Region] FOREIGN KEY ([RegionId]) REFERENCES [Region] ([Id]) ON UPDATE NO ACTION ON DELETE CASCADE;", Sql.GenerateAddForeignKey(tCustomer, tCustomer.ForeignKeys(0)))
        Assert.Equal("ALTER TABLE [Customer] DROP CONSTRAINT [FK_Customer_Region];", Sql.GenerateDropForeignKey(tCustomer, tCustomer.ForeignKeys(0)))
    End Sub

    <Fact>
    Public Sub TableDataCopyFillsDestinationColumnsWithoutSource()
        Dim tSource As New Table With {.TableName = "S"}
        tSource.Columns.AddRange({NewColumn("Id", "int"), NewColumn("Name", "int")})
        Dim tDest As New Table With {.TableName = "T"}
        tDest.Columns.AddRange({NewColumn("Id", "int"), NewColumn("Name", "int"), NewColumn("Created", "datetime", blnNullable:=False, strDefault:="getdate()"), NewColumn("Note", "int")})
        ' Traced: Id and Name are copied by name, Note is nullable so it gets NULL, and Created is
        ' left out so its getdate() default fills it; without the lock flag no WITH clause
        ' follows.
        Assert.Equal("INSERT INTO [T] ([Id], [Name], [Note])" & vbCrLf & "SELECT [Id], [Name], NULL FROM [S];", Sql.GenerateTableDataCopy(tSource, tDest, False))
        tDest.Columns.Add(NewColumn("Required", "int", blnNullable:=False))
        ' Required is not nullable, has no default and is missing from the source, so nothing can
        ' fill it.
        Assert.Throws(Of Exception)(Function() Sql.GenerateTableDataCopy(tSource, tDest, False))
    End Sub

    <Fact>
    Public Sub AddColumnWritesNotNullOnlyWithDefaultOrIdentity()
        Dim tTable As New Table With {.TableName = "T"}
        ' NOT NULL without a default or identity is written as NULL.
        Assert.Equal("ALTER TABLE [T] ADD [A] [INT] NULL;", CStr(Sql.GenerateAddColumn(tTable, NewColumn("A", "int", blnNullable:=False))))
        Assert.Equal("ALTER TABLE [T] ADD [A] [INT] NOT NULL DEFAULT (0);", CStr(Sql.GenerateAddColumn(tTable, NewColumn("A", "int", blnNullable:=False, strDefault:="0"))))
        Dim cIdentity As Column = NewColumn("A", "int", blnNullable:=False)
        cIdentity.IsIdentity = True
        Assert.Equal("ALTER TABLE [T] ADD [A] [INT] NOT NULL IDENTITY(1,1);", CStr(Sql.GenerateAddColumn(tTable, cIdentity)))
    End Sub

End Class
