Imports System.Data.SqlClient

Namespace Warehouse_Inventory.DB
    ''' <summary>
    ''' Creates the program's tables that are missing, from the schema script that ships with it.
    ''' </summary>
    Public NotInheritable Class DatabaseTools
        Public Shared Sub CreateDatabase()
            Dim Script As String
            Using Reader As New IO.StreamReader(GetType(DatabaseTools).Assembly.GetManifestResourceStream("Warehouse_Inventory.DB.Schema.sql"))
                Script = Reader.ReadToEnd()
            End Using
            ' A database that cannot be reached is reported by the caller's DatabaseExists check.
            Try
                Using Connection As New SqlConnection(My.Settings.LocalDbConnectionString)
                    Connection.Open()
                    Using Command As New SqlCommand(Script, Connection)
                        Command.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As SqlException
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "Cannot create the database tables: {0}", ex.Message)
            End Try
        End Sub
    End Class
End Namespace
