' Exposes a shared Show that opens the about form modally and disposes it after it closes.
Namespace Windows.Forms


    Public NotInheritable Class AboutBox

        Public Sub New()
        End Sub

        Public Shared Shadows Sub Show()

            Using f = New Dialogs.AboutForm()
                f.ShowDialog()
            End Using

        End Sub
    End Class

End Namespace
