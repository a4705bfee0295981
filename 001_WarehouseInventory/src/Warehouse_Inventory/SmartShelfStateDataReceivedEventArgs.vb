Namespace Warehouse_Inventory
Public Class SmartShelfStateDataReceivedEventArgs : Inherits EventArgs
    ''' <summary>
    ''' Shadows hides EventArgs.Empty so Empty is typed as this class; one shared instance.
    ''' </summary>
    Public Shadows Shared ReadOnly Empty As New SmartShelfStateDataReceivedEventArgs
    Public ReadOnly StateData As SmartShelfStateData

    Sub New()
        'Non-Error Constructor
    End Sub

    Sub New(EAN128Barcode As String)
        'Constructor That Takes The Barcode As A String And Tries To Convert It Into Usuable Data For It's Properties
        Try
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
