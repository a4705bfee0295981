Imports System.Data.Odbc
Imports RenleTro.Logger

Namespace Data

    Public MustInherit Class ODBCConnectionManager

        Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fff"

        Protected mOdbcConnection As OdbcConnection

        ''' <summary>
        ''' True if the database connection is open.
        ''' </summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Every state except Closed counts as open, including Connecting and Broken.
                Return Not (mOdbcConnection Is Nothing OrElse mOdbcConnection.State = ConnectionState.Closed)
            End Get
        End Property

        ''' <summary>
        ''' Open a connection to the database.
        ''' </summary>
        ''' <param name="ConnectionString">the connection string to use</param>
        ''' <remarks>the connection string might look something like 'DSN=xxxx; UID=yyyy; PWD=zzzz;'</remarks>
        Public Sub OpenDatabase(ConnectionString As String)

            ' If already open, just close it and start over
            If Not mOdbcConnection Is Nothing Then
                mOdbcConnection.Dispose()
                mOdbcConnection = Nothing
            End If

            ' If opening fails, the field is left Nothing and the error is only logged, so IsOpen
            ' is the way to detect failure. Any earlier connection is already disposed by then.
            Try
                ' setup and open the ODBC connection
                mOdbcConnection = New OdbcConnection(ConnectionString)
                mOdbcConnection.Open()
            Catch ex As Exception
                mOdbcConnection = Nothing
                LogException(ex, Nothing)
            End Try
        End Sub

        Public Sub CloseDatabase()

            If Not mOdbcConnection Is Nothing Then
                mOdbcConnection.Dispose()
                mOdbcConnection = Nothing
            End If
        End Sub

        Public Function ExecuteQuery(CmdText As String) As OdbcDataReader

            ' No lock, retry or logging here, so exceptions reach the caller. The caller must
            ' dispose the returned reader.
            Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand()
            OdbcCmd.CommandText = CmdText
            Return OdbcCmd.ExecuteReader()
        End Function

        Public Function ExecuteNonQuery(CmdText As String) As Integer
            ExecuteNonQuery = 0

            With mOdbcConnection

                Dim Retry As Boolean
                Dim RetryCount As Integer
                Dim OdbcCmd As OdbcCommand

                ' need to lock this so TransactionStart, etc can work
                SyncLock mOdbcConnection

                    Retry = True
                    RetryCount = 0
                    Do While Retry

                        Retry = False
                        Try
                            RetryCount += 1
                            OdbcCmd = mOdbcConnection.CreateCommand()
                            OdbcCmd.CommandText = CmdText
                            ' Only a successful attempt adds here, and success ends the loop, so
                            ' the result is a single run's row count, or 0 when every attempt
                            ' failed.
                            ExecuteNonQuery += OdbcCmd.ExecuteNonQuery()
                        Catch OdbcEx As OdbcException
                            ' The retry applies only when the first error carries native error -2.
                            ' RetryCount counts attempts, so at most five runs are made, with four
                            ' 500 ms waits (2 s) between them. The fifth failure is logged rather
                            ' than retried, and the method returns 0.
                            If (OdbcEx.Errors.Count > 0 AndAlso OdbcEx.Errors(0).NativeError = -2) And RetryCount < 5 Then
                                ' this might timeout if we don't have a lock, let's retry
                                System.Threading.Thread.Sleep(500)
                                Retry = True
                            Else
                                LogException(OdbcEx, CmdText)
                            End If
                        Catch ex As Exception
                            LogException(ex, CmdText)
                        End Try
                    Loop
                End SyncLock
            End With
        End Function

        Public Function ExecuteNonQuery(OdbcCmd As OdbcCommand, CmdText As String) As Integer
            ExecuteNonQuery = 0

            With mOdbcConnection

                ' need to lock this so TransactionStart, etc can work
                SyncLock mOdbcConnection

                    Dim Retry As Boolean = True
                    Dim RetryCount As Integer = 0
                    Do While Retry

                        Retry = False
                        Try
                            RetryCount += 1
                            OdbcCmd.CommandText = CmdText
                            ' The caller owns this command and keeps any parameters or transaction
                            ' it set up. The text is reassigned on every attempt, and the command
                            ' is not disposed here.
                            ExecuteNonQuery = OdbcCmd.ExecuteNonQuery()
                        Catch OdbcEx As OdbcException
                            ' Same retry rule as the text-only overload: up to five attempts, 500
                            ' ms apart, and only for native error -2 on the first error.
                            If (OdbcEx.Errors.Count > 0 AndAlso OdbcEx.Errors(0).NativeError = -2) And RetryCount < 5 Then
                                ' this might timeout if we don't have a lock, let's retry
                                System.Threading.Thread.Sleep(500)
                                Retry = True
                            Else
                                LogException(OdbcEx, CmdText)
                            End If
                        Catch ex As Exception
                            LogException(ex, CmdText)
                        End Try
                    Loop
                End SyncLock
            End With
        End Function

        ''' <summary>
        ''' Execute a query that should only return a single column from a single row. (eg. SELECT COUNT(*) FROM FOO)
        ''' </summary>
        ''' <param name="CmdText">the ODBC SQL query text</param>
        ''' <returns>the first item from the first record or vbNullString if there were no records</returns>
        ''' <remarks>
        ''' This method takes advantage of the column binding code in OdbcDataReader and handles all NULL cases and
        ''' DB type conversions automatically.
        ''' </remarks>
        Public Function ExecuteSingleItemQuery(CmdText As String) As Object
            ExecuteSingleItemQuery = Nothing

            ' need to lock this so TransactionStart, etc can work
            SyncLock mOdbcConnection

                Try
                    Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand()
                    OdbcCmd.CommandText = CmdText
                    ' If ExecuteReader throws, the reader is never assigned and the outer handler
                    ' logs the error.
                    Dim Reader As OdbcDataReader = OdbcCmd.ExecuteReader()
                    Try

                        ' do we have any records?
                        If Reader.Read Then
                            Try
                                ' get the value of the first column
                                ExecuteSingleItemQuery = IIf(IsDBNull(Reader(0)), Nothing, Reader(0))
                            Catch ex As Exception
                                ExecuteSingleItemQuery = Nothing
                                LogException(ex, CmdText)
                            End Try
                        End If

                    Catch ex As Exception
                        LogException(ex, CmdText)
                    Finally
                        ' cleanup the reader use
                        Reader.Dispose()
                    End Try

                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            End SyncLock

        End Function

        ''' <summary>
        ''' Execute a query that should only return a single column from a single row with an integer (eg. SELECT COUNT(*) FROM FOO)
        ''' </summary>
        ''' <param name="CmdText">the ODBC SQL query text</param>
        ''' <returns>the integer value returned or 0 if the query returned zero records</returns>
        Public Function ExecuteCountQuery(CmdText As String) As Integer
            ' if we get any non-success, return 0
            ExecuteCountQuery = 0

            Try
                Dim Result As Object = ExecuteSingleItemQuery(CmdText)
                ' if we have a valid result
                If Not Result Is Nothing Then
                    Try
                        ' convert and return it
                        ExecuteCountQuery = CInt(Result)
                    Catch ex As Exception
                        ExecuteCountQuery = 0
                    End Try
                Else
                    ExecuteCountQuery = 0
                End If
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try
        End Function


        ''' <summary>
        ''' Returns the passed string as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="StrVal">the source string</param>
        ''' <param name="MaxLength">the maximum length of the destination string</param>
        ''' <param name="AllowNulls">if True, return "null" for a Nothing string</param>
        ''' <returns>the passed string, quoted for insertion into DB, truncated if necessary</returns>
        ''' <remarks>
        ''' If the string is longer than MaxLength, it will be truncated.
        ''' </remarks>
        Public Shared Function AsValueString(StrVal As String, _
                                             MaxLength As Integer, _
                                             AllowNulls As Boolean) As String
            AsValueString = vbNullString

            ' An empty string gives two quote characters, not null. Nothing gives "null" only when
            ' AllowNulls is True, and vbNullString otherwise.
            If Not StrVal Is Nothing Then

                ' Truncation happens before quotes are doubled, so the literal can be longer than
                ' MaxLength. For example, "O'Brien" with MaxLength 4 becomes 'O''Br'. A negative
                ' MaxLength makes Substring throw.
                If StrVal.Length > MaxLength Then
                    StrVal = StrVal.Substring(0, MaxLength)
                End If
                AsValueString = Chr(39) & StrVal.Replace(Chr(39), Chr(39) & Chr(39)) & Chr(39)
            ElseIf AllowNulls Then
                AsValueString = "null"
            Else
                AsValueString = vbNullString
            End If
        End Function

        ''' <summary>
        ''' Returns the passed char as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="CharVal">the source char</param>
        ''' <returns>the passed char, quoted for insertion into DB</returns>
        Public Shared Function AsValueString(CharVal As Char, AllowNulls As Boolean) As String
            AsValueString = vbNullString

            ' Chr(0) is the only char treated as no value. Any other char is wrapped in quotes, an
            ' apostrophe doubled.
            If CharVal <> Chr(0) Then
                AsValueString = Chr(39) & CStr(CharVal).Replace(Chr(39), Chr(39) & Chr(39)) & Chr(39)
            ElseIf AllowNulls Then
                AsValueString = "null"
            Else
                AsValueString = vbNullString
            End If
        End Function

        ''' <summary>
        ''' Converts a boolean value to a string '1' or '0'
        ''' </summary>
        ''' <param name="BoolVal">the value to convert</param>
        ''' <returns>string-ified boolean</returns>
        Public Shared Function AsValueString(BoolVal As Boolean) As String
            ' Emitted without quotes, as the digit 1 or 0.
            Return CStr(IIf(BoolVal, 1, 0))
        End Function

        ''' <summary>
        ''' Returns the passed integer as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="IntVal">the source integer</param>
        ''' <returns>the passed integer, formatted for insertion into DB</returns>
        Public Shared Function AsValueString(IntVal As Integer) As String
            Return IntVal.ToString()
        End Function

        ''' <summary>
        ''' Returns the passed long integer as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="LongVal">the source long integer</param>
        ''' <returns>the passed long integer, formatted for insertion into DB</returns>
        Public Shared Function AsValueString(LongVal As Long) As String
            Return LongVal.ToString()
        End Function

        ''' <summary>
        ''' Returns the passed integer as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="UIntVal">the source integer</param>
        ''' <returns>the passed integer, formatted for insertion into DB</returns>
        Public Shared Function AsValueString(UIntVal As UInteger) As String
            Return UIntVal.ToString()
        End Function

        ''' <summary>
        ''' Returns the passed long integer as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="ULongVal">the source long integer</param>
        ''' <returns>the passed long integer, formatted for insertion into DB</returns>
        Public Shared Function AsValueString(ULongVal As ULong) As String
            Return ULongVal.ToString()
        End Function

        ''' <summary>
        ''' Returns the passed DateTime as a DB string value that is suitable for using in the various SQL queries.
        ''' </summary>
        ''' <param name="DateTimeVal">the source DateTime</param>
        ''' <param name="DateFmt">the format string to use</param>
        ''' <returns>the passed DateTime, quoted for insertion into DB</returns>
        Public Shared Function AsValueString(DateTimeVal As Date, _
                                             Optional DateFmt As String = FULL_DATETIME_FORMAT, _
                                             Optional AllowNull As Boolean = False) As String

            If AllowNull Then
                ' Date.MinValue becomes null only when AllowNull is set. Otherwise it is formatted
                ' as year 0001.
                If DateTimeVal = Date.MinValue Then
                    Return "null"
                End If
            End If

            ' With the default format the quoted text is 23 characters and includes milliseconds.
            ' ToString uses the current culture, and the ':' in the format takes that culture's
            ' time separator.
            Return Chr(39) & DateTimeVal.ToString(DateFmt) & Chr(39)
        End Function

        ''' <summary>
        ''' Returns the value of the passed database item as a string. If the field is NULL in the database, this returns NULLValue.
        ''' </summary>
        ''' <returns>the database item as a string value, or NULLValue if the item is a NULL.</returns>
        ''' <remarks>This is very helpful when extracting values from an ODBC data reader.</remarks>
        Public Shared Function GetStringValue(Item As Object, NULLValue As String) As String
            If IsDBNull(Item) Then
                Return NULLValue
            Else
                ' CType converts non-string values by VB rules. A Nothing item is not DBNull and
                ' comes back as Nothing.
                Return CType(Item, String)
            End If
        End Function

        ''' <summary>
        ''' Returns the value of the passed database item as an integer. If the field is NULL in the database, this returns NULLValue.
        ''' </summary>
        ''' <returns>the database item as an integer value, or NULLValue if the item is a NULL.</returns>
        ''' <remarks>This is very helpful when extracting values from an ODBC data reader.</remarks>
        Public Shared Function GetIntegerValue(Item As Object, NULLValue As Integer) As Integer
            If IsDBNull(Item) Then
                Return NULLValue
            Else
                ' CType rounds fractional values half to even, throws on values outside the
                ' Integer range, and turns Nothing into 0.
                Return CType(Item, Integer)
            End If
        End Function

        ''' <summary>
        ''' Log an exception that was thrown while executing a SQL command to the application log.
        ''' </summary>
        ''' <param name="Ex">the exception to log</param>
        ''' <param name="CmdText">the command text that was being executed</param>
        ''' <remarks>As exceptions can thrown from many different API calls for many different reasons,
        ''' this method logs as much as possible about the exception for future diagnosis.</remarks>
        Public Sub LogException(Ex As Exception, CmdText As String)

            Dim OdbcEx As OdbcException = TryCast(Ex, OdbcException)
            If OdbcEx IsNot Nothing Then
                ' log the exception and its error count
                Log(LogLevel.Error, "System.Data.Odbc.OdbcException was thrown by {0}: {1}", System.Threading.Thread.CurrentThread.ManagedThreadId(), OdbcEx.Errors.Count)

                ' an OdbcException may contain more than one OdbcError, however if one is not present, it can be handled gracefully
                Dim ErrorIndex As Integer = 0
                ' Errors are numbered from 0 in the order the exception holds them, so a log entry
                ' can be matched to Errors(index).
                For Each OdbcErr As OdbcError In OdbcEx.Errors
                    Log(LogLevel.Error, "ODBC Error {0} {1} {2} {3} {4}", _
                        System.Threading.Thread.CurrentThread.ManagedThreadId(), _
                            ErrorIndex, OdbcErr.NativeError, OdbcErr.SQLState, OdbcErr.Message)
                    ErrorIndex += 1
                Next

                ' Callers with no command text, such as OpenDatabase, pass Nothing, and no command
                ' line is written.
                If Not CmdText Is Nothing Then
                    ' log the command we were trying to execute
                    Log(LogLevel.Error, "The command was: {0}", CmdText)
                End If

            Else
                ' log this just in case it doesn't get trapped on the upper level
                Log(LogLevel.Error, "Unknown Exception by {0}: {1}", System.Threading.Thread.CurrentThread.ManagedThreadId(), Ex.ToString())

            End If
        End Sub

    End Class

End Namespace
