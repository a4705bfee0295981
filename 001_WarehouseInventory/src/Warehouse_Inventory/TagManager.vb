Option Strict On
Option Explicit On

Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Threading
Imports RenleTro.Transport
Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj

Namespace Warehouse_Inventory


  '...................................................................
  Public Class TagManager
    Inherits ThreadManager
    '...................................................................

    Public Delegate Sub LocationChangeDelegate(ByVal ContainerId As String, ByVal LocationName As String)
    Public Event LocationChange As LocationChangeDelegate

    Private Const DEFAULT_LONG_SEARCH_RATE As Integer = 5000

    Public mDataQueue As New BlockingQueue(Of TagActivity)(1)

    Private mTagLog As TagLogManager
    Private mAntennaConfig As SortedList(Of String, AntennaConfig)

    Private mTagProfiles As SortedList(Of String, TagProfile)
    Private mWarehouseDB As RFIDWarehouseDB

    ''' <summary>
    ''' GE240 tags decode as GE240 from the first read on.
    ''' </summary>
    Public Sub New()
      GE240Factory.Register()
    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "TagManager"
      End Get
    End Property


    ''' <summary>
    ''' Drains every queued read, then waits on the stop event. A stop therefore takes effect only
    ''' after the queue is empty, and an exception is logged and the loop keeps running.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
      Dim [Handles](1) As System.Threading.WaitHandle
      [Handles](0) = ShutdownEvent
      [Handles](1) = mDataQueue.WaitDequeue

      Dim ExitLoop As Boolean = False
      Dim Timeout As Integer = NO_TIMEOUT

      InitializeThread()

      Do
        Try
          While Not mDataQueue.IsEmpty
            ProcessTagActivity(mDataQueue.Dequeue(ITEM_POP_TIMEOUT))
          End While

          ' Reads queued during this wait are handled on the next pass.
          If ShutdownEvent.WaitOne(ITEM_POP_TIMEOUT, False) Then
            ' The stop event is set
            ExitLoop = True
          End If

        Catch ex As Exception
          Log(LogLevel.Warning, "Error in {0}: {1}", Me.Name, ex.ToString())
        End Try
      Loop Until ExitLoop

      CleanupThread()

    End Sub


    Private Sub CleanupThread()
      mTagLog.ShutdownWithWait()

    End Sub


    Private Sub InitializeThread()
      ' Configured antennas come first and database readers are added after them by LocationId.
      ' SortedList.Add throws on a duplicate LocationId, and that exception is raised outside the
      ' guarded loop.
      mAntennaConfig = GetAntennaConfigurations()
      mTagLog = New TagLogManager
      mTagProfiles = GetTagProfiles()

      mWarehouseDB = New RFIDWarehouseDB(My.Settings.LocalDbConnectionString)

      For Each Config As AntennaConfig In mWarehouseDB.ReaderConfiguration
        mAntennaConfig.Add(Config.LocationId, Config)
      Next

      mTagLog.Start()

    End Sub


    Protected Sub ProcessTagActivity(ByVal TA As TagActivity)
      ProcessArrivalTagActivity(TA)

    End Sub

    Private Sub ProcessArrivalTagActivity(TA As TagActivity)
      Dim LocationName As String = Elements.UnknownLocation
      ' A reader number with no configured entry is still logged, under the unknown location.
      If mAntennaConfig.ContainsKey(TA.LocationId) Then
        LocationName = mAntennaConfig(TA.LocationId).LocationName
      End If

      ' The timestamp is the time the read is processed here, not the time the reader saw the tag.
      Dim [TO] As TagObservation = New TagObservation(DateTime.Now, TA.EPCTag.ToString(), TA.ReaderNumber, TA.Antenna, TA.RSSI, LocationName, TagObservation.ObservationType.Visibility)

      Dim DBProcess As Boolean = mTagLog.LogTagObservation([TO])
      ' A profile is created the first time a tag ID is seen, so the first observation also
      ' reaches it.
      If Not mTagProfiles.ContainsKey([TO].TagId) Then
        mTagProfiles.Add([TO].TagId, CreateTagProfile([TO].EPCData))
      End If

      mTagProfiles([TO].TagId).ProcessObservation([TO])

    End Sub


    ''' <summary>
    ''' Only GE240 tags have an ID here; other tag types give Nothing.
    ''' </summary>
    Private Function GetTagID(ByVal TA As TagActivity) As String
      Dim Grai As GE240
      Grai = TryCast(TA.EPCTag, GE240)
      If Grai IsNot Nothing Then
        Return Grai.GetID().ToString()
      End If
      Return Nothing
    End Function

  End Class

End Namespace
