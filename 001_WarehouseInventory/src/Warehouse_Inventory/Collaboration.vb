Namespace Warehouse_Inventory
    ''' <summary>
    ''' Messages the program shows its user.
    ''' </summary>
    Public NotInheritable Class Collaboration
        Public Shared Sub ErrorMessage(ByVal Text As String)
            MessageBox.Show(Text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
    End Class
End Namespace
