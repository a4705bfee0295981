' Stands in for SQL Server for this program's runs and tests: runs the T-SQL that reaches the TDS listener on
' SQLite (Mono.Data.Sqlite, one connection per client connection), rewriting only what the program's queries
' use, and describes each result column with the SQL Server type of its declared column type.
Friend Class Column
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F, NVARCHAR As Byte = &HE7
    Public Name As String
    Public Type As Byte
    Public Size As Integer   ' bytes; -1 for nvarchar(max)

    ''' <summary>
    ''' Declared types: char/text types are nvarchar (n, or max above 4000 or without a length), bit is bit,
    ''' tinyint/smallint/int/bigint are int of 1/2/4/8 bytes, float/real/double are float, date types are datetime.
    ''' Columns without a declared type (expressions such as COUNT(*)) take the type of their values: integers are
    ''' int (bigint when a value needs it), reals float, dates datetime, anything else nvarchar(max).
    ''' </summary>
    Public Sub New(Name As String, Declared As String, ValueType As Type, Values As IEnumerable(Of Object))
        Me.Name = Name
        Dim D As String = Declared.ToUpperInvariant()
        If D.Contains("CHAR") OrElse D.Contains("TEXT") OrElse D.Contains("CLOB") Then
            Dim Length As Match = Regex.Match(D, "\(\s*(\d+)\s*\)")
            SetType(NVARCHAR, If(Length.Success AndAlso CLng(Length.Groups(1).Value) <= 4000, CInt(Length.Groups(1).Value) * 2, -1))
        ElseIf D.StartsWith("BIT") Then
            SetType(BITN, 1)
        ElseIf D.Contains("INT") Then
            SetType(INTN, If(D.StartsWith("BIGINT"), 8, If(D.StartsWith("SMALLINT"), 2, If(D.StartsWith("TINYINT"), 1, 4))))
        ElseIf D.Contains("FLOA") OrElse D.Contains("REAL") OrElse D.Contains("DOUB") Then
            SetType(FLTN, 8)
        ElseIf D.Contains("DATE") OrElse D.Contains("TIME") Then
            SetType(DATETIMN, 8)
        ElseIf D <> "" Then
            SetType(NVARCHAR, -1)
        Else
            Dim Sample As Object = Values.FirstOrDefault(Function(V) Not TypeOf V Is DBNull)
            Dim T As Type = If(Sample Is Nothing, ValueType, Sample.GetType())
            If T Is GetType(Long) OrElse T Is GetType(Integer) OrElse T Is GetType(Short) OrElse T Is GetType(Byte) Then
                SetType(INTN, If(Values.All(Function(V) TypeOf V Is DBNull OrElse (CLng(V) >= Integer.MinValue AndAlso CLng(V) <= Integer.MaxValue)), 4, 8))
            ElseIf T Is GetType(Double) OrElse T Is GetType(Single) Then
                SetType(FLTN, 8)
            ElseIf T Is GetType(Boolean) Then
                SetType(BITN, 1)
            ElseIf T Is GetType(Date) Then
                SetType(DATETIMN, 8)
            Else
                SetType(NVARCHAR, -1)
            End If
        End If
    End Sub

    Private Sub SetType(Type As Byte, Size As Integer)
        Me.Type = Type : Me.Size = Size
    End Sub

    Public Shared Function AsText(Value As Object) As String
        If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf Value Is Byte() Then Return Encoding.UTF8.GetString(CType(Value, Byte()))
        Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' What one statement gave: a result set (Columns and Rows), a row count (Count, -1 for none), a database
''' switch, or an error.
''' </summary>
Friend Class Result
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public CurCmd As Integer
    Public Database As String
    Public ErrorNumber As Integer
    Public ErrorText As String
End Class

