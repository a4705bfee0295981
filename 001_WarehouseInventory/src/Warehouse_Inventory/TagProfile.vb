Imports RenleTro.GalaxyTrack.GE

Namespace Warehouse_Inventory
    ''' <summary>
    ''' What the program knows of one tag: how often it was observed, and its latest observation.
    ''' </summary>
    Public Class TagProfile
        Public ReadOnly Property EpcTag As String
        Public Property ObservationCount As Integer
        Public Property LastObservation As TagObservation

        Public Sub New(ByVal EpcTag As String)
            Me.EpcTag = EpcTag
        End Sub

        Public Sub ProcessObservation(ByVal Observation As TagObservation)
            SyncLock Me
                ObservationCount += 1
                LastObservation = Observation
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The program's tag profiles and the antenna configurations kept outside the database.
    ''' </summary>
    Public Module TagProfiles
        Private ReadOnly mTagProfiles As New SortedList(Of String, TagProfile)

        Public Function GetTagProfiles() As SortedList(Of String, TagProfile)
            Return mTagProfiles
        End Function

        Public Function CreateTagProfile(ByVal EpcTag As String) As TagProfile
            Return New TagProfile(EpcTag)
        End Function

        ''' <summary>
        ''' No antenna is configured outside the database, so the list starts empty.
        ''' </summary>
        Public Function GetAntennaConfigurations() As SortedList(Of String, AntennaConfig)
            Return New SortedList(Of String, AntennaConfig)
        End Function
    End Module
End Namespace
