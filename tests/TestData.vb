''' <summary>
''' The schema of the README's sample, with the Region table its foreign key refers to.
''' </summary>
Module TestData

    ''' <summary>
    ''' Customer's columns are reached by position across the tests (Id at 0 through RegionId at 4),
    ''' so reordering them breaks those asserts; Region exists so the foreign key has a table to
    ''' reference.
    ''' </summary>
    Public Const SampleXml As String =
"<Database>
  <Table Name=""Region"">
    <Column Name=""Id"" Type=""int"" Nullable=""false"" Identity=""true"" />
    <Column Name=""Name"" Type=""nvarchar"" Param1=""50"" Nullable=""false"" />
    <PrimaryKey><Column Name=""Id"" /></PrimaryKey>
  </Table>
  <Table Name=""Customer"">
    <Column Name=""Id"" Type=""int"" Nullable=""false"" Identity=""true"" />
    <Column Name=""Name"" Type=""nvarchar"" Param1=""100"" Nullable=""false"" Default=""''"" />
    <Column Name=""Price"" Type=""decimal"" Param1=""10"" Param2=""2"" Nullable=""true"" />
    <Column Name=""Notes"" Type=""nvarchar"" Param1=""-1"" Nullable=""true"" />
    <Column Name=""RegionId"" Type=""int"" Nullable=""true"" />
    <PrimaryKey><Column Name=""Id"" /></PrimaryKey>
    <Index Name=""IX_Customer_Name"" Unique=""false""><Column Name=""Name"" /></Index>
    <ForeignKey Name=""FK_Customer_Region"" ReferencedTable=""Region"" UpdateAction=""NoAction"" DeleteAction=""Cascade"">
      <Reference Child=""RegionId"" Referenced=""Id"" />
    </ForeignKey>
  </Table>
</Database>"

    ''' <summary>
    ''' Holds a two-column key listed in the opposite order to its columns, and a default that is an
    ''' expression.
    ''' </summary>
    Public Const LineXml As String =
"<Database>
  <Table Name=""Line"">
    <Column Name=""OrderId"" Type=""int"" Nullable=""false"" />
    <Column Name=""LineNo"" Type=""int"" Nullable=""false"" />
    <Column Name=""Total"" Type=""int"" Nullable=""true"" Default=""(1)+(2)"" />
    <PrimaryKey><Column Name=""LineNo"" /><Column Name=""OrderId"" /></PrimaryKey>
    <Index Name=""IX_Line_Order"" Unique=""false""><Column Name=""OrderId"" /></Index>
  </Table>
</Database>"

    ''' <summary>
    ''' Parses anew on every call, so each test may change what it gets without affecting others.
    ''' </summary>
    Public Function Sample() As Database
        Return Schema.LoadSchemaFromString(SampleXml)
    End Function

    ''' <summary>
    ''' Param1 stays Nothing unless given and columns default to nullable, so every NOT NULL case in
    ''' the tests is written out explicitly.
    ''' </summary>
    Public Function NewColumn(strName As String, strType As String, Optional intParam1 As Integer? = Nothing, Optional blnNullable As Boolean = True, Optional strDefault As String = Nothing) As Column
        Return New Column With {.FieldName = strName, .FieldType = strType, .FieldTypeParam1 = intParam1, .IsNullable = blnNullable, .DefaultValue = strDefault}
    End Function

End Module
