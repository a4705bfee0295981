' Wraps one shared SqlConnection for subclasses and adds static helpers that turn .NET values into
' SqlParameters or SQL literal text, and turn reader values back into .NET values with a fallback
' for DBNull. OpenDatabase must succeed before any Execute method is called; each Execute method
' reads the mSqlConnection it sets. Execution runs under mLockObject, so threads sharing one
' instance run their commands one at a time. Most failures are logged through LogException and
' turned into default or sentinel results instead of being thrown, so callers check IsOpen and the
' return values.
Imports System.Data.SqlClient

Namespace Data
	Public MustInherit Class SqlConnectionManager
		Protected mSqlConnection As SqlConnection
		''' <summary>
		''' Serializes command execution on the shared connection. ExecuteCountQuery takes it
		''' indirectly through ExecuteSingleItemQuery.
		''' </summary>
		Protected mLockObject As Object

		Protected Sub New()
			mLockObject = New Object
		End Sub
#Region "Constants"
		''' <summary>
		''' Default format for the Date overload of AsValueString. The letter T is not a format
		''' specifier, so it appears literally between the date and the time.
		''' </summary>
		Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"
		''' <summary>
		''' Default format for the TimeSpan overload of AsValueString. The hh field holds only the
		''' hours part, 0 to 23, so whole days are not written.
		''' </summary>
		Public Const FULL_TIMESPAN_FORMAT As String = "hh\:mm\:ss\.fffffff"
		Public Const STRING_QUOTE As Char = "'"c
		Public Const NULL_VALUE As String = "NULL"
#End Region
#Region "Properties"
		Public ReadOnly Property IsOpen As Boolean
			Get
				' True only when a connection exists and its State is Open; a closed or broken
				' connection counts as not open.
				If mSqlConnection Is Nothing OrElse mSqlConnection.State <> ConnectionState.Open Then Return False Else Return True
			End Get
		End Property
