<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucLayouts
	Inherits System.Windows.Forms.UserControl

	'UserControl Designer
	<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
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
	<Global.System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.LayoutGridView = New System.Windows.Forms.DataGridView()
		Me.LayoutName = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.mnuFilter = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.lbStatus = New System.Windows.Forms.Label()
		Me.cmdActivate = New System.Windows.Forms.Button()
		Me.cmdDelete = New System.Windows.Forms.Button()
		Me.cmdAdd = New System.Windows.Forms.Button()
		Me.cmdEdit = New System.Windows.Forms.LinkLabel()
		CType(Me.LayoutGridView, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'LayoutGridView
		'
		Me.LayoutGridView.AllowDrop = True
		Me.LayoutGridView.AllowUserToAddRows = False
		Me.LayoutGridView.AllowUserToDeleteRows = False
		Me.LayoutGridView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LayoutGridView.BackgroundColor = System.Drawing.SystemColors.ButtonFace
		Me.LayoutGridView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.LayoutGridView.ColumnHeadersHeight = 25
		Me.LayoutGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
		Me.LayoutGridView.ColumnHeadersVisible = False
		Me.LayoutGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.LayoutName})
		Me.LayoutGridView.ContextMenuStrip = Me.mnuFilter
		Me.LayoutGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
		Me.LayoutGridView.GridColor = System.Drawing.Color.DimGray
		Me.LayoutGridView.Location = New System.Drawing.Point(3, 3)
		Me.LayoutGridView.MultiSelect = False
		Me.LayoutGridView.Name = "LayoutGridView"
		Me.LayoutGridView.RowHeadersVisible = False
		Me.LayoutGridView.RowHeadersWidth = 20
		Me.LayoutGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.LayoutGridView.ShowCellToolTips = False
		Me.LayoutGridView.Size = New System.Drawing.Size(174, 395)
		Me.LayoutGridView.TabIndex = 2
		Me.LayoutGridView.TabStop = False
		'
		'LayoutName
		'
		Me.LayoutName.DividerWidth = 2
		Me.LayoutName.Frozen = True
		Me.LayoutName.HeaderText = "Layout Name"
		Me.LayoutName.MinimumWidth = 2
		Me.LayoutName.Name = "LayoutName"
		Me.LayoutName.Width = 200
		'
		'mnuFilter
		'
		Me.mnuFilter.Name = "mnuFilter"
		Me.mnuFilter.Size = New System.Drawing.Size(61, 4)
		'
		'lbStatus
		'
		Me.lbStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lbStatus.AutoSize = True
		Me.lbStatus.Location = New System.Drawing.Point(2, 401)
		Me.lbStatus.Name = "lbStatus"
		Me.lbStatus.Size = New System.Drawing.Size(37, 13)
		Me.lbStatus.TabIndex = 14
		Me.lbStatus.Text = "Status"
		'
		'cmdActivate
		'
		Me.cmdActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdActivate.Location = New System.Drawing.Point(91, 373)
		Me.cmdActivate.Name = "cmdActivate"
		Me.cmdActivate.Size = New System.Drawing.Size(85, 24)
		Me.cmdActivate.TabIndex = 18
		Me.cmdActivate.TabStop = False
		Me.cmdActivate.Text = Global.App.Resources.StringTable.GetString60()
		Me.cmdActivate.UseVisualStyleBackColor = True
		Me.cmdActivate.Visible = False
		'
		'cmdDelete
		'
		Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdDelete.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
		Me.cmdDelete.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
		Me.cmdDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdDelete.Image = Global.LayoutPalette.ImageResources.tools
		Me.cmdDelete.Location = New System.Drawing.Point(111, 399)
		Me.cmdDelete.Name = "cmdDelete"
		Me.cmdDelete.Size = New System.Drawing.Size(16, 16)
		Me.cmdDelete.TabIndex = 9
		Me.cmdDelete.TabStop = False
		Me.cmdDelete.UseVisualStyleBackColor = True
		'
		'cmdAdd
		'
		Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAdd.BackgroundImage = Global.LayoutPalette.ImageResources.copy
		Me.cmdAdd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
		Me.cmdAdd.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
		Me.cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdAdd.Location = New System.Drawing.Point(87, 399)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.Size = New System.Drawing.Size(16, 16)
		Me.cmdAdd.TabIndex = 7
		Me.cmdAdd.TabStop = False
		Me.cmdAdd.UseVisualStyleBackColor = True
		'
		'cmdEdit
		'
		Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdEdit.AutoSize = True
		Me.cmdEdit.Location = New System.Drawing.Point(139, 401)
		Me.cmdEdit.Name = "cmdEdit"
		Me.cmdEdit.Size = New System.Drawing.Size(25, 13)
		Me.cmdEdit.TabIndex = 19
		Me.cmdEdit.TabStop = True
		Me.cmdEdit.Text = Global.App.Resources.StringTable.GetString64()
		'
		'ucLayouts
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.cmdEdit)
		Me.Controls.Add(Me.cmdActivate)
		Me.Controls.Add(Me.cmdDelete)
		Me.Controls.Add(Me.cmdAdd)
		Me.Controls.Add(Me.LayoutGridView)
		Me.Controls.Add(Me.lbStatus)
		Me.MinimumSize = New System.Drawing.Size(180, 0)
		Me.Name = "ucLayouts"
		Me.Size = New System.Drawing.Size(180, 416)
		CType(Me.LayoutGridView, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents LayoutGridView As System.Windows.Forms.DataGridView
	Friend WithEvents cmdAdd As System.Windows.Forms.Button
	Friend WithEvents cmdDelete As System.Windows.Forms.Button
	Friend WithEvents lbStatus As System.Windows.Forms.Label
	Friend WithEvents mnuFilter As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents LayoutName As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents cmdActivate As System.Windows.Forms.Button
	Friend WithEvents cmdEdit As System.Windows.Forms.LinkLabel
End Class
