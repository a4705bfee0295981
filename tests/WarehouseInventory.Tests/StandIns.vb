Imports System.IO

''' <summary>
''' A stand-in from stubs/ started for a test the way the README starts it, and stopped at Dispose.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Private ReadOnly mProcess As Process
    Private ReadOnly mOutput As New List(Of String)

    Public Sub New(ByVal Stub As String, ByVal Arguments As String)
        Dim Exe As String = Path.Combine(RepoRoot, "stubs", Stub, "bin", "Debug", "net48", Stub & ".exe")
        mProcess = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Exe & """ " & Arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}}
        AddHandler mProcess.OutputDataReceived, Sub(s, e)
                                                    If e.Data IsNot Nothing Then SyncLock mOutput : mOutput.Add(e.Data) : End SyncLock
                                                End Sub
        mProcess.Start()
        mProcess.BeginOutputReadLine()
        mProcess.BeginErrorReadLine()
        If Not WaitForOutput("listening", 30000) Then Throw New TimeoutException(Stub & " did not start")
    End Sub

    ''' <summary>
    ''' The stand-in's database file for the program's catalog, in a new folder; the schema is the program's to create.
    ''' </summary>
    Public Shared Function StartDatabase() As StandIn
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "wi-db-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return New StandIn("SqlServer", """" & Path.Combine(Folder, "RFIDWarehouse.sqlite") & """")
    End Function

    Public Function WaitForOutput(ByVal Text As String, ByVal Timeout_ms As Integer) As Boolean
        Dim Until As Date = Date.Now.AddMilliseconds(Timeout_ms)
        Do
            SyncLock mOutput
                If mOutput.Exists(Function(Line) Line.Contains(Text)) Then Return True
            End SyncLock
            If mProcess.HasExited Then Return False
            Threading.Thread.Sleep(50)
        Loop While Date.Now < Until
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit(5000)
    End Sub
End Class

''' <summary>
''' One stand-in SQL Server for the tests that use the program's database: SqlClient pools its
''' connections, so the server stays up for the whole run.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public ReadOnly Server As StandIn = StandIn.StartDatabase()

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

''' <summary>
''' Collects what the program logs while it is alive.
''' </summary>
Public Class LogCapture
    Inherits RenleTro.Logger.Logger
    Implements IDisposable

    Private ReadOnly mMessages As New List(Of String)

    Public Sub New()
        MyBase.New(RenleTro.Logger.LogLevel.Debug)
        RenleTro.Logger.AppLogger.Add(Me)
    End Sub

    Protected Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As RenleTro.Logger.LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        SyncLock mMessages
            mMessages.Add(Level.ToString() & " " & FormatMessage(Timestamp, Level, Fmt, Params))
        End SyncLock
        Return True
    End Function

    Public Function Has(ByVal Text As String) As Boolean
        Return Count(Text) > 0
    End Function

    Public Function Count(ByVal Text As String) As Integer
        SyncLock mMessages
            Return mMessages.FindAll(Function(Line) Line.Contains(Text)).Count
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RenleTro.Logger.AppLogger.Remove(Me)
    End Sub
End Class
