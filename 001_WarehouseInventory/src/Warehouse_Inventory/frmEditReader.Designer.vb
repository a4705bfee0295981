Namespace Warehouse_Inventory
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditReader
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing Then
				If components IsNot Nothing Then
					components.Dispose()
				End If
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
		Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
		Me.OkButton = New System.Windows.Forms.Button()
		Me.CancelButton = New System.Windows.Forms.Button()
		Me.ReaderEnabledCheckBox = New System.Windows.Forms.CheckBox()
		Me.NameLabel = New System.Windows.Forms.Label()
		Me.NameTextBox = New System.Windows.Forms.TextBox()
		Me.LicenseLabel = New System.Windows.Forms.Label()
		Me.IpAddressLabel = New System.Windows.Forms.Label()
		Me.IpAddressTextBox = New System.Windows.Forms.TextBox()
		Me.SerialNumberLabel = New System.Windows.Forms.Label()
		Me.SerialNumberTextBox = New System.Windows.Forms.TextBox()
		Me.LicenseRichTextBox = New System.Windows.Forms.RichTextBox()
		Me.MacAddressLabel = New System.Windows.Forms.Label()
		Me.MacAddressTextBox = New System.Windows.Forms.TextBox()
		Me.LayoutPanel.SuspendLayout()
		Me.SuspendLayout()
		'
		'LayoutPanel
		'
		Me.LayoutPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LayoutPanel.ColumnCount = 2
		Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.LayoutPanel.Controls.Add(Me.OkButton, 0, 0)
		Me.LayoutPanel.Controls.Add(Me.CancelButton, 1, 0)
		Me.LayoutPanel.Location = New System.Drawing.Point(283, 364)
		Me.LayoutPanel.Name = "LayoutPanel"
		Me.LayoutPanel.RowCount = 1
		Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.LayoutPanel.Size = New System.Drawing.Size(146, 29)
		Me.LayoutPanel.TabIndex = 1
		'
		'OkButton
		'
		Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.Right
		Me.OkButton.Location = New System.Drawing.Point(3, 3)
		Me.OkButton.Name = "OkButton"
		Me.OkButton.Size = New System.Drawing.Size(67, 23)
		Me.OkButton.TabIndex = 0
		Me.OkButton.Text = "&OK"
		'
		'CancelButton
		'
		Me.CancelButton.Anchor = System.Windows.Forms.AnchorStyles.Right
		Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.CancelButton.Location = New System.Drawing.Point(76, 3)
		Me.CancelButton.Name = "CancelButton"
		Me.CancelButton.Size = New System.Drawing.Size(67, 23)
		Me.CancelButton.TabIndex = 1
		Me.CancelButton.Text = "&Cancel"
		'
		'ReaderEnabledCheckBox
		'
		Me.ReaderEnabledCheckBox.AutoSize = True
		Me.ReaderEnabledCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ReaderEnabledCheckBox.Location = New System.Drawing.Point(26, 364)
		Me.ReaderEnabledCheckBox.Name = "ReaderEnabledCheckBox"
		Me.ReaderEnabledCheckBox.Size = New System.Drawing.Size(67, 22)
		Me.ReaderEnabledCheckBox.TabIndex = 9
		Me.ReaderEnabledCheckBox.Text = "Enabled"
		Me.ReaderEnabledCheckBox.UseVisualStyleBackColor = True
		'
		'NameLabel
		'
		Me.NameLabel.AutoSize = True
		Me.NameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.NameLabel.Location = New System.Drawing.Point(26, 30)
		Me.NameLabel.Name = "NameLabel"
		Me.NameLabel.Size = New System.Drawing.Size(92, 18)
		Me.NameLabel.TabIndex = 0
		Me.NameLabel.Text = "Name"
		'
		'NameTextBox
		'
		Me.NameTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.NameTextBox.Location = New System.Drawing.Point(26, 51)
		Me.NameTextBox.MaxLength = 50
		Me.NameTextBox.Name = "NameTextBox"
		Me.NameTextBox.Size = New System.Drawing.Size(146, 20)
		Me.NameTextBox.TabIndex = 1
		'
		'LicenseLabel
		'
		Me.LicenseLabel.AutoSize = True
		Me.LicenseLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LicenseLabel.Location = New System.Drawing.Point(26, 73)
		Me.LicenseLabel.Name = "LicenseLabel"
		Me.LicenseLabel.Size = New System.Drawing.Size(92, 18)
		Me.LicenseLabel.TabIndex = 2
		Me.LicenseLabel.Text = "License"
		'
		'IpAddressLabel
		'
		Me.IpAddressLabel.AutoSize = True
		Me.IpAddressLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.IpAddressLabel.Location = New System.Drawing.Point(189, 181)
		Me.IpAddressLabel.Name = "IpAddressLabel"
		Me.IpAddressLabel.Size = New System.Drawing.Size(100, 18)
		Me.IpAddressLabel.TabIndex = 5
		Me.IpAddressLabel.Text = "IP Address"
		'
		'IpAddressTextBox
		'
		Me.IpAddressTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.IpAddressTextBox.Location = New System.Drawing.Point(189, 202)
		Me.IpAddressTextBox.MaxLength = 15
		Me.IpAddressTextBox.Name = "IpAddressTextBox"
		Me.IpAddressTextBox.Size = New System.Drawing.Size(146, 20)
		Me.IpAddressTextBox.TabIndex = 6
		'
		'SerialNumberLabel
		'
		Me.SerialNumberLabel.AutoSize = True
		Me.SerialNumberLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.SerialNumberLabel.Location = New System.Drawing.Point(189, 30)
		Me.SerialNumberLabel.Name = "SerialNumberLabel"
		Me.SerialNumberLabel.Size = New System.Drawing.Size(92, 18)
		Me.SerialNumberLabel.TabIndex = 3
		Me.SerialNumberLabel.Text = "Serial Number"
		'
		'SerialNumberTextBox
		'
		Me.SerialNumberTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.SerialNumberTextBox.Location = New System.Drawing.Point(189, 51)
		Me.SerialNumberTextBox.MaxLength = 14
		Me.SerialNumberTextBox.Name = "SerialNumberTextBox"
		Me.SerialNumberTextBox.Size = New System.Drawing.Size(146, 20)
		Me.SerialNumberTextBox.TabIndex = 4
		'
		'LicenseRichTextBox
		'
		Me.LicenseRichTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LicenseRichTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LicenseRichTextBox.Location = New System.Drawing.Point(26, 95)
		Me.LicenseRichTextBox.Name = "LicenseRichTextBox"
		Me.LicenseRichTextBox.Size = New System.Drawing.Size(309, 59)
		Me.LicenseRichTextBox.TabIndex = 3
		Me.LicenseRichTextBox.Text = ""
		'
		'MacAddressLabel
		'
		Me.MacAddressLabel.AutoSize = True
		Me.MacAddressLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.MacAddressLabel.Location = New System.Drawing.Point(26, 181)
		Me.MacAddressLabel.Name = "MacAddressLabel"
		Me.MacAddressLabel.Size = New System.Drawing.Size(92, 18)
		Me.MacAddressLabel.TabIndex = 7
		Me.MacAddressLabel.Text = "MAC Address"
		'
		'MacAddressTextBox
		'
		Me.MacAddressTextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
		Me.MacAddressTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.MacAddressTextBox.Location = New System.Drawing.Point(26, 202)
		Me.MacAddressTextBox.MaxLength = 17
		Me.MacAddressTextBox.Name = "MacAddressTextBox"
		Me.MacAddressTextBox.Size = New System.Drawing.Size(146, 20)
		Me.MacAddressTextBox.TabIndex = 8
		'
		'frmEditReader
		'
		Me.AcceptButton = Me.OkButton
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		MyBase.CancelButton = Me.CancelButton
		Me.ClientSize = New System.Drawing.Size(441, 405)
		Me.Controls.Add(Me.MacAddressLabel)
		Me.Controls.Add(Me.MacAddressTextBox)
		Me.Controls.Add(Me.LicenseRichTextBox)
		Me.Controls.Add(Me.SerialNumberTextBox)
		Me.Controls.Add(Me.SerialNumberLabel)
		Me.Controls.Add(Me.ReaderEnabledCheckBox)
		Me.Controls.Add(Me.NameLabel)
		Me.Controls.Add(Me.NameTextBox)
		Me.Controls.Add(Me.LicenseLabel)
		Me.Controls.Add(Me.IpAddressLabel)
		Me.Controls.Add(Me.IpAddressTextBox)
		Me.Controls.Add(Me.LayoutPanel)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmEditReader"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Edit Reader"
		Me.LayoutPanel.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents LayoutPanel As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents OkButton As System.Windows.Forms.Button
	Friend WithEvents CancelButton As System.Windows.Forms.Button
	Friend WithEvents ReaderEnabledCheckBox As System.Windows.Forms.CheckBox
	Friend WithEvents NameLabel As System.Windows.Forms.Label
	Friend WithEvents NameTextBox As System.Windows.Forms.TextBox
	Friend WithEvents LicenseLabel As System.Windows.Forms.Label
	Friend WithEvents IpAddressLabel As System.Windows.Forms.Label
	Friend WithEvents IpAddressTextBox As System.Windows.Forms.TextBox
	Friend WithEvents SerialNumberLabel As System.Windows.Forms.Label
	Friend WithEvents SerialNumberTextBox As System.Windows.Forms.TextBox
	Friend WithEvents LicenseRichTextBox As System.Windows.Forms.RichTextBox
	Friend WithEvents MacAddressLabel As System.Windows.Forms.Label
	Friend WithEvents MacAddressTextBox As System.Windows.Forms.TextBox

End Class
End Namespace