#End Region
#Region "Public Methods"
		''' <summary>
		''' Any existing connection is closed first, so calling this again replaces the connection.
		''' On failure the exception is logged, not rethrown, and mSqlConnection is left Nothing, so
		''' callers must check IsOpen afterwards.
		''' </summary>
		Public Sub OpenDatabase(ByVal ConnectionString As String, Optional ConnectionTimeout As Integer = 5)
			If mSqlConnection IsNot Nothing Then
				mSqlConnection.Close()
				mSqlConnection = Nothing
			End If

			ConnectionString = SetSqlConnectTimeout(ConnectionString, ConnectionTimeout)

			Try
				mSqlConnection = New SqlConnection(ConnectionString)
				mSqlConnection.Open()
			Catch Ex As Exception
				mSqlConnection = Nothing
				LogException(Ex, Nothing)
			End Try
		End Sub
		Public Sub CloseDatabase()
			If mSqlConnection IsNot Nothing Then
				mSqlConnection.Close()
				mSqlConnection = Nothing
			End If
		End Sub
#End Region
#Region "Execute DML"
		''' <summary>
		''' The caller owns the returned reader and must dispose it. The lock covers only command
		''' creation and ExecuteReader, not reading rows. Errors, including a connection that was
		''' never opened, propagate to the caller because there is no handler here.
		''' </summary>
		Public Function ExecuteQuery(ByVal CmdText As String) As SqlDataReader

			SyncLock mLockObject
				With mSqlConnection.CreateCommand
					.CommandText = CmdText
					Return .ExecuteReader
				End With
			End SyncLock

		End Function

		''' <summary>
		''' Returns the rows-affected count, or 0 when the command fails, since the failure is
		''' logged and not rethrown.
		''' </summary>
		Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
			Dim CmdResult As Integer = 0
			SyncLock mLockObject
				Dim TryAgain As Boolean = False
				Dim Retries As Integer = 0

				Do
					TryAgain = False
					Try
						Retries += 1
						With mSqlConnection.CreateCommand

							.CommandText = CmdText
							CmdResult = .ExecuteNonQuery

						End With

					Catch SqlEx As SqlException

						' Only SQL error number 1205 is retried. Retries is counted before each
						' attempt, so there are at most three attempts: failures on attempts 1 and
						' 2 sleep and loop, and a failure on attempt 3 is logged.
						If SqlEx.Number = 1205 And Retries < 3 Then
							' Sleeps 1000 to 2999 ms, because the upper bound of Random.Next is
							' exclusive. The lock is still held during the wait, so other callers
							' on this instance also wait.
							System.Threading.Thread.Sleep(New Random().Next(1000, 3000))
							TryAgain = True
						Else
							LogException(SqlEx, CmdText)
						End If

					Catch Ex As Exception
						LogException(Ex, CmdText)

					End Try

				Loop While TryAgain
			End SyncLock
			Return CmdResult
		End Function
		''' <summary>
		''' Runs on the caller's command and on that command's own connection, keeping any
		''' parameters already added, such as those from AsSqlParameter. Its CommandText is
		''' overwritten. The retry and logging rules are the same as in the other overload.
		''' </summary>
		Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCommand, ByVal CmdText As String) As Integer
			Dim CmdResult As Integer = 0
			SyncLock mLockObject
				Dim TryAgain As Boolean = False
				Dim Retries As Integer = 0

				Do
					TryAgain = False
					Try
						Retries += 1
						With SqlCmd

							.CommandText = CmdText
							CmdResult = .ExecuteNonQuery

						End With
					Catch SqlEx As SqlException

						If SqlEx.Number = 1205 And Retries < 3 Then
							System.Threading.Thread.Sleep(New Random().Next(1000, 3000))
							TryAgain = True
						Else
							LogException(SqlEx, CmdText)
						End If

					Catch Ex As Exception
						LogException(Ex, CmdText)

					End Try

				Loop While TryAgain
			End SyncLock
			Return CmdResult
		End Function

		''' <summary>
		''' Returns column 0 of the first row. It returns Nothing when there are no rows or any step
		''' fails. A database NULL comes back as DBNull.Value, not Nothing.
		''' </summary>
		Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
			Dim CmdResult As Object = Nothing
			SyncLock mLockObject
				Try
					With mSqlConnection.CreateCommand
						.CommandText = CmdText
						Using DataReader = .ExecuteReader
							Try
								If DataReader.Read Then
									Try
										CmdResult = DataReader.Item(0)
									Catch Ex As Exception
										CmdResult = Nothing
										LogException(Ex, CmdText)
									End Try
								End If
							Catch Ex As Exception
								LogException(Ex, CmdText)
							End Try
						End Using
					End With
				Catch Ex As Exception
					LogException(Ex, CmdText)
				End Try
			End SyncLock
			Return CmdResult
		End Function

		''' <summary>
		''' Sentinel results: -5 when ExecuteSingleItemQuery returned Nothing (no row or an error).
		''' -4 when the value cannot be converted; for example, DBNull makes CInt throw, which gives
		''' -4.
		''' </summary>
		Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
			Dim CmdResult As Integer = 0
			Try
				Dim Result As Object = ExecuteSingleItemQuery(CmdText)
				If Result IsNot Nothing Then
					Try
						CmdResult = CInt(Result)
					Catch Ex As Exception
						CmdResult = -4
					End Try
				Else
					CmdResult = -5
				End If
			Catch Ex As Exception
				LogException(Ex, CmdText)
			End Try
			Return CmdResult
		End Function
