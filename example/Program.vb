''' <summary>
''' Upgrades a live database to a schema file: Example "connection string" schema.xml
''' </summary>
Module Program

    Sub Main(astrArgs As String())
        ' The first argument is the connection string and the second the schema file path; with
        ' fewer than two arguments this throws IndexOutOfRangeException.
        Using scConnection As New SqlConnection(astrArgs(0))
            scConnection.Open()
            Dim lstChangeLog As New List(Of String)
            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(scConnection, stTransaction, Schema.LoadSchemaFromFile(astrArgs(1)), lstChangeLog)
                Console.WriteLine("-- Change log:" & vbLf & String.Join(vbLf, lstChangeLog) & vbLf & "-- Statements:")
                For Each strSql As String In lstScripts
                    Console.WriteLine(strSql)
                    Using scmCommand As New SqlCommand(strSql, scConnection, stTransaction)
                        ' Every statement runs in the one transaction; if any of them throws,
                        ' Commit is never reached and disposing the transaction rolls all of them
                        ' back.
                        scmCommand.ExecuteNonQuery()
                    End Using
                Next
                stTransaction.Commit()
            End Using
            Console.WriteLine("-- Schema now:")
            ' The schema is read after the commit, with no transaction.
            Console.WriteLine(Schema.SaveSchemaXmlString(Schema.GetDatabaseSchema(scConnection, Nothing)))
        End Using
    End Sub

End Module
