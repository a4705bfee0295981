Imports Core

Namespace Warehouse_Inventory
''' <summary>
''' Holds what the reader reports about itself. The two tables are filled from the capabilities
''' response and must be cleared before they are filled again, because adding a value that is
''' already present throws.
''' </summary>
Public Class ReaderCapabilities

    Public MaxSupportedAntennas As Integer

    ''' <summary>
    ''' Reader Manufacturer
    ''' </summary>
    Public DeviceManufacturer As UInt32
    ''' <summary>
    ''' Reader model name
    ''' </summary>
    Public ModelName As UInt32
    ''' <summary>
    ''' Reader Firmware Version
    ''' </summary>
    Public FirmwareVersion As String
    ''' <summary>
    ''' Detailed Impinj version information
    ''' </summary>
    Public ImpinjDetailVersion As RenleTro.RFID.Impinj.LLRP.ImpinjDetailedVersion

    ''' <summary>
    ''' A list of frequency values supported by the device.
    ''' Used to determine the frequency setting based on entry.
    ''' </summary>
    Friend FrequencyTable As New FrequencyLookupTable

    ''' <summary>
    ''' A list of values supported by the device.
    ''' Used to determine the setting based on dBm entry.
    ''' </summary>
    Friend PowerTable As New PowerLookupTable

    Partial Friend NotInheritable Class PowerLookupTable

        ''' <summary>
        ''' Holds the list of values.
        ''' The item key is the value.
        ''' The item value is the index in the device's table.
        ''' </summary>
        Protected Entries As New SortedList(Of UInt16, UInt16)

        ''' <summary>
        ''' The default threshold, in dBm.
        ''' </summary>
        Protected Const MinimumPowerDbm As Integer = -80

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Indexer.  Accepts a valid index from the underlying reader device and returns its value.
        ''' </summary>
        ''' <param name="Index">The index to return the value for.</param>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal Index As UInt16) As UInt16
            Get

                ' This is a reverse lookup by device index, so ContainsValue and IndexOfValue scan
                ' the whole list. If two entries share an index, the lower value wins because the
                ' scan runs in ascending key order.
                If (Entries.ContainsValue(Index)) Then
                    Return Entries.Keys(Entries.IndexOfValue(Index))
                Else
                    ' An index the reader never reported returns a fixed fallback instead of
                    ' throwing.
                    Return CUShort(EmbeddedBlob.ReadInt32(1888))
                End If

            End Get
        End Property

        ''' <summary>
        ''' Overload to search and find the closest value based on requested dBm setting.
        ''' </summary>
        ''' <param name="IndexToCheck">The value of dBm to find the closest entry for.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ComputeOffset(ByVal IndexToCheck As Integer) As Integer

            'Adjust this number relative to the base.
            Dim compare As UInt16 = CUShort(IndexToCheck - EmbeddedBlob.ReadInt32(1896))

            ' Requests at or above this threshold are clamped to a fixed compare value before the
            ' search.
            If (IndexToCheck >= EmbeddedBlob.ReadInt32(1900)) Then
                compare = CUShort(EmbeddedBlob.ReadInt32(1904))
            End If

            ' CUShort throws OverflowException when the adjusted request falls outside 0 to 65535,
            ' so a request below the base fails before any search is done.
            Dim correctedValue As UInt16 = FindNextKey(compare)
            'Adjust for the 0 offset of the internal list
            Dim Result As Integer = EmbeddedBlob.ReadInt32(1908) + correctedValue
            ' The returned value is the snapped power moved back by an offset. It is not the
            ' device index; use LookupValueByOffset to get the index.
            Return Result

        End Function

        ''' <summary>
        ''' Finds the closest value in the list.
        ''' </summary>
        ''' <param name="IndexToCheck">The value to look for in the list.</param>
        ''' <returns>The closest value in the list.</returns>
        ''' <remarks></remarks>
        Public Function FindNextKey(ByVal IndexToCheck As UInt16) As UInt16

            ' With too few entries, a fixed value comes back without searching, so callers get no
            ' error for an empty table.
            If (Count <= EmbeddedBlob.ReadInt32(1912)) Then
                Return CUShort(EmbeddedBlob.ReadInt32(1916))
            End If

            Dim previousElement As UInt16 = CUShort(EmbeddedBlob.ReadInt32(1920))

            'We check the values in each item, to determine if this value falls between a valid set of values.
            For Each currentElement As UInt16 In Entries.Keys

                'Make sure that the value to check is smaller than the current value.  If it is then
                'Find the closest value to return.
                If (IndexToCheck < currentElement) Then

                    ' The list is sorted ascending, so this is the first entry above the request.
                    ' A tie goes to the higher entry. Example: with entries 10, 20, 30, a request
                    ' of 14 gives 10 (4 < 6), and a request of 15 gives 20 (5 is not < 5).
                    If (CUInt(IndexToCheck - previousElement) < CUInt(currentElement - IndexToCheck)) Then
                        Return previousElement
                    Else
                        Return currentElement
                    End If

                Else

                    previousElement = currentElement

                End If

            Next

            ' Reached only when the request is at or above every entry, so the largest entry is
            ' returned.
            Return previousElement

        End Function

        ''' <summary>
        ''' Overload that makes a best effort to pick the closest value between two points and return that as the
        ''' closest value.
        ''' </summary>
        ''' <param name="IndexToCheck">The value to look for in the list.</param>
        ''' <param name="LoopIndex">Returns the index of the closest item in the list.</param>
        ''' <param name="ClosestValue">Returns the closest item in the list to the requested point, in dBm.</param>
        ''' <remarks></remarks>
        Public Sub GetOffsetRange(ByVal IndexToCheck As Integer, ByRef LoopIndex As Integer, ByRef ClosestValue As Integer)

            Dim compare As UInt16

            'Adjust this number relative to the base.
            compare = CUShort(IndexToCheck - EmbeddedBlob.ReadInt32(1924))

            Dim closestElement As UInt16 = CUShort(EmbeddedBlob.ReadInt32(1928))
            FindNextKeyRange(compare, LoopIndex, closestElement)
            ' ClosestValue is given in dBm, converted from the snapped table key.
            ClosestValue = dBm(closestElement)

        End Sub

        ''' <summary>
        ''' Finds the closest matching item in the list of items and returns its index.
        ''' </summary>
        ''' <param name="IndexToCheck">The value to look for in the list.  The match is based on this value, not the index.</param>
        ''' <param name="LoopIndex">Is passed by reference.  Returns the index of the closest item.</param>
        ''' <param name="ClosestValue">The closest value to the requested value.</param>
        ''' <remarks></remarks>
        Public Sub FindNextKeyRange(ByVal IndexToCheck As UInt16, ByRef LoopIndex As Integer, ByRef ClosestValue As UInt16)

            Dim currentKey As KeyValuePair(Of UInt16, UInt16)
            Dim previousIndex As UInt16
            Dim previousElement As UInt16
            Dim currentIndex As UInt16
            Dim currentElement As UInt16

            ' Both outputs are reset first, so an early exit leaves them at these fallback values.
            LoopIndex = EmbeddedBlob.ReadInt32(1932)
            ClosestValue = CUShort(EmbeddedBlob.ReadInt32(1936))

            If (Count <= EmbeddedBlob.ReadInt32(1940)) Then
                Exit Sub
            End If

            previousIndex = CUShort(EmbeddedBlob.ReadInt32(1944))
            previousElement = CUShort(EmbeddedBlob.ReadInt32(1948))

            'We check the values in each item, to determine if this value falls between a valid set of values.
            For Each currentKey In Entries

                currentIndex = currentKey.Value
                currentElement = currentKey.Key

                'Make sure that the value to check is smaller than the current value.  if it is then
                If (IndexToCheck < currentElement) Then

                    If (CUInt(IndexToCheck - previousElement) < CUInt(currentElement - IndexToCheck)) Then
                        LoopIndex = previousIndex
                        ClosestValue = previousElement
                    Else
                        LoopIndex = currentIndex
                        ClosestValue = currentElement
                    End If

                    ' A request at or above every entry never reaches this exit; it gets the last
                    ' entry below the loop, as in FindNextKey.
                    Exit Sub

                Else

                    previousIndex = currentIndex
                    previousElement = currentElement

                End If

            Next

            ' Reached only when the request is at or above every entry: the highest entry and its
            ' index are given.
            LoopIndex = previousIndex
            ClosestValue = previousElement

        End Sub

        Public Function LookupValueByOffset(ByVal IndexToCheck As Integer) As UInt16

            ' The request is shifted to the table's base, snapped to the nearest stored key, then
            ' mapped to its device index.
            Return LookupValue(FindNextKey(CUShort(IndexToCheck - EmbeddedBlob.ReadInt32(1952))))

        End Function

        Public Function LookupValue(ByVal Value As UInt16) As UInt16

            If (Entries.ContainsKey(Value)) Then
                Return Entries(Value)
            Else
                ' Gives a fixed fallback for a key that is not stored. Keys from FindNextKey are
                ' normally present, except on its fallback path.
                Return CUShort(EmbeddedBlob.ReadInt32(1956))
            End If

        End Function

        ''' <summary>
        ''' Adds an element to the list.
        ''' </summary>
        ''' <param name="Key">The location in the list to store the value.</param>
        ''' <param name="Value">The value to store.</param>
        ''' <remarks></remarks>
        Public Sub SetEntry(ByVal Key As UInt16, ByVal Value As UInt16)
            ' The parameters are stored swapped: the device index becomes the list value and the
            ' power value becomes the sorted key. A repeated power value throws ArgumentException
            ' from SortedList.Add, while repeated device indexes are accepted.
            Entries.Add(Value, Key)
        End Sub

        Public Sub ClearEntries()
            Entries.Clear()
        End Sub

        Public Sub ReportEntries()

            Dim entryIndex As Integer
            Dim entryKey As UInt16
            Dim entryDbm As Integer

            For Each entryKey In Entries.Keys

                entryIndex = Entries(entryKey)
                entryDbm = dBm(entryKey)

            Next

        End Sub

    End Class

    ''' <summary>
    ''' This table has the same layout as the power table: the key is the scaled frequency and the
    ''' value is the device index.
    ''' </summary>
    Friend NotInheritable Class FrequencyLookupTable

        ''' <summary>
        ''' Holds the list of frequency values.
        ''' The item key is the frequency value.
        ''' The item value is the index in the device's table.
        ''' </summary>
        Protected Entries As New SortedList(Of UInt16, UInt16)

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Indexer.  Accepts a valid index from the underlying reader device and returns its frequency value.
        ''' </summary>
        ''' <param name="Index">The index to return the frequency value for.</param>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal Index As UInt16) As UInt16
            Get

                ' Reverse lookup by index, with a linear scan; the lowest frequency wins when two
                ' entries share an index.
                If (Entries.ContainsValue(Index)) Then
                    Return Entries.Keys(Entries.IndexOfValue(Index))
                Else
                    Return CUShort(EmbeddedBlob.ReadInt32(1960))
                End If

            End Get
        End Property

        ''' <summary>
        ''' Overload to search and find the closest frequency to a given desired value.
        ''' </summary>
        ''' <param name="IndexToCheck">The frequency to find the closest entry for.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ConvertFrequencyToOffset(ByVal IndexToCheck As Double) As Double

            ' The frequency is scaled to an integer key and rounded before the conversion.
            ' Math.Round and CUShort both round midpoints to even, and a scaled result above 65535
            ' or below 0 throws OverflowException.
            Dim compare As UInt16 = CUShort(Math.Round(IndexToCheck * EmbeddedBlob.ReadDouble(1972), EmbeddedBlob.ReadInt32(1980)))
            Dim correctedValue As UInt16 = FindNextFrequencyKey(compare)
            ' Dividing by the scale turns the snapped key back into the caller's frequency units.
            ' The result is a supported frequency, not a device index.
            Dim Result As Double = correctedValue / EmbeddedBlob.ReadDouble(1984)
            Return Result

        End Function

        ''' <summary>
        ''' Finds the closest frequency value in the list.
        ''' </summary>
        ''' <param name="IndexToCheck">The value to look for in the list.</param>
        ''' <returns>The closest value in the list.</returns>
        ''' <remarks></remarks>
        Public Function FindNextFrequencyKey(ByVal IndexToCheck As UInt16) As UInt16

            ' An empty or too-short table returns a fixed value, so a missing capabilities
            ' response does not halt the caller.
            If (Count <= EmbeddedBlob.ReadInt32(1992)) Then

                'This has occured commonly in the past becuase the reader is not receiving the initial capabilities response
                'Instead of just throwing an error and crashing the application try to handle it without locking up the interface
                Return CUShort(EmbeddedBlob.ReadInt32(1996))

            End If

            Dim previousElement As UInt16 = CUShort(EmbeddedBlob.ReadInt32(2000))

            'We check the values in each item, to determine if this value falls between a valid set of values.
            For Each currentElement As UInt16 In Entries.Keys

                'Make sure that the value to check is smaller than the current value.  If it is then
                'Find the closest value to return.
                If (IndexToCheck < currentElement) Then

                    ' Same nearest-entry rule as the power table: the first key above the request
                    ' is compared with the one before it, and ties go to the higher key.
                    If (CUInt(IndexToCheck - previousElement) < CUInt(currentElement - IndexToCheck)) Then
                        Return previousElement
                    Else
                        Return currentElement
                    End If

                Else

                    previousElement = currentElement

                End If

            Next

            ' The request is at or above every frequency, so the highest supported frequency is
            ' returned.
            Return previousElement

        End Function

        ''' <summary>
        ''' Overload that makes a best effort to pick the closest value between two points and return that as the
        ''' closest value.
        ''' </summary>
        ''' <param name="IndexToCheck">The frequency to look for in the list.</param>
        ''' <param name="LoopIndex">Returns the index of the closest item in the list.</param>
        ''' <param name="ClosestValue">Returns the closest frequency in the list to the requested point.</param>
        ''' <remarks></remarks>
        Public Sub GetFrequencyOffsetRange(ByVal IndexToCheck As Double, ByRef LoopIndex As Integer, ByRef ClosestValue As Double)

            Dim compare As UInt16

            ' The scaling here must match SetFrequencyEntry's keys and the division below, or the
            ' search compares values in different units.
            compare = CUShort(Math.Round(IndexToCheck * EmbeddedBlob.ReadDouble(2004), EmbeddedBlob.ReadInt32(2012)))

            Dim closestElement As UInt16 = CUShort(EmbeddedBlob.ReadInt32(2016))
            GetFrequencyKeyRange(compare, LoopIndex, closestElement)
            ClosestValue = closestElement / EmbeddedBlob.ReadDouble(2020)

        End Sub

        ''' <summary>
        ''' Finds the closest matching item in the list of items and returns its index.
        ''' </summary>
        ''' <param name="IndexToCheck">The value to look for in the list.  The match is based on this value, not the index.</param>
        ''' <param name="LoopIndex">Is passed by reference.  Returns the index of the closest item.</param>
        ''' <param name="ClosestValue">The closest value to the requested value.</param>
        ''' <remarks></remarks>
        Public Sub GetFrequencyKeyRange(ByVal IndexToCheck As UInt16, ByRef LoopIndex As Integer, ByRef ClosestValue As UInt16)

            Dim currentKey As KeyValuePair(Of UInt16, UInt16)
            Dim previousIndex As UInt16
            Dim previousElement As UInt16
            Dim currentIndex As UInt16
            Dim currentElement As UInt16

            ' The outputs are reset first, so a short table leaves these fallback values.
            LoopIndex = EmbeddedBlob.ReadInt32(2028)
            ClosestValue = CUShort(EmbeddedBlob.ReadInt32(2032))

            If (Count <= EmbeddedBlob.ReadInt32(2036)) Then
                Exit Sub
            End If

            previousIndex = CUShort(EmbeddedBlob.ReadInt32(2040))
            previousElement = CUShort(EmbeddedBlob.ReadInt32(2044))

            'We check the values in each item, to determine if this value falls between a valid set of values.
            For Each currentKey In Entries

                currentIndex = currentKey.Value
                currentElement = currentKey.Key

                'Make sure that the value to check is smaller than the current value.  if it is then
                If (IndexToCheck < currentElement) Then

                    If (CUInt(IndexToCheck - previousElement) < CUInt(currentElement - IndexToCheck)) Then
                        LoopIndex = previousIndex
                        ClosestValue = previousElement
                    Else
                        LoopIndex = currentIndex
                        ClosestValue = currentElement
                    End If

                    Exit Sub

                Else

                    previousIndex = currentIndex
                    previousElement = currentElement

                End If

            Next

            ' Reached only when the request is at or above every entry: the highest entry and its
            ' index are given.
            LoopIndex = previousIndex
            ClosestValue = previousElement

        End Sub

        ''' <summary>
        ''' Snaps a frequency to the nearest supported key, then returns the reader's index for it.
        ''' </summary>
        Public Function LookupFrequencyByValue(ByVal ClosestValue As Double) As UInt16

            Return LookupFrequency(FindNextFrequencyKey(CUShort(Math.Round(ClosestValue * EmbeddedBlob.ReadDouble(2048), EmbeddedBlob.ReadInt32(2056)))))

        End Function

        Public Function LookupFrequency(ByVal Value As UInt16) As UInt16

            If (Entries.ContainsKey(Value)) Then
                Return Entries(Value)
            Else
                ' Falls back to a fixed index when the key is absent, which happens only if the
                ' snapped key is not in the table.
                Return CUShort(EmbeddedBlob.ReadInt32(2060))
            End If

        End Function

        ''' <summary>
        ''' Adds an element to the frequency list.
        ''' </summary>
        ''' <param name="Key">The location in the list to store the value.</param>
        ''' <param name="Value">The value to store.</param>
        ''' <remarks></remarks>
        Public Sub SetFrequencyEntry(ByVal Key As UInt16, ByVal Value As UInt16)
            ' Swapped like SetEntry: the frequency key must already be scaled the same way as in
            ' ConvertFrequencyToOffset. A duplicate frequency throws.
            Entries.Add(Value, Key)
        End Sub

        Public Sub ClearFrequencyEntries()
            Entries.Clear()
        End Sub

        Public Sub ReportFrequencyEntries()

            Dim entryIndex As Integer
            Dim entryKey As UInt16
            Dim entryFrequency As Double

            For Each entryKey In Entries.Keys

                entryIndex = Entries(entryKey)
                entryFrequency = entryKey / EmbeddedBlob.ReadDouble(2064)

            Next

        End Sub

    End Class

End Class
End Namespace
