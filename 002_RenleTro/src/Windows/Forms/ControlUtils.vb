' Builds runtime copies of Windows Forms controls and menu strips by creating a new instance of
' the matching type and copying a fixed set of properties onto it, appending the caller's suffix
' to every Name. CloneControl chooses the type by its lowercased class name, copies the shared
' properties through CopyControlProperties, then the type-specific ones, and can recurse into
' child controls. Menu strips go through CloneMenuStrip and CloneToolStripItem, which recurse
' through drop-down items the same way. FindDescendant can then locate a copy by its original name
' plus the suffix.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms

Namespace Windows.Forms
<HideModuleName()> _
Public Module ControlUtils
	''' <summary>
	''' Copies the properties that every supported control shares; the type-specific clone branches
	''' call it first and then set their own properties. Nothing is cloned deeply here: each value
	''' is assigned straight across.
	''' </summary>
	Public Sub CopyControlProperties(srcCtrl As Control, dstCtrl As Control, nameSuffix As String)
		' Control properties - keep this in the same order as the properties are defined in the Properties window.
		dstCtrl.Margin = srcCtrl.Margin
		dstCtrl.MaximumSize = srcCtrl.MaximumSize
		dstCtrl.MinimumSize = srcCtrl.MinimumSize
		dstCtrl.Padding = srcCtrl.Padding
		dstCtrl.Size = srcCtrl.Size
		dstCtrl.AutoSize = srcCtrl.AutoSize
		dstCtrl.Anchor = srcCtrl.Anchor
		dstCtrl.Dock = srcCtrl.Dock
		dstCtrl.Location = srcCtrl.Location
		dstCtrl.BackColor = srcCtrl.BackColor
		dstCtrl.BackgroundImage = srcCtrl.BackgroundImage
		dstCtrl.BackgroundImageLayout = srcCtrl.BackgroundImageLayout
		dstCtrl.ImeMode = srcCtrl.ImeMode
		dstCtrl.Enabled = srcCtrl.Enabled
		dstCtrl.Font = srcCtrl.Font
		dstCtrl.ForeColor = srcCtrl.ForeColor
		dstCtrl.RightToLeft = srcCtrl.RightToLeft
		' With Name "lblTitle" and suffix "_2", the copy is named "lblTitle_2", so copies of the
		' same template stay distinguishable by name.
		dstCtrl.Name = CloneControlName(srcCtrl.Name, nameSuffix)
		dstCtrl.TabIndex = srcCtrl.TabIndex
		dstCtrl.TabStop = srcCtrl.TabStop
		dstCtrl.Tag = srcCtrl.Tag
		dstCtrl.Visible = srcCtrl.Visible
		' Other sensible properties.
		dstCtrl.ContextMenuStrip = srcCtrl.ContextMenuStrip
	End Sub

	''' <summary>
	''' Returns a new unparented control of the same type as srcCtrl. With cloneChildren set, it
	''' rebuilds the whole subtree using the same suffix at every level.
	''' </summary>
	Public Function CloneControl(srcCtrl As Control, nameSuffix As String, cloneChildren As Boolean) As Control
		Dim retval As Control = Nothing
		' Ignore the case of the class names.
		Dim className As String = srcCtrl.GetType().Name.ToLower()
		If (className = GetType(Label).Name.ToLower()) Then
			' Label
			Dim srcLbl As Label = CType(srcCtrl, Label)
			Dim dstLbl As New Label()
			CopyControlProperties(srcCtrl, dstLbl, nameSuffix)
			dstLbl.AutoEllipsis = srcLbl.AutoEllipsis
			dstLbl.AutoSize = srcLbl.AutoSize
			dstLbl.Text = srcLbl.Text
			dstLbl.TextAlign = srcLbl.TextAlign
			retval = dstLbl
		ElseIf (className = GetType(CheckBox).Name.ToLower()) Then
			' CheckBox
			Dim srcCbx As CheckBox = CType(srcCtrl, CheckBox)
			Dim dstCbx As New CheckBox()
			CopyControlProperties(srcCtrl, dstCbx, nameSuffix)
			dstCbx.Appearance = srcCbx.Appearance
			dstCbx.AutoCheck = srcCbx.AutoCheck
			dstCbx.AutoSize = srcCbx.AutoSize
			dstCbx.CheckAlign = srcCbx.CheckAlign
			' Checked is set before CheckState so the later CheckState assignment wins, which
			' keeps an Indeterminate source state that Checked alone cannot express.
			dstCbx.Checked = srcCbx.Checked
			dstCbx.CheckState = srcCbx.CheckState
			dstCbx.TextAlign = srcCbx.TextAlign
			dstCbx.TextImageRelation = srcCbx.TextImageRelation
			dstCbx.ThreeState = srcCbx.ThreeState
			dstCbx.UseVisualStyleBackColor = srcCbx.UseVisualStyleBackColor
			retval = dstCbx
		ElseIf (className = GetType(DataGridView).Name.ToLower()) Then
			' DataGridView
			Dim srcDgv As DataGridView = CType(srcCtrl, DataGridView)
			Dim dstDgv As New DataGridView()
			CopyControlProperties(srcCtrl, dstDgv, nameSuffix)
			dstDgv.AllowDrop = srcDgv.AllowDrop
			dstDgv.AllowUserToDeleteRows = srcDgv.AllowUserToDeleteRows
			dstDgv.AllowUserToOrderColumns = srcDgv.AllowUserToOrderColumns
			dstDgv.AllowUserToResizeColumns = srcDgv.AllowUserToResizeColumns
			dstDgv.AllowUserToResizeRows = srcDgv.AllowUserToResizeRows
			dstDgv.AutoSizeColumnsMode = srcDgv.AutoSizeColumnsMode
			dstDgv.AutoSizeRowsMode = srcDgv.AutoSizeRowsMode
			' Each column is cloned rather than shared, because a column can belong to only one
			' grid. Only the column definitions are copied, so the new grid has no rows.
			dstDgv.Columns.AddRange((From c In srcDgv.Columns.OfType(Of DataGridViewColumn)() Select TryCast(c.Clone(), DataGridViewColumn)).ToArray())
			' A grid refuses another grid's cell, and the rows are not copied, so the copy starts
			' without a current cell.
			dstDgv.CurrentCell = Nothing
			dstDgv.ReadOnly = srcDgv.ReadOnly
			dstDgv.RowHeadersWidth = srcDgv.RowHeadersWidth
			dstDgv.SelectionMode = srcDgv.SelectionMode
			dstDgv.ShowCellErrors = srcDgv.ShowCellErrors
			dstDgv.ShowCellToolTips = srcDgv.ShowCellToolTips
			dstDgv.ShowEditingIcon = srcDgv.ShowEditingIcon
			dstDgv.ShowRowErrors = srcDgv.ShowRowErrors
			dstDgv.ColumnHeadersHeightSizeMode = srcDgv.ColumnHeadersHeightSizeMode
			dstDgv.VirtualMode = srcDgv.VirtualMode
			retval = dstDgv
			' A grid's child controls are its own scroll bars (and editing control), which the new
			' grid makes itself, so they are never cloned, whatever the caller passed.
			cloneChildren = False
		ElseIf (className = GetType(GroupBox).Name.ToLower()) Then
			' GroupBox
			Dim dstGb As New GroupBox()
			CopyControlProperties(srcCtrl, dstGb, nameSuffix)
			retval = dstGb
		ElseIf (className = GetType(Panel).Name.ToLower()) Then
			' Panel
			Dim dstPnl As New Panel()
			CopyControlProperties(srcCtrl, dstPnl, nameSuffix)
			Dim srcPnl As Panel = CType(srcCtrl, Panel)
			dstPnl.AutoSize = srcPnl.AutoSize
			retval = dstPnl
		ElseIf (className = GetType(MenuStrip).Name.ToLower()) Then
			' MenuStrip
			retval = CloneMenuStrip(CType(srcCtrl, MenuStrip), nameSuffix)
		Else
			' The type name and control name are logged before throwing, so a failure deep in a
			' recursive clone can be traced to the control that caused it. One unsupported
			' descendant aborts the whole clone.
			GLog.Debug(srcCtrl.GetType().Name.ToLower())
			GLog.Debug(srcCtrl.Name)
			Throw New NotImplementedException()
		End If
		' Children are added to the copy in the order the source's Controls collection enumerates
		' them.
		If cloneChildren Then
			' Recurse children.
			For Each child As Control In srcCtrl.Controls
				Dim dstChild As Control = CloneControl(child, nameSuffix, cloneChildren)    ' Recursion.
				If dstChild IsNot Nothing Then
					retval.Controls.Add(dstChild)
				End If
			Next
		End If
		Return retval
	End Function

	''' <summary>
	''' Copies the ToolStripItem properties shared by every supported item type, renaming it with
	''' the suffix as CopyControlProperties does for controls.
	''' </summary>
	Public Sub CopyToolStripItemProperties(srcTSI As ToolStripItem, dstTSI As ToolStripItem, nameSuffix As String)
		dstTSI.AccessibleDescription = srcTSI.AccessibleDescription
		dstTSI.AccessibleName = srcTSI.AccessibleName
		dstTSI.AccessibleRole = srcTSI.AccessibleRole
		dstTSI.Alignment = srcTSI.Alignment
		dstTSI.AllowDrop = srcTSI.AllowDrop
		dstTSI.Anchor = srcTSI.Anchor
		dstTSI.AutoSize = srcTSI.AutoSize
		dstTSI.AutoToolTip = srcTSI.AutoToolTip
		dstTSI.BackColor = srcTSI.BackColor
		dstTSI.BackgroundImage = srcTSI.BackgroundImage
		dstTSI.BackgroundImageLayout = srcTSI.BackgroundImageLayout
		dstTSI.DisplayStyle = srcTSI.DisplayStyle
		dstTSI.Dock = srcTSI.Dock
		dstTSI.DoubleClickEnabled = srcTSI.DoubleClickEnabled
		dstTSI.Enabled = srcTSI.Enabled
		dstTSI.Font = srcTSI.Font
		dstTSI.ForeColor = srcTSI.ForeColor
		dstTSI.Image = srcTSI.Image
		dstTSI.ImageAlign = srcTSI.ImageAlign
		dstTSI.ImageScaling = srcTSI.ImageScaling
		dstTSI.ImageTransparentColor = srcTSI.ImageTransparentColor
		dstTSI.Margin = srcTSI.Margin
		dstTSI.MergeAction = srcTSI.MergeAction
		dstTSI.MergeIndex = srcTSI.MergeIndex
		dstTSI.Name = CloneControlName(srcTSI.Name, nameSuffix)
		dstTSI.Overflow = srcTSI.Overflow
		dstTSI.Padding = srcTSI.Padding
		dstTSI.RightToLeft = srcTSI.RightToLeft
		dstTSI.RightToLeftAutoMirrorImage = srcTSI.RightToLeftAutoMirrorImage
		dstTSI.Size = srcTSI.Size
		dstTSI.Tag = srcTSI.Tag
		dstTSI.Text = srcTSI.Text
		dstTSI.TextAlign = srcTSI.TextAlign
		dstTSI.TextDirection = srcTSI.TextDirection
		dstTSI.TextImageRelation = srcTSI.TextImageRelation
		dstTSI.ToolTipText = srcTSI.ToolTipText
		dstTSI.Visible = srcTSI.Visible
	End Sub

	''' <summary>
	''' Like CloneControl, it matches the exact lowercased type name and throws for anything else. A
	''' menu item's drop-down items are cloned recursively with the same suffix.
	''' </summary>
	Public Function CloneToolStripItem(srcTSI As ToolStripItem, nameSuffix As String) As ToolStripItem
		Dim retval As ToolStripItem
		Dim className As String = srcTSI.GetType().Name.ToLower()
		If className = GetType(ToolStripButton).Name.ToLower() Then
			Dim dstTSB As New ToolStripButton(srcTSI.Text)
			CopyToolStripItemProperties(srcTSI, dstTSB, nameSuffix)
			retval = dstTSB
		ElseIf className = GetType(ToolStripLabel).Name.ToLower() Then
			Dim dstTSL As New ToolStripLabel(srcTSI.Text)
			CopyToolStripItemProperties(srcTSI, dstTSL, nameSuffix)
			retval = dstTSL
		ElseIf className = GetType(ToolStripSeparator).Name.ToLower() Then
			Dim dstTSS As ToolStripSeparator = New ToolStripSeparator()
			CopyToolStripItemProperties(srcTSI, dstTSS, nameSuffix)
			retval = dstTSS
		ElseIf className = GetType(ToolStripMenuItem).Name.ToLower() Then
			Dim dstTSMI As New ToolStripMenuItem(srcTSI.Text)
			CopyToolStripItemProperties(srcTSI, dstTSMI, nameSuffix)
			Dim srcMi As ToolStripMenuItem = CType(srcTSI, ToolStripMenuItem)
			' Drop-down items are cloned depth-first, so nested submenus are rebuilt at every
			' level.
			For Each tsi As ToolStripItem In srcMi.DropDownItems
				Dim childTSIClone As ToolStripItem = CloneToolStripItem(tsi, nameSuffix)
				If childTSIClone IsNot Nothing Then
					dstTSMI.DropDownItems.Add(childTSIClone)
					' A drop-down item reports Visible as False while its menu is closed, so the
					' value copied from the source would hide it. Forcing True makes it show when
					' the new menu opens.
					childTSIClone.Visible = True
				End If
			Next
			' MenuStrip-specific properties.
			dstTSMI.CheckOnClick = srcMi.CheckOnClick
			dstTSMI.CheckState = srcMi.CheckState
			dstTSMI.Checked = srcMi.Checked
			dstTSMI.ImageScaling = srcMi.ImageScaling
			retval = dstTSMI
		Else
			GLog.Debug(srcTSI.GetType().Name.ToLower())
			GLog.Debug(srcTSI.Name)
			Throw New NotImplementedException()
		End If
		Return retval
	End Function

	''' <summary>
	''' Returns Nothing for a Nothing source. Otherwise it returns an unparented strip whose
	''' top-level items are rebuilt through CloneToolStripItem.
	''' </summary>
	Public Function CloneMenuStrip(srcMenuStrip As MenuStrip, nameSuffix As String) As MenuStrip
		If srcMenuStrip Is Nothing Then
			Return Nothing
		End If
		Dim dstMenuStrip As New MenuStrip()
		CopyControlProperties(srcMenuStrip, dstMenuStrip, nameSuffix)
		dstMenuStrip.AllowMerge = srcMenuStrip.AllowMerge
		dstMenuStrip.AllowItemReorder = srcMenuStrip.AllowItemReorder
		' These are cleared rather than copied, so the new strip does not point at the source
		' strip's window-list item or image list.
		dstMenuStrip.MdiWindowListItem = Nothing
		dstMenuStrip.ImageList = Nothing
		dstMenuStrip.LayoutStyle = srcMenuStrip.LayoutStyle
		dstMenuStrip.RenderMode = srcMenuStrip.RenderMode
		dstMenuStrip.DefaultDropDownDirection = srcMenuStrip.DefaultDropDownDirection
		dstMenuStrip.ShowItemToolTips = srcMenuStrip.ShowItemToolTips
		For Each tsi As ToolStripItem In srcMenuStrip.Items
			Dim tsiClone As ToolStripItem = CloneToolStripItem(tsi, nameSuffix)
			If tsiClone IsNot Nothing Then
				dstMenuStrip.Items.Add(tsiClone)
			End If
		Next
		Return dstMenuStrip
	End Function

	''' <summary>
	''' Returns the first control at any depth whose Name equals name exactly, or Nothing if there
	''' is none. A whole level is checked before descending into it, so a direct child named "x"
	''' wins over a grandchild named "x".
	''' </summary>
	Public Function FindDescendant(ctrl As Control, name As String) As Control
		' Check immediate children first.
		For Each child As Control In ctrl.Controls
			If child.Name = name Then
				Return child
			End If
		Next
		' Now recurse.
		For Each child As Control In ctrl.Controls
			Dim searchResult As Control = FindDescendant(child, name)
			If searchResult IsNot Nothing Then
				Return searchResult
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' With a Nothing suffix, the VB &amp; operator leaves the name unchanged.
	''' </summary>
	Private Function CloneControlName(srcName As String, nameSuffix As String) As String
		Return srcName & nameSuffix
	End Function

End Module
End Namespace
