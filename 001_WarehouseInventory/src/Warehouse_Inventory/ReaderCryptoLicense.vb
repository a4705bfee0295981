' Hands the licence base a machine code built only from the two keys given to the constructor, so
' both keys must be set before GetLocalMachineCode runs.
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Namespace Warehouse_Inventory
Public Class ReaderCryptoLicense
    Inherits Core.CryptoLicenseBase
    Dim licenseKey1 As String
    Dim licenseKey2 As String
    Public Sub New(ByVal Key1 As String, ByVal Key2 As String)
        MyBase.new()
        Me.licenseKey1 = Key1
        Me.licenseKey2 = Key2
    End Sub

    Public Overrides Function GetLocalMachineCode() As Byte()
        Dim result As Byte() = Nothing
        ' Key2 is passed before Key1, the reverse of the constructor's order, together with a
        ' fixed literal.
        Dim localLicenseConstString As String = RenleTro.Security.Crypto.GetCrcCheckString("Nawhfjewjlk912934fa", Me.licenseKey2, Me.licenseKey1)
        If Not String.IsNullOrEmpty(localLicenseConstString) Then
            ' UnicodeEncoding writes UTF-16 little-endian bytes; a null or empty check string
            ' returns Nothing instead of an empty array.
            result = (New System.Text.UnicodeEncoding).GetBytes(localLicenseConstString)
        End If
        Return result
    End Function

End Class

End Namespace
