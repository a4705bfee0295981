<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OnScreenKeyboard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.VirtualKeyboard = New RenleTro.Keyboard()
        Me.SuspendLayout()
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.White
        Me.lblClose.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblClose.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClose.Location = New System.Drawing.Point(3, 3)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(0)
        Me.lblClose.Name = "Label13"
        Me.lblClose.Size = New System.Drawing.Size(19, 19)
        Me.lblClose.TabIndex = 320
        Me.lblClose.Text = "?"
        Me.lblClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'VirtualKeyboard
        '
        Me.VirtualKeyboard.BackColor = System.Drawing.SystemColors.Control
        Me.VirtualKeyboard.KeyboardType = RenleTro.KeyboardKind.Standard
        Me.VirtualKeyboard.Location = New System.Drawing.Point(2, 23)
        Me.VirtualKeyboard.Name = "Keyboard1"
        Me.VirtualKeyboard.Size = New System.Drawing.Size(795, 465)
        Me.VirtualKeyboard.TabIndex = 321
        '
        'OnScreenKeyboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(797, 531)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblClose)
        Me.Controls.Add(Me.VirtualKeyboard)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(797, 531)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(797, 531)
        Me.Name = "OnScreenKeyboard"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OnScreenKeyboard"
        Me.TopMost = True
        Me.TransparencyKey = System.Drawing.Color.Teal
        Me.ResumeLayout(False)

    End Sub
  Friend WithEvents VirtualKeyboard As RenleTro.Keyboard
  Private WithEvents lblClose As System.Windows.Forms.Label
End Class
