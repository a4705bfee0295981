Namespace Warehouse_Inventory
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ReaderListView = New BrightIdeasSoftware.ObjectListView()
        Me.NameColumn = New BrightIdeasSoftware.OLVColumn()
        Me.SerialNumberColumn = New BrightIdeasSoftware.OLVColumn()
        Me.IPAddressColumn = New BrightIdeasSoftware.OLVColumn()
        Me.EnabledColumn = New BrightIdeasSoftware.OLVColumn()
        Me.StateColumn = New BrightIdeasSoftware.OLVColumn()
        Me.LicenseColumn = New BrightIdeasSoftware.OLVColumn()
        Me.MaxAntennasColumn = New BrightIdeasSoftware.OLVColumn()
        Me.Hub1Column = New BrightIdeasSoftware.OLVColumn()
        Me.Hub2Column = New BrightIdeasSoftware.OLVColumn()
        Me.Hub3Column = New BrightIdeasSoftware.OLVColumn()
        Me.Hub4Column = New BrightIdeasSoftware.OLVColumn()
        Me.AntennaListView = New BrightIdeasSoftware.ObjectListView()
        Me.AntennaNumberColumn = New BrightIdeasSoftware.OLVColumn()
        Me.LocationNameColumn = New BrightIdeasSoftware.OLVColumn()
        Me.TxPowerColumn = New BrightIdeasSoftware.OLVColumn()
        Me.RxSensitivityColumn = New BrightIdeasSoftware.OLVColumn()
        Me.LastTagColumn = New BrightIdeasSoftware.OLVColumn()
        Me.ReaderContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EnableHubMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DisableHubMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.ReaderListView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AntennaListView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ReaderContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ReaderListView
        '
        Me.ReaderListView.AllColumns.Add(Me.NameColumn)
        Me.ReaderListView.AllColumns.Add(Me.SerialNumberColumn)
        Me.ReaderListView.AllColumns.Add(Me.IPAddressColumn)
        Me.ReaderListView.AllColumns.Add(Me.EnabledColumn)
        Me.ReaderListView.AllColumns.Add(Me.StateColumn)
        Me.ReaderListView.AllColumns.Add(Me.LicenseColumn)
        Me.ReaderListView.AllColumns.Add(Me.MaxAntennasColumn)
        Me.ReaderListView.AllColumns.Add(Me.Hub1Column)
        Me.ReaderListView.AllColumns.Add(Me.Hub2Column)
        Me.ReaderListView.AllColumns.Add(Me.Hub3Column)
        Me.ReaderListView.AllColumns.Add(Me.Hub4Column)
        Me.ReaderListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ReaderListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumn, Me.SerialNumberColumn, Me.IPAddressColumn, Me.EnabledColumn, Me.StateColumn, Me.LicenseColumn, Me.MaxAntennasColumn, Me.Hub1Column, Me.Hub2Column, Me.Hub3Column, Me.Hub4Column})
        Me.ReaderListView.CheckBoxes = True
        Me.ReaderListView.FullRowSelect = True
        Me.ReaderListView.Location = New System.Drawing.Point(12, 12)
        Me.ReaderListView.Name = "ObjectListView1"
        Me.ReaderListView.ShowGroups = False
        Me.ReaderListView.Size = New System.Drawing.Size(456, 492)
        Me.ReaderListView.TabIndex = 1
        Me.ReaderListView.UseCellFormatEvents = True
        Me.ReaderListView.UseCompatibleStateImageBehavior = False
        Me.ReaderListView.View = System.Windows.Forms.View.Details
        '
        'NameColumn
        '
        Me.NameColumn.AspectName = "ReaderName"
        Me.NameColumn.CellPadding = Nothing
        Me.NameColumn.HeaderCheckBox = True
        Me.NameColumn.Text = "Name"
        Me.NameColumn.Width = 100
        '
        'SerialNumberColumn
        '
        Me.SerialNumberColumn.AspectName = "SerialNumber"
        Me.SerialNumberColumn.CellPadding = Nothing
        Me.SerialNumberColumn.Text = "Serial Number"
        Me.SerialNumberColumn.Width = 100
        '
        'IPAddressColumn
        '
        Me.IPAddressColumn.AspectName = "IPAddress"
        Me.IPAddressColumn.CellPadding = Nothing
        Me.IPAddressColumn.Text = "IP Address"
        Me.IPAddressColumn.Width = 100
        '
        'EnabledColumn
        '
        Me.EnabledColumn.AspectName = "Enabled"
        Me.EnabledColumn.CellPadding = Nothing
        Me.EnabledColumn.Text = "Enabled"
        '
        'StateColumn
        '
        Me.StateColumn.AspectName = "State"
        Me.StateColumn.CellPadding = Nothing
        Me.StateColumn.Text = "State"
        Me.StateColumn.Width = 80
        '
        'LicenseColumn
        '
        Me.LicenseColumn.AspectName = "License"
        Me.LicenseColumn.CellPadding = Nothing
        Me.LicenseColumn.Text = "License"
        Me.LicenseColumn.Width = 80
        '
        'MaxAntennasColumn
        '
        Me.MaxAntennasColumn.AspectName = "MaxAnt"
        Me.MaxAntennasColumn.CellPadding = Nothing
        Me.MaxAntennasColumn.Text = "Max Antennas"
        '
        'Hub1Column
        '
        Me.Hub1Column.AspectName = "Hub1"
        Me.Hub1Column.CellPadding = Nothing
        Me.Hub1Column.Text = "Hub 1"
        Me.Hub1Column.Width = 60
        '
        'Hub2Column
        '
        Me.Hub2Column.AspectName = "Hub2"
        Me.Hub2Column.CellPadding = Nothing
        Me.Hub2Column.Text = "Hub 2"
        Me.Hub2Column.Width = 60
        '
        'Hub3Column
        '
        Me.Hub3Column.AspectName = "Hub3"
        Me.Hub3Column.CellPadding = Nothing
        Me.Hub3Column.Text = "Hub 3"
        Me.Hub3Column.Width = 60
        '
        'Hub4Column
        '
        Me.Hub4Column.AspectName = "Hub4"
        Me.Hub4Column.CellPadding = Nothing
        Me.Hub4Column.Text = "Hub 4"
        Me.Hub4Column.Width = 60
        '
        'AntennaListView
        '
        Me.AntennaListView.AllColumns.Add(Me.AntennaNumberColumn)
        Me.AntennaListView.AllColumns.Add(Me.LocationNameColumn)
        Me.AntennaListView.AllColumns.Add(Me.TxPowerColumn)
        Me.AntennaListView.AllColumns.Add(Me.RxSensitivityColumn)
        Me.AntennaListView.AllColumns.Add(Me.LastTagColumn)
        Me.AntennaListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AntennaListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.AntennaNumberColumn, Me.LocationNameColumn, Me.TxPowerColumn, Me.RxSensitivityColumn, Me.LastTagColumn})
        Me.AntennaListView.FullRowSelect = True
        Me.AntennaListView.Location = New System.Drawing.Point(502, 12)
        Me.AntennaListView.Name = "ObjectListView2"
        Me.AntennaListView.ShowGroups = False
        Me.AntennaListView.Size = New System.Drawing.Size(387, 492)
        Me.AntennaListView.TabIndex = 2
        Me.AntennaListView.UseCompatibleStateImageBehavior = False
        Me.AntennaListView.View = System.Windows.Forms.View.Details
        '
        'AntennaNumberColumn
        '
        Me.AntennaNumberColumn.AspectName = "AntennaNumber"
        Me.AntennaNumberColumn.CellPadding = Nothing
        Me.AntennaNumberColumn.Text = "Antenna #"
        Me.AntennaNumberColumn.Width = 70
        '
        'LocationNameColumn
        '
        Me.LocationNameColumn.AspectName = "LocationName"
        Me.LocationNameColumn.CellPadding = Nothing
        Me.LocationNameColumn.Text = "Location Name"
        Me.LocationNameColumn.Width = 100
        '
        'TxPowerColumn
        '
        Me.TxPowerColumn.AspectName = "TxPower_dBm"
        Me.TxPowerColumn.CellPadding = Nothing
        Me.TxPowerColumn.Text = "TxPower"
        Me.TxPowerColumn.Width = 60
        '
        'RxSensitivityColumn
        '
        Me.RxSensitivityColumn.AspectName = "RxSens_dBm"
        Me.RxSensitivityColumn.CellPadding = Nothing
        Me.RxSensitivityColumn.Text = "Sensitivity"
        Me.RxSensitivityColumn.Width = 70
        '
        'LastTagColumn
        '
        Me.LastTagColumn.AspectName = "LastTag"
        Me.LastTagColumn.CellPadding = Nothing
        Me.LastTagColumn.Text = "Last EPC"
        Me.LastTagColumn.Width = 200
        '
        'ReaderContextMenu
        '
        Me.ReaderContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnableHubMenuItem, Me.DisableHubMenuItem})
        Me.ReaderContextMenu.Name = "ContextMenuStrip1"
        Me.ReaderContextMenu.Size = New System.Drawing.Size(154, 56)
        '
        'EnableHubMenuItem
        '
        Me.EnableHubMenuItem.Name = "EnableHubToolStripMenuItem"
        Me.EnableHubMenuItem.Size = New System.Drawing.Size(153, 26)
        Me.EnableHubMenuItem.Text = "Enable Hub"
        '
        'DisableHubMenuItem
        '
        Me.DisableHubMenuItem.Name = "DisableHubToolStripMenuItem"
        Me.DisableHubMenuItem.Size = New System.Drawing.Size(153, 26)
        Me.DisableHubMenuItem.Text = "Disable Hub"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(901, 516)
        Me.Controls.Add(Me.AntennaListView)
        Me.Controls.Add(Me.ReaderListView)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RFID Warehouse Inventory Viewer"
        CType(Me.ReaderListView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AntennaListView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ReaderContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReaderListView As BrightIdeasSoftware.ObjectListView
    Friend WithEvents NameColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents SerialNumberColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents IPAddressColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents EnabledColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents StateColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents LicenseColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents MaxAntennasColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents Hub1Column As BrightIdeasSoftware.OLVColumn
    Friend WithEvents Hub2Column As BrightIdeasSoftware.OLVColumn
    Friend WithEvents Hub3Column As BrightIdeasSoftware.OLVColumn
    Friend WithEvents Hub4Column As BrightIdeasSoftware.OLVColumn
    Friend WithEvents AntennaListView As BrightIdeasSoftware.ObjectListView
    Friend WithEvents AntennaNumberColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents TxPowerColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents RxSensitivityColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents LocationNameColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents LastTagColumn As BrightIdeasSoftware.OLVColumn
    Friend WithEvents ReaderContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EnableHubMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableHubMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
