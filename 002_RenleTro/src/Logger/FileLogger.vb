Imports System.IO

Namespace Logger

    ''' <summary>
    ''' A Logger that will output log messages to the given file.
    ''' </summary>
    Partial Public Class FileLogger

        Inherits Logger

#Region "Private Members"

        Protected mLogFileDir As String = Nothing
        Protected mLogFileNamePrefix As String = Nothing
        ''' <summary>
        ''' MinValue never equals today's date, so the first PurgeOldLogs call always scans the
        ''' directory.
        ''' </summary>
        Protected mLogFileLastPurgeDate As DateTime = DateTime.MinValue
        Protected mAutoPurgeLogFileDirectory As Boolean = True
        ''' <summary>
        ''' The lock belongs to this instance, so it orders the writes made through this FileLogger.
        ''' </summary>
        Protected mLogFileLockObj As New Object

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Setting this goes through SetLogFileDirectory, so the value is trimmed and the folder is
        ''' created; if that fails, the previous directory is kept.
        ''' </summary>
        Public Property LogFilePath() As String
            Get
                Return mLogFileDir
            End Get
            Set(ByVal value As String)
                SetLogFileDirectory(value)
            End Set
        End Property

        Public ReadOnly Property LogFileNamePrefix() As String
            Get
                Return mLogFileNamePrefix
            End Get
        End Property

        ''' <summary>
        ''' Uses the current local date, so the name changes at midnight even if no message has been
        ''' written yet.
        ''' </summary>
        Public ReadOnly Property CurrentLogFileName() As String
            Get
                Return BuildLogFileName(DateTime.Now)
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Initializes the FileLogger.
        ''' </summary>
        Public Sub New()

            ' Call the base constructor
            MyBase.New()

            ' Set the default values for the file path and file name prefix
            InitLogFilePath()
            ' The prefix is also the search pattern PurgeOldLogs uses to pick files for deletion.
            mLogFileNamePrefix = My.Application.Info.AssemblyName
            PurgeOldLogs()

        End Sub

        ''' <summary>
        ''' Initializes the FileLogger.
        ''' </summary>
        ''' <param name="LogLevel">The level at which this logger will write log 
        ''' messages.</param>
        Public Sub New(ByVal LogLevel As LogLevel)

            ' Call the base constructor
            MyBase.New(LogLevel)

            ' Set the default values for the file path and file name prefix
            InitLogFilePath()
            mLogFileNamePrefix = My.Application.Info.AssemblyName
            PurgeOldLogs()

        End Sub

        ''' <summary>
        ''' Initializes the FileLogger.
        ''' </summary>
        ''' <param name="LogLevel">The level at which this logger will write log 
        ''' messages.</param>
        ''' <param name="LogFileDir">The directory in the file system where the
        ''' log file should be created.</param>
        ''' <param name="LogFileNamePrefix">A prefix that will be applied to all 
        ''' log file names written by this FileLogger.</param>
        Public Sub New(ByVal LogLevel As LogLevel, ByVal LogFileDir As String, _
            ByVal LogFileNamePrefix As String)

            MyBase.New(LogLevel)

            ' The directory must be set before PurgeOldLogs runs, because the purge lists files in
            ' mLogFileDir.
            SetLogFileDirectory(LogFileDir)
            mLogFileNamePrefix = LogFileNamePrefix
            PurgeOldLogs()

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Set the directory where future log files will be written.
        ''' </summary>
        ''' <param name="Dir">The directory for the log files.</param>
        Public Sub SetLogFileDirectory(ByVal Dir As String)

            Try

                ' The path is trimmed first so the same trimmed value is both created and stored.
                Dir = Trim$(Dir)
                If Not Directory.Exists(Dir) Then
                    Directory.CreateDirectory(Dir)
                End If

                ' The field is assigned only after the folder exists; if creation throws, the old
                ' directory stays in use.
                mLogFileDir = Dir

            Catch E As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Log a message to the log file.
        ''' </summary>
        ''' <param name="Timestamp">The time that an event described in the log 
        ''' message occurred.</param>
        ''' <param name="Level">The severity level of the event described in the 
        ''' log message.</param>
        ''' <param name="Fmt">Fmt is evaluated with the given Params to produce 
        ''' the log message.  Fmt is passed to String.Format to create the final 
        ''' message.</param>
        ''' <param name="Params">Parameters that are used to evaluate the given 
        ''' Fmt to produce the final log message.  Params is passed to 
        ''' String.Format to create the final message.</param>
        ''' <returns>True iff the message was logged successfully, false 
        ''' otherwise.</returns>
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, _
            ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean

            Try

                ' Write the message to the log file
                Return LogMessageToFile(Timestamp, FormatMessage(Timestamp, Level, Fmt, Params))

            Catch E As Exception

                Return False

            End Try

        End Function


        ''' <summary>
        ''' Build the name of the log file that would be used by this 
        ''' FileLogger if the given DateTime was used to write a log message.
        ''' </summary>
        ''' <param name="dt">The DateTime of the instance to use to evaluate 
        ''' the log file name.</param>
        ''' <returns>The name of the log file that would be used by this 
        ''' FileLogger if the given datetime was used to write a log message.  
        ''' </returns>
        Protected Function BuildLogFileName(ByVal dt As DateTime) As String

            ' Gives one file per calendar day of the timestamp passed in, named
            ' "<prefix>_yyyyMMdd.txt". A message stamped just before midnight goes into that day's
            ' file even if it is written after midnight.
            Return Path.Combine(mLogFileDir, mLogFileNamePrefix & "_" & _
                dt.ToString("yyyyMMdd") & ".txt")

        End Function


        ''' <summary>
        ''' Write the given message to the current log file.
        ''' </summary>
        ''' <param name="Timestamp">The timestamp when the event being 
        ''' logged in message occurred.</param>
        ''' <param name="Message">The message to be written to the log.</param>
        Protected Function LogMessageToFile(ByVal Timestamp As DateTime, _
            ByVal Message As String) As Boolean

            Try

                ' Make sure the log file directory is still there
                If Not Directory.Exists(mLogFileDir) Then
                    ' Creates the folder again if it was removed after construction.
                    Directory.CreateDirectory(mLogFileDir)
                End If

                ' Synchronize access to the log file so only one logger is writing to it at a time
                SyncLock mLogFileLockObj

                    ' Remove outdated log files first
                    PurgeOldLogs()

                    ' Now, open the log file and write the message
                    Dim LogFileName As String = BuildLogFileName(Timestamp)

                    ' True opens the file in append mode. With ASCII encoding, characters outside
                    ' ASCII are written as '?'.
                    Dim StrWriter As StreamWriter = New StreamWriter(LogFileName, True, System.Text.Encoding.ASCII)
                    Try
                        StrWriter.WriteLine(Message)
                    Finally
                        If Not StrWriter Is Nothing Then
                            ' Closing after every line flushes the message and releases the file,
                            ' so no handle is held between writes.
                            StrWriter.Close()
                        End If
                    End Try

                End SyncLock

                Return True

            Catch E As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Purges old log files from the log file directory
        ''' </summary>
        Protected Sub PurgeOldLogs()

            ' Without a directory (it could not be created) there is nothing to purge.
            If Not mAutoPurgeLogFileDirectory OrElse mLogFileDir Is Nothing Then
                Return
            End If

            ' Purge at most once per day
            If Me.mLogFileLastPurgeDate.CompareTo(DateTime.Now.Date) <> 0 Then

                ' Load the list of files in the directory
                Dim DirInfo As DirectoryInfo = New DirectoryInfo(mLogFileDir)
                ' The pattern matches any file whose name starts with the prefix. For example,
                ' prefix "App" also matches "AppTools_x.txt".
                Dim ExistingFiles() As FileInfo = DirInfo.GetFiles(mLogFileNamePrefix & "*")

                For Each FileInfo As FileInfo In ExistingFiles

                    ' Age is judged by file creation time, not by the date in the name. The cutoff
                    ' is exactly seven days before now, to the second.
                    If FileInfo.CreationTime < DateTime.Now.AddDays(-7) Then
                        Try
                            FileInfo.Delete()
                        Catch E As Exception
                            ' A locked or read-only file stays until the next day's purge.
                        End Try
                    End If

                Next

                ' The date is recorded after the whole loop, also when a file could not be deleted.
                Me.mLogFileLastPurgeDate = DateTime.Now.Date

            End If

        End Sub

#End Region

#Region " Private Helper Methods "

        ''' <summary>
        ''' Initializes the log file path
        ''' </summary>
        Protected Sub InitLogFilePath()

            ' A Static local keeps its value between calls, so the path is worked out once and
            ' reused.
            Static LogDir As String = Nothing

            If LogDir Is Nothing Then

                ' Get the names that make up the log file path
                Dim CompanyName As String = My.Application.Info.CompanyName
                Dim ProductName As String = My.Application.Info.ProductName

                ' Make sure the names don't have any characters that aren't valid in a
                ' file name
                For Each C As Char In Path.GetInvalidFileNameChars
                    ' Invalid characters become "_" so company and product names can be used as
                    ' folder names.
                    CompanyName = CompanyName.Replace(C, "_")
                    ProductName = ProductName.Replace(C, "_")
                Next

                ' Now, combine the absolute log file path.
                LogDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                LogDir = Path.Combine(LogDir, CompanyName)
                LogDir = Path.Combine(LogDir, ProductName)

            End If

            SetLogFileDirectory(LogDir)

        End Sub

#End Region

    End Class

End Namespace
