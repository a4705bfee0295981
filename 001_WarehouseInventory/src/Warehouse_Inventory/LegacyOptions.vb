Namespace Warehouse_Inventory
    ''' <summary>
    ''' The tag logger's options, read from the program's settings.
    ''' </summary>
    Public NotInheritable Class LegacyOptions
        ''' <summary>
        ''' This and the next two properties read My.Settings on every access instead of caching a
        ''' value, so a setting that is changed and reloaded at run time is seen at the next read.
        ''' </summary>
        Public Shared ReadOnly Property TagLoggerWatchdogPeriod As Integer
            Get
                Return My.Settings.TagLoggerWatchdogPeriod
            End Get
        End Property

        Public Shared ReadOnly Property MaxTeUnprocessed As Integer
            Get
                Return My.Settings.MaxTeUnprocessed
            End Get
        End Property

        Public Shared ReadOnly Property MaxConsecutiveCycles As Integer
            Get
                Return My.Settings.MaxConsecutiveCycles
            End Get
        End Property

        Public NotInheritable Class DatabaseSettings
            ''' <summary>
            ''' This is the same LocalDbConnectionString setting that DatabaseTools.CreateDatabase
            ''' opens to create the tables.
            ''' </summary>
            Public Shared ReadOnly Property ConnectionString As String
                Get
                    Return My.Settings.LocalDbConnectionString
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Opens the connection right away through the manager and passes the timeout through
        ''' unchanged; the class keeps no reference to DB afterwards.
        ''' </summary>
        Public Shared Sub ConfigureSqlConnectionManager(ByVal DB As RenleTro.Data.SqlConnectionManager, ByVal ConnectionString As String, ByVal ConnectionTimeout As Integer)
            DB.OpenDatabase(ConnectionString, ConnectionTimeout)
        End Sub
    End Class

    ''' <summary>
    ''' The tag loggers that report by e-mail. This project sends no e-mail; it keeps the list,
    ''' each logger once.
    ''' </summary>
    Public NotInheritable Class EmailInterface
        Private Shared ReadOnly mClients As New List(Of TagLogManager)

        Public Shared Sub AddClient(ByVal Client As TagLogManager)
            ' The check and the add happen under one lock on the shared list, so two threads
            ' registering the same logger at once cannot both add it.
            SyncLock mClients
                If Not mClients.Contains(Client) Then mClients.Add(Client)
            End SyncLock
        End Sub
    End Class
End Namespace
