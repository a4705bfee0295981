Namespace Warehouse_Inventory
''' <summary>
''' The lookups LLRPControl uses, written over the tables' entries in LLRP units: the transmit
''' power table holds TransmitPowerValue (dBm x 100), the sensitivity table ReceiveSensitivityValue (dB
''' above MinimumPowerDbm). The nearest entry wins, a tie goes to the higher one; with an empty table the
''' index is 1 (LLRP tables start at 1) and the value is the request unchanged.
''' </summary>
Partial Public Class ReaderCapabilities

    Partial Friend NotInheritable Class PowerLookupTable
        Public Function dBm(ByVal Key As UInt16) As Integer
            Return Key + MinimumPowerDbm
        End Function

        Public Function GetClosestRxSensitivityIndex(ByVal RxSensitivity_dBm As Integer) As UInt16
            If (Count = 0) Then Return 1
            Return Entries(ClosestKey(Entries, RxSensitivity_dBm - MinimumPowerDbm))
        End Function

        Public Function GetClosestRxSensitivity(ByVal RxSensitivity_dBm As Integer) As Integer
            If (Count = 0) Then Return RxSensitivity_dBm
            Return dBm(ClosestKey(Entries, RxSensitivity_dBm - MinimumPowerDbm))
        End Function
    End Class

    Partial Friend NotInheritable Class FrequencyLookupTable
        Public Function GetClosestPowerIndex(ByVal TxPower_dBm As Double) As UInt16
            If (Count = 0) Then Return 1
            Return Entries(ClosestKey(Entries, TxPower_dBm * 100))
        End Function

        Public Function GetClosestPower(ByVal TxPower_dBm As Double) As Double
            If (Count = 0) Then Return TxPower_dBm
            Return ClosestKey(Entries, TxPower_dBm * 100) / 100
        End Function
    End Class

    Private Shared Function ClosestKey(ByVal Entries As SortedList(Of UInt16, UInt16), ByVal Value As Double) As UInt16
        Dim Best As UInt16 = Entries.Keys(0)
        For Each Key As UInt16 In Entries.Keys
            If (Math.Abs(Key - Value) <= Math.Abs(Best - Value)) Then Best = Key
        Next
        Return Best
    End Function

End Class
End Namespace
