''' <summary>
''' Checks how Schema turns schema XML into Database, Table, Column, Index and ForeignKey objects
''' and back. Every test starts from a fresh Sample() parse, so changes stay inside that test. Round
''' trips are judged by comparing SaveSchemaXmlString output for loads from a string, a file, a
''' stream and an XmlDocument. The remaining tests fix how CombineSchema merges two databases and
''' that RemoveTableIfExists matches names regardless of case.
''' </summary>
Public Class SchemaTests

    <Fact>
    Public Sub LoadsSchemaFromStringAndFile()
        Dim dDatabase As Database = Sample()
        Assert.Equal({"Region", "Customer"}, dDatabase.Tables.ConvertAll(Function(t) t.TableName))
        Dim tCustomer As Table = dDatabase.Tables(1)
        Assert.Equal({"Id", "Name", "Price", "Notes", "RegionId"}, tCustomer.Columns.ConvertAll(Function(c) c.FieldName))
        Dim cPrice As Column = tCustomer.Columns(2)
        ' All four values are compared as strings, so one Assert covers mixed types; Param1 10 and
        ' Param2 2 are what SqlTests renders as DECIMAL(10,2).
        Assert.Equal({"decimal", "10", "2", "True"}, {cPrice.FieldType, cPrice.FieldTypeParam1.ToString, cPrice.FieldTypeParam2.ToString, cPrice.IsNullable.ToString})
        Assert.True(tCustomer.Columns(0).IsIdentity)
        ' DefaultValue keeps the attribute text verbatim, quotes included, while a column with no
        ' Default attribute gives Nothing rather than an empty string.
        Assert.Equal("''", tCustomer.Columns(1).DefaultValue)
        Assert.Null(cPrice.DefaultValue)
        Assert.Equal({"Id"}, tCustomer.PrimaryKeys)
        Assert.Equal({"Name"}, tCustomer.Indexes(0).Columns)
        Dim fkKey As ForeignKey = tCustomer.ForeignKeys(0)
        Assert.Equal({"Region", "NoAction", "Cascade", "RegionId", "Id"}, {fkKey.ReferencedTableName, fkKey.UpdateAction.ToString, fkKey.DeleteAction.ToString, fkKey.References(0).ChildColumn, fkKey.References(0).ReferencedColumn})

        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllText(strFile, SampleXml)
        ' The file load is judged through the saved XML of both databases, so it passes when the
        ' two parses serialize identically.
        Assert.Equal(Schema.SaveSchemaXmlString(dDatabase), Schema.SaveSchemaXmlString(Schema.LoadSchemaFromFile(strFile)))
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub MalformedXmlThrowsXmlException()
        ' Assert.Throws needs the exact type, so the parser's XmlException must reach the caller
        ' unwrapped.
        Assert.Throws(Of System.Xml.XmlException)(Function() Schema.LoadSchemaFromString("<Database><Table>"))
    End Sub

    <Fact>
    Public Sub SavedSchemaLoadsBackEqual()
        Dim dDatabase As Database = Sample()
        ' These constraint names are absent from SampleXml, so reading them back from the loaded
        ' copy shows they are both written and parsed.
        dDatabase.Tables(1).PrimaryKeyConstraint = "PK_Customer"
        dDatabase.Tables(1).Columns(1).DefaultValueConstraintName = "DF_Customer_Name"
        Dim strXml As String = Schema.SaveSchemaXmlString(dDatabase)
        Using msStream As New MemoryStream
            Schema.SaveSchema(dDatabase, msStream)
            ' Writing leaves the stream at its end; rewinding lets LoadSchema read from the start.
            msStream.Position = 0
            Assert.Equal(strXml, Schema.SaveSchemaXmlString(Schema.LoadSchema(msStream)))
        End Using
        Dim dLoaded As Database = Schema.LoadSchema(Schema.SaveSchemaXmlDocument(dDatabase))
        Assert.Equal("PK_Customer", dLoaded.Tables(1).PrimaryKeyConstraint)
        Assert.Equal("DF_Customer_Name", dLoaded.Tables(1).Columns(1).DefaultValueConstraintName)
        Assert.Equal(-1, dLoaded.Tables(1).Columns(3).FieldTypeParam1)
        Assert.Equal(strXml, Schema.SaveSchemaXmlString(Schema.LoadSchemaFromString(strXml)))
    End Sub

    <Fact>
    Public Sub CombineSchemaKeepsFirstTablesAndMergesColumns()
        Dim dFirst As Database = Sample()
        Dim dSecond As Database = Sample()
        Schema.RemoveTableIfExists(dSecond, "REGION")
        dSecond.Tables.Add(New Table With {.TableName = "Extra"})
        Dim tSecond As Table = dSecond.Tables(0)
        tSecond.TableName = "customer"
        ' Traced against the asserts below: Name 100 against 50 stays 100, nullable on either side
        ' becomes nullable, Price scale 2 against 4 becomes 4, and Notes -1 against 10 stays -1.
        tSecond.Columns(1).FieldTypeParam1 = 50
        tSecond.Columns(1).IsNullable = True
        tSecond.Columns(2).FieldTypeParam2 = 4
        tSecond.Columns(3).FieldTypeParam1 = 10
        ' Columns found only in the second table are not carried into the result, and neither is
        ' the Extra table.
        tSecond.Columns.Add(NewColumn("SecondOnly", "int"))

        Dim dCombined As Database = Schema.CombineSchema(dFirst, dSecond)
        Assert.Equal({"Region", "Customer"}, dCombined.Tables.ConvertAll(Function(t) t.TableName))
        ' A table found only in the first database is reused as the same object, not a copy.
        Assert.Same(dFirst.Tables(0), dCombined.Tables(0))
        Dim tCombined As Table = dCombined.Tables(1)
        Assert.Equal({"Id", "Name", "Price", "Notes", "RegionId"}, tCombined.Columns.ConvertAll(Function(c) c.FieldName))
        Assert.Equal(100, tCombined.Columns(1).FieldTypeParam1)
        Assert.True(tCombined.Columns(1).IsNullable)
        Assert.False(tCombined.Columns(0).IsNullable)
        Assert.Equal(4, tCombined.Columns(2).FieldTypeParam2)
        Assert.Equal(-1, tCombined.Columns(3).FieldTypeParam1)

        tSecond.Columns(4).FieldType = "bigint"
        ' Changing RegionId from int to bigint makes the types conflict, and CombineSchema throws
        ' a plain Exception naming the column in double quotes.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Schema.CombineSchema(dFirst, dSecond))
        Assert.Equal("Field type mismatch on column ""RegionId""", ex.Message)
    End Sub

    <Fact>
    Public Sub RemoveTableIfExistsIgnoresCase()
        Dim dDatabase As Database = Sample()
        Schema.RemoveTableIfExists(dDatabase, "Missing")
        Assert.Equal(2, dDatabase.Tables.Count)
        Schema.RemoveTableIfExists(dDatabase, "CUSTOMER")
        Assert.Equal({"Region"}, dDatabase.Tables.ConvertAll(Function(t) t.TableName))
    End Sub

End Class
