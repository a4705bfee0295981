Namespace My.Resources

    ''' <summary>
    ''' The library's resources (My Project\Resources.resx, manifest name RenleTro.Resources).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCode()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RenleTro.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The logo picture. It is kept as PNG bytes, since the SDK's resource compiler writes only
        ''' strings and byte arrays without extra runtime assemblies.
        ''' </summary>
        Friend ReadOnly Property RenleTroRFIDLogo() As Global.System.Drawing.Bitmap
            Get
                Dim bytes As Byte() = CType(ResourceManager.GetObject("RenleTroRFIDLogo"), Byte())
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(bytes))
            End Get
        End Property

    End Module

End Namespace