#End Region
#Region "Convert to SqlParam"
		''' <summary>
		''' Strings longer than MaxLength are cut; for example, "abcdef" with MaxLength 4 is sent as
		''' "abcd". A Nothing string becomes DBNull when AllowNulls is set, otherwise an empty
		''' string. The type is left for SqlParameter to infer from the value.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As SqlParameter
			Dim ReturnVal As New SqlParameter
			ReturnVal.ParameterName = ParamName
			ReturnVal.Value = StrVal
			If StrVal IsNot Nothing Then
				If StrVal.Length() > MaxLength Then
					ReturnVal.Value = StrVal.Substring(0, MaxLength)
				End If
			Else
				If AllowNulls Then
					ReturnVal.Value = DBNull.Value
				Else
					ReturnVal.Value = ""
				End If
			End If
			Return ReturnVal
		End Function
		''' <summary>
		''' ChrW(0) stands for "no value" and follows the same null rules as a Nothing string. The
		''' parameter is typed NChar explicitly.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal CharVal As Char, ByVal AllowNulls As Boolean) As SqlParameter
			Dim ReturnVal As SqlParameter = CreateSqlParam(ParamName, SqlDbType.NChar)
			ReturnVal.Value = CharVal
			If CharVal = ChrW(0) Then
				If AllowNulls Then
					ReturnVal.Value = DBNull.Value
				Else
					ReturnVal.Value = ""
				End If
			End If
			Return ReturnVal
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal BoolVal As Boolean) As SqlParameter
			Return New SqlParameter(ParamName, CType(BoolVal, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal IntVal As Integer) As SqlParameter
			Return New SqlParameter(ParamName, CType(IntVal, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DblVal As Double) As SqlParameter
			Return New SqlParameter(ParamName, CType(DblVal, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal LongVal As Long) As SqlParameter
			Return New SqlParameter(ParamName, CType(LongVal, Object))
		End Function
		''' <summary>
		''' The unsigned overloads send the value as its decimal text rather than as a number; for
		''' example, UInt32 4000000000 becomes the string "4000000000".
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UShortVal As UInt16) As SqlParameter
			Return New SqlParameter(ParamName, CType(UShortVal.ToString, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UIntVal As UInt32) As SqlParameter
			Return New SqlParameter(ParamName, CType(UIntVal.ToString, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal ULongVal As UInt64) As SqlParameter
			Return New SqlParameter(ParamName, CType(ULongVal.ToString, Object))
		End Function
		''' <summary>
		''' With AllowNull, Nothing (Date.MinValue) is sent as DBNull. Without it, MinValue is sent
		''' as an ordinary date.
		''' </summary>
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DateTimeVal As Date, Optional AllowNull As Boolean = False) As SqlParameter
			If AllowNull Then
				If DateTimeVal = Nothing Then Return New SqlParameter(ParamName, DBNull.Value)
			End If
			Return New SqlParameter(ParamName, CType(DateTimeVal, Object))
		End Function
		Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal TimeSpanVal As TimeSpan, Optional AllowNull As Boolean = False) As SqlParameter
			If AllowNull Then
				' Here the "no value" marker is TimeSpan.MinValue, not a zero span.
				If TimeSpanVal.CompareTo(TimeSpan.MinValue) = 0 Then Return New SqlParameter(ParamName, DBNull.Value)
			End If
			Return New SqlParameter(ParamName, CType(TimeSpanVal, Object))
		End Function

