''' <summary>
''' Checks the script lists GenerateUpgradeScripts builds to move one database to another, and the
''' change log it can fill alongside. The asserted order is fixed: foreign-key drops first, then new
''' tables, column drops, adds and alters, then dropped tables, with foreign-key adds last. Other
''' tests cover case-insensitive comparison, rebuilding a table when identity changes, re-creating
''' changed defaults, keys and indexes, and AdjustDatabaseSchema, which merges required tables and
''' columns into a local schema without removing any.
''' </summary>
Public Class UpgraderTests

    Private Const FkDrop As String = "ALTER TABLE [Customer] DROP CONSTRAINT [FK_Customer_Region];"
    Private Const FkAdd As String = "ALTER TABLE [Customer] ADD CONSTRAINT [FK_Customer_Region] FOREIGN KEY ([RegionId]) REFERENCES [Region] ([Id]) ON UPDATE NO ACTION ON DELETE CASCADE;"

    <Fact>
    Public Sub GeneratesUpgradeScriptsWithChangeLog()
        Dim dNew As Database = Sample()
        ' The target drops Region and Customer's foreign key, removes Notes, raises Price's Param1
        ' from 10 to 12, adds Email and adds an Order table.
        Schema.RemoveTableIfExists(dNew, "Region")
        Dim tCustomer As Table = dNew.Tables(0)
        tCustomer.ForeignKeys.Clear()
        tCustomer.Columns.RemoveAt(3)
        tCustomer.Columns(2).FieldTypeParam1 = 12
        tCustomer.Columns.Add(NewColumn("Email", "nvarchar", 200))
        Dim tOrder As New Table With {.TableName = "Order"}
        tOrder.Columns.Add(NewColumn("Id", "int"))
        dNew.Tables.Add(tOrder)

        Dim lstLog As New List(Of String)
        Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(Sample(), dNew, lstLog)
        ' Region is dropped last, after the foreign key that references it, which comes first.
        Assert.Equal({FkDrop,
                      "CREATE TABLE [Order] ([Id] [INT] NULL);",
                      "ALTER TABLE [Customer] DROP COLUMN [Notes];",
                      "ALTER TABLE [Customer] ADD [Email] [NVARCHAR](200) NULL;",
                      "ALTER TABLE [Customer] ALTER COLUMN [Price] [DECIMAL](12,2) NULL;",
                      "DROP TABLE [Region];"}, lstScripts)
        ' One log line per script, in the same order, naming table and column in brackets.
        Assert.Equal({"Dropped foreign key [Customer].[FK_Customer_Region]",
                      "Added table [Order]",
                      "Dropped column [Customer].[Notes]",
                      "Added column [Customer].[Email]",
                      "Altered column [Customer].[Price]",
                      "Dropped table [Region]"}, lstLog)
        ' Leaving out the log argument gives the same scripts.
        Assert.Equal(lstScripts, Schema.GenerateUpgradeScripts(Sample(), dNew))
    End Sub

    <Fact>
    Public Sub EqualSchemasGiveNoScripts()
        Dim dNew As Database = Sample()
        ' Only letter case differs, so table, column and type names are compared
        ' case-insensitively.
        dNew.Tables(1).TableName = "CUSTOMER"
        dNew.Tables(1).Columns(1).FieldName = "name"
        dNew.Tables(1).Columns(1).FieldType = "NVARCHAR"
        Assert.Empty(Schema.GenerateUpgradeScripts(Sample(), dNew))
    End Sub

    <Fact>
    Public Sub ForeignKeysAreDroppedFirstAndAddedLast()
        Dim dCurrent As Database = Sample()
        ' Only the delete action differs, so the key is dropped before the column add and re-added
        ' after it.
        dCurrent.Tables(1).ForeignKeys(0).DeleteAction = CascadeAction.NoAction
        Dim dNew As Database = Sample()
        dNew.Tables(1).Columns.Add(NewColumn("Email", "int"))
        Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(dCurrent, dNew)
        Assert.Equal({FkDrop, "ALTER TABLE [Customer] ADD [Email] [INT] NULL;", FkAdd}, lstScripts)
    End Sub

    <Fact>
    Public Sub IdentityChangeRebuildsTable()
        Dim dCurrent As Database = Sample()
        ' The target has Region.Id as identity and the current does not, so Region is rebuilt:
        ' created as Tmp_Region without its key, filled with IDENTITY_INSERT on to keep Id values,
        ' old table dropped, copy renamed, key re-added, with Customer's key dropped before and
        ' restored after.
        dCurrent.Tables(0).Columns(0).IsIdentity = False
        Dim lstLog As New List(Of String)
        Assert.Equal({FkDrop,
                      "CREATE TABLE [Tmp_Region] ([Id] [INT] NOT NULL IDENTITY(1,1), [Name] [NVARCHAR](50) NOT NULL);",
                      "SET IDENTITY_INSERT [Tmp_Region] ON;",
                      "INSERT INTO [Tmp_Region] ([Id], [Name])" & vbCrLf & "SELECT [Id], [Name] FROM [Region]" & vbCrLf & "WITH (HOLDLOCK TABLOCKX);",
                      "SET IDENTITY_INSERT [Tmp_Region] OFF;",
                      "DROP TABLE [Region];",
                      "EXEC sp_rename 'Tmp_Region', 'Region';",
                      "ALTER TABLE [Region] ADD PRIMARY KEY ([Id] ASC);",
                      FkAdd}, Schema.GenerateUpgradeScripts(dCurrent, Sample(), lstLog))
        ' Index 0 holds the foreign-key drop entry.
        Assert.Equal("Rebuilt table [Region]", lstLog(1))

        Dim dNew As Database = Sample()
        dNew.Tables(0).Columns.Add(NewColumn("Code", "int", blnNullable:=False))
        ' The rebuild's data copy cannot fill the new non-nullable Code column, which has no
        ' default, so script generation throws, as in the SqlTests copy test.
        Assert.Throws(Of Exception)(Function() Schema.GenerateUpgradeScripts(dCurrent, dNew))
    End Sub

    <Fact>
    Public Sub ChangedDefaultPrimaryKeyAndIndexAreDroppedAndAdded()
        Dim dCurrent As Database = Sample()
        ' Names on the current side let the drop statements name these constraints.
        dCurrent.Tables(1).PrimaryKeyConstraint = "PK_Customer"
        dCurrent.Tables(1).Columns(1).DefaultValueConstraintName = "DF_Name"
        Dim dNew As Database = Sample()
        dNew.Tables(1).Columns(1).DefaultValue = "'x'"
        dNew.Tables(1).PrimaryKeys.Add("Name")
        dNew.Tables(1).Indexes(0).IsUnique = True
        ' Changed items are dropped in the order index, key, default and added back in reverse;
        ' the key now spans Id and Name.
        Assert.Equal({"DROP INDEX [IX_Customer_Name] ON [Customer];",
                      "ALTER TABLE [Customer] DROP CONSTRAINT [PK_Customer];",
                      "ALTER TABLE [Customer] DROP CONSTRAINT [DF_Name];",
                      "ALTER TABLE [Customer] ADD DEFAULT ('x') FOR [Name];",
                      "ALTER TABLE [Customer] ADD PRIMARY KEY ([Id] ASC, [Name] ASC);",
                      "CREATE UNIQUE INDEX [IX_Customer_Name] ON [Customer] ([Name] ASC) ON [PRIMARY];"}, Schema.GenerateUpgradeScripts(dCurrent, dNew))
    End Sub

    <Fact>
    Public Sub AdjustDatabaseSchemaAddsWithoutRemoving()
        Dim dLocal As Database = Sample()
        Dim dRequired As Database = Sample()
        Schema.RemoveTableIfExists(dRequired, "Region")
        Dim tRequired As Table = dRequired.Tables(0)
        tRequired.Columns.RemoveAt(3)
        tRequired.Columns(2).FieldTypeParam1 = 12
        tRequired.Columns.Add(NewColumn("Email", "int"))
        dRequired.Tables.Add(New Table With {.TableName = "Order"})
        dRequired.Tables(1).Columns.Add(NewColumn("Id", "int"))
        ' Snapshot taken before adjusting, to show afterwards that dLocal itself is unchanged.
        Dim strLocalXml As String = Schema.SaveSchemaXmlString(dLocal)

        Dim dAdjusted As Database = Schema.AdjustDatabaseSchema(dLocal, dRequired)
        Assert.Equal({"Region", "Customer", "Order"}, dAdjusted.Tables.ConvertAll(Function(t) t.TableName))
        Assert.Equal({"Id", "Name", "Price", "Notes", "RegionId", "Email"}, dAdjusted.Tables(1).Columns.ConvertAll(Function(c) c.FieldName))
        Assert.Equal(12, dAdjusted.Tables(1).Columns(2).FieldTypeParam1)
        Assert.Equal(strLocalXml, Schema.SaveSchemaXmlString(dLocal))
        ' Upgrading local to the adjusted schema only adds and alters: Region and Notes remain and
        ' nothing is dropped.
        Assert.Equal({"CREATE TABLE [Order] ([Id] [INT] NULL);",
                      "ALTER TABLE [Customer] ADD [Email] [INT] NULL;",
                      "ALTER TABLE [Customer] ALTER COLUMN [Price] [DECIMAL](12,2) NULL;"}, Schema.GenerateUpgradeScripts(dLocal, dAdjusted))
    End Sub

End Class
