''' <summary>
''' A column's schema. FieldTypeParam1 is the size (-1 for MAX), precision or scale, and
''' FieldTypeParam2 the scale of a type that takes both; see modDatabase.GetColumnTypeParams.
''' </summary>
Public Class Column

    Public Property FieldName As String
    Public Property FieldType As String
    Public Property FieldTypeParam1 As Integer?
    Public Property FieldTypeParam2 As Integer?
    Public Property IsNullable As Boolean
    Public Property IsIdentity As Boolean

    ''' <summary>
    ''' Default expression without its outer brackets, such as 0 or 'abc'; Nothing for none.
    ''' </summary>
    Public Property DefaultValue As String
    Public Property DefaultValueConstraintName As String

    ''' <summary>
    ''' Name and Type use GetAttribute, which gives an empty string when the attribute is absent,
    ''' while the optional attributes stay Nothing, so a missing Param1 differs from Param1="0".
    ''' </summary>
    Friend Shared Function Load(xeColumn As XmlElement) As Column
        Dim cColumn As New Column
        Dim strValue As String
        cColumn.FieldName = xeColumn.GetAttribute("Name")
        cColumn.FieldType = xeColumn.GetAttribute("Type")
        strValue = Database.OptionalAttribute(xeColumn, "Param1")
        ' XmlConvert.ToInt32 throws FormatException for text that is not a whole number, so MAX
        ' must be written as -1.
        If strValue IsNot Nothing Then cColumn.FieldTypeParam1 = XmlConvert.ToInt32(strValue)
        strValue = Database.OptionalAttribute(xeColumn, "Param2")
        If strValue IsNot Nothing Then cColumn.FieldTypeParam2 = XmlConvert.ToInt32(strValue)
        ' Only the exact text true sets the flag; True, 1 or a missing attribute all give False,
        ' and Save writes XmlConvert's lowercase true and false, so values round-trip.
        cColumn.IsNullable = xeColumn.GetAttribute("Nullable") = "true"
        cColumn.IsIdentity = xeColumn.GetAttribute("Identity") = "true"
        cColumn.DefaultValue = Database.OptionalAttribute(xeColumn, "Default")
        cColumn.DefaultValueConstraintName = Database.OptionalAttribute(xeColumn, "DefaultConstraint")
        Return cColumn
    End Function

    ''' <summary>
    ''' Nullable is always written, but Identity, the params and both default attributes only when
    ''' set; Load reads them back as the same values, an absent one being False or Nothing.
    ''' </summary>
    Friend Function Save(xd As XmlDocument) As XmlElement
        Dim xeColumn As XmlElement = xd.CreateElement("Column")
        xeColumn.SetAttribute("Name", FieldName)
        xeColumn.SetAttribute("Type", FieldType)
        If FieldTypeParam1.HasValue Then xeColumn.SetAttribute("Param1", FieldTypeParam1.Value)
        If FieldTypeParam2.HasValue Then xeColumn.SetAttribute("Param2", FieldTypeParam2.Value)
        xeColumn.SetAttribute("Nullable", XmlConvert.ToString(IsNullable))
        If IsIdentity Then xeColumn.SetAttribute("Identity", "true")
        If DefaultValue IsNot Nothing Then xeColumn.SetAttribute("Default", DefaultValue)
        If DefaultValueConstraintName IsNot Nothing Then xeColumn.SetAttribute("DefaultConstraint", DefaultValueConstraintName)
        Return xeColumn
    End Function

End Class
