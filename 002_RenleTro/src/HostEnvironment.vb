''' <summary>
''' Facts about the program that hosts the library.
''' </summary>
Public NotInheritable Class HostEnvironment

    ''' <summary>
    ''' The host program's title (its entry assembly), used where a caption is not given.
    ''' </summary>
    Public Shared ReadOnly Property AppName As String
        Get
            Return My.Application.Info.Title
        End Get
    End Property

End Class