Friend Class SqliteBackend : Implements IDisposable
    Public Shared DbFile As String
    Public Shared Catalog As String
    Private ReadOnly mConnection As SqliteConnection

    ''' <summary>
    ''' Waits for other connections' locks as SQL Server would, and enforces REFERENCES as SQL Server does.
    ''' </summary>
    Public Sub New()
        mConnection = New SqliteConnection("Data Source=" & DbFile)
        mConnection.Open()
        Using Cmd As New SqliteCommand("PRAGMA busy_timeout = 10000; PRAGMA foreign_keys = ON", mConnection)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The server holds master and the catalog named after the database file; both are that one SQLite file.
    ''' </summary>
    Public Shared Function Serves(Database As String) As Boolean
        Return String.Equals(Database, "master", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Database, Catalog, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs a batch statement by statement (split at top-level semicolons) and stops at the first error.
    ''' </summary>
    Public Function Run(Batch As String, Values As Dictionary(Of String, Object)) As List(Of Result)
        Dim Results As New List(Of Result)
        For Each Statement In SplitBatch(Batch)
            Results.Add(RunStatement(Statement, Values))
            If Results.Last().ErrorText IsNot Nothing Then Exit For
        Next
        If Results.Count = 0 Then Results.Add(New Result)
        Return Results
    End Function

    Private Function RunStatement(Statement As String, Values As Dictionary(Of String, Object)) As Result
        Dim R As New Result
        Dim Verb As String = Regex.Match(Statement, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        Select Case Verb
            Case "SET"
                ' Session options (SET NOCOUNT, SET TRANSACTION ISOLATION LEVEL, ...): SQLite has none of them
                Return R
            Case "USE"
                ' The database switch of SqlConnection.ChangeDatabase, which DataContext.DatabaseExists uses
                Dim Name As String = Regex.Match(Statement, "^\s*USE\s+\[?([^\];]+)", RegexOptions.IgnoreCase).Groups(1).Value.Trim()
                If Serves(Name) Then R.Database = Name : Return R
                R.ErrorNumber = 911
                R.ErrorText = String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", Name)
                Return R
        End Select
        Try
            Using Cmd As New SqliteCommand(Rewrite(Statement), mConnection)
                If Values IsNot Nothing Then
                    For Each Value In Values
                        If Regex.IsMatch(Cmd.CommandText, Regex.Escape(Value.Key) & "\b", RegexOptions.IgnoreCase) Then Cmd.Parameters.Add(New SqliteParameter(Value.Key, Value.Value))
                    Next
                End If
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    If Reader.FieldCount > 0 Then
                        While Reader.Read()
                            Dim Row(Reader.FieldCount - 1) As Object
                            Reader.GetValues(Row)
                            R.Rows.Add(Row)
                        End While
                        R.Columns = New List(Of Column)
                        For i = 0 To Reader.FieldCount - 1
                            Dim Index As Integer = i
                            R.Columns.Add(New Column(Reader.GetName(i), Reader.GetDataTypeName(i), Reader.GetFieldType(i), R.Rows.Select(Function(Row) Row(Index))))
                        Next
                        R.Count = R.Rows.Count : R.CurCmd = &HC1
                    ElseIf Verb = "INSERT" OrElse Verb = "UPDATE" OrElse Verb = "DELETE" Then
                        R.Count = Reader.RecordsAffected
                        R.CurCmd = If(Verb = "INSERT", &HC3, If(Verb = "UPDATE", &HC5, &HC4))
                    End If
                End Using
            End Using
        Catch Ex As Exception
            ' SQLite's own message; the number is the SQL Server one for the same fault where there is one
            Dim Message As String = Ex.Message.Replace(vbCrLf, ": ").Replace(vbLf, ": ")
            R.ErrorText = Message
            R.ErrorNumber = 50000
            If Message.Contains("UNIQUE constraint") Then R.ErrorNumber = 2627
            If Message.Contains("NOT NULL constraint") Then R.ErrorNumber = 515
            If Message.Contains("FOREIGN KEY constraint") Then R.ErrorNumber = 547
            If Message.Contains("no such table") Then R.ErrorNumber = 208
            If Message.Contains("no such column") Then R.ErrorNumber = 207
            If Message.Contains("syntax error") Then R.ErrorNumber = 102
        End Try
        Return R
    End Function

    ''' <summary>
    ''' The T-SQL rewritten for SQLite, outside string literals (comments are dropped): SELECT TOP (n) becomes LIMIT n at the end of
    ''' that SELECT, N'..' literals lose the N, (max) lengths become a number SQLite accepts, dbo. prefixes go,
    ''' IF OBJECT_ID(name) IS NULL CREATE TABLE (the schema script names the table it creates) becomes CREATE TABLE
    ''' IF NOT EXISTS, and INFORMATION_SCHEMA.TABLES lists SQLite's tables. [Brackets] and @names SQLite reads as is.
    ''' </summary>
    Public Shared Function Rewrite(Statement As String) As String
        Dim Literals As New List(Of String)
        ' Comments go; string literals are set aside while the code around them is rewritten
        Dim Code As String = Regex.Replace(Statement, "--[^\n]*|/\*.*?\*/|(?:\bN)?'(?:[^']|'')*'",
            Function(M)
                If M.Value.StartsWith("--") OrElse M.Value.StartsWith("/*") Then Return " "
                Literals.Add(M.Value.TrimStart("N"c, "n"c))
                Return ChrW(1) & (Literals.Count - 1) & ChrW(1)
            End Function, RegexOptions.Singleline)
        Code = Regex.Replace(Code, "\(\s*max\s*\)", "(2147483647)", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "(?:\[dbo\]|\bdbo)\.", "", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bIF\s+OBJECT_ID\s*\(\s*\x01\d+\x01\s*(?:,\s*\x01\d+\x01\s*)?\)\s+IS\s+NULL\s+CREATE\s+TABLE\b", "CREATE TABLE IF NOT EXISTS", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase)
        Do
            Dim Top As Match = Regex.Match(Code, "\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*([^)]+?)\s*\)|(\d+))", RegexOptions.IgnoreCase)
            If Not Top.Success Then Exit Do
            ' The SELECT ends at the parenthesis that closes around it, or at the end of the statement
            Dim Depth As Integer = 0, EndAt As Integer = Top.Index + Top.Length
            While EndAt < Code.Length
                If Code(EndAt) = "("c Then Depth += 1
                If Code(EndAt) = ")"c Then
                    If Depth = 0 Then Exit While
                    Depth -= 1
                End If
                EndAt += 1
            End While
            Dim Limit As String = Top.Groups(2).Value & Top.Groups(3).Value
            Code = Code.Substring(0, Top.Index) & "SELECT" & Top.Groups(1).Value & Code.Substring(Top.Index + Top.Length, EndAt - Top.Index - Top.Length).TrimEnd() & " LIMIT " & Limit & Code.Substring(EndAt)
        Loop
        Return Regex.Replace(Code, ChrW(1) & "(\d+)" & ChrW(1), Function(M) Literals(CInt(M.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' Splits a batch at semicolons outside string literals, [names], "names" and comments.
    ''' </summary>
    Private Shared Function SplitBatch(Batch As String) As List(Of String)
        Dim Parts As New List(Of String)
        Dim Pieces As MatchCollection = Regex.Matches(Batch, "'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|--[^\n]*|/\*.*?\*/|;|[^';\[""\-/]+|.", RegexOptions.Singleline)
        Dim Current As New StringBuilder
        For Each Piece As Match In Pieces
            If Piece.Value = ";" Then
                If Current.ToString().Trim() <> "" Then Parts.Add(Current.ToString())
                Current.Clear()
            Else
                Current.Append(Piece.Value)
            End If
        Next
        If Current.ToString().Trim() <> "" Then Parts.Add(Current.ToString())
        Return Parts
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mConnection.Dispose()
    End Sub
End Class
