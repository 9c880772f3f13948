''' <summary>
''' A table's schema: columns, primary key, indexes and foreign keys.
''' </summary>
Public Class Table

    Public Property TableName As String
    Public Property Columns As New List(Of Column)
    Public Property PrimaryKeys As New List(Of String)

    ''' <summary>
    ''' Name of the primary key constraint, as read from a live database; Nothing otherwise.
    ''' </summary>
    Public Property PrimaryKeyConstraint As String
    Public Property Indexes As New List(Of Index)
    Public Property ForeignKeys As New List(Of ForeignKey)

    Friend Shared Function Load(xeTable As XmlElement) As Table
        Dim tTable As New Table
        tTable.TableName = xeTable.GetAttribute("Name")
        For Each xeColumn As XmlElement In xeTable.SelectNodes("Column")
            tTable.Columns.Add(Column.Load(xeColumn))
        Next
        ' Only the first PrimaryKey element is read; without one, PrimaryKeys stays the empty list
        ' and PrimaryKeyConstraint stays Nothing.
        Dim xePrimaryKey As XmlElement = xeTable.SelectSingleNode("PrimaryKey")
        If xePrimaryKey IsNot Nothing Then
            ' The constraint name is optional, so a schema file may give key columns without a
            ' name.
            tTable.PrimaryKeyConstraint = Database.OptionalAttribute(xePrimaryKey, "Name")
            tTable.PrimaryKeys = Database.LoadNames(xePrimaryKey, "Column")
        End If
        For Each xeIndex As XmlElement In xeTable.SelectNodes("Index")
            Dim iIndex As New Index
            iIndex.IndexName = xeIndex.GetAttribute("Name")
            ' XmlConvert.ToBoolean takes true, false, 1 or 0 and throws FormatException when
            ' Unique is missing or holds other text, so unlike a column's Nullable this attribute
            ' is required.
            iIndex.IsUnique = XmlConvert.ToBoolean(xeIndex.GetAttribute("Unique"))
            iIndex.Columns = Database.LoadNames(xeIndex, "Column")
            tTable.Indexes.Add(iIndex)
        Next
        For Each xeForeignKey As XmlElement In xeTable.SelectNodes("ForeignKey")
            tTable.ForeignKeys.Add(ForeignKey.Load(xeForeignKey))
        Next
        Return tTable
    End Function

    Friend Function Save(xd As XmlDocument) As XmlElement
        Dim xeTable As XmlElement = xd.CreateElement("Table")
        xeTable.SetAttribute("Name", TableName)
        For Each cColumn As Column In Columns
            xeTable.AppendChild(cColumn.Save(xd))
        Next
        ' The element is left out only when the key has neither columns nor a name, which is the
        ' state Load gives for a table without a PrimaryKey element, so the round trip holds.
        If PrimaryKeys.Count > 0 OrElse PrimaryKeyConstraint IsNot Nothing Then
            Dim xePrimaryKey As XmlElement = xeTable.AppendChild(xd.CreateElement("PrimaryKey"))
            If PrimaryKeyConstraint IsNot Nothing Then xePrimaryKey.SetAttribute("Name", PrimaryKeyConstraint)
            Database.SaveNames(xePrimaryKey, "Column", PrimaryKeys)
        End If
        ' Children go out as columns, key, indexes, then foreign keys; Load selects each kind by
        ' element name, so their order in a file does not matter.
        For Each iIndex As Index In Indexes
            Dim xeIndex As XmlElement = xeTable.AppendChild(xd.CreateElement("Index"))
            xeIndex.SetAttribute("Name", iIndex.IndexName)
            xeIndex.SetAttribute("Unique", XmlConvert.ToString(iIndex.IsUnique))
            Database.SaveNames(xeIndex, "Column", iIndex.Columns)
        Next
        For Each fkKey As ForeignKey In ForeignKeys
            xeTable.AppendChild(fkKey.Save(xd))
        Next
        Return xeTable
    End Function

End Class
