Imports System.Data.Linq
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports Warehouse_Inventory

''' <summary>
''' The program's database through its own RFIDWarehouseDB and SqlConnectionManager, against the
''' stand-in SQL Server.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests
    ''' <summary>The program's connection string (its app.config and setting default).</summary>
    Friend Const ConnectionString As String = "Data Source=localhost;Initial Catalog=RFIDWarehouse;User ID=warehouse;Password=warehouse"

    ''' <summary>
    ''' A SqlConnectionManager as the program subclasses it, with the test's rows written through
    ''' parameterised commands.
    ''' </summary>
    Friend Class TestDb
        Inherits SqlConnectionManager
        Implements IDisposable

        Public Sub New()
            ' Creates any missing tables before the connection opens, so every test starts with
            ' the full schema. The first test below relies on it also re-creating a table that was
            ' dropped.
            Warehouse_Inventory.DB.DatabaseTools.CreateDatabase()
            OpenDatabase(ConnectionString)
        End Sub

        ''' <summary>
        ''' Closes the manager's connection. Rows written inside a Using block are still there
        ''' afterwards, because each test reads them back through a separate RFIDWarehouseDB once
        ''' the block has ended.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            CloseDatabase()
        End Sub

        ''' <summary>The lock the manager's commands hold while they run.</summary>
        Public ReadOnly Property CommandLock As Object
            Get
                ' Returns the manager's own lock object, so a test can hold it exactly as the
                ' manager's commands do.
                Return mLockObject
            End Get
        End Property

        ''' <summary>
        ''' Builds the command on the manager's open connection and runs it through
        ''' ExecuteNonQuery(Cmd, Sql), which returns the affected row count. The tests expect 1 for
        ''' a single-row insert. Every call passes freshly built parameters, because a SqlParameter
        ''' already in one command's collection cannot be added to another.
        ''' </summary>
        Public Function Run(ByVal Sql As String, ByVal ParamArray Params() As SqlParameter) As Integer
            Dim Cmd As SqlCommand = mSqlConnection.CreateCommand()
            Cmd.Parameters.AddRange(Params)
            Return ExecuteNonQuery(Cmd, Sql)
        End Function

        ''' <summary>
        ''' Inserts one Readers row, then one AntennaConfigurations row per antenna number, keyed
        ''' back to the serial. If no antenna numbers are passed, only the reader row is written.
        ''' Every antenna gets TxPower 25.0, RxSens -60 and the location "Dock
        ''' &lt;serial&gt;/&lt;antenna&gt;", so serial 101-00-00-0002 with antenna 3 gives "Dock
        ''' 101-00-00-0002/3".
        ''' </summary>
        Public Sub AddReader(ByVal Serial As String, ByVal Name As String, ByVal Ip As String, ByVal Mac As String, ByVal Enabled As Boolean, ByVal ParamArray Antennas() As Integer)
            Run("INSERT INTO Readers (SerialNumber, ReaderName, IPAddress, MACAddress, Enabled) VALUES (@s, @n, @i, @m, @e)",
                AsSqlParameter("@s", Serial, 14, False), AsSqlParameter("@n", Name, 50, True), AsSqlParameter("@i", Ip, 15, True),
                AsSqlParameter("@m", Mac, 17, True), AsSqlParameter("@e", Enabled))
            For Each Antenna As Integer In Antennas
                Run("INSERT INTO AntennaConfigurations (ReaderId, AntennaNumber, TxPower_dBm, RxSens_dBm, LocationName, Enabled) VALUES (@r, @a, @t, @x, @l, @e)",
                    AsSqlParameter("@r", Serial, 14, False), AsSqlParameter("@a", Antenna), AsSqlParameter("@t", 25.0), AsSqlParameter("@x", -60),
                    AsSqlParameter("@l", "Dock " & Serial & "/" & Antenna, 100, True), AsSqlParameter("@e", True))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Returns a new context whose reader queries also fetch each reader's AntennaConfigs. LINQ to
    ''' SQL only accepts LoadOptions before the context runs its first query, so a fresh context is
    ''' built on every call.
    ''' </summary>
    Private Shared Function Context() As RFIDWarehouseDB
        Dim Db As New RFIDWarehouseDB(ConnectionString)
        Dim Options As New DataLoadOptions
        Options.LoadWith(Of ReaderInfo)(Function(Reader) Reader.AntennaConfigs)
        Db.LoadOptions = Options
        Return Db
    End Function

    <Fact>
    Public Sub CreateDatabaseMakesTheMissingTablesAndTheDatabaseExists()
        Using Db As New TestDb()
            Db.Run("DROP TABLE CurrentTagLocation")
            ' With the table gone, ExecuteCountQuery is expected to return -5 rather than throw.
            ' Calling CreateDatabase again must then restore the table with no rows.
            Assert.Equal(-5, Db.ExecuteCountQuery("SELECT COUNT(*) FROM CurrentTagLocation"))
            Warehouse_Inventory.DB.DatabaseTools.CreateDatabase()
            Assert.Equal(0, Db.ExecuteCountQuery("SELECT COUNT(*) FROM CurrentTagLocation"))
        End Using
        Assert.True(New RFIDWarehouseDB(ConnectionString).DatabaseExists())
        ' Changing only the catalog name in the connection string must make DatabaseExists report
        ' False.
        Assert.False(New RFIDWarehouseDB(ConnectionString.Replace("RFIDWarehouse", "NoSuchCatalog")).DatabaseExists())
    End Sub

    <Fact>
    Public Sub ReadersLoadWithTheirAntennaConfigurations()
        Using Db As New TestDb()
            Db.AddReader("101-00-00-0001", "North", "127.0.1.1", "00:16:25:01:00:01", True, 1, 2)
            Db.AddReader("101-00-00-0002", "South", "127.0.1.2", "00:16:25:01:00:02", False, 1, 3)
        End Using
        ' All tests share one database, and each test uses its own serial prefix (101- to 107-).
        ' Filtering on "101-" therefore sees only this test's two readers.
        Dim Readers = Context().Readers.Where(Function(R) R.SerialNumber.StartsWith("101-")).ToList()
        Assert.Equal(2, Readers.Count)
        Dim South As ReaderInfo = Readers.Single(Function(R) R.ReaderName = "South")
        Assert.False(South.Enabled)
        ' The antenna numbers are sorted first, because the order of the loaded configurations is
        ' not fixed.
        Assert.Equal({1, 3}, South.AntennaConfigs.Select(Function(A) A.AntennaNumber).OrderBy(Function(N) N).ToArray())
        Assert.Equal("Dock 101-00-00-0002/3", South.AntennaConfigs.Single(Function(A) A.AntennaNumber = 3).LocationName)
    End Sub

    <Fact>
    Public Sub TheEditDialogsLookupsFindReadersBySerialIpAndMac()
        Using Db As New TestDb()
            Db.AddReader("102-00-00-0001", "East", "127.0.2.1", "00:16:25:02:00:01", True)
            Db.AddReader("102-00-00-0002", "West", "127.0.2.2", "00:16:25:02:00:02", True)
        End Using
        ' Each Where below runs as its own query against the Readers table.
        Dim Readers = New RFIDWarehouseDB(ConnectionString).Readers
        Assert.Equal("East", Readers.Where(Function(R) R.SerialNumber = "102-00-00-0001").First().ReaderName)
        Assert.Null(Readers.Where(Function(R) R.SerialNumber = "102-99-99-9999").FirstOrDefault())
        ' These lookups count other readers using an address while leaving out one serial. Leaving
        ' out the other reader finds East's IP once; leaving out East itself finds it 0 times.
        Assert.Equal(1, Readers.Where(Function(R) R.IPAddress = "127.0.2.1" AndAlso R.SerialNumber <> "102-00-00-0002").Count())
        Assert.Equal(0, Readers.Where(Function(R) R.IPAddress = "127.0.2.1" AndAlso R.SerialNumber <> "102-00-00-0001").Count())
        Assert.Equal("102-00-00-0002", Readers.Where(Function(R) R.MACAddress = "00:16:25:02:00:02" AndAlso R.SerialNumber <> "102-00-00-0001").First().SerialNumber)
    End Sub

    <Fact>
    Public Sub SubmitChangesUpdatesAReader()
        Using Db As New TestDb()
            Db.AddReader("103-00-00-0001", "Old name", "127.0.3.1", "00:16:25:03:00:01", True)
        End Using
        ' The same context that loaded the reader must call SubmitChanges, because only it tracks
        ' the changes made to that object.
        Dim Editing As New RFIDWarehouseDB(ConnectionString)
        Dim Reader As ReaderInfo = Editing.Readers.Where(Function(R) R.SerialNumber = "103-00-00-0001").First()
        Reader.ReaderName = "New name"
        Reader.Enabled = False
        Reader.License = "licence text"
        Editing.SubmitChanges()
        ' The values are read back through a new context. The editing context would hand back its
        ' own cached object and so would not prove the write reached the database.
        Dim Saved As ReaderInfo = New RFIDWarehouseDB(ConnectionString).Readers.Where(Function(R) R.SerialNumber = "103-00-00-0001").First()
        Assert.Equal("New name", Saved.ReaderName)
        Assert.False(Saved.Enabled)
        Assert.Equal("licence text", Saved.License)
    End Sub

    <Fact>
    Public Sub AllAntennaConfigurationsAreReadAsTagManagerReadsThem()
        Using Db As New TestDb()
            Db.AddReader("104-00-00-0001", "Gate", "127.0.4.1", "00:16:25:04:00:01", True, 1, 2)
        End Using
        Dim Configs = (From Config As AntennaConfig In New RFIDWarehouseDB(ConnectionString).ReaderConfiguration).ToList()
        ' The configurations are keyed by LocationId, which this test expects to be
        ' "<serial>/<antenna>". ToDictionary would throw if two rows shared a LocationId.
        Dim Gate = Configs.Where(Function(C) C.ReaderId = "104-00-00-0001").ToDictionary(Function(C) C.LocationId)
        Assert.Equal(2, Gate.Count)
        Assert.Equal(25.0, Gate("104-00-00-0001/2").TxPower_dBm)
        Assert.Equal(-60, Gate("104-00-00-0001/2").RxSens_dBm)
    End Sub

    <Fact>
    Public Sub SqlConnectionManagerRunsQueriesAndCounts()
        Using Db As New TestDb()
            Assert.Equal(1, Db.Run("INSERT INTO Readers (SerialNumber, ReaderName, Enabled) VALUES (@s, @n, @e)",
                                   SqlConnectionManager.AsSqlParameter("@s", "105-00-00-0001", 14, False), SqlConnectionManager.AsSqlParameter("@n", "Yard", 50, True), SqlConnectionManager.AsSqlParameter("@e", True)))
            ' ExecuteQuery returns an open reader. Disposing it in the Using block frees the
            ' connection for the next command.
            Using Reader As SqlDataReader = Db.ExecuteQuery("SELECT ReaderName, Enabled FROM Readers WHERE SerialNumber = '105-00-00-0001'")
                Assert.True(Reader.Read())
                Assert.Equal("Yard", Reader.GetString(0))
                Assert.True(Reader.GetBoolean(1))
            End Using
            Assert.Equal("Yard", Db.ExecuteSingleItemQuery("SELECT ReaderName FROM Readers WHERE SerialNumber = '105-00-00-0001'"))
            Assert.Equal(1, Db.ExecuteCountQuery("SELECT COUNT(*) FROM Readers WHERE SerialNumber LIKE '105-%'"))
            ' A query that returns no rows is also expected to give -5.
            Assert.Equal(-5, Db.ExecuteCountQuery("SELECT ReaderName FROM Readers WHERE SerialNumber = 'none'"))
            Assert.Equal(1, Db.ExecuteNonQuery("UPDATE Readers SET ReaderName = 'Yard 2' WHERE SerialNumber = '105-00-00-0001'"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlConnectionManagerExecuteQueryWaitsForACommandInProgress()
        Using Db As New TestDb()
            Dim Query As Threading.Tasks.Task(Of String)
            ' While this thread holds the manager's lock, the query started on another task must
            ' stay blocked.
            SyncLock Db.CommandLock   ' as ExecuteNonQuery holds it, e.g. through its deadlock back-off
                Query = Threading.Tasks.Task.Run(Function()
                                                     Using Reader As SqlDataReader = Db.ExecuteQuery("SELECT 'done'")
                                                         Reader.Read()
                                                         Return Reader.GetString(0)
                                                     End Using
                                                 End Function)
                ' If the query has not finished within 500 ms, ExecuteQuery is waiting for the
                ' lock rather than running alongside the held command.
                Assert.False(Query.Wait(500))
            End SyncLock
            ' Reading Result waits until the query finishes, which can only happen once the lock
            ' has been released above.
            Assert.Equal("done", Query.Result)
        End Using
    End Sub

    <Fact>
    Public Sub DataMiscCopyTableCopiesRowsWithNullableTextColumns()
        Using Db As New TestDb()
            ' No IP or MAC is given, so those columns are stored as NULL.
            Db.AddReader("107-00-00-0001", "Gate", Nothing, Nothing, True)
            Db.ExecuteNonQuery("CREATE TABLE ReaderCopy (SerialNumber nvarchar(14) NOT NULL, ReaderName nvarchar(50) NULL, IPAddress nvarchar(15) NULL)")
            ' Source and destination use separate connections, even though both point at the same
            ' catalog.
            Using Source As New SqlConnection(ConnectionString), Destination As New SqlConnection(ConnectionString)
                Assert.True(RenleTro.Data.Misc.CopyTable(Source, "SELECT SerialNumber, ReaderName, IPAddress FROM Readers WHERE SerialNumber = '107-00-00-0001'", Destination, "ReaderCopy"))
            End Using
            Assert.Equal("Gate", Db.ExecuteSingleItemQuery("SELECT ReaderName FROM ReaderCopy WHERE SerialNumber = '107-00-00-0001'"))
            ' A NULL source value must arrive in the copy as DBNull.Value.
            Assert.Equal(DBNull.Value, Db.ExecuteSingleItemQuery("SELECT IPAddress FROM ReaderCopy WHERE SerialNumber = '107-00-00-0001'"))
        End Using
    End Sub

    <Fact>
    Public Sub ADuplicateKeyRaisesSqlExceptionAndExecuteNonQueryLogsItAndReturnsZero()
        Const Insert As String = "INSERT INTO Readers (SerialNumber, Enabled) VALUES ('106-00-00-0001', 1)"
        Using Db As New TestDb(), Log As New LogCapture()
            Assert.Equal(1, Db.ExecuteNonQuery(Insert))
            Using Connection As New SqlConnection(ConnectionString)
                Connection.Open()
                ' A plain SqlCommand on its own connection lets the duplicate key surface as a
                ' SqlException naming the UNIQUE constraint.
                Dim Ex = Assert.Throws(Of SqlException)(Sub() Call New SqlCommand(Insert, Connection).ExecuteNonQuery())
                Assert.Contains("UNIQUE", Ex.Message)
            End Using
            ' Sent through the manager, the same duplicate insert is expected to return 0 and
            ' record the command text in the log instead of throwing.
            Assert.Equal(0, Db.ExecuteNonQuery(Insert))
            Assert.True(Log.Has("SQL command: " & Insert))
        End Using
    End Sub
End Class
