<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RenleTroRFIDLogo225x133
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.PicLogo = New System.Windows.Forms.PictureBox()
        CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PicLogo
        '
        Me.PicLogo.Image = Global.RenleTro.My.Resources.Resources.RenleTroRFIDLogo
        Me.PicLogo.Location = New System.Drawing.Point(13, 6)
        Me.PicLogo.Name = "picLogo"
        Me.PicLogo.Size = New System.Drawing.Size(200, 120)
        Me.PicLogo.TabIndex = 45
        Me.PicLogo.TabStop = False
        '
        'RenleTroRFIDLogo225x133
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PicLogo)
        Me.Name = "RenleTroRFIDLogo225x133"
        Me.Size = New System.Drawing.Size(225, 133)
        CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

  Friend WithEvents PicLogo As PictureBox
End Class
