''' <summary>
''' A foreign key of a table: its child columns paired with the columns of the referenced table.
''' </summary>
Public Class ForeignKey

    Public Property Name As String
    Public Property ReferencedTableName As String
    Public Property UpdateAction As CascadeAction
    Public Property DeleteAction As CascadeAction
    Public Property References As New List(Of ForeignKeyReference)

    Friend Shared Function Load(xeForeignKey As XmlElement) As ForeignKey
        Dim fkKey As New ForeignKey
        fkKey.Name = xeForeignKey.GetAttribute("Name")
        fkKey.ReferencedTableName = xeForeignKey.GetAttribute("ReferencedTable")
        ' Enum.Parse matches the member name that Save writes with ToString, case-sensitively, and
        ' throws ArgumentException for a missing attribute or an unknown name.
        fkKey.UpdateAction = [Enum].Parse(GetType(CascadeAction), xeForeignKey.GetAttribute("UpdateAction"))
        fkKey.DeleteAction = [Enum].Parse(GetType(CascadeAction), xeForeignKey.GetAttribute("DeleteAction"))
        ' References keep document order, which pairs each child column with its referenced
        ' column; Upgrader compares keys pair by pair in this order.
        For Each xeReference As XmlElement In xeForeignKey.SelectNodes("Reference")
            fkKey.References.Add(New ForeignKeyReference(xeReference.GetAttribute("Child"), xeReference.GetAttribute("Referenced")))
        Next
        Return fkKey
    End Function

    ''' <summary>
    ''' Name, ReferencedTable and both actions are always written, so any saved key has what Load
    ''' reads.
    ''' </summary>
    Friend Function Save(xd As XmlDocument) As XmlElement
        Dim xeForeignKey As XmlElement = xd.CreateElement("ForeignKey")
        xeForeignKey.SetAttribute("Name", Name)
        xeForeignKey.SetAttribute("ReferencedTable", ReferencedTableName)
        xeForeignKey.SetAttribute("UpdateAction", UpdateAction.ToString)
        xeForeignKey.SetAttribute("DeleteAction", DeleteAction.ToString)
        For Each fkReference As ForeignKeyReference In References
            ' AppendChild returns the appended node, here the new Reference element, which then
            ' takes its attributes.
            Dim xeReference As XmlElement = xeForeignKey.AppendChild(xd.CreateElement("Reference"))
            xeReference.SetAttribute("Child", fkReference.ChildColumn)
            xeReference.SetAttribute("Referenced", fkReference.ReferencedColumn)
        Next
        Return xeForeignKey
    End Function

End Class
