' Stand-in for SQL Server, which can't be had on these machines; it is not SQL Server. A small
' TDS (MS-TDS) server on 127.0.0.1 that hands each statement and its parameters to SQLite and sends
' back what SQLite computed. The database name given at login picks the SQLite file
' <data folder>\<name>.db; a new file gets the schema from the given SQL file.
' Usage: dotnet SqlServerStandIn.dll <port, 0 for a free one> <data folder> <schema.sql>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Accepts TDS connections on loopback, each served on its own background thread. Each thread reads
''' client messages one at a time, builds the whole reply's tokens in memory and sends them back as
''' packets of at most 4096 bytes. The login opens the SQLite connection that later SQL batches,
''' sp_executesql calls and transaction requests on that connection share, so a login must come
''' before them. Statements pass to SQLite with only SELECT TOP rewritten, and result sets, row
''' counts and errors are encoded as TDS tokens.
''' </summary>
Module SqlServerStandIn
    Private m_DataDir As String
    Private m_Schema As String

    Sub Main(ByVal args() As String)
        m_DataDir = If(args.Length > 1, args(1), "data")
        m_Schema = If(args.Length > 2, args(2), Path.Combine("001_PRIRELOR", "sql", "schema.sql"))
        Directory.CreateDirectory(m_DataDir)
        Dim oListener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        oListener.Start()
        Console.WriteLine("Listening on 127.0.0.1," & CType(oListener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oThread As New Threading.Thread(Sub() Serve(oClient))
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream()
        Dim oDb As SqliteConnection = Nothing
        Try
            Do
                Dim nType As Byte
                Dim aMsg() As Byte = ReadMessage(oStream, nType)
                If aMsg Is Nothing Then Exit Do
                Dim oOut As New MemoryStream
                Dim w As New BinaryWriter(oOut)
                Select Case nType
                    Case &H12 ' PRELOGIN: version, encryption not supported, instance, MARS off
                        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7
                        ' Any login is accepted without checking the user or password, unlike SQL
                        ' Server, which authenticates it. A database name with no file gets a new
                        ' file with the schema, where SQL Server would refuse the login.
                        oDb = Login(aMsg, w)
                    Case &H1 ' SQLBatch, after ALL_HEADERS
                        Dim n As Integer = BitConverter.ToInt32(aMsg, 0)
                        Run(oDb, Encoding.Unicode.GetString(aMsg, n, aMsg.Length - n), New List(Of SqliteParameter), w, False)
                    Case &H3 ' RPC
                        Rpc(oDb, aMsg, w)
                    Case &HE ' Transaction manager request
                        Transaction(oDb, aMsg, w)
                    Case &H6 ' Attention
                        ' Only an acknowledging DONE is sent and nothing is cancelled, whereas SQL
                        ' Server stops the running request. Here each request has already finished
                        ' before the next message is read.
                        Done(w, &HFD, &H20, 0, 0)
                    Case Else
                        Exit Do
                End Select
                WriteMessage(oStream, oOut.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If oDb IsNot Nothing Then oDb.Dispose()
            oClient.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByVal oStream As Stream, ByRef nType As Byte) As Byte()
        Dim oMsg As New MemoryStream
        Dim aHead(7) As Byte
        Do
            If Not ReadAll(oStream, aHead) Then Return Nothing
            nType = aHead(0)
            Dim aBody(aHead(2) * 256 + aHead(3) - 9) As Byte
            If Not ReadAll(oStream, aBody) Then Return Nothing
            oMsg.Write(aBody, 0, aBody.Length)
            If (aHead(1) And 1) = 1 Then Return oMsg.ToArray()
        Loop
    End Function

    Private Function ReadAll(ByVal oStream As Stream, ByVal aBuf() As Byte) As Boolean
        Dim nPos As Integer = 0
        While nPos < aBuf.Length
            Dim n As Integer = oStream.Read(aBuf, nPos, aBuf.Length - nPos)
            If n <= 0 Then Return False
            nPos += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular result packets of at most 4096 bytes.
    Private Sub WriteMessage(ByVal oStream As Stream, ByVal aData() As Byte)
        Dim nPos As Integer = 0
        Dim nId As Integer = 1
        Do
            Dim nLen As Integer = Math.Min(4088, aData.Length - nPos)
            Dim nLast As Integer = If(nPos + nLen >= aData.Length, 1, 0)
            oStream.Write(New Byte() {4, nLast, (nLen + 8) \ 256, (nLen + 8) Mod 256, 0, 51, nId Mod 256, 0}, 0, 8)
            oStream.Write(aData, nPos, nLen)
            nPos += nLen
            nId += 1
        Loop Until nPos >= aData.Length
    End Sub

    Private Function Login(ByVal a() As Byte, ByVal w As BinaryWriter) As SqliteConnection
        Dim sDb As String = Encoding.Unicode.GetString(a, BitConverter.ToUInt16(a, 68), BitConverter.ToUInt16(a, 70) * 2)
        If sDb = "" Then sDb = "master"
        Dim sFile As String = Path.Combine(m_DataDir, sDb & ".db")
        Dim bNew As Boolean = Not File.Exists(sFile)
        Dim oDb As New SqliteConnection("Data Source=" & sFile)
        oDb.Open()
        If bNew Then
            Using oCmd As SqliteCommand = oDb.CreateCommand()
                oCmd.CommandText = File.ReadAllText(m_Schema)
                oCmd.ExecuteNonQuery()
            End Using
        End If
        EnvChange(w, 1, BVarChar(sDb), BVarChar("master"))
        EnvChange(w, 4, BVarChar(BitConverter.ToInt32(a, 8).ToString()), BVarChar("4096"))
        EnvChange(w, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
        Dim oAck As New MemoryStream
        oAck.Write(New Byte() {1, &H74, 0, 0, 4})
        oAck.Write(BVarChar("SQLite stand-in"))
        oAck.Write(New Byte() {15, 0, 0, 0})
        Token(w, &HAD, oAck.ToArray())
        Done(w, &HFD, 0, 0, 0)
        Return oDb
    End Function

    ' Only sp_executesql is served: its first parameter is the statement, the second declares the
    ' parameters and the rest are their values.
    Private Sub Rpc(ByVal oDb As SqliteConnection, ByVal a() As Byte, ByVal w As BinaryWriter)
        ' After ALL_HEADERS: 0xFFFF, the procedure's number (10 is sp_executesql) and option flags.
        Dim p As Integer = BitConverter.ToInt32(a, 0)
        Dim nProc As Integer = If(BitConverter.ToUInt16(a, p) = &HFFFF, BitConverter.ToUInt16(a, p + 2), 0)
        p += 6
        Dim sSql As String = ""
        Dim oParams As New List(Of SqliteParameter)
        Try
            If nProc <> 10 Then Throw New NotSupportedException("Only sp_executesql is supported.")
            Dim nIndex As Integer = 0
            While p < a.Length
                Dim sName As String = Encoding.Unicode.GetString(a, p + 1, a(p) * 2)
                p += 2 + a(p) * 2
                Dim oValue As Object = ReadValue(a, p)
                If nIndex = 0 Then
                    sSql = oValue
                ElseIf nIndex > 1 Then
                    oParams.Add(New SqliteParameter(sName, oValue))
                End If
                nIndex += 1
            End While
        Catch ex As Exception
            SendError(w, ex.Message, &HFE)
            Return
        End Try
        Run(oDb, sSql, oParams, w, True)
    End Sub

    Private Function ReadValue(ByVal a() As Byte, ByRef p As Integer) As Object
        Dim nType As Byte = a(p)
        Dim n As Integer
        Select Case nType
            ' Only NVARCHAR and INTN parameters are read. SQL Server accepts every parameter type;
            ' here any other type ends the call with an error.
            Case &HE7 ' NVARCHAR: max length, collation, length, text
                n = BitConverter.ToUInt16(a, p + 8)
                p += 10
                If n = &HFFFF Then Return DBNull.Value
                p += n
                Return Encoding.Unicode.GetString(a, p - n, n)
            Case &H26 ' INTN: max length, length, value
                n = a(p + 2)
                p += 3 + n
                Select Case n
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(a(p - 1))
                    Case 2 : Return CLng(BitConverter.ToInt16(a, p - 2))
                    Case 4 : Return CLng(BitConverter.ToInt32(a, p - 4))
                    Case Else : Return BitConverter.ToInt64(a, p - 8)
                End Select
        End Select
        Throw New NotSupportedException("Parameter type 0x" & nType.ToString("X2") & " is not supported.")
    End Function

    ' After ALL_HEADERS, the request: begin (5), commit (7) or rollback (8) of a transaction, run on
    ' SQLite as BEGIN, COMMIT or ROLLBACK. The reply's ENVCHANGE carries the transaction's descriptor.
    Private Sub Transaction(ByVal oDb As SqliteConnection, ByVal a() As Byte, ByVal w As BinaryWriter)
        Dim nRequest As Integer = BitConverter.ToUInt16(a, BitConverter.ToInt32(a, 0))
        Try
            Using oCmd As SqliteCommand = oDb.CreateCommand()
                Select Case nRequest
                    Case 5 : oCmd.CommandText = "BEGIN"
                    Case 7 : oCmd.CommandText = "COMMIT"
                    Case 8 : oCmd.CommandText = "ROLLBACK"
                    Case Else : Throw New NotSupportedException("Transaction request " & nRequest & " is not supported.")
                End Select
                oCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            SendError(w, ex.Message, &HFD)
            Return
        End Try
        ' The same descriptor serves every transaction, where SQL Server hands out a distinct one
        ' for each transaction.
        Dim aDescriptor() As Byte = {8, 1, 0, 0, 0, 0, 0, 0, 0}
        If nRequest = 5 Then
            EnvChange(w, 8, aDescriptor, New Byte() {0})
        Else
            EnvChange(w, CByte(nRequest + 2), New Byte() {0}, aDescriptor)
        End If
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' SQL Server's SELECT TOP n ... becomes SQLite's SELECT ... LIMIT n.
    Private Function ToSqlite(ByVal sSql As String) As String
        ' Only a statement that starts with SELECT TOP followed by a plain number is rewritten.
        ' SQL Server also takes TOP (n) in parentheses and TOP inside subqueries, which reach
        ' SQLite unchanged here.
        Dim m As Match = Regex.Match(sSql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then Return "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
        Return sSql
    End Function

    ' Each result set goes as COLMETADATA, ROWs and DONE (DONEINPROC within sp_executesql); the
    ' last DONE (DONEPROC) carries the rows changed. A SQLite error goes as an ERROR token.
    Private Sub Run(ByVal oDb As SqliteConnection, ByVal sSql As String, ByVal oParams As List(Of SqliteParameter), ByVal w As BinaryWriter, ByVal bRpc As Boolean)
        Dim nEnd As Byte = If(bRpc, &HFE, &HFD)
        Dim oOut As New MemoryStream
        Dim wOut As New BinaryWriter(oOut)
        Try
            Using oCmd As SqliteCommand = oDb.CreateCommand()
                oCmd.CommandText = ToSqlite(sSql)
                oCmd.Parameters.AddRange(oParams)
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    Do
                        If oReader.FieldCount > 0 Then
                            Dim nRows As Integer = SendRows(oReader, wOut)
                            Done(wOut, If(bRpc, &HFF, &HFD), &H11, &HC1, nRows)
                        End If
                    Loop While oReader.NextResult()
                    Dim nChanged As Integer = oReader.RecordsAffected
                    Done(wOut, nEnd, If(nChanged >= 0, &H10, 0), 0, Math.Max(nChanged, 0))
                End Using
            End Using
            w.Write(oOut.ToArray())
        Catch ex As Exception
            SendError(w, ex.Message, nEnd)
        End Try
    End Sub

    Private Function SendRows(ByVal r As SqliteDataReader, ByVal w As BinaryWriter) As Integer
        Dim oRows As New List(Of Object())
        While r.Read()
            Dim aRow(r.FieldCount - 1) As Object
            r.GetValues(aRow)
            oRows.Add(aRow)
        End While
        ' A column whose values are all whole numbers goes as bigint, all numbers as float, and
        ' any other as nvarchar.
        Dim aType(r.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            For Each aRow As Object() In oRows
                If TypeOf aRow(i) Is Long Then
                    If aType(i) = 0 Then aType(i) = &H26
                ElseIf TypeOf aRow(i) Is Double Then
                    If aType(i) <> &HE7 Then aType(i) = &H6D
                ElseIf Not IsDBNull(aRow(i)) Then
                    aType(i) = &HE7
                End If
            Next
            If aType(i) = 0 Then aType(i) = &HE7
            w.Write(0)
            w.Write(CUShort(1))
            If aType(i) = &HE7 Then
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            Else
                w.Write(New Byte() {aType(i), 8})
            End If
            w.Write(BVarChar(r.GetName(i)))
        Next
        For Each aRow As Object() In oRows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To aRow.Length - 1
                If IsDBNull(aRow(i)) Then
                    If aType(i) = &HE7 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                ElseIf aType(i) = &H26 Then
                    w.Write(CByte(8))
                    w.Write(CLng(aRow(i)))
                ElseIf aType(i) = &H6D Then
                    w.Write(CByte(8))
                    w.Write(CDbl(aRow(i)))
                Else
                    Dim aText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(aRow(i), CultureInfo.InvariantCulture))
                    w.Write(CUShort(aText.Length))
                    w.Write(aText)
                End If
            Next
        Next
        Return oRows.Count
    End Function

    Private Sub SendError(ByVal w As BinaryWriter, ByVal sMsg As String, ByVal nEnd As Byte)
        Dim oErr As New MemoryStream
        Dim e As New BinaryWriter(oErr)
        ' Every error goes as number 50000, state 1, class 16, whatever SQLite reported, where SQL
        ' Server sends the error's own number, state and severity.
        e.Write(50000)
        e.Write(New Byte() {1, 16})
        e.Write(CUShort(sMsg.Length))
        e.Write(Encoding.Unicode.GetBytes(sMsg))
        e.Write(BVarChar("127.0.0.1"))
        e.Write(BVarChar(""))
        e.Write(1)
        Token(w, &HAA, oErr.ToArray())
        Done(w, nEnd, 2, 0, 0)
    End Sub

    Private Function BVarChar(ByVal s As String) As Byte()
        Dim aText() As Byte = Encoding.Unicode.GetBytes(s)
        Dim aRet(aText.Length) As Byte
        aRet(0) = CByte(s.Length)
        aText.CopyTo(aRet, 1)
        Return aRet
    End Function

    Private Sub Token(ByVal w As BinaryWriter, ByVal nToken As Byte, ByVal aBody() As Byte)
        w.Write(nToken)
        w.Write(CUShort(aBody.Length))
        w.Write(aBody)
    End Sub

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal nType As Byte, ByVal aNew() As Byte, ByVal aOld() As Byte)
        Token(w, &HE3, New Byte() {nType}.Concat(aNew).Concat(aOld).ToArray())
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal nToken As Byte, ByVal nStatus As Integer, ByVal nCmd As Integer, ByVal nCount As Long)
        w.Write(nToken)
        w.Write(CUShort(nStatus))
        w.Write(CUShort(nCmd))
        w.Write(nCount)
    End Sub
End Module
