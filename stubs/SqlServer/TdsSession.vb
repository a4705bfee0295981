' Stands in for SQL Server for this program's runs and tests: one client connection of the TDS listener
' (MS-TDS 7.3, no encryption). It answers PRELOGIN and LOGIN7, hands SQL batches, sp_executesql calls and
' transaction requests to SQLite (SqliteBackend) and writes back result sets, row counts and errors as tokens.
Friend Class TdsSession

    Private Const PRELOGIN_MESSAGE As Byte = 18, LOGIN7_MESSAGE As Byte = 16, BATCH_MESSAGE As Byte = 1, RPC_MESSAGE As Byte = 3
    Private Const ATTENTION_MESSAGE As Byte = 6, TRANSACTION_MESSAGE As Byte = 14
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x409 with the ignore-case/kana/width flags, sort id 52
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mOut As New MemoryStream
    Private ReadOnly W As BinaryWriter
    Private mPacketSize As Integer = 4096
    Private mDatabase As String = "master"
    Private mLoginDatabase As String = "master"
    Private mBackend As SqliteBackend

    Public Sub New(Client As TcpClient)
        mClient = Client
        mStream = Client.GetStream()
        W = New BinaryWriter(mOut)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte, Reset As Boolean
                Dim Message As Byte() = ReadMessage(Type, Reset)
                If Message Is Nothing Then Exit Do
                If Reset Then
                    ' A pooled connection handed out again: back to the login's database, acknowledged
                    EnvChange(18, New Byte() {}, New Byte() {})
                    If mDatabase <> mLoginDatabase Then EnvChange(1, mLoginDatabase, mDatabase) : mDatabase = mLoginDatabase
                End If
                Select Case Type
                    Case PRELOGIN_MESSAGE : PreLoginAnswer()
                    Case LOGIN7_MESSAGE : If Not Login(Message) Then Send() : Exit Do
                    Case BATCH_MESSAGE : Batch(Message)
                    Case RPC_MESSAGE : Rpc(Message)
                    Case TRANSACTION_MESSAGE : Transaction(Message)
                    Case ATTENTION_MESSAGE : DoneToken(DONE, DONE_ATTN, 0, 0)
                    ' Bulk load (7), SSPI (17) and other message types get this error here, where
                    ' SQL Server serves them.
                    Case Else : ErrorToken(50000, "TDS message type " & Type & " is not served.") : DoneToken(DONE, DONE_ERROR, 0, 0)
                End Select
                Send()
            Loop
        Catch Ex As IOException
        Catch Ex As ObjectDisposedException
        Catch Ex As Exception
            ' A request this stand-in cannot read ends its connection only, not the server
            Console.Error.WriteLine(Ex)
        Finally
            If mBackend IsNot Nothing Then mBackend.Dispose()
            mClient.Close()
        End Try
    End Sub

