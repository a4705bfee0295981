Namespace Core
    ''' <summary>
    ''' A reader licence. LicenseStatus becomes VALID only through a registered licence, and this
    ''' project holds none, so a licence stays NotFound.
    ''' </summary>
    Public MustInherit Class CryptoLicenseBase
        Public Property LicenseStatus As CryptoLicenseErrorCode = CryptoLicenseErrorCode.NotFound
        Public Property UpdatePostTime As String
        Public Property UpdatePostCode As String

        Public MustOverride Function GetLocalMachineCode() As Byte()
    End Class
End Namespace

Public Enum CryptoLicenseErrorCode
    VALID
    NotFound
End Enum
