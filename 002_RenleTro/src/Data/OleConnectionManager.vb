Imports System.Data.OleDb
Imports System.Threading
Imports RenleTro.Logger
Namespace Data
''' <summary>
''' Holds at most one OLE DB connection per instance; opening a new one always closes the previous
''' one first.
''' </summary>
Public MustInherit Class OleConnectionManager
    Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"
    Public Const QUOTE_STR As String = "'"
    ''' <summary>The value written when no value is given and NULL is not allowed: an empty text.</summary>
    Public Const NULL_VALUE As String = "''"
    Public Const NULL_STRING_VALUE As String = "NULL"
    ''' <summary>
    ''' Serializes ExecuteNonQuery and ExecuteSingleItemQuery on the shared connection.
    ''' OpenDatabase, CloseDatabase and ExecuteQuery do not take it.
    ''' </summary>
    Protected mLockObject As Object = New Object
    Protected mOleConnection As OleDb.OleDbConnection

    ''' <summary>
    ''' Stays False after a failed OpenDatabase, because the field is reset to Nothing.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mOleConnection IsNot Nothing AndAlso mOleConnection.State = ConnectionState.Open
        End Get
    End Property

    Public Sub OpenDatabase(ByVal ConnectionString As String, _
                            Optional ByVal ConnectionTimeout As Integer = 5)
        'Close the current connection if needed
        If (mOleConnection IsNot Nothing) Then
            ' The old connection is closed before the new open is tried, so a failed open leaves
            ' no connection at all.
            mOleConnection.Close()
            mOleConnection = Nothing
        End If
        'Open the new connection
        Try
            Dim Builder As New OleDb.OleDbConnectionStringBuilder(ConnectionString)
            Builder("Connect Timeout") = ConnectionTimeout
            mOleConnection = New OleDb.OleDbConnection(Builder.ConnectionString)
            mOleConnection.Open()
        Catch ex As Exception
            ' Open errors are logged and not rethrown; callers must check IsOpen.
            mOleConnection = Nothing
            LogException(ex, Nothing)
        End Try
    End Sub

    Public Sub CloseDatabase()
        'Close the current connection if needed
        If (mOleConnection IsNot Nothing) Then
            mOleConnection.Close()
            mOleConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Execute a query against the database.
    ''' </summary>
    ''' <param name="CmdText">The SQL text for the command</param>
    ''' <returns>The results of the query in the form of a datareader</returns>
    Public Function ExecuteQuery(ByVal CmdText As String) As OleDb.OleDbDataReader
        ' Runs outside the lock and does no error handling. The caller owns the reader and must
        ' close it.
        Dim SqlCmd As OleDb.OleDbCommand = mOleConnection.CreateCommand
        SqlCmd.CommandText = CmdText
        Return SqlCmd.ExecuteReader
    End Function
    
    ''' <summary>
    ''' Execute a non-query command against the OleConnectionManager.
    ''' </summary>
    ''' <param name="CmdText">The SQL text for the command</param>
    ''' <returns>The number of records affected by the query.</returns>
    Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
        Const MAX_ATTEMPTS As Integer = 5
        Dim retVal As Integer = 0
        SyncLock mLockObject
            'Attempt to execute the command, using an
            ' incremental backoff in the case that a 'device
            ' is busy' error occurs.  MAX_ATTEMPTS attempts
            ' will be made.
            Dim cont As Boolean = True
            Dim iAttempts As Integer = 0
            Do While cont
                Try
                    ' Counting starts before the attempt so the limit check sees the attempt that
                    ' just failed.
                    iAttempts += 1
                    Dim SqlCmd As OleDb.OleDbCommand = mOleConnection.CreateCommand
                    SqlCmd.CommandText = CmdText
                    retVal = SqlCmd.ExecuteNonQuery
                    cont = False
                Catch ex As OleDbException
                    ' The wait doubles each retry: 1, 2, 4 and 8 ms after attempts one to four, 15
                    ' ms in all. A fifth failure is logged and ends the loop.
                    If ex.ErrorCode = &H80004005 And iAttempts < MAX_ATTEMPTS Then
                        'Device is busy. Try again after a pause.
                        Thread.Sleep(2 ^ (iAttempts - 1))
                        cont = True
                    Else
                        cont = False
                        LogException(ex, CmdText)
                    End If
                Catch ex As Exception
                    'Always pass the exception to the LogException method which
                    ' will also log SQL exceptions
                    cont = False
                    LogException(ex, CmdText)
                End Try
            Loop
        End SyncLock
        ' Every failure is logged, not thrown, and leaves 0 here, so callers cannot tell a failure
        ' from zero affected rows.
        Return retVal
    End Function
    
    ''' <summary>
    ''' Execute a non-query command against the OleConnectionManager.
    ''' </summary>
    ''' <param name="CmdText">The SQL text for the command</param>
    ''' <returns>The number of records affected by the query.</returns>
    Public Function ExecuteNonQuery(ByVal SqlCmd As OleDb.OleDbCommand, ByVal CmdText As String) As Integer
        Const MAX_ATTEMPTS As Integer = 5
        Dim retVal As Integer = 0
        SyncLock mLockObject
            'Attempt to execute the command, using an
            ' incremental backoff in the case that a 'device
            ' is busy' error occurs.  MAX_ATTEMPTS attempts
            ' will be made.
            Dim cont As Boolean = True
            Dim iAttempts As Integer = 0
            Do While cont
                Try
                    iAttempts += 1
                    ' CommandText is reassigned on each attempt. The caller's command, including
                    ' its connection and parameters, is used as given.
                    SqlCmd.CommandText = CmdText
                    retVal = SqlCmd.ExecuteNonQuery
                    cont = False
                Catch ex As OleDbException
                    If ex.ErrorCode = &H80004005 And iAttempts < MAX_ATTEMPTS Then
                        'Device is busy. Try again after a pause.
                        Thread.Sleep(2 ^ (iAttempts - 1))
                        cont = True
                    Else
                        cont = False
                        LogException(ex, CmdText)
                    End If
                Catch ex As Exception
                    'Always pass the exception to the LogException method which
                    ' will also log SQL exceptions
                    cont = False
                    LogException(ex, CmdText)
                End Try
            Loop
        End SyncLock
        Return retVal
    End Function

    ''' <summary>
    ''' Execute a query that returns a single value from a field.
    ''' </summary>
    ''' <param name="CmdText">The text of the query to execute</param>
    ''' <returns>The first field of the first row of the returned data set if valid, or nothing if no data was found.</returns>
    Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
        Dim retVal As Object = Nothing
        SyncLock mLockObject
            Try
                Dim sqlCmd As OleDb.OleDbCommand = mOleConnection.CreateCommand
                sqlCmd.CommandText = CmdText
                ' If ExecuteReader throws, no reader exists, and the outer Catch logs the error.
                Dim reader As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                Try
                    If reader.Read Then
                        Try
                            ' A database NULL comes back as DBNull.Value, not Nothing.
                            retVal = reader.Item(0)
                        Catch ex As Exception
                            retVal = Nothing
                            LogException(ex, CmdText)
                        End Try
                    End If
                Catch ex As Exception
                    LogException(ex, CmdText)
                Finally
                    ' Closed before the lock is released, so the next locked call finds the
                    ' connection free of this reader.
                    reader.Close()
                End Try
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try
        End SyncLock
        ' Nothing means either no row or a logged error.
        Return retVal
    End Function

    ''' <summary>
    ''' Execute a query that returns a count value.
    ''' </summary>
    ''' <param name="CmdText">The text of the query to execute</param>
    ''' <returns>The value of the count at the first row, first column, zero if null.</returns>
    Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
        Dim retVal As Integer = 0
        Try
            Dim Result As Object = ExecuteSingleItemQuery(CmdText)
            If (Result IsNot Nothing) Then
                Try
                    ' DBNull, text that does not convert, and counts beyond Integer range all end
                    ' up as 0.
                    retVal = CType(Result, Integer)
                Catch ex As Exception
                    retVal = 0
                End Try
            Else
                retVal = 0
            End If
        Catch ex As Exception
            LogException(ex, CmdText)
        End Try
        Return retVal
    End Function

