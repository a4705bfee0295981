Namespace Global.Dialogs

    ''' <summary>
    ''' Shows the host program's name and version; AboutBox.Show opens it modally.
    ''' </summary>
    Friend NotInheritable Class AboutForm

        Private Sub AboutForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.Text = "About " & RenleTro.HostEnvironment.AppName
            Me.NameLabel.Text = RenleTro.HostEnvironment.AppName
            Me.VersionLabel.Text = "Version " & Global.RenleTro.My.Application.Info.Version.ToString()
        End Sub

    End Class

End Namespace