#Region "Messages"
    Private Sub PreLoginAnswer()
        ' Options VERSION, ENCRYPTION (NOT_SUP: the login and all else travel in clear), INSTOPT, MARS (off)
        Dim Data As Byte() = {10, 50, &H9, &HC4, 0, 0, 2, 0, 0}
        Dim Tokens As Byte() = {0, 1, 2, 4}
        Dim Lengths As Integer() = {6, 1, 1, 1}
        Dim Offset As Integer = Tokens.Length * 5 + 1
        For i = 0 To Tokens.Length - 1
            W.Write(Tokens(i)) : WriteBigEndian16(Offset) : WriteBigEndian16(Lengths(i))
            Offset += Lengths(i)
        Next
        W.Write(CByte(&HFF))
        W.Write(Data)
    End Sub

    Private Function Login(Message As Byte()) As Boolean
        ' LOGIN7 (MS-TDS 2.2.6.4): any user and password are accepted; the requested database must be served
        Dim Requested As Integer = BitConverter.ToInt32(Message, 8)
        Dim Database As String = Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, 68), BitConverter.ToUInt16(Message, 70) * 2)
        If Database = "" Then Database = "master"
        If Not SqliteBackend.Serves(Database) Then
            ErrorToken(4060, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", Database), 11)
            DoneToken(DONE, DONE_ERROR, 0, 0)
            Return False
        End If
        mBackend = New SqliteBackend()
        EnvChange(1, Database, "master")
        mDatabase = Database : mLoginDatabase = Database
        EnvChange(7, Collation, New Byte() {})
        ' LOGINACK: TDS 7.3B and program version 10.50 (SQL Server 2008 R2), so LINQ to SQL picks its 2008 mode
        Dim ProgName As String = "Microsoft SQL Server"
        W.Write(CByte(&HAD)) : W.Write(CUShort(1 + 4 + 1 + ProgName.Length * 2 + 4))
        ' The TDS version acknowledged is 7.3B whatever the client asked for, where SQL Server
        ' answers with the lower of the client's version and its own.
        W.Write(CByte(1)) : W.Write(New Byte() {&H73, &HB, 0, 3})
        WriteBVarChar(ProgName)
        W.Write(New Byte() {10, 50, &H9, &HC4})
        If Requested >= 512 AndAlso Requested <= 32767 Then
            EnvChange(4, Requested.ToString, mPacketSize.ToString)
            mPacketSize = Requested
        End If
        DoneToken(DONE, 0, 0, 0)
        Return True
    End Function

    Private Sub Batch(Message As Byte())
        Dim Start As Integer = BitConverter.ToInt32(Message, 0)   ' ALL_HEADERS length
        WriteResults(mBackend.Run(Encoding.Unicode.GetString(Message, Start, Message.Length - Start), Nothing), False)
    End Sub

    Private Sub Rpc(Message As Byte())
        ' RPC (MS-TDS 2.2.6.6): only sp_executesql (ProcID 10, or by name), with @stmt, @params and the values
        Dim P As New PayloadReader(Message, BitConverter.ToInt32(Message, 0))
        Dim NameLength As Integer = P.UInt16()
        Dim ProcName As String = If(NameLength = &HFFFF, "procedure id " & P.UInt16(), P.Text(NameLength))
        P.UInt16()   ' option flags
        If ProcName <> "procedure id 10" AndAlso Not ProcName.ToLowerInvariant().EndsWith("sp_executesql") Then
            ErrorToken(2812, String.Format("Could not find stored procedure '{0}'.", ProcName))
            DoneToken(DONEPROC, DONE_ERROR, 0, 0)
            Return
        End If
        Dim Statement As String = Nothing
        Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim Index As Integer = 0
            While Not P.AtEnd
                Dim Name As String = P.Text(P.Byte())
                ' The flags are dropped, so an output parameter gets no RETURNVALUE token back,
                ' unlike SQL Server.
                P.Byte()   ' status flags
                Dim Value As Object = P.Value()
                ' The @params declaration (the second value) is skipped, so each value keeps the
                ' type it was sent with, where SQL Server converts it to the type declared there.
                If Index = 0 Then Statement = CStr(Value) Else If Index > 1 Then Values(Name) = Value
                Index += 1
            End While
        Catch Ex As NotSupportedException
            ErrorToken(8016, Ex.Message)
            DoneToken(DONEPROC, DONE_ERROR, 0, 0)
            Return
        End Try
        WriteResults(mBackend.Run(Statement, Values), True)
    End Sub

    Private Sub Transaction(Message As Byte())
        ' Transaction manager request (MS-TDS 2.2.6.9): begin (5), commit (7) and rollback (8) of a local transaction
        Dim Request As Integer = BitConverter.ToUInt16(Message, BitConverter.ToInt32(Message, 0))
        ' One fixed descriptor stands for every transaction, where SQL Server hands out a
        ' descriptor per transaction; the isolation level and name in the request are not read.
        Dim Descriptor As Byte() = BitConverter.GetBytes(1L)
        Dim Sql As String = Nothing, Change As Byte
        Select Case Request
            Case 5 : Sql = "BEGIN" : Change = 8
            Case 7 : Sql = "COMMIT" : Change = 9
            Case 8 : Sql = "ROLLBACK" : Change = 10
        End Select
        Dim Failure As Result = If(Sql Is Nothing, New Result With {.ErrorNumber = 50000, .ErrorText = "Transaction request " & Request & " is not served."}, mBackend.Run(Sql, Nothing)(0))
        If Failure.ErrorText IsNot Nothing Then
            ErrorToken(Failure.ErrorNumber, Failure.ErrorText)
            DoneToken(DONE, DONE_ERROR, 0, 0)
            Return
        End If
        If Change = 8 Then EnvChange(Change, Descriptor, New Byte() {}) Else EnvChange(Change, New Byte() {}, Descriptor)
        DoneToken(DONE, 0, 0, 0)
    End Sub
#End Region

#Region "Tokens"
    Private Sub WriteResults(Results As List(Of Result), InProc As Boolean)
        Dim Failed As Boolean = False
        For i = 0 To Results.Count - 1
            Dim R As Result = Results(i)
            Dim Status As Integer = If(InProc OrElse i < Results.Count - 1, DONE_MORE, 0)
            If R.ErrorText IsNot Nothing Then
                ErrorToken(R.ErrorNumber, R.ErrorText)
                DoneToken(If(InProc, DONEINPROC, DONE), Status Or DONE_ERROR, 0, 0)
                Failed = True
                Continue For
            End If
            If R.Database IsNot Nothing Then
                EnvChange(1, R.Database, mDatabase)
                mDatabase = R.Database
            End If
            If R.Columns IsNot Nothing Then WriteRows(R)
            If R.Count >= 0 Then Status = Status Or DONE_COUNT
            DoneToken(If(InProc, DONEINPROC, DONE), Status, R.CurCmd, Math.Max(R.Count, 0))
        Next
        If InProc Then
            W.Write(CByte(&H79)) : W.Write(If(Failed, 1, 0))   ' RETURNSTATUS
            DoneToken(DONEPROC, If(Failed, DONE_ERROR, 0), 0, 0)
        End If
    End Sub

    Private Sub WriteRows(R As Result)
        ' COLMETADATA (0x81), then one ROW (0xD1) per row
        W.Write(CByte(&H81)) : W.Write(CUShort(R.Columns.Count))
        For Each C As Column In R.Columns
            ' Every column is described as nullable, where SQL Server flags a NOT NULL column as
            ' not nullable.
            W.Write(0) : W.Write(CUShort(1))   ' user type, flags: nullable
            W.Write(C.Type)
            If C.Type = Column.NVARCHAR Then
                W.Write(CUShort(If(C.Size < 0, &HFFFF, C.Size)))
                W.Write(Collation)
            Else
                W.Write(CByte(C.Size))
            End If
            WriteBVarChar(C.Name)
        Next
        For Each Row As Object() In R.Rows
            W.Write(CByte(&HD1))
            For i = 0 To Row.Length - 1
                WriteValue(R.Columns(i), Row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(C As Column, Value As Object)
        Dim Null As Boolean = Value Is Nothing OrElse TypeOf Value Is DBNull
        Select Case C.Type
            Case Column.NVARCHAR
                If C.Size < 0 Then
                    ' PLP: total length, one chunk, terminator
                    If Null Then W.Write(-1L) : Return
                    Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Column.AsText(Value))
                    W.Write(CLng(Bytes.Length))
                    If Bytes.Length > 0 Then W.Write(Bytes.Length) : W.Write(Bytes)
                    W.Write(0)
                ElseIf Null Then
                    W.Write(CUShort(&HFFFF))
                Else
                    Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Column.AsText(Value))
                    W.Write(CUShort(Bytes.Length)) : W.Write(Bytes)
                End If
                Return
        End Select
        If Null Then W.Write(CByte(0)) : Return
        W.Write(CByte(C.Size))
        Select Case C.Type
            Case Column.INTN
                Dim Number As Long = Convert.ToInt64(Value)
                W.Write(BitConverter.GetBytes(Number), 0, C.Size)
            Case Column.BITN
                W.Write(CByte(If(Convert.ToBoolean(Value), 1, 0)))
            Case Column.FLTN
                W.Write(Convert.ToDouble(Value))
            Case Column.DATETIMN
                ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim Time As Date = If(TypeOf Value Is Date, CDate(Value), Date.Parse(Column.AsText(Value), Globalization.CultureInfo.InvariantCulture))
                W.Write(CInt((Time.Date - New Date(1900, 1, 1)).TotalDays))
                W.Write(CInt(Math.Round(Time.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
        End Select
    End Sub

    Private Sub DoneToken(Token As Byte, Status As Integer, CurCmd As Integer, Count As Long)
        W.Write(Token) : W.Write(CUShort(Status)) : W.Write(CUShort(CurCmd)) : W.Write(Count)
    End Sub

    ''' <summary>
    ''' Errors other than the failed login get severity 16, where SQL Server gives some of these
    ''' numbers another one (2627 is 14, 102 is 15).
    ''' </summary>
    Private Sub ErrorToken(Number As Integer, Message As String, Optional Severity As Byte = 16)
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + 1 + 4))
        W.Write(Number) : W.Write(CByte(1)) : W.Write(Severity)
        W.Write(CUShort(Message.Length)) : W.Write(Encoding.Unicode.GetBytes(Message))
        W.Write(CByte(0)) : W.Write(CByte(0))   ' server and procedure names
        W.Write(1)                               ' line number
    End Sub

    Private Sub EnvChange(Type As Byte, NewValue As String, OldValue As String)
        W.Write(CByte(&HE3)) : W.Write(CUShort(3 + (NewValue.Length + OldValue.Length) * 2))
        W.Write(Type) : WriteBVarChar(NewValue) : WriteBVarChar(OldValue)
    End Sub

    Private Sub EnvChange(Type As Byte, NewValue As Byte(), OldValue As Byte())
        W.Write(CByte(&HE3)) : W.Write(CUShort(3 + NewValue.Length + OldValue.Length))
        W.Write(Type) : W.Write(CByte(NewValue.Length)) : W.Write(NewValue) : W.Write(CByte(OldValue.Length)) : W.Write(OldValue)
    End Sub

    Private Sub WriteBVarChar(Text As String)
        W.Write(CByte(Text.Length)) : W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Sub WriteBigEndian16(Value As Integer)
        W.Write(CByte(Value >> 8)) : W.Write(CByte(Value And &HFF))
    End Sub
#End Region

#Region "Packets"
    Private Function ReadMessage(ByRef Type As Byte, ByRef Reset As Boolean) As Byte()
        ' Packets (8-byte header: type, status, big-endian length, spid, id, window) up to the one marked EOM
        Dim Data As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFully(Header) Then Return Nothing
            Type = Header(0)
            If (Header(1) And 8) <> 0 Then Reset = True
            Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
            If Not ReadFully(Body) Then Return Nothing
            Data.Write(Body, 0, Body.Length)
        Loop While (Header(1) And 1) = 0
        Return Data.ToArray()
    End Function

    Private Function ReadFully(Buffer As Byte()) As Boolean
        Dim Count As Integer = 0
        While Count < Buffer.Length
            Dim Got As Integer = mStream.Read(Buffer, Count, Buffer.Length - Count)
            If Got <= 0 Then Return False
            Count += Got
        End While
        Return True
    End Function

    Private Sub Send()
        ' Tabular result (type 4) packets of the negotiated size, the last one marked EOM
        Dim Data As Byte() = mOut.ToArray()
        mOut.SetLength(0)
        If Data.Length = 0 Then Return
        Dim Position As Integer = 0, PacketId As Integer = 1
        Do
            Dim Length As Integer = Math.Min(mPacketSize - 8, Data.Length - Position)
            Dim Last As Boolean = Position + Length >= Data.Length
            ' The SPID bytes stay 0 in every packet, where SQL Server writes the session's process
            ' id there.
            Dim Header As Byte() = {4, CByte(If(Last, 1, 0)), CByte((Length + 8) >> 8), CByte((Length + 8) And &HFF), 0, 0, CByte(PacketId And &HFF), 0}
            mStream.Write(Header, 0, 8)
            mStream.Write(Data, Position, Length)
            Position += Length : PacketId += 1
        Loop Until Position >= Data.Length
    End Sub
#End Region

End Class

''' <summary>
''' Reads the values of an RPC request: parameter names and the types SqlClient sends (MS-TDS TYPE_INFO).
''' </summary>
Friend Class PayloadReader
    Private ReadOnly mData As Byte()
    Private mPosition As Integer

    Public Sub New(Data As Byte(), Start As Integer)
        mData = Data : mPosition = Start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return mPosition >= mData.Length
        End Get
    End Property

    Public Function Bytes(Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        Array.Copy(mData, mPosition, Result, 0, Count)
        mPosition += Count
        Return Result
    End Function

    Public Function [Byte]() As Integer
        mPosition += 1
        Return mData(mPosition - 1)
    End Function

    Public Function UInt16() As Integer
        mPosition += 2
        Return BitConverter.ToUInt16(mData, mPosition - 2)
    End Function

    Public Function Int32() As Integer
        mPosition += 4
        Return BitConverter.ToInt32(mData, mPosition - 4)
    End Function

    Public Function Text(Characters As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(Characters * 2))
    End Function

    Public Function Value() As Object
        Dim Type As Integer = [Byte]()
        Select Case Type
            Case &H26, &H68, &H6D, &H6F   ' INTN, BITN, FLTN, DATETIMN
                [Byte]()
                Dim Length As Integer = [Byte]()
                If Length = 0 Then Return DBNull.Value
                Dim B As Byte() = Bytes(Length)
                Select Case Type
                    Case &H26
                        Select Case Length
                            Case 1 : Return CInt(B(0))
                            Case 2 : Return BitConverter.ToInt16(B, 0)
                            Case 4 : Return BitConverter.ToInt32(B, 0)
                            Case Else : Return BitConverter.ToInt64(B, 0)
                        End Select
                    Case &H68 : Return If(B(0) <> 0, 1, 0)
                    Case &H6D : Return If(Length = 4, CDbl(BitConverter.ToSingle(B, 0)), BitConverter.ToDouble(B, 0))
                    Case Else
                        If Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(B, 0)).AddMinutes(BitConverter.ToUInt16(B, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(B, 0)).AddTicks(CLng(Math.Round(BitConverter.ToInt32(B, 4) * TimeSpan.TicksPerSecond / 300.0)))
                End Select
            Case &HE7, &HEF, &HA7, &HAF   ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim MaxLength As Integer = UInt16()
                Bytes(5)   ' collation
                Dim Data As Byte()
                If MaxLength = &HFFFF Then
                    Data = PartiallyLengthPrefixed()
                Else
                    Dim Length As Integer = UInt16()
                    Data = If(Length = &HFFFF, Nothing, Bytes(Length))
                End If
                If Data Is Nothing Then Return DBNull.Value
                ' Single-byte values are read as code page 1252 whatever collation came with them,
                ' where SQL Server uses that collation's code page.
                Return If(Type = &HE7 OrElse Type = &HEF, Encoding.Unicode.GetString(Data), Encoding.GetEncoding(1252).GetString(Data))
            Case &H63   ' NTEXT (a long @stmt)
                Int32() : Bytes(5)
                Dim Length As Integer = Int32()
                If Length < 0 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Bytes(Length))
        End Select
        ' Other types SqlClient can send, such as decimal, varbinary, uniqueidentifier and
        ' datetime2, stop the call here with error 8016, where SQL Server accepts them.
        Throw New NotSupportedException(String.Format("Parameter type 0x{0:X2} is not served.", Type))
    End Function

    Private Function PartiallyLengthPrefixed() As Byte()
        ' PLP: 8-byte total length (all ones for NULL), then chunks with 4-byte lengths up to a zero chunk
        mPosition += 8
        If BitConverter.ToInt64(mData, mPosition - 8) = -1 Then Return Nothing
        Dim Data As New MemoryStream
        Do
            Dim Length As Integer = Int32()
            If Length = 0 Then Exit Do
            Data.Write(Bytes(Length), 0, Length)
        Loop
        Return Data.ToArray()
    End Function
End Class
