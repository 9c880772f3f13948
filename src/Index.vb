''' <summary>
''' A nonclustered index of a table, unique or not, on its columns in key order.
''' </summary>
Public Class Index

    Public Property IndexName As String
    Public Property IsUnique As Boolean
    Public Property Columns As New List(Of String)

End Class
