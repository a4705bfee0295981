' Provides connection-string and table-copy helpers built on the ADO.NET interfaces.
' SetSqlConnectTimeout rewrites or appends a timeout setting in a connection string. CopyTable
' streams rows from a source query into a destination table and replaces that table's contents
' within one transaction. The overload that takes only a table name builds a SELECT * query and
' hands it to the query overload, which opens either connection if it is closed and closes both on
' exit.
Namespace Data

    Public Module Misc

        Public Function SetSqlConnectTimeout(ByVal SqlConnectionString As String, ByVal ConnectionTimeout As Int32) As String
            Try
                Dim timeoutSetting As String =
                    String.Concat("Connection Timeout=", ConnectionTimeout)
                ' If a timeout setting already exists, it is matched case-insensitively with any
                ' spacing and replaced in place, so "connection timeout = 15" with 30 becomes
                ' "Connection Timeout=30".
                If System.Text.RegularExpressions.Regex.IsMatch(SqlConnectionString,
                                         "Connection\s*Timeout\s*=\s*\d+", System.Text.RegularExpressions.RegexOptions.IgnoreCase) _
                    Then
                    Return System.Text.RegularExpressions.Regex.Replace(SqlConnectionString,
                                          "Connection\s*Timeout\s*=\s*\d+", timeoutSetting, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Else
                    ' Otherwise one trailing semicolon and any trailing whitespace are stripped
                    ' before appending, so "Server=x;" and "Server=x" both become
                    ' "Server=x;Connection Timeout=30".
                    Return String.Concat(System.Text.RegularExpressions.Regex.Replace(SqlConnectionString,
                                         ";\s*$", String.Empty), ";", timeoutSetting)
                End If
            Catch ex As Exception
                ' On any exception the input string is returned unchanged.
                Return SqlConnectionString 'Return original value
            End Try
        End Function

        Public Function CopyTable(ByVal Source As IDbConnection, ByVal Destination As IDbConnection, ByVal TableName As String) As Boolean
            Return CopyTable(Source, String.Concat("SELECT * FROM ", TableName), Destination, TableName)
        End Function

        Public Function CopyTable(ByVal Source As IDbConnection, ByVal SourceSql As String, ByVal Destination As IDbConnection, ByVal DstTableName As String) As Boolean
            'Copy all of the information from the "Source" table into the "Destination" table.
            Try
                If Source.State = ConnectionState.Closed Then Source.Open()
                If Destination.State = ConnectionState.Closed Then Destination.Open()

                Dim selectSrcCommand As IDbCommand = Source.CreateCommand()
                selectSrcCommand.CommandText = SourceSql
                Dim selectSrcReader As IDataReader = selectSrcCommand.ExecuteReader

                Dim insertCommand As IDbCommand = Destination.CreateCommand()

                Dim DstColumns As New List(Of String)()
                Dim DstColumnsParams As New List(Of String)()

                ' The schema table has one row per result column, and each one becomes a
                ' destination column plus a parameter named after it, so the destination must use
                ' the same column names as the source.
                Dim sourceSch As DataTable = selectSrcReader.GetSchemaTable

                For Each row As DataRow In sourceSch.Rows
                    Dim columnName As String = CStr(row.Item("ColumnName"))
                    Dim columnParam As String = String.Concat("@", columnName)
                    Dim insertParameter As IDbDataParameter = insertCommand.CreateParameter()
                    insertParameter.ParameterName = columnName
                    insertParameter.Value = columnParam

                    If row.Item("DataType") Is GetType(DateTime) Then
                        insertParameter.DbType = DbType.DateTime
                    End If

                    ' Nullable DateTime columns are switched from DateTime to Date, and the Date
                    ' type is what later triggers the year check.
                    If String.Compare(CStr(row.Item("AllowDBNull")), "True", True) = 0 AndAlso row.Item("DataType") Is GetType(DateTime) Then
                        insertParameter.DbType = DbType.Date
                    End If

                    insertCommand.Parameters.Add(insertParameter)

                    DstColumns.Add(columnName)
                    DstColumnsParams.Add(columnParam)
                Next

                ' The DELETE and all inserts share one transaction, so a rollback after a failure
                ' part way through leaves the destination's earlier rows in place.
                Dim DstTrans As IDbTransaction = Destination.BeginTransaction

                Try
                    Dim clearCmd As IDbCommand = Destination.CreateCommand()
                    clearCmd.Connection = Destination
                    clearCmd.Transaction = DstTrans
                    clearCmd.CommandText = String.Format("DELETE FROM [{0}]", DstTableName)
                    clearCmd.ExecuteNonQuery()

                    insertCommand.Connection = Destination
                    insertCommand.Transaction = DstTrans
                    ' For example, columns Id and Name copied into Users give "INSERT INTO [Users]
                    ' (Id,Name) VALUES (@Id,@Name);".
                    insertCommand.CommandText = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2});", DstTableName,
                                                       String.Join(",", DstColumns.ToArray()),
                                                       String.Join(",", DstColumnsParams.ToArray()))

                    While selectSrcReader.Read
                        For Each param As IDbDataParameter In insertCommand.Parameters
                            ' Each value is looked up by column name in the current source row,
                            ' and the same command and parameters are reused for every row.
                            Dim colValue As Object = selectSrcReader(param.ParameterName)
                            Dim colType As DbType = param.DbType
                            If colType = DbType.Date Then
                                If Not IsDBNull(colValue) Then
                                    Dim dt As DateTime = CDate(colValue)
                                    ' For Date-typed parameters, a date before 1970 is inserted as
                                    ' null: 1965-03-01 becomes DBNull, while 1970-01-01 is kept.
                                    If dt.Year < 1970 Then
                                        colValue = DBNull.Value
                                    End If
                                End If
                            End If

                            param.Value = colValue
                        Next

                        insertCommand.ExecuteNonQuery()
                    End While

                    DstTrans.Commit()
                    ' True is returned only after the commit, and the Finally block still closes
                    ' both connections.
                    Return True
                Catch ex As Exception
                    ' A failure inside the transaction is logged and a rollback is attempted, with
                    ' any rollback failure logged separately; control then falls through to return
                    ' False.
                    Logger.Log(Logger.LogLevel.Warning, "Data.CopyTable failed: {0}", ex)
                    Try
                        DstTrans.Rollback()
                    Catch ex2 As Exception
                        Logger.Log(Logger.LogLevel.Warning, "Data.CopyTable failed: {0}", ex2)
                    End Try
                End Try

            Catch ex As Exception
                ' This catch logs failures that happen before the transaction starts, such as
                ' opening a connection or running the source query.
                Logger.Log(Logger.LogLevel.Warning, "Data.CopyTable failed: {0}", ex)
            Finally
                ' Both connections are closed here even if they were already open when the method
                ' was called.
                Destination.Close()
                Source.Close()
            End Try

            Return False
        End Function

    End Module

End Namespace