#End Region
#Region "Convert to Value String"
		''' <summary>
		''' Builds literal text to splice into command strings. The value is wrapped in single
		''' quotes with embedded quotes doubled; for example, it's becomes 'it''s'. Truncation and
		''' null handling match the String overload of AsSqlParameter, with NULL written unquoted.
		''' </summary>
		Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
			Dim ReturnVal As String = ""
			If StrVal IsNot Nothing Then
				If StrVal.Length > MaxLength Then
					StrVal = StrVal.Substring(0, MaxLength)
				End If
				ReturnVal = STRING_QUOTE & QuoteLiteralText(StrVal) & STRING_QUOTE
			Else
				If AllowNulls Then
					ReturnVal = NULL_VALUE
				Else
					ReturnVal = ""
				End If
			End If
			Return ReturnVal
		End Function
		Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
			Dim ReturnVal As String = ""
			If CharVal = ChrW(0) Then
				If AllowNulls Then
					ReturnVal = NULL_VALUE
				Else
					ReturnVal = ""
				End If
			Else
				ReturnVal = STRING_QUOTE & QuoteLiteralText(CharVal.ToString) & STRING_QUOTE
			End If
			Return ReturnVal
		End Function
		Private Shared Function QuoteLiteralText(ByVal Text As String) As String
			Dim Quote As String = CStr(STRING_QUOTE)
			' STRING_QUOTE is a constant single character, so Quote always has length 1 here.
			If String.IsNullOrEmpty(Quote) Then Return Text
			Return Text.Replace(Quote, Quote & Quote)
		End Function
		Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
			' Booleans become the digits 1 and 0, not the words True and False.
			Return CStr(IIf(BoolVal, 1, 0))
		End Function
		Public Shared Function AsValueString(ByVal IntVal As Integer) As String
			Return IntVal.ToString
		End Function
		Public Shared Function AsValueString(ByVal DblVal As Double) As String
			' Invariant culture keeps the decimal point, so 1.5 is written 1.5 whatever the
			' thread's locale is.
			Return DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
		End Function
		Public Shared Function AsValueString(ByVal LongVal As Long) As String
			Return LongVal.ToString
		End Function
		Public Shared Function AsValueString(ByVal UShortVal As UInt16) As String
			Return UShortVal.ToString
		End Function
		Public Shared Function AsValueString(ByVal UIntVal As UInt32) As String
			Return UIntVal.ToString
		End Function
		Public Shared Function AsValueString(ByVal ULongVal As UInt64) As String
			Return ULongVal.ToString
		End Function
		Public Shared Function AsValueString(ByVal DateTimeVal As Date, Optional DateFmt As String = FULL_DATETIME_FORMAT, Optional AllowNull As Boolean = False) As String
			If AllowNull Then
				' Nothing (Date.MinValue) becomes unquoted NULL only when AllowNull is set. Every
				' other date is formatted with DateFmt and single-quoted.
				If DateTimeVal = Nothing Then Return NULL_VALUE
			End If
			Return STRING_QUOTE & DateTimeVal.ToString(DateFmt) & STRING_QUOTE
		End Function
		Public Shared Function AsValueString(ByVal TimeSpanVal As TimeSpan, Optional ByVal TimeFmt As String = FULL_TIMESPAN_FORMAT, Optional ByVal AllowNull As Boolean = False) As String
			Dim EmptyTimeSpan As New TimeSpan

			If AllowNull Then
				' Here the "no value" marker is a zero TimeSpan. For example, 1 h 2 min 3.5 s with
				' the default format gives '01:02:03.5000000'.
				If TimeSpanVal = EmptyTimeSpan Then Return NULL_VALUE
			End If
			Return STRING_QUOTE & TimeSpanVal.ToString(TimeFmt) & STRING_QUOTE
		End Function
#End Region
#Region "Extract Values from SqlReader"
		''' <summary>
		''' Reader values that are DBNull give the caller's fallback. Other values are converted
		''' with CStr and optionally trimmed. The numeric, date and boolean readers below follow the
		''' same pattern, and a value that cannot be converted throws.
		''' </summary>
		Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String, Optional ByVal TrimValue As Boolean = False) As String
			Dim Result As String

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				If TrimValue Then
					Result = CStr(Item).Trim
				Else
					Result = CStr(Item)
				End If
			End If

			Return Result
		End Function

		Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
			Dim Result As Integer

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				Result = CType(Item, Integer)
			End If

			Return Result
		End Function

		Public Shared Function GetDoubleValue(ByVal Item As Object, ByVal NULLValue As Double) As Double
			Dim Result As Double

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				Result = CType(Item, Double)
			End If

			Return Result
		End Function

		Public Shared Function GetDecimalValue(ByVal Item As Object, ByVal NULLValue As Decimal) As Decimal
			Dim Result As Decimal

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				Result = CType(Item, Decimal)
			End If

			Return Result
		End Function

		Public Shared Function GetDateValue(ByVal Item As Object, ByVal NULLValue As Date) As Date
			Dim Result As Date

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				Result = CType(Item, Date)
			End If

			Return Result
		End Function

		Public Shared Function GetTimeSpanValue(ByVal Item As Object, ByVal NULLValue As TimeSpan) As TimeSpan
			Dim Result As TimeSpan

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				Result = CType(Item, TimeSpan)
			End If

			Return Result
		End Function

		Public Shared Function GetBooleanValue(ByVal Item As Object, ByVal NULLValue As Boolean) As Boolean
			Dim Result As Boolean

			If IsDBNull(Item) Then
				Result = NULLValue
			Else
				' CBool accepts numeric columns, so 0 gives False and any other number gives True.
				Result = CBool(Item)
			End If

			Return Result
		End Function
#End Region
#Region "Handle SQL Exceptions"
		Private Shared Function CreateSqlParam(ByVal ParamName As String, ByVal DbType As SqlDbType) As SqlParameter
			Return New SqlParameter(ParamName, DbType)
		End Function
		Protected Sub LogMessage(ByVal Level As Logger.LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
			Logger.AppLogger.LogMsg(Level, Fmt, Params)
		End Sub
		''' <summary>
		''' Everything is logged at Critical level. For a SqlException it logs the error count, then
		''' each SqlError numbered from 1 with its message, source and procedure, then the command
		''' text when given. Any other exception is logged with the stack trace at this call site,
		''' followed by the exception itself.
		''' </summary>
		Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)

			If TypeOf Ex Is SqlException Then

				With CType(Ex, SqlException)

					LogMessage(Logger.LogLevel.Critical, "SQL exception with {0} error(s).", .Errors.Count)
					Dim ErrCount As Integer = 1
					For Each SqlErr As SqlError In .Errors
						LogMessage(Logger.LogLevel.Critical, "SQL error {0}: {1} (source: {2}, procedure: {3})", ErrCount, SqlErr.Message, SqlErr.Source, SqlErr.Procedure)
						ErrCount += 1
					Next SqlErr

					If CmdText IsNot Nothing Then
						LogMessage(Logger.LogLevel.Critical, "SQL command: {0}", CmdText)
					End If

				End With
			Else
				LogMessage(Logger.LogLevel.Critical, "Exception at {0}: {1}", New StackTrace().ToString, Ex)
			End If

		End Sub

#End Region
	End Class

End Namespace
