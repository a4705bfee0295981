' Wraps a single SQL Server Compact connection behind open, close and query helpers, and adds
' shared functions that turn .NET values into SQL literal text and turn reader values back into
' .NET types. Callers open the connection with OpenDatabase, run statements through the Execute
' methods, and close it with CloseDatabase. The command runners other than ExecuteQuery serialize
' on one lock object. They catch their errors, pass them to LogException, and return a default
' value rather than rethrowing. The connection field is shared state that every query method
' reads. The class is MustInherit, so only derived classes can be created.
Option Explicit On
Option Strict On

Imports System.Data.SqlServerCe

Namespace Data
Public MustInherit Class SqlCeConnectionManager
    Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

    ''' <summary>
    ''' Monitor for ExecuteNonQuery and ExecuteSingleItemQuery, so two threads never run commands on
    ''' the shared connection at the same moment; ExecuteQuery, OpenDatabase and CloseDatabase do
    ''' not take it.
    ''' </summary>
    Protected mLockObject As New Object
    Protected mSqlConnection As SqlCeConnection

    ''' <summary>
    ''' False both before any successful OpenDatabase and after a failed one, because a failed open
    ''' leaves the field as Nothing.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            If (mSqlConnection Is Nothing) OrElse _
                (mSqlConnection.State <> ConnectionState.Open) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any earlier connection is disposed first, so calling this twice leaves only the newer
    ''' connection. Errors are logged and not rethrown, so callers must check IsOpen afterwards.
    ''' </summary>
    Public Sub OpenDatabase(ByVal ConnectionString As String)
        If (mSqlConnection IsNot Nothing) Then
            mSqlConnection.Dispose()
            mSqlConnection = Nothing
        End If

        Try
            mSqlConnection = New SqlCeConnection(ConnectionString)
            mSqlConnection.Open()
        Catch ex As Exception
            mSqlConnection = Nothing
            LogException(ex, Nothing)
        End Try
    End Sub

    Public Sub CloseDatabase()
        If (mSqlConnection IsNot Nothing) Then
            mSqlConnection.Dispose()
            mSqlConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Takes no lock and catches nothing. A missing connection or a bad statement raises straight
    ''' to the caller. The returned reader belongs to the caller, who must close it.
    ''' </summary>
    Public Function ExecuteQuery(ByVal CmdText As String) As SqlCeDataReader
        Dim SqlCmd As SqlCeCommand
        Dim sdr As SqlCeDataReader

        SqlCmd = mSqlConnection.CreateCommand
        SqlCmd.CommandText = CmdText
        sdr = SqlCmd.ExecuteReader
        Return sdr
    End Function


    ''' <summary>
    ''' Runs a statement and returns the affected row count. It returns 0 when the statement fails,
    ''' or when the connection is Nothing, since the NullReferenceException is caught and logged.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
        Dim SqlCmd As SqlCeCommand
        Dim nRowCount As Integer = 0
        Dim nRetryCount As Integer
        Dim bRetry As Boolean

        SyncLock (mLockObject)
            bRetry = False
            nRetryCount = 0
            Do
                bRetry = False
                Try
                    nRetryCount = nRetryCount + 1
                    SqlCmd = mSqlConnection.CreateCommand
                    Using SqlCmd
                        SqlCmd.CommandText = CmdText
                        nRowCount = SqlCmd.ExecuteNonQuery
                    End Using

                Catch ex As SqlCeException
                    Dim sqlx As SqlCeException

                    sqlx = ex
                    ' A database lock is retried immediately with no pause. The counter is raised
                    ' before each attempt, so attempts 1 to 5 may retry and a lock on attempt 6
                    ' gives 6 < 6 = False. That makes at most six executions before the error is
                    ' logged.
                    If (sqlx.NativeError = &H80) And (nRetryCount < 6) Then
                        ' SQL CE Database is locked (probably temporarily).  
                        ' https://msdn.microsoft.com/en-us/library/ms172385.aspx
                        Logger.LogText(TextFormatter.Format(
                            FormatStrings.RetryingDueToLockedDatabase,
                            nRetryCount, 6))
                        bRetry = True

                    Else
                        LogException(sqlx, CmdText)

                    End If

                Catch ex As Exception
                    LogException(ex, CmdText)

                End Try
            Loop While (bRetry)
        End SyncLock

        Return nRowCount
    End Function
    ''' <summary>
    ''' Same retry rules as the overload above, but it uses a command the caller supplies and may
    ''' already have filled with parameters. Its CommandText is overwritten, and the command is not
    ''' disposed here.
    ''' </summary>
    Public Function ExecuteNonQuery(SqlCmd As SqlCeCommand, CmdText As String) As Integer
        Dim nRowCount As Integer = 0
        Dim nRetryCount As Integer
        Dim bRetry As Boolean

        SyncLock (mLockObject)
            bRetry = False
            nRetryCount = 0
            Do
                bRetry = False
                Try
                    nRetryCount = nRetryCount + 1
                    SqlCmd.CommandText = CmdText
                    nRowCount = SqlCmd.ExecuteNonQuery

                Catch ex As SqlCeException
                    Dim sqlx As SqlCeException

                    sqlx = ex
                    If (sqlx.NativeError = &H80) And (nRetryCount < 6) Then
                        ' SQL CE Database is locked (probably temporarily).  
                        ' https://msdn.microsoft.com/en-us/library/ms172385.aspx
                        Logger.LogText(TextFormatter.Format(
                           FormatStrings.RetryingDueToLockedDatabase,
                           nRetryCount, 6))
                        bRetry = True

                    Else
                        LogException(sqlx, CmdText)

                    End If

                Catch ex As Exception
                    LogException(ex, CmdText)

                End Try
            Loop While (bRetry)

        End SyncLock

        Return nRowCount
    End Function


    ''' <summary>
    ''' Returns the first column of the first row. It returns Nothing when there are no rows or when
    ''' anything fails. A database NULL comes back as DBNull.Value, not Nothing.
    ''' </summary>
    Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
        Dim Result As Object = Nothing

        SyncLock (mLockObject)
            Try
                Dim SqlCmd As SqlCeCommand
                SqlCmd = mSqlConnection.CreateCommand
                Using SqlCmd
                    SqlCmd.CommandText = CmdText

                    Using DataReader As SqlCeDataReader = SqlCmd.ExecuteReader
                        Try
                            If (DataReader.Read) Then
                                Try
                                    Result = DataReader.GetValue(0)

                                Catch ex As Exception
                                    Result = Nothing
                                    LogException(ex, CmdText)
                                End Try
                            End If
                        Catch ex As Exception
                            LogException(ex, CmdText)
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try
        End SyncLock

        Return Result
    End Function

    ''' <summary>
    ''' Meant for statements such as SELECT COUNT(*): a count of 5 comes back as 5, and any failure
    ''' comes back as 0.
    ''' </summary>
    Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
        Return ExecuteSingleIntegerQuery(CmdText)
    End Function

    Public Function ExecuteSingleIntegerQuery(ByVal CmdText As String) As Integer
        Dim Result As Integer = 0

        Try
            Dim oRes As Object = ExecuteSingleItemQuery(CmdText)

            If (oRes IsNot Nothing) Then
                Try
                    ' DBNull, or text that is not a number, makes CInt throw. That path also
                    ' yields 0, so 0 cannot be told apart from a failure.
                    Result = CInt(oRes)
                Catch ex As Exception
                    Result = 0
                End Try
            Else
                ' Nothing assigned to an Integer is 0, so a query with no rows also returns 0.
                Result = Nothing
            End If
        Catch ex As Exception
            LogException(ex, CmdText)
        End Try

        Return Result
    End Function

    Public Function GetLastIdentity() As Integer
        ' Runs the identity query on this connection and reads the result as an Integer. It
        ' returns 0 when no value comes back.
        Return ExecuteSingleIntegerQuery(Strings.SQLCE_SELECT_SCOPE_IDENTITY)
    End Function

    ''' <summary>
    ''' Truncation happens before quotes are doubled, so the literal can be longer than MaxLength.
    ''' For example, "O'Brien" with MaxLength 3 becomes O'B and then 'O''B'. MaxLength must not be
    ''' negative, or Substring throws.
    ''' </summary>
    Public Shared Function AsValueString(ByVal StrVal As String, MaxLength As Integer, ByVal AllowNulls As Boolean) As String
        Dim Result As String = Strings.SQL_EMPTY

        If (StrVal IsNot Nothing) Then
            If (StrVal.Length > MaxLength) Then
                StrVal = StrVal.Substring(0, MaxLength)
            End If
            Result = Strings.SQL_SINGLEQUOTECHAR & StrVal.Replace("'", "''") & Strings.SQL_SINGLEQUOTECHAR
        Else
            If (AllowNulls) Then
                Result = Strings.SQL_NULL
            Else
                Result = Strings.SQL_EMPTY
            End If
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Chr(0) acts as the "no value" marker for characters, in the same way Nothing does for
    ''' strings.
    ''' </summary>
    Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
        Dim Result As String = Strings.SQL_EMPTY

        If (CharVal <> Chr(0)) Then
            Result = Strings.SQL_SINGLEQUOTECHAR & CStr(CharVal).Replace("'", "''") & Strings.SQL_SINGLEQUOTECHAR
        Else
            If (AllowNulls) Then
                Result = Strings.SQL_NULL
            Else
                Result = Strings.SQL_EMPTY
            End If
        End If

        Return Result
    End Function

    Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
        ' Booleans are written as the digits 1 and 0, because the bit column takes numbers.
        Return CStr(IIf(BoolVal = True, 1, 0))
    End Function

    Public Shared Function AsValueString(ByVal IntVal As Integer) As String
        Return IntVal.ToString
    End Function

    Public Shared Function AsValueString(ByVal DblVal As Double) As String
        ' Written with the invariant culture, so the decimal separator is always a point.
        Return DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function AsValueString(ByVal LongVal As Long) As String
        Return LongVal.ToString
    End Function
    Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
        Return UIntVal.ToString
    End Function
    Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
        Return ULongVal.ToString
    End Function
    ''' <summary>
    ''' The default pattern gives year-month-day, a literal T, then 24-hour time to milliseconds,
    ''' wrapped in single quotes. Date.MinValue becomes the NULL literal only when AllowNull is
    ''' True; otherwise it is written as an ordinary date.
    ''' </summary>
    Public Shared Function AsValueString(ByVal DateTimeVal As Date, _
                                         Optional DateFmt As String = SqlCeConnectionManager.FULL_DATETIME_FORMAT, _
                                         Optional AllowNull As Boolean = False) As String
        If (AllowNull = True) Then
            If (DateTimeVal = Date.MinValue) Then
                Return Strings.SQL_NULL
            End If
        End If
        Return Strings.SQL_SINGLEQUOTECHAR & DateTimeVal.ToString(DateFmt) & Strings.SQL_SINGLEQUOTECHAR
    End Function

    ''' <summary>
    ''' Only DBNull is replaced by the fallback value. Any other value goes through CStr and can
    ''' throw if it cannot be converted. The same rule holds for the Integer, Double, Date and
    ''' Boolean readers below.
    ''' </summary>
    Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
        If (IsDBNull(Item)) Then
            Return NULLValue
        Else
            Return CStr(Item)
        End If
    End Function

    Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
        If (IsDBNull(Item)) Then
            Return NULLValue
        Else
            Return CInt(Item)
        End If
    End Function

    Public Shared Function GetDoubleValue(ByVal Item As Object, ByVal NULLValue As Double) As Double
        If (IsDBNull(Item)) Then
            Return NULLValue
        Else
            Return CDbl(Item)
        End If
    End Function

    Public Shared Function GetDateValue(ByVal Item As Object, ByVal NULLValue As Date) As Date
        If (IsDBNull(Item)) Then
            Return NULLValue
        Else
            Return CDate(Item)
        End If
    End Function

    Public Shared Function GetBooleanValue(ByVal Item As Object, ByVal NULLValue As Boolean) As Boolean
        If (IsDBNull(Item)) Then
            Return NULLValue
        Else
            Return CBool(Item)
        End If
    End Function

    ''' <summary>
    ''' For a SqlCeException, this logs the error count, then one line for each error with its index
    ''' counted from 0, then the command text when one is given. Any other exception is logged with
    ''' the current stack trace and the full exception text, and CmdText is ignored.
    ''' </summary>
    Public Sub LogException(Ex As Exception, CmdText As String)
        Dim SqlEx As SqlCeException
        Dim nErrorIndex As Integer

        SqlEx = TryCast(Ex, SqlCeException)
        If (SqlEx IsNot Nothing) Then
            Logger.LogText(Logger.LogLevel.ErrorLevel, Strings.SQL_SQLEXCEPTION,
                           SqlEx.Errors.Count)
            nErrorIndex = 0
            For Each spe As SqlCeError In SqlEx.Errors
                Logger.LogText(Logger.LogLevel.ErrorLevel, Strings.SQL_ERROR_TRACE,
                               nErrorIndex, spe.Source, spe.NativeError, spe.Message)
                nErrorIndex = nErrorIndex + 1
            Next
            ' OpenDatabase passes Nothing here, because no command text exists when the connection
            ' fails to open.
            If (CmdText IsNot Nothing) Then
                Logger.LogText(Logger.LogLevel.ErrorLevel, Strings.SQLCOMMAND,
                               CmdText)
            End If

        Else
            Logger.LogText(Logger.LogLevel.ErrorLevel, Strings.SQL_EXCEPTION,
                           New StackTrace().ToString, Ex.ToString)

        End If
    End Sub

End Class
End Namespace
