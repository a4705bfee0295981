Namespace Warehouse_Inventory
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ObjectListView1 = New BrightIdeasSoftware.ObjectListView()
        Me.olvColName = New BrightIdeasSoftware.OLVColumn()
        Me.olvColSerialNumber = New BrightIdeasSoftware.OLVColumn()
        Me.olvColIPAddress = New BrightIdeasSoftware.OLVColumn()
        Me.olvColEnabled = New BrightIdeasSoftware.OLVColumn()
        Me.olvColState = New BrightIdeasSoftware.OLVColumn()
        Me.olvColLicense = New BrightIdeasSoftware.OLVColumn()
        Me.olvColMaxAntennas = New BrightIdeasSoftware.OLVColumn()
        Me.olvColHub1 = New BrightIdeasSoftware.OLVColumn()
        Me.olvColHub2 = New BrightIdeasSoftware.OLVColumn()
        Me.olvColHub3 = New BrightIdeasSoftware.OLVColumn()
        Me.olvColHub4 = New BrightIdeasSoftware.OLVColumn()
        Me.ObjectListView2 = New BrightIdeasSoftware.ObjectListView()
        Me.olvColAntennaNumber = New BrightIdeasSoftware.OLVColumn()
        Me.olvColLocationName = New BrightIdeasSoftware.OLVColumn()
        Me.olvColTxPower = New BrightIdeasSoftware.OLVColumn()
        Me.olvColRxSensitivity = New BrightIdeasSoftware.OLVColumn()
        Me.olvColLastTag = New BrightIdeasSoftware.OLVColumn()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EnableHubToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DisableHubToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.ObjectListView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ObjectListView2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(466, 575)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(177, 58)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ObjectListView1
        '
        Me.ObjectListView1.AllColumns.Add(Me.olvColName)
        Me.ObjectListView1.AllColumns.Add(Me.olvColSerialNumber)
        Me.ObjectListView1.AllColumns.Add(Me.olvColIPAddress)
        Me.ObjectListView1.AllColumns.Add(Me.olvColEnabled)
        Me.ObjectListView1.AllColumns.Add(Me.olvColState)
        Me.ObjectListView1.AllColumns.Add(Me.olvColLicense)
        Me.ObjectListView1.AllColumns.Add(Me.olvColMaxAntennas)
        Me.ObjectListView1.AllColumns.Add(Me.olvColHub1)
        Me.ObjectListView1.AllColumns.Add(Me.olvColHub2)
        Me.ObjectListView1.AllColumns.Add(Me.olvColHub3)
        Me.ObjectListView1.AllColumns.Add(Me.olvColHub4)
        Me.ObjectListView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ObjectListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.olvColName, Me.olvColSerialNumber, Me.olvColIPAddress, Me.olvColEnabled, Me.olvColState, Me.olvColLicense, Me.olvColMaxAntennas, Me.olvColHub1, Me.olvColHub2, Me.olvColHub3, Me.olvColHub4})
        Me.ObjectListView1.FullRowSelect = True
        Me.ObjectListView1.HideSelection = False
        Me.ObjectListView1.Location = New System.Drawing.Point(0, 0)
        Me.ObjectListView1.Name = "ObjectListView1"
        Me.ObjectListView1.OwnerDraw = True
        Me.ObjectListView1.Size = New System.Drawing.Size(1753, 473)
        Me.ObjectListView1.TabIndex = 4
        Me.ObjectListView1.TintSortColumn = True
        Me.ObjectListView1.UseCompatibleStateImageBehavior = False
        Me.ObjectListView1.View = System.Windows.Forms.View.Details
        '
        'olvColName
        '
        Me.olvColName.AspectName = "ReaderName"
        Me.olvColName.CellPadding = Nothing
        Me.olvColName.Groupable = False
        Me.olvColName.Text = "ReaderName"
        Me.olvColName.Width = 150
        '
        'olvColSerialNumber
        '
        Me.olvColSerialNumber.AspectName = "SerialNumber"
        Me.olvColSerialNumber.CellPadding = Nothing
        Me.olvColSerialNumber.Text = "Serial number"
        Me.olvColSerialNumber.Width = 120
        '
        'olvColIPAddress
        '
        Me.olvColIPAddress.AspectName = "IPAddress"
        Me.olvColIPAddress.CellPadding = Nothing
        Me.olvColIPAddress.Text = "IP Address"
        Me.olvColIPAddress.Width = 120
        '
        'olvColEnabled
        '
        Me.olvColEnabled.AspectName = "Enabled"
        Me.olvColEnabled.CellPadding = Nothing
        Me.olvColEnabled.Text = "Enabled"
        '
        'olvColState
        '
        Me.olvColState.AspectName = "State"
        Me.olvColState.CellPadding = Nothing
        Me.olvColState.Text = "State"
        Me.olvColState.Width = 100
        '
        'olvColLicense
        '
        Me.olvColLicense.AspectName = "License"
        Me.olvColLicense.CellPadding = Nothing
        Me.olvColLicense.Text = "License"
        Me.olvColLicense.Width = 100
        '
        'olvColMaxAntennas
        '
        Me.olvColMaxAntennas.AspectName = "MaxAnt"
        Me.olvColMaxAntennas.CellPadding = Nothing
        Me.olvColMaxAntennas.Text = "Max Antennas"
        '
        'olvColHub1
        '
        Me.olvColHub1.AspectName = "Hub1"
        Me.olvColHub1.CellPadding = Nothing
        Me.olvColHub1.Text = "Hub1"
        Me.olvColHub1.Width = 150
        '
        'olvColHub2
        '
        Me.olvColHub2.AspectName = "Hub2"
        Me.olvColHub2.CellPadding = Nothing
        Me.olvColHub2.Text = "Hub2"
        Me.olvColHub2.Width = 150
        '
        'olvColHub3
        '
        Me.olvColHub3.AspectName = "Hub3"
        Me.olvColHub3.CellPadding = Nothing
        Me.olvColHub3.Text = "Hub3"
        Me.olvColHub3.Width = 150
        '
        'olvColHub4
        '
        Me.olvColHub4.AspectName = "Hub4"
        Me.olvColHub4.CellPadding = Nothing
        Me.olvColHub4.Text = "Hub4"
        Me.olvColHub4.Width = 150
        '
        'ObjectListView2
        '
        Me.ObjectListView2.AllColumns.Add(Me.olvColAntennaNumber)
        Me.ObjectListView2.AllColumns.Add(Me.olvColLocationName)
        Me.ObjectListView2.AllColumns.Add(Me.olvColTxPower)
        Me.ObjectListView2.AllColumns.Add(Me.olvColRxSensitivity)
        Me.ObjectListView2.AllColumns.Add(Me.olvColLastTag)
        Me.ObjectListView2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ObjectListView2.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.olvColAntennaNumber, Me.olvColLocationName, Me.olvColTxPower, Me.olvColRxSensitivity, Me.olvColLastTag})
        Me.ObjectListView2.HideSelection = False
        Me.ObjectListView2.Location = New System.Drawing.Point(0, 486)
        Me.ObjectListView2.Name = "ObjectListView2"
        Me.ObjectListView2.OwnerDraw = True
        Me.ObjectListView2.Size = New System.Drawing.Size(1753, 259)
        Me.ObjectListView2.TabIndex = 5
        Me.ObjectListView2.UseCompatibleStateImageBehavior = False
        Me.ObjectListView2.View = System.Windows.Forms.View.Details
        '
        'olvColAntennaNumber
        '
        Me.olvColAntennaNumber.AspectName = "AntennaNumber"
        Me.olvColAntennaNumber.CellPadding = Nothing
        Me.olvColAntennaNumber.Text = "Antenna Number"
        Me.olvColAntennaNumber.Width = 100
        '
        'olvColLocationName
        '
        Me.olvColLocationName.AspectName = "LocationName"
        Me.olvColLocationName.CellPadding = Nothing
        Me.olvColLocationName.Text = "Location"
        Me.olvColLocationName.Width = 150
        '
        'olvColTxPower
        '
        Me.olvColTxPower.AspectName = "TxPower_dBm"
        Me.olvColTxPower.CellPadding = Nothing
        Me.olvColTxPower.Text = "Tx Power"
        Me.olvColTxPower.Width = 100
        '
        'olvColRxSensitivity
        '
        Me.olvColRxSensitivity.AspectName = "RxSens_dBm"
        Me.olvColRxSensitivity.CellPadding = Nothing
        Me.olvColRxSensitivity.Text = "Receiver Sensitivity dBm"
        Me.olvColRxSensitivity.Width = 150
        '
        'olvColLastTag
        '
        Me.olvColLastTag.AspectName = "LastTag"
        Me.olvColLastTag.CellPadding = Nothing
        Me.olvColLastTag.Text = "Last Tag EPC"
        Me.olvColLastTag.Width = 250
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnableHubToolStripMenuItem, Me.DisableHubToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(184, 48)
        '
        'EnableHubToolStripMenuItem
        '
        Me.EnableHubToolStripMenuItem.Name = "EnableHubToolStripMenuItem"
        Me.EnableHubToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.EnableHubToolStripMenuItem.Text = "Enable Hub"
        '
        'DisableHubToolStripMenuItem
        '
        Me.DisableHubToolStripMenuItem.Name = "DisableHubToolStripMenuItem"
        Me.DisableHubToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.DisableHubToolStripMenuItem.Text = "Disable Hub"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1753, 745)
        Me.Controls.Add(Me.ObjectListView2)
        Me.Controls.Add(Me.ObjectListView1)
        Me.Controls.Add(Me.Button1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.ObjectListView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ObjectListView2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ObjectListView1 As BrightIdeasSoftware.ObjectListView
    Friend WithEvents olvColName As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColSerialNumber As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColIPAddress As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColEnabled As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColState As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColLicense As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColMaxAntennas As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColHub1 As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColHub2 As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColHub3 As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColHub4 As BrightIdeasSoftware.OLVColumn
    Friend WithEvents ObjectListView2 As BrightIdeasSoftware.ObjectListView
    Friend WithEvents olvColAntennaNumber As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColTxPower As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColRxSensitivity As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColLocationName As BrightIdeasSoftware.OLVColumn
    Friend WithEvents olvColLastTag As BrightIdeasSoftware.OLVColumn
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EnableHubToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableHubToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
