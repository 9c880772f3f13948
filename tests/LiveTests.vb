''' <summary>
''' The live jobs, through a real SqlConnection to the SQL Server stand-in of stubs/SqlServer,
''' started in-process on a free port with an empty database for each test.
''' </summary>
Public Class LiveTests

    Private Shared Function Connect() As SqlConnection
        Dim scConnection As New SqlConnection("Data Source=127.0.0.1," & New SqlServerStandIn.TdsServer(0).Port & ";User ID=sa;Password=any;Encrypt=False")
        scConnection.Open()
        Return scConnection
    End Function

    Private Shared Sub Run(scConnection As SqlConnection, stTransaction As SqlTransaction, lstScripts As IEnumerable(Of String))
        For Each strSql As String In lstScripts
            Using scmCommand As New SqlCommand(strSql, scConnection, stTransaction)
                scmCommand.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The table as XML, without the constraint names that the server makes.
    ''' </summary>
    Private Shared Function TableXml(tTable As Table) As String
        ' This clears the names on the very table passed in, not on a copy, so a caller's sample
        ' table loses them too; calling it twice on one table gives the same XML.
        tTable.PrimaryKeyConstraint = Nothing
        tTable.Columns.ForEach(Sub(c) c.DefaultValueConstraintName = Nothing)
        Return Schema.SaveSchemaXmlString(New Database With {.Tables = New List(Of Table) From {tTable}})
    End Function

    <Fact>
    Public Sub ReadsLiveSchema()
        Dim dSample As Database = Sample()
        Dim tRegion As Table = dSample.Tables(0)
        Dim tCustomer As Table = dSample.Tables(1)
        Using scConnection As SqlConnection = Connect()
            Run(scConnection, Nothing, {Sql.GenerateAddTable(tRegion), Sql.GenerateAddTable(tCustomer), Sql.GenerateAddIndex(tCustomer, tCustomer.Indexes(0)), Sql.GenerateAddForeignKey(tCustomer, tCustomer.ForeignKeys(0))})

            Dim dLive As Database = Schema.GetDatabaseSchema(scConnection, Nothing)
            ' The live tables come back ordered by name, so Customer is first even though Region
            ' was created first; the later index checks depend on this order.
            Assert.Equal({"Customer", "Region"}, dLive.Tables.ConvertAll(Function(t) t.TableName))
            Assert.NotNull(dLive.Tables(0).PrimaryKeyConstraint)
            ' Neither the sample's key constraint name nor its default name is compared, since the
            ' server makes up its own; these checks only prove that the server filled them in.
            Assert.NotNull(dLive.Tables(0).Columns(1).DefaultValueConstraintName)
            Assert.Equal(TableXml(tCustomer), TableXml(dLive.Tables(0)))
            Assert.Equal(TableXml(tRegion), TableXml(dLive.Tables(1)))

            Dim dMatching As New Database
            dMatching.Tables.AddRange({New Table With {.TableName = "REGION"}, New Table With {.TableName = "Missing"}})
            ' Matching against a database keeps only tables that exist on the server, matches
            ' names regardless of case and returns the server's spelling, so "REGION" comes back
            ' as "Region" and "Missing" is dropped.
            dLive = Schema.GetDatabaseSchema(scConnection, Nothing, dMatching)
            Assert.Equal({"Region"}, dLive.Tables.ConvertAll(Function(t) t.TableName))
            dLive = Schema.GetDatabaseSchema(scConnection, Nothing, New List(Of String) From {"Customer", "Missing"})
            Assert.Equal(TableXml(tCustomer), TableXml(dLive.Tables.Single))

            ' A key out of column order, a default of two bracketed terms and an index with an
            ' included column come back as they were made.
            Dim tLine As Table = Schema.LoadSchemaFromString(LineXml).Tables(0)
            Run(scConnection, Nothing, {Sql.GenerateAddTable(tLine), "CREATE NONCLUSTERED INDEX [IX_Line_Order] ON [Line] ([OrderId] ASC) INCLUDE ([Total]);"})
            Assert.Equal(TableXml(tLine), TableXml(Schema.GetDatabaseSchema(scConnection, Nothing, {"Line"}).Tables.Single))
        End Using
    End Sub

    <Fact>
    Public Sub UpgradesLiveDatabaseInTransaction()
        Dim dOld As Database = Sample()
        ' The old schema lacks identity on the first Region column, so the upgrade can only add it
        ' by rebuilding Region, which the change log check below expects.
        dOld.Tables(0).Columns(0).IsIdentity = False
        Dim dNew As Database = Sample()
        Dim tCustomer As Table = dNew.Tables(1)
        tCustomer.Columns.RemoveAt(3)
        tCustomer.Columns(1).DefaultValue = "'x'"
        tCustomer.Columns(2).FieldTypeParam1 = 12
        tCustomer.Columns.Add(NewColumn("Email", "nvarchar", 200))
        Using scConnection As SqlConnection = Connect()
            ' The first run creates the old schema in the empty catalogue; the second run, inside
            ' the transaction, must turn it into the new one through the same connection and
            ' transaction.
            Run(scConnection, Nothing, Schema.GenerateUpgradeScripts(scConnection, Nothing, dOld))

            Dim lstChangeLog As New List(Of String)
            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                Run(scConnection, stTransaction, Schema.GenerateUpgradeScripts(scConnection, stTransaction, dNew, lstChangeLog))
                stTransaction.Commit()
            End Using
            Assert.Contains("Rebuilt table [Region]", lstChangeLog)
            Dim dLive As Database = Schema.GetDatabaseSchema(scConnection, Nothing)
            Assert.Equal(TableXml(tCustomer), TableXml(dLive.Tables(0)))
            Assert.Equal(TableXml(dNew.Tables(0)), TableXml(dLive.Tables(1)))
            ' Once the upgrade is committed, the live schema already matches, so a further
            ' comparison must produce no scripts at all.
            Assert.Empty(Schema.GenerateUpgradeScripts(scConnection, Nothing, dNew))
        End Using
    End Sub

End Class
