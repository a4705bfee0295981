Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' A tag whose PC toggle bit is set, so bits 7-0 of the PC are an ISO AFI and the EPC bank holds
    ''' data of a family other than the EPC. Each family decodes through the sub-factory it
    ''' registers.
    ''' </summary>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Private Shared ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The tag URI prefix of the family, scheme included.
        ''' </summary>
        Public MustOverride ReadOnly Property UriTagPrefix() As String

        ''' <summary>
        ''' Registering the same factory again changes nothing.
        ''' </summary>
        Public Shared Sub RegisterTagSubFactory(ByVal Factory As NonEPCTagSubFactory)
            If Factory Is Nothing Then Throw New ArgumentNullException("Factory")
            SyncLock mSubFactories
                If Not mSubFactories.Contains(Factory) Then mSubFactories.Add(Factory)
            End SyncLock
        End Sub

        Private Shared Function GetSubFactories() As NonEPCTagSubFactory()
            SyncLock mSubFactories
                Return mSubFactories.ToArray
            End SyncLock
        End Function

        ''' <summary>
        ''' Hands the data to the first registered factory that claims the PC's AFI and builds a tag
        ''' from it; a factory that throws, or whose tag cannot write its URI (fields that do not
        ''' decode), counts as one that declined.
        ''' </summary>
        Friend Shared Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As NonEPCTag) As Boolean
            Dim AFI As Byte = Gen2PCToAFI(Gen2PC)
            For Each Factory As NonEPCTagSubFactory In GetSubFactories()
                Try
                    Tag = If(Factory.IsValidAFI(AFI), Factory.Create(NumBits, Gen2PC, EPCData), Nothing)
                    If Tag IsNot Nothing Then Tag.ToUri()
                Catch
                    Tag = Nothing
                End Try
                If Tag IsNot Nothing Then Return True
            Next
            Tag = Nothing
            Return False
        End Function

        Friend Shared Function TryParseTagEncodingUri(ByVal Uri As String, ByRef Tag As NonEPCTag) As Boolean
            For Each Factory As NonEPCTagSubFactory In GetSubFactories()
                Try
                    Tag = If(Factory.IsValidTagEncoding(Uri), Factory.ParseTagEncodingUri(Uri), Nothing)
                Catch
                    Tag = Nothing
                End Try
                If Tag IsNot Nothing Then Return True
            Next
            Tag = Nothing
            Return False
        End Function

        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            If (Gen2PC And Gen2PCWord1.ToggleBit) = 0 Then
                Throw New ArgumentException(String.Format("PC {0:X4} has the toggle bit clear, so it carries no AFI", Gen2PC), "Gen2PC")
            End If
            InitNonEPCTagIgnoreNSI(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitNonEPCTagIgnoreNSI(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            If EPCData Is Nothing Then Throw New ArgumentNullException("EPCData")
            If Gen2PCWord1.GetNumEPCWords(Gen2PC) <> EPCData.Length Then
                Throw New ArgumentException(String.Format("PC {0:X4} gives {1} EPC words, the data has {2}", Gen2PC, Gen2PCWord1.GetNumEPCWords(Gen2PC), EPCData.Length), "Gen2PC")
            End If
            If NumBits < 1 OrElse NumBits > EPCData.Length * 16 Then
                Throw New ArgumentOutOfRangeException("NumBits", NumBits, String.Format("{0} EPC words hold 1 to {1} bits", EPCData.Length, EPCData.Length * 16))
            End If
            _GenerateEncodings(NumBits, Gen2PC, EPCData)
        End Sub

    End Class

End Namespace
