' Stand-in for Microsoft SQL Server, which can't be had on this machine. It listens on 127.0.0.1,
' speaks the part of TDS 7.4 that System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7,
' SQL batches, sp_executesql RPC calls) and hands every statement on to a SQLite file through
' Mono.Data.Sqlite. Run: SqlServer.exe <port> <sqlite file> [file.sql ...]
Public Module SqlServer
    ''' <summary>
    ''' All client connections share this single SQLite connection, serialized by the SyncLock in
    ''' RunBatch, whereas SQL Server gives each connection its own session.
    ''' </summary>
    Private Db As DbConnection
    Private SetOption As New RegularExpressions.Regex("SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegularExpressions.RegexOptions.IgnoreCase)

    Sub Main(ByVal Args() As String)
        Dim SqlFiles(Args.Length - 3) As String
        Array.Copy(Args, 2, SqlFiles, 0, SqlFiles.Length)
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Start(CInt(Args(0)), Args(1), SqlFiles))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal Port As Integer, ByVal DbFile As String, ByVal SqlFiles() As String) As Integer
        Db = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection
        Db.ConnectionString = "Data Source=" & DbFile
        Db.Open()
        For Each SqlFile As String In SqlFiles
            Dim cmd As DbCommand = Db.CreateCommand
            cmd.CommandText = File.ReadAllText(SqlFile)
            cmd.ExecuteNonQuery()
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Acceptor As New Threading.Thread(Sub()
                                                 Do
                                                     Dim Client As TcpClient = Listener.AcceptTcpClient
                                                     Dim Worker As New Threading.Thread(Sub() Serve(Client))
                                                     Worker.IsBackground = True
                                                     Worker.Start()
                                                 Loop
                                             End Sub)
        Acceptor.IsBackground = True
        Acceptor.Start()
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Dim S As NetworkStream = Client.GetStream
        Dim MsgType As Integer
        Dim Data As Byte()
        Dim FmtOnly As Boolean = False, Browse As Boolean = False
        Try
            Do
                Data = ReadMessage(S, MsgType)
                If Data Is Nothing Then Exit Do
                Dim W As New BinaryWriter(New MemoryStream)
                Try
                    Select Case MsgType
                        Case &H12
                            W.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            ' Any LOGIN7 message is acknowledged without reading the user name or
                            ' password, whereas SQL Server rejects bad credentials.
                            WriteLoginAck(W)
                        Case &H1
                            RunBatch(Encoding.Unicode.GetString(Data, BitConverter.ToInt32(Data, 0), Data.Length - BitConverter.ToInt32(Data, 0)), Nothing, W, FmtOnly, Browse)
                        Case &H3
                            RunRpc(Data, W, FmtOnly, Browse)
                        Case Else
                            WriteDone(W, &H20, 0, 0)
                    End Select
                Catch ex As Exception
                    ' Every failure is reported as error 50000, severity 16, carrying the .NET
                    ' exception message, instead of SQL Server's own error numbers.
                    WriteError(W, ex.Message)
                    WriteDone(W, 2, 0, 0)
                End Try
                SendMessage(S, CType(W.BaseStream, MemoryStream).ToArray)
            Loop
        Catch ex As IOException
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByVal S As Stream, ByRef MsgType As Integer) As Byte()
        Dim Msg As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFully(S, Header) Then Return Nothing
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadFully(S, Body) Then Return Nothing
            Msg.Write(Body, 0, Body.Length)
            MsgType = Header(0)
        Loop Until (Header(1) And 1) = 1
        Return Msg.ToArray
    End Function

    Private Function ReadFully(ByVal S As Stream, ByVal Buffer As Byte()) As Boolean
        Dim Done As Integer = 0, N As Integer
        While Done < Buffer.Length
            N = S.Read(Buffer, Done, Buffer.Length - Done)
            If N <= 0 Then Return False
            Done += N
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal S As Stream, ByVal Msg As Byte())
        Dim Offset As Integer = 0, Size As Integer, PacketId As Integer = 1
        Do
            Size = Math.Min(4088, Msg.Length - Offset)
            Dim Packet(Size + 7) As Byte
            Packet(0) = 4
            Packet(1) = If(Offset + Size = Msg.Length, 1, 0)
            Packet(2) = CByte((Size + 8) \ 256)
            Packet(3) = CByte((Size + 8) Mod 256)
            Packet(6) = CByte(PacketId Mod 256)
            Array.Copy(Msg, Offset, Packet, 8, Size)
            S.Write(Packet, 0, Packet.Length)
            Offset += Size
            PacketId += 1
        Loop While Offset < Msg.Length
    End Sub

    Private Sub WriteBVarchar(ByVal W As BinaryWriter, ByVal S As String)
        W.Write(CByte(S.Length))
        W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Private Sub WriteUsVarchar(ByVal W As BinaryWriter, ByVal S As String)
        W.Write(CUShort(S.Length))
        W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Private Sub WriteToken(ByVal W As BinaryWriter, ByVal Token As Byte, ByVal Content As BinaryWriter)
        Dim Bytes As Byte() = CType(Content.BaseStream, MemoryStream).ToArray
        W.Write(Token)
        W.Write(CUShort(Bytes.Length))
        W.Write(Bytes)
    End Sub

    Private Sub WriteDone(ByVal W As BinaryWriter, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        W.Write(CByte(&HFD))
        W.Write(CUShort(Status))
        W.Write(CUShort(CurCmd))
        W.Write(Count)
    End Sub

    Private Sub WriteLoginAck(ByVal W As BinaryWriter)
        Dim T As New BinaryWriter(New MemoryStream)
        T.Write(CByte(1))
        WriteBVarchar(T, "master")
        WriteBVarchar(T, "master")
        WriteToken(W, &HE3, T)
        T = New BinaryWriter(New MemoryStream)
        T.Write(New Byte() {7, 5, 9, 4, &HD0, 0, 52, 0})
        WriteToken(W, &HE3, T)
        T = New BinaryWriter(New MemoryStream)
        T.Write(CByte(4))
        WriteBVarchar(T, "4096")
        WriteBVarchar(T, "4096")
        WriteToken(W, &HE3, T)
        T = New BinaryWriter(New MemoryStream)
        T.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarchar(T, "SQL Server stand-in")
        T.Write(New Byte() {11, 0, 0, 0})
        WriteToken(W, &HAD, T)
        WriteDone(W, 0, 0, 0)
    End Sub

    Private Sub WriteError(ByVal W As BinaryWriter, ByVal Message As String)
        Dim T As New BinaryWriter(New MemoryStream)
        T.Write(50000)
        T.Write(CByte(1))
        T.Write(CByte(16))
        WriteUsVarchar(T, Message)
        WriteBVarchar(T, "")
        WriteBVarchar(T, "")
        T.Write(1)
        WriteToken(W, &HAA, T)
    End Sub

    ''' <summary>
    ''' Apart from removing SET FMTONLY and SET NO_BROWSETABLE, statement text goes to SQLite
    ''' unchanged, so T-SQL that SQLite does not accept fails here although SQL Server would run it.
    ''' </summary>
    Private Sub RunBatch(ByVal Sql As String, ByVal Params As List(Of DbParameter), ByVal W As BinaryWriter, ByRef FmtOnly As Boolean, ByRef Browse As Boolean)
        Dim Position As Integer = 0
        SyncLock Db
            For Each Match As RegularExpressions.Match In SetOption.Matches(Sql)
                Execute(Sql.Substring(Position, Match.Index - Position), Params, W, FmtOnly, Browse)
                If Match.Groups(1).Value.ToUpper = "FMTONLY" Then
                    FmtOnly = (Match.Groups(2).Value.ToUpper = "ON")
                Else
                    Browse = (Match.Groups(2).Value.ToUpper = "ON")
                End If
                Position = Match.Index + Match.Length
            Next
            Execute(Sql.Substring(Position), Params, W, FmtOnly, Browse)
        End SyncLock
        WriteDone(W, 0, 0, 0)
    End Sub

    Private Sub Execute(ByVal Sql As String, ByVal Params As List(Of DbParameter), ByVal W As BinaryWriter, ByVal FmtOnly As Boolean, ByVal Browse As Boolean)
        Dim I As Integer
        Dim Rows As Long
        If Sql.Trim = "" Then Exit Sub
        Dim cmd As DbCommand = Db.CreateCommand
        cmd.CommandText = Sql
        If Params IsNot Nothing Then
            For Each P As DbParameter In Params
                cmd.Parameters.Add(P)
            Next
        End If
        Using R As DbDataReader = cmd.ExecuteReader
            If R.FieldCount = 0 Then
                WriteDone(W, &H11, &HC3, R.RecordsAffected)
                Exit Sub
            End If
            Dim Types(R.FieldCount - 1) As Type
            W.Write(CByte(&H81))
            W.Write(CUShort(R.FieldCount))
            For I = 0 To R.FieldCount - 1
                Types(I) = R.GetFieldType(I)
                W.Write(0)
                W.Write(CUShort(9))
                Select Case Type.GetTypeCode(Types(I))
                    Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte
                        W.Write(New Byte() {&H26, 4})
                    Case TypeCode.Int64
                        W.Write(New Byte() {&H26, 8})
                    Case TypeCode.Boolean
                        W.Write(New Byte() {&H68, 1})
                    ' Decimal and Single columns are sent as 8-byte float, not as SQL Server's
                    ' decimal or real types, so their values pass through Double.
                    Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                        W.Write(New Byte() {&H6D, 8})
                    ' Every other column type, dates included, is sent as nvarchar text, where SQL
                    ' Server would send its native type.
                    Case Else
                        Types(I) = GetType(String)
                        W.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, 52})
                End Select
                WriteBVarchar(W, R.GetName(I))
            Next
            If Browse Then WriteBrowseInfo(W, R.GetSchemaTable)
            While (Not FmtOnly) AndAlso R.Read
                W.Write(CByte(&HD1))
                For I = 0 To R.FieldCount - 1
                    WriteValue(W, Types(I), R.GetValue(I))
                Next
                Rows += 1
            End While
            WriteDone(W, &H11, &HC1, Rows)
        End Using
    End Sub

    Private Sub WriteBrowseInfo(ByVal W As BinaryWriter, ByVal Schema As DataTable)
        Dim Tables As New List(Of String)
        Dim T As New BinaryWriter(New MemoryStream)
        For Each Row As DataRow In Schema.Rows
            If Not IsDBNull(Row("BaseTableName")) AndAlso Not Tables.Contains(Row("BaseTableName")) Then Tables.Add(Row("BaseTableName"))
        Next
        For Each Table As String In Tables
            T.Write(CByte(1))
            WriteUsVarchar(T, Table)
        Next
        WriteToken(W, &HA4, T)
        T = New BinaryWriter(New MemoryStream)
        For Each Row As DataRow In Schema.Rows
            T.Write(CByte(CInt(Row("ColumnOrdinal")) + 1))
            If IsDBNull(Row("BaseTableName")) Then
                T.Write(New Byte() {0, 4})
            Else
                T.Write(CByte(Tables.IndexOf(Row("BaseTableName")) + 1))
                T.Write(CByte(If(Row("IsKey") Is DBNull.Value OrElse Not CBool(Row("IsKey")), 0, 8)))
            End If
        Next
        WriteToken(W, &HA5, T)
    End Sub

    Private Sub WriteValue(ByVal W As BinaryWriter, ByVal ColumnType As Type, ByVal Value As Object)
        If IsDBNull(Value) AndAlso ColumnType Is GetType(String) Then
            W.Write(&HFFFFUS)
        ElseIf IsDBNull(Value) Then
            W.Write(CByte(0))
        Else
            Select Case Type.GetTypeCode(ColumnType)
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte
                    W.Write(CByte(4))
                    W.Write(Convert.ToInt32(Value))
                Case TypeCode.Int64
                    W.Write(CByte(8))
                    W.Write(Convert.ToInt64(Value))
                Case TypeCode.Boolean
                    W.Write(CByte(1))
                    W.Write(Convert.ToBoolean(Value))
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    W.Write(CByte(8))
                    W.Write(Convert.ToDouble(Value))
                Case Else
                    Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                    W.Write(CUShort(Bytes.Length))
                    W.Write(Bytes)
            End Select
        End If
    End Sub

    Private Sub RunRpc(ByVal Data As Byte(), ByVal W As BinaryWriter, ByRef FmtOnly As Boolean, ByRef Browse As Boolean)
        Dim P As Integer = BitConverter.ToInt32(Data, 0)
        Dim Values As New List(Of DbParameter)
        If BitConverter.ToUInt16(Data, P) = &HFFFFUS Then
            P += 4
        Else
            P += 2 + BitConverter.ToUInt16(Data, P) * 2
        End If
        P += 2
        While P < Data.Length
            Dim Param As DbParameter = Db.CreateCommand.CreateParameter
            Param.ParameterName = Encoding.Unicode.GetString(Data, P + 1, Data(P) * 2)
            P += 2 + Data(P) * 2
            Param.Value = ReadValue(Data, P)
            Values.Add(Param)
        End While
        ' The procedure named in the RPC is ignored: the first parameter is run as SQL and the
        ' second is dropped, as sp_executesql does, whereas SQL Server would run whatever
        ' procedure is named.
        Dim Sql As String = Values(0).Value
        Values.RemoveRange(0, Math.Min(2, Values.Count))
        RunBatch(Sql, Values, W, FmtOnly, Browse)
    End Sub

    Private Function ReadValue(ByVal Data As Byte(), ByRef P As Integer) As Object
        Dim TypeId As Byte = Data(P)
        Dim Length As Integer
        Select Case TypeId
            Case &H26, &H68, &H6D
                Length = Data(P + 2)
                P += 3 + Length
                If Length = 0 Then Return DBNull.Value
                If TypeId = &H68 Then Return Data(P - 1) <> 0
                If TypeId = &H6D AndAlso Length = 4 Then Return CDbl(BitConverter.ToSingle(Data, P - 4))
                If TypeId = &H6D Then Return BitConverter.ToDouble(Data, P - 8)
                If Length = 8 Then Return BitConverter.ToInt64(Data, P - 8)
                If Length = 4 Then Return BitConverter.ToInt32(Data, P - 4)
                If Length = 2 Then Return CInt(BitConverter.ToInt16(Data, P - 2))
                Return CInt(Data(P - 1))
            Case &HE7, &HEF
                Dim MaxLength As Integer = BitConverter.ToUInt16(Data, P + 1)
                P += 8
                If MaxLength <> &HFFFF Then
                    Length = BitConverter.ToUInt16(Data, P)
                    P += 2 + If(Length = &HFFFF, 0, Length)
                    If Length = &HFFFF Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(Data, P - Length, Length)
                End If
                P += 8
                If BitConverter.ToInt64(Data, P - 8) = -1 Then Return DBNull.Value
                Dim Text As New StringBuilder
                Do
                    Length = BitConverter.ToInt32(Data, P)
                    P += 4 + Length
                    Text.Append(Encoding.Unicode.GetString(Data, P - Length, Length))
                Loop While Length > 0
                Return Text.ToString
            Case Else
                Throw New NotSupportedException("TDS type " & TypeId & " is not supported by the stand-in")
        End Select
    End Function
End Module
