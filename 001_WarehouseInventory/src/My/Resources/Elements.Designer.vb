Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Elements

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("My.Resources.Elements", GetType(Elements).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property DefaultFont9() As Global.System.Drawing.Font
            Get
                Return CType(ResourceManager.GetObject("DefaultFont9", resourceCulture), Global.System.Drawing.Font)
            End Get
        End Property

        Friend ReadOnly Property NoLicense() As String
            Get
                Return ResourceManager.GetString("NoLicense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Ok() As String
            Get
                Return ResourceManager.GetString("Ok", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseFile() As String
            Get
                Return ResourceManager.GetString("LicenseFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DefaultLicenseFile() As String
            Get
                Return ResourceManager.GetString("DefaultLicenseFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OKImage() As String
            Get
                Return ResourceManager.GetString("OKImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OKFocusedImage() As String
            Get
                Return ResourceManager.GetString("OKFocusedImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CancelImage() As String
            Get
                Return ResourceManager.GetString("CancelImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CancelFocusedImage() As String
            Get
                Return ResourceManager.GetString("CancelFocusedImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnknownLocation() As String
            Get
                Return ResourceManager.GetString("UnknownLocation", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
