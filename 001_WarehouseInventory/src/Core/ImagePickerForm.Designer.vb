Namespace Core
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImagePickerForm
       Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer = Nothing



    Private Sub InitializeComponent()

        Me.LicenseError = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LicenseError
        '
        Me.LicenseError.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LicenseError.Location = New System.Drawing.Point(12, 13)
        Me.LicenseError.Name = "LicenseError"
        Me.LicenseError.Size = New System.Drawing.Size(260, 48)
        Me.LicenseError.TabIndex = 0
        Me.LicenseError.Text = Global.My.Resources.Elements.NoLicense
        Me.LicenseError.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OKButton.Location = New System.Drawing.Point(113, 78)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(76, 23)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = Global.My.Resources.Elements.Ok
        '
        'CancelActionButton
        '
        Me.CancelActionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CancelActionButton.Location = New System.Drawing.Point(195, 78)
        Me.CancelActionButton.Name = "CancelButton"
        Me.CancelActionButton.Size = New System.Drawing.Size(77, 23)
        Me.CancelActionButton.TabIndex = 1
        Me.CancelActionButton.Text = Global.My.Resources.Elements.Cancel
        '
        'ImagePickerForm
        '
        Me.AcceptButton = Me.OKButton
        Me.Font = Global.My.Resources.Elements.DefaultFont9
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(284, 113)
        Me.Controls.Add(Me.CancelActionButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.LicenseError)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseFile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = Global.My.Resources.Elements.LicenseFile
        Me.ResumeLayout(False)

  End Sub

    Private LicenseError As Label
    Private OKButton As Button
    Private CancelActionButton As Button

End Class
End Namespace
