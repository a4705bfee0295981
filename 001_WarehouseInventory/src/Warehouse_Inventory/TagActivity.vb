' Records one sighting of a tag by a reader antenna, with optional TID words, a seen count or a
' write result depending on the constructor used. Every EPCMemory constructor funnels into the
' EPCEncoding one, and each longer overload adds its own field after the shorter one has run.
' ReaderAntennaConfig separately pairs a transmit power with a receive sensitivity, both in dBm.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace Warehouse_Inventory
Public Class TagActivity
    Public EPCTag As EPCEncoding
    Public Antenna As Integer
    Public RSSI As SByte
    ''' <summary>
    ''' Stays 0 unless the overload that takes a seen count is used.
    ''' </summary>
    Public TagSeenCount As Integer
    Public ReaderNumber As String
    Public SerializedTID As List(Of UInt16)
    Public IsWriteSuccess As Boolean = False
    Public WriteResult As C1G2WriteOpSpecResult

    Public Sub New(ByVal Tag As EPCEncoding, ByVal Ant As Int32, ByVal RSSI As SByte, ByVal ReaderNumber As String)
        Me.EPCTag = Tag.GetCopy
        Antenna = Ant
        Me.RSSI = RSSI
        Me.ReaderNumber = ReaderNumber
    End Sub

    Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Int32, ByVal RSSI As SByte, ByVal ReaderNumber As String)
        ' Calls GetCopy on the memory and passes the result to the EPCEncoding overload, which
        ' calls GetCopy on it again.
        Me.New(Tag.GetCopy, Ant, RSSI, ReaderNumber)
    End Sub

    Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Int32, ByVal RSSI As SByte, ByVal ReaderNumber As String, ByVal SerializedTID As List(Of UInt16))
        Me.New(Tag, Ant, RSSI, ReaderNumber)
        ' A new list is built, so later changes to the caller's list do not reach this record; a
        ' Nothing argument leaves the field Nothing.
        If SerializedTID IsNot Nothing Then
            Me.SerializedTID = New List(Of UInt16)
            Me.SerializedTID.AddRange(SerializedTID)
        End If
    End Sub

    Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Int32, ByVal RSSI As SByte, ByVal ReaderNumber As String, ByVal SerializedTID As List(Of UInt16), ByVal WriteResult As C1G2WriteOpSpecResult)
        ' Rssi is the RSSI parameter, because Visual Basic names are case-insensitive.
        Me.new(Tag, Ant, Rssi, ReaderNumber, SerializedTID)
        Me.WriteResult = WriteResult
    End Sub

    ''' <summary>
    ''' This differs from the previous overload only in the type of its last argument, so an Integer
    ''' selects the seen count.
    ''' </summary>
    Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Int32, ByVal RSSI As SByte, ByVal ReaderNumber As String, ByVal SerializedTID As List(Of UInt16), ByVal TagSeenCount As Integer)
        Me.New(Tag, Ant, Rssi, ReaderNumber, SerializedTID)
        Me.TagSeenCount = TagSeenCount
    End Sub

    Public ReadOnly Property SerializedTIDString As String
        Get
            ' A missing TID and an empty TID both give Nothing.
            If SerializedTID Is Nothing OrElse SerializedTID.Count = 0 Then
                Return Nothing
            End If
            Return RenleTro.Utility.ArrayEx.AsString(SerializedTID.ToArray, "X4", " ")
        End Get
    End Property

    Public ReadOnly Property LocationId As String
        Get
            ' The separator keeps reader "12" with antenna 3 ("12/3") apart from reader "1" with
            ' antenna 23 ("1/23"); AntennaConfig.LocationId gives the same form.
            Return ReaderNumber + "/" + Antenna.ToString()
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim s As String = ""
        Try
            If EPCTag IsNot Nothing Then
                ' For antenna 2 and RSSI -55 this gives "Tag: <EPC text>, Antenna: 2, RSSI: -55".
                s = String.Format("Tag: {0}, Antenna: {1}, RSSI: {2}", EPCTag.ToString, Antenna, RSSI)
                If SerializedTID IsNot Nothing Then
                    s = s + ", TID: " + RenleTro.Utility.ArrayEx.AsString(SerializedTID.ToArray, "X4", " ") + ""
                End If
                If WriteResult IsNot Nothing Then
                    ' The cast prints the enum member's name when Result matches one.
                    s = s + ", WriteResult: " + CType(WriteResult.Result, C1G2WriteOpResults).ToString() + ""
                End If
            Else
                ' A missing tag and any exception while formatting both give a single space, so
                ' ToString never returns Nothing.
                s = " "
            End If
        Catch ex As Exception
            s = " "
        End Try
        Return s
    End Function

End Class

''' <summary>
''' The constructor only stores the two values and applies no range check.
''' </summary>
Public Class ReaderAntennaConfig
    Public TxPower_dBm As Double
    Public RxSensitivity_dBm As Integer

    Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer)
        Me.TxPower_dBm = TxPower_dBm
        Me.RxSensitivity_dBm = RxSens_dBm
    End Sub
End Class

End Namespace
