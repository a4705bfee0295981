Namespace Warehouse_Inventory
    ''' <summary>
    ''' The licences registered with the program. This project holds no registration, so a search
    ''' finds none and gives a licence whose status is NotFound.
    ''' </summary>
    Public NotInheritable Class LicenseAppRegistration
        Public Shared Function SearchLicense(ByVal Id As String, ByVal ReaderId As String) As ReaderCryptoLicense
            Return New ReaderCryptoLicense(Id, ReaderId)
        End Function
    End Class
End Namespace
