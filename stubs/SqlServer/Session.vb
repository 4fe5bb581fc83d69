' Stand-in for SQL Server (see Program.vb): one client connection, served on one SQLite connection.
' Requests: pre-login, login, SQL batches, sp_executesql RPCs and begin/commit/rollback. Replies:
' result sets typed by the declared column type, row counts, and an ERROR token when SQLite refuses.
Public Class Session
    Private _Client As Net.Sockets.TcpClient
    Private _Stream As Net.Sockets.NetworkStream
    Private _Conn As SqliteConnection
    Private _Out As New MemoryStream
    Private _Tx As Long
    Private Shared Collation() As Byte = {9, 4, &HD0, 0, &H34}

    Public Sub New(ByVal Client As Net.Sockets.TcpClient, ByVal Source As String)
        _Client = Client
        _Stream = Client.GetStream()
        _Conn = New SqliteConnection(Source)
    End Sub
    Public Sub Run()
        Try
            _Conn.Open()
            Do
                Dim Type As Integer
                Dim Data() As Byte = ReadMessage(Type)
                If Data Is Nothing Then Exit Do
                Select Case Type
                    Case &H12
                        ' VERSION, ENCRYPTION 2 (none), INSTOPT, THREADID (empty), MARS; data at 26
                        W(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0)
                    ' Any login is accepted, since the request, credentials included, goes unread.
                    ' SQL Server, by contrast, authenticates the user and opens the database asked
                    ' for.
                    Case &H10
                        Dim Name As String = "SqlServer stand-in"
                        W(&HAD)
                        WShort(10 + Name.Length * 2)
                        W(1, &H74, 0, 0, 4)
                        WBVarChar(Name)
                        W(16, 0, 0, 0)
                        W(&HE3, 8, 0, 7, 5)
                        W(Collation)
                        W(0)
                        Done(&HFD, 0, 0, 0)
                    ' The batch text after its headers runs as SQLite SQL, unlike SQL Server,
                    ' which runs T-SQL.
                    Case &H1
                        Dim Start As Integer = BitConverter.ToInt32(Data, 0)
                        Execute(Encoding.Unicode.GetString(Data, Start, Data.Length - Start), New ArrayList, &HFD)
                    Case &H3
                        Rpc(Data)
                    Case &HE
                        Transaction(BitConverter.ToUInt16(Data, BitConverter.ToInt32(Data, 0)))
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            _Conn.Close()
            _Client.Close()
        End Try
    End Sub
    Private Function ReadMessage(ByRef Type As Integer) As Byte()
        Dim Msg As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFull(Header) Then Return Nothing
            Type = Header(0)
            Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
            If Not ReadFull(Body) Then Return Nothing
            Msg.Write(Body, 0, Body.Length)
            If (Header(1) And 1) = 1 Then Return Msg.ToArray
        Loop
    End Function
    Private Function ReadFull(ByVal Buf() As Byte) As Boolean
        Dim Got As Integer = 0
        While Got < Buf.Length
            Dim n As Integer = _Stream.Read(Buf, Got, Buf.Length - Got)
            If n = 0 Then Return False
            Got += n
        End While
        Return True
    End Function
    ''' <summary>
    ''' Sends the reply in packets of at most 4096 bytes, the last one marked end of message.
    ''' </summary>
    Private Sub Send()
        Dim Data() As Byte = _Out.ToArray
        _Out.SetLength(0)
        Dim Pos As Integer = 0
        Dim Id As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, Data.Length - Pos)
            Dim Last As Boolean = (Pos + n = Data.Length)
            Dim Packet(n + 7) As Byte
            Packet(0) = 4
            Packet(1) = If(Last, 1, 0)
            Packet(2) = (n + 8) >> 8
            Packet(3) = (n + 8) And 255
            Packet(6) = Id And 255
            Array.Copy(Data, Pos, Packet, 8, n)
            _Stream.Write(Packet, 0, Packet.Length)
            Pos += n
            Id += 1
            If Last Then Exit Sub
        Loop
    End Sub
    ''' <summary>
    ''' sp_executesql: the statement, its declarations, then the named parameters.
    ''' </summary>
    Private Sub Rpc(ByVal D() As Byte)
        ' The procedure id is skipped unread, so every RPC runs as sp_executesql, unlike SQL
        ' Server, which calls the procedure named.
        Dim P As Integer = BitConverter.ToInt32(D, 0) + 6
        Dim Values As New ArrayList
        While P < D.Length
            Dim NameLen As Integer = D(P)
            Values.Add(Encoding.Unicode.GetString(D, P + 1, NameLen * 2))
            P += 2 + NameLen * 2
            Values.Add(ReadValue(D, P))
        End While
        Execute(Values(1), Values.GetRange(4, Values.Count - 4), &HFE)
    End Sub
    Private Function ReadValue(ByVal D() As Byte, ByRef P As Integer) As Object
        Dim Type As Integer = D(P)
        Dim Len As Integer
        Select Case Type
            Case &HE7
                ' NVARCHAR: max length, collation, then the value, or PLP chunks for max length &HFFFF
                Dim Max As Integer = BitConverter.ToUInt16(D, P + 1)
                P += 8
                If Max = &HFFFF Then
                    Dim Total As Long = BitConverter.ToInt64(D, P)
                    P += 8
                    If Total = -1 Then Return DBNull.Value
                    Dim Chunks As New MemoryStream
                    Do
                        Len = BitConverter.ToInt32(D, P)
                        P += 4 + Len
                        If Len = 0 Then Exit Do
                        Chunks.Write(D, P - Len, Len)
                    Loop
                    Return Encoding.Unicode.GetString(Chunks.ToArray)
                End If
                Len = BitConverter.ToUInt16(D, P)
                P += 2
                If Len = &HFFFF Then Return DBNull.Value
                P += Len
                Return Encoding.Unicode.GetString(D, P - Len, Len)
            Case &H63
                ' NTEXT: max length, collation, value length, text
                Len = BitConverter.ToInt32(D, P + 10)
                P += 14 + Len
                Return Encoding.Unicode.GetString(D, P - Len, Len)
            Case Else
                ' INTN, BITN, DATETIMN: max length, then length and value
                Len = D(P + 2)
                P += 3 + Len
                If Len = 0 Then Return DBNull.Value
                If Type = &H68 Then Return D(P - 1) <> 0
                If Type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(D, P - 8)).AddMilliseconds(BitConverter.ToUInt32(D, P - 4) / 0.3)
                If Len = 2 Then Return BitConverter.ToInt16(D, P - 2)
                If Len = 4 Then Return BitConverter.ToInt32(D, P - 4)
                Return BitConverter.ToInt64(D, P - 8)
        End Select
    End Function
    Private Sub Execute(ByVal Sql As String, ByVal Params As ArrayList, ByVal DoneToken As Integer)
        Try
            Using Cmd As New SqliteCommand(Sql, _Conn)
                For i As Integer = 0 To Params.Count - 1 Step 2
                    Cmd.Parameters.AddWithValue(Params(i), Params(i + 1))
                Next
                Dim Reader As SqliteDataReader = Cmd.ExecuteReader()
                If Reader.FieldCount = 0 Then
                    Reader.Close()
                    Done(DoneToken, &H10, &HC3, Reader.RecordsAffected)
                    Exit Sub
                End If
                Dim Kinds(Reader.FieldCount - 1) As String
                W(&H81)
                WShort(Reader.FieldCount)
                For i As Integer = 0 To Reader.FieldCount - 1
                    Dim T As String = Reader.GetDataTypeName(i).ToLower
                    WInt(0)
                    WShort(1)
                    If T.Contains("smallint") Then
                        Kinds(i) = "s"
                        W(&H26, 2)
                    ElseIf T = "bit" Then
                        Kinds(i) = "b"
                        W(&H68, 1)
                    ElseIf T.Contains("date") Then
                        Kinds(i) = "d"
                        W(&H6F, 8)
                    ElseIf T.Contains("int") Then
                        Kinds(i) = "i"
                        W(&H26, 4)
                    Else
                        Kinds(i) = "n"
                        W(&HE7, &H40, &H1F)
                        W(Collation)
                    End If
                    WBVarChar(Reader.GetName(i))
                Next
                Dim Count As Long = 0
                While Reader.Read()
                    W(&HD1)
                    For i As Integer = 0 To Kinds.Length - 1
                        Dim V As Object = Reader.GetValue(i)
                        If IsDBNull(V) Then
                            If Kinds(i) = "n" Then WShort(&HFFFF) Else W(0)
                            Continue For
                        End If
                        Select Case Kinds(i)
                            Case "s"
                                W(2)
                                WShort(CShort(V))
                            Case "b"
                                W(1, If(CBool(V), 1, 0))
                            Case "d"
                                Dim Dt As DateTime = CDate(V)
                                W(8)
                                WInt((Dt.Date - New DateTime(1900, 1, 1)).Days)
                                WInt(CInt(Dt.TimeOfDay.TotalMilliseconds * 0.3))
                            Case "i"
                                W(4)
                                WInt(CInt(V))
                            Case Else
                                Dim B() As Byte = Encoding.Unicode.GetBytes(CStr(V))
                                WShort(B.Length)
                                W(B)
                        End Select
                    Next
                    Count += 1
                End While
                Reader.Close()
                Done(DoneToken, &H10, &HC1, Count)
            End Using
        Catch ex As Exception
            ' Rows already written are dropped, and every failure is sent as error 50000 at
            ' severity 16. SQL Server, by contrast, gives each error its own number and severity.
            _Out.SetLength(0)
            Refuse(ex.Message, DoneToken)
        End Try
    End Sub
    ''' <summary>
    ''' Begin (5), commit (7) or rollback (8) of the connection's one transaction.
    ''' </summary>
    Private Sub Transaction(ByVal Request As Integer)
        Try
            ' Any request other than 5 or 7 runs ROLLBACK here, while SQL Server handles further
            ' kinds of transaction request.
            Using Cmd As New SqliteCommand(If(Request = 5, "BEGIN", If(Request = 7, "COMMIT", "ROLLBACK")), _Conn)
                Cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Refuse(ex.Message, &HFD)
            Exit Sub
        End Try
        W(&HE3, 11, 0)
        If Request = 5 Then
            _Tx += 1
            W(8, 8)
            WLong(_Tx)
            W(0)
        Else
            W(If(Request = 7, 9, 10), 0, 8)
            WLong(_Tx)
        End If
        Done(&HFD, 0, 0, 0)
    End Sub
    Private Sub Refuse(ByVal Message As String, ByVal DoneToken As Integer)
        W(&HAA)
        WShort(30 + Message.Length * 2)
        WInt(50000)
        W(1, 16)
        WShort(Message.Length)
        W(Encoding.Unicode.GetBytes(Message))
        WBVarChar("stand-in")
        W(0)
        WInt(1)
        Done(DoneToken, 2, 0, 0)
    End Sub
    Private Sub Done(ByVal Token As Integer, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long)
        W(Token)
        WShort(Status)
        WShort(Command)
        WLong(Count)
    End Sub
    Private Sub W(ByVal ParamArray B() As Byte)
        _Out.Write(B, 0, B.Length)
    End Sub
    Private Sub WShort(ByVal V As Integer)
        W(BitConverter.GetBytes(CUShort(V And &HFFFF)))
    End Sub
    Private Sub WInt(ByVal V As Integer)
        W(BitConverter.GetBytes(V))
    End Sub
    Private Sub WLong(ByVal V As Long)
        W(BitConverter.GetBytes(V))
    End Sub
    Private Sub WBVarChar(ByVal S As String)
        W(S.Length)
        W(Encoding.Unicode.GetBytes(S))
    End Sub
End Class