#Region "Public Static Methods"

    ''' <summary>
    ''' Convert a string to a stored procedure text friendly text value.
    ''' </summary>
    ''' <param name="StrVal">The string to convert</param>
    ''' <param name="MaxLength">The maximum length of the string</param>
    ''' <param name="AllowNulls">Flag to allow nulls</param>
    ''' <returns>The converted value</returns>
    ''' <remarks>If AllowNulls is true then a NULL value will be represented by an empty string.  Otherwise an empty string will be returned.</remarks>
    Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
        Dim retVal As String = NULL_VALUE
        If Not StrVal Is Nothing Then
            ' Truncation comes before quote doubling, so a quote is never split from its double.
            ' The result can exceed MaxLength: with MaxLength 3, O'Br becomes O'B and then O''B,
            ' which is 4 characters.
            If StrVal.Length > MaxLength Then
                StrVal = StrVal.Substring(0, MaxLength)
            End If
            StrVal = StrVal.Replace(QUOTE_STR, QUOTE_STR & QUOTE_STR)
            retVal = QUOTE_STR & StrVal & QUOTE_STR
        Else
            If AllowNulls Then
                retVal = NULL_STRING_VALUE
            Else
                retVal = NULL_VALUE
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Convert a character to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="CharVal">The character to convert</param>
    ''' <param name="AllowNulls">Flag to allow null values</param>
    ''' <returns>The converted value</returns>
    '''<remarks>This resulting value will be formatted as a string. If AllowNulls is true, then a NULL value
    ''' will be represented with an empty string, otherwise an empty string value will be returned</remarks>
    Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
        Dim retVal As String = NULL_VALUE
        ' Comparing a Char with Nothing matches Chr(0), so the NUL character is treated as a null
        ' value.
        If Not CharVal = Nothing Then
            retVal = QUOTE_STR & CStr(CharVal).Replace(QUOTE_STR, QUOTE_STR & QUOTE_STR) & QUOTE_STR
        Else
            If AllowNulls Then
                retVal = NULL_STRING_VALUE
            Else
                retVal = NULL_VALUE
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Convert a boolean value to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="BoolVal">The value to convert</param>
    ''' <returns>The converted value</returns>
    Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
        ' Booleans are written as 1 or 0, not True or False.
        Return CStr(IIf(BoolVal, 1, 0))
    End Function

    ''' <summary>
    ''' Convert an integer to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="IntVal">The value to convert.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal IntVal As Integer) As String
        Return IntVal.ToString
    End Function

    ''' <summary>
    ''' Convert a double to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="DblVal">The value to convert.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal DblVal As Double) As String
        ' Written with the invariant culture, so the decimal separator is always a point.
        Return DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Convert a long to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="LongVal">The value to convert.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal LongVal As Long) As String
        Return LongVal.ToString
    End Function

    ''' <summary>
    ''' Convert an unsigned integer to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="UIntVal">The value to convert.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
        Return UIntVal.ToString
    End Function

    ''' <summary>
    ''' Convert an unsigned long to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="ULongVal">The value to convert.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
        Return ULongVal.ToString
    End Function

    ''' <summary>
    ''' Convert a DateTime value to a stored procedure friendly text value.
    ''' </summary>
    ''' <param name="DateTimeVal">The value to convert.</param>
    ''' <param name="DateFmt">The date format to use.</param>
    ''' <returns>The converted value.</returns>
    Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT) As String
        Return QUOTE_STR & DateTimeVal.ToString(DateFmt) & QUOTE_STR
    End Function

    ''' <summary>
    ''' Test for DBNULL and convert a value to a string if valid.
    ''' </summary>
    ''' <param name="Item">The item to convert.</param>
    ''' <param name="NULLValue">The value to return if the item is DBNULL</param>
    ''' <returns>NULLValue, or the converted value as a string.</returns>
    Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
        If DBNull.Value.Equals(Item) Then
            Return NULLValue
        End If
        ' Only DBNull maps to NULLValue; any other value goes through CStr unchanged.
        Return CStr(Item)
    End Function

    ''' <summary>
    ''' Test for DBNULL and convert a value to an integer if valid.
    ''' </summary>
    ''' <param name="Item">The item toconvert.</param>
    ''' <param name="NULLValue">The value to return if the item is DBNULL.</param>
    ''' <returns>NULLValue, or the converted value as an integer</returns>
    Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
        If DBNull.Value.Equals(Item) Then
            Return NULLValue
        End If
        ' CInt rounds fractional values to the nearest even integer: 2.5 gives 2, 3.5 gives 4.
        Return CInt(Item)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Log an exception.
    ''' </summary>
    ''' <param name="Ex">The exception to log.</param>
    ''' <param name="CmdText">The command text.</param>
    Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
        'Check for an SQL exception and log details if we have one
        Dim SqlEx As OleDb.OleDbException = TryCast(Ex, OleDb.OleDbException)
        ' Only OLE DB exceptions get per-error detail and the command text. For all other
        ' exceptions, CmdText is never logged.
        If Not SqlEx Is Nothing Then
            Logger.Log(Logger.LogLevel.Error, "SQL Exception: {0}", SqlEx.Errors.ToString)
            ' The error index shown in the log starts at 1.
            Dim ErrorIndex As Integer = 1
            For Each err As OleDb.OleDbError In SqlEx.Errors
                Logger.Log(Logger.LogLevel.Error, "SQL Exception error detail index({0}): Number({1})  Message({2})  StackTrace({3})  Source({4})", ErrorIndex, err.NativeError, err.Message, err.SQLState, err.Source)
                ErrorIndex += 1
            Next
            ' OpenDatabase passes Nothing, so no command line is logged for connection failures.
            If CmdText IsNot Nothing Then
                Logger.Log(Logger.LogLevel.Error, "During Command: {0}", CmdText)
            End If
        Else
            ' The thread name is empty unless the calling thread was given one.
            Logger.Log(Logger.LogLevel.Error, "Exception: {0}    {1}", Thread.CurrentThread.Name, Ex)
        End If
    End Sub

#End Region
End Class
End Namespace
