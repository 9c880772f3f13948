''' <summary>
''' Stand-in for SQL Server: listens on 127.0.0.1 and speaks as much of the TDS protocol as
''' System.Data.SqlClient needs, with one in-memory <see cref="Catalogue"/> shared by all its
''' connections. Port 0 takes a free port.
''' </summary>
Public Class TdsServer

    Private ReadOnly tlListener As TcpListener
    Public ReadOnly Property Catalogue As New Catalogue
    Public ReadOnly Property Port As Integer

    Public Sub New(intPort As Integer)
        tlListener = New TcpListener(IPAddress.Loopback, intPort)
        tlListener.Start()
        Port = CType(tlListener.LocalEndpoint, IPEndPoint).Port
        Call New Thread(AddressOf AcceptConnections) With {.IsBackground = True}.Start()
    End Sub

    Private Sub AcceptConnections()
        Do
            Dim tcConnection As New TdsConnection(tlListener.AcceptTcpClient(), Catalogue)
            Call New Thread(AddressOf tcConnection.Serve) With {.IsBackground = True}.Start()
        Loop
    End Sub

End Class

''' <summary>
''' Stand-in for SQL Server: one client connection. Messages are read from packets up to the
''' end-of-message bit; PRELOGIN (no encryption), LOGIN7 (any login), SQL batches, sp_executesql
''' RPC calls and transaction manager requests are answered.
''' </summary>
Friend Class TdsConnection

    Private Shared ReadOnly abytCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly abytTransaction As Byte() = {8, 1, 0, 0, 0, 0, 0, 0, 0}
    Private ReadOnly tcClient As TcpClient
    Private ReadOnly nsStream As NetworkStream
    Private ReadOnly cCatalogue As Catalogue
    Private ReadOnly sSession As New Session
    Private intPacketSize As Integer = 4096

    Public Sub New(tcClient As TcpClient, cCatalogue As Catalogue)
        Me.tcClient = tcClient
        Me.cCatalogue = cCatalogue
        nsStream = tcClient.GetStream()
    End Sub

    Public Sub Serve()
        Dim abytHeader(7) As Byte
        Dim msMessage As New MemoryStream
        Using tcClient
            Do While nsStream.ReadAtLeast(abytHeader, 8, False) = 8
                Dim abytBody((abytHeader(2) * 256 + abytHeader(3)) - 9) As Byte
                If nsStream.ReadAtLeast(abytBody, abytBody.Length, False) < abytBody.Length Then Exit Do
                msMessage.Write(abytBody)
                If (abytHeader(1) And 1) = 1 Then
                    Send(Answer(abytHeader(0), msMessage.ToArray()))
                    msMessage.SetLength(0)
                End If
            Loop
        End Using
    End Sub

    Private Function Answer(intType As Integer, abytMessage As Byte()) As Byte()
        Dim msAnswer As New MemoryStream
        Dim bwAnswer As New BinaryWriter(msAnswer)
        Select Case intType
            Case &H12
                ' PRELOGIN: VERSION and ENCRYPTION (not supported), so the login is in clear.
                bwAnswer.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
            Case &H10
                ' LOGIN7: any login is accepted; the packet size it asks for is kept.
                intPacketSize = BitConverter.ToInt32(abytMessage, 8)
                WriteEnvChange(bwAnswer, 1, BVarChar("master"), BVarChar("master"))
                WriteEnvChange(bwAnswer, 7, New Byte() {5}.Concat(abytCollation).ToArray, {0})
                Dim abytName As Byte() = BVarChar("SQL Server stand-in")
                bwAnswer.Write(CByte(&HAD))
                bwAnswer.Write(CUShort(abytName.Length + 9))
                bwAnswer.Write(New Byte() {1, &H74, 0, 0, 4})
                bwAnswer.Write(abytName)
                bwAnswer.Write(New Byte() {16, 0, 0, 0})
                WriteEnvChange(bwAnswer, 4, BVarChar(intPacketSize.ToString), BVarChar(intPacketSize.ToString))
                WriteDone(bwAnswer, 0, 0)
            Case &H1
                Dim intStart As Integer = BitConverter.ToInt32(abytMessage, 0)
                Run(bwAnswer, Encoding.Unicode.GetString(abytMessage, intStart, abytMessage.Length - intStart), Nothing)
            Case &H3
                RunProcedure(bwAnswer, abytMessage)
            Case &HE
                Dim intRequest As Integer = BitConverter.ToUInt16(abytMessage, BitConverter.ToInt32(abytMessage, 0))
                SyncLock cCatalogue
                    ' Only request 5 begins and only request 8 rolls back; every other request, a
                    ' savepoint included, drops the copy just as a commit would, whereas SQL
                    ' Server keeps the transaction open after a savepoint.
                    If intRequest = 5 Then
                        ' Begin: the catalogue is copied, to be put back on rollback.
                        sSession.Snapshot = Database.Load(cCatalogue.Db.Save())
                        WriteEnvChange(bwAnswer, 8, abytTransaction, {0})
                    Else
                        ' Rollback puts back the copy of the whole catalogue taken at begin, so
                        ' changes that other connections made in the meantime are lost as well,
                        ' unlike SQL Server, which undoes only this transaction's own work.
                        If intRequest = 8 AndAlso sSession.Snapshot IsNot Nothing Then cCatalogue.Db = sSession.Snapshot
                        sSession.Snapshot = Nothing
                        WriteEnvChange(bwAnswer, If(intRequest = 8, 10, 9), {0}, abytTransaction)
                    End If
                End SyncLock
                WriteDone(bwAnswer, 0, 0)
            Case Else
                ' Attention: the request is over.
                WriteDone(bwAnswer, &H20, 0)
        End Select
        Return msAnswer.ToArray()
    End Function

    ''' <summary>
    ''' An RPC call of sp_executesql: the statement, the parameter declarations, then the
    ''' parameters, of the types NVARCHAR, BIGVARCHAR and INTN.
    ''' </summary>
    Private Sub RunProcedure(bwAnswer As BinaryWriter, abytMessage As Byte())
        Dim intPos As Integer = BitConverter.ToInt32(abytMessage, 0)
        Dim intNameLength As Integer = BitConverter.ToUInt16(abytMessage, intPos)
        ' The procedure name or id is skipped unread, so every RPC call is run as sp_executesql,
        ' whereas SQL Server runs the procedure that the call names.
        intPos += If(intNameLength = &HFFFF, 4, 2 + intNameLength * 2) + 2
        Dim lstNames As New List(Of String)
        Dim lstValues As New List(Of Object)
        Do While intPos < abytMessage.Length
            lstNames.Add(Encoding.Unicode.GetString(abytMessage, intPos + 1, abytMessage(intPos) * 2))
            intPos += abytMessage(intPos) * 2 + 2
            Dim bytType As Byte = abytMessage(intPos)
            Dim intLength As Integer
            If bytType = &H26 Then
                intLength = abytMessage(intPos + 2)
                intPos += 3
                lstValues.Add(If(intLength = 0, Nothing, CObj(BitConverter.ToInt32(abytMessage, intPos))))
            ElseIf bytType = &HE7 OrElse bytType = &HA7 Then
                intLength = BitConverter.ToUInt16(abytMessage, intPos + 8)
                intPos += 10
                If intLength = &HFFFF Then intLength = 0
                lstValues.Add(If(bytType = &HE7, Encoding.Unicode, Encoding.Latin1).GetString(abytMessage, intPos, intLength))
            Else
                WriteError(bwAnswer, 8016, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type " & bytType & " is not supported.")
                Return
            End If
            intPos += intLength
        Loop
        Dim dictParams As New Dictionary(Of String, Object)
        For intParam As Integer = 2 To lstNames.Count - 1
            dictParams(lstNames(intParam)) = lstValues(intParam)
        Next
        Run(bwAnswer, lstValues(0), dictParams)
    End Sub

    Private Sub Run(bwAnswer As BinaryWriter, strSql As String, dictParams As Dictionary(Of String, Object))
        Dim rsResult As ResultSet
        Try
            SyncLock cCatalogue
                rsResult = cCatalogue.Execute(strSql, dictParams, sSession)
            End SyncLock
        Catch ex As Exception
            WriteError(bwAnswer, If(TypeOf ex Is ServerError, CType(ex, ServerError).Number, 102), ex.Message)
            Return
        End Try
        If rsResult Is Nothing Then
            WriteDone(bwAnswer, 0, 0)
            Return
        End If
        ' COLMETADATA, then a ROW token a row; every column is nullable.
        bwAnswer.Write(CByte(&H81))
        bwAnswer.Write(CUShort(rsResult.Names.Length))
        For intColumn As Integer = 0 To rsResult.Names.Length - 1
            bwAnswer.Write(0UI)
            bwAnswer.Write(CUShort(1))
            Select Case rsResult.Types(intColumn)
                Case "s"c
                    bwAnswer.Write(CByte(&HE7))
                    bwAnswer.Write(CUShort(8000))
                    bwAnswer.Write(abytCollation)
                Case "i"c : bwAnswer.Write(New Byte() {&H26, 4})
                Case "t"c : bwAnswer.Write(New Byte() {&H26, 1})
                Case "b"c : bwAnswer.Write(New Byte() {&H68, 1})
            End Select
            bwAnswer.Write(BVarChar(rsResult.Names(intColumn)))
        Next
        For Each aobjRow As Object() In rsResult.Rows
            bwAnswer.Write(CByte(&HD1))
            For intColumn As Integer = 0 To aobjRow.Length - 1
                Dim objValue As Object = aobjRow(intColumn)
                If rsResult.Types(intColumn) = "s"c Then
                    Dim abytValue As Byte() = If(objValue Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(objValue)))
                    bwAnswer.Write(If(abytValue Is Nothing, UShort.MaxValue, CUShort(abytValue.Length)))
                    If abytValue IsNot Nothing Then bwAnswer.Write(abytValue)
                ElseIf objValue Is Nothing Then
                    bwAnswer.Write(CByte(0))
                ElseIf rsResult.Types(intColumn) = "i"c Then
                    bwAnswer.Write(CByte(4))
                    bwAnswer.Write(CInt(objValue))
                Else
                    bwAnswer.Write(CByte(1))
                    bwAnswer.Write(Convert.ToByte(objValue))
                End If
            Next
        Next
        WriteDone(bwAnswer, &H10, rsResult.Rows.Count)
    End Sub

    ''' <summary>
    ''' An ERROR token (class 16), then DONE with the error bit.
    ''' </summary>
    Private Shared Sub WriteError(bwAnswer As BinaryWriter, intNumber As Integer, strMessage As String)
        Dim abytServer As Byte() = BVarChar("stand-in")
        bwAnswer.Write(CByte(&HAA))
        bwAnswer.Write(CUShort(4 + 1 + 1 + 2 + strMessage.Length * 2 + abytServer.Length + 1 + 4))
        bwAnswer.Write(intNumber)
        bwAnswer.Write(New Byte() {1, 16})
        bwAnswer.Write(CUShort(strMessage.Length))
        bwAnswer.Write(Encoding.Unicode.GetBytes(strMessage))
        bwAnswer.Write(abytServer)
        bwAnswer.Write(CByte(0))
        bwAnswer.Write(1)
        WriteDone(bwAnswer, 2, 0)
    End Sub

    Private Shared Sub WriteDone(bwAnswer As BinaryWriter, intStatus As Integer, lngCount As Long)
        bwAnswer.Write(CByte(&HFD))
        bwAnswer.Write(CUShort(intStatus))
        bwAnswer.Write(CUShort(0))
        bwAnswer.Write(lngCount)
    End Sub

    Private Shared Sub WriteEnvChange(bwAnswer As BinaryWriter, intType As Integer, abytNew As Byte(), abytOld As Byte())
        bwAnswer.Write(CByte(&HE3))
        bwAnswer.Write(CUShort(1 + abytNew.Length + abytOld.Length))
        bwAnswer.Write(CByte(intType))
        bwAnswer.Write(abytNew)
        bwAnswer.Write(abytOld)
    End Sub

    Private Shared Function BVarChar(strValue As String) As Byte()
        Return {CByte(strValue.Length)}.Concat(Encoding.Unicode.GetBytes(strValue)).ToArray
    End Function

    ''' <summary>
    ''' Sends a message in packets of the client's packet size, the last with end-of-message.
    ''' </summary>
    Private Sub Send(abytMessage As Byte())
        Dim intOffset As Integer = 0
        Dim intPacket As Integer = 1
        Dim blnLast As Boolean
        Do
            Dim intLength As Integer = Math.Min(intPacketSize - 8, abytMessage.Length - intOffset)
            blnLast = intOffset + intLength = abytMessage.Length
            nsStream.Write(New Byte() {4, If(blnLast, 1, 0), (intLength + 8) >> 8, (intLength + 8) And 255, 0, 0, intPacket Mod 256, 0})
            nsStream.Write(abytMessage, intOffset, intLength)
            intOffset += intLength
            intPacket += 1
        Loop Until blnLast
    End Sub

End Class
