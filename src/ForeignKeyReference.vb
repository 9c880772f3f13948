''' <summary>
''' One column pair of a foreign key: the child table's column and the referenced table's column.
''' </summary>
Public Class ForeignKeyReference

    Public Property ChildColumn As String
    Public Property ReferencedColumn As String

    Public Sub New(strChildColumn As String, strReferencedColumn As String)
        ChildColumn = strChildColumn
        ReferencedColumn = strReferencedColumn
    End Sub

End Class
