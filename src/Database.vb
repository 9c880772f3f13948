''' <summary>
''' A database schema: its tables, loaded from and saved to the XML form described in the README.
''' </summary>
Public Class Database

    Public Property Tables As New List(Of Table)

    ''' <summary>
    ''' Deserialise a database schema xml document
    ''' </summary>
    ''' <param name="xdSchema">Database schema xml document with a Database root element</param>
    ''' <returns>Populated Database object</returns>
    Public Shared Function Load(xdSchema As XmlDocument) As Database
        Dim dDatabase As New Database
        For Each xeTable As XmlElement In xdSchema.DocumentElement.SelectNodes("Table")
            dDatabase.Tables.Add(Table.Load(xeTable))
        Next
        Return dDatabase
    End Function

    ''' <summary>
    ''' Serialise the database schema to a new xml document
    ''' </summary>
    ''' <returns>XmlDocument of database schema</returns>
    Public Function Save() As XmlDocument
        Dim xd As New XmlDocument
        xd.AppendChild(xd.CreateElement("Database"))
        For Each tTable As Table In Tables
            xd.DocumentElement.AppendChild(tTable.Save(xd))
        Next
        Return xd
    End Function

    ''' <summary>
    ''' Adds an element with a Name attribute for each name, as the columns of a key or index.
    ''' </summary>
    Friend Shared Sub SaveNames(xeParent As XmlElement, strElement As String, lstNames As List(Of String))
        For Each strName As String In lstNames
            Dim xeName As XmlElement = xeParent.AppendChild(xeParent.OwnerDocument.CreateElement(strElement))
            xeName.SetAttribute("Name", strName)
        Next
    End Sub

    ''' <summary>
    ''' Reads the Name attribute of each child element, as written by SaveNames.
    ''' </summary>
    Friend Shared Function LoadNames(xeParent As XmlElement, strElement As String) As List(Of String)
        Dim lstNames As New List(Of String)
        For Each xe As XmlElement In xeParent.SelectNodes(strElement)
            lstNames.Add(xe.GetAttribute("Name"))
        Next
        Return lstNames
    End Function

    ''' <summary>
    ''' The attribute's value, or Nothing when the element does not have it.
    ''' </summary>
    Friend Shared Function OptionalAttribute(xe As XmlElement, strName As String) As String
        Return If(xe.HasAttribute(strName), xe.GetAttribute(strName), Nothing)
    End Function

End Class
