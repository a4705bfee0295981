Imports RenleTro
Namespace Global.Dialogs
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MessageBoxForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MessageBoxForm))
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.SeparatorLabel = New System.Windows.Forms.Label()
        Me.SecondButton = New System.Windows.Forms.Button()
        Me.FirstButton = New System.Windows.Forms.Button()
        Me.ThirdButton = New System.Windows.Forms.Button()
        Me.IconList = New System.Windows.Forms.ImageList(Me.components)
        Me.IconLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'MessageLabel
        '
        Me.MessageLabel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessageLabel.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.MessageLabel.Location = New System.Drawing.Point(29, 6)
        Me.MessageLabel.Name = "lblText"
        Me.MessageLabel.Size = New System.Drawing.Size(185, 0)
        Me.MessageLabel.TabIndex = 2
        Me.MessageLabel.Text = ""
        Me.MessageLabel.UseCompatibleTextRendering = True
        Me.MessageLabel.UseMnemonic = False
        '
        'SeparatorLabel
        '
        Me.SeparatorLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SeparatorLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SeparatorLabel.Location = New System.Drawing.Point(6, 1)
        Me.SeparatorLabel.Name = "lblSeparator"
        Me.SeparatorLabel.Size = New System.Drawing.Size(300, 2)
        Me.SeparatorLabel.TabIndex = 4
        '
        'SecondButton
        '
        Me.SecondButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SecondButton.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.SecondButton.Location = New System.Drawing.Point(182, 41)
        Me.SecondButton.Name = "btn2"
        Me.SecondButton.Size = New System.Drawing.Size(65, 24)
        Me.SecondButton.TabIndex = 6
        Me.SecondButton.Text = ""
        Me.SecondButton.UseVisualStyleBackColor = True
        '
        'FirstButton
        '
        Me.FirstButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FirstButton.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.FirstButton.Location = New System.Drawing.Point(44, 41)
        Me.FirstButton.Name = "btn1"
        Me.FirstButton.Size = New System.Drawing.Size(65, 24)
        Me.FirstButton.TabIndex = 5
        Me.FirstButton.Text = ""
        Me.FirstButton.UseVisualStyleBackColor = True
        '
        'ThirdButton
        '
        Me.ThirdButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ThirdButton.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ThirdButton.Location = New System.Drawing.Point(113, 41)
        Me.ThirdButton.Name = "btn3"
        Me.ThirdButton.Size = New System.Drawing.Size(65, 24)
        Me.ThirdButton.TabIndex = 7
        Me.ThirdButton.Text = ""
        Me.ThirdButton.UseVisualStyleBackColor = True
        '
        'IconList
        '
        Me.IconList.ImageStream = CType(resources.GetObject("ilIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IconList.TransparentColor = System.Drawing.Color.Transparent
        Me.IconList.Images.SetKeyName(0, "")
        Me.IconList.Images.SetKeyName(1, "")
        Me.IconList.Images.SetKeyName(2, "")
        Me.IconList.Images.SetKeyName(3, "")
        '
        'IconLabel
        '
        Me.IconLabel.ImageIndex = 0
        Me.IconLabel.ImageList = Me.IconList
        Me.IconLabel.Location = New System.Drawing.Point(6, 8)
        Me.IconLabel.Name = "lblIcon"
        Me.IconLabel.Size = New System.Drawing.Size(17, 17)
        Me.IconLabel.TabIndex = 8
        '
        'frmDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(310, 68)
        Me.Controls.Add(Me.IconLabel)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.SeparatorLabel)
        Me.Controls.Add(Me.FirstButton)
        Me.Controls.Add(Me.SecondButton)
        Me.Controls.Add(Me.ThirdButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Объявление..."
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorLabel As System.Windows.Forms.Label
    Friend WithEvents SecondButton As System.Windows.Forms.Button
    Friend WithEvents FirstButton As System.Windows.Forms.Button
    Friend WithEvents ThirdButton As System.Windows.Forms.Button
    Friend WithEvents IconList As System.Windows.Forms.ImageList
    Friend WithEvents IconLabel As System.Windows.Forms.Label

End Class
End Namespace
